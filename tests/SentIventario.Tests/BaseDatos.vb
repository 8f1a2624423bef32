''' <summary>
''' Starts the SQL Server stand-in with the schema for the tests, and runs each test's own rows.
''' </summary>
Public Class BaseDatos
    Implements IDisposable
    Private proceso As Process

    Sub New()
        Dim carpeta = AppDomain.CurrentDomain.BaseDirectory
        proceso = Process.Start(New ProcessStartInfo("mono", "SqlServerStandIn.exe Esquema.sql") With {
            .WorkingDirectory = carpeta, .UseShellExecute = False, .RedirectStandardOutput = True})
        proceso.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        proceso.Kill()
    End Sub

    ''' <summary>Empties every table, then runs the given batch; the users' culture is es-PY.</summary>
    Public Shared Sub Preparar(ByVal sql As String)
        ' The culture stays set on the calling test thread, so the tested code that runs after
        ' Preparar sees es-PY formats.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        ' The deletes and the test's own rows go together as one batch and one round trip. Any
        ' table that is missing from this list keeps rows left by earlier tests.
        Ejecutar(String.Join(" ", {"MONEDA", "SUCURSAL", "TIPOCOMPROBANTE", "DETPC", "FAMILIA", "IVA", "PRODUCTOS", "PRECIO",
            "PRODUCTOSUCURSAL", "PRODUCTOSUCURSALVENCIMIENTO", "INVENTARIO", "INVENTARIODETALLE", "INVENTARIOSUBDETALLE",
            "INVENTARIODIFERENCIA", "EQUIPOSSTOCK", "SIMCCARDSTOCK", "TPYSTOCK", "AUDITORIA"}.Select(Function(t) "DELETE FROM " & t)) & " " & sql)
    End Sub

    Public Shared Sub Ejecutar(ByVal sql As String)
        Using sqlc As New SqlConnection(ConfigurationManager.ConnectionStrings("SentIventario").ConnectionString)
            sqlc.Open()
            Call New SqlCommand(sql, sqlc).ExecuteNonQuery()
        End Using
    End Sub

    Public Shared Function Leer(ByVal sql As String) As DataTable
        Dim tabla As New DataTable
        Using da As New SqlDataAdapter(sql, ConfigurationManager.ConnectionStrings("SentIventario").ConnectionString)
            da.Fill(tabla)
        End Using
        Return tabla
    End Function
End Class

<CollectionDefinition("BaseDatos")>
Public Class ColeccionBaseDatos
    Implements ICollectionFixture(Of BaseDatos)
End Class
