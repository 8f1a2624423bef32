''' <summary>
''' Uses the library as the suite's screens do: records a count, reads it back and closes it.
''' Run it with the SQL Server stand-in started with Esquema.sql and Datos.sql (see README.md).
''' </summary>
Module Ejemplo
    Sub Main()
        ' Now.ToShortDateString below formats today's date by this culture, so the dates given to
        ' Insertar and CierreInventarioGeneral follow it.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-PY")
        Dim detalles As New DataTable
        For Each c In {"CodProducto", "Cantidad", "CostoPromedio", "UltimoCosto", "vencimiento", "lote"}
            detalles.Columns.Add(c)
        Next
        detalles.Rows.Add(10, "10", "4.500", "4.600", "20/03/2027", "L-0325")
        ' Product 11 has no lot or expiry, so those cells are DBNull; its serial number goes in
        ' esn under the same CodProducto.
        detalles.Rows.Add(11, "1", "0", "850.000", DBNull.Value, DBNull.Value)
        Dim esn As New DataTable
        esn.Columns.Add("CodProducto")
        esn.Columns.Add("ESN")
        esn.Rows.Add(11, "356938035643809")
        Dim simcard As New DataTable
        simcard.Columns.Add("CodProducto")
        simcard.Columns.Add("NUMSIMCARD")
        ' simcard and tarjeta keep their columns but get no rows.
        Dim tarjeta As New DataTable
        tarjeta.Columns.Add("CodProducto")
        tarjeta.Columns.Add("NUMTPY")

        Dim inv As New Inventario
        ' The value Insertar returns is the key that every later call reads back by.
        Dim codigo = inv.Insertar(1, 1, 1, 1, 5, "", Now.ToShortDateString, "0", "1", "7300", 1, detalles, "127.0.0.1", esn, simcard, tarjeta)
        Console.WriteLine("Insertar: count " & codigo)

        Dim cabecera = inv.DsRecorrerDescripcion(codigo).Rows(0)
        Console.WriteLine("DsRecorrerDescripcion: number " & cabecera("NUMINVENTARIO") & ", " & cabecera("FECHAINVENTARIO") & ", " & _
            cabecera("DESSUCURSAL") & ", " & cabecera("DESMONEDA") & ", " & cabecera("DESCOMPROBANTE"))

        ' Using disposes the reader once its rows are printed.
        Using dr = inv.drDetalle(codigo)
            While dr.Read
                Console.WriteLine("drDetalle: " & dr("DESPRODUCTO") & " x " & dr("CANTIDAD") & ", lot '" & dr("LOTE") & "', expiry '" & dr("VENCIMIENTO") & "'")
            End While
        End Using

        For Each serial As DataRow In inv.CargarDsn(codigo).Rows
            Console.WriteLine("CargarDsn: " & serial("ESN"))
        Next

        Console.WriteLine("CierreInventarioGeneral: " & inv.CierreInventarioGeneral(1, 1, 1, Now.ToShortDateString, 1))
    End Sub
End Module
