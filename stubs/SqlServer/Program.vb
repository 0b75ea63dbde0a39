' Stand-in for SQL Server: TDS 7.4 without TLS on the loopback, only what the console's RestoreDB sends.
' It accepts SQL logins and "USE ..." batches; the RESTORE DATABASE sent through sp_executesql copies the
' @disk backup to @dataFile and creates an empty @logFile. Anything else is answered with an error.
Module Program
    Private Const RpcRequest As Byte = 3

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", port)
        Do
            Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(ByVal client As Net.Sockets.TcpClient)
        Using client
            Dim stream As Net.Sockets.NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Return
                Dim reply As New IO.MemoryStream()
                Dim w As New IO.BinaryWriter(reply)
                Try
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION, ENCRYPTION = 0x02 (not supported), terminator
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 7, &HD0, 0, 0, 2})
                        Case &H10 ' LOGIN7
                            Token(w, &HE3, EnvChange(1, "master", "master"))
                            Token(w, &HE3, New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}) ' SQL_Latin1_General_CP1_CI_AS
                            Token(w, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarChar("SQL Server stand-in")).Concat(New Byte() {16, 0, 0, 0}).ToArray())
                            Token(w, &HE3, EnvChange(4, "4096", "4096"))
                            ' The user name and password in LOGIN7 are never read, so any login
                            ' succeeds here, whereas SQL Server rejects wrong credentials with
                            ' error 18456.
                            Done(w, &HFD, 0)
                        Case 1 ' SQL batch
                            Dim statement As String = Text.Encoding.Unicode.GetString(message, BitConverter.ToInt32(message, 0), message.Length - BitConverter.ToInt32(message, 0)).Trim()
                            ' SQL Server runs any batch, but this stub accepts only USE and
                            ' answers everything else with error 50000.
                            If Not statement.StartsWith("USE ", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(statement)
                            Token(w, &HE3, EnvChange(1, statement.Substring(4).Trim(" "c, "["c, "]"c), "master"))
                            Done(w, &HFD, 0)
                        Case RpcRequest
                            Rpc(w, message)
                        Case Else
                            ' Other packet types, such as an attention, end the connection here
                            ' without a reply, whereas SQL Server answers them.
                            Return
                    End Select
                Catch ex As NotSupportedException
                    [Error](w, 50000, String.Format("The SQL Server stand-in does not support this request: {0}", ex.Message))
                    Done(w, If(type = RpcRequest, &HFE, &HFD), 2)
                End Try
                w.Flush()
                WriteMessage(stream, reply.ToArray())
            Loop
        End Using
    End Sub

    ''' <summary>sp_executesql (ProcID 10) with a RESTORE DATABASE statement and NVARCHAR parameters.</summary>
    Private Sub Rpc(ByVal w As IO.BinaryWriter, ByVal message As Byte())
        Dim r As New IO.BinaryReader(New IO.MemoryStream(message))
        r.BaseStream.Position = r.ReadInt32() ' ALL_HEADERS
        ' Only sp_executesql called by procedure ID is taken; SQL Server also runs other
        ' procedures and ones called by name.
        If r.ReadUInt16() <> &HFFFF OrElse r.ReadUInt16() <> 10 Then Throw New NotSupportedException("a procedure other than sp_executesql")
        r.ReadUInt16() ' option flags
        Dim parameters As New List(Of KeyValuePair(Of String, String))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Text.Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status
            If r.ReadByte() <> &HE7 Then Throw New NotSupportedException("a parameter type other than NVARCHAR")
            Dim maxLength As UShort = r.ReadUInt16()
            r.ReadBytes(5) ' collation
            Dim value As New IO.MemoryStream()
            If maxLength = &HFFFF Then ' PLP chunks
                r.ReadUInt64()
                Dim chunk As Integer = r.ReadInt32()
                While chunk > 0
                    value.Write(r.ReadBytes(chunk))
                    chunk = r.ReadInt32()
                End While
            Else
                value.Write(r.ReadBytes(r.ReadUInt16()))
            End If
            parameters.Add(New KeyValuePair(Of String, String)(name, Text.Encoding.Unicode.GetString(value.ToArray())))
        End While
        ' The statement text is checked only for its prefix and is otherwise ignored, because the
        ' files come from the @disk, @dataFile and @logFile parameters by name; SQL Server instead
        ' runs the statement and reads the backup's contents.
        If Not parameters(0).Value.StartsWith("RESTORE DATABASE", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(parameters(0).Value)

        Dim parameter As Func(Of String, String) = Function(n) parameters.First(Function(p) p.Key = n).Value
        If Not IO.File.Exists(parameter("@disk")) Then
            [Error](w, 3201, String.Format("Cannot open backup device '{0}'. Operating system error 2(The system cannot find the file specified.).", parameter("@disk")))
            Done(w, &HFE, 2)
            Return
        End If
        IO.File.Copy(parameter("@disk"), parameter("@dataFile"), True)
        IO.File.WriteAllBytes(parameter("@logFile"), {})
        w.Write(CByte(&H79)) ' RETURNSTATUS
        w.Write(0)
        Done(w, &HFE, 0)
    End Sub

    Private Function ReadMessage(ByVal stream As IO.Stream, ByRef type As Byte) As Byte()
        Dim message As New IO.MemoryStream()
        Dim header(7) As Byte
        Try
            Do
                stream.ReadExactly(header, 0, 8)
                type = header(0)
                Dim body(header(2) * 256 + header(3) - 9) As Byte
                stream.ReadExactly(body, 0, body.Length)
                message.Write(body)
            Loop Until (header(1) And 1) = 1
        Catch ex As IO.EndOfStreamException
            Return Nothing
        End Try
        Return message.ToArray()
    End Function

    Private Sub WriteMessage(ByVal stream As IO.Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, packet And &HFF, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            packet += 1
        Loop Until offset = data.Length
    End Sub

    Private Function BVarChar(ByVal s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Text.Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Function EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String) As Byte()
        Return {type}.Concat(BVarChar(newValue)).Concat(BVarChar(oldValue)).ToArray()
    End Function

    Private Sub Token(ByVal w As IO.BinaryWriter, ByVal token As Byte, ByVal body As Byte())
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    ''' <summary>ERROR token: number, state, class (16 makes the client throw), message, server, proc, line.</summary>
    Private Sub [Error](ByVal w As IO.BinaryWriter, ByVal number As Integer, ByVal message As String)
        Dim body As New IO.MemoryStream()
        Dim b As New IO.BinaryWriter(body)
        b.Write(number)
        b.Write(New Byte() {1, 16})
        b.Write(CUShort(message.Length))
        b.Write(Text.Encoding.Unicode.GetBytes(message))
        b.Write(BVarChar("SqlServer"))
        b.Write(BVarChar(""))
        b.Write(1)
        Token(w, &HAA, body.ToArray())
    End Sub

    ''' <summary>DONE (0xFD) or DONEPROC (0xFE): status (2 = error), current command, row count.</summary>
    Private Sub Done(ByVal w As IO.BinaryWriter, ByVal token As Byte, ByVal status As UShort)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(0L)
    End Sub
End Module
