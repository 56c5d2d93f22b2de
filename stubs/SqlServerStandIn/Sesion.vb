' Stand-in for SQL Server (not SQL Server): one client connection, spoken to in TDS 7.4. It answers PRELOGIN
' (no encryption), LOGIN7 (any login), SQL batches, sp_executesql RPCs and attentions, and runs each statement
' on its own PostgreSQL connection.
Class Sesion
    Private ReadOnly cliente As TcpClient
    Private ReadOnly flujo As NetworkStream
    Private ReadOnly pg As NpgsqlConnection
    Private tamanoPaquete As Integer = 4096

    Public Sub New(cliente As TcpClient, cadena As String)
        Me.cliente = cliente
        flujo = cliente.GetStream()
        pg = New NpgsqlConnection(cadena)
    End Sub

    Public Sub Atender()
        Try
            Using pg
                pg.Open()
                Do
                    Dim tipo As Byte
                    Dim datos = LeerMensaje(tipo)
                    If datos Is Nothing Then Exit Do
                    Select Case tipo
                        Case &H12 : Enviar(Prelogin())
                        Case &H10 : Enviar(Login(datos))
                        Case &H1 : Enviar(Ejecutar(Encoding.Unicode.GetString(datos, Cabeceras(datos), datos.Length - Cabeceras(datos)), New List(Of NpgsqlParameter), False))
                        Case &H3 : Enviar(Rpc(datos))
                        Case &H6 : Enviar(Token(Sub(w) Done(w, &HFD, &H20, 0, 0)))
                        ' Any other message type, such as a transaction manager request, gets an
                        ' error reply here, while SQL Server carries it out.
                        Case Else : Enviar(Token(Sub(w) Fallo(w, "TDS message type " & tipo & " is not supported", &HFD)))
                    End Select
                Loop
            End Using
        Catch ex As Exception
            ' An exception not turned into a reply lower down, such as an unsupported parameter
            ' type, ends the connection without an ERROR token, whereas SQL Server reports a
            ' failed request with an ERROR token on the open connection.
            Console.Error.WriteLine(ex.Message)
        Finally
            cliente.Close()
        End Try
    End Sub

    ' A message: the payloads of its packets up to the one marked end of message.
    Private Function LeerMensaje(ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Do
            Dim cabecera = Leer(8)
            If cabecera Is Nothing Then Return Nothing
            tipo = cabecera(0)
            mensaje.Write(Leer(cabecera(2) * 256 + cabecera(3) - 8))
            If (cabecera(1) And 1) = 1 Then Return mensaje.ToArray()
        Loop
    End Function

    Private Function Leer(n As Integer) As Byte()
        Dim b(n - 1) As Byte, leidos = 0
        Do While leidos < n
            Dim k = flujo.Read(b, leidos, n - leidos)
            If k = 0 Then Return Nothing
            leidos += k
        Loop
        Return b
    End Function

    ' A reply, cut into packets of the size agreed at login.
    Private Sub Enviar(datos As Byte())
        Dim pos = 0, id As Byte = 1
        Do
            Dim n = Math.Min(tamanoPaquete - 8, datos.Length - pos)
            Dim fin = pos + n = datos.Length
            Dim largo = n + 8
            Dim paquete = New Byte() {4, If(fin, 1, 0), CByte(largo >> 8), CByte(largo And &HFF), 0, 51, id, 0}.Concat(datos.Skip(pos).Take(n)).ToArray()
            flujo.Write(paquete, 0, paquete.Length)
            pos += n
            id = CByte((id + 1) Mod 256)
            If fin Then Exit Do
        Loop
    End Sub

    Private Shared Function Token(escribir As Action(Of BinaryWriter)) As Byte()
        Dim s As New MemoryStream
        Using w As New BinaryWriter(s, Encoding.Unicode)
            escribir(w)
        End Using
        Return s.ToArray()
    End Function

    ' PRELOGIN: version 11.0, encryption not supported, no instance, no MARS.
    Private Shared Function Prelogin() As Byte()
        Dim opciones = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Return Token(Sub(w)
                         Dim pos = opciones.Length * 5 + 1
                         For i = 0 To opciones.Length - 1
                             w.Write(New Byte() {CByte(i), CByte(pos >> 8), CByte(pos And &HFF), 0, CByte(opciones(i).Length)})
                             pos += opciones(i).Length
                         Next
                         w.Write(CByte(&HFF))
                         For Each o In opciones
                             w.Write(o)
                         Next
                     End Sub)
    End Function

    ' LOGIN7: any login is taken; the reply sets database, collation and packet size, then LOGINACK.
    Private Function Login(datos As Byte()) As Byte()
        tamanoPaquete = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(datos, 8)))
        Return Token(Sub(w)
                         Cambio(w, 1, Sub(v) BVarChar(v, BaseDatos), Sub(v) BVarChar(v, "master"))
                         Cambio(w, 7, Sub(v)
                                          v.Write(CByte(5)) : v.Write(New Byte() {9, 4, &HD0, 0, &H34})
                                      End Sub, Sub(v) v.Write(CByte(0)))
                         Cambio(w, 4, Sub(v) BVarChar(v, tamanoPaquete.ToString()), Sub(v) BVarChar(v, "4096"))
                         Dim ack = Token(Sub(v)
                                             v.Write(CByte(1)) : v.Write(New Byte() {&H74, 0, 0, 4})
                                             BVarChar(v, "Microsoft SQL Server") : v.Write(New Byte() {11, 0, 0, 0})
                                         End Sub)
                         w.Write(CByte(&HAD)) : w.Write(CUShort(ack.Length)) : w.Write(ack)
                         Done(w, &HFD, 0, 0, 0)
                     End Sub)
    End Function

    Private Shared Sub Cambio(w As BinaryWriter, tipo As Byte, nuevo As Action(Of BinaryWriter), viejo As Action(Of BinaryWriter))
        Dim cuerpo = Token(Sub(v)
                               v.Write(tipo) : nuevo(v) : viejo(v)
                           End Sub)
        w.Write(CByte(&HE3)) : w.Write(CUShort(cuerpo.Length)) : w.Write(cuerpo)
    End Sub

    Private Shared Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Shared Sub Done(w As BinaryWriter, tok As Byte, estado As Integer, comando As Integer, filas As Long)
        w.Write(tok) : w.Write(CUShort(estado)) : w.Write(CUShort(comando)) : w.Write(filas)
    End Sub

    Private Shared Sub Fallo(w As BinaryWriter, mensaje As String, tok As Byte)
        Dim cuerpo = Token(Sub(v)
                               v.Write(50000) : v.Write(CByte(1)) : v.Write(CByte(16))
                               v.Write(CUShort(mensaje.Length)) : v.Write(Encoding.Unicode.GetBytes(mensaje))
                               BVarChar(v, "standin") : BVarChar(v, "") : v.Write(1)
                           End Sub)
        w.Write(CByte(&HAA)) : w.Write(CUShort(cuerpo.Length)) : w.Write(cuerpo)
        Done(w, tok, 2, 0, 0)
    End Sub

    ' ALL_HEADERS: its first four bytes give its length.
    Private Shared Function Cabeceras(datos As Byte()) As Integer
        Return BitConverter.ToInt32(datos, 0)
    End Function

    ' RPC: sp_executesql with the statement, the declarations, then the values.
    Private Function Rpc(datos As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(datos, Cabeceras(datos), datos.Length - Cabeceras(datos)), Encoding.Unicode)
        Dim largo = r.ReadUInt16()
        Dim proc = If(largo = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(largo * 2)))
        r.ReadUInt16()
        Dim parametros As New List(Of NpgsqlParameter)
        Do While r.BaseStream.Position < r.BaseStream.Length
            Dim nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
            r.ReadByte()
            parametros.Add(Parametro(r, nombre))
        Loop
        ' A call to any procedure other than sp_executesql fails here, while SQL Server would run
        ' it.
        If proc <> "#10" AndAlso Not proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return Token(Sub(w) Fallo(w, "Only sp_executesql is supported, not " & proc, &HFE))
        End If
        ' The declaration string, the second parameter, is skipped, and each value keeps the type
        ' read from its own TYPE_INFO, while SQL Server converts each value to the type declared
        ' for it.
        Return Ejecutar(CStr(parametros(0).Value), parametros.Skip(2).ToList(), True)
    End Function

    ' A parameter's TYPE_INFO and value, as a PostgreSQL parameter; strings go untyped, as SQL Server converts them.
    Private Shared Function Parametro(r As BinaryReader, nombre As String) As NpgsqlParameter
        Dim p As New NpgsqlParameter With {.ParameterName = nombre, .Value = DBNull.Value}
        Dim tipo = r.ReadByte()
        Select Case tipo
            Case &H26, &H68, &H6D, &H6F
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                Select Case tipo
                    Case &H26 : p.NpgsqlDbType = If(b.Length = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                    Case &H68 : p.NpgsqlDbType = NpgsqlDbType.Boolean
                    Case &H6D : p.NpgsqlDbType = NpgsqlDbType.Double
                    Case Else : p.NpgsqlDbType = NpgsqlDbType.Timestamp
                End Select
                If b.Length > 0 Then
                    Select Case tipo
                        Case &H26 : p.Value = If(b.Length = 8, CObj(BitConverter.ToInt64(b, 0)), BitConverter.ToInt32(b, 0))
                        Case &H68 : p.Value = b(0) <> 0
                        Case &H6D : p.Value = If(b.Length = 8, BitConverter.ToDouble(b, 0), CDbl(BitConverter.ToSingle(b, 0)))
                        Case Else : p.Value = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                    End Select
                End If
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim escala = r.ReadByte()
                p.NpgsqlDbType = NpgsqlDbType.Numeric
                Dim n = r.ReadByte()
                If n > 0 Then
                    Dim signo = r.ReadByte()
                    Dim m(15) As Byte
                    r.ReadBytes(n - 1).CopyTo(m, 0)
                    p.Value = New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), signo = 0, escala)
                End If
            Case &HE7, &HA7, &HEF, &HAF, &H63, &H23
                Dim texto = If(tipo = &H63 OrElse tipo = &H23, CLng(r.ReadInt32()), r.ReadUInt16())
                r.ReadBytes(5)
                Dim b As Byte()
                If texto = &HFFFF Then
                    Dim total = r.ReadUInt64()
                    Dim s As New MemoryStream
                    If total <> ULong.MaxValue Then
                        Do
                            Dim trozo = r.ReadInt32()
                            If trozo = 0 Then Exit Do
                            s.Write(r.ReadBytes(trozo))
                        Loop
                    End If
                    b = If(total = ULong.MaxValue, Nothing, s.ToArray())
                Else
                    Dim n = If(tipo = &H63 OrElse tipo = &H23, r.ReadInt32(), CInt(r.ReadUInt16()))
                    b = If(n = -1 OrElse n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                ' Single-byte strings are always read as Latin1, ignoring the collation in the
                ' five bytes skipped above, while SQL Server decodes them with the code page of
                ' that collation.
                If b IsNot Nothing Then p.Value = If(tipo = &HE7 OrElse tipo = &HEF OrElse tipo = &H63, Encoding.Unicode, Encoding.Latin1).GetString(b)
            Case Else
                Throw New NotSupportedException("TDS parameter type " & tipo & " is not supported")
        End Select
        Return p
    End Function

    ' Runs the batch on PostgreSQL: each result set as COLMETADATA, ROWs and DONE; an error as an ERROR token.
    Private Function Ejecutar(sql As String, parametros As List(Of NpgsqlParameter), rpc As Boolean) As Byte()
        Dim fin As Byte = If(rpc, &HFF, &HFD)
        Return Token(Sub(w)
                         Try
                             Using cmd As New NpgsqlCommand(TSql.APostgres(sql), pg)
                                 cmd.Parameters.AddRange(parametros.ToArray())
                                 Using dr = cmd.ExecuteReader()
                                     Dim nombres = TSql.Nombres(sql)
                                     Do
                                         If dr.FieldCount > 0 Then Resultado(w, dr, nombres, fin)
                                     Loop While dr.NextResult()
                                     If dr.RecordsAffected >= 0 Then Done(w, fin, &H11, 0, dr.RecordsAffected)
                                 End Using
                             End Using
                             If rpc Then
                                 w.Write(CByte(&H79)) : w.Write(0)
                                 Done(w, &HFE, 0, 0, 0)
                             Else
                                 Done(w, &HFD, 0, 0, 0)
                             End If
                         Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is InvalidCastException
                             Console.Error.WriteLine(ex.Message)
                             Fallo(w, ex.Message, If(rpc, &HFE, &HFD))
                         End Try
                     End Sub)
    End Function

    Private Shared Sub Resultado(w As BinaryWriter, dr As NpgsqlDataReader, nombres As Dictionary(Of String, String), fin As Byte)
        Dim filas As New List(Of Object())
        Do While dr.Read()
            Dim fila(dr.FieldCount - 1) As Object
            dr.GetValues(fila)
            filas.Add(fila)
        Loop
        ' Each column's TDS type: INTN, DECIMALN, FLTN, DATETIMN, BITN, else NVARCHAR.
        Dim tipos(dr.FieldCount - 1) As Byte, escalas(dr.FieldCount - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CUShort(dr.FieldCount))
        For i = 0 To dr.FieldCount - 1
            w.Write(0) : w.Write(CUShort(1))
            Select Case dr.GetFieldType(i)
                Case GetType(Integer), GetType(Short), GetType(Byte), GetType(Long)
                    tipos(i) = &H26
                    w.Write(New Byte() {&H26, If(dr.GetFieldType(i) Is GetType(Long), 8, 4)})
                Case GetType(Decimal)
                    tipos(i) = &H6A
                    For Each f In filas
                        If Not IsDBNull(f(i)) Then escalas(i) = Math.Max(escalas(i), (Decimal.GetBits(f(i))(3) >> 16) And &HFF)
                    Next
                    ' Precision is always 38 and the scale is the largest found among the returned
                    ' values (0 when there are no rows), while SQL Server reports the column's
                    ' declared precision and scale.
                    w.Write(New Byte() {&H6A, 17, 38, CByte(escalas(i))})
                Case GetType(Double), GetType(Single)
                    tipos(i) = &H6D
                    w.Write(New Byte() {&H6D, 8})
                Case GetType(DateTime), GetType(DateOnly)
                    ' A PostgreSQL date column is sent as DATETIME at midnight, where SQL Server
                    ' would send the DATE type.
                    tipos(i) = &H6F
                    w.Write(New Byte() {&H6F, 8})
                Case GetType(Boolean)
                    tipos(i) = &H68
                    w.Write(New Byte() {&H68, 1})
                Case Else
                    tipos(i) = &HE7
                    ' Text, and every type not matched above, goes out as NVARCHAR of at most 8000
                    ' bytes with a fixed collation; SQL Server sends each column's own type.
                    w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End Select
            Dim nombre = dr.GetName(i)
            BVarChar(w, If(nombres.ContainsKey(nombre), nombres(nombre), If(nombre = "?column?", "", nombre)))
        Next
        For Each f In filas
            w.Write(CByte(&HD1))
            For i = 0 To f.Length - 1
                Valor(w, tipos(i), escalas(i), f(i))
            Next
        Next
        Done(w, fin, &H11, &HC1, filas.Count)
    End Sub

    Private Shared Sub Valor(w As BinaryWriter, tipo As Byte, escala As Integer, v As Object)
        If IsDBNull(v) Then
            If tipo = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case tipo
            Case &H26
                If TypeOf v Is Long Then
                    w.Write(CByte(8)) : w.Write(CLng(v))
                Else
                    w.Write(CByte(4)) : w.Write(CInt(v))
                End If
            Case &H6A
                Dim d As Decimal = v
                Dim m = BigInteger.Parse(Math.Abs(d).ToString("F" & escala, Globalization.CultureInfo.InvariantCulture).Replace(".", ""))
                Dim b(15) As Byte
                m.ToByteArray().Take(16).ToArray().CopyTo(b, 0)
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b)
            Case &H6D : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case &H6F
                Dim f As DateTime = If(TypeOf v Is DateOnly, CType(v, DateOnly).ToDateTime(TimeOnly.MinValue), v)
                w.Write(CByte(8)) : w.Write((f.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Round(f.TimeOfDay.Ticks * 3 / 100000.0)))
            Case &H68 : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case Else
                Dim s = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                w.Write(CUShort(s.Length * 2)) : w.Write(Encoding.Unicode.GetBytes(s))
        End Select
    End Sub
End Class
