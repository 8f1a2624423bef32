''' <summary>Closing the general and the partial counts of a branch.</summary>
<Collection("BaseDatos")>
Public Class CierreTests
    ''' <summary>
    ''' Branch 1 holds products 10, 11 and 14, and branch 2 holds product 11 only. Product 10 also
    ''' has one lot, L1, whose stock of 2 matches the branch stock, so the tests can check that
    ''' branch 2 and uncounted products stay as they were.
    ''' </summary>
    Private Const Stock = "INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, DESPRODUCTO, MANEJAVENC, PRODUCTOACTIVO) VALUES (14, 1, 'FUNDA', 0, 1) " &
        "INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL) VALUES (10, 1, 2, 2), (11, 1, 5, 5), (14, 1, 9, 9), (11, 2, 50, 50) " &
        "INSERT INTO PRODUCTOSUCURSALVENCIMIENTO(CODPRODUCTO, CODSUCURSAL, LOTE, FECHAVCTO, CANTIDAD, STOCKINICIAL) VALUES (10, 1, 'L1', '29/02/2028', 2, 2) "

    ''' <summary>
    ''' Takes the first column of every row, in the query's order. CDec throws on DBNull, so the
    ''' queries used here must not return NULL in that column.
    ''' </summary>
    Private Shared Function Cantidades(ByVal sql As String) As Decimal()
        Return BaseDatos.Leer(sql).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray
    End Function

    <Fact>
    Public Sub CierreInventarioGeneral_deja_el_stock_contado_y_cierra_los_inventarios()
        BaseDatos.Preparar(RegistroTests.Empresa & Stock)
        RegistroTests.Registrar(1, RegistroTests.Lineas({10, "3", "100", "110", "15/02/2028", "L1"}, {11, "2", "0", "900", DBNull.Value, DBNull.Value}),
            RegistroTests.Tabla("CodProducto,ESN", {11, "ESN-1"}))
        RegistroTests.Registrar(1, RegistroTests.Lineas({11, "4", "0", "900", DBNull.Value, DBNull.Value}))

        Assert.Equal(3L, New Inventario().CierreInventarioGeneral(3, 1, 1, "10/12/2026", 1))
        ' Each expected string is the row's CODPRODUCTO, CANTIDADENCONTRADA, STOCKACTUAL and
        ' COSTOPPALCIERRE, in that order. Product 11 was counted twice, 2 and 4, giving 6 found
        ' against a stock of 5, and product 10 gives 3 found against 2 at cost 100.
        Dim diferencias = BaseDatos.Leer("SELECT CODPRODUCTO, CANTIDADENCONTRADA, STOCKACTUAL, COSTOPPALCIERRE FROM INVENTARIODIFERENCIA ORDER BY CODPRODUCTO")
        Assert.Equal({"10 3 2 100", "11 6 5 900"}, diferencias.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) CDec(v).ToString("0")))))
        ' Ordered by branch and then product, the four rows are (1,10)=3 and (1,11)=6, which take
        ' the counted amounts, (1,14)=0, where the product was not counted, and (2,11)=50, where
        ' the branch was not closed.
        Assert.Equal({3D, 6D, 0D, 50D}, Cantidades("SELECT CANTIDAD FROM PRODUCTOSUCURSAL ORDER BY CODSUCURSAL, CODPRODUCTO"))
        Assert.Equal({3D}, Cantidades("SELECT CANTIDAD FROM PRODUCTOSUCURSALVENCIMIENTO"))
        Assert.Equal({1D, 1D}, Cantidades("SELECT ESTADO FROM INVENTARIO"))
        Assert.Equal({0D}, Cantidades("SELECT ESTADO FROM EQUIPOSSTOCK"))

        ' A second general close of the same branch is expected to return 2 instead of 3, and
        ' AUDITORIA is expected to hold two rows with an empty NUMERO.
        Assert.Equal(2L, New Inventario().CierreInventarioGeneral(3, 1, 1, "11/12/2026", 1))
        Assert.Equal({2D}, Cantidades("SELECT COUNT(*) FROM AUDITORIA WHERE NUMERO = ''"))
    End Sub

    <Fact>
    Public Sub CierreInventarioParcial_cambia_solo_el_stock_contado()
        BaseDatos.Preparar(RegistroTests.Empresa & Stock)
        RegistroTests.Registrar(2, RegistroTests.Lineas({11, "7", "0", "900", DBNull.Value, DBNull.Value}))

        Assert.Equal(3L, New Inventario().CierreInventarioParcial(3, 1, 1, "10/12/2026", 2))
        ' Only product 11, which was counted at 7, changes. Product 10 keeps 2 and product 14
        ' keeps 9 in branch 1, and branch 2 keeps 50.
        Assert.Equal({2D, 7D, 9D, 50D}, Cantidades("SELECT CANTIDAD FROM PRODUCTOSUCURSAL ORDER BY CODSUCURSAL, CODPRODUCTO"))
        Dim diferencia = BaseDatos.Leer("SELECT CANTIDADENCONTRADA, STOCKACTUAL FROM INVENTARIODIFERENCIA").Rows.Cast(Of DataRow).Single()
        Assert.Equal({7D, 5D}, diferencia.ItemArray.Select(Function(v) CDec(v)))
        Assert.Equal({2D}, Cantidades("SELECT CANTIDAD FROM PRODUCTOSUCURSALVENCIMIENTO"))
        Assert.Equal({1D}, Cantidades("SELECT ESTADO FROM INVENTARIO"))
    End Sub
End Class
