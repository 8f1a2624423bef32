''' <summary>Migrating a count, a blank header and then its lines.</summary>
<Collection("BaseDatos")>
Public Class MigracionTests
    <Fact>
    Public Sub InsertarMigra_e_InsertarDetalle_graban_cabecera_y_lineas()
        ' Seeds a count with code 6, so the migrated one should take code 7.
        BaseDatos.Preparar(RegistroTests.Empresa &
            "INSERT INTO INVENTARIO(CODINVENTARIO, CODEMPRESA, NUMINVENTARIO) VALUES (6, 1, '99')")
        Dim inv As New Inventario
        Dim numero = inv.InsertarMigra(3, "1", 1, 5)

        ' The result is one past the seeded 6, and the same value is expected as the header's text
        ' number and in the audit row.
        Assert.Equal(7, numero)
        Dim cabecera = BaseDatos.Leer("SELECT NUMINVENTARIO, ESTADO, TIPOINVENTARIO, FECHAINVENTARIO, COTIZACION1, COTIZACION2, CODMONEDA, CODEMPRESA FROM INVENTARIO WHERE CODINVENTARIO = 7").Rows(0)
        Assert.Equal("7", cabecera("NUMINVENTARIO"))
        Assert.Equal(Date.Today, cabecera("FECHAINVENTARIO"))
        ' The remaining header columns are expected at fixed values: 0, 0, 1, 4000, 1 and 1.
        Assert.Equal({0D, 0D, 1D, 4000D, 1D, 1D}, {"ESTADO", "TIPOINVENTARIO", "COTIZACION1", "COTIZACION2", "CODMONEDA", "CODEMPRESA"}.Select(Function(c) CDec(cabecera(c))))
        Assert.Equal("7", BaseDatos.Leer("SELECT NUMERO FROM AUDITORIA WHERE INSERTAR = 1").Rows.Cast(Of DataRow).Single()(0))

        Assert.True(inv.InsertarDetalle(numero, 11, 1.2345D, 100, 110))
        Assert.True(inv.InsertarDetalle(numero, 10, 0D, 100, 110))
        Dim lineas = BaseDatos.Leer("SELECT CODPRODUCTO, CANTIDAD, COSTOPP, COSTOULTIMO FROM INVENTARIODETALLE WHERE CODINVENTARIO = 7 ORDER BY CODPRODUCTO")
        ' The quantity 1.2345 comes back as 1.234, not the 1.235 that formatting 1.2345 itself
        ' gives, so fewer decimals are stored. Product 10, sent with zero quantity, is expected
        ' with a last cost of 0, not 110.
        Assert.Equal({"10 0 100 0", "11 1.234 100 110"}, lineas.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray.Select(Function(v) CDec(v).ToString("0.###", CultureInfo.InvariantCulture)))))
    End Sub

    <Fact>
    Public Sub InsertarMigra_sin_empresa_no_graba_nada()
        BaseDatos.Preparar(RegistroTests.Empresa)
        Assert.Equal(0, New Inventario().InsertarMigra(3, "", 1, 5))
        ' Both counts are summed, so the test fails if either a header or an audit row was
        ' written.
        Assert.Equal(0, BaseDatos.Leer("SELECT CODINVENTARIO FROM INVENTARIO").Rows.Count + BaseDatos.Leer("SELECT NUMERO FROM AUDITORIA").Rows.Count)
    End Sub
End Class
