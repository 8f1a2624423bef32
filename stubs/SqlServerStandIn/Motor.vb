' Stand-in for SQL Server (tests and the example only): the T-SQL side. Parses each batch with
' ScriptDom and runs it on in-memory tables. It serves the statements, functions and types that
' SentIventario sends (see ../../../shared/STANDIN.md) and answers an error for anything else.

''' <summary>An error that the client sees as a SqlException.</summary>
Public Class ErrorSql
    Inherits Exception
    Sub New(ByVal mensaje As String)
        MyBase.New(mensaje)
    End Sub
End Class

''' <summary>N: number (Escala decimals kept, -1 all), T: text (Largo characters, 0 all), D: date.</summary>
Public Class Tipo
    Public Clase As Char
    Public Escala As Integer = -1
    Public Entero As Boolean
    Public Exacto As Boolean
    Public Largo As Integer
    Public SoloFecha As Boolean
End Class

Public Class Tabla
    Public Nombre As String
    Public Columnas As New List(Of String)
    Public Tipos As New List(Of Tipo)
    Public Filas As New List(Of Object())
    Function Indice(ByVal columna As String) As Integer
        Return Columnas.FindIndex(Function(c) String.Equals(c, columna, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

''' <summary>One change of an open transaction: Columna -1 an insert, -2 a delete, else an update.</summary>
Public Class Cambio
    Public Tabla As Tabla
    Public Fila As Object()
    Public Columna As Integer
    Public Viejo As Object
End Class

''' <summary>A result set (Nombres set) or the row count of an INSERT, UPDATE or DELETE.</summary>
Public Class Resultado
    Public Nombres As List(Of String)
    Public Filas As New List(Of Object())
    Public Cuenta As Long
End Class

Public Class Motor
    Public Tablas As New Dictionary(Of String, Tabla)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Runs one batch; log collects the changes when a transaction is open.</summary>
    Public Function Ejecutar(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal log As List(Of Cambio)) As List(Of Resultado)
        Dim errores As IList(Of ParseError) = Nothing
        Dim script = New TSql160Parser(False).Parse(New IO.StringReader(sql), errores)
        If errores.Count > 0 Then Throw New ErrorSql("Incorrect syntax: " & errores(0).Message & " (line " & errores(0).Line & ")")
        Dim lote As New Lote With {.Motor = Me, .Log = log}
        For Each p In parametros
            lote.Variables(p.Key) = New Variable With {.Valor = p.Value}
        Next
        ' Every GO-separated batch of the text runs in this one call and shares one Lote, so
        ' variables declared before a GO stay visible after it; SQL Server rejects GO in command
        ' text, since GO is a client tool's separator.
        For Each b In DirectCast(script, TSqlScript).Batches
            For Each st In b.Statements
                lote.Sentencia(st)
            Next
        Next
        Return lote.Resultados
    End Function

    Public Shared Sub Deshacer(ByVal log As List(Of Cambio))
        For i = log.Count - 1 To 0 Step -1
            Dim c = log(i)
            Select Case c.Columna
                Case -1 : c.Tabla.Filas.Remove(c.Fila)
                Case -2 : c.Tabla.Filas.Insert(Math.Min(CInt(c.Viejo), c.Tabla.Filas.Count), c.Fila)
                Case Else : c.Fila(c.Columna) = c.Viejo
            End Select
        Next
        log.Clear()
    End Sub
End Class

Public Class Variable
    Public Tipo As Tipo
    Public Valor As Object
End Class

Public Class Fuente
    Public [Alias] As String
    Public Tabla As Tabla
    Public Fila As Object()
End Class

''' <summary>The rows in scope for an expression; Grupo holds a group's rows when aggregating.</summary>
Public Class Contexto
    Public Fuentes As New List(Of Fuente)
    Public Padre As Contexto
    Public Grupo As List(Of Contexto)
End Class

Class BuscaAgregado
    Inherits TSqlFragmentVisitor
    Public Hay As Boolean
    Public Overrides Sub Visit(ByVal node As FunctionCall)
        If Lote.EsAgregado(node.FunctionName.Value) Then Hay = True
    End Sub
    Public Overrides Sub ExplicitVisit(ByVal node As ScalarSubquery)
    End Sub
End Class

Class Cursor
    Public Consulta As Object
    Public Filas As List(Of Object())
    Public Posicion As Integer
End Class

''' <summary>The state of one batch: variables, cursors, results and the statements' logic.</summary>
Public Class Lote
    Public Motor As Motor
    Public Log As List(Of Cambio)
    Public Variables As New Dictionary(Of String, Variable)(StringComparer.OrdinalIgnoreCase)
    Public Resultados As New List(Of Resultado)
    Private cursores As New Dictionary(Of String, Cursor)(StringComparer.OrdinalIgnoreCase)
    Private fetchStatus As Integer = -1
    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

    Public Sub Sentencia(ByVal st As Object)
        Select Case st.GetType.Name
            Case "CreateTableStatement"
                Dim t As New Tabla With {.Nombre = st.SchemaObjectName.BaseIdentifier.Value}
                ' Only names and types are kept: NOT NULL, defaults, keys and other constraints
                ' are ignored, so rows that SQL Server would reject are stored here.
                For Each c In st.Definition.ColumnDefinitions
                    t.Columnas.Add(c.ColumnIdentifier.Value)
                    t.Tipos.Add(TipoDe(c.DataType, 1))
                Next
                ' An existing table of the same name is replaced, where SQL Server raises an
                ' error; CREATE TABLE is not logged, so a rollback here keeps the table, unlike in
                ' SQL Server.
                Motor.Tablas(t.Nombre) = t
            Case "InsertStatement"
                Dim spec = st.InsertSpecification
                Dim t = Tabla(spec.Target)
                Dim indices As New List(Of Integer)
                For Each c In spec.Columns
                    indices.Add(IndiceColumna(t, c.MultiPartIdentifier.Identifiers))
                Next
                If indices.Count = 0 Then indices.AddRange(Enumerable.Range(0, t.Columnas.Count))
                Dim cuenta = 0
                For Each rv In spec.InsertSource.RowValues
                    Dim fila(t.Columnas.Count - 1) As Object
                    ' Values are not counted against the columns: extra values are ignored and too
                    ' few end in a .NET index error, where SQL Server raises its own error in
                    ' either case.
                    For i = 0 To indices.Count - 1
                        fila(indices(i)) = Convertir(Valor(rv.ColumnValues(i), New Contexto), t.Tipos(indices(i)))
                    Next
                    t.Filas.Add(fila)
                    Anotar(t, fila, -1, Nothing)
                    cuenta += 1
                Next
                Resultados.Add(New Resultado With {.Cuenta = cuenta})
            Case "UpdateStatement"
                Actualizar(st.UpdateSpecification)
            Case "DeleteStatement"
                Dim spec = st.DeleteSpecification
                Dim t = Tabla(spec.Target)
                Dim borrar = Contextos(t, spec.Target, Nothing, spec.WhereClause).Select(Function(c) c.Fuentes(0).Fila).ToList
                For Each fila In borrar
                    Anotar(t, fila, -2, t.Filas.IndexOf(fila))
                    t.Filas.Remove(fila)
                Next
                Resultados.Add(New Resultado With {.Cuenta = borrar.Count})
            Case "DeclareVariableStatement"
                For Each d In st.Declarations
                    ' Declaring a name again replaces the variable, where SQL Server raises an
                    ' error for a second declaration in one batch.
                    Dim v As New Variable With {.Tipo = TipoDe(d.DataType, 1)}
                    If d.Value IsNot Nothing Then v.Valor = Convertir(Valor(d.Value, New Contexto), v.Tipo)
                    Variables(d.VariableName.Value) = v
                Next
            Case "SetVariableStatement"
                Asignar(st.Variable.Name, Valor(st.Expression, New Contexto))
            Case "SelectStatement"
                Seleccionar(st.QueryExpression)
            Case "IfStatement"
                If Cierto(Condicion(st.Predicate, New Contexto)) Then
                    Sentencia(st.ThenStatement)
                ElseIf st.ElseStatement IsNot Nothing Then
                    Sentencia(st.ElseStatement)
                End If
            Case "WhileStatement"
                While Cierto(Condicion(st.Predicate, New Contexto))
                    Sentencia(st.Statement)
                End While
            Case "BeginEndBlockStatement"
                For Each s In st.StatementList.Statements
                    Sentencia(s)
                Next
            Case "DeclareCursorStatement"
                cursores(st.Name.Value) = New Cursor With {.Consulta = st.CursorDefinition.Select.QueryExpression}
            Case "OpenCursorStatement"
                Dim c = CursorDe(st)
                ' Opening a cursor that is already open starts it over here, where SQL Server
                ' raises an error.
                c.Filas = Proyectar(c.Consulta, Nothing).Filas
                c.Posicion = 0
            Case "FetchCursorStatement"
                Dim c = CursorDe(st)
                If c.Posicion < c.Filas.Count Then
                    ' The number of INTO variables is not checked against the cursor's columns,
                    ' which SQL Server requires to match.
                    For i = 0 To st.IntoVariables.Count - 1
                        Asignar(st.IntoVariables(i).Name, c.Filas(c.Posicion)(i))
                    Next
                    c.Posicion += 1
                    fetchStatus = 0
                Else
                    fetchStatus = -1
                End If
            Case "CloseCursorStatement"
                CursorDe(st).Filas = Nothing
            Case "DeallocateCursorStatement"
                cursores.Remove(st.Cursor.Name.Value)
            Case Else
                Throw New ErrorSql("The stand-in does not run " & st.GetType.Name & ".")
        End Select
    End Sub

    Private Function CursorDe(ByVal st As Object) As Cursor
        Dim c As Cursor = Nothing
        If Not cursores.TryGetValue(st.Cursor.Name.Value, c) Then Throw New ErrorSql("A cursor with the name '" & st.Cursor.Name.Value & "' does not exist.")
        Return c
    End Function

    Private Sub Anotar(ByVal t As Tabla, ByVal fila As Object(), ByVal columna As Integer, ByVal viejo As Object)
        If Log IsNot Nothing Then Log.Add(New Cambio With {.Tabla = t, .Fila = fila, .Columna = columna, .Viejo = viejo})
    End Sub

    Private Sub Asignar(ByVal nombre As String, ByVal valor As Object)
        Dim v As Variable = Nothing
        If Not Variables.TryGetValue(nombre, v) Then Throw New ErrorSql("Must declare the scalar variable """ & nombre & """.")
        v.Valor = Convertir(valor, v.Tipo)
    End Sub

    Private Function Tabla(ByVal referencia As Object) As Tabla
        Dim t As Tabla = Nothing
        Dim nombre As String = referencia.SchemaObject.BaseIdentifier.Value
        If Not Motor.Tablas.TryGetValue(nombre, t) Then Throw New ErrorSql("Invalid object name '" & nombre & "'.")
        Return t
    End Function

    Private Function IndiceColumna(ByVal t As Tabla, ByVal ids As Object) As Integer
        Dim nombre As String = ids(ids.Count - 1).Value
        Dim i = t.Indice(nombre)
        If i < 0 Then Throw New ErrorSql("Invalid column name '" & nombre & "'.")
        Return i
    End Function

    ''' <summary>UPDATE: every SET expression is read before any row is written.</summary>
    Private Sub Actualizar(ByVal spec As Object)
        Dim t = Tabla(spec.Target)
        Dim nombre As String = spec.Target.SchemaObject.BaseIdentifier.Value
        Dim filas As New List(Of Object())
        Dim nuevos As New List(Of Object())
        Dim columnas As New List(Of Integer)
        For Each s In spec.SetClauses
            columnas.Add(IndiceColumna(t, s.Column.MultiPartIdentifier.Identifiers))
        Next
        For Each c In Contextos(t, spec.Target, spec.FromClause, spec.WhereClause)
            Dim f = c.Fuentes.FirstOrDefault(Function(x) Igual(x.Alias, nombre))
            If f Is Nothing Then f = c.Fuentes.First(Function(x) x.Tabla Is t)
            If filas.Contains(f.Fila) Then Continue For
            filas.Add(f.Fila)
            Dim valores(columnas.Count - 1) As Object
            For i = 0 To columnas.Count - 1
                valores(i) = Convertir(Valor(spec.SetClauses(i).NewValue, c), t.Tipos(columnas(i)))
            Next
            nuevos.Add(valores)
        Next
        For n = 0 To filas.Count - 1
            For i = 0 To columnas.Count - 1
                Anotar(t, filas(n), columnas(i), filas(n)(columnas(i)))
                filas(n)(columnas(i)) = nuevos(n)(i)
            Next
        Next
        Resultados.Add(New Resultado With {.Cuenta = filas.Count})
    End Sub

    ''' <summary>The rows of an UPDATE or DELETE: its FROM list, or the target table alone.</summary>
    Private Function Contextos(ByVal t As Tabla, ByVal destino As Object, ByVal desde As Object, ByVal donde As Object) As List(Of Contexto)
        Dim combos As List(Of List(Of Fuente))
        If desde Is Nothing Then combos = Referencia(destino, Nothing) Else combos = Producto(desde.TableReferences, Nothing)
        Dim lista = combos.Select(Function(f) New Contexto With {.Fuentes = f}).ToList
        If donde IsNot Nothing Then lista = lista.Where(Function(c) Cierto(Condicion(donde.SearchCondition, c))).ToList
        Return lista
    End Function

    Private Sub Seleccionar(ByVal q As Object)
        Dim asignaciones As New List(Of Object)
        For Each e In q.SelectElements
            If TypeOf e Is SelectSetVariable Then asignaciones.Add(e)
        Next
        If asignaciones.Count = 0 Then
            Resultados.Add(Proyectar(q, Nothing))
            Return
        End If
        For Each c In Filas(q, Nothing)
            For Each a In asignaciones
                Asignar(a.Variable.Name, Valor(a.Expression, c))
            Next
        Next
    End Sub

    Private Function Proyectar(ByVal q As Object, ByVal padre As Contexto) As Resultado
        If Not TypeOf q Is QuerySpecification Then Throw New ErrorSql("The stand-in does not run " & q.GetType.Name & ".")
        Dim r As New Resultado With {.Nombres = New List(Of String)}
        For Each e In q.SelectElements
            If e.ColumnName IsNot Nothing Then
                r.Nombres.Add(e.ColumnName.Value)
            ElseIf TypeOf e.Expression Is ColumnReferenceExpression Then
                r.Nombres.Add(e.Expression.MultiPartIdentifier.Identifiers(e.Expression.MultiPartIdentifier.Identifiers.Count - 1).Value)
            Else
                r.Nombres.Add("")
            End If
        Next
        For Each c In Filas(q, padre)
            Dim fila(r.Nombres.Count - 1) As Object
            For i = 0 To fila.Length - 1
                fila(i) = Valor(q.SelectElements(i).Expression, c)
            Next
            r.Filas.Add(fila)
        Next
        Return r
    End Function

    ''' <summary>FROM, WHERE, GROUP BY (or aggregates over all rows) and ORDER BY of a query.</summary>
    Private Function Filas(ByVal q As Object, ByVal padre As Contexto) As List(Of Contexto)
        Dim lista As List(Of Contexto)
        If q.FromClause Is Nothing Then
            lista = New List(Of Contexto) From {New Contexto With {.Padre = padre}}
        Else
            lista = Producto(q.FromClause.TableReferences, padre).Select(Function(f) New Contexto With {.Fuentes = f, .Padre = padre}).ToList
        End If
        If q.WhereClause IsNot Nothing Then lista = lista.Where(Function(c) Cierto(Condicion(q.WhereClause.SearchCondition, c))).ToList
        Dim agregado As New BuscaAgregado
        For Each e In q.SelectElements
            e.Accept(agregado)
        Next
        If q.GroupByClause IsNot Nothing Then
            Dim grupos As New Dictionary(Of String, Contexto)
            Dim orden As New List(Of Contexto)
            For Each c In lista
                Dim clave As New Text.StringBuilder
                For Each g In q.GroupByClause.GroupingSpecifications
                    clave.Append(ClaveDe(Valor(g.Expression, c))).Append(ChrW(1))
                Next
                Dim grupo As Contexto = Nothing
                If Not grupos.TryGetValue(clave.ToString, grupo) Then
                    grupo = New Contexto With {.Fuentes = c.Fuentes, .Padre = padre, .Grupo = New List(Of Contexto)}
                    grupos(clave.ToString) = grupo
                    orden.Add(grupo)
                End If
                grupo.Grupo.Add(c)
            Next
            lista = orden
        ElseIf agregado.Hay Then
            Dim primero = If(lista.Count > 0, lista(0).Fuentes, New List(Of Fuente))
            lista = New List(Of Contexto) From {New Contexto With {.Fuentes = primero, .Padre = padre, .Grupo = lista}}
        End If
        If q.OrderByClause IsNot Nothing Then
            Dim elementos = q.OrderByClause.OrderByElements
            Dim claves = lista.ToDictionary(Function(c) c, Function(c) Enumerable.Range(0, elementos.Count).Select(Function(i) Valor(elementos(i).Expression, c)).ToArray)
            ' Sort keys are evaluated against the source rows, not the select list, so ORDER BY a
            ' column alias fails and ORDER BY 1 sorts nothing, where SQL Server sorts by that
            ' output column.
            lista = lista.OrderBy(Function(c) c, Comparer(Of Contexto).Create(
                Function(a, b)
                    For i = 0 To elementos.Count - 1
                        Dim r = Orden(claves(a)(i), claves(b)(i))
                        If elementos(i).SortOrder.ToString = "Descending" Then r = -r
                        If r <> 0 Then Return r
                    Next
                    Return 0
                End Function)).ToList
        End If
        Return lista
    End Function

    Private Function Producto(ByVal referencias As Object, ByVal padre As Contexto) As List(Of List(Of Fuente))
        Dim res As New List(Of List(Of Fuente)) From {New List(Of Fuente)}
        For Each r In referencias
            Dim parte = Referencia(r, padre)
            res = (From a In res From b In parte Select a.Concat(b).ToList).ToList
        Next
        Return res
    End Function

    Private Function Referencia(ByVal r As Object, ByVal padre As Contexto) As List(Of List(Of Fuente))
        Select Case r.GetType.Name
            Case "NamedTableReference"
                Dim t = Tabla(r)
                Dim nombre As String = If(r.Alias Is Nothing, t.Nombre, r.Alias.Value)
                Return t.Filas.Select(Function(f) New List(Of Fuente) From {New Fuente With {.Alias = nombre, .Tabla = t, .Fila = f}}).ToList
            Case "QualifiedJoin"
                Dim izquierda = Referencia(r.FirstTableReference, padre)
                Dim derecha = Referencia(r.SecondTableReference, padre)
                ' Only LEFT OUTER is treated as outer; RIGHT and FULL joins keep only matching
                ' pairs here, unlike SQL Server.
                Dim externa = r.QualifiedJoinType.ToString = "LeftOuter"
                Dim res As New List(Of List(Of Fuente))
                For Each a In izquierda
                    Dim alguna = False
                    For Each b In derecha
                        Dim combo = a.Concat(b).ToList
                        If Cierto(Condicion(r.SearchCondition, New Contexto With {.Fuentes = combo, .Padre = padre})) Then
                            res.Add(combo)
                            alguna = True
                        End If
                    Next
                    If externa AndAlso Not alguna Then res.Add(a.Concat(Vacias(r.SecondTableReference)).ToList)
                Next
                Return res
            Case Else
                Throw New ErrorSql("The stand-in does not read " & r.GetType.Name & ".")
        End Select
    End Function

    ''' <summary>The sources of the outer side of a LEFT OUTER JOIN that found no row: all NULL.</summary>
    Private Function Vacias(ByVal r As Object) As List(Of Fuente)
        If TypeOf r Is QualifiedJoin Then Return Vacias(r.FirstTableReference).Concat(Vacias(r.SecondTableReference)).ToList
        Dim t = Tabla(r)
        Return New List(Of Fuente) From {New Fuente With {.Alias = If(r.Alias Is Nothing, t.Nombre, r.Alias.Value), .Tabla = t}}
    End Function

    Private Function Columna(ByVal ids As Object, ByVal ctx As Contexto) As Object
        Dim nombre As String = ids(ids.Count - 1).Value
        Dim prefijo As String = If(ids.Count > 1, ids(ids.Count - 2).Value, Nothing)
        Dim c = ctx
        While c IsNot Nothing
            For Each f In c.Fuentes
                If prefijo Is Nothing OrElse Igual(f.Alias, prefijo) Then
                    Dim i = f.Tabla.Indice(nombre)
                    If i >= 0 Then Return If(f.Fila Is Nothing, Nothing, f.Fila(i))
                End If
            Next
            c = c.Padre
        End While
        Throw New ErrorSql("Invalid column name '" & If(prefijo Is Nothing, "", prefijo & ".") & nombre & "'.")
    End Function

    Public Shared Function EsAgregado(ByVal nombre As String) As Boolean
        Return {"MAX", "MIN", "SUM", "COUNT"}.Contains(nombre.ToUpperInvariant)
    End Function

    Private Function Valor(ByVal e As Object, ByVal ctx As Contexto) As Object
        Select Case e.GetType.Name
            Case "IntegerLiteral", "NumericLiteral"
                ' Every number literal becomes Decimal, so 7 / 2 gives 3.5 here, where SQL
                ' Server's integer division gives 3.
                Return Decimal.Parse(e.Value, Inv)
            Case "StringLiteral"
                Return e.Value
            Case "NullLiteral"
                Return Nothing
            Case "ColumnReferenceExpression"
                Return Columna(e.MultiPartIdentifier.Identifiers, ctx)
            Case "VariableReference"
                Dim v As Variable = Nothing
                If Not Variables.TryGetValue(e.Name, v) Then Throw New ErrorSql("Must declare the scalar variable """ & e.Name & """.")
                Return v.Valor
            Case "GlobalVariableExpression"
                If String.Equals(e.Name, "@@FETCH_STATUS", StringComparison.OrdinalIgnoreCase) Then Return CDec(fetchStatus)
                Throw New ErrorSql("The stand-in does not know " & e.Name & ".")
            Case "ParenthesisExpression"
                Return Valor(e.Expression, ctx)
            Case "UnaryExpression"
                Dim v = Valor(e.Expression, ctx)
                ' Only a minus sign is applied; ~ (bitwise NOT) returns its operand unchanged,
                ' unlike SQL Server.
                If v Is Nothing OrElse e.UnaryExpressionType.ToString <> "Negative" Then Return v
                Return -Numero(v)
            Case "BinaryExpression"
                Return Aritmetica(e.BinaryExpressionType.ToString, Valor(e.FirstExpression, ctx), Valor(e.SecondExpression, ctx))
            Case "ScalarSubquery"
                Dim r = Proyectar(e.QueryExpression, ctx)
                If r.Filas.Count > 1 Then Throw New ErrorSql("Subquery returned more than 1 value.")
                Return If(r.Filas.Count = 0, Nothing, r.Filas(0)(0))
            Case "CastCall"
                Return Convertir(Valor(e.Parameter, ctx), TipoDe(e.DataType, 30))
            Case "ConvertCall"
                Dim v = Valor(e.Parameter, ctx)
                Dim t = TipoDe(e.DataType, 30)
                ' Style 103 is the only style honoured; with any other style, or none, a date
                ' becomes text through Texto as yyyy-MM-dd HH:mm:ss, where SQL Server's default
                ' style gives a month-name form.
                If e.Style IsNot Nothing AndAlso TypeOf v Is Date AndAlso t.Clase = "T"c AndAlso e.Style.Value = "103" Then v = CDate(v).ToString("dd/MM/yyyy", Inv)
                Return Convertir(v, t)
            Case "SearchedCaseExpression"
                For Each w In e.WhenClauses
                    If Cierto(Condicion(w.WhenExpression, ctx)) Then Return Valor(w.ThenExpression, ctx)
                Next
                Return If(e.ElseExpression Is Nothing, Nothing, Valor(e.ElseExpression, ctx))
            Case "SimpleCaseExpression"
                Dim entrada = Valor(e.InputExpression, ctx)
                For Each w In e.WhenClauses
                    If Comparar(entrada, Valor(w.WhenExpression, ctx)) = 0 Then Return Valor(w.ThenExpression, ctx)
                Next
                Return If(e.ElseExpression Is Nothing, Nothing, Valor(e.ElseExpression, ctx))
            Case "FunctionCall"
                Return Funcion(e, ctx)
        End Select
        Throw New ErrorSql("The stand-in does not evaluate " & e.GetType.Name & ".")
    End Function

    Private Function Funcion(ByVal e As Object, ByVal ctx As Contexto) As Object
        Dim nombre As String = e.FunctionName.Value.ToUpperInvariant
        Dim p = e.Parameters
        If EsAgregado(nombre) Then
            Dim filas = If(ctx.Grupo, New List(Of Contexto) From {ctx})
            If nombre = "COUNT" AndAlso TypeOf p(0) Is ColumnReferenceExpression AndAlso p(0).ColumnType.ToString = "Wildcard" Then Return CDec(filas.Count)
            Dim valores = filas.Select(Function(c) Valor(p(0), c)).Where(Function(v) v IsNot Nothing).ToList
            Select Case nombre
                Case "COUNT" : Return CDec(valores.Count)
                Case "SUM" : Return If(valores.Count = 0, Nothing, valores.Sum(Function(v) Numero(v)))
                Case Else
                    Dim mejor As Object = Nothing
                    For Each v In valores
                        If mejor Is Nothing OrElse Comparar(v, mejor) * If(nombre = "MAX", 1, -1) > 0 Then mejor = v
                    Next
                    Return mejor
            End Select
        End If
        Select Case nombre
            Case "GETDATE" : Return Date.Now
            ' The result keeps the second argument's own type, while SQL Server converts it to the
            ' type of the first argument.
            Case "ISNULL" : Return If(Valor(p(0), ctx), Valor(p(1), ctx))
            Case "RTRIM", "LTRIM"
                Dim v = Valor(p(0), ctx)
                If v Is Nothing Then Return Nothing
                Return If(nombre = "RTRIM", Texto(v).TrimEnd(" "c), Texto(v).TrimStart(" "c))
        End Select
        Throw New ErrorSql("'" & nombre & "' is not a recognized built-in function name.")
    End Function

    Private Function Aritmetica(ByVal op As String, ByVal a As Object, ByVal b As Object) As Object
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        If op = "Add" AndAlso TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
        If op = "Add" AndAlso TypeOf a Is Date Then Return CDate(a).AddDays(Numero(b))
        Dim x = Numero(a), y = Numero(b)
        Select Case op
            Case "Add" : Return x + y
            Case "Subtract" : Return x - y
            Case "Multiply" : Return x * y
            Case "Divide", "Modulo"
                If y = 0 Then Throw New ErrorSql("Divide by zero error encountered.")
                Return If(op = "Divide", x / y, x Mod y)
        End Select
        Throw New ErrorSql("The stand-in does not compute " & op & ".")
    End Function

    ''' <summary>True, False, or Nothing for unknown (a comparison with NULL).</summary>
    Private Function Condicion(ByVal b As Object, ByVal ctx As Contexto) As Object
        Select Case b.GetType.Name
            Case "BooleanComparisonExpression"
                Dim r = Comparar(Valor(b.FirstExpression, ctx), Valor(b.SecondExpression, ctx))
                If r Is Nothing Then Return Nothing
                Select Case b.ComparisonType.ToString
                    Case "Equals" : Return r = 0
                    Case "NotEqualToBrackets", "NotEqualToExclamation" : Return r <> 0
                    Case "GreaterThan" : Return r > 0
                    Case "LessThan" : Return r < 0
                    Case "GreaterThanOrEqualTo" : Return r >= 0
                    Case "LessThanOrEqualTo" : Return r <= 0
                End Select
            Case "BooleanBinaryExpression"
                Dim x = Condicion(b.FirstExpression, ctx)
                Dim y = Condicion(b.SecondExpression, ctx)
                If b.BinaryExpressionType.ToString = "And" Then
                    If Object.Equals(x, False) OrElse Object.Equals(y, False) Then Return False
                    If x Is Nothing OrElse y Is Nothing Then Return Nothing
                    Return True
                End If
                If Object.Equals(x, True) OrElse Object.Equals(y, True) Then Return True
                If x Is Nothing OrElse y Is Nothing Then Return Nothing
                Return False
            Case "BooleanNotExpression"
                Dim x = Condicion(b.Expression, ctx)
                Return If(x Is Nothing, Nothing, Not CBool(x))
            Case "BooleanParenthesisExpression"
                Return Condicion(b.Expression, ctx)
            Case "BooleanIsNullExpression"
                Return (Valor(b.Expression, ctx) Is Nothing) <> b.IsNot
            Case "ExistsPredicate"
                Return Filas(b.Subquery.QueryExpression, ctx).Count > 0
        End Select
        Throw New ErrorSql("The stand-in does not evaluate " & b.GetType.Name & ".")
    End Function

    Private Shared Function Cierto(ByVal c As Object) As Boolean
        Return Object.Equals(c, True)
    End Function

    Private Shared Function Igual(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Compares as SQL Server does: NULL gives Nothing; text next to a number or date is converted.</summary>
    Private Function Comparar(ByVal a As Object, ByVal b As Object) As Integer?
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        If TypeOf a Is String AndAlso TypeOf b Is String Then
            ' Text compares by ordinal code ignoring case, not by a collation, so accented letters
            ' can compare and sort otherwise than under SQL Server's collations.
            Return String.Compare(CStr(a).TrimEnd(" "c), CStr(b).TrimEnd(" "c), StringComparison.OrdinalIgnoreCase)
        End If
        If TypeOf a Is Date OrElse TypeOf b Is Date Then Return Fecha(a).CompareTo(Fecha(b))
        Return Numero(a).CompareTo(Numero(b))
    End Function

    ''' <summary>ORDER BY: NULL first.</summary>
    Private Function Orden(ByVal a As Object, ByVal b As Object) As Integer
        If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, 0, 1) - If(b Is Nothing, 0, 1)
        Return Comparar(a, b).Value
    End Function

    Private Shared Function ClaveDe(ByVal v As Object) As String
        If v Is Nothing Then Return "N"
        If TypeOf v Is Decimal Then Return "n" & CDec(v).ToString("G29", Inv)
        If TypeOf v Is Date Then Return "d" & CDate(v).Ticks
        Return "t" & CStr(v).TrimEnd(" "c).ToUpperInvariant
    End Function

    Private Shared Function TipoDe(ByVal d As Object, ByVal largoTexto As Integer) As Tipo
        Dim p As New List(Of String)
        For Each x In d.Parameters
            p.Add(x.Value)
        Next
        Select Case d.SqlDataTypeOption.ToString
            Case "Numeric", "Decimal"
                Return New Tipo With {.Clase = "N"c, .Escala = If(p.Count > 1, CInt(p(1)), 0), .Exacto = True}
            Case "Int", "TinyInt", "SmallInt", "BigInt", "Bit"
                ' Integer types keep no range, so values beyond int or tinyint do not overflow,
                ' and bit keeps any whole number instead of becoming 1.
                Return New Tipo With {.Clase = "N"c, .Escala = 0, .Entero = True}
            Case "Money", "SmallMoney"
                Return New Tipo With {.Clase = "N"c, .Escala = 4}
            Case "Float", "Real"
                Return New Tipo With {.Clase = "N"c}
            Case "VarChar", "Char", "NVarChar", "NChar"
                Dim largo = largoTexto
                If p.Count > 0 Then largo = If(p(0).ToUpperInvariant = "MAX", 0, CInt(p(0)))
                Return New Tipo With {.Clase = "T"c, .Largo = largo}
            Case "DateTime", "SmallDateTime", "DateTime2"
                Return New Tipo With {.Clase = "D"c}
            Case "Date"
                Return New Tipo With {.Clase = "D"c, .SoloFecha = True}
        End Select
        Throw New ErrorSql("The stand-in does not know the type " & d.SqlDataTypeOption.ToString & ".")
    End Function

    ''' <summary>A value stored in a column or variable takes its type.</summary>
    Public Shared Function Convertir(ByVal v As Object, ByVal t As Tipo) As Object
        If v Is Nothing OrElse t Is Nothing Then Return v
        Select Case t.Clase
            Case "N"c
                If t.Exacto AndAlso TypeOf v Is String AndAlso CStr(v).Trim = "" Then Throw New ErrorSql("Error converting data type nvarchar to numeric.")
                Dim d = Numero(v)
                ' Text such as '4.5' becomes 4 in an integer column here, while SQL Server fails
                ' to convert that text to int.
                If t.Entero Then Return Decimal.Truncate(d)
                If t.Escala >= 0 Then Return Math.Round(d, t.Escala, MidpointRounding.AwayFromZero)
                Return d
            Case "T"c
                Dim s = Texto(v)
                ' Too-long text is cut silently; SQL Server does that for variables but raises
                ' 'String or binary data would be truncated' when an INSERT or UPDATE writes it
                ' into a column.
                Return If(t.Largo > 0 AndAlso s.Length > t.Largo, s.Substring(0, t.Largo), s)
            Case Else
                Return If(t.SoloFecha, Fecha(v).Date, Fecha(v))
        End Select
    End Function

    Public Shared Function Numero(ByVal v As Object) As Decimal
        If TypeOf v Is Decimal Then Return CDec(v)
        If TypeOf v Is String Then
            Dim s = CStr(v).Trim
            If s = "" Then Return 0
            Dim d As Decimal
            If Decimal.TryParse(s, Globalization.NumberStyles.Float, Inv, d) Then Return d
            Throw New ErrorSql("Error converting data type varchar to numeric: '" & s & "'.")
        End If
        Throw New ErrorSql("Operand type clash: " & v.GetType.Name & " is incompatible with numeric.")
    End Function

    Public Shared Function Texto(ByVal v As Object) As String
        If TypeOf v Is Decimal Then Return CDec(v).ToString(Inv)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss", Inv)
        Return CStr(v)
    End Function

    Private Shared ReadOnly Formatos As String() = {"d/M/yyyy", "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss", "d-M-yyyy", "d.M.yyyy",
        "yyyy-M-d", "yyyy-M-d H:mm:ss", "yyyy-M-d H:mm:ss.fff", "yyyy-M-dTH:mm:ss", "yyyyMMdd"}

    ''' <summary>Text is read day-month-year, the date format of a Spanish-language login.</summary>
    Public Shared Function Fecha(ByVal v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        If TypeOf v Is Decimal Then Return New Date(1900, 1, 1).AddDays(CDbl(v))
        If CStr(v).Trim = "" Then Return New Date(1900, 1, 1)
        Dim d As Date
        ' Text in yyyy-M-d form is always read year-month-day here; SQL Server, under a
        ' day-month-year date format, reads it for datetime as year-day-month, so '2027-03-20'
        ' fails there but not here.
        If Date.TryParseExact(CStr(v).Trim, Formatos, Inv, Globalization.DateTimeStyles.None, d) Then Return d
        Throw New ErrorSql("Conversion failed when converting date and/or time from character string: '" & CStr(v) & "'.")
    End Function
End Class
