' Stand-in for SQL Server (tests and the example only), not a database: it speaks the part of TDS
' 7.4 that Mono's System.Data.SqlClient uses (prelogin without encryption, login, SQL batches,
' sp_executesql, transactions) and runs each batch on Motor's in-memory tables.
' mono SqlServerStandIn.exe [--port N] [script.sql ...]: runs each script at start, then serves
' on 127.0.0.1 until ended.

Module Servidor
    Sub Main(ByVal args As String())
        Dim motor As New Motor
        Dim puerto = 1433
        Dim i = 0
        While i < args.Length
            If args(i) = "--port" Then
                puerto = CInt(args(i + 1))
                i += 1
            Else
                motor.Ejecutar(IO.File.ReadAllText(args(i)), New Dictionary(Of String, Object), Nothing)
            End If
            i += 1
        End While
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & puerto)
        Do
            Dim sesion As New Sesion With {.Cliente = oyente.AcceptTcpClient(), .Motor = motor}
            Dim hilo As New Thread(AddressOf sesion.Atender) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub
End Module

''' <summary>One client connection: reads TDS messages and answers them.</summary>
Class Sesion
    Public Cliente As TcpClient
    Public Motor As Motor
    Private red As NetworkStream
    Private transaccion As List(Of Cambio)
    Private numeroTransaccion As Long
    Private Const TamanoPaquete = 4096
    Private Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub Atender()
        red = Cliente.GetStream
        Try
            Do
                Dim tipo, estado As Byte
                Dim datos = LeerMensaje(tipo, estado)
                If datos Is Nothing Then Exit Do
                ' A reset-connection flag only rolls back the session's open transaction here,
                ' while SQL Server also resets the rest of the session's state.
                If (estado And &H18) <> 0 Then Revertir()
                Select Case tipo
                    Case 18 : Enviar(Prelogin())
                    ' The login packet's contents are never read, so any user name and password is
                    ' accepted, unlike SQL Server, which authenticates the login before it
                    ' answers.
                    Case 16 : Enviar(Login())
                    Case 1 : Enviar(Ejecutar(Text.Encoding.Unicode.GetString(datos, Encabezados(datos), datos.Length - Encabezados(datos)), New Dictionary(Of String, Object), False))
                    Case 3 : Enviar(Rpc(datos))
                    Case 14 : Enviar(GestorTransaccion(datos))
                    Case 6 : Enviar(Done(&HFD, &H20, 0))
                End Select
            Loop
        Catch ex As IOException
        Finally
            Revertir()
            Cliente.Close()
        End Try
    End Sub

    Private Sub Revertir()
        SyncLock Motor
            If transaccion IsNot Nothing Then Motor.Deshacer(transaccion)
            transaccion = Nothing
        End SyncLock
    End Sub

    Private Function LeerMensaje(ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Do
            Dim cabecera = Leer(8)
            If cabecera Is Nothing Then Return Nothing
            If mensaje.Length = 0 Then
                tipo = cabecera(0)
                estado = cabecera(1)
            End If
            Dim cuerpo = Leer(cabecera(2) * 256 + cabecera(3) - 8)
            If cuerpo Is Nothing Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) <> 0 Then Return mensaje.ToArray
        Loop
    End Function

    Private Function Leer(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim leidos = 0
        While leidos < n
            Dim r = red.Read(b, leidos, n - leidos)
            If r <= 0 Then Return Nothing
            leidos += r
        End While
        Return b
    End Function

    ''' <summary>Sends a reply as tabular-result packets.</summary>
    Private Sub Enviar(ByVal datos As Byte())
        Dim desde = 0
        Dim numero As Byte = 1
        Do
            Dim n = Math.Min(TamanoPaquete - 8, datos.Length - desde)
            Dim fin = desde + n = datos.Length
            Dim paquete(n + 7) As Byte
            paquete(0) = 4
            paquete(1) = If(fin, 1, 0)
            paquete(2) = CByte((n + 8) >> 8)
            paquete(3) = CByte((n + 8) And &HFF)
            paquete(6) = numero
            Array.Copy(datos, desde, paquete, 8, n)
            red.Write(paquete, 0, paquete.Length)
            desde += n
            numero = CByte((numero + 1) Mod 256)
            If fin Then Exit Do
        Loop
    End Sub

    Private Shared Function Encabezados(ByVal datos As Byte()) As Integer
        Return BitConverter.ToInt32(datos, 0)
    End Function

    ''' <summary>VERSION and ENCRYPTION = 2 (not supported): the client logs in in clear.</summary>
    Private Function Prelogin() As Byte()
        Return {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2}
    End Function

    Private Function Login() As Byte()
        Dim s As New MemoryStream
        Dim w As New BinaryWriter(s)
        ' The database change always names SentIventario, whatever database the login asked for,
        ' and the packet size is always 4096. SQL Server would instead switch to the database the
        ' login names and use the packet size the client requested.
        CambioEntorno(w, 1, Cadena("SentIventario"), Cadena("master"))
        CambioEntorno(w, 7, Bytes(Intercalacion), Bytes({}))
        CambioEntorno(w, 4, Cadena(TamanoPaquete.ToString), Cadena(TamanoPaquete.ToString))
        Dim nombre = Cadena("SQL Server stand-in")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + nombre.Length + 4))
        w.Write({CByte(1), CByte(&H74), CByte(0), CByte(0), CByte(4)})
        w.Write(nombre)
        w.Write({CByte(11), CByte(0), CByte(0), CByte(0)})
        w.Write(Done(&HFD, 0, 0))
        Return s.ToArray
    End Function

    Private Shared Function Cadena(ByVal texto As String) As Byte()
        Return New Byte() {CByte(texto.Length)}.Concat(Text.Encoding.Unicode.GetBytes(texto)).ToArray
    End Function

    Private Shared Function Bytes(ByVal b As Byte()) As Byte()
        Return New Byte() {CByte(b.Length)}.Concat(b).ToArray
    End Function

    Private Shared Sub CambioEntorno(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal nuevo As Byte(), ByVal viejo As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(1 + nuevo.Length + viejo.Length))
        w.Write(tipo)
        w.Write(nuevo)
        w.Write(viejo)
    End Sub

    Private Shared Function Done(ByVal token As Byte, ByVal estado As Integer, ByVal filas As Long) As Byte()
        Dim s As New MemoryStream
        Dim w As New BinaryWriter(s)
        w.Write(token)
        w.Write(CUShort(estado))
        w.Write(CUShort(0))
        w.Write(filas)
        Return s.ToArray
    End Function

    ''' <summary>Transaction manager: 5 begin, 7 commit, 8 rollback.</summary>
    Private Function GestorTransaccion(ByVal datos As Byte()) As Byte()
        Dim s As New MemoryStream
        Dim w As New BinaryWriter(s)
        Dim actual = BitConverter.GetBytes(numeroTransaccion)
        Select Case BitConverter.ToUInt16(datos, Encabezados(datos))
            Case 5
                Revertir()
                transaccion = New List(Of Cambio)
                numeroTransaccion += 1
                CambioEntorno(w, 8, Bytes(BitConverter.GetBytes(numeroTransaccion)), Bytes({}))
            Case 7
                transaccion = Nothing
                CambioEntorno(w, 9, Bytes({}), Bytes(actual))
            Case Else
                Revertir()
                CambioEntorno(w, 10, Bytes({}), Bytes(actual))
        End Select
        w.Write(Done(&HFD, 0, 0))
        Return s.ToArray
    End Function

    ''' <summary>sp_executesql: the statement, its declarations, then the parameters' values.</summary>
    Private Function Rpc(ByVal datos As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(datos))
        r.BaseStream.Position = Encabezados(datos)
        ' Any remote procedure other than sp_executesql is refused with an error, whether it is
        ' called by name or by id. SQL Server runs any stored procedure it is given.
        If r.ReadUInt16 <> &HFFFF OrElse r.ReadUInt16 <> 10 Then Return Fallo("The stand-in runs sp_executesql only.", &HFE)
        r.ReadUInt16()
        Dim parametros As New Dictionary(Of String, Object)
        Dim sql As String = Nothing
        Dim n = 0
        While r.BaseStream.Position < datos.Length AndAlso datos(CInt(r.BaseStream.Position)) < &H80
            Dim nombre = Text.Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte * 2))
            r.ReadByte()
            Dim valor = Parametro(r)
            If n = 0 Then sql = CStr(valor)
            If n > 1 Then parametros(nombre) = valor
            n += 1
        End While
        Return Ejecutar(sql, parametros, True)
    End Function

    ''' <summary>Reads one parameter's TYPE_INFO and value, of the types SqlClient sends.</summary>
    Private Function Parametro(ByVal r As BinaryReader) As Object
        Dim tipo = r.ReadByte
        Select Case tipo
            Case &HE7, &HA7, &HEF, &HAF
                Dim maximo = r.ReadUInt16
                r.ReadBytes(5)
                Dim b As Byte()
                If maximo = &HFFFF Then
                    If r.ReadUInt64 = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
                    Dim partes As New MemoryStream
                    Do
                        Dim trozo = r.ReadInt32
                        If trozo = 0 Then Exit Do
                        partes.Write(r.ReadBytes(trozo), 0, trozo)
                    Loop
                    b = partes.ToArray
                Else
                    Dim largo = r.ReadUInt16
                    If largo = &HFFFF Then Return Nothing
                    b = r.ReadBytes(largo)
                End If
                Return If(tipo >= &HE7, Text.Encoding.Unicode.GetString(b), Text.Encoding.GetEncoding(1252).GetString(b))
            Case &H63, &H23
                r.ReadInt32()
                r.ReadBytes(5)
                Dim largo = r.ReadInt32
                If largo < 0 Then Return Nothing
                Dim b = r.ReadBytes(largo)
                Return If(tipo = &H63, Text.Encoding.Unicode.GetString(b), Text.Encoding.GetEncoding(1252).GetString(b))
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                Dim largo = r.ReadByte
                Dim b = r.ReadBytes(largo)
                Select Case If(largo = 0, 0, tipo)
                    Case 0 : Return Nothing
                    Case &H6D : Return CDec(If(largo = 4, BitConverter.ToSingle(b, 0), BitConverter.ToDouble(b, 0)))
                    Case &H6F : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(BitConverter.ToUInt32(b, 4) / 0.3)
                    Case Else : Return CDec(If(largo = 1, b(0), If(largo = 2, BitConverter.ToInt16(b, 0), If(largo = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0)))))
                End Select
            Case &H6A, &H6C
                r.ReadBytes(2)
                Dim escala = r.ReadByte
                Dim largo = r.ReadByte
                If largo = 0 Then Return Nothing
                Dim signo = r.ReadByte
                Dim b = r.ReadBytes(largo - 1).Concat(New Byte(15) {}).ToArray
                Dim d As New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), signo = 0, escala)
                Return d
        End Select
        Throw New IOException("The stand-in does not read parameters of TDS type " & tipo)
    End Function

    Private Function Fallo(ByVal mensaje As String, ByVal token As Byte) As Byte()
        Dim s As New MemoryStream
        Dim w As New BinaryWriter(s)
        Dim texto = Text.Encoding.Unicode.GetBytes(mensaje)
        Dim servidor = Cadena("standin")
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + texto.Length + servidor.Length + 1 + 4))
        ' Every error is sent as number 50000, state 1 and severity 16, whatever failed. SQL
        ' Server reports each failure's own error number and severity.
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(mensaje.Length))
        w.Write(texto)
        w.Write(servidor)
        w.Write(CByte(0))
        w.Write(1)
        w.Write(Done(token, 2, 0))
        Return s.ToArray
    End Function

    ''' <summary>Runs a batch under the engine's lock and writes its results, or its error.</summary>
    Private Function Ejecutar(ByVal sql As String, ByVal parametros As Dictionary(Of String, Object), ByVal rpc As Boolean) As Byte()
        Dim s As New MemoryStream
        Dim w As New BinaryWriter(s)
        Dim token As Byte = If(rpc, &HFF, &HFD)
        Dim resultados As List(Of Resultado)
        Try
            ' Batches from all sessions run one at a time under a single lock on the engine,
            ' unlike SQL Server, which runs sessions concurrently with finer-grained locking.
            SyncLock Motor
                resultados = Motor.Ejecutar(sql, parametros, transaccion)
            End SyncLock
        Catch ex As Exception
            Console.Error.WriteLine("error: " & ex.Message)
            Return Fallo(ex.Message, If(rpc, &HFE, &HFD))
        End Try
        For Each r In resultados
            If r.Nombres IsNot Nothing Then
                EscribirResultado(w, r)
                r.Cuenta = r.Filas.Count
            End If
            w.Write(Done(token, &H11, r.Cuenta))
        Next
        If rpc Then
            w.Write(CByte(&H79))
            w.Write(0)
            w.Write(Done(&HFE, 0, 0))
        Else
            w.Write(Done(&HFD, 0, 0))
        End If
        Return s.ToArray
    End Function

    ''' <summary>COLMETADATA and ROWs. A column is NUMERIC(38, its largest scale), DATETIME or NVARCHAR by its values.</summary>
    Private Shared Sub EscribirResultado(ByVal w As BinaryWriter, ByVal r As Resultado)
        Dim n = r.Nombres.Count
        Dim clases(n - 1) As Char
        Dim escalas(n - 1) As Byte
        For i = 0 To n - 1
            Dim valores = r.Filas.Select(Function(f) f(i)).Where(Function(v) v IsNot Nothing).ToList
            If valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Decimal) Then
                clases(i) = "N"c
                escalas(i) = valores.Max(Function(v) CByte((Decimal.GetBits(CDec(v))(3) >> 16) And &HFF))
            ElseIf valores.Count > 0 AndAlso valores.All(Function(v) TypeOf v Is Date) Then
                clases(i) = "D"c
            Else
                clases(i) = "T"c
            End If
        Next
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For i = 0 To n - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case clases(i)
                Case "N"c : w.Write({CByte(&H6C), CByte(17), CByte(38), escalas(i)})
                Case "D"c : w.Write({CByte(&H6F), CByte(8)})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Intercalacion)
            End Select
            w.Write(Cadena(r.Nombres(i)))
        Next
        For Each fila In r.Filas
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = fila(i)
                Select Case clases(i)
                    Case "N"c
                        If v Is Nothing Then
                            w.Write(CByte(0))
                        Else
                            Dim d = CDec(v)
                            Dim entero = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, escalas(i))))
                            Dim bits = Decimal.GetBits(entero)
                            w.Write(CByte(17))
                            w.Write(CByte(If(d < 0, 0, 1)))
                            w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
                        End If
                    Case "D"c
                        If v Is Nothing Then
                            w.Write(CByte(0))
                        Else
                            Dim f = CDate(v)
                            w.Write(CByte(8))
                            w.Write(CInt((f.Date - New Date(1900, 1, 1)).TotalDays))
                            w.Write(CUInt(Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If v Is Nothing Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            Dim b = Text.Encoding.Unicode.GetBytes(Lote.Texto(v))
                            w.Write(CUShort(b.Length))
                            w.Write(b)
                        End If
                End Select
            Next
        Next
    End Sub
End Class
