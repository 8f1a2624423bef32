''' <summary>Recording a count and deleting it.</summary>
<Collection("BaseDatos")>
Public Class RegistroTests
    Public Const Empresa = "INSERT INTO MONEDA VALUES (1, 1, 'GS', 'GUARANIES') " &
        "INSERT INTO SUCURSAL VALUES (1, 1, '001', 'CASA CENTRAL') " &
        "INSERT INTO TIPOCOMPROBANTE VALUES (5, 1, 'INV', 'INVENTARIO') " &
        "INSERT INTO DETPC VALUES (1, 1, '127.0.0.1', 5, 41) " &
        "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, COSTOPP, ULTIMOCOSTO, MANEJAVENC, PRODUCTOACTIVO) " &
        "VALUES (10, 1, 'YOGUR', 100, 110, 1, 1), (11, 1, 'TELEFONO', 0, 900, 0, 1), (12, 1, 'CHIP', 5, 5, 0, 1), (13, 1, 'TARJETA', 8, 8, 0, 1) "

    ''' <summary>A DataTable with the given column names, all text, and rows.</summary>
    Public Shared Function Tabla(ByVal columnas As String, ByVal ParamArray filas As Object()()) As DataTable
        Dim t As New DataTable
        ' Each name becomes a column exactly as written, spaces included. With no rows the table
        ' still carries its columns, which is how the empty serial tables are built.
        For Each c In columnas.Split(","c)
            t.Columns.Add(c)
        Next
        For Each f In filas
            t.Rows.Add(f)
        Next
        Return t
    End Function

    Public Shared Function Lineas(ByVal ParamArray filas As Object()()) As DataTable
        ' Rows passed here must give six values in this order, with quantities and costs as text
        ' in the local format, such as "1.234,50".
        Return Tabla("CodProducto,Cantidad,CostoPromedio,UltimoCosto,vencimiento,lote", filas)
    End Function

    ''' <summary>Records a count of branch 1 through Insertar, as the screens do.</summary>
    Public Shared Function Registrar(ByVal tipo As Integer, ByVal detalles As DataTable, Optional ByVal esn As DataTable = Nothing) As Long
        ' Every argument except the type, the lines and the ESN serials is fixed, and the machine
        ' is 127.0.0.1. Without esn an empty ESN table is sent, and the SIMCARD and TPY tables are
        ' always empty.
        Return New Inventario().Insertar(1, 3, 1, 1, 5, "", "10/12/2026", "0", "1", "7300", tipo, detalles, "127.0.0.1",
            If(esn, Tabla("CodProducto,ESN")), Tabla("CodProducto,NUMSIMCARD"), Tabla("CodProducto,NUMTPY"))
    End Function

    Private Shared Function Valor(ByVal sql As String) As Object
        Return BaseDatos.Leer(sql).Rows(0)(0)
    End Function

    <Fact>
    Public Sub Insertar_graba_cabecera_lineas_seriales_y_auditoria()
        BaseDatos.Preparar(Empresa &
            "INSERT INTO INVENTARIO(CODINVENTARIO, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMINVENTARIO, ESTADO) VALUES (1, 1, 2, 5, '42', 1), (2, 1, 1, 5, '43', 1) " &
            "INSERT INTO EQUIPOSSTOCK(CODEQUIPO, CODPRODUCTO, ESN, CODSUCURSAL, ESTADO) VALUES (7, 11, 'ESN-1', 1, 0)")
        ' Quantities use a dot for thousands and a comma for decimals, so "1.234,50" should store
        ' 1234.5. The expiry "15/02/2028" is read day first.
        Dim codigo = New Inventario().Insertar(1, 3, 1, 1, 5, "", "10/12/2026", "0", "1", "7300", 1,
            Lineas({10, "3", "100", "110", "15/02/2028", "L1"}, {11, "1.234,50", "1.000,00", "1.100,00", DBNull.Value, DBNull.Value}), "127.0.0.1",
            Tabla("CodProducto,ESN", {11, "ESN-1"}), Tabla("CodProducto,NUMSIMCARD", {12, "SIM-9"}), Tabla("CodProducto,NUMTPY", {13, "TPY-9"}))

        Assert.Equal(3L, codigo)
        Assert.Equal("44", Valor("SELECT NUMINVENTARIO FROM INVENTARIO WHERE CODINVENTARIO = 3"))
        ' DETPC holds 41, yet the new number is 44, past the existing 42 and 43, and DETPC's last
        ' number is moved up to 44.
        Assert.Equal(44D, CDec(Valor("SELECT ULTIMO FROM DETPC")))
        Dim yogur = BaseDatos.Leer("SELECT LOTE, FECHAVCTO FROM INVENTARIODETALLE WHERE CODINVENTARIO = 3 AND CODPRODUCTO = 10").Rows(0)
        Assert.Equal("L1", yogur("LOTE"))
        ' The expiry is expected on the last day of its month, 29 February in the leap year 2028,
        ' not the 15th that was sent.
        Assert.Equal(New Date(2028, 2, 29), yogur("FECHAVCTO"))
        Assert.Equal(1234.5D, CDec(Valor("SELECT CANTIDAD FROM INVENTARIODETALLE WHERE CODINVENTARIO = 3 AND CODPRODUCTO = 11")))
        ' A count of 1 and a top code of 7 show that the existing ESN-1 row is reused, not
        ' duplicated, and linked to the new count 3.
        Assert.Equal("1/7/3", Valor("SELECT CAST(COUNT(*) AS VARCHAR(5)) + '/' + CAST(MAX(CODEQUIPO) AS VARCHAR(5)) + '/' + CAST(MAX(CODINVENTARIO) AS VARCHAR(5)) FROM EQUIPOSSTOCK"))
        For Each nombre In {"SIMCCARDSTOCK", "TPYSTOCK"}
            Dim nueva = BaseDatos.Leer("SELECT CODSUCURSAL, ESTADO, CODINVENTARIO FROM " & nombre).Rows(0)
            ' Unlike the ESN serial, the SIM and TPY serials have no stock row in the seed. One is
            ' created for each in branch 1 with state 5 and linked to count 3.
            Assert.Equal({1D, 5D, 3D}, nueva.ItemArray.Select(Function(v) CDec(v)))
        Next
        ' One sub-detail row per serial: one ESN, one SIM and one TPY.
        Assert.Equal(3D, CDec(Valor("SELECT COUNT(*) FROM INVENTARIOSUBDETALLE WHERE CODINVENTARIO = 3")))
        ' A single insert audit row records two items, one for each detail line, and stores the
        ' branch name rather than its code.
        Assert.Equal("1 2 CASA CENTRAL", Valor("SELECT CAST(COUNT(*) AS VARCHAR(5)) + ' ' + CAST(MAX(CANTIDADITEMS) AS VARCHAR(5)) + ' ' + MAX(SUCURSAL) FROM AUDITORIA WHERE INSERTAR = 1"))

        ' A machine with no numbering row in DETPC yet starts at number 1.
        Assert.Equal(4L, New Inventario().Insertar(1, 3, 1, 1, 5, "", "10/12/2026", "0", "1", "7300", 1, Lineas(), "127.0.0.2",
            Tabla("CodProducto,ESN"), Tabla("CodProducto,NUMSIMCARD"), Tabla("CodProducto,NUMTPY")))
        Assert.Equal("1", Valor("SELECT NUMINVENTARIO FROM INVENTARIO WHERE CODINVENTARIO = 4"))
    End Sub

    <Fact>
    Public Sub eliminar_borra_el_inventario_y_deja_los_seriales_sin_enlace()
        BaseDatos.Preparar(Empresa)
        Dim detalles = Lineas({11, "2", "0", "900", DBNull.Value, DBNull.Value})
        Dim codigo = Registrar(1, detalles, Tabla("CodProducto,ESN", {11, "ESN-1"}))

        Assert.True(New Inventario().eliminar(codigo, 1, detalles, 1, 1, 3, 5, 1, "42", "1", "7300", "10/12/2026"))
        For Each nombre In {"INVENTARIO", "INVENTARIODETALLE", "INVENTARIOSUBDETALLE"}
            Assert.Equal(0D, CDec(Valor("SELECT COUNT(*) FROM " & nombre)))
        Next
        ' The serial row survives the deletion and only loses its link to the count.
        Assert.Equal(DBNull.Value, Valor("SELECT CODINVENTARIO FROM EQUIPOSSTOCK WHERE ESN = 'ESN-1'"))
        Assert.Equal(1D, CDec(Valor("SELECT COUNT(*) FROM AUDITORIA WHERE ELIMINAR = 1")))
    End Sub
    <Fact>
    Public Sub Modificar_cambia_cabecera_y_lineas_y_conserva_los_seriales()
        BaseDatos.Preparar(Empresa)
        Dim codigo = Registrar(1, Lineas({10, "3", "100", "110", "15/02/2028", "L1"}, {11, "2", "0", "900", DBNull.Value, DBNull.Value}),
            Tabla("CodProducto,ESN", {11, "ESN-1"}))
        Dim inv As New Inventario

        ' The new lines replace the old ones: product 10 disappears, product 11's "1.005,5"
        ' becomes 1005.5 and product 12 is added.
        Assert.True(inv.Modificar(codigo, 1, 3, 1, 1, 5, "42", New Date(2026, 12, 20), "1", "7400", 0, 1, "4500",
            Lineas({11, "1.005,5", "0", "900", DBNull.Value, DBNull.Value}, {12, "4", "5", "5", DBNull.Value, DBNull.Value})))
        Dim cabecera = inv.DsRecorrerDescripcion(codigo).Rows(0)
        ' DsRecorrerDescripcion returns the date as text, day first.
        Assert.Equal("20/12/2026", cabecera("FECHAINVENTARIO"))
        Assert.Equal(7400D, CDec(cabecera("COTIZACION2")))
        Dim leidas = BaseDatos.Leer("SELECT CODPRODUCTO, CANTIDAD FROM INVENTARIODETALLE ORDER BY CODPRODUCTO")
        Assert.Equal({"11 1005.5", "12 4"}, leidas.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0)).ToString & " " & CDec(r(1)).ToString("0.###", CultureInfo.InvariantCulture)))
        ' The ESN serial stays attached even though the lines were rewritten.
        Assert.Equal({"ESN-1"}, inv.CargarDsn(codigo).Rows.Cast(Of DataRow).Select(Function(r) r("ESN")))
        ' The "4500" argument is the amount recorded in the modify audit row.
        Assert.Equal("4500", Valor("SELECT MONTO FROM AUDITORIA WHERE MODIFICAR = 1"))
    End Sub
End Class
