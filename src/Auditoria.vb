Namespace SentAuditoria
    ' The audit trail of the forms' movements, in the table AUDITORIA.
    Public Class Auditoria
        ' Writes one row through the caller's command, so that it goes with the caller's transaction,
        ' and leaves the command's parameters clear.
        Public Sub InsertarMovimiento(ByVal proceso As String, ByVal sucursal As String, ByVal descripcion As String, ByVal documento As String, ByVal moneda As String,
                                      ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha1 As String, ByVal fecha2 As String, ByVal observacion As String,
                                      ByVal importe As String, ByVal cantidad As Integer, ByVal accion As Integer, ByVal anulado As Boolean, ByVal eliminado As Boolean,
                                      ByVal codusuario As Integer, ByVal codempresa As Integer, ByVal cmd As SqlClient.SqlCommand)
            ' Each name here must sit at the same index as its value in valores, since the loop
            ' pairs them by position and takes each parameter's name from the column name.
            Dim columnas() As String = {"PROCESO", "SUCURSAL", "DESCRIPCION", "DOCUMENTO", "MONEDA", "COTIZACION1", "COTIZACION2", "FECHA1", "FECHA2", "OBSERVACION",
                                        "IMPORTE", "CANTIDAD", "ACCION", "ANULADO", "ELIMINADO", "CODUSUARIO", "CODEMPRESA"}
            Dim valores() As Object = {proceso, sucursal, descripcion, documento, moneda, cotizacion1, cotizacion2, fecha1, fecha2, observacion,
                                       importe, cantidad, accion, anulado, eliminado, codusuario, codempresa}
            ' FECHAHORA is filled by the server's GETDATE() instead of a parameter; every other
            ' column gets a parameter named after it, as in "@PROCESO, @SUCURSAL, …".
            cmd.CommandText = "INSERT INTO AUDITORIA (FECHAHORA, " & String.Join(", ", columnas) & ") VALUES (GETDATE(), @" & String.Join(", @", columnas) & ")"
            For i As Integer = 0 To columnas.Length - 1
                ' AddWithValue takes the parameter's type from each value, so the string fields go
                ' as text while cantidad, accion, the two flags and the codes go as numbers and
                ' bits.
                cmd.Parameters.AddWithValue("@" & columnas(i), valores(i))
            Next
            ' The insert runs on whatever connection and transaction the caller has already set on
            ' cmd. If it throws, the Clear below is skipped.
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
        End Sub
    End Class
End Namespace
