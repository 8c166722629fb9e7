Namespace Funcion
    ' Lookups shared by the forms.
    Public Class Funcion
        Dim ser As New BD.ABD

        ' The highest value of the column in the table; 0 when the table is empty.
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Int64
            Return Leer(New SqlClient.SqlCommand("SELECT ISNULL(MAX(" & campo & "),0) AS VALOR FROM " & tabla, ser.Abrir), 0)
        End Function

        ' The trimmed value of campo in the company's row whose campo_buscado is valor; "" when there is none.
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campo_buscado As String, ByVal valor As Object, ByVal codempresa As Int64) As String
            Dim cmd As New SqlClient.SqlCommand("SELECT RTRIM(" & campo & ") AS VALOR FROM " & tabla & " WHERE " & campo_buscado & " = @VALOR AND CODEMPRESA = @CODEMPRESA", ser.Abrir)
            cmd.Parameters.AddWithValue("@VALOR", valor)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codempresa)
            Return Leer(cmd, "")
        End Function

        ' VALOR of the first row, or porDefecto; closes the command's connection.
        Private Function Leer(ByVal cmd As SqlClient.SqlCommand, ByVal porDefecto As Object) As Object
            Try
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                If dr.Read() AndAlso Not IsDBNull(dr("VALOR")) Then Return dr("VALOR")
                Return porDefecto
            Finally
                ser.Cerrar(cmd.Connection)
            End Try
        End Function
    End Class
End Namespace
