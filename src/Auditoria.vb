Namespace Global.SentAuditoria
    ''' <summary>
    ''' Writes audit rows through the command it is handed, so the row belongs to the caller's
    ''' transaction.
    ''' </summary>
    Public Class Auditoria
        ''' <summary>
        ''' cmd must come with its connection, and any transaction, already set; its CommandText is
        ''' overwritten and its parameters are cleared on the way out, whether or not the insert
        ''' succeeds.
        ''' </summary>
        Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal comprobante As String, ByVal numero As String, _
            ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechaDocumento As String, _
            ByVal fechaSistema As String, ByVal observacion As String, ByVal monto As String, ByVal cantidadItems As Integer, _
            ByVal insertar As Integer, ByVal modificar As Integer, ByVal eliminar As Integer, ByVal codigo_usuario As Long, _
            ByVal codigo_empresa As Long, ByVal cmd As SqlCommand)
            ' nombres and valores pair up by index, so a new column needs an entry in both at the
            ' same place.
            Dim nombres() As String = {"@MODULO", "@SUCURSAL", "@COMPROBANTE", "@NUMERO", "@MONEDA", "@COTIZACION1", "@COTIZACION2", _
                "@FECHADOCUMENTO", "@FECHASISTEMA", "@OBSERVACION", "@MONTO", "@CANTIDADITEMS", "@INSERTAR", "@MODIFICAR", _
                "@ELIMINAR", "@CODUSUARIO", "@CODEMPRESA"}
            Dim valores() As Object = {modulo, sucursal, comprobante, numero, moneda, cotizacion1, cotizacion2, fechaDocumento, _
                fechaSistema, observacion, monto, cantidadItems, insertar, modificar, eliminar, codigo_usuario, codigo_empresa}
            ' Column names are the parameter names without '@' ("@MODULO" becomes MODULO), so each
            ' parameter must be named as its column; FECGRA takes the server's GETDATE().
            cmd.CommandText = "INSERT INTO AUDITORIA(" & String.Join(", ", nombres).Replace("@", "") & ", FECGRA) " & _
                "VALUES(" & String.Join(", ", nombres) & ", GETDATE())"
            For i As Integer = 0 To nombres.Length - 1
                ' A string argument that is Nothing goes out as '', since SqlClient does not send
                ' a parameter whose value is Nothing and the INSERT would then fail.
                cmd.Parameters.AddWithValue(nombres(i), If(valores(i), ""))
            Next
            Try
                cmd.ExecuteNonQuery()
            Finally
                cmd.Parameters.Clear()
            End Try
        End Sub

        ''' <summary>An audit row with no branch, voucher, currency, rates or dates.</summary>
        Public Sub InsertarTabla(ByVal modulo As String, ByVal numero As String, ByVal observacion As String, ByVal insertar As Integer, _
            ByVal modificar As Integer, ByVal eliminar As Integer, ByVal codigo_usuario As Long, ByVal codigo_empresa As Long, _
            ByVal cmd As SqlCommand)
            ' Passes '0' as the amount and 0 items, with blank text for every other missing field.
            InsertarMovimiento(modulo, "", "", numero, "", "", "", "", "", observacion, "0", 0, insertar, modificar, eliminar, _
                codigo_usuario, codigo_empresa, cmd)
        End Sub
    End Class
End Namespace
