' Records stock counts in SQL Server for one branch and company. A count is a header in
' INVENTARIO, product lines in INVENTARIODETALLE, and links in INVENTARIOSUBDETALLE to serial
' units in EQUIPOSSTOCK, SIMCCARDSTOCK and TPYSTOCK. Insertar, Modificar and eliminar each open
' sqlc through ser, begin a named transaction on it, send every statement through the shared cmd,
' hand that cmd to the audit writer, and then commit. InsertarLineas runs only inside the
' transactions of Insertar and Modificar. The read methods return DataTables, or an open reader
' over a count. The two close methods act on counts already saved: they write INVENTARIODIFERENCIA
' rows, rebuild PRODUCTOSUCURSAL and PRODUCTOSUCURSALVENCIMIENTO, change unit states, and set the
' counts' ESTADO to 1.
Imports System.Data.SqlClient
''' <summary>
''' Every method works through the same sqlc, cmd, myTrans, sql, dr and da fields, so one instance
''' must not run two calls at once. A reader returned by drDetalle has to be finished before the
''' next call on the instance reuses cmd and the connection.
''' </summary>
Public Class Inventario
    ''' <summary>
    ''' Used for Descripcion_Tabla, which supplies the branch, voucher and currency names in the
    ''' audit texts, and for Validar_Tabla, which supplies the MANEJAVENC check in InsertarLineas.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    ''' <summary>
    ''' Each write method calls it with cmd while its transaction is still open, just before Commit.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Every public method except drDetalle passes sqlc to ser.Abrir first and to ser.Cerrar in its
    ''' Finally; drDetalle leaves sqlc open for the reader it returns.
    ''' </summary>
    Private ser As New BD.ABD
    ''' <summary>
    ''' The single connection object, created in New and reused by every call on this instance.
    ''' </summary>
    Private sqlc As SqlConnection
    ''' <summary>
    ''' The shared command. Each method reassigns its Connection and CommandText, and the write
    ''' methods also set Transaction. The write paths clear Parameters before binding their own, so
    ''' values from an earlier call are not sent again.
    ''' </summary>
    Private cmd As SqlCommand
    ''' <summary>
    ''' The transaction of the current write call. Each write method begins it with a name and, on
    ''' failure, rolls back by that same name.
    ''' </summary>
    Private myTrans As SqlTransaction
    ''' <summary>
    ''' The text of the statement being built. It is overwritten before every Execute; in the close
    ''' methods it is extended with += into one large batch.
    ''' </summary>
    Private sql As String
    ''' <summary>
    ''' Returned by DsRecorrerCodigo. The same instance is cleared and refilled on each call, so a
    ''' result the caller still holds changes with the next call.
    ''' </summary>
    Private dtCodigo As New DataTable("CODIGO")
    ''' <summary>
    ''' Returned by DsRecorrerDescripcion, and reused across calls in the same way as dtCodigo.
    ''' </summary>
    Private dtDescripcion As New DataTable("DESCRIPCION")
    Private dtDepartamento As DataTable
    ''' <summary>
    ''' The reader of the last ExecuteReader. Insertar, the close methods and InsertarMigra close it
    ''' after reading, before more commands go to sqlc; drDetalle returns it still open.
    ''' </summary>
    Private dr As SqlDataReader
    ''' <summary>
    ''' Recreated around cmd in each read method for a single Fill.
    ''' </summary>
    Private da As SqlDataAdapter
    ''' <summary>
    ''' Scratch strings for one detail row in InsertarLineas. Together with the two fields below,
    ''' they hold the amounts after the separator rewrite and are overwritten on every row.
    ''' </summary>
    Private cantidad As String
    Private costopromedio As String
    Private costo As String

    ''' <summary>
    ''' Creates the command, and a connection with no connection string set here; ser.Abrir receives
    ''' this connection at the start of each call.
    ''' </summary>
    Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    ''' <summary>
    ''' Saves a new count in one transaction, in this order: the header through the numbering batch,
    ''' the product lines through InsertarLineas, one subdetail row per ESN, SIM card and TPY
    ''' serial, and then the audit movement. It returns the new CODINVENTARIO, or 0 when anything
    ''' fails and the work is rolled back; a message box shows the error first. detalles, detEsn,
    ''' detSimcard and detTarjeta must not be Nothing, while an empty table just adds no rows.
    ''' </summary>
    Public Function Insertar(ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, _
        ByVal codigo_comprobante As Integer, ByVal numero_Inventario As String, ByVal fecha_Inventario As String, _
        ByVal estado As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
        ByVal tipoInventario As Integer, ByVal detalles As DataTable, ByVal Ipmaquina As String, _
        ByVal detEsn As DataTable, ByVal detSimcard As DataTable, ByVal detTarjeta As DataTable) As Long

        Dim codigo_de_Inventario As Long
        Dim numero_de_Inventario As String
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarInventario")
        ' A command on a connection with a pending local transaction must carry that transaction,
        ' so both are set before any Execute. InsertarLineas and the audit call rely on this too,
        ' since they reuse the same cmd.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The new header code is the highest existing code plus 1. The number starts at
            ' DETPC.ULTIMO + 1 for this company, branch, machine IP and voucher type, or at 1
            ' when there is no such row. It then climbs past numbers already used by any count
            ' of this voucher type, in any branch: with ULTIMO 41 and counts 42 and 43 present,
            ' 44 is used and written back to DETPC, if the row is there. The SELECT at the end
            ' is what the reader below reads.
            sql = "DECLARE @EXISTE NUMERIC(18), @CONDICION INTEGER, @NUMEROCOMPROBANTE NUMERIC(18), " & _
                    "@NUMORDEN INTEGER, @CODIGO AS NUMERIC(18) " & _
                    "SET @CODIGO = (SELECT ISNULL(MAX(CODINVENTARIO), 0) + 1 FROM INVENTARIO) " & _
                    "SET  @CONDICION = 10 " & _
                    "SET @NUMORDEN = ISNULL((SELECT ISNULL(D.ULTIMO+1,1) AS ULTIMO " & _
                    "FROM DETPC D WHERE D.CODEMPRESA = " & codigo_empresa & " AND D.CODSUCURSAL = " & codigo_sucursal & _
                    " AND D.IP = @IP AND D.CODCOMPROBANTE = " & codigo_comprobante & "), 1) " & _
                    "WHILE @CONDICION = 10 " & _
                    "BEGIN " & _
                    "   SELECT @EXISTE=ISNULL(MAX(CODINVENTARIO),0) FROM INVENTARIO " & _
                    "        WHERE NUMINVENTARIO = @NUMORDEN AND CODCOMPROBANTE = " & codigo_comprobante & _
                    "   IF @EXISTE = 0 " & _
                    "       BEGIN " & _
                    "           SET @NUMEROCOMPROBANTE = @NUMORDEN " & _
                    "           SET @CONDICION=20 " & _
                    "       END " & _
                    "   ELSE " & _
                    "       BEGIN " & _
                    "           SET @NUMORDEN=@NUMORDEN + 1 " & _
                    "       END " & _
                    "   END " & _
                    "INSERT INTO INVENTARIO(CODINVENTARIO, CODSUCURSAL, CODCOMPROBANTE, CODUSUARIO, CODEMPRESA, NUMINVENTARIO,ESTADO,TIPOINVENTARIO,FECHAINVENTARIO,COTIZACION1,COTIZACION2,CODMONEDA,FECGRA) " & _
                    " VALUES (@CODIGO," & codigo_sucursal & ", " &
                    codigo_comprobante & ", " & codigo_usuario & ", " & codigo_empresa & ", " & _
                    "@NUMEROCOMPROBANTE, @ESTADO," & tipoInventario & ",@FECHA, " & _
                    "@COTIZACION1, @COTIZACION2," & codigo_moneda & ",GETDATE()) " & _
                    "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE WHERE IP = @IP AND CODEMPRESA = " & codigo_empresa & " AND CODSUCURSAL = " & codigo_sucursal & " AND CODCOMPROBANTE = " & codigo_comprobante & " " & _
                    "SELECT @CODIGO AS CODIGO, @NUMEROCOMPROBANTE AS NUMERO "

            ' cmd may still hold parameters from an earlier call on this instance; they are
            ' cleared so that only the five below reach the numbering batch.
            cmd.Parameters.Clear()
            ' AddWithValue with Nothing would leave the parameter without a value and the batch
            ' would not run, so a missing IP, state, date or quote is sent as an empty string.
            ' With an empty @IP, the DETPC lookup matches only rows whose IP is empty.
            cmd.Parameters.AddWithValue("@IP", If(Ipmaquina, ""))
            cmd.Parameters.AddWithValue("@ESTADO", If(estado, ""))
            cmd.Parameters.AddWithValue("@FECHA", If(fecha_Inventario, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.CommandText = sql
            ' The variable-assigning SELECTs, the INSERT and the UPDATE return no result set, so
            ' the first result the reader sees is the closing SELECT of CODIGO and NUMERO.
            dr = cmd.ExecuteReader

            ' That closing SELECT has no FROM and yields exactly one row, so a single Read
            ' positions on the new code and number.
            dr.Read()
            codigo_de_Inventario = dr.Item("CODIGO")
            numero_de_Inventario = dr.Item("NUMERO")
            ' The reader is closed before the next command on sqlc, because without MARS enabled
            ' in the connection string a connection allows only one open reader.
            dr.Close()
            Dim n As Long

            ' The lines are written after the header exists and use its new code. They go through
            ' cmd, so they stay in this transaction, and a failure there lands in this method's
            ' Catch and undoes the header as well.
            InsertarLineas(codigo_de_Inventario, detalles, codigo_empresa)

            ' One pass per ESN row; each row needs ESN and CodProducto columns. Each pass is its
            ' own batch, so the MAX+1 codes it computes see the rows the earlier passes inserted
            ' in this transaction. With 40 subdetail rows present, three ESNs get CODSUBDETALLE
            ' 41, 42 and 43.
            For n = 0 To detEsn.Rows.Count - 1
                sql = ""
                ' If a unit with this ESN and product already exists, the highest matching
                ' CODEQUIPO is relinked to this count and keeps its branch and state. Otherwise a
                ' new unit is created in this branch with ESTADO 5 and no purchase, sale, return,
                ' adjustment or transfer link. Either way, @CODIGO ends up holding the unit that
                ' the subdetail row records in CODEQUIPO.
                sql = "DECLARE @CODIGO NUMERIC(18), @COD NUMERIC(18) " & _
                      "SET @COD = (SELECT ISNULL(MAX(CODSUBDETALLE),0) + 1 FROM INVENTARIOSUBDETALLE)  " & _
                      "IF EXISTS(SELECT CODEQUIPO FROM EQUIPOSSTOCK WHERE ESN = @ESN AND CODPRODUCTO = @CODPRODUCTO)" & _
                      "BEGIN " & _
                      "     SET @CODIGO = (SELECT MAX(CODEQUIPO) FROM EQUIPOSSTOCK WHERE ESN = @ESN AND CODPRODUCTO = @CODPRODUCTO)" & _
                      "     UPDATE EQUIPOSSTOCK SET CODINVENTARIO = " & codigo_de_Inventario & " WHERE CODEQUIPO = @CODIGO " & _
                      "END " & _
                      "ELSE " & _
                      "BEGIN " & _
                      "     SET @CODIGO = (SELECT ISNULL((MAX(CODEQUIPO)),0) + 1 FROM EQUIPOSSTOCK ) " & _
                      "     INSERT INTO EQUIPOSSTOCK(CODEQUIPO,CODPRODUCTO,ESN,CODSUCURSAL," & _
                      "     CODCOMPRA,CODVENTA,CODDEVOLUCION,CODAJUSTE,CODTRANSFERENCIA,CODINVENTARIO,ESTADO,FECHAULTIMOMOV)" & _
                      "     VALUES(@CODIGO,@CODPRODUCTO,@ESN," & codigo_sucursal & ",NULL,NULL,NULL,NULL,NULL," & codigo_de_Inventario & ",5,GETDATE()) " & _
                      "END " & _
                      "INSERT INTO INVENTARIOSUBDETALLE(CODPRODUCTO,CODINVENTARIO,CODSUBDETALLE,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & _
                      " VALUES(@CODPRODUCTO," & codigo_de_Inventario & ",@COD,NULL,@CODIGO,NULL,GETDATE())" & ControlChars.NewLine
                cmd.Parameters.Clear()
                ' ToString turns a DBNull ESN into an empty string, so such a row still runs and
                ' matches or creates a unit with an empty ESN. CodProducto is passed as the raw
                ' cell value.
                cmd.Parameters.AddWithValue("@ESN", detEsn.Rows(n).Item("ESN").ToString)
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detEsn.Rows(n).Item("CodProducto"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next


            ' Same pattern for SIM cards against SIMCCARDSTOCK, keyed on NUMSINCARD and product.
            ' Rows need NUMSIMCARD and CodProducto columns, and the subdetail row carries the unit
            ' in CODSIMCARD.
            For n = 0 To detSimcard.Rows.Count - 1
                sql = "DECLARE @CODIGO NUMERIC(18), @COD NUMERIC(18) " & _
                      "SET @COD = (SELECT ISNULL(MAX(CODSUBDETALLE),0) + 1 FROM INVENTARIOSUBDETALLE)  " & _
                      "IF EXISTS(SELECT CODSIMCARD FROM SIMCCARDSTOCK WHERE NUMSINCARD = @NUMSIMCARD AND CODPRODUCTO = @CODPRODUCTO) " & _
                      "BEGIN " & _
                      "     SET @CODIGO = (SELECT MAX(CODSIMCARD) FROM SIMCCARDSTOCK WHERE NUMSINCARD = @NUMSIMCARD AND CODPRODUCTO = @CODPRODUCTO)" & _
                      "     UPDATE SIMCCARDSTOCK SET CODINVENTARIO = " & codigo_de_Inventario & " WHERE CODSIMCARD = @CODIGO " & _
                      "END " & _
                      "ELSE " & _
                      "BEGIN " & _
                      "     SET @CODIGO = (SELECT ISNULL((MAX(CODSIMCARD)),0) + 1 FROM SIMCCARDSTOCK ) " & _
                      "     INSERT INTO SIMCCARDSTOCK(CODSIMCARD,CODPRODUCTO,NUMSINCARD,CODSUCURSAL," & _
                      "     CODCOMPRA,CODVENTA,CODDEVOLUCION,CODAJUSTE,CODTRANSFERENCIA,CODINVENTARIO,ESTADO,FECHAULTIMOMOV) " & _
                      "     VALUES(@CODIGO,@CODPRODUCTO,@NUMSIMCARD," & codigo_sucursal & ",NULL,NULL,NULL,NULL,NULL," & codigo_de_Inventario & ",5,GETDATE()) " & _
                      "END " & _
                      " INSERT INTO INVENTARIOSUBDETALLE(CODINVENTARIO,CODPRODUCTO,CODSUBDETALLE,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & _
                      " VALUES(" & codigo_de_Inventario & ",@CODPRODUCTO,@COD,NULL,NULL,@CODIGO,GETDATE())" & ControlChars.NewLine
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMSIMCARD", detSimcard.Rows(n).Item("NUMSIMCARD").ToString)
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detSimcard.Rows(n).Item("CodProducto"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            ' Same pattern for TPY cards against TPYSTOCK, keyed on NUMPTY and product. Rows need
            ' NUMTPY and CodProducto, the subdetail row carries the unit in CODTPY, and new units
            ' again get ESTADO 5 in this branch.
            For n = 0 To detTarjeta.Rows.Count - 1
                sql = "DECLARE @CODIGO NUMERIC(18), @COD NUMERIC(18) " & _
                      "SET @COD = (SELECT ISNULL(MAX(CODSUBDETALLE),0) + 1 FROM INVENTARIOSUBDETALLE)  " & _
                      "IF EXISTS(SELECT CODTPY FROM TPYSTOCK WHERE NUMPTY = @NUMTPY AND CODPRODUCTO = @CODPRODUCTO)" & _
                      "BEGIN " & _
                      "     SET @CODIGO = (SELECT MAX(CODTPY) FROM TPYSTOCK WHERE NUMPTY = @NUMTPY AND CODPRODUCTO = @CODPRODUCTO)" & _
                      "     UPDATE TPYSTOCK SET CODINVENTARIO = " & codigo_de_Inventario & " WHERE CODTPY = @CODIGO " & _
                      "     " & _
                      "END " & _
                      "ELSE " & _
                      "BEGIN " & _
                      "     SET @CODIGO = (SELECT ISNULL((MAX(CODTPY)),0) + 1 FROM TPYSTOCK ) " & _
                      "     INSERT INTO TPYSTOCK(CODTPY,CODPRODUCTO,NUMPTY,CODSUCURSAL," & _
                      "     CODCOMPRA,CODVENTA,CODDEVOLUCION,CODAJUSTE,CODTRANSFERENCIA,CODINVENTARIO,ESTADO,FECHAULTIMOMOV) " & _
                      "     VALUES(@CODIGO,@CODPRODUCTO,@NUMTPY," & codigo_sucursal & ",NULL,NULL,NULL,NULL,NULL," & codigo_de_Inventario & ",5,GETDATE()) " & _
                      "END " & _
                      " INSERT INTO INVENTARIOSUBDETALLE(CODINVENTARIO,CODPRODUCTO,CODSUBDETALLE,CODTPY,CODEQUIPO,CODSIMCARD,FECGRA)" & _
                      " VALUES(" & codigo_de_Inventario & ",@CODPRODUCTO,@COD,@CODIGO,NULL,NULL,GETDATE())" & ControlChars.NewLine
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@NUMTPY", detTarjeta.Rows(n).Item("NUMTPY").ToString)
                cmd.Parameters.AddWithValue("@CODPRODUCTO", detTarjeta.Rows(n).Item("CodProducto"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            ' The last serial pass left its two parameters bound on cmd; they are cleared before
            ' cmd is handed to the audit call.
            cmd.Parameters.Clear()
            'auditoria----------------------
            Dim inv As String
            ' tipoInventario 1 is labelled general in the audit text; every other value, 0
            ' included, is labelled partial.
            If tipoInventario = 1 Then
                inv = "INVENTARIO GENERAL"
            Else
                inv = "INVENTARIO PARCIAL"
            End If
            ' InsertarMovimiento receives cmd, which still carries this connection and the open
            ' transaction, and the call comes before Commit. The text joins the branch and voucher
            ' names with the count type. The number of product lines goes with the flags 1, 0, 0,
            ' which Modificar passes as 0, 1, 0 and eliminar as 0, 0, 1.
            auditoria.InsertarMovimiento("Inventario", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), _
                        funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & "  - CARGA DE INVENTARIO " & inv & " ", _
                        numero_de_Inventario, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_Inventario, Now.ToShortDateString, _
                        "CARGA DE INVENTARIO SOLAMENTE", "0", detalles.Rows.Count, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)
            'FIN auditoria------------------
            myTrans.Commit()
            ' Reached only after Commit. The value is the code taken from the header batch; an
            ' empty INVENTARIO table gives code 1.
            Insertar = codigo_de_Inventario
        Catch ex As Exception
            ' The full exception text is shown to the user before the rollback; the caller only
            ' sees the 0 result.
            MsgBox(ex.ToString)
            Try
                ' Rolling back by the name given in BeginTransaction undoes the header, the lines,
                ' the serial rows and anything else sent through cmd in this transaction.
                myTrans.Rollback("InsertarInventario")
            Catch ex2 As SqlException
                ' If the rollback itself raises a SqlException while the transaction still has a
                ' connection, the method returns 0 at once; the Finally still runs.
                If myTrans.Connection IsNot Nothing Then
                    Insertar = 0
                    Exit Function
                End If
            End Try
            Insertar = 0
        Finally
            ' Runs on success, on failure and on the early exit above, so sqlc.Close is reached on
            ' every path before ser.Cerrar gets the connection.
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Writes the product lines of a count through cmd, inside the caller's transaction; Insertar
    ''' and Modificar share it.
    ''' </summary>
    Private Sub InsertarLineas(ByVal codigo_de_Inventario As Long, ByVal detalles As DataTable, ByVal codigo_empresa As Long)
        Dim n As Long
        sql = ""
        ' One INSERT per row of detalles. Parameters are cleared at each row, so a @LOTE bound for
        ' a product with expiry is not left behind for the next row.
        For n = 0 To detalles.Rows.Count - 1
            ' Reading a DBNull cell into a String throws. The exception reaches the caller's
            ' Catch, which rolls the whole count back.
            cantidad = detalles.Rows(n).Item("Cantidad")
            ' Amounts must arrive with dot as the thousands separator and comma as the decimal
            ' separator; they are rewritten into the form SQL Server parses. For example,
            ' "1.250,75" loses its dot to become "1250,75", then becomes "1250.75". A value
            ' already written with a decimal dot loses that dot as well, so "12.5" would be sent
            ' as "125".
            cantidad = cantidad.Replace(".", "")
            cantidad = cantidad.Replace(",", ".")
            costopromedio = detalles.Rows(n).Item("CostoPromedio")
            costopromedio = costopromedio.Replace(".", "")
            costopromedio = costopromedio.Replace(",", ".")
            costo = detalles.Rows(n).Item("UltimoCosto")
            costo = costo.Replace(".", "")
            costo = costo.Replace(",", ".")

            ' venc comes from Validar_Tabla over MANEJAVENC in PRODUCTOS for this product and
            ' company. Only the value 1 leads to the INSERT with lot and expiry.
            Dim venc As Long = funcion.Validar_Tabla("MANEJAVENC", "PRODUCTOS", "codproducto", detalles.Rows(n).Item("Codproducto"), codigo_empresa & " AND PRODUCTOACTIVO = 1")
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODPRODUCTO", detalles.Rows(n).Item("CodProducto"))
            cmd.Parameters.AddWithValue("@CANTIDAD", cantidad)
            cmd.Parameters.AddWithValue("@COSTOPP", costopromedio)
            cmd.Parameters.AddWithValue("@COSTOULTIMO", costo)
            If venc = 1 Then 'si no lleva fecha de vencimiento no viene nada
                ' For such products the row must carry a vencimiento value that CDate can parse
                ' under the current culture. A DBNull or unreadable value throws, and the whole
                ' count is rolled back.
                Dim fecha As String = detalles.Rows(n).Item("vencimiento")

                Dim v_ano, v_dia, v_mes As String
                ' The expiry is moved to the last day of its month: month and year are kept, and
                ' the day becomes DaysInMonth. Any date in April gives day 30, and any date in
                ' February of a leap year gives day 29. The month is padded to two digits.
                v_mes = CDate(fecha).Month.ToString.PadLeft(2, "0"c)
                v_ano = CDate(fecha).Year
                v_dia = Date.DaysInMonth(v_ano, v_mes)
                ' The text is built as day/month/year and goes into the SQL as a quoted literal,
                ' not as a typed parameter, so the server reads it under its own date-format
                ' setting.
                Dim fecha_vencimiento As String = v_dia & "/" & v_mes & "/" & v_ano
                ' LOTE goes through ToString, so an empty cell becomes an empty lot rather than
                ' NULL.
                cmd.Parameters.AddWithValue("@LOTE", detalles.Rows(n).Item("lote").ToString)
                sql = "INSERT INTO INVENTARIODETALLE(CODPRODUCTO, CODINVENTARIO, CANTIDAD, " & _
                "COSTOPP, COSTOULTIMO, FECGRA, LOTE, FECHAVCTO) " & _
                "VALUES (@CODPRODUCTO, " & codigo_de_Inventario & ", @CANTIDAD," & _
                "@COSTOPP,@COSTOULTIMO,GETDATE(), @LOTE,'" & fecha_vencimiento & "') "
            Else
                ' Products without expiry handling leave LOTE and FECHAVCTO out of the INSERT.
                sql = "INSERT INTO INVENTARIODETALLE(CODPRODUCTO, CODINVENTARIO, CANTIDAD, " & _
               "COSTOPP, COSTOULTIMO, FECGRA) " & _
               "VALUES (@CODPRODUCTO, " & codigo_de_Inventario & ", @CANTIDAD," & _
               "@COSTOPP,@COSTOULTIMO,GETDATE()) "
            End If

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        Next n
    End Sub

    ''' <summary>
    ''' Deletes a count and everything that hangs from it in one transaction, then logs it. It
    ''' returns True after commit and False after any failure, without showing a message. The serial
    ''' units stay in their stock tables with CODINVENTARIO cleared, even those that Insertar
    ''' created for this count. detalles is used only for its row count in the audit text.
    ''' </summary>
    Public Function eliminar(ByVal cod_Inventario As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal tipoInventario As Integer, ByVal codigo_empresa As Long, ByVal codigo_usuario As Long, ByVal codigo_comprobante As Long, ByVal codigo_moneda As Long, ByVal numero As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha_inventario As String) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarInventario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' Units are unlinked first, then subdetail rows, then detail lines, and the header
            ' last, so at no step is a child row left pointing to a header that is already gone.
            sql = "UPDATE TPYSTOCK SET CODINVENTARIO = NULL WHERE CODINVENTARIO = " & cod_Inventario & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "UPDATE EQUIPOSSTOCK SET CODINVENTARIO = NULL WHERE CODINVENTARIO = " & cod_Inventario & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "UPDATE SIMCCARDSTOCK SET CODINVENTARIO = NULL WHERE CODINVENTARIO = " & cod_Inventario & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM INVENTARIOSUBDETALLE WHERE CODINVENTARIO = " & cod_Inventario & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM INVENTARIODETALLE WHERE CODINVENTARIO = " & cod_Inventario & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = "DELETE FROM INVENTARIO WHERE CODINVENTARIO = " & cod_Inventario & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            Dim inv As String
            If tipoInventario = 1 Then
                inv = "INVENTARIO GENERAL"
            Else
                inv = "INVENTARIO PARCIAL"
            End If
            ' Same audit shape as Insertar, with the ELIMINAR text. The number, quotes and date
            ' come from the caller's parameters, since the header row is already deleted at this
            ' point.
            auditoria.InsertarMovimiento("Inventario", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), _
                        funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & "  - ELIMINAR DE INVENTARIO " & inv & " ", _
                        numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_inventario, Now.ToShortDateString, _
                        "ELIMINAR INVENTARIO ", "0", detalles.Rows.Count, 0, 0, 1, codigo_usuario, codigo_empresa, cmd)

            myTrans.Commit()
            eliminar = True
        Catch ex As Exception
            ' The transaction name matches the one given in BeginTransaction; a SqlException from
            ' the rollback, while the transaction still has a connection, returns False at once.
            Try
                myTrans.Rollback("EliminarInventario")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    eliminar = False
                    Exit Function
                End If
            End Try
            eliminar = False
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Updates a count's header and replaces its product lines in one transaction; returns True
    ''' on commit and False otherwise. Its serial rows are kept.
    ''' </summary>
    Public Function Modificar(ByVal cod_Inventario As Long, ByVal codigo_moneda As Long, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, _
        ByVal codigo_sucursal As Integer, ByVal codigo_comprobante As Integer, _
        ByVal numero_Inventario As String, ByVal fecha_Inventario As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
        ByVal codconcepto As Integer, ByVal tipoInventario As Integer, ByVal totalcosto As String, ByVal detalles As DataTable) As Boolean
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarInventario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' The header takes the new values and its lines are replaced by those of detalles;
            ' its serials are kept. codconcepto has no column and is not used.
            sql = "UPDATE INVENTARIO SET CODMONEDA = @CODMONEDA, CODUSUARIO = @CODUSUARIO, CODSUCURSAL = @CODSUCURSAL, " & _
                  "CODCOMPROBANTE = @CODCOMPROBANTE, NUMINVENTARIO = @NUMERO, FECHAINVENTARIO = @FECHA, COTIZACION1 = @COTIZACION1, " & _
                  "COTIZACION2 = @COTIZACION2, TIPOINVENTARIO = @TIPOINVENTARIO " & _
                  "WHERE CODINVENTARIO = @CODINVENTARIO AND CODEMPRESA = @CODEMPRESA " & _
                  "DELETE FROM INVENTARIODETALLE WHERE CODINVENTARIO = @CODINVENTARIO "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODMONEDA", codigo_moneda)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codigo_usuario)
            cmd.Parameters.AddWithValue("@CODSUCURSAL", codigo_sucursal)
            cmd.Parameters.AddWithValue("@CODCOMPROBANTE", codigo_comprobante)
            cmd.Parameters.AddWithValue("@NUMERO", If(numero_Inventario, ""))
            ' fecha_Inventario is a Date here, so it is bound as a typed date parameter, unlike
            ' the text date that Insertar sends.
            cmd.Parameters.AddWithValue("@FECHA", fecha_Inventario)
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@TIPOINVENTARIO", tipoInventario)
            cmd.Parameters.AddWithValue("@CODINVENTARIO", cod_Inventario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codigo_empresa)
            cmd.CommandText = sql
            ' One execution runs both the header UPDATE and the line DELETE. If CODINVENTARIO and
            ' CODEMPRESA match no header, the UPDATE touches nothing, but the lines with that code
            ' are still deleted, since the DELETE filters on the code alone.
            cmd.ExecuteNonQuery()

            ' The replacement lines reuse cod_Inventario. InsertarLineas clears the parameters
            ' bound above before its first INSERT.
            InsertarLineas(cod_Inventario, detalles, codigo_empresa)

            ' Cleared here as well, because an empty detalles leaves all the header parameters
            ' still bound on cmd.
            cmd.Parameters.Clear()
            Dim inv As String
            If tipoInventario = 1 Then
                inv = "INVENTARIO GENERAL"
            Else
                inv = "INVENTARIO PARCIAL"
            End If
            ' Audit text as in Insertar, with the MODIFICAR label. totalcosto goes where Insertar
            ' and eliminar pass "0", and the count date is formatted with ToShortDateString under
            ' the current culture.
            auditoria.InsertarMovimiento("Inventario", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), _
                        funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codigo_comprobante, codigo_empresa) & "  - MODIFICAR DE INVENTARIO " & inv & " ", _
                        numero_Inventario, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codigo_moneda, codigo_empresa), cotizacion1, cotizacion2, fecha_Inventario.ToShortDateString, Now.ToShortDateString, _
                        "MODIFICAR INVENTARIO ", totalcosto, detalles.Rows.Count, 0, 1, 0, codigo_usuario, codigo_empresa, cmd)

            myTrans.Commit()
            Modificar = True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarInventario")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Modificar = False
                    Exit Function
                End If
            End Try
            Modificar = False
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Lists every CODINVENTARIO of one company. Errors are not caught here: they propagate to the
    ''' caller after the Finally closes the connection, and dtCodigo is left empty or partly filled.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long) As DataTable
        ' Cleared first because Fill adds rows to whatever the table already holds, so repeated
        ' calls would otherwise pile up.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = "SELECT CODINVENTARIO FROM INVENTARIO " & _
                  "WHERE CODEMPRESA = " & codigo_empresa & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo
    End Function

    ''' <summary>
    ''' Loads one count header with the numbers and names of its currency, branch and voucher type,
    ''' selected by code only. The joins are inner, so a header whose currency, branch or voucher
    ''' row is missing yields an empty table. FECHAINVENTARIO comes back as dd/mm/yyyy text (style
    ''' 103).
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable
        ' Cleared for the same reason as in DsRecorrerCodigo; the one dtDescripcion instance is
        ' handed back on every call.
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = "SELECT V.CODINVENTARIO AS CODINVENTARIO, V.CODMONEDA AS CODMONEDA, V.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
            "V.CODSUCURSAL AS CODSUCURSAL , CONVERT(VARCHAR(10),V.FECHAINVENTARIO,103) AS FECHAINVENTARIO, V.COTIZACION1 AS COTIZACION1, " & _
            "V.COTIZACION2 AS COTIZACION2, V.NUMINVENTARIO AS NUMINVENTARIO, V.TIPOINVENTARIO AS TIPOINVENTARIO, V.ESTADO AS ESTADO, " & _
            "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
            "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
            "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE " & _
            "FROM INVENTARIO V, MONEDA M, SUCURSAL S, TIPOCOMPROBANTE TC " & _
            "WHERE V.CODINVENTARIO = " & codigo_de_busqueda & " AND V.CODMONEDA = M.CODMONEDA AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE AND " & _
            "V.CODSUCURSAL = S.CODSUCURSAL  "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Returns an open reader over the lines of one count, joined to PRODUCTOS, so lines whose
    ''' product row is missing are left out. A null COSTOPP reads as 0; a null expiry or lot reads
    ''' as an empty string, and an expiry date reads as dd/mm/yyyy text. The connection is not
    ''' closed here, so the reader stays usable until the caller closes it. On an error, the dr
    ''' field is returned as it stands.
    ''' </summary>
    Public Function drDetalle(ByVal codigo_Inventario As Long) As SqlDataReader
        ser.Abrir(sqlc)
        Try
            sql = "SELECT V.CODINVENTARIO, V.CODPRODUCTO, V.CANTIDAD, ISNULL(V.COSTOPP,0) AS COSTOPROMEDIO, V.COSTOULTIMO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
                    "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, P.CODLINEA AS CODLINEA, " & _
                    "ISNULL(CONVERT(VARCHAR(10), V.FECHAVCTO, 103), '') AS VENCIMIENTO, " & _
                    "ISNULL(V.LOTE, '') AS LOTE " & _
                    " FROM INVENTARIODETALLE V, PRODUCTOS P WHERE V.CODINVENTARIO = " & codigo_Inventario & _
                    " AND V.CODPRODUCTO = P.CODPRODUCTO"
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
        Catch ex As Exception
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Builds one row of product data for a company. It takes codes, costs and stock limits from
    ''' PRODUCTOS, plus number and name lookups in FAMILIA, LINEA, RUBRO, IVA, UNIDADMEDIDA, MONEDA,
    ''' ESTADOPRODUCTO, DESCUENTOPRODUCTO and three PLANCUENTAS accounts, each limited to the same
    ''' company. It adds the PRECIO sale price for the given branch, customer type and currency.
    ''' Missing lookups come back as empty text or 0.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long, ByVal codigo_tipocli As Long, ByVal codigo_moneda As Long) As DataTable
        ser.Abrir(sqlc)
        ' A fresh table on each call, so unlike dtCodigo the caller owns the result.
        Dim table As New DataTable
        Try
            sql = ""
            ' The codes are set once into T-SQL variables so that every subquery can filter on
            ' @EMPRE. Each scalar subquery must find at most one row; otherwise the server raises
            ' an error, the empty Catch swallows it, and the table comes back with no rows. An
            ' unknown product, or a product of another company, also gives an empty table.
            sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9), @TIPOCLI NUMERIC(9), @MONEDAVENTA NUMERIC(9) " & _
                    "SET @EMPRE = " & codigo_empresa & " SET @SUCU = " & codigo_sucursal & " SET @TIPOCLI = " & codigo_tipocli & _
                    " SET @MONEDAVENTA = " & codigo_moneda & " " & _
                    "SELECT P.CODPRODUCTO, " & _
                    "RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, " & _
                    "ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, " & _
                    "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, " & _
                    "ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, " & _
                    "ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, ISNULL(P.PORCENCOMI,0) AS PORCENCOMI,ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, ISNULL(P.COSTOPP,0) AS COSTOPROMEDIO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F " & _
            "WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F " & _
            "WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L " & _
            "WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L " & _
            "WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R " & _
            "WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R " & _
            "WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I " & _
            "WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I " & _
            "WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & _
            "ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I " & _
            "WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " & _
            "ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I " & _
            "WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M " & _
            "WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M " & _
            "WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U " & _
            "WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U " & _
            "WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E " & _
            "WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E " & _
            "WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D " & _
            "WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & _
            "ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D " & _
            "WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA " & _
            "WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA " & _
            "WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA " & _
            "WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA " & _
            "WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA " & _
            "WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & _
            "ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA " & _
            "WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO, " & _
            "ISNULL((SELECT ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR " & _
            "WHERE P.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE AND PR.CODSUCURSAL = @SUCU " & _
            "AND PR.CODTIPOCLIENTE = @TIPOCLI AND PR.CODMONEDA = @MONEDAVENTA),0) AS PRECIOVENTA " & _
            "FROM PRODUCTOS AS P WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(table)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return table
    End Function

    ''' <summary>
    ''' Lists the ESNs linked to a count through INVENTARIOSUBDETALLE, one row per serial with
    ''' CANTIDAD 1. The join also passes through INVENTARIODETALLE on the same product. A serial
    ''' appears once for each line of its product in the count, and a serial whose product has no
    ''' line is left out. Errors are shown in a message box, and the table as filled so far is
    ''' returned.
    ''' </summary>
    Public Function CargarDsn(ByVal codinventario As Long) As DataTable
        Dim detEsn As New DataTable("detEsn")
        detEsn.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT E.ESN AS ESN, 1 AS CANTIDAD " & _
                    "FROM INVENTARIODETALLE TD,INVENTARIOSUBDETALLE TDD ,EQUIPOSSTOCK E " & _
                    "WHERE TD.CODINVENTARIO = TDD.CODINVENTARIO AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODEQUIPO = E.CODEQUIPO " & _
                    "AND TD.CODINVENTARIO = " & codinventario & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(detEsn)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return detEsn
    End Function

    ''' <summary>
    ''' Same query shape as CargarDsn, for SIM card numbers from SIMCCARDSTOCK, returned under the
    ''' column name NUMSIMCARD.
    ''' </summary>
    Public Function CargarSimCard(ByVal codinventario As Long) As DataTable
        Dim detSimCard As New DataTable("SimCard")
        detSimCard.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT S.NUMSINCARD AS NUMSIMCARD, 1 AS CANTIDAD " & _
                        "FROM INVENTARIODETALLE TD,INVENTARIOSUBDETALLE TDD ,SIMCCARDSTOCK S " & _
                        "WHERE TD.CODINVENTARIO = TDD.CODINVENTARIO AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODSIMCARD = S.CODSIMCARD " & _
                        "AND TD.CODINVENTARIO = " & codinventario & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(detSimCard)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return detSimCard
    End Function

    ''' <summary>
    ''' Same query shape as CargarDsn, for TPY numbers from TPYSTOCK, returned under the column name
    ''' NUMTPY.
    ''' </summary>
    Public Function CargarTpy(ByVal codinventario As Long) As DataTable
        Dim detTarjeta As New DataTable("Tarjetas")
        detTarjeta.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT T.NUMPTY AS NUMTPY, 1 AS CANTIDAD " & _
                        "FROM INVENTARIODETALLE TD,INVENTARIOSUBDETALLE TDD ,TPYSTOCK T " & _
                        "WHERE TD.CODINVENTARIO = TDD.CODINVENTARIO AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODTPY = T.CODTPY " & _
                        "AND TD.CODINVENTARIO = " & codinventario & " "
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(detTarjeta)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return detTarjeta
    End Function

#Region "Cierre Inventario"
    Public Function CierreInventarioGeneral(ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal fecha As String, ByVal tipoinventario As Integer) As Long
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CerrarInventario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            ' Holds @CONTADOR as read back from the batch, before the remapping that follows
            ' Commit.
            Dim contador As Long
            ' @FECHA arrives as text and is cast to DATETIME by the server under its session date
            ' settings; text it cannot read fails the batch, and the method returns -1. Each
            ' difference row takes CODDIFERENCIA as MAX+1 at the time of its insert, so with 100
            ' rows present, three products get 101, 102 and 103.
            sql = ""
            ' First pass: one INVENTARIODIFERENCIA row per product, over every count of this type,
            ' branch and company whose ESTADO is not 1. Each row holds the summed counted quantity
            ' and the branch stock before the close, which is 0 when the product has no
            ' PRODUCTOSUCURSAL row. It also holds the close cost: COSTOPP, or ULTIMOCOSTO when
            ' COSTOPP is null or 0. @CONTADOR grows by 10 per product here. The stock pass below
            ' takes ESTADO = 0, not ESTADO <> 1.
            sql = " DECLARE @CODPRODUCTO NUMERIC(18), " & ControlChars.NewLine & _
               " @CANTIDADENCONTRADA NUMERIC(18,5), " & ControlChars.NewLine & _
               " @CANTIDAD NUMERIC(18,5), " & ControlChars.NewLine & _
               " @STOCKACTUAL NUMERIC(18,5), " & ControlChars.NewLine & _
               " @COSTOPPALCIERRE NUMERIC(18,5) " & ControlChars.NewLine & _
               " DECLARE @CODSUCURSAL NUMERIC(18), " & ControlChars.NewLine & _
               " @CODIGO NUMERIC(18), " & ControlChars.NewLine & _
               " @FECHACIERRE DATETIME, " & ControlChars.NewLine & _
               " @TIPOINVENTARIO INTEGER, " & ControlChars.NewLine & _
               " @CODUSUARIO NUMERIC(18), " & ControlChars.NewLine & _
               " @CODEMPRESA NUMERIC(18), " & ControlChars.NewLine & _
               " @CODINVENTARIO NUMERIC(18), " & ControlChars.NewLine & _
               " @MANEJAVENC TINYINT, " & ControlChars.NewLine & _
               " @LOTE VARCHAR(30), " & ControlChars.NewLine & _
               " @FECHAVCTO DATETIME, " & ControlChars.NewLine & _
               " @CONTADOR NUMERIC(18) " & ControlChars.NewLine & _
               " SET @CODEMPRESA = " & codigo_empresa & " " & ControlChars.NewLine & _
               " SET @CODSUCURSAL = " & codigo_sucursal & " " & ControlChars.NewLine & _
               " SET @CODUSUARIO = " & codigo_usuario & " " & ControlChars.NewLine & _
               " SET @FECHACIERRE = CAST(@FECHA AS DATETIME) " & ControlChars.NewLine & _
               " SET @TIPOINVENTARIO =  " & tipoinventario & " " & ControlChars.NewLine & _
               " SET @CONTADOR = 0 " & ControlChars.NewLine & _
               " DECLARE CURSOR_LOCO CURSOR FOR " & ControlChars.NewLine & _
               "   SELECT MAX(ID.CODPRODUCTO) AS CODPRODUCTO, " & ControlChars.NewLine & _
               "   SUM(ID.CANTIDAD) AS CANTIDADENCONTRADA, " & ControlChars.NewLine & _
               "   ISNULL(MAX(PS.CANTIDAD), 0) AS STOCKACTUAL, " & ControlChars.NewLine & _
               "   CASE ISNULL(MAX(P.COSTOPP), 0) " & ControlChars.NewLine & _
               "   WHEN 0 THEN MAX(P.ULTIMOCOSTO) " & ControlChars.NewLine & _
               "   ELSE MAX(P.COSTOPP) " & ControlChars.NewLine & _
               "   END  AS COSTOPPALCIERRE " & ControlChars.NewLine & _
               "   FROM INVENTARIO I INNER JOIN INVENTARIODETALLE ID " & ControlChars.NewLine & _
               "   ON I.CODINVENTARIO = ID.CODINVENTARIO " & ControlChars.NewLine & _
               "   INNER JOIN PRODUCTOS P ON ID.CODPRODUCTO = P.CODPRODUCTO " & ControlChars.NewLine & _
               "   LEFT OUTER JOIN PRODUCTOSUCURSAL PS ON P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
               "   WHERE I.ESTADO <> 1 " & ControlChars.NewLine & _
               "   AND I.TIPOINVENTARIO = @TIPOINVENTARIO AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
               "   AND I.CODEMPRESA =  @CODEMPRESA " & ControlChars.NewLine & _
               "   GROUP BY ID.CODPRODUCTO " & ControlChars.NewLine & _
               " OPEN CURSOR_LOCO " & ControlChars.NewLine & _
               " FETCH NEXT FROM CURSOR_LOCO INTO @CODPRODUCTO,@CANTIDADENCONTRADA,@STOCKACTUAL,@COSTOPPALCIERRE " & ControlChars.NewLine & _
               " WHILE @@FETCH_STATUS = 0 " & ControlChars.NewLine & _
               " BEGIN " & ControlChars.NewLine & _
               "   SET @CONTADOR = @CONTADOR + 10 " & ControlChars.NewLine & _
               "   SET @CODIGO = (SELECT ISNULL(MAX(CODDIFERENCIA),0) + 1 FROM INVENTARIODIFERENCIA) " & ControlChars.NewLine & _
               "   " & ControlChars.NewLine & _
               "   INSERT INTO INVENTARIODIFERENCIA(CODDIFERENCIA, CODSUCURSAL, CODPRODUCTO, FECHACIERRE, " & ControlChars.NewLine & _
               "   CANTIDADENCONTRADA, STOCKACTUAL, COSTOPPALCIERRE, TIPOINVENTARIO, " & ControlChars.NewLine & _
               "   CODUSUARIO, CODEMPRESA,FECGRA) " & ControlChars.NewLine & _
               "   VALUES(@CODIGO,@CODSUCURSAL,@CODPRODUCTO,@FECHACIERRE,@CANTIDADENCONTRADA,@STOCKACTUAL,@COSTOPPALCIERRE, " & ControlChars.NewLine & _
               "   @TIPOINVENTARIO,@CODUSUARIO,@CODEMPRESA,GETDATE()) " & ControlChars.NewLine & _
               "   " & ControlChars.NewLine & _
               "   FETCH NEXT FROM CURSOR_LOCO INTO @CODPRODUCTO,@CANTIDADENCONTRADA,@STOCKACTUAL,@COSTOPPALCIERRE " & ControlChars.NewLine & _
               " END " & ControlChars.NewLine & _
               " CLOSE CURSOR_LOCO " & ControlChars.NewLine & _
               " DEALLOCATE CURSOR_LOCO  " & ControlChars.NewLine

            ' For type 1, once any product was found, every stock row of the branch, counted or
            ' not, is set to 0 with STOCKINICIAL 0 and the close date, including the
            ' lot-and-expiry rows. The pass below then adds the counted quantities back, so
            ' products missing from the count end at 0. Other types skip this and keep their
            ' stock.
            sql += "IF @CONTADOR > 0 AND @TIPOINVENTARIO = 1 " & ControlChars.NewLine & _
                   " BEGIN " & ControlChars.NewLine & _
                   "   UPDATE PRODUCTOSUCURSAL SET CANTIDAD = 0, STOCKINICIAL = 0, ULTIMOINVENTARIO = @FECHACIERRE " & ControlChars.NewLine & _
                   "   WHERE CODSUCURSAL = @CODSUCURSAL  " & ControlChars.NewLine & _
                   "   UPDATE PRODUCTOSUCURSALVENCIMIENTO SET CANTIDAD = 0, STOCKINICIAL = 0, ULTIMOINVENTARIO = @FECHACIERRE " & ControlChars.NewLine & _
                   "   WHERE CODSUCURSAL = @CODSUCURSAL  " & ControlChars.NewLine & _
                   " END  " & ControlChars.NewLine

            ' Second pass, one step per detail line of counts with ESTADO 0 in the branch. A
            ' missing PRODUCTOSUCURSAL row is created with the counted quantity q. For type 1, q
            ' is added, so lines of 10 and 15 for one product give 25 after the zeroing. For other
            ' types, CANTIDAD + ((CANTIDAD - q) * -1) equals q: stock 30 and a count of 12 give 30
            ' - 18 = 12, and the same for STOCKINICIAL, since both read the old CANTIDAD.
            ' @CONTADOR restarts at 0 and counts these lines.
            sql += " SET @CONTADOR = 0 " & ControlChars.NewLine & _
                   " DECLARE CURSOR_LOCA CURSOR FOR " & ControlChars.NewLine & _
                   "   SELECT I.CODINVENTARIO AS CODINVENTARIO, " & ControlChars.NewLine & _
                   "   D.CODPRODUCTO AS CODPRODUCTO, " & ControlChars.NewLine & _
                   "   D.CANTIDAD AS CANTIDAD, D.FECHAVCTO, D.LOTE " & ControlChars.NewLine & _
                   "   FROM INVENTARIODETALLE D INNER JOIN INVENTARIO I " & ControlChars.NewLine & _
                   "   ON D.CODINVENTARIO = I.CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE I.ESTADO = 0 AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   "   AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "   " & ControlChars.NewLine & _
                   " OPEN CURSOR_LOCA " & ControlChars.NewLine & _
                   " FETCH NEXT FROM CURSOR_LOCA INTO @CODINVENTARIO, @CODPRODUCTO, @CANTIDAD, @FECHAVCTO, @LOTE " & ControlChars.NewLine & _
                   " WHILE @@FETCH_STATUS = 0 " & ControlChars.NewLine & _
                   " BEGIN " & ControlChars.NewLine & _
                   "   SET @CONTADOR = @CONTADOR + 1 " & ControlChars.NewLine & _
                   "   SET @MANEJAVENC = (SELECT ISNULL(MANEJAVENC, 0) FROM PRODUCTOS WHERE CODPRODUCTO = @CODPRODUCTO)" & ControlChars.NewLine & _
                   "   UPDATE TPYSTOCK SET ESTADO = 2, CODINVENTARIO = @CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "   " & ControlChars.NewLine & _
                   "   UPDATE SIMCCARDSTOCK SET ESTADO = 2, CODINVENTARIO = @CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "   " & ControlChars.NewLine & _
                   "   UPDATE EQUIPOSSTOCK SET ESTADO = 2, CODINVENTARIO = @CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "   " & ControlChars.NewLine & _
                   "   IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & ControlChars.NewLine & _
                   "   WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "       INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL,ULTIMOINVENTARIO,FECGRA) " & ControlChars.NewLine & _
                   "       VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,@CANTIDAD,@FECHACIERRE,GETDATE()) " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   ELSE " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "       IF @TIPOINVENTARIO = 1 " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD, " & ControlChars.NewLine & _
                   "           STOCKINICIAL = STOCKINICIAL + @CANTIDAD, " & ControlChars.NewLine & _
                   "           ULTIMOINVENTARIO = @FECHACIERRE, " & ControlChars.NewLine & _
                   "           FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "           WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "       ELSE " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "           STOCKINICIAL = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "           ULTIMOINVENTARIO = @FECHACIERRE , FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "           WHERE CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   /*ACTUALIZAMOS LO MISMO PARA LO QUE ES LOTE Y VENCIMIENTO*/ " & ControlChars.NewLine & _
                   "   IF @MANEJAVENC = 1 " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "       IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSALVENCIMIENTO " & ControlChars.NewLine & _
                   "       WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL AND LOTE = @LOTE AND FECHAVCTO = @FECHAVCTO) " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           INSERT INTO PRODUCTOSUCURSALVENCIMIENTO(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL,ULTIMOINVENTARIO,FECGRA, LOTE, FECHAVCTO) " & ControlChars.NewLine & _
                   "           VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,@CANTIDAD,@FECHACIERRE,GETDATE(), @LOTE, @FECHAVCTO) " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "       ELSE " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           IF @TIPOINVENTARIO = 1 " & ControlChars.NewLine & _
                   "           BEGIN " & ControlChars.NewLine & _
                   "               UPDATE PRODUCTOSUCURSALVENCIMIENTO SET CANTIDAD = CANTIDAD + @CANTIDAD, " & ControlChars.NewLine & _
                   "               STOCKINICIAL = STOCKINICIAL + @CANTIDAD, " & ControlChars.NewLine & _
                   "               ULTIMOINVENTARIO = @FECHACIERRE, " & ControlChars.NewLine & _
                   "               FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "               WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "               AND LOTE = @LOTE AND FECHAVCTO = @FECHAVCTO " & ControlChars.NewLine & _
                   "           END " & ControlChars.NewLine & _
                   "           ELSE " & ControlChars.NewLine & _
                   "           BEGIN " & ControlChars.NewLine & _
                   "               UPDATE PRODUCTOSUCURSALVENCIMIENTO SET CANTIDAD = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "               STOCKINICIAL = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "               ULTIMOINVENTARIO = @FECHACIERRE , FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "               WHERE CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "               AND LOTE = @LOTE AND FECHAVCTO = @FECHAVCTO " & ControlChars.NewLine & _
                   "           END " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   FETCH NEXT FROM CURSOR_LOCA INTO @CODINVENTARIO, @CODPRODUCTO, @CANTIDAD, @FECHAVCTO, @LOTE " & ControlChars.NewLine & _
                   " END " & ControlChars.NewLine & _
                   " CLOSE CURSOR_LOCA " & ControlChars.NewLine & _
                   " DEALLOCATE CURSOR_LOCA " & ControlChars.NewLine & _
                   " " & ControlChars.NewLine & _
                   " UPDATE EQUIPOSSTOCK  SET  ESTADO = 0 " & ControlChars.NewLine & _
                   " FROM  INVENTARIOSUBDETALLE ISD, INVENTARIODETALLE DD, INVENTARIO I, EQUIPOSSTOCK E " & ControlChars.NewLine & _
                   " WHERE I.CODINVENTARIO = DD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND DD.CODPRODUCTO = ISD.CODPRODUCTO AND DD.CODINVENTARIO = ISD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND ISD.CODEQUIPO = E.CODEQUIPO " & ControlChars.NewLine & _
                   " AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   " AND I.ESTADO  = 0 " & ControlChars.NewLine & _
                   " AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " " & ControlChars.NewLine & _
                   " UPDATE TPYSTOCK  SET  ESTADO = 0 " & ControlChars.NewLine & _
                   " FROM  INVENTARIOSUBDETALLE ISD, INVENTARIODETALLE DD, INVENTARIO I, TPYSTOCK E " & ControlChars.NewLine & _
                   " WHERE I.CODINVENTARIO = DD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND DD.CODPRODUCTO = ISD.CODPRODUCTO AND DD.CODINVENTARIO = ISD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND ISD.CODTPY = E.CODTPY " & ControlChars.NewLine & _
                   " AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   " AND I.ESTADO  = 0 " & ControlChars.NewLine & _
                   " AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " " & ControlChars.NewLine & _
                   " UPDATE SIMCCARDSTOCK  SET  ESTADO = 0 " & ControlChars.NewLine & _
                   " FROM  INVENTARIOSUBDETALLE ISD, INVENTARIODETALLE DD, INVENTARIO I, SIMCCARDSTOCK E " & ControlChars.NewLine & _
                   " WHERE I.CODINVENTARIO = DD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND DD.CODPRODUCTO = ISD.CODPRODUCTO AND DD.CODINVENTARIO = ISD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND ISD.CODSIMCARD = E.CODSIMCARD " & ControlChars.NewLine & _
                   " AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   " AND I.ESTADO  = 0 " & ControlChars.NewLine & _
                   " AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " " & ControlChars.NewLine & _
                   " UPDATE INVENTARIO SET ESTADO = 1 WHERE CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND ESTADO = 0 " & ControlChars.NewLine & _
                   " AND TIPOINVENTARIO = @TIPOINVENTARIO  " & ControlChars.NewLine & _
                   " SELECT @CONTADOR AS CONTADOR "

            ' In the batch above, products with MANEJAVENC 1 repeat the same stock rule per lot
            ' and expiry in PRODUCTOSUCURSALVENCIMIENTO. Rows are matched by equality on LOTE and
            ' FECHAVCTO, so a line whose lot or expiry is NULL never matches and inserts a new row
            ' each time.
            cmd.Parameters.Clear()
            ' In the batch above, the first line walked moves every unit of the branch still at
            ' ESTADO 0, of any product, to ESTADO 2 and links it to that line's count; later lines
            ' find none left at 0. The closing UPDATEs then set ESTADO 0 on every unit listed in
            ' INVENTARIOSUBDETALLE for an open count of this type, including those that Insertar
            ' created with ESTADO 5. Units found in the count end at 0, and the rest stay at 2.
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            ' Those resets join INVENTARIO with ESTADO 0, so they have to run before the final
            ' UPDATE sets the counts' ESTADO to 1; in the other order they would match nothing.
            cmd.CommandText = sql
            ' The first result the reader sees is the closing SELECT of @CONTADOR, since the
            ' cursor fetches, variable assignments and DML in the batch return no rows.
            dr = cmd.ExecuteReader
            ' HasRows guards the Read. With no row, the method returns 2 without reaching Commit,
            ' and the Finally closes the connection.
            If dr.HasRows Then
                dr.Read()
                contador = dr.Item("CONTADOR")
                dr.Close()
            Else
                CierreInventarioGeneral = 2
                Exit Function
            End If
            ' Cleared so that @FECHA is not sent along with the audit call.
            cmd.Parameters.Clear()
            'auditoria----------------
            auditoria.InsertarMovimiento("Inventario", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), _
                        "CIERRE DE INVENTARIO GENERAL ", "", "", "", "", fecha, Now.ToShortDateString, _
                         "", "0", 0, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)
            '-------------------------------
            myTrans.Commit()
            ' The remapping happens after Commit: a raw count of 2 is reported as 3, and 0 as 2.
            ' This lines up the empty case with the no-row return above.
            If contador = 2 Then
                contador = 3
            End If
            If contador = 0 Then
                contador = 2
            End If
            CierreInventarioGeneral = contador
        Catch ex As Exception
            ' Shows the error, rolls back everything the batch and the audit did, and returns -1.
            MsgBox(ex.ToString)
            myTrans.Rollback("CerrarInventario")
            CierreInventarioGeneral = -1
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Closes open counts of the given type in one branch, with the same return codes as
    ''' CierreInventarioGeneral. Serial units and stock are touched only for products that appear in
    ''' those counts. Here the raw counter is the number of detail lines plus the number of distinct
    ''' products, so three lines over two products give 5.
    ''' </summary>
    Public Function CierreInventarioParcial(ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Integer, ByVal fecha As String, ByVal tipoinventario As Integer) As Long
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CerrarInventario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            Dim contador As Long
            sql = ""
            ' The difference pass matches the general close: one INVENTARIODIFERENCIA row per
            ' product, over counts of this type, branch and company whose ESTADO is not 1, with
            ' @CONTADOR rising by 10 per product.
            sql = " DECLARE @CODPRODUCTO NUMERIC(18), " & ControlChars.NewLine & _
               " @CANTIDADENCONTRADA NUMERIC(18,5), " & ControlChars.NewLine & _
               " @CANTIDAD NUMERIC(18,5), " & ControlChars.NewLine & _
               " @STOCKACTUAL NUMERIC(18,5), " & ControlChars.NewLine & _
               " @COSTOPPALCIERRE NUMERIC(18,5) " & ControlChars.NewLine & _
               " DECLARE @CODSUCURSAL NUMERIC(18), " & ControlChars.NewLine & _
               " @CODIGO NUMERIC(18), " & ControlChars.NewLine & _
               " @FECHACIERRE DATETIME, " & ControlChars.NewLine & _
               " @TIPOINVENTARIO INTEGER, " & ControlChars.NewLine & _
               " @CODUSUARIO NUMERIC(18), " & ControlChars.NewLine & _
               " @CODEMPRESA NUMERIC(18), " & ControlChars.NewLine & _
               " @CODINVENTARIO NUMERIC(18), " & ControlChars.NewLine & _
               " @MANEJAVENC TINYINT, " & ControlChars.NewLine & _
               " @LOTE VARCHAR(30), " & ControlChars.NewLine & _
               " @FECHAVCTO DATETIME, " & ControlChars.NewLine & _
               " @CONTADOR NUMERIC(18) " & ControlChars.NewLine & _
               " SET @CODEMPRESA = " & codigo_empresa & " " & ControlChars.NewLine & _
               " SET @CODSUCURSAL = " & codigo_sucursal & " " & ControlChars.NewLine & _
               " SET @CODUSUARIO = " & codigo_usuario & " " & ControlChars.NewLine & _
               " SET @FECHACIERRE = CAST(@FECHA AS DATETIME) " & ControlChars.NewLine & _
               " SET @TIPOINVENTARIO =  " & tipoinventario & " " & ControlChars.NewLine & _
               " SET @CONTADOR = 0 " & ControlChars.NewLine & _
               " DECLARE CURSOR_LOCO CURSOR FOR " & ControlChars.NewLine & _
               "   SELECT MAX(ID.CODPRODUCTO) AS CODPRODUCTO, " & ControlChars.NewLine & _
               "   SUM(ID.CANTIDAD) AS CANTIDADENCONTRADA, " & ControlChars.NewLine & _
               "   ISNULL(MAX(PS.CANTIDAD), 0) AS STOCKACTUAL, " & ControlChars.NewLine & _
               "   CASE ISNULL(MAX(P.COSTOPP), 0) " & ControlChars.NewLine & _
               "   WHEN 0 THEN MAX(P.ULTIMOCOSTO) " & ControlChars.NewLine & _
               "   ELSE MAX(P.COSTOPP) END  AS COSTOPPALCIERRE " & ControlChars.NewLine & _
               "   FROM INVENTARIO I INNER JOIN INVENTARIODETALLE ID " & ControlChars.NewLine & _
               "   ON I.CODINVENTARIO = ID.CODINVENTARIO " & ControlChars.NewLine & _
               "   INNER JOIN PRODUCTOS P ON ID.CODPRODUCTO = P.CODPRODUCTO " & ControlChars.NewLine & _
               "   LEFT OUTER JOIN PRODUCTOSUCURSAL PS ON P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
               "   WHERE I.ESTADO <> 1 " & ControlChars.NewLine & _
               "   AND I.TIPOINVENTARIO = @TIPOINVENTARIO AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
               "   AND I.CODEMPRESA =  @CODEMPRESA " & ControlChars.NewLine & _
               "   GROUP BY ID.CODPRODUCTO " & ControlChars.NewLine & _
               " OPEN CURSOR_LOCO " & ControlChars.NewLine & _
               " FETCH NEXT FROM CURSOR_LOCO INTO @CODPRODUCTO,@CANTIDADENCONTRADA,@STOCKACTUAL,@COSTOPPALCIERRE " & ControlChars.NewLine & _
               " WHILE @@FETCH_STATUS = 0 " & ControlChars.NewLine & _
               " BEGIN " & ControlChars.NewLine & _
               "   SET @CONTADOR = @CONTADOR + 10 " & ControlChars.NewLine & _
               "   SET @CODIGO = (SELECT ISNULL(MAX(CODDIFERENCIA),0) + 1 FROM INVENTARIODIFERENCIA) " & ControlChars.NewLine & _
               "   INSERT INTO INVENTARIODIFERENCIA(CODDIFERENCIA, CODSUCURSAL, CODPRODUCTO, FECHACIERRE, " & ControlChars.NewLine & _
               "   CANTIDADENCONTRADA, STOCKACTUAL, COSTOPPALCIERRE, TIPOINVENTARIO, " & ControlChars.NewLine & _
               "   CODUSUARIO, CODEMPRESA,FECGRA) " & ControlChars.NewLine & _
               "   VALUES(@CODIGO,@CODSUCURSAL,@CODPRODUCTO,@FECHACIERRE,@CANTIDADENCONTRADA,@STOCKACTUAL,@COSTOPPALCIERRE, " & ControlChars.NewLine & _
               "   @TIPOINVENTARIO,@CODUSUARIO,@CODEMPRESA,GETDATE()) " & ControlChars.NewLine & _
               " FETCH NEXT FROM CURSOR_LOCO INTO @CODPRODUCTO,@CANTIDADENCONTRADA,@STOCKACTUAL,@COSTOPPALCIERRE " & ControlChars.NewLine & _
               " END " & ControlChars.NewLine & _
               " CLOSE CURSOR_LOCO " & ControlChars.NewLine & _
               " DEALLOCATE CURSOR_LOCO  " & ControlChars.NewLine

            ' The whole-branch zeroing still runs when the type passed is 1 and any product was
            ' found. With any other type, the stock of uncounted products is left as it was.
            sql += "IF @CONTADOR > 0 AND @TIPOINVENTARIO = 1 " & ControlChars.NewLine & _
                   " BEGIN " & ControlChars.NewLine & _
                   "   UPDATE PRODUCTOSUCURSAL SET CANTIDAD = 0, STOCKINICIAL = 0, ULTIMOINVENTARIO = @FECHACIERRE " & ControlChars.NewLine & _
                   "   WHERE CODSUCURSAL = @CODSUCURSAL  " & ControlChars.NewLine & _
                   "   UPDATE PRODUCTOSUCURSALVENCIMIENTO SET CANTIDAD = 0, STOCKINICIAL = 0, ULTIMOINVENTARIO = @FECHACIERRE " & ControlChars.NewLine & _
                   "   WHERE CODSUCURSAL = @CODSUCURSAL  " & ControlChars.NewLine & _
                   " END  " & ControlChars.NewLine

            ' CURSOR_PESOCA walks each detail line and links the units of that product still at
            ' ESTADO 0 in the branch to the line's count. CURSOR_LOCA then walks one row per
            ' product with its summed quantity, moves those units to ESTADO 2 and applies the
            ' stock rule; for a type other than 1, stock 30 and lines of 4 and 8 give 12.
            ' CURSOR_PESOCA_2 applies the lot-and-expiry rule per line. @CONTADOR counts lines in
            ' the first cursor and products in the second, without a reset between them.
            sql += " SET @CONTADOR = 0 " & ControlChars.NewLine & _
                   " DECLARE CURSOR_PESOCA CURSOR FOR " & ControlChars.NewLine & _
                   "   SELECT I.CODINVENTARIO AS CODINVENTARIO, " & ControlChars.NewLine & _
                   "   D.CODPRODUCTO AS CODPRODUCTO, " & ControlChars.NewLine & _
                   "   D.CANTIDAD AS CANTIDAD, LOTE, FECHAVCTO " & ControlChars.NewLine & _
                   "   FROM INVENTARIODETALLE D INNER JOIN INVENTARIO I " & ControlChars.NewLine & _
                   "   ON D.CODINVENTARIO = I.CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE I.ESTADO = 0 AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   "   AND I.CODSUCURSAL = @CODSUCURSAL AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " OPEN CURSOR_PESOCA " & ControlChars.NewLine & _
                   " FETCH NEXT FROM CURSOR_PESOCA INTO @CODINVENTARIO, @CODPRODUCTO, @CANTIDAD, @LOTE, @FECHAVCTO " & ControlChars.NewLine & _
                   " WHILE @@FETCH_STATUS = 0 " & ControlChars.NewLine & _
                   " BEGIN " & ControlChars.NewLine & _
                   "   SET @CONTADOR = @CONTADOR + 1 " & ControlChars.NewLine & _
                   "   UPDATE TPYSTOCK SET CODINVENTARIO = @CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO  " & ControlChars.NewLine & _
                   "   UPDATE SIMCCARDSTOCK SET CODINVENTARIO = @CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "   UPDATE EQUIPOSSTOCK SET CODINVENTARIO = @CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   " FETCH NEXT FROM CURSOR_PESOCA INTO @CODINVENTARIO, @CODPRODUCTO,@CANTIDAD, @LOTE, @FECHAVCTO " & ControlChars.NewLine & _
                   " END " & ControlChars.NewLine & _
                   " CLOSE CURSOR_PESOCA " & ControlChars.NewLine & _
                   " DEALLOCATE CURSOR_PESOCA " & ControlChars.NewLine & _
                   " DECLARE CURSOR_LOCA CURSOR FOR " & ControlChars.NewLine & _
                   "   SELECT MAX(ID.CODPRODUCTO) AS CODPRODUCTO,  SUM(ID.CANTIDAD) AS CANTIDAD " & ControlChars.NewLine & _
                   "   FROM INVENTARIODETALLE ID, INVENTARIO I " & ControlChars.NewLine & _
                   "   WHERE ID.CODINVENTARIO = I.CODINVENTARIO AND  I.TIPOINVENTARIO = @TIPOINVENTARIO AND I.ESTADO = 0 " & ControlChars.NewLine & _
                   "   AND I.CODSUCURSAL = @CODSUCURSAL AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   "   GROUP BY ID.CODPRODUCTO ORDER BY ID.CODPRODUCTO " & ControlChars.NewLine & _
                   " OPEN CURSOR_LOCA " & ControlChars.NewLine & _
                   " FETCH NEXT FROM CURSOR_LOCA INTO @CODPRODUCTO,@CANTIDAD " & ControlChars.NewLine & _
                   " WHILE @@FETCH_STATUS = 0 " & ControlChars.NewLine & _
                   " BEGIN " & ControlChars.NewLine & _
                   "   SET @CONTADOR = @CONTADOR + 1 " & ControlChars.NewLine & _
                   "   UPDATE TPYSTOCK SET ESTADO = 2 " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "   UPDATE SIMCCARDSTOCK SET ESTADO = 2 " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "   UPDATE EQUIPOSSTOCK SET ESTADO = 2 " & ControlChars.NewLine & _
                   "   WHERE ESTADO = 0 AND CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "   IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSAL " & ControlChars.NewLine & _
                   "   WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "       INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL,ULTIMOINVENTARIO,FECGRA) " & ControlChars.NewLine & _
                   "       VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,@CANTIDAD,@FECHACIERRE,GETDATE()) " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   ELSE " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "   IF @TIPOINVENTARIO = 1 " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD, " & ControlChars.NewLine & _
                   "           STOCKINICIAL = STOCKINICIAL + @CANTIDAD, " & ControlChars.NewLine & _
                   "           ULTIMOINVENTARIO = @FECHACIERRE, " & ControlChars.NewLine & _
                   "           FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "           WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "       ELSE " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "           STOCKINICIAL = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "           ULTIMOINVENTARIO = @FECHACIERRE , FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "           WHERE CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   " FETCH NEXT FROM CURSOR_LOCA INTO @CODPRODUCTO,@CANTIDAD " & ControlChars.NewLine & _
                   " END " & ControlChars.NewLine & _
                   " CLOSE CURSOR_LOCA " & ControlChars.NewLine & _
                   " DEALLOCATE CURSOR_LOCA " & ControlChars.NewLine & vbCrLf & _
                   " DECLARE CURSOR_PESOCA_2 CURSOR FOR " & ControlChars.NewLine & _
                   "   SELECT I.CODINVENTARIO AS CODINVENTARIO, " & ControlChars.NewLine & _
                   "   D.CODPRODUCTO AS CODPRODUCTO, " & ControlChars.NewLine & _
                   "   D.CANTIDAD AS CANTIDAD, LOTE, FECHAVCTO " & ControlChars.NewLine & _
                   "   FROM INVENTARIODETALLE D INNER JOIN INVENTARIO I " & ControlChars.NewLine & _
                   "   ON D.CODINVENTARIO = I.CODINVENTARIO " & ControlChars.NewLine & _
                   "   WHERE I.ESTADO = 0 AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   "   AND I.CODSUCURSAL = @CODSUCURSAL AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " OPEN CURSOR_PESOCA_2 " & ControlChars.NewLine & _
                   " FETCH NEXT FROM CURSOR_PESOCA_2 INTO @CODINVENTARIO, @CODPRODUCTO, @CANTIDAD, @LOTE, @FECHAVCTO " & ControlChars.NewLine & _
                   " WHILE @@FETCH_STATUS = 0 " & ControlChars.NewLine & _
                   " BEGIN " & ControlChars.NewLine & _
                   "   SET @MANEJAVENC = (SELECT ISNULL(MANEJAVENC, 0) FROM PRODUCTOS WHERE CODPRODUCTO = @CODPRODUCTO)" & ControlChars.NewLine & _
                   "   IF @MANEJAVENC = 1 " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "   IF NOT EXISTS(SELECT CODPRODUCTO FROM PRODUCTOSUCURSALVENCIMIENTO " & ControlChars.NewLine & _
                   "   WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL AND LOTE = @LOTE AND FECHAVCTO = @FECHAVCTO) " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "       INSERT INTO PRODUCTOSUCURSALVENCIMIENTO(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL,ULTIMOINVENTARIO,FECGRA, LOTE, FECHAVCTO) " & ControlChars.NewLine & _
                   "       VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,@CANTIDAD,@FECHACIERRE,GETDATE(), @LOTE, @FECHAVCTO) " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   ELSE " & ControlChars.NewLine & _
                   "   BEGIN " & ControlChars.NewLine & _
                   "       IF @TIPOINVENTARIO = 1 " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           UPDATE PRODUCTOSUCURSALVENCIMIENTO SET CANTIDAD = CANTIDAD + @CANTIDAD, " & ControlChars.NewLine & _
                   "           STOCKINICIAL = STOCKINICIAL + @CANTIDAD, " & ControlChars.NewLine & _
                   "           ULTIMOINVENTARIO = @FECHACIERRE, " & ControlChars.NewLine & _
                   "           FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "           WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   "           AND LOTE = @LOTE AND FECHAVCTO = @FECHAVCTO " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "       ELSE " & ControlChars.NewLine & _
                   "       BEGIN " & ControlChars.NewLine & _
                   "           UPDATE PRODUCTOSUCURSALVENCIMIENTO SET CANTIDAD = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "           STOCKINICIAL = CANTIDAD + ((CANTIDAD - @CANTIDAD)* -1), " & ControlChars.NewLine & _
                   "           ULTIMOINVENTARIO = @FECHACIERRE , FECGRA = GETDATE() " & ControlChars.NewLine & _
                   "           WHERE CODSUCURSAL = @CODSUCURSAL AND CODPRODUCTO = @CODPRODUCTO " & ControlChars.NewLine & _
                   "           AND LOTE = @LOTE AND FECHAVCTO = @FECHAVCTO " & ControlChars.NewLine & _
                   "       END " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   END " & ControlChars.NewLine & _
                   "   FETCH NEXT FROM CURSOR_PESOCA_2 INTO @CODINVENTARIO, @CODPRODUCTO,@CANTIDAD, @LOTE, @FECHAVCTO " & ControlChars.NewLine & _
                   " END " & ControlChars.NewLine & _
                   " CLOSE CURSOR_PESOCA_2 " & ControlChars.NewLine & _
                   " DEALLOCATE CURSOR_PESOCA_2 " & ControlChars.NewLine & _
                   " " & ControlChars.NewLine & _
                   " UPDATE EQUIPOSSTOCK  SET  ESTADO = 0 " & ControlChars.NewLine & _
                   " FROM  INVENTARIOSUBDETALLE ISD, INVENTARIODETALLE DD, INVENTARIO I, EQUIPOSSTOCK E " & ControlChars.NewLine & _
                   " WHERE I.CODINVENTARIO = DD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND DD.CODPRODUCTO = ISD.CODPRODUCTO AND DD.CODINVENTARIO = ISD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND ISD.CODEQUIPO = E.CODEQUIPO " & ControlChars.NewLine & _
                   " AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   " AND I.ESTADO  = 0 " & ControlChars.NewLine & _
                   " AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " UPDATE TPYSTOCK  SET  ESTADO = 0 " & ControlChars.NewLine & _
                   " FROM  INVENTARIOSUBDETALLE ISD, INVENTARIODETALLE DD, INVENTARIO I, TPYSTOCK E " & ControlChars.NewLine & _
                   " WHERE I.CODINVENTARIO = DD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND DD.CODPRODUCTO = ISD.CODPRODUCTO AND DD.CODINVENTARIO = ISD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND ISD.CODTPY = E.CODTPY " & ControlChars.NewLine & _
                   " AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   " AND I.ESTADO  = 0 " & ControlChars.NewLine & _
                   " AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " UPDATE SIMCCARDSTOCK  SET  ESTADO = 0 " & ControlChars.NewLine & _
                   " FROM  INVENTARIOSUBDETALLE ISD, INVENTARIODETALLE DD, INVENTARIO I, SIMCCARDSTOCK E " & ControlChars.NewLine & _
                   " WHERE I.CODINVENTARIO = DD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND DD.CODPRODUCTO = ISD.CODPRODUCTO AND DD.CODINVENTARIO = ISD.CODINVENTARIO " & ControlChars.NewLine & _
                   " AND ISD.CODSIMCARD = E.CODSIMCARD " & ControlChars.NewLine & _
                   " AND I.CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND I.TIPOINVENTARIO = @TIPOINVENTARIO " & ControlChars.NewLine & _
                   " AND I.ESTADO  = 0 " & ControlChars.NewLine & _
                   " AND I.CODEMPRESA = @CODEMPRESA " & ControlChars.NewLine & _
                   " UPDATE INVENTARIO SET ESTADO = 1 WHERE CODSUCURSAL = @CODSUCURSAL " & ControlChars.NewLine & _
                   " AND ESTADO = 0 " & ControlChars.NewLine & _
                   " AND TIPOINVENTARIO = @TIPOINVENTARIO  " & ControlChars.NewLine & _
                   " SELECT @CONTADOR AS CONTADOR "


            ' Every unit update in this batch is filtered by a counted @CODPRODUCTO, or by a
            ' subdetail link to an open count. Units of products absent from the counts keep their
            ' state and their CODINVENTARIO.
            cmd.Parameters.Clear()
            ' @FECHA is the only bound parameter; Nothing is sent as an empty string.
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            If dr.HasRows Then
                dr.Read()
                contador = dr.Item("CONTADOR")
                dr.Close()
            Else
                CierreInventarioParcial = 2
                Exit Function
            End If
            cmd.Parameters.Clear()
            'auditoria----------------
            auditoria.InsertarMovimiento("Inventario", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codigo_empresa), _
                        "CIERRE DE INVENTARIO PARCIAL ", "", "", "", "", fecha, Now.ToShortDateString, _
                         "", "0", 0, 1, 0, 0, codigo_usuario, codigo_empresa, cmd)
            '-------------------------------
            myTrans.Commit()
            If contador = 2 Then
                contador = 3
            End If
            If contador = 0 Then
                contador = 2
            End If
            CierreInventarioParcial = contador
        Catch ex As Exception
            MsgBox(ex.ToString)
            myTrans.Rollback("CerrarInventario")
            CierreInventarioParcial = -1
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Creates a bare count header in its own transaction and returns its number as an Integer. The
    ''' header gets ESTADO 0, TIPOINVENTARIO 0, today's date, and the fixed quotes and currency code
    ''' written in the INSERT; NUMINVENTARIO is the new code as text. No lines are written here. The
    ''' method returns 0 when the insert or the read-back fails.
    ''' </summary>
    Public Function InsertarMigra(ByVal codusuario As Long, ByVal codempresa As String, ByVal codsucursal As Long, _
     ByVal codcomprobante As Long) As Integer
        Dim nucompro As Integer
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarInventario")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The code is MAX+1 over all headers, and its text becomes the number. The closing
            ' SELECT reads back the header with the highest code, which is this one unless another
            ' insert came in between.
            sql = "DECLARE @CODIGO AS NUMERIC(18), @NUM AS VARCHAR(5) " & _
                    "SET @CODIGO = (SELECT ISNULL(MAX(CODINVENTARIO), 0) + 1 FROM INVENTARIO) " & _
                    "SET @NUM = CONVERT(VARCHAR, @CODIGO) " & _
                    "INSERT INTO INVENTARIO(CODINVENTARIO, CODSUCURSAL, NUMINVENTARIO, FECGRA, CODUSUARIO, CODEMPRESA, CODCOMPROBANTE, ESTADO, TIPOINVENTARIO, FECHAINVENTARIO, COTIZACION1, COTIZACION2,  CODMONEDA) " & _
                    "VALUES(@CODIGO, " & codsucursal & ", @NUM, GETDATE() , " & codusuario _
                    & ", @CODEMPRESA, " & codcomprobante & ", " & _
                    "0, 0, CONVERT(DATE, GETDATE()), 1, 4000, 1)  " & _
                    "SELECT RTRIM(LTRIM(NUMINVENTARIO)) AS NUMEROINVENTARIO FROM INVENTARIO WHERE CODINVENTARIO = (SELECT MAX(CODINVENTARIO) FROM INVENTARIO)"

            ' Errors from the insert and the read are swallowed by this inner block, so they never
            ' reach the outer Catch and its rollback. nucompro then stays 0, and Commit is
            ' skipped.
            Try
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODEMPRESA", If(codempresa, ""))
                cmd.CommandText = sql
                dr = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()
                    ' NUMEROINVENTARIO is text, and assigning it to an Integer converts it. A
                    ' non-numeric value throws into the inner Catch with nucompro still 0.
                    nucompro = dr.Item("NUMEROINVENTARIO")
                    dr.Close()
                End If


                ' A failure in the audit insert is swallowed, and does not stop the Commit below.
                Try
                    cmd.Parameters.Clear()
                    auditoria.InsertarTabla("Inventario", nucompro, _
                    "  - CARGA DE INVENTARIO, Sucursal:[" & funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codsucursal, codempresa) & "]  Fecha: [" & Now.ToShortDateString & "] CARGA DE INVENTARIO  - ", 1, 0, 0, codusuario, _
                    codempresa, cmd)
                Catch ex As Exception

                End Try

                myTrans.Commit()


            Catch ex As Exception

            End Try
            InsertarMigra = nucompro

        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarInventario")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    InsertarMigra = 0
                    Exit Function
                End If
            End Try
            InsertarMigra = 0
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Adds one line to a count in its own transaction, returning True after commit and False
    ''' otherwise. Each call commits on its own, so across a run of calls the lines written before a
    ''' failure stay in place. costopp and costoultimo are Long, so any fraction is gone before they
    ''' arrive.
    ''' </summary>
    Public Function InsertarDetalle(ByVal codinventario As Long, ByVal codproducto As Long, _
    ByVal cantidad As Decimal, ByVal costopp As Long, ByVal costoultimo As Long) As Boolean

        If Val(costopp) = 0 Then
            costopp = 0
        End If
        If Val(costoultimo) = 0 Then
            costoultimo = 0
        End If
        ' A zero quantity also zeroes the last cost; costopp is kept as given.
        If Val(cantidad) = 0 Then
            costoultimo = 0
        End If


        ' Rounded to three decimals, so 2.34567 is stored as 2.346.
        cantidad = Math.Round(cantidad, 3)
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarInventarioDet")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try

            sql = ""
            ' cantidad.ToString follows the current culture and uses no group separator. Replacing
            ' the comma gives the dot that SQL Server expects in a numeric literal, so "2,346"
            ' becomes "2.346".
            sql = "INSERT INTO INVENTARIODETALLE(CODINVENTARIO, CODPRODUCTO, CANTIDAD, " & _
            "FECGRA, COSTOPP, COSTOULTIMO) " & _
            "VALUES(" & codinventario & ", " & codproducto & ", " & cantidad.ToString.Replace(",", ".") & ", GETDATE(), " & costopp & ", " & costoultimo & "  )"

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            myTrans.Commit()
            Return True


        Catch ex As Exception

            Try
                myTrans.Rollback("InsertarInventarioDet")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    InsertarDetalle = False
                    Exit Function
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

End Class
