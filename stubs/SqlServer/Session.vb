' Stand-in replacement for SQL Server used to run the program here: one client connection speaking TDS 7.4.

''' <summary>Reads the client's TDS messages and answers each one with a message of tokens.</summary>
Public Class Session
    ReadOnly Net As Stream
    ReadOnly Out As New MemoryStream
    ReadOnly W As New BinaryWriter(Out)
    Dim PacketSize As Integer = 4096
    Dim Db As Database
    ' Polish_CI_AS: the default collation given to the client at login.
    Shared ReadOnly Collation As Byte() = {&H15, &H4, &HD0, 0, 0}

    Public Sub New(s As Stream)
        Net = s
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Try
                    Select Case type
                        Case 18   ' PRELOGIN: VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT, MARS off
                            W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case 16 : Login(msg)
                        Case 1
                            Dim h = BitConverter.ToInt32(msg, 0)   ' ALL_HEADERS
                            Reply(Db.Run(Encoding.Unicode.GetString(msg, h, msg.Length - h), Nothing), False)
                        Case 3 : Rpc(msg)
                        ' An attention is acknowledged at once; nothing is cancelled, since each
                        ' request has finished before the next message is read.
                        Case 6 : Done(&HFD, &H20, 0, 0)
                        Case Else : Throw New NotSupportedException("TDS message type " & type & " is not supported")
                    End Select
                Catch ex As Exception
                    Console.Error.WriteLine("SqlServer error: " & ex.Message)
                    ' Output already written for this request is dropped, so the client gets only
                    ' the error and never a partial result, unlike SQL Server.
                    Out.SetLength(0)
                    Fail(ex.Message, &HFD)
                End Try
                Flush()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SqlServer connection error: " & ex.Message)
        Finally
            Net.Close()
            Db?.Close()
        End Try
    End Sub

    ' A message: the packets up to the one with the end-of-message status bit; Nothing when the client has gone.
    Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not ReadFull(h) Then Return Nothing
            type = h(0)
            Dim body((h(2) * 256 + h(3)) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (h(1) And 1) <> 0
        Return ms.ToArray()
    End Function

    Function ReadFull(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = Net.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends what was written to Out as one message of packets no bigger than the packet size.
    Sub Flush()
        Dim data = Out.ToArray(), off = 0, id = 1
        Out.SetLength(0)
        While off < data.Length
            Dim n = Math.Min(PacketSize - 8, data.Length - off)
            Dim p(n + 7) As Byte
            p(0) = 4
            p(1) = If(off + n = data.Length, 1, 0)
            p(2) = CByte((n + 8) >> 8)
            p(3) = CByte((n + 8) And 255)
            p(6) = CByte(id And 255)
            Buffer.BlockCopy(data, off, p, 8, n)
            Net.Write(p, 0, p.Length)
            off += n
            id += 1
        End While
    End Sub

    Sub Login(msg As Byte())
        Dim size = BitConverter.ToInt32(msg, 8)
        If size < 512 OrElse size > 32767 Then size = 4096
        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        ' An empty name opens master rather than the login's default database; user name and
        ' password are not looked at, so every login succeeds.
        If name = "" Then name = "master"
        Db = New Database(name)
        EnvChange(1, name, "master")
        W.Write(New Byte() {&HE3, 8, 0, 7, 5})   ' ENVCHANGE collation
        W.Write(Collation)
        W.Write(CByte(0))
        Token(&HAD, Sub(b)
                        b.Write(New Byte() {1, &H74, 0, 0, 4})   ' LOGINACK: TDS 7.4
                        BVar(b, "Microsoft SQL Server")
                        b.Write(New Byte() {15, 0, 7, &HD0})
                    End Sub)
        EnvChange(4, CStr(size), CStr(PacketSize))
        If (msg(27) And &H10) <> 0 Then W.Write(New Byte() {&HAE, &HFF})   ' FEATUREEXTACK with no features
        Done(&HFD, 0, 0, 0)
        Flush()
        PacketSize = size
    End Sub

    ' sp_executesql: the statement, the parameter declarations, then the parameters themselves.
    Sub Rpc(msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg))
        r.ReadBytes(r.ReadInt32() - 4)   ' ALL_HEADERS
        Dim nameLen = r.ReadUInt16()
        Dim proc = If(nameLen = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "procedure"), Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2)))
        ' Only sp_executesql is served; any other procedure, sp_prepare and sp_execute among them,
        ' is answered with an error.
        If Not proc.TrimEnd("]"c).EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(proc & " is not supported")
        r.ReadUInt16()
        Dim params As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < msg.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            params.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' The declaration string in the second parameter is skipped, so declared types, lengths
        ' and scales are not applied to the values as SQL Server would apply them.
        Reply(Db.Run(CStr(params(0).Value), params.Skip(2).ToList()), True)
    End Sub

    ' One parameter value (TYPE_INFO, then the data), as a value SQLite takes.
    Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte(), data As Byte() = Nothing
        Select Case type
            Case &H26, &H68, &H6D, &H6F   ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                Select Case If(b.Length = 0, 0, type * 16 + b.Length)
                    Case 0 : Return DBNull.Value
                    Case &H6D4 : Return CDbl(BitConverter.ToSingle(b, 0))
                    Case &H6D8 : Return BitConverter.ToDouble(b, 0)
                    Case &H6F8 : Return DateText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddTicks(BitConverter.ToUInt32(b, 4) * 100000L \ 3))
                    Case &H262 : Return BitConverter.ToInt16(b, 0)
                    Case &H264 : Return BitConverter.ToInt32(b, 0)
                End Select
                Return Number(b)
            Case &H6A, &H6C   ' DECIMALN, NUMERICN
                r.ReadByte()
                Dim prec = r.ReadByte(), scale = r.ReadByte(), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim positive = r.ReadByte() = 1, b(15) As Byte
                r.Read(b, 0, n - 1)
                ' Decimals are passed on as Double, so digits beyond its precision are lost,
                ' unlike SQL Server, which keeps them exact.
                Return New SqlDecimal(prec, scale, positive, BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), BitConverter.ToInt32(b, 12)).ToDouble()
            Case &H28, &H2A   ' DATEN, DATETIME2N
                Dim scale = If(type = &H2A, r.ReadByte(), 0), n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                Return DateText(New DateTime(Number(b.Skip(n - 3)) * TimeSpan.TicksPerDay + Number(b.Take(n - 3)) * CLng(10 ^ (7 - scale))))
            Case &HE7, &HEF, &HA7, &HAF   ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                If max < &HFFFF Then
                    Dim n = r.ReadUInt16()
                    If n < &HFFFF Then data = r.ReadBytes(n)
                ElseIf r.ReadUInt64() < ULong.MaxValue Then   ' PLP: chunks up to one of length 0
                    Dim ms As New MemoryStream, n = r.ReadInt32()
                    While n > 0
                        ms.Write(r.ReadBytes(n), 0, n)
                        n = r.ReadInt32()
                    End While
                    data = ms.ToArray()
                End If
            Case &H63, &H23   ' NTEXT, TEXT (a long statement of sp_executesql)
                r.ReadBytes(9)
                Dim n = r.ReadInt32()
                If n >= 0 Then data = r.ReadBytes(n)
            Case Else
                ' Other parameter types, such as varbinary, uniqueidentifier, money, time or
                ' datetimeoffset, are refused, though SQL Server takes them.
                Throw New NotSupportedException("parameter type 0x" & type.ToString("X2") & " is not supported")
        End Select
        If data Is Nothing Then Return DBNull.Value
        ' varchar comes in the code page of the login collation
        Return If(type = &HE7 OrElse type = &HEF OrElse type = &H63, Encoding.Unicode, Encoding.GetEncoding(1250)).GetString(data)
    End Function

    ' An unsigned little-endian integer of up to 8 bytes.
    Shared Function Number(b As IEnumerable(Of Byte)) As Long
        Return BitConverter.ToInt64(b.Concat(New Byte(7) {}).Take(8).ToArray(), 0)
    End Function

    ' Dates go to SQLite as text: yyyy-MM-dd, with the time only when there is one.
    Shared Function DateText(d As DateTime) As String
        Return d.ToString(If(d.TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss.FFFFFFF"), CultureInfo.InvariantCulture)
    End Function

    ' The results of a batch (DONE tokens) or of sp_executesql (DONEINPROC tokens, then DONEPROC).
    Sub Reply(results As List(Of Result), rpc As Boolean)
        For k = 0 To results.Count - 1
            Dim r = results(k), final = Not rpc AndAlso k = results.Count - 1
            If r.Err IsNot Nothing Then
                Fail(r.Err, If(rpc, &HFE, &HFD))
                Return
            End If
            If r.Names IsNot Nothing Then Rows(r)
            Dim cmd = Array.IndexOf({"SELECT", "", "INSERT", "DELETE", "UPDATE"}, r.Kind)
            Done(If(final, &HFD, If(rpc, &HFF, &HFD)), If(r.Count >= 0, &H10, 0) Or If(final, 0, 1), If(cmd < 0, 0, &HC1 + cmd), Math.Max(r.Count, 0))
        Next
        If rpc Then
            Done(&HFE, 0, 0, 0)
        ElseIf results.Count = 0 Then
            Done(&HFD, 0, 0, 0)
        End If
    End Sub

    ' COLMETADATA, then a ROW token for each row.
    Sub Rows(r As Result)
        W.Write(CByte(&H81))
        W.Write(CUShort(r.Names.Length))
        For i = 0 To r.Names.Length - 1
            W.Write(0)
            W.Write(CUShort(1))   ' nullable
            Select Case r.Types(i)
                Case "i"c : W.Write(New Byte() {&H26, CByte(r.Sizes(i))})
                Case "f"c : W.Write(New Byte() {&H6D, 8})
                Case "b"c : W.Write(New Byte() {&H68, 1})
                Case "d"c : W.Write(New Byte() {&H6A, DecimalLength(r.Sizes(i)), CByte(r.Sizes(i)), CByte(r.Scales(i))})
                ' Every date column is sent as datetime2(7), even when declared date or datetime.
                Case "t"c : W.Write(New Byte() {&H2A, 7})
                Case Else
                    W.Write(CByte(&HE7))
                    W.Write(CUShort(r.Sizes(i)))
                    W.Write(Collation)
            End Select
            BVar(W, r.Names(i))
        Next
        For Each row In r.Rows
            W.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim v = row(i), size = r.Sizes(i), isNull = v Is DBNull.Value
                Select Case If(isNull AndAlso r.Types(i) <> "s"c, "0"c, r.Types(i))
                    Case "0"c
                        W.Write(CByte(0))
                    Case "i"c
                        W.Write(CByte(size))
                        W.Write(BitConverter.GetBytes(CLng(v)), 0, size)
                    Case "f"c
                        W.Write(CByte(8))
                        W.Write(CDbl(v))
                    Case "b"c
                        W.Write(CByte(1))
                        W.Write(CBool(v))
                    Case "d"c
                        Dim x As SqlDecimal = v, n = DecimalLength(size)
                        W.Write(n)
                        W.Write(x.IsPositive)
                        For q = 0 To (n - 1) \ 4 - 1
                            W.Write(x.Data(q))
                        Next
                    Case "t"c
                        W.Write(CByte(8))
                        W.Write(BitConverter.GetBytes(CDate(v).TimeOfDay.Ticks), 0, 5)
                        W.Write(BitConverter.GetBytes(CInt(CDate(v).Date.Ticks \ TimeSpan.TicksPerDay)), 0, 3)
                    Case Else
                        Dim b = If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                        If size < &HFFFF Then
                            W.Write(CUShort(If(isNull, &HFFFF, b.Length)))
                            If Not isNull Then W.Write(b)
                        ElseIf isNull Then
                            W.Write(ULong.MaxValue)
                        Else   ' PLP: total length, one chunk, then a chunk of length 0
                            W.Write(CULng(b.Length))
                            If b.Length > 0 Then W.Write(b.Length)
                            W.Write(b)
                            W.Write(0)
                        End If
                End Select
            Next
        Next
    End Sub

    Shared Function DecimalLength(precision As Integer) As Byte
        Return If(precision <= 9, 5, If(precision <= 19, 9, If(precision <= 28, 13, 17)))
    End Function

    Sub Fail(message As String, doneToken As Byte)
        Token(&HAA, Sub(b)
                        b.Write(50000)
                        b.Write(New Byte() {1, 16})   ' state, class
                        Dim m = Left(message, 4000)
                        b.Write(CUShort(m.Length))
                        b.Write(Encoding.Unicode.GetBytes(m))
                        BVar(b, "SqlServer")
                        BVar(b, "")
                        b.Write(1)
                    End Sub)
        Done(doneToken, 2, 0, 0)
    End Sub

    Sub Done(token As Byte, status As Integer, cmd As Integer, count As Long)
        W.Write(token)
        W.Write(CUShort(status))
        W.Write(CUShort(cmd))
        W.Write(count)
    End Sub

    Sub EnvChange(type As Byte, value As String, old As String)
        Token(&HE3, Sub(b)
                        b.Write(type)
                        BVar(b, value)
                        BVar(b, old)
                    End Sub)
    End Sub

    ' A token with a 2-byte length before its body.
    Sub Token(token As Byte, body As Action(Of BinaryWriter))
        Dim ms As New MemoryStream
        body(New BinaryWriter(ms))
        W.Write(token)
        W.Write(CUShort(ms.Length))
        W.Write(ms.ToArray())
    End Sub

    Shared Sub BVar(b As BinaryWriter, s As String)
        s = Left(s, 255)
        b.Write(CByte(s.Length))
        b.Write(Encoding.Unicode.GetBytes(s))
    End Sub

End Class
