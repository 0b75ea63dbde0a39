' Stand-in for the maker's application server ESSessionSrvConsole.exe: listens on the loopback, starts the
' ES32Server stand-in, opens the database a login names (<ESRoot>Data/<db>_Data.mdf, a DataSet XML file),
' delivers mail into the pickup folder <ESRoot>Mail/, and ends sessions. Nothing more.

Module Program
    Private ReadOnly root As String = AppContext.BaseDirectory
    Private ReadOnly sessions As New HashSet(Of String)

    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), AppServerProtocol.DefaultPort)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Start()
        Process.Start(IO.Path.Combine(root, "ES32Server"))
        Do
            Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(),
                  reader As New IO.StreamReader(client.GetStream()),
                  writer As New IO.StreamWriter(client.GetStream())
                Dim reply As IEnumerable(Of String)
                Try
                    reply = {"OK"}.Concat(Handle(AppServerProtocol.Decode(reader.ReadLine())))
                Catch ex As Exception
                    reply = {"ERR", ex.Message}
                End Try
                writer.WriteLine(AppServerProtocol.Encode(reply))
            End Using
        Loop
    End Sub

    Private Function Handle(ByVal request As String()) As String()
        Select Case request(0)
            Case "LOGIN" ' db, user, password, company, branch, date
                Dim path As String = IO.Path.Combine(root, "Data", request(1) & "_Data.mdf")
                If Not IO.File.Exists(path) Then Throw New Exception(String.Format("Database {0} not found", request(1)))
                Dim id As String = Guid.NewGuid().ToString()
                sessions.Add(id)
                Return {id, IO.File.ReadAllText(path)}
            Case "MAIL" ' session, from, to, subject, body
                CheckSession(request(1))
                Dim pickup As String = IO.Directory.CreateDirectory(IO.Path.Combine(root, "Mail")).FullName
                Using message As New Net.Mail.MailMessage(If(request(2) = String.Empty, "appserver@localhost", request(2)), request(3), request(4), request(5)),
                      smtp As New Net.Mail.SmtpClient() With {.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = pickup}
                    smtp.Send(message)
                End Using
            Case "LOGOFF" ' session
                CheckSession(request(1))
                sessions.Remove(request(1))
            Case Else
                Throw New Exception("Unknown request " & request(0))
        End Select
        Return {}
    End Function

    Private Sub CheckSession(ByVal id As String)
        If Not sessions.Contains(id) Then Throw New Exception(String.Format("Session {0} not found", id))
    End Sub
End Module
