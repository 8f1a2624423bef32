Namespace Global.Funcion
    ''' <summary>
    ''' One-value lookups by code and company. Each runs on its own connection, since callers use
    ''' them while their own transaction is open.
    ''' </summary>
    Public Class Funcion
        Private ser As New BD.ABD

        ''' <summary>
        ''' The value of campo in the row of tabla whose campoCodigo is codigo and whose CODEMPRESA
        ''' is empresa; 0 when there is none or it is NULL. empresa goes into the SQL text, so it
        ''' may carry a further condition after the company code.
        ''' </summary>
        Public Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Object, ByVal empresa As String) As Object
            Dim valor As Object = Buscar(campo, tabla, campoCodigo, codigo, empresa)
            If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
            Return valor
        End Function

        ''' <summary>The same value as trimmed text; '' when there is none.</summary>
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Object, ByVal empresa As String) As String
            Dim valor As Object = Buscar(campo, tabla, campoCodigo, codigo, empresa)
            If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
            Return valor.ToString.Trim
        End Function

        Private Function Buscar(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Object, ByVal empresa As String) As Object
            Dim sqlc As New SqlConnection
            ser.Abrir(sqlc)
            Try
                Dim cmd As New SqlCommand("SELECT " & campo & " FROM " & tabla & " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = " & empresa, sqlc)
                cmd.Parameters.AddWithValue("@CODIGO", codigo)
                Return cmd.ExecuteScalar
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function
    End Class
End Namespace
