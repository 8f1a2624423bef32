''' <summary>Browsing counts, their lines and serials, and a product's data.</summary>
<Collection("BaseDatos")>
Public Class LecturaTests
    ''' <summary>
    ''' The codes and descriptions carry trailing spaces, such as 'YOGUR  ' and 'GS  ', so the
    ''' assertions that expect 'YOGUR' and 'GUARANIES' test the trimming. Inventory 2 belongs to
    ''' company 2 and must be left out of company 1's results. Product 11's line has NULL cost, lot
    ''' and expiry.
    ''' </summary>
    Private Const Comunes = "INSERT INTO MONEDA VALUES (1, 1, 'GS  ', 'GUARANIES  ') " &
        "INSERT INTO SUCURSAL VALUES (1, 1, '001 ', 'CASA CENTRAL  ') " &
        "INSERT INTO TIPOCOMPROBANTE VALUES (5, 1, 'INV ', 'INVENTARIO  ') " &
        "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, CODFAMILIA, CODIVA, CODMONEDA, CODIGOBARRA, MANEJAVENC, PRODUCTOACTIVO) " &
        "VALUES (10, 1, 'YOGUR  ', 7, 3, 1, '779  ', 1, 1), (11, 1, 'TELEFONO', 7, 3, 1, '780', 0, 1) " &
        "INSERT INTO INVENTARIO(CODINVENTARIO, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMINVENTARIO, ESTADO, TIPOINVENTARIO, FECHAINVENTARIO, COTIZACION1, COTIZACION2) " &
        "VALUES (1, 1, 1, 5, 1, '42', 0, 1, '05/03/2026', 1, 7300), (2, 2, 1, 5, 1, '1', 0, 1, '06/03/2026', 1, 1) " &
        "INSERT INTO INVENTARIODETALLE(CODINVENTARIO, CODPRODUCTO, CANTIDAD, COSTOPP, COSTOULTIMO, LOTE, FECHAVCTO) " &
        "VALUES (1, 10, 3.5, 100, 110, 'L1', '31/03/2027'), (1, 11, 2, NULL, 900, NULL, NULL) "

    <Fact>
    Public Sub DsRecorrer_da_los_codigos_de_la_empresa_y_la_cabecera_con_descripciones()
        BaseDatos.Preparar(Comunes)
        Dim inv As New Inventario
        Dim codigos = inv.DsRecorrerCodigo(1)
        ' Only inventory 1 is expected, because inventory 2 is stored under company 2.
        Assert.Equal({1D}, codigos.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("CODINVENTARIO"))))
        Dim cabecera = inv.DsRecorrerDescripcion(1).Rows(0)
        ' The date comes back as a dd/MM/yyyy string, not as a DateTime, so this compares text.
        Assert.Equal("05/03/2026", cabecera("FECHAINVENTARIO"))
        Assert.Equal("GUARANIES", cabecera("DESMONEDA"))
        Assert.Equal("CASA CENTRAL", cabecera("DESSUCURSAL"))
        Assert.Equal("INVENTARIO", cabecera("DESCOMPROBANTE"))
        Assert.Equal(7300D, CDec(cabecera("COTIZACION2")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_sin_moneda_no_da_fila()
        BaseDatos.Preparar(Comunes & "DELETE FROM MONEDA")
        ' Once the currency row is gone, the header query is expected to return no row at all, not
        ' a row with an empty DESMONEDA.
        Assert.Equal(0, New Inventario().DsRecorrerDescripcion(1).Rows.Count)
    End Sub

    <Fact>
    Public Sub drDetalle_da_las_lineas_con_el_producto_y_vacio_sin_lote()
        BaseDatos.Preparar(Comunes)
        Dim lineas As New DataTable
        Using dr = New Inventario().drDetalle(1)
            lineas.Load(dr)
        End Using
        ' The NULL lot and expiry of product 11 are expected back as empty strings and its NULL
        ' COSTOPP as 0 under COSTOPROMEDIO, while product 10's date comes back formatted as
        ' dd/MM/yyyy.
        Dim yogur = lineas.Select("CODPRODUCTO = 10")(0)
        Assert.Equal("YOGUR", yogur("DESPRODUCTO"))
        Assert.Equal("31/03/2027", yogur("VENCIMIENTO"))
        Assert.Equal("L1", yogur("LOTE"))
        Assert.Equal(3.5D, CDec(yogur("CANTIDAD")))
        Dim telefono = lineas.Select("CODPRODUCTO = 11")(0)
        Assert.Equal("", telefono("VENCIMIENTO"))
        Assert.Equal("", telefono("LOTE"))
        Assert.Equal(0D, CDec(telefono("COSTOPROMEDIO")))
    End Sub

    <Fact>
    Public Sub Cargar_da_los_seriales_del_inventario()
        ' Subdetail 4 links ESN-1 to inventory 2, and subdetail 1 links ESN-2 to inventory 1, so
        ' each loader must filter on the inventory.
        BaseDatos.Preparar(Comunes &
            "INSERT INTO EQUIPOSSTOCK(CODEQUIPO, CODPRODUCTO, ESN, CODSUCURSAL, ESTADO) VALUES (1, 11, 'ESN-1', 1, 0), (2, 11, 'ESN-2', 1, 0) " &
            "INSERT INTO SIMCCARDSTOCK(CODSIMCARD, CODPRODUCTO, NUMSINCARD, CODSUCURSAL, ESTADO) VALUES (1, 11, 'SIM-1', 1, 0) " &
            "INSERT INTO TPYSTOCK(CODTPY, CODPRODUCTO, NUMPTY, CODSUCURSAL, ESTADO) VALUES (1, 10, 'TPY-1', 1, 0) " &
            "INSERT INTO INVENTARIOSUBDETALLE(CODSUBDETALLE, CODINVENTARIO, CODPRODUCTO, CODEQUIPO, CODSIMCARD, CODTPY) " &
            "VALUES (1, 1, 11, 2, NULL, NULL), (2, 1, 11, NULL, 1, NULL), (3, 1, 10, NULL, NULL, 1), (4, 2, 11, 1, NULL, NULL)")
        Dim inv As New Inventario
        ' ESN-1 is in stock but is linked only to inventory 2, so only ESN-2 may appear. The SIM
        ' and TPY columns are read as NUMSIMCARD and NUMTPY, while the stock tables store them as
        ' NUMSINCARD and NUMPTY.
        Assert.Equal({"ESN-2"}, inv.CargarDsn(1).Rows.Cast(Of DataRow).Select(Function(r) r("ESN")))
        Assert.Equal({"SIM-1"}, inv.CargarSimCard(1).Rows.Cast(Of DataRow).Select(Function(r) r("NUMSIMCARD")))
        Assert.Equal({"TPY-1"}, inv.CargarTpy(1).Rows.Cast(Of DataRow).Select(Function(r) r("NUMTPY")))
    End Sub

    <Fact>
    Public Sub Productos_Datos_da_familia_iva_moneda_y_precio()
        ' Family 7 exists for companies 1 and 2 with different descriptions, and the three PRECIO
        ' rows differ only in their fourth-from-last or second-from-last column. This lets the
        ' assertions show which row is chosen.
        BaseDatos.Preparar(Comunes &
            "INSERT INTO FAMILIA VALUES (7, 1, 'LAC ', 'LACTEOS  '), (7, 2, 'OTR', 'OTRA EMPRESA') " &
            "INSERT INTO IVA(CODIVA, CODEMPRESA, NUMIVA, DESIVA, PORCENTAJEIVA, COHEFICIENTE) VALUES (3, 1, '10', 'IVA 10', 10, 11) " &
            "INSERT INTO PRECIO VALUES (10, 1, 1, 2, 1, 5500), (10, 1, 1, 2, 2, 1.25), (10, 1, 2, 2, 1, 9999)")
        Dim inv As New Inventario
        ' The five arguments equal the first five columns of the 5500 price row, so that price is
        ' expected. The rows with 1.25 and 9999 differ in their fifth and third columns.
        Dim p = inv.Productos_Datos(10, 1, 1, 2, 1).Rows(0)
        Assert.Equal("LAC", p("NUMFAMILIA"))
        Assert.Equal("LACTEOS", p("DESFAMILIA"))
        Assert.Equal(10D, CDec(p("PORCENTAJEIVA")))
        Assert.Equal("GUARANIES", p("DESMONEDA"))
        ' No line data is inserted, so DESLINEA is expected to be an empty string rather than
        ' DBNull.
        Assert.Equal("", p("DESLINEA"))
        Assert.Equal(5500D, CDec(p("PRECIOVENTA")))
        ' With 3 as the fourth argument, no PRECIO row matches, and the price is expected as 0
        ' instead of a missing row or DBNull.
        Assert.Equal(0D, CDec(inv.Productos_Datos(10, 1, 1, 3, 1).Rows(0)("PRECIOVENTA")))
    End Sub
End Class
