' Stand-in for Microsoft SQL Server, not the real server: it listens on 127.0.0.1 at the port given,
' speaks the part of TDS 7.4 that SqlClient uses, and hands each batch to Motor.
' Start: dotnet out/SqlServer.dll PORT [script.sql ...]; the scripts run at start, in order.

Module Servidor
    Private ReadOnly motor As New Motor()
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private sesiones As Integer

    Sub Main(args As String())
        For Each guion In args.Skip(1)
            Dim fallo As ErrorSql = Nothing
            motor.Ejecutar(File.ReadAllText(guion), New Dictionary(Of String, Variable), Nothing, fallo)
            If fallo IsNot Nothing Then
                Console.Error.WriteLine(guion & ": " & fallo.Message)
                Environment.Exit(1)
            End If
        Next
        Dim oyente As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        oyente.Start()
        Console.WriteLine("listo")
        Do
            Dim cliente = oyente.AcceptTcpClient()
            Dim id = Interlocked.Increment(sesiones)
            Dim hilo As New Thread(Sub() Atender(cliente, id)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    ''' <summary>One client connection: one session, with at most one open transaction, rolled back
    ''' when the connection drops or the pool resets it.</summary>
    Private Sub Atender(cliente As TcpClient, id As Integer)
        Dim red = cliente.GetStream()
        Dim enTransaccion = False
        Dim mesPrimero = False
        Try
            Do
                Dim tipo, estado As Byte
                Dim datos = LeerMensaje(red, tipo, estado)
                If datos Is Nothing Then Exit Do
                Dim respuesta As New MemoryStream()
                Dim w As New BinaryWriter(respuesta)
                ' Every batch of every session runs under this one lock, so batches from different
                ' connections never overlap, unlike SQL Server, which runs sessions concurrently.
                SyncLock motor
                    motor.MesPrimero = mesPrimero
                    If (estado And &H8) <> 0 AndAlso enTransaccion Then
                        motor.Deshacer(id)
                        enTransaccion = False
                    End If
                    Select Case tipo
                        Case &H12 : Prelogin(w)
                        Case &H10
                            ' The login's language (Current Language of the connection string): in English
                            ' a date written as text is read month first.
                            mesPrimero = {"us_english", "english"}.Contains(Encoding.Unicode.GetString(datos, BitConverter.ToUInt16(datos, 64), BitConverter.ToUInt16(datos, 66) * 2).ToLowerInvariant())
                            Login(w)
                        Case &H1
                            Dim inicio = BitConverter.ToInt32(datos, 0)
                            Responder(w, Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio), New Dictionary(Of String, Variable), id, enTransaccion, False)
                        Case &H3 : Rpc(w, datos, id, enTransaccion)
                        Case &HE : enTransaccion = Transaccion(w, datos, id, enTransaccion)
                        Case &H6 : Done(w, &H20, 0)
                    End Select
                End SyncLock
                Enviar(red, respuesta.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Finally
            If enTransaccion Then
                SyncLock motor
                    motor.Deshacer(id)
                End SyncLock
            End If
            cliente.Close()
        End Try
    End Sub

    Private Function LeerMensaje(red As Stream, ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim datos As New MemoryStream()
        Dim primero = True
        Do
            Dim cabecera = LeerExacto(red, 8)
            If cabecera Is Nothing Then Return Nothing
            If primero Then
                tipo = cabecera(0)
                estado = cabecera(1)
                primero = False
            End If
            Dim cuerpo = LeerExacto(red, cabecera(2) * 256 + cabecera(3) - 8)
            If cuerpo Is Nothing Then Return Nothing
            datos.Write(cuerpo, 0, cuerpo.Length)
            If (cabecera(1) And 1) = 1 Then Return datos.ToArray()
        Loop
    End Function

    Private Function LeerExacto(red As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim leidos = 0
        While leidos < n
            Dim k = red.Read(b, leidos, n - leidos)
            If k = 0 Then Return Nothing
            leidos += k
        End While
        Return b
    End Function

    ''' <summary>Sends a response as tabular-result packets of the 4096 bytes agreed at login.</summary>
    Private Sub Enviar(red As Stream, datos As Byte())
        Dim pos = 0
        Dim paquete = 1
        Do
            Dim n = Math.Min(4088, datos.Length - pos)
            Dim fin = pos + n >= datos.Length
            Dim cabecera As Byte() = {4, If(fin, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, paquete Mod 256, 0}
            red.Write(cabecera, 0, 8)
            red.Write(datos, pos, n)
            pos += n
            paquete += 1
            If fin Then Exit Do
        Loop
        red.Flush()
    End Sub

    Private Sub Prelogin(w As BinaryWriter)
        ' VERSION, ENCRYPTION (2: not supported, so nothing is encrypted), INSTOPT, THREADID, MARS.
        Dim valores = New Byte()() {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim offset = valores.Length * 5 + 1
        For i = 0 To valores.Length - 1
            w.Write(New Byte() {i, offset >> 8, offset And 255, 0, valores(i).Length})
            offset += valores(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each v In valores
            w.Write(v)
        Next
    End Sub

    Private Sub Login(w As BinaryWriter)
        ' The reply always names master as the database and 4096 as the packet size, whatever the
        ' login asked for, whereas SQL Server uses the database and packet size the login
        ' requests.
        EnvTexto(w, 1, "master", "master")
        EnvTexto(w, 4, "4096", "4096")
        EnvBytes(w, 7, Collation, {})
        Dim nombre = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + nombre.Length * 2 + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        BVarchar(w, nombre)
        w.Write(New Byte() {16, 0, 0, 0})
        Done(w, 0, 0)
    End Sub

    ''' <summary>An RPC: sp_executesql, its statement, its declarations and its typed parameters.</summary>
    Private Sub Rpc(w As BinaryWriter, datos As Byte(), id As Integer, enTransaccion As Boolean)
        Dim inicio = BitConverter.ToInt32(datos, 0)
        Dim r As New BinaryReader(New MemoryStream(datos, inicio, datos.Length - inicio))
        Dim largo = r.ReadUInt16()
        Dim proc = If(largo = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(largo * 2)))
        r.ReadUInt16()
        Dim valores As New List(Of KeyValuePair(Of String, Variable))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            valores.Add(New KeyValuePair(Of String, Variable)(nombre, Parametro(r)))
        End While
        ' Only sp_executesql, by name or as procedure id 10, is run; every other procedure gets
        ' error 2812 here, even ones SQL Server would run, such as its other numbered system
        ' procedures.
        If proc <> "#10" AndAlso Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ErrorToken(w, New ErrorSql(2812, "Could not find stored procedure '" & proc & "'."))
            Done(w, 2, 0, &HFE)
            Return
        End If
        Dim parametros As New Dictionary(Of String, Variable)
        ' The statement and the declaration string are skipped, so each parameter keeps the type
        ' its TDS token gives, and no output parameter value is ever sent back, unlike SQL Server.
        For Each p In valores.Skip(2)
            parametros(p.Key) = p.Value
        Next
        Responder(w, CStr(valores(0).Value.Valor), parametros, id, enTransaccion, True)
    End Sub

    Private Function Parametro(r As BinaryReader) As Variable
        Dim tipo = r.ReadByte()
        Select Case tipo
            Case &H26, &H68 ' INTN, BITN
                r.ReadByte()
                Dim n = r.ReadByte()
                Dim v As Object = If(n = 1, CLng(r.ReadByte()), If(n = 2, CLng(r.ReadInt16()), If(n = 4, CLng(r.ReadInt32()), If(n = 8, CObj(r.ReadInt64()), Nothing))))
                Return New Variable With {.Tipo = New Tipo("I"c), .Valor = v}
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                r.ReadByte()
                Dim escala = CInt(r.ReadByte())
                Dim n = r.ReadByte()
                Dim v As New Variable With {.Tipo = New Tipo("N"c, escala)}
                If n = 0 Then Return v
                Dim positivo = r.ReadByte() = 1
                Dim d = CType(New BigInteger(r.ReadBytes(n - 1).Concat({CByte(0)}).ToArray()), Decimal) / CDec(Math.Pow(10, escala))
                d = If(positivo, d, -d)
                ' A decimal parameter becomes a Long when whole and a Double otherwise, so a value
                ' such as 12.34 does not stay an exact decimal as it does in SQL Server.
                v.Valor = If(d = Decimal.Truncate(d), CObj(CLng(d)), CDbl(d))
                Return v
            Case &H6D ' FLTN
                r.ReadByte()
                Dim n = r.ReadByte()
                Return New Variable With {.Tipo = New Tipo("F"c), .Valor = If(n = 4, CDbl(r.ReadSingle()), If(n = 8, CObj(r.ReadDouble()), Nothing))}
            Case &H6F ' DATETIMN
                r.ReadByte()
                Dim n = r.ReadByte()
                Dim f As Object = Nothing
                If n = 8 Then f = New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadUInt32() / 0.3))
                If n = 4 Then f = New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                Return New Variable With {.Tipo = New Tipo("D"c), .Valor = If(f Is Nothing, Nothing, CDate(f).ToString(Motor.FormatoFecha, CultureInfo.InvariantCulture))}
            Case &HE7, &HA7, &HEF, &HAF ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim maximo = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte() = Nothing
                If maximo = &HFFFF Then
                    If r.ReadUInt64() <> &HFFFFFFFFFFFFFFFFUL Then
                        Dim ms As New MemoryStream()
                        Do
                            Dim trozo = r.ReadUInt32()
                            If trozo = 0 Then Exit Do
                            ms.Write(r.ReadBytes(CInt(trozo)))
                        Loop
                        bytes = ms.ToArray()
                    End If
                Else
                    Dim n = r.ReadUInt16()
                    If n <> &HFFFF Then bytes = r.ReadBytes(n)
                End If
                Dim texto = If(bytes Is Nothing, Nothing, If(tipo = &HE7 OrElse tipo = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(bytes))
                Return New Variable With {.Tipo = New Tipo("S"c), .Valor = texto}
        End Select
        ' A parameter of any other TDS type, such as datetime2 or uniqueidentifier, raises this
        ' exception, which ends the connection in Atender, whereas SQL Server accepts those types.
        Throw New IOException("The stand-in does not read parameters of TDS type " & tipo)
    End Function

    ''' <summary>Runs a batch and writes its result sets, row counts and error. Inside an RPC the
    ''' statements end in DONEINPROC and the call in RETURNSTATUS and DONEPROC.</summary>
    Private Sub Responder(w As BinaryWriter, texto As String, parametros As Dictionary(Of String, Variable), id As Integer, enTransaccion As Boolean, esRpc As Boolean)
        Dim fallo As ErrorSql = Nothing
        Dim resultados = motor.Ejecutar(texto, parametros, If(enTransaccion, CObj(CLng(id)), Nothing), fallo)
        For Each r In resultados
            If r.EsConsulta Then Filas(w, r)
            Done(w, &H11, r.Cuenta, If(esRpc, &HFF, &HFD), If(r.EsConsulta, &HC1, 0))
        Next
        If fallo IsNot Nothing Then ErrorToken(w, fallo)
        If esRpc Then
            w.Write(CByte(&H79))
            w.Write(If(fallo Is Nothing, 0, 1))
        End If
        Done(w, If(fallo Is Nothing, 0, 2), 0, If(esRpc, &HFE, &HFD))
    End Sub

    Private Sub Filas(w As BinaryWriter, r As Resultado)
        ' A column whose type the query does not tell takes that of its values.
        For k = 0 To r.Tipos.Count - 1
            If r.Tipos(k).Clase <> "?"c Then Continue For
            Dim columna = k
            Dim muestra = r.Filas.Select(Function(f) f(columna)).FirstOrDefault(Function(v) v IsNot Nothing)
            r.Tipos(k) = New Tipo(If(TypeOf muestra Is Long, "I"c, If(TypeOf muestra Is Double, "F"c, "S"c)))
        Next
        w.Write(CByte(&H81))
        w.Write(CUShort(r.Tipos.Count))
        For k = 0 To r.Tipos.Count - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case r.Tipos(k).Clase
                Case "N"c : w.Write(New Byte() {&H6A, 17, 38, r.Tipos(k).Escala})
                Case "I"c : w.Write(New Byte() {&H26, 8})
                Case "F"c : w.Write(New Byte() {&H6D, 8})
                Case "D"c : w.Write(New Byte() {&H6F, 8})
                Case Else
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(Collation)
            End Select
            BVarchar(w, r.Nombres(k))
        Next
        For Each f In r.Filas
            w.Write(CByte(&HD1))
            For k = 0 To f.Length - 1
                Dim v = f(k)
                Select Case r.Tipos(k).Clase
                    Case "N"c
                        If v Is Nothing Then w.Write(CByte(0)) : Continue For
                        Dim d = Convert.ToDecimal(v)
                        Dim magnitud = New BigInteger(Math.Abs(d) * CDec(Math.Pow(10, r.Tipos(k).Escala))).ToByteArray()
                        Dim m(15) As Byte
                        Array.Copy(magnitud, m, Math.Min(16, magnitud.Length))
                        w.Write(New Byte() {17, If(d < 0, 0, 1)})
                        w.Write(m)
                    Case "I"c
                        If v Is Nothing Then w.Write(CByte(0)) : Continue For
                        w.Write(CByte(8))
                        w.Write(Convert.ToInt64(v))
                    Case "F"c
                        If v Is Nothing Then w.Write(CByte(0)) : Continue For
                        w.Write(CByte(8))
                        w.Write(Convert.ToDouble(v))
                    Case "D"c
                        If v Is Nothing Then w.Write(CByte(0)) : Continue For
                        Dim fecha = CDate(v)
                        w.Write(CByte(8))
                        w.Write((fecha.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CUInt(Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        If v Is Nothing Then w.Write(CUShort(&HFFFF)) : Continue For
                        Dim texto = Convert.ToString(v, CultureInfo.InvariantCulture)
                        ' Text longer than 4000 characters is cut here, while SQL Server returns
                        ' an nvarchar(max) value in full.
                        If texto.Length > 4000 Then texto = texto.Substring(0, 4000)
                        w.Write(CUShort(texto.Length * 2))
                        w.Write(Encoding.Unicode.GetBytes(texto))
                End Select
            Next
        Next
    End Sub

    ''' <summary>The transaction manager's begin, commit and rollback. A named rollback, as SqlClient
    ''' sends it with the name given at begin, undoes the whole transaction.</summary>
    Private Function Transaccion(w As BinaryWriter, datos As Byte(), id As Integer, enTransaccion As Boolean) As Boolean
        Dim pedido = BitConverter.ToUInt16(datos, BitConverter.ToInt32(datos, 0))
        Dim descriptor = BitConverter.GetBytes(CLng(id))
        If pedido = 5 Then
            EnvBytes(w, 8, descriptor, {})
            enTransaccion = True
        ElseIf Not enTransaccion Then
            ErrorToken(w, New ErrorSql(3903, "The COMMIT or ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION."))
            Done(w, 2, 0)
            Return False
        ElseIf pedido = 7 Then
            motor.Confirmar(id)
            EnvBytes(w, 9, {}, descriptor)
            enTransaccion = False
        Else
            motor.Deshacer(id)
            EnvBytes(w, 10, {}, descriptor)
            enTransaccion = False
        End If
        Done(w, 0, 0)
        Return enTransaccion
    End Function

    Private Sub Done(w As BinaryWriter, estado As Integer, cuenta As Long, Optional token As Byte = &HFD, Optional comando As Integer = 0)
        w.Write(token)
        w.Write(CUShort(estado))
        w.Write(CUShort(comando))
        w.Write(cuenta)
    End Sub

    Private Sub ErrorToken(w As BinaryWriter, e As ErrorSql)
        Dim servidor = "SqlServer"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + e.Message.Length * 2 + 1 + servidor.Length * 2 + 1 + 4))
        w.Write(e.Numero)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(e.Message.Length))
        w.Write(Encoding.Unicode.GetBytes(e.Message))
        BVarchar(w, servidor)
        BVarchar(w, "")
        w.Write(1)
    End Sub

    Private Sub EnvTexto(w As BinaryWriter, tipo As Byte, nuevo As String, viejo As String)
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + (nuevo.Length + viejo.Length) * 2))
        w.Write(tipo)
        BVarchar(w, nuevo)
        BVarchar(w, viejo)
    End Sub

    Private Sub EnvBytes(w As BinaryWriter, tipo As Byte, nuevo As Byte(), viejo As Byte())
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + nuevo.Length + viejo.Length))
        w.Write(New Byte() {tipo, nuevo.Length})
        w.Write(nuevo)
        w.Write(CByte(viejo.Length))
        w.Write(viejo)
    End Sub

    Private Sub BVarchar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
End Module
