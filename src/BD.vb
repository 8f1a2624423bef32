Namespace Global.BD
    ''' <summary>
    ''' Opens and closes the connection the data classes share. The connection string is the
    ''' connectionStrings entry "SentIventario" of the host program's .config.
    ''' </summary>
    Public Class ABD
        ''' <summary>
        ''' Gives the connection its string and opens it, unless it is open already (drDetalle
        ''' leaves it open for its reader).
        ''' </summary>
        Public Sub Abrir(ByVal sqlc As SqlConnection)
            If sqlc.State = ConnectionState.Open Then Exit Sub
            sqlc.ConnectionString = ConfigurationManager.ConnectionStrings("SentIventario").ConnectionString
            sqlc.Open()
        End Sub

        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub
    End Class
End Namespace
