Namespace BD
    ' Opens and closes the connections of the data layer. The connection string is the setting ACOPIO_BD.
    Public Class ABD
        Public Function Abrir() As SqlClient.SqlConnection
            Dim cnn As New SqlClient.SqlConnection
            Abrir(cnn)
            Return cnn
        End Function

        ' Opens the connection given; one that is open already stays as it is.
        Public Sub Abrir(ByVal cnn As SqlClient.SqlConnection)
            If cnn.State = ConnectionState.Open Then Return
            If cnn.ConnectionString = "" Then cnn.ConnectionString = Environment.GetEnvironmentVariable("ACOPIO_BD")
            cnn.Open()
        End Sub

        Public Sub Cerrar(ByVal cnn As SqlClient.SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
