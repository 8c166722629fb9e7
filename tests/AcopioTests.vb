' Each test runs New Acopio under es-PY on a new SQLite database made from src/Esquema.sql with the rows below.
Public Class AcopioTests
    Implements IDisposable

    Const Filas As String = "
INSERT INTO SUCURSAL VALUES (1,'01','Central',NULL,1), (2,'02','San Lorenzo',1,1), (3,'03','Luque',NULL,1);
INSERT INTO TIPODEBITO VALUES (1,'Pago',1);
INSERT INTO TIPOCHEQUE VALUES (1,'Diferido',1);
INSERT INTO BANCO VALUES (1,'B01','Banco Uno',1), (2,'B02','Banco Dos',1);
INSERT INTO MONEDA VALUES (1,'GS','Guaraníes',1);
INSERT INTO CHEQUERA VALUES (1,'123',1,1,500);
INSERT INTO PROVEEDOR VALUES (1,'P1','Ruiz','Marta'), (2,'P2','Vera','José');
INSERT INTO ORDENPAGO VALUES (7,1,1,1), (8,1,2,1);
INSERT INTO DEBITOS (CODDEBITO, CODBANCO, NUMBOLETA, CODEMPRESA) VALUES (3,1,9001,1), (4,2,9002,1), (5,1,9003,2);
INSERT INTO ORDENPAGOCHEQUE (CODAFECTADA, CODDEBITO, NROORDEN, CODEMPRESA, IMPORTE, IMPORTEPAGO) VALUES (1,3,7,1,1000,400), (2,4,7,1,1000,250.5), (3,3,8,1,300,NULL);
INSERT INTO PAGORETENFACTURA VALUES (50,100), (50,20.5), (51,7);
INSERT INTO TIPOCOMPROBANTE VALUES (1,'REM','Remisión');
INSERT INTO CHOFERES VALUES (1,'C1','Benítez Juan');
INSERT INTO VENDEDOR VALUES (1,'V1','Acosta Rosa',1,1,1), (2,'V2','Pérez Luis',1,1,1), (3,'V3','Benítez Ana',1,1,0), (4,'V4','Zárate Eva',1,2,1);
INSERT INTO CLIENTES VALUES (1,'Gómez','Ana'), (2,'Duarte','Carlos');
INSERT INTO ACOPIO VALUES (10,'0010',1,1,'2026-12-14',1,1,1), (11,'0011',1,2,'2026-12-15',1,2,1), (12,'0012',1,2,'2026-12-15',1,3,1), (13,'0013',1,2,'2026-12-15',2,1,1);
INSERT INTO PEDIDO VALUES (100,'100',1,0,100000,10000,0,'2026-12-13',1,1,1), (101,'9',1,500.5,1000,100,50,'2026-12-12',2,2,1),
  (102,'102',0,0,2000,200,0,'2026-12-11',2,1,1), (103,'20',NULL,0,300,30,0,'2026-12-10',1,2,1), (104,'5',0,0,1,0,0,'2026-12-10',1,1,2);
INSERT INTO ACOPIODETALLE VALUES (10,100), (10,101);
INSERT INTO PRODUCTOSUCURSAL VALUES (1,1,25), (2,1,NULL);"

    ''' <summary>
    ''' GetTempFileName creates an empty file, and SQLite opens an empty file as a new database, so
    ''' each test gets its own database.
    ''' </summary>
    ReadOnly archivo As String = Path.GetTempFileName()
    ReadOnly acopio As Acopio

    Public Sub New()
        ' The culture is set anew on each construction, because the first test switches it to
        ' ko-KR partway through.
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
        ' ABD.Abrir fills an empty connection string from ACOPIO_BD, so this points the whole data
        ' layer at the test's file. It is set before any connection opens.
        Environment.SetEnvironmentVariable("ACOPIO_BD", "Data Source=" & archivo)
        ' The schema and the seed rows go through one raw SQLite command, not through the stub, so
        ' they are run as SQLite reads them without any translation.
        Valor(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Esquema.sql")) & Filas)
        acopio = New Acopio
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections can keep the file open. Clearing the pools first lets
        ' File.Delete remove it.
        SqliteConnection.ClearAllPools()
        File.Delete(archivo)
    End Sub

    ''' <summary>
    ''' This bypasses the stub, so the checks are written in SQLite (group_concat, ||). It returns
    ''' the first column of the first row, and SQLite integers come back as Long, hence 9010L.
    ''' </summary>
    Private Function Valor(ByVal sql As String) As Object
        Using cnn As New SqliteConnection("Data Source=" & archivo)
            cnn.Open()
            Using cmd = cnn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The first array names the columns and each later array is one row. Columns added by name
    ''' alone are String, so amounts travel as text such as "1.500.000,50".
    ''' </summary>
    Private Function Ordenes(ByVal ParamArray filas()() As String) As DataTable
        Dim tabla As New DataTable
        For Each nombre In filas(0)
            tabla.Columns.Add(nombre)
        Next
        For Each fila In filas.Skip(1)
            tabla.Rows.Add(fila)
        Next
        Return tabla
    End Function

    ''' <summary>
    ''' Only the order table, the currency code and impchq vary between calls. The audited values in
    ''' the first test, such as document 9010, account "123" and the date 20/12/2026, come from the
    ''' fixed arguments here.
    ''' </summary>
    Private Function Insertar(ByVal detalle As DataTable, ByVal codmoneda As String, ByVal impchq As Int64) As Boolean
        Return acopio.Insertar(1, "123", 9010, 1, "15/12/2026", "1500300.50", "1234567", "Ana", "Gómez", "", "", "Marta Ruiz", "1", "1", 2, 1, 1,
                               "20/12/2026", 0, detalle, codmoneda, 1, impchq)
    End Function

    ' The state of the connection that Acopio keeps in its field of that name.
    Private Function Conexion(ByVal nombre As String) As ConnectionState
        ' This reads a private instance field by name through reflection. If the field is renamed,
        ' GetField gives Nothing and the test fails with a null reference at run time, not at
        ' compile time.
        Return CType(GetType(Acopio).GetField(nombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(acopio), SqlClient.SqlConnection).State
    End Function

    ' The column's values over the reader's rows; the reader is closed after.
    Private Shared Function Leer(ByVal dr As SqlClient.SqlDataReader, ByVal nombre As String) As List(Of String)
        Dim valores As New List(Of String)
        While dr.Read()
            valores.Add(dr(nombre))
        End While
        ' The tests that check Conexion afterwards expect Acopio's connection to be closed once
        ' this reader closes.
        dr.Close()
        Return valores
    End Function

    Private Shared Function Columna(ByVal tabla As DataTable, ByVal nombre As String) As Object()
        ' The values stay as Object, so each assertion must use the column's real type: strings
        ' for text columns, and Decimal for numbers filled through the stub's adapter.
        Return tabla.Rows.Cast(Of DataRow).Select(Function(r) r(nombre)).ToArray()
    End Function

    <Fact>
    Public Sub Insertar_registra_el_cheque_sus_ordenes_y_la_auditoria()
        ' Column lookups in a DataTable ignore case, so "nrorden" serves. Under es-PY,
        ' "1.500.000,50" stands for 1500000.5, which is the value found stored below.
        Dim detalle = Ordenes({"nrorden", "IMPORTE", "IMPORTEPAGO"}, {"7", "1.500.000,50", "1.500.000,50"}, {"8", "300", "300"})
        Assert.True(Insertar(detalle, "1", 1))
        ' The seed holds debits 3, 4 and 5, and 5 belongs to company 2. The new debit is therefore
        ' 6: one more than the highest code over all companies.
        Assert.Equal(9010L, Valor("SELECT NUMBOLETA FROM DEBITOS WHERE CODDEBITO = 6"))
        ' The cheque book is seeded at 500, and an insert with impchq 1 moves it to 501.
        Assert.Equal(501L, Valor("SELECT ULTIMONUMERO FROM CHEQUERA"))
        ' The seed holds CODAFECTADA 1 to 3, so the two orders take 4 and 5, in the order of the
        ' detalle rows (7, then 8).
        Assert.Equal("4:7:1500000.5:1500000.5 5:8:300:300", CStr(Valor("SELECT group_concat(CODAFECTADA || ':' || NROORDEN || ':' || IMPORTE || ':' || IMPORTEPAGO, ' ') FROM ORDENPAGOCHEQUE WHERE CODDEBITO = 6")))
        ' Sucursal 1 is Central, debit type 1 is Pago, bank 1 is Banco Uno and currency "1" is
        ' Guaraníes. IMPORTE 1500300.5 comes from the fixed "1500300.50", and CANTIDAD 2 equals
        ' the two order rows.
        Assert.Equal("Central|Tipo Débito = Pago Beneficiario = Marta Ruiz Tipo de Cheque = Diferido|9010 Cuenta = 123 Banco = Banco Uno Fecha Vencimiento = 20/12/2026|Guaraníes|1500300.5|2",
                     CStr(Valor("SELECT SUCURSAL || '|' || DESCRIPCION || '|' || DOCUMENTO || '|' || MONEDA || '|' || IMPORTE || '|' || CANTIDAD FROM AUDITORIA")))

        ' Without impchq the cheque book keeps its number; a currency that is not in MONEDA is audited blank;
        ' the machine's culture changes nothing.
        CultureInfo.CurrentCulture = New CultureInfo("ko-KR")
        ' Currency "9" has no row in MONEDA, and impchq 0 leaves the cheque book alone. The amount
        ' "10" reads the same in any culture.
        Assert.True(Insertar(Ordenes({"nrorden", "IMPORTE", "IMPORTEPAGO"}, {"7", "10", "10"}), "9", 0))
        Assert.Equal(501L, Valor("SELECT ULTIMONUMERO FROM CHEQUERA"))
        ' After debit 6 and order links 4 and 5, this insert makes debit 7 and link 6.
        Assert.Equal(6L, Valor("SELECT CODAFECTADA FROM ORDENPAGOCHEQUE WHERE CODDEBITO = 7"))
        ' CANTIDAD = 1 picks out the second audit row, the one written for the single-order
        ' insert.
        Assert.Equal("", CStr(Valor("SELECT MONEDA FROM AUDITORIA WHERE CANTIDAD = 1")))
    End Sub

    <Fact>
    Public Sub Insertar_que_falla_deshace_todo_y_devuelve_False()
        ' This detalle has no IMPORTEPAGO column, so the insert fails partway.
        Assert.False(Insertar(Ordenes({"nrorden", "IMPORTE"}, {"7", "10"}), "1", 1))
        ' The debit, the order link, the audit row and the cheque-book number are all left as
        ' seeded. This shows every step of Insertar shares one transaction.
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM DEBITOS WHERE CODDEBITO = 6"))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM ORDENPAGOCHEQUE WHERE CODDEBITO = 6"))
        Assert.Equal(0L, Valor("SELECT COUNT(*) FROM AUDITORIA"))
        Assert.Equal(500L, Valor("SELECT ULTIMONUMERO FROM CHEQUERA"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigo_lista_los_cheques_de_la_empresa_con_su_banco()
        Dim tabla = acopio.DsRecorrerCodigo(1).Tables(0)
        ' Debit 5 belongs to company 2, so only 3 and 4 come back.
        Assert.Equal({"3", "4"}, Columna(tabla, "CODDEBITO"))
        Assert.Equal({"B01", "B02"}, Columna(tabla, "NUMBANCO"))
    End Sub

    <Fact>
    Public Sub Cabecera_del_acopio()
        Dim fila = acopio.DsRecorrerDescripcion("10", 1).Tables(0).Rows(0)
        ' The acopio's date is seeded as '2026-12-14' and expected back as the text "14/12/2026".
        Assert.Equal(New Object() {"0010", "REM", "Remisión", "Acosta Rosa", "14/12/2026"}, {fila("NUMACOPIO"), fila("NUMTIPOCOMPRO"), fila("DESCOMPROBANTE"), fila("DESVENDEDOR"), fila("FECHAACOPIO")})
        fila = acopio.RecorrerDescripcion(10).Rows(0)
        Assert.Equal(New Object() {"0010", "Acosta Rosa", "Central", "Benítez Juan", "14/12/2026"}, {fila("NUMACOPIO"), fila("DESVENDEDOR"), fila("DESSUCURSAL"), fila("DESCHOFER"), fila("FECHAACOPIO")})
        ' An unknown code gives an empty table rather than an error, in both lookups.
        Assert.Empty(acopio.DsRecorrerDescripcion("99", 1).Tables(0).Rows)
        Assert.Empty(acopio.RecorrerDescripcion(99).Rows)
    End Sub

    <Fact>
    Public Sub SaldoOrdenPagoCheque_suma_los_otros_cheques_no_emitidos()
        ' Order 7 has debit 3 paying 400 and debit 4 paying 250.5. With 99 excluded (no such
        ' debit), the sum is 650.5; excluding debit 3 leaves 250.5.
        Assert.Equal(650.5D, CDec(acopio.SaldoOrdenPagoCheque(7, 99, 1)))
        Assert.Equal(250.5D, CDec(acopio.SaldoOrdenPagoCheque(7, 3, 1)))
        ' Order 8's only cheque has IMPORTEPAGO NULL and IMPORTE 300, and the result is 300.
        Assert.Equal(300D, CDec(acopio.SaldoOrdenPagoCheque(8, 99, 1)))
        ' With the only cheque of order 8 excluded, the result is the text "0", not a number.
        Assert.Equal("0", acopio.SaldoOrdenPagoCheque(8, 3, 1))
        ' 9002 is debit 4's NUMBOLETA. Once it is recorded as issued, order 7 counts only debit
        ' 3's 400.
        Valor("INSERT INTO CHEQUEEMITIDO VALUES (9002)")
        Assert.Equal(400D, CDec(acopio.SaldoOrdenPagoCheque(7, 99, 1)))
    End Sub

    <Fact>
    Public Sub SaldoPagoRetenFactura_suma_lo_pagado()
        ' Order 50 has payments of 100 and 20.5, giving 120.5. Order 52 has none and gives the
        ' text "0".
        Assert.Equal(120.5D, CDec(acopio.SaldoPagoRetenFactura(50, 1)))
        Assert.Equal("0", acopio.SaldoPagoRetenFactura(52, 1))
    End Sub

    <Fact>
    Public Sub Detalle_del_cheque_con_sus_proveedores()
        Dim proveedores = Leer(acopio.drDetalle(3), "DESPRO")
        Assert.Equal(ConnectionState.Closed, Conexion("cnn"))
        ' Debit 3 is linked to order 7 (provider Ruiz) and order 8 (provider Vera). The names are
        ' sorted before comparing, since the reader's row order is not fixed.
        Assert.Equal({"Ruiz, Marta", "Vera, José"}, proveedores.Order())
        Dim tabla = acopio.DsDetalle(3)
        Dim fila = tabla.Select("NROORDEN = 7")(0)
        Assert.Equal({"P1", "Ruiz, Marta", "GS", 400D, 1000D}, {fila("NUMPROVEEDOR"), fila("DESPROVEEDOR"), fila("NUMMONEDA"), fila("IMPORTEPAGO"), fila("IMPORTE")})
        fila = tabla.Select("NROORDEN = 8")(0)
        ' Order 8's NULL IMPORTEPAGO comes back as 0.
        Assert.Equal({"Vera, José", 0D, 300D}, {fila("DESPROVEEDOR"), fila("IMPORTEPAGO"), fila("IMPORTE")})
    End Sub

    <Fact>
    Public Sub DsConciliar_da_los_pedidos_libres_y_los_del_acopio()
        Dim tabla = acopio.DsConciliar("", 1)
        ' Pedidos 102 and 103 (numbered "20") belong to no acopio, and 104 belongs to company 2.
        ' Client names are joined here without a separator.
        Assert.Equal({"102", "20"}, Columna(tabla, "NUMPEDIDO"))
        Assert.Equal({"DuarteCarlos", "GómezAna"}, Columna(tabla, "CLIENTE"))
        ' The second argument is SQL text added to the query, with P standing for PEDIDO.
        Assert.Equal({"20"}, Columna(acopio.DsConciliar(" AND P.CODVENDEDOR = 2", 1), "NUMPEDIDO"))
        tabla = acopio.DsConciliar("", 1, 10)
        Assert.Equal({"100", "102", "9", "20"}, Columna(tabla, "NUMPEDIDO"))
        ' 102 is seeded with 2000 and 200, giving 2200, and 103 with 300 and 30, giving 330.
        Assert.Equal({110000D, 2200D, 1550.5D, 330D}, Columna(tabla, "TOTALPEDIDO"))
        ' The third row is pedido "9", seeded as '2026-12-12'.
        Assert.Equal("12/12/2026", CStr(tabla.Rows(2)("FECHAPEDIDO")))
    End Sub

    <Fact>
    Public Sub Rango2_busca_un_campo_por_codigo_y_empresa()
        Assert.Equal("Pérez Luis", acopio.rango2("DESVENDEDOR", "VENDEDOR", "CODVENDEDOR", "2", 1, "AND ESTADO = 1"))
        ' Seller 3 is left out by the extra condition, and a miss gives "0" rather than "".
        Assert.Equal("0", acopio.rango2("DESVENDEDOR", "VENDEDOR", "CODVENDEDOR", "3", 1, "AND ESTADO = 1"))
        ' The search column can be any column; here it is the seller's number instead of the code.
        Assert.Equal("Pérez Luis", acopio.rango2("DESVENDEDOR", "VENDEDOR", "NUMVENDEDOR", "V2", 1, ""))
    End Sub

    <Fact>
    Public Sub RecorrerCodigo_da_los_acopios_de_la_sucursal_y_de_las_suyas()
        ' Acopio codes come back as Decimal because the stub's adapter turns integers into
        ' Decimal.
        Assert.Equal({10D, 11D}, Columna(acopio.RecorrerCodigo(1, 1), "CODACOPIO"))
    End Sub

    <Fact>
    Public Sub RecorrerDetalle_da_los_pedidos_del_acopio()
        Dim tabla = acopio.RecorrerDetalle(10)
        Assert.Equal({"100", "9"}, Columna(tabla, "NUMPEDIDO"))
        ' Unlike DsConciliar, names here are joined as "surname, name".
        Assert.Equal({"Gómez, Ana", "Duarte, Carlos"}, Columna(tabla, "CLIENTE"))
        Assert.Equal({"Acosta Rosa", "Pérez Luis"}, Columna(tabla, "VENDEDOR"))
        Assert.Equal({110000D, 1550.5D}, Columna(tabla, "TOTALPEDIDO"))
        Assert.Equal("13/12/2026", CStr(tabla.Rows(0)("FECHAPEDIDO")))
    End Sub

    <Fact>
    Public Sub CargarVendedores_da_los_activos_de_la_sucursal()
        Dim vendedores = Leer(acopio.CargarVendedores(1, 1), "DESVENDEDOR")
        Assert.Equal(ConnectionState.Closed, Conexion("cnn"))
        ' Benítez Ana is inactive and Zárate Eva is tied to another branch, so neither appears.
        Assert.Equal({"Acosta Rosa", "Pérez Luis"}, vendedores)
    End Sub

    <Fact>
    Public Sub Producto_Sucursal_da_la_cantidad()
        Dim dr = acopio.Producto_Sucursal(1, 1)
        Assert.True(dr.Read())
        ' The reader hands SQLite's integer through as Long. Only the adapter's Fill turns numbers
        ' into Decimal.
        Assert.Equal(25L, dr("CANTIDAD"))
        dr.Close()
        dr = acopio.Producto_Sucursal(2, 1)
        Assert.True(dr.Read())
        ' Product 2's NULL quantity comes back as 0.
        Assert.Equal(0L, dr("CANTIDAD"))
        dr.Close()
        ' Closing both readers leaves Acopio's sqlc connection closed.
        Assert.Equal(ConnectionState.Closed, Conexion("sqlc"))
    End Sub
End Class
