' SQL Server stand-in (not SQL Server): SQL Server cannot be had on these machines, so this small TDS server
' on 127.0.0.1 speaks as much of the protocol as System.Data.SqlClient needs (prelogin without encryption,
' login, SQL batches, RPC calls of procedures with output parameters, transactions) over SQLite (SqlEngine).
' Usage: SqlServerStandIn <port> <script.sql>...   (the scripts, split by GO, run at start on a new database)
Public Module TdsServer

    Public Sub Main(args As String())
        Start(Integer.Parse(args(0)), args.Skip(1).ToArray())
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start(port As Integer, scripts As String())
        SqlEngine.DatabaseFile = Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & port & ".db")
        File.Delete(SqlEngine.DatabaseFile)
        Using engine As New SqlEngine()
            For Each script In scripts
                engine.RunScript(File.ReadAllText(script))
            Next
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(Sub()
                                     Do
                                         Dim client = listener.AcceptTcpClient()
                                         Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                         worker.Start()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using engine As New SqlEngine(), stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim payload = ReadMessage(stream, type)
                    Dim w As New BinaryWriter(New MemoryStream())
                    Select Case type
                        Case &H12 ' prelogin: version, encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' login7: accepted as it is
                            EnvChange(w, 1, BVarChar("FWIntegration"), BVarChar("master"))
                            EnvChange(w, 7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
                            EnvChange(w, 4, BVarChar("4096"), BVarChar("4096"))
                            Dim name = BVarChar("SqlServerStandIn")
                            w.Write(CByte(&HAD)) : w.Write(CUShort(9 + name.Length))
                            w.Write(New Byte() {1, &H74, 0, 0, 4}) : w.Write(name) : w.Write(New Byte() {15, 0, 0, 0})
                            Done(w, &HFD, 0, 0)
                        Case &H1, &H3, &HE
                            Try
                                Request(engine, type, payload, w)
                            Catch ex As Exception
                                w.BaseStream.SetLength(0)
                                SqlError(w, ex.Message)
                                Done(w, If(type = &H3, &HFE, &HFD), 2, 0)
                            End Try
                        Case &H6 ' attention
                            Done(w, &HFD, &H20, 0)
                    End Select
                    Send(stream, CType(w.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Sub Request(engine As SqlEngine, type As Byte, payload As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(payload), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32() ' ALL_HEADERS
        If type = &H1 Then ' SQL batch
            Dim results = engine.ExecuteBatch(Encoding.Unicode.GetString(payload, r.BaseStream.Position, payload.Length - r.BaseStream.Position))
            For i = 0 To results.Count - 1
                WriteResult(w, results(i), &HFD, If(i < results.Count - 1, 1, 0))
            Next
            If results.Count = 0 Then Done(w, &HFD, 0, 0)
        ElseIf type = &HE Then ' transaction manager: 5 begin, 7 commit, 8 rollback
            ' Every transaction is given this same descriptor, unlike SQL Server, which issues a
            ' new descriptor for each transaction.
            Dim descriptor = New Byte() {8, 1, 0, 0, 0, 0, 0, 0, 0}
            Select Case r.ReadUInt16()
                Case 5
                    engine.ExecuteBatch("BEGIN TRANSACTION")
                    EnvChange(w, 8, descriptor, New Byte() {0})
                Case 7
                    engine.ExecuteBatch("COMMIT")
                    EnvChange(w, 9, New Byte() {0}, descriptor)
                Case 8
                    engine.ExecuteBatch("ROLLBACK")
                    EnvChange(w, 10, New Byte() {0}, descriptor)
            End Select
            Done(w, &HFD, 0, 0)
        Else ' RPC
            Dim nameLength = r.ReadUInt16()
            Dim name = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), New String(r.ReadChars(nameLength)))
            r.ReadUInt16()
            Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Dim outputs As New List(Of Tuple(Of String, Byte, Integer))
            While r.BaseStream.Position < payload.Length
                Dim paramName = New String(r.ReadChars(r.ReadByte()))
                Dim status = r.ReadByte()
                Dim paramType = r.ReadByte()
                Dim maxLength As Integer = If(IsText(paramType), r.ReadUInt16(), r.ReadByte())
                If IsText(paramType) Then r.ReadBytes(5)
                args(paramName.TrimStart("@"c)) = ReadValue(r, paramType, maxLength)
                If (status And 1) = 1 Then outputs.Add(Tuple.Create(paramName, paramType, maxLength))
            End While
            ' A call to Usp_ProcessFundWareRequest never runs a stored procedure here; its
            ' RequestXml and ServiceId go to BackOffice.Process, and that one result set is the
            ' reply.
            Dim results = If(name.Equals("Usp_ProcessFundWareRequest", StringComparison.OrdinalIgnoreCase),
                             New List(Of SqlEngine.Result) From {BackOffice.Process(engine, args("RequestXml"), args("ServiceId"))},
                             engine.ExecuteProcedure(name, args))
            For Each result In results
                WriteResult(w, result, &HFF, 1)
            Next
            w.Write(CByte(&H79)) : w.Write(0)
            For i = 0 To outputs.Count - 1
                w.Write(CByte(&HAC)) : w.Write(CUShort(i)) : w.Write(BVarChar(outputs(i).Item1)) : w.Write(CByte(1)) : w.Write(0) : w.Write(CUShort(0))
                TypeInfo(w, outputs(i).Item2, outputs(i).Item3)
                WriteValue(w, outputs(i).Item2, outputs(i).Item3, args(outputs(i).Item1.TrimStart("@"c)))
            Next
            Done(w, &HFE, 0, 0)
        End If
    End Sub

    Private Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            s.ReadExactly(header, 0, 8)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(body, 0, body.Length)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Send(s As Stream, data As Byte())
        Dim offset = 0, packetId = 1
        Do
            Dim n = Math.Min(4096 - 8, data.Length - offset)
            Dim packet(n + 7) As Byte
            packet(0) = 4 : packet(1) = If(offset + n >= data.Length, 1, 0)
            packet(2) = (n + 8) >> 8 : packet(3) = (n + 8) And &HFF : packet(6) = packetId Mod 256
            Buffer.BlockCopy(data, offset, packet, 8, n)
            s.Write(packet, 0, packet.Length)
            offset += n : packetId += 1
        Loop While offset < data.Length
    End Sub

    Private Function BVarChar(text As String) As Byte()
        Return New Byte() {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function

    Private Sub EnvChange(w As BinaryWriter, type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + newValue.Length + oldValue.Length)) : w.Write(type) : w.Write(newValue) : w.Write(oldValue)
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(0)) : w.Write(count)
    End Sub

    Private Sub SqlError(w As BinaryWriter, message As String)
        Dim body As New BinaryWriter(New MemoryStream())
        ' Every failure is reported as error 50000 with state 1 and severity 16, carrying only the
        ' exception message, unlike SQL Server, which reports the number and class of the actual
        ' error.
        body.Write(50000) : body.Write(CByte(1)) : body.Write(CByte(16))
        body.Write(CUShort(message.Length)) : body.Write(Encoding.Unicode.GetBytes(message))
        body.Write(BVarChar("SqlServerStandIn")) : body.Write(CByte(0)) : body.Write(1)
        Dim bytes = CType(body.BaseStream, MemoryStream).ToArray()
        w.Write(CByte(&HAA)) : w.Write(CUShort(bytes.Length)) : w.Write(bytes)
    End Sub

    ' COLMETADATA and ROWs of a result set (none for a statement without columns), then its DONE token
    Private Sub WriteResult(w As BinaryWriter, result As SqlEngine.Result, doneToken As Byte, more As Integer)
        If result.Names.Length > 0 Then
            w.Write(CByte(&H81)) : w.Write(CUShort(result.Names.Length))
            For i = 0 To result.Names.Length - 1
                w.Write(0) : w.Write(CUShort(1))
                TypeInfo(w, result.Types(i), ResultLength(result.Types(i)))
                w.Write(BVarChar(result.Names(i)))
            Next
            For Each row In result.Rows
                w.Write(CByte(&HD1))
                For i = 0 To row.Length - 1
                    WriteValue(w, result.Types(i), ResultLength(result.Types(i)), row(i))
                Next
            Next
        End If
        Done(w, doneToken, &H10 Or more, result.RecordsAffected)
    End Sub

    Private Function IsText(type As Byte) As Boolean
        Return type = &HE7 OrElse type = &HA7 OrElse type = &HEF OrElse type = &HAF
    End Function

    Private Function ResultLength(type As Byte) As Integer
        ' Result columns are always described as nvarchar(max), bit or an 8-byte int, float or
        ' datetime, whatever size the table declares, unlike SQL Server, which reports the
        ' declared type and length.
        Return If(type = &HE7, &HFFFF, If(type = &H68, 1, 8))
    End Function

    Private Sub TypeInfo(w As BinaryWriter, type As Byte, maxLength As Integer)
        w.Write(type)
        If IsText(type) Then
            w.Write(CUShort(maxLength)) : w.Write(New Byte() {9, 4, &HD0, 0, &H34})
        Else
            w.Write(CByte(maxLength))
        End If
    End Sub

    Private Function ReadValue(r As BinaryReader, type As Byte, maxLength As Integer) As Object
        If IsText(type) Then
            Dim bytes As New MemoryStream()
            If maxLength = &HFFFF Then
                If r.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                Dim chunk = r.ReadUInt32()
                While chunk > 0
                    bytes.Write(r.ReadBytes(chunk)) : chunk = r.ReadUInt32()
                End While
            Else
                Dim length = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                bytes.Write(r.ReadBytes(length))
            End If
            Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(bytes.ToArray())
        End If
        Dim size = r.ReadByte()
        If size = 0 Then Return DBNull.Value
        Select Case type
            Case &H26 : Return If(size = 1, r.ReadByte(), If(size = 2, r.ReadInt16(), If(size = 4, r.ReadInt32(), r.ReadInt64())))
            Case &H68 : Return r.ReadByte() <> 0
            Case &H6D : Return If(size = 4, r.ReadSingle(), r.ReadDouble())
            Case &H6F
                If size = 4 Then Return New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(Math.Round(r.ReadInt32() / 0.3))
        End Select
        ' Only the integer, bit, float, datetime and text types above are accepted; any other
        ' parameter type fails the call, unlike SQL Server.
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported by the stand-in.")
    End Function

    Private Sub WriteValue(w As BinaryWriter, type As Byte, maxLength As Integer, value As Object)
        If value Is Nothing OrElse IsDBNull(value) Then
            If Not IsText(type) Then
                w.Write(CByte(0))
            ElseIf maxLength = &HFFFF Then
                w.Write(ULong.MaxValue)
            Else
                w.Write(CUShort(&HFFFF))
            End If
            Return
        End If
        If IsText(type) Then
            Dim bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
            If maxLength = &HFFFF Then
                w.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then w.Write(bytes.Length) : w.Write(bytes)
                w.Write(0)
            Else
                w.Write(CUShort(bytes.Length)) : w.Write(bytes)
            End If
            Return
        End If
        w.Write(CByte(maxLength))
        Select Case type
            Case &H26
                Dim n = Convert.ToInt64(value)
                Select Case maxLength
                    Case 1 : w.Write(CByte(n))
                    Case 2 : w.Write(CShort(n))
                    Case 4 : w.Write(CInt(n))
                    Case Else : w.Write(n)
                End Select
            Case &H68 : w.Write(CByte(If(Convert.ToBoolean(value), 1, 0)))
            Case &H6D
                If maxLength = 4 Then w.Write(Convert.ToSingle(value)) Else w.Write(Convert.ToDouble(value))
            Case &H6F
                Dim d = Convert.ToDateTime(value)
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days) : w.Write(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub
End Module
