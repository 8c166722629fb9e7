Imports System.Data.SqlClient
''' <summary>
''' Each query method overwrites the shared fields below, so one instance must not run two calls at
''' once, and a value read from a field after a call belongs only to the latest call. Numeric
''' arguments are joined into the SQL text, while most text values go in as parameters.
''' </summary>
Public Class Acopio
    Dim sql As String
    Dim ser As New BD.ABD
    ''' <summary>
    ''' The constructor creates this connection once. RecorrerCodigo, RecorrerDescripcion,
    ''' RecorrerDetalle and Producto_Sucursal reuse it through ser.Abrir(sqlc) and ser.Cerrar(sqlc).
    ''' </summary>
    Dim sqlc As SqlConnection
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Some methods replace this command with a new SqlCommand. RecorrerCodigo and the methods
    ''' after it only reset Connection and CommandText on the instance the field holds at that
    ''' moment.
    ''' </summary>
    Dim cmd As New SqlClient.SqlCommand
    Dim ds As DataSet
    Dim dr, dar As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim dtCodigo, dtCodigo2 As DataTable
    Dim i As Integer
    Dim dtDescripcion, dtDetalle As DataTable
    ''' <summary>
    ''' DsDetalle clears and refills this table and returns it. Inside Insertar, the parameter with
    ''' the same name hides this field, so Insertar reads the caller's table instead.
    ''' </summary>
    Dim detordenpago As New DataTable("DETALLE")
    Dim detOrdenes As New DataTable("DETALLE")

    ''' <summary>
    ''' The Recorrer* methods clear and refill these tables rather than creating new ones. The
    ''' caller therefore gets the same DataTable instance each time, and a table it kept from an
    ''' earlier call changes on the next call.
    ''' </summary>
    Public Sub New()
        ser = New BD.ABD
        dtCodigo = New DataTable("CODIGO")
        dtCodigo2 = New DataTable("DETALLE")
        dtDescripcion = New DataTable("DESCRIPCION")
        dtDetalle = New DataTable("DETALLE")
        sqlc = New SqlConnection()
    End Sub

    ''' <summary>
    ''' Inserts one DEBITOS row and one ORDENPAGOCHEQUE row per detail row, then writes an audit
    ''' entry, all in one transaction. It returns True only after Commit. Any exception rolls
    ''' everything back and returns False.
    ''' </summary>
    Function Insertar(ByVal Codbanco As Int64, ByVal numcuenta As String, ByVal numboleta As Int64, ByVal CodtipoDebito As Int64, ByVal FECHA As String, ByVal Importe As String,
                      ByVal numcedula As String, ByVal nombre As String, ByVal apellido As String, ByVal autorizado As String, ByVal CIAutorizado As String,
                      ByVal nombrebene As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codusuario As Integer, ByVal codempresa As Integer,
                      ByVal tipocheque As Integer, ByVal fechavencimiento As String, ByVal debitado As Integer, ByVal detordenpago As DataTable, codmoneda As String, codsucursal As Int64, impchq As Int64) As Boolean

        Dim BAsSerial As New BD.ABD
        ' The connection lands in the shared cnn field. The Finally block passes it to Cerrar on
        ' every path, after the return value is already set.
        cnn = BAsSerial.Abrir

        ' This local command hides the cmd field. The same command carries the transaction through
        ' the debit insert, each detail insert and the audit call.
        Dim cmd As SqlClient.SqlCommand = cnn.CreateCommand()

        ' The new key is taken through sentfuncion before the transaction starts, as the current
        ' highest codDebito plus one. For example, a highest value of 41 gives the new debit 42.
        ' The detail rows reuse this value as CODDEBITO.
        Dim codigo As Int64 = sentfuncion.Maximo("codDebito", "Debitos") + 1

        ' The transaction name given here is the one Rollback uses below.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "DebitosInsertar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Both branches compute @NUMERO from CHEQUERA as ULTIMONUMERO + 1, or 1 when it is
            ' NULL. Only when impchq = 1 is the UPDATE appended to store it. For example, a last
            ' number of 150 becomes 151 in CHEQUERA. In the other branch the chequebook counter is
            ' left as it is.
            If impchq = 1 Then
                sql = "DECLARE @NUMERO numeric(9) " & vbCrLf
                sql += "set @NUMERO = (SELECT " & vbCrLf
                sql += "isnull(D.ULTIMONUMERO+1,1) AS ULTIMO " & vbCrLf
                sql += "FROM CHEQUERA D WHERE D.codempresa = " & codempresa & " " & vbCrLf
                sql += "And D.NUMCUENTA = @NUMCUENTA " & vbCrLf
                sql += "AND D.CODTIPOCHEQUE = " & tipocheque & " AND D.CODBANCO = " & Codbanco & ") " & vbCrLf
                sql += "INSERT INTO DEBITOS (CODDEBITO, NUMCUENTA, CODBANCO, CODTIPODEBITO, NUMBOLETA, FECHA, IMPORTE, NUMCEDULA, NOMBRE, APELLIDO, AUTORIZADO, CIAUTORIZADO, " & vbCrLf
                sql += " NOMBREBENE, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODTIPOCHEQUE, FECHAVENCIMIENTO, DEBITADO, ANULADO) " & vbCrLf
                ' CODDEBITO, CODBANCO, CODTIPODEBITO and NUMBOLETA are joined into the text as
                ' numbers. The free-text fields use the @ parameters added below.
                sql += " VALUES ( " & codigo & " , @NUMCUENTA, " & Codbanco & " , " & CodtipoDebito & " , " & numboleta & ", @FECHA, @IMPORTE, @NUMCEDULA, " & vbCrLf
                sql += "@NOMBRE, @APELLIDO, @AUTORIZADO, @CIAUTORIZADO, @NOMBREBENE, " & vbCrLf
                sql += " @COTIZACION1, @COTIZACION2, " & codusuario & ", " & codempresa & ", GETDATE (), " & tipocheque & ",  " & vbCrLf
                sql += " @FECHAVENCIMIENTO, " & debitado & ", 0)" & vbCrLf
                sql += "UPDATE CHEQUERA SET ULTIMONUMERO =  @numero " & vbCrLf
                sql += "WHERE CODTIPOCHEQUE = " & tipocheque & " AND CODEMPRESA = " & codempresa & " " & vbCrLf
                sql += "AND NUMCUENTA = @NUMCUENTA AND CODBANCO = " & Codbanco & ""
            Else
                sql = "DECLARE @NUMERO numeric(9) " & vbCrLf
                sql += "set @NUMERO = (SELECT " & vbCrLf
                sql += "isnull(D.ULTIMONUMERO+1,1) AS ULTIMO " & vbCrLf
                sql += "FROM CHEQUERA D WHERE D.codempresa = " & codempresa & " " & vbCrLf
                sql += "And D.NUMCUENTA = @NUMCUENTA " & vbCrLf
                sql += "AND D.CODTIPOCHEQUE = " & tipocheque & " AND D.CODBANCO = " & Codbanco & ") " & vbCrLf
                sql += "INSERT INTO DEBITOS (CODDEBITO, NUMCUENTA, CODBANCO, CODTIPODEBITO, NUMBOLETA, FECHA, IMPORTE, NUMCEDULA, NOMBRE, APELLIDO, AUTORIZADO, CIAUTORIZADO, " & vbCrLf
                sql += " NOMBREBENE, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODTIPOCHEQUE, FECHAVENCIMIENTO, DEBITADO, ANULADO) " & vbCrLf
                sql += " VALUES ( " & codigo & " , @NUMCUENTA, " & Codbanco & " , " & CodtipoDebito & " , " & numboleta & ", @FECHA, @IMPORTE, @NUMCEDULA, " & vbCrLf
                sql += "@NOMBRE, @APELLIDO, @AUTORIZADO, @CIAUTORIZADO, @NOMBREBENE, " & vbCrLf
                sql += " @COTIZACION1, @COTIZACION2, " & codusuario & ", " & codempresa & ", GETDATE (), " & tipocheque & ", " & vbCrLf
                sql += " @FECHAVENCIMIENTO, " & debitado & ", 0)"
            End If
            ' If() turns a Nothing argument into an empty string, so every parameter gets a value.
            ' AddWithValue sends these as text, and SQL Server converts them to each column's
            ' type.
            cmd.Parameters.AddWithValue("@NUMCUENTA", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@FECHA", If(FECHA, ""))
            cmd.Parameters.AddWithValue("@IMPORTE", If(Importe, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@NUMCEDULA", If(numcedula, ""))
            cmd.Parameters.AddWithValue("@NOMBRE", If(nombre, ""))
            cmd.Parameters.AddWithValue("@APELLIDO", If(apellido, ""))
            cmd.Parameters.AddWithValue("@AUTORIZADO", If(autorizado, ""))
            cmd.Parameters.AddWithValue("@CIAUTORIZADO", If(CIAutorizado, ""))
            cmd.Parameters.AddWithValue("@NOMBREBENE", If(nombrebene, ""))
            cmd.Parameters.AddWithValue("@FECHAVENCIMIENTO", If(fechavencimiento, ""))
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The loop reuses this command and adds @COTIZACION1, @COTIZACION2 and @IMPORTE again.
            ' Without clearing first, those names would be declared twice and the next command
            ' would fail.
            cmd.Parameters.Clear()


            Dim orden As Int64
            ' Each detail row must have nrorden, IMPORTE and IMPORTEPAGO columns. An empty table
            ' inserts no ORDENPAGOCHEQUE rows, but the debit is still committed and audited with a
            ' count of 0.
            For i As Integer = 0 To detordenpago.Rows.Count - 1
                ' Turns an amount with dot thousands separators and a comma decimal into SQL form,
                ' so "1.234,50" becomes "1234.50". A DBNull cell cannot convert to String. The
                ' outer Catch then rolls the whole insert back.
                Dim importe_ As String = detordenpago.Rows(i).Item("IMPORTE")
                importe_ = importe_.Replace(".", "")
                importe_ = importe_.Replace(",", ".")
                Dim importepago As String = detordenpago.Rows(i).Item("IMPORTEPAGO")
                importepago = importepago.Replace(".", "")
                importepago = importepago.Replace(",", ".")
                sql = ""
                ' The query runs on the transacted command, so it sees rows this loop already
                ' inserted. If the stored maximum is 10, the first detail row gets 11 and the next
                ' gets 12.
                sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM ORDENPAGOCHEQUE"
                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                ' On an empty table MAX returns NULL and adding 1 to it throws. The empty Catch
                ' swallows that, and orden keeps its previous value.
                Try
                    dr.Read()
                    orden = dr("MAXAFECTADA") + 1
                Catch
                Finally
                    dr.Close()
                    ' When nothing was ever assigned, orden is still 0 and becomes 1. A failure on
                    ' a later row would leave the previous row's number in place.
                    If orden = 0 Then
                        orden = 1
                    End If
                End Try
                sql = ""
                sql = "INSERT INTO ORDENPAGOCHEQUE(CODAFECTADA, CODDEBITO, NROORDEN, CODEMPRESA, " & vbCrLf
                sql += "CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, IMPORTEPAGO) " & vbCrLf
                sql += "VALUES (" & orden & ", " & codigo & ", @NROORDEN, " & vbCrLf
                sql += "" & codempresa & ", @CODMONEDA, " & vbCrLf
                sql += "@COTIZACION1, @COTIZACION2, " & vbCrLf
                sql += "@IMPORTE, @IMPORTEPAGO)"

                cmd.Parameters.AddWithValue("@NROORDEN", detordenpago.Rows(i).Item("nrorden"))
                cmd.Parameters.AddWithValue("@CODMONEDA", If(codmoneda, ""))
                cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
                cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
                cmd.Parameters.AddWithValue("@IMPORTE", If(importe_, ""))
                cmd.Parameters.AddWithValue("@IMPORTEPAGO", If(importepago, ""))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            ' The descriptions are looked up through Descripcion_Tabla. The call receives the
            ' transacted command and runs before Commit, so an exception from it also undoes the
            ' debit and its detail rows.
            auditoria.InsertarMovimiento("Carga de Cheques", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa), "Tipo Débito = " & sentfuncion.Descripcion_Tabla("DESTIPODEBITO", "TIPODEBITO", "CODTIPODEBITO", CodtipoDebito, codempresa) & " Beneficiario = " & nombrebene & " Tipo de Cheque = " & sentfuncion.Descripcion_Tabla("DESTIPOCHEQUE", "TIPOCHEQUE", "CODTIPOCHEQUE", tipocheque, codempresa), numboleta & " Cuenta = " & numcuenta & " Banco = " & sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO", Codbanco, codempresa) & " Fecha Vencimiento = " & fechavencimiento, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, FECHA, FECHA, "", Importe, detordenpago.Rows.Count, 1, False, False, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' Both the rollback path and a failing rollback end in False. The message box shows
            ' the full exception text to the user.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("DebitosInsertar")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            BAsSerial.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per debit of the company, joined to its bank for NUMBANCO. On an error the
    ''' message is shown and the DataSet is still returned, empty or partly filled.
    ''' </summary>
    Function DsRecorrerCodigo(ByVal cod_empresa As Int64) As DataSet
        Dim BAs As New BD.ABD
        cnn = BAs.Abrir
        Try
            sql = "SELECT RTRIM(D.CODDEBITO) As CODDEBITO, D.CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO FROM Debitos D, BANCO B WHERE D.CODEMPRESA = " & cod_empresa & " AND D.CODBANCO=B.CODBANCO"
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            BAs.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the ACOPIO header with its voucher type and seller, with the date in style 103
    ''' (dd/mm/yyyy). The INNER JOIN to ACOPIODETALLE gives one row per detail line, and no row when
    ''' there is none. There is no Try here, so an exception from Fill reaches the caller and skips
    ''' Cerrar.
    ''' </summary>
    Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As String, ByVal codigo_empresa As Int64) As DataSet
        Dim BAs As New BD.ABD
        cnn = BAs.Abrir
        sql = ""
        sql = "SELECT RTRIM(A.CODACOPIO) AS CODACOPIO, RTRIM(A.NUMACOPIO) AS NUMACOPIO, " & vbCrLf
        sql += " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbCrLf
        sql += " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & vbCrLf
        sql += " RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf
        sql += " ISNULL(CONVERT(VARCHAR(10),A.FECHAACOPIO,103),'') AS FECHAACOPIO " & vbCrLf
        sql += " FROM ACOPIO A " & vbCrLf
        sql += " INNER JOIN ACOPIODETALLE AD ON AD.CODACOPIO = A.CODACOPIO " & vbCrLf
        sql += " INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf
        sql += " INNER JOIN VENDEDOR VD ON A.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf
        sql += " WHERE A.CODACOPIO = @CODIGO AND A.CODEMPRESA = " & codigo_empresa & " "
        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODIGO", If(codigo_de_busqueda, ""))
        ds = New DataSet
        da.Fill(ds)
        BAs.Cerrar(cnn)
        Return ds
    End Function

    ''' <summary>
    ''' Totals what other debits already put toward payment order Nro_Orden. The order's own
    ''' codDebito is excluded, as is any debit whose NUMBOLETA is found in CHEQUEEMITIDO. The CASE
    ''' uses SUM(IMPORTE) only when every IMPORTEPAGO is NULL. Rows of 100 and 50 with NULL payments
    ''' give 150, while payments of 80 and NULL give 80.
    ''' </summary>
    Function SaldoOrdenPagoCheque(ByVal Nro_Orden As Int64, ByVal codDebito As Int64, ByVal empCodigo As Int64) As String
        Dim BAs As New BD.ABD
        cnn = BAs.Abrir
        sql = ""
        sql = " SELECT CASE WHEN SUM(C.IMPORTEPAGO) IS NULL " & vbCrLf
        sql += " THEN SUM(C.IMPORTE) " & vbCrLf
        sql += " ELSE ISNULL(SUM(C.IMPORTEPAGO),0) END AS CRED " & vbCrLf
        sql += " FROM ORDENPAGOCHEQUE C, DEBITOS D, ORDENPAGO OP " & vbCrLf
        sql += " WHERE C.CODDEBITO = D.CODDEBITO " & vbCrLf
        sql += " AND C.NROORDEN = OP.NROORDEN " & vbCrLf
        sql += " AND C.NROORDEN = " & Nro_Orden & "  " & vbCrLf
        sql += " AND C.CODEMPRESA = " & empCodigo & " " & vbCrLf
        sql += " AND C.CODDEBITO <> " & codDebito & " " & vbCrLf
        sql += " AND (SELECT COUNT(CE.NUMEROCHEQUE) " & vbCrLf
        sql += " FROM CHEQUEEMITIDO  CE " & vbCrLf
        sql += " WHERE CE.NUMEROCHEQUE = D.NUMBOLETA ) = 0 " & vbCrLf
        ' Grouping by the single filtered NROORDEN yields at most one row. No matching rows means
        ' the "0" branch. A NULL CRED fails the String conversion, shows a message and returns
        ' Nothing.
        sql += " GROUP BY C.NROORDEN "

        cmd = New SqlClient.SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader
        ' The reader returns inside Try, so Finally closes it and passes the connection to Cerrar
        ' before the value reaches the caller.
        Try
            If dr.HasRows Then
                While dr.Read
                    Return dr("CRED")
                End While
            Else
                Return "0"
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dr.Close()
            BAs.Cerrar(cnn)
        End Try
    End Function


    ''' <summary>
    ''' Sums IMPMONEDACOMPRA over the PAGORETENFACTURA rows of one purchase. Because of GROUP BY, a
    ''' purchase with no rows returns no row at all, which the code reports as "0".
    ''' </summary>
    Function SaldoPagoRetenFactura(ByVal Codcompra As Int64, ByVal empCodigo As Int64) As String
        Dim BAs As New BD.ABD
        cnn = BAs.Abrir
        sql = ""
        sql = "SELECT ISNULL(SUM(P.IMPMONEDACOMPRA),0) AS CRED " & vbCrLf
        sql += "FROM PAGORETENFACTURA P WHERE P.CODCOMPRA = " & Codcompra & " " & vbCrLf
        sql += "GROUP BY P.CODCOMPRA"
        cmd = New SqlClient.SqlCommand(sql, cnn)
        dr = cmd.ExecuteReader
        Try
            If dr.HasRows Then
                While dr.Read
                    Return dr("CRED")
                End While
            Else
                Return "0"
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dr.Close()
            BAs.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' The returned reader is still open on a fresh connection. CloseConnection makes closing the
    ''' reader close that connection, so the caller must close it. The local ser hides the ser
    ''' field.
    ''' </summary>
    Function drDetalle(ByVal Codigo_Busqueda As Int64) As SqlDataReader
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT OP.NROORDEN, OP.IMPORTE, O.NROORDEN, O.CODPROVEEDOR, P.NUMPROVEEDOR, " & vbCrLf
        sql += "RTRIM(P.APELLIDO)+', '+ RTRIM(P.NOMBRE) AS DESPRO " & vbCrLf
        sql += "FROM ORDENPAGOCHEQUE OP, ORDENPAGO O, PROVEEDOR P " & vbCrLf
        sql += "WHERE OP.NROORDEN = O.NROORDEN AND OP.CODEMPRESA = O.CODEMPRESA " & vbCrLf
        sql += "AND O.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf
        sql += "AND OP.CODDEBITO = " & Codigo_Busqueda & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Refills the shared detordenpago table and returns that same instance. IMPORTEPAGO comes back
    ''' as 0 when NULL, and NUMMONEDA comes back as an empty string when the order's currency has no
    ''' MONEDA row.
    ''' </summary>
    Function DsDetalle(ByVal Codigo_Busqueda As Int64) As DataTable
        detordenpago.Rows.Clear()
        Dim BAs As New BD.ABD
        cnn = BAs.Abrir
        sql = ""
        sql = "SELECT P.NUMPROVEEDOR AS NUMPROVEEDOR, O.CODPROVEEDOR AS CODPROVEEDOR, " & vbCrLf
        sql += "RTRIM(P.APELLIDO)+', '+ RTRIM(P.NOMBRE) AS DESPROVEEDOR, " & vbCrLf
        sql += " OP.NROORDEN AS NROORDEN, " & vbCrLf
        sql += " ISNULL((SELECT NUMMONEDA FROM MONEDA WHERE CODMONEDA = O.CODMONEDA),'') AS NUMMONEDA, " & vbCrLf
        sql += " ISNULL(OP.IMPORTEPAGO,0) AS IMPORTEPAGO, " & vbCrLf
        sql += " OP.IMPORTE AS IMPORTE " & vbCrLf
        sql += "FROM ORDENPAGOCHEQUE OP, ORDENPAGO O, PROVEEDOR P " & vbCrLf
        sql += "WHERE OP.NROORDEN = O.NROORDEN AND OP.CODEMPRESA = O.CODEMPRESA " & vbCrLf
        sql += "AND O.CODPROVEEDOR = P.CODPROVEEDOR " & vbCrLf
        sql += "AND OP.CODDEBITO = " & Codigo_Busqueda & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(detordenpago)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            BAs.Cerrar(cnn)
        End Try
        Return detordenpago
    End Function

    ''' <summary>
    ''' condicion is appended as raw SQL right after the company filter, so it must be empty or
    ''' start with AND. For example, " AND P.CODVENDEDOR = 5" gives "P.CODEMPRESA = 1 AND
    ''' P.CODVENDEDOR = 5". Each call builds a new table, so tables returned earlier do not change.
    ''' </summary>
    Function DsConciliar(ByVal condicion As String, ByVal codempresa As Long, Optional codAcopio As Long = 0) As DataTable
        dtCodigo2 = New DataTable
        dtCodigo2.Rows.Clear()
        Dim BAs As New BD.ABD
        cnn = BAs.Abrir

        sql = ""
        ' With codAcopio 0, only orders whose ACOPIO flag is not 1 are listed. Otherwise, the
        ' orders already in that ACOPIO come first, joined by UNION ALL with the open orders.
        ' UNION ALL keeps duplicates, so an order that matches both lists appears twice.
        If codAcopio = 0 Then
            sql = " SELECT P.CODPEDIDO AS CODPEDIDO, ISNULL(P.ACOPIO,0) AS ACOPIO," & vbCrLf
            sql += " RTRIM(ISNULL(P.NUMPEDIDO,'')) AS NUMPEDIDO, " & vbCrLf
            ' The order total is exenta + gravada + IVA - descuento. For example, 100 + 200 + 20 -
            ' 10 = 310.
            sql += " P.TOTALEXENTA + P.TOTALGRAVADA + P.TOTALIVA - P.TOTALDESCUENTO AS TOTALPEDIDO, " & vbCrLf
            sql += " CONVERT(VARCHAR(10), P.FECHAPEDIDO,103) AS FECHAPEDIDO,  " & vbCrLf
            sql += " RTRIM(ISNULL(M.APELLIDO,'')) + '' + RTRIM(ISNULL(M.NOMBRE,'')) AS CLIENTE, " & vbCrLf
            sql += " P.CODVENDEDOR, VE.NUMVENDEDOR AS NUMVENDEDOR, VE.DESVENDEDOR AS DESVENDEDOR" & vbCrLf
            sql += " FROM PEDIDO P " & vbCrLf
            sql += " INNER JOIN CLIENTES M ON M.CODCLIENTE = P.CODCLIENTE " & vbCrLf
            sql += " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = P.CODVENDEDOR " & vbCrLf
            sql += " WHERE ISNULL(P.ACOPIO,0) <> 1 AND P.CODEMPRESA = " & codempresa & condicion & " " & vbCrLf
            sql += " ORDER BY DESVENDEDOR, CAST(NUMPEDIDO AS NUMERIC(18)) "
        Else
            sql = "SELECT P.CODPEDIDO AS CODPEDIDO, ISNULL(P.ACOPIO,0) AS ACOPIO, " & vbCrLf
            sql += " RTRIM(ISNULL(P.NUMPEDIDO,'')) AS NUMPEDIDO, " & vbCrLf
            sql += " P.TOTALEXENTA + P.TOTALGRAVADA + P.TOTALIVA - P.TOTALDESCUENTO AS TOTALPEDIDO, " & vbCrLf
            sql += " CONVERT(VARCHAR(10), P.FECHAPEDIDO,103) AS FECHAPEDIDO,  " & vbCrLf
            sql += " RTRIM(ISNULL(M.APELLIDO,'')) + '' + RTRIM(ISNULL(M.NOMBRE,'')) AS CLIENTE, " & vbCrLf
            sql += " P.CODVENDEDOR, VE.NUMVENDEDOR AS NUMVENDEDOR, VE.DESVENDEDOR AS DESVENDEDOR, " & vbCrLf
            sql += " CAST(NUMPEDIDO AS NUMERIC(18)) AS NRO_ORDEN " & vbCrLf
            sql += " FROM PEDIDO P " & vbCrLf
            sql += " INNER JOIN CLIENTES M ON M.CODCLIENTE = P.CODCLIENTE " & vbCrLf
            sql += " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = P.CODVENDEDOR " & vbCrLf
            sql += " WHERE " & vbCrLf
            sql += " P.CODPEDIDO IN (SELECT CODPEDIDO FROM ACOPIODETALLE WHERE CODACOPIO = '" & codAcopio & "' ) " & vbCrLf
            sql += " UNION ALL " & vbCrLf
            sql += " SELECT P.CODPEDIDO AS CODPEDIDO, ISNULL(P.ACOPIO,0) AS ACOPIO, " & vbCrLf
            sql += " RTRIM(ISNULL(P.NUMPEDIDO,'')) AS NUMPEDIDO, " & vbCrLf
            sql += " P.TOTALEXENTA + P.TOTALGRAVADA + P.TOTALIVA - P.TOTALDESCUENTO AS TOTALPEDIDO, " & vbCrLf
            sql += " CONVERT(VARCHAR(10), P.FECHAPEDIDO,103) AS FECHAPEDIDO, " & vbCrLf
            sql += " RTRIM(ISNULL(M.APELLIDO,'')) + '' + RTRIM(ISNULL(M.NOMBRE,'')) AS CLIENTE, " & vbCrLf
            sql += " P.CODVENDEDOR, VE.NUMVENDEDOR AS NUMVENDEDOR, VE.DESVENDEDOR AS DESVENDEDOR, " & vbCrLf
            sql += " CAST(NUMPEDIDO AS NUMERIC(18)) AS NRO_ORDEN " & vbCrLf
            sql += " FROM PEDIDO P " & vbCrLf
            sql += " INNER JOIN CLIENTES M ON M.CODCLIENTE = P.CODCLIENTE " & vbCrLf
            sql += " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = P.CODVENDEDOR " & vbCrLf
            sql += " WHERE " & vbCrLf
            sql += " ISNULL(P.ACOPIO,0) <> 1 AND P.CODEMPRESA = " & codempresa & condicion & " " & vbCrLf
            sql += " ORDER BY DESVENDEDOR, NRO_ORDEN "

        End If

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo2)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            BAs.Cerrar(cnn)
        End Try
        Return dtCodigo2
    End Function

    ''' <summary>
    ''' A generic single-value lookup. The field, table, search column and condicion are joined in
    ''' as SQL text, and only the searched value is a parameter. For example,
    ''' ("DESBANCO","BANCO","NUMBANCO","12",1,"") reads rtrim(DESBANCO) from BANCO where NUMBANCO =
    ''' '12' and codempresa = 1.
    ''' </summary>
    Function rango2(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As Int64, ByVal condicion As String) As String
        Dim ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT rtrim(" & nombre_campo & ") AS rango2 FROM " & nombre_tabla & " where " & campo_buscado & " = @VALOR and codempresa = " & codigo_empresa & " " & condicion & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@VALOR", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader
            ' With no row, or a NULL value, dr("rango2") fails inside this Try. The Catch then
            ' returns 0, which the String return type turns into "0". Finally closes the reader
            ' and the connection on every path.
            Try
                dr.Read()
                Return dr("rango2")
            Catch
                Return 0
            Finally
                dr.Close()
                cnn.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Lists the ACOPIO codes of one company for a branch and for any branch whose
    ''' CODSUCURSALPERTENECE points to it. SucCodigo 3 covers branch 3 and the branches under 3.
    ''' </summary>
    Public Function RecorrerCodigo(ByVal codEmpresa As Int64, ByVal SucCodigo As Int64) As DataTable
        ser.Abrir(sqlc)
        dtCodigo.Rows.Clear()

        sql = ""
        sql = "SELECT A.CODACOPIO " & vbCrLf
        sql += "FROM ACOPIO A " & vbCrLf
        sql += "JOIN SUCURSAL S ON S.CODSUCURSAL = A.CODSUCURSAL " & vbCrLf
        sql += "WHERE A.CODEMPRESA = " & codEmpresa
        sql = sql & " AND (A.CODSUCURSAL = " & SucCodigo & " OR S.CODSUCURSALPERTENECE = " & SucCodigo & " )"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' The argument is compared with A.CODACOPIO as a quoted literal. Because of the INNER JOINs to
    ''' ACOPIODETALLE and CHOFERES, a record with no detail lines or no matching driver returns no
    ''' row. A record with several lines returns one row per line.
    ''' </summary>
    Public Function RecorrerDescripcion(ByVal codPedido As Int64) As DataTable
        ser.Abrir(sqlc)
        dtDescripcion.Rows.Clear()

        sql = ""
        sql = "SELECT RTRIM(A.CODACOPIO) AS CODACOPIO, RTRIM(A.NUMACOPIO) AS NUMACOPIO, " & vbCrLf
        sql += " A.CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbCrLf
        sql += " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, A.CODVENDEDOR, " & vbCrLf
        sql += " RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbCrLf
        sql += " A.CODSUCURSAL, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf
        sql += " RTRIM(S.DESSUCURSAL) AS DESSUCURSAL,  " & vbCrLf
        sql += " A.CODCHOFER, " & vbCrLf
        sql += " RTRIM(CH.NUMCHOFER) AS NUMCHOFER, RTRIM(CH.DESCHOFER) AS DESCHOFER, " & vbCrLf
        sql += " ISNULL(CONVERT(VARCHAR(10),A.FECHAACOPIO,103),'') AS FECHAACOPIO " & vbCrLf
        sql += " FROM ACOPIO A " & vbCrLf
        sql += " INNER JOIN ACOPIODETALLE AD ON AD.CODACOPIO = A.CODACOPIO " & vbCrLf
        sql += " INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf
        sql += " INNER JOIN VENDEDOR VD ON A.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf
        sql += " INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
        sql += " INNER JOIN CHOFERES CH ON CH.CODCHOFER = A.CODCHOFER " & vbCrLf
        sql += " WHERE A.CODACOPIO = '" & codPedido & "'  "

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Lists the orders linked to one ACOPIO, sorted by seller and by order number read as a
    ''' number. CLIENTE has no ISNULL here, unlike DsConciliar, so a NULL surname or name makes the
    ''' whole CLIENTE value NULL.
    ''' </summary>
    Public Function RecorrerDetalle(ByVal codAcopio As Long) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()

        sql = ""
        sql = "SELECT P.CODPEDIDO AS CODPEDIDO, ISNULL(P.ACOPIO,0) AS ACOPIO," & vbCrLf
        sql += " RTRIM(ISNULL(P.NUMPEDIDO,'')) AS NUMPEDIDO, " & vbCrLf
        sql += " P.TOTALEXENTA + P.TOTALGRAVADA + P.TOTALIVA - P.TOTALDESCUENTO AS TOTALPEDIDO, " & vbCrLf
        sql += " CONVERT(VARCHAR(10), P.FECHAPEDIDO,103) AS FECHAPEDIDO,  " & vbCrLf
        sql += "(RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS CLIENTE, RTRIM(VE.DESVENDEDOR) AS VENDEDOR " & vbCrLf
        sql += "FROM ACOPIODETALLE AD " & vbCrLf
        sql += "INNER JOIN PEDIDO P ON P.CODPEDIDO = AD.CODPEDIDO " & vbCrLf
        sql += " INNER JOIN CLIENTES C ON C.CODCLIENTE = P.CODCLIENTE " & vbCrLf
        sql += " INNER JOIN VENDEDOR VE ON VE.CODVENDEDOR = P.CODVENDEDOR " & vbCrLf
        sql += " WHERE AD.CODACOPIO = " & codAcopio & " " & vbCrLf
        sql += " order by DESVENDEDOR, CAST(NUMPEDIDO AS NUMERIC(18)) "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalle
    End Function
    ''VENDEDOR
    Public Function CargarVendedores(ByVal Codigo_Empresa As Int64, ByVal Codigo_Sucursal As Int64) As SqlDataReader
        ' Replaces the ser field, and later ser.Abrir(sqlc) calls use this new instance. Only
        ' active sellers (ESTADO = 1) of the given branch are returned. The caller must close the
        ' reader, which also closes its connection. On an error a message is shown and Nothing is
        ' returned.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CODVENDEDOR, RTRIM(NUMVENDEDOR) as NUMVENDEDOR, RTRIM(DESVENDEDOR) as DESVENDEDOR " & _
                " FROM VENDEDOR WHERE CodEmpresa = " & Codigo_Empresa & _
                " AND CODSUCURSALPERTENECE = " & Codigo_Sucursal & "  AND ESTADO = 1 ORDER BY DESVENDEDOR "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns a reader over the shared sqlc connection with CloseConnection. It must be closed
    ''' before any method that reuses sqlc or the cmd field runs. A product with no PRODUCTOSUCURSAL
    ''' row gives no row, and a NULL CANTIDAD reads as 0.
    ''' </summary>
    Public Function Producto_Sucursal(ByVal codigo_de_producto As Int64, ByVal codigo_sucursal As Int64) As SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD " & vbCrLf
        sql += "FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & codigo_de_producto & " " & vbCrLf
        sql += "AND PS.CODSUCURSAL = " & codigo_sucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function
End Class
