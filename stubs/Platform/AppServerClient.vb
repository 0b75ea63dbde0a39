' Stand-in for the maker's app server client (ESCOMWrapper, ESSession, MailActivitiesBC): talks over TCP
' on the loopback to the ESSessionSrvConsole stand-in, one request line and one reply line per connection.
Namespace Telroro.Framework.Platform

    ''' <summary>The line protocol shared by the client and the app server stand-in.</summary>
    Public NotInheritable Class AppServerProtocol
        Public Const DefaultPort As Integer = 9311

        ''' <summary>Each field Base64 (UTF-8), fields separated by a space, so line breaks survive.</summary>
        Public Shared Function Encode(ByVal fields As IEnumerable(Of String)) As String
            Return String.Join(" ", fields.Select(Function(f) Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(If(f, String.Empty)))))
        End Function

        Public Shared Function Decode(ByVal line As String) As String()
            Return line.Split(" "c).Select(Function(f) Text.Encoding.UTF8.GetString(Convert.FromBase64String(f))).ToArray()
        End Function

        ''' <summary>Sends one request; the reply is "OK" and its fields, or "ERR" and the text thrown here.</summary>
        Friend Shared Function Send(ByVal host As String, ByVal port As Integer, ByVal ParamArray fields() As String) As String()
            Using client As New Net.Sockets.TcpClient(host, port),
                  reader As New IO.StreamReader(client.GetStream()),
                  writer As New IO.StreamWriter(client.GetStream())
                writer.WriteLine(Encode(fields))
                writer.Flush()
                Dim reply As String() = Decode(reader.ReadLine())
                If reply(0) <> "OK" Then Throw New Exception(reply(1))
                Return reply.Skip(1).ToArray()
            End Using
        End Function
    End Class

    ''' <summary>A logged-in session; it keeps the database that the app server handed over.</summary>
    Public Class ESSession
        Friend ReadOnly Host As String
        Friend ReadOnly Port As Integer
        Friend ReadOnly ID As String
        Public ReadOnly Property Database As DataSet

        Public Sub New(ByVal host As String, ByVal port As Integer, ByVal id As String, ByVal database As DataSet)
            Me.Host = host
            Me.Port = port
            Me.ID = id
            Me.Database = database
        End Sub

        Public Sub LogOff()
            AppServerProtocol.Send(Host, Port, "LOGOFF", ID)
        End Sub
    End Class

    Namespace ESCOMWrapper
        Public Class ESCOMWrapper
            Private host As String
            Private port As Integer

            ''' <summary>"host" or "host:port"; a bare host takes the default port.</summary>
            Public Sub Init(ByVal server As String)
                Dim parts As String() = server.Split(":"c)
                host = parts(0)
                port = If(parts.Length > 1, Integer.Parse(parts(1)), AppServerProtocol.DefaultPort)
            End Sub

            Public Function LoginToSession(ByVal db As String, ByVal user As String, ByVal pwd As String, ByVal company As String,
                                           ByVal branch As String, ByVal loginDate As Date, ByVal context As Hashtable) As ESSession
                Dim reply As String() = AppServerProtocol.Send(host, port, "LOGIN", db, user, pwd, company, branch, loginDate.ToString("o"))
                Dim database As New DataSet()
                database.ReadXml(New IO.StringReader(reply(1)))
                Return New ESSession(host, port, reply(0), database)
            End Function
        End Class
    End Namespace

    Namespace CommonActivities
        Public NotInheritable Class MailActivitiesBC
            Public Shared Sub SendMailThroughAppServer(ByVal session As ESSession, ByVal from As String, ByVal [to] As String,
                                                       ByVal subject As String, ByVal body As String)
                AppServerProtocol.Send(session.Host, session.Port, "MAIL", session.ID, from, [to], subject, body)
            End Sub
        End Class
    End Namespace

End Namespace
