' The part that a calling form plays: under es-PY, each acopio of the company's branch with its header and orders.
' dotnet run --project example -- <empresa> <sucursal>, with ACOPIO_BD naming the database.
Module Program
    Sub Main(ByVal args As String())
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Dim acopio As New SentAcopio.Acopio
        For Each codigo As DataRow In acopio.RecorrerCodigo(CLng(args(0)), CLng(args(1))).Rows
            Console.WriteLine("Acopio " & codigo("CODACOPIO"))
            For Each cabecera As DataRow In acopio.RecorrerDescripcion(codigo("CODACOPIO")).Rows
                Console.WriteLine("  N° " & cabecera("NUMACOPIO") & " · " & cabecera("DESCOMPROBANTE") & " · " & cabecera("FECHAACOPIO") &
                                  " · vendedor " & cabecera("DESVENDEDOR") & " · sucursal " & cabecera("DESSUCURSAL") & " · chofer " & cabecera("DESCHOFER"))
                Exit For
            Next
            For Each pedido As DataRow In acopio.RecorrerDetalle(codigo("CODACOPIO")).Rows
                Console.WriteLine("  pedido " & pedido("NUMPEDIDO") & " · " & pedido("FECHAPEDIDO") & " · " & pedido("CLIENTE") &
                                  " · vendedor " & pedido("VENDEDOR") & " · total " & pedido("TOTALPEDIDO"))
            Next
        Next
    End Sub
End Module
