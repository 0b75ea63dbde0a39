<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The console run as a user runs it, from its folder: the tests' output folder, which holds it, the stand-ins
''' and the example backup. Runs start servers and look for new processes, so they run one at a time.
''' </summary>
Public Class ConsoleTests
    ''' <summary>
    ''' Every path the tests build starts here, so the console, the server executables, the Data
    ''' folder and the folders the runs write all sit beside the test binaries.
    ''' </summary>
    Private Shared ReadOnly Root As String = AppContext.BaseDirectory
    Private Const ListGID As String = "6f1c3a52-8d0e-4b7a-9c61-2e5f4a7b8c90"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own free port. For example,
    ''' with port 51234 this reads "/essrv localhost /esport 51234 /esuid u /espwd p /escompany c
    ''' /esbranch b".
    ''' </summary>
    Private ReadOnly login As String = String.Format("/essrv localhost /esport {0} /esuid u /espwd p /escompany c /esbranch b", FreePort())

    ''' <summary>
    ''' Each test starts from the same state: no Tests or Mail folder, no ES.log, and
    ''' Example_Data.mdf overwritten with a fresh copy of Example.bak. Otherwise files left by an
    ''' earlier run would satisfy the Single and Contains checks.
    ''' </summary>
    Public Sub New()
        For Each folder As String In {"Tests", "Mail"}
            If Directory.Exists(Path.Combine(Root, folder)) Then Directory.Delete(Path.Combine(Root, folder), True)
        Next
        ' File.Delete does not throw when the log is absent, so the first run needs no existence
        ' check.
        File.Delete(Path.Combine(Root, "ES.log"))
        File.Copy(Path.Combine(Root, "Data", "Example.bak"), Path.Combine(Root, "Data", "Example_Data.mdf"), True)
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the operating system choose an unused port. The listener is stopped
    ''' again at once so that the started process can bind that port itself.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function ReadRoot(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Root, name))
    End Function

    ''' <summary>The console started with its output collected as it comes.</summary>
    Private Class ConsoleRun
        Private ReadOnly process As Process
        Private ReadOnly lines As New Text.StringBuilder()
        ''' <summary>
        ''' Field initializers run before the constructor body, so this list of ES32Server ids is
        ''' taken before the console starts. Finish can then tell servers started by this run from
        ''' ones already running.
        ''' </summary>
        Private ReadOnly earlierServers As Integer() = Process.GetProcessesByName("ES32Server").Select(Function(p) p.Id).ToArray()

        Public Sub New(ByVal args As String)
            ' Standard input is redirected so PressEnter can answer the console's prompt. Standard
            ' output is redirected so the event handler below can collect it.
            process = Process.Start(New ProcessStartInfo(Path.Combine(Root, "TelroroTestsConsoleApp"), args) With {
                                    .WorkingDirectory = Root, .RedirectStandardInput = True, .RedirectStandardOutput = True})
            ' Output lines arrive on a thread other than the test's. The lock keeps these appends
            ' from interleaving with reads of Output. The last event carries Nothing, which adds
            ' an empty line.
            AddHandler process.OutputDataReceived, Sub(sender, e)
                                                       SyncLock lines
                                                           lines.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            ' Asynchronous reading starts only after the handler is attached, so no line is
            ' missed.
            process.BeginOutputReadLine()
        End Sub

        Public ReadOnly Property Output As String
            Get
                SyncLock lines
                    Return lines.ToString()
                End SyncLock
            End Get
        End Property

        Public Sub PressEnter()
            process.StandardInput.WriteLine()
        End Sub

        ''' <summary>Waits for the end, checks that no app server process it started is left; gives the exit code.</summary>
        Public Function Finish() As Integer
            ' The console gets three minutes. On a timeout, the output collected so far becomes
            ' the failure message.
            Assert.True(process.WaitForExit(180000), Output)
            Assert.Empty(Process.GetProcessesByName("ES32Server").Where(Function(p) Not earlierServers.Contains(p.Id)))
            Assert.Empty(Process.GetProcessesByName("ESSessionSrvConsole.exe"))
            ' The parameterless wait also waits for the redirected output to drain, so Output is
            ' complete when the caller reads it after Finish.
            process.WaitForExit()
            Return process.ExitCode
        End Function
    End Class

    ''' <summary>Runs the console to its end; returns its output after checking the exit code.</summary>
    Private Shared Function Run(ByVal args As String, ByVal exitCode As Integer) As String
        ' Finish is called before Output is read, so the returned text holds everything the
        ' console wrote.
        Dim console As New ConsoleRun(args)
        Assert.Equal(exitCode, console.Finish())
        Return console.Output
    End Function

    <Fact>
    Public Sub DebugWaitsForEnterBeforeAnyStep()
        ' An unknown switch is added to show that /debug still stops before any work.
        Dim console As New ConsoleRun("/debug /nosuchswitch x")
        ' Three seconds give the console time to print its prompt. The next check then shows it
        ' has not gone on to start the server without Enter.
        Threading.Thread.Sleep(3000)
        Assert.Contains("*** Attach debugger ***", console.Output)
        Assert.DoesNotContain("Starting Application Server", console.Output)

        console.PressEnter()
        Assert.Equal(0, console.Finish())
        Assert.Contains("Application Server stopped", console.Output)
    End Sub

    <Fact>
    Public Sub AnES32ServerRunningBeforeIsLeftRunning()
        ' This server is started before the console, so its id is in the console's earlier list
        ' and Finish does not count it. The Finally block kills it even when an assertion fails.
        Using earlier As Process = Process.Start(Path.Combine(Root, "ES32Server"))
            Try
                Run("", 0)
                Assert.False(earlier.HasExited)
            Finally
                earlier.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ExportWritesOneLinePerTestCase_SwitchesCaseInsensitiveAndLastOneWins()
        ' Upper-casing the login checks that switch names are matched regardless of case. /db is
        ' given twice to show that the second value, Example, is used. The unknown switch must not
        ' stop the run.
        Run(login.ToUpperInvariant() & " /nosuchswitch x /db Nope /DB Example /Export", 0)

        ' Each line holds namespace, name and description. The third item has an empty first and
        ' third field.
        Assert.Equal({"System.GC,WaitForPendingFinalizers,Waits for pending finalizers",
                      "System.Threading.Monitor,Exit,Exits a lock it does not hold",
                      ",c576c53e-b81b-43e4-b0dc-28b2e81f3e50,"}, File.ReadAllLines(Path.Combine(Root, "Tests", "Export.txt")))
    End Sub

    <Fact>
    Public Sub RunListGoesOnAfterAFailureAndLogsTheTimings()
        ' The list holds two items. The second calls Monitor.Exit without holding the lock, which
        ' throws SynchronizationLockException.
        Dim output As String = Run(login & " /db Example /list " & ListGID, 0)

        ' In the two progress lines, the second counter goes from 1 to 2 and the last from 0 to 1,
        ' as the test's second item fails. The run still reaches the logging steps and exits with
        ' 0.
        Assert.Matches("Executing list...\s+2/1/1/0 \([\d.]+\)\s+2/2/1/1 \([\d.]+\)\s+List executed\s+Logging results started...\s+Logging results finished", output)
        Assert.Contains("SynchronizationLockException", ReadRoot("ES.log"))
        Dim results As New DataSet()
        ' Assert.Single both requires exactly one result file and returns its path for ReadXml.
        results.ReadXml(Assert.Single(Directory.GetFiles(Path.Combine(Root, "Tests"), "*.xml")))
        Assert.Equal({"WaitForPendingFinalizers|Waits for pending finalizers", "Exit|Exits a lock it does not hold"},
                     results.Tables("Instrumentation").Rows.Cast(Of DataRow)().Select(Function(r) r("Name") & "|" & r("Description")))
        ' Durations are parsed with the invariant culture, so a decimal point reads the same
        ' whatever the machine's regional settings.
        Assert.All(results.Tables("Instrumentation").Rows.Cast(Of DataRow)(), Sub(r) Assert.True(Decimal.Parse(CStr(r("Duration")), Globalization.CultureInfo.InvariantCulture) >= 0))
    End Sub

    <Fact>
    Public Sub UnknownListIsLoggedAndTheRunEndsNormally()
        ' A mail address is passed so the run would try to mail. The checks show that neither the
        ' list nor the mail step runs when the list is not found.
        Dim output As String = Run(login & " /db Example /list 00000000-0000-0000-0000-000000000001 /tomail someone@example.com", 0)

        Assert.DoesNotContain("Executing list...", output)
        Assert.DoesNotContain("Sending notification mails...", output)
        Assert.Contains("Logoff succeded", output)
        Assert.Contains("List [00000000-0000-0000-0000-000000000001] was not found", ReadRoot("ES.log"))
    End Sub

    <Fact>
    Public Sub NotificationMailGoesThroughTheAppServer()
        Dim output As String = Run(login & " /db Example /list " & ListGID & " /tomail someone@example.com /frommail me@example.com", 0)

        ' The pattern fixes the order of the steps, from server start through login, mail, logoff
        ' and server stop. [\s\S]+ spans the list output between them.
        Assert.Matches("Application Server started\s+Starting login...\s+Login succeded[\s\S]+Notification mails sent\s+Starting logoff ...\s+Logoff succeded\s+Stoping Application Server...\s+Application Server stopped", output)
        Assert.DoesNotContain("try ", output)
        ' The mail is read from the single file in the Mail folder, so exactly one message must
        ' have been written.
        Dim mail As String = File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(Root, "Mail"))))
        ' The subject carries the version reported by ESProxySession.GetESVersion and the list's
        ' name.
        Assert.Contains("Subject: ESUnit (" & ESProxySession.GetESVersion().ToString() & ") (Example list)", mail)
        Assert.Contains("From: me@example.com", mail)
        Assert.Matches("Duration: \d\d:\d\d:\d\d[\s\S]*Count: 2[\s\S]*Succeeded: 1[\s\S]*Failed: 1[\s\S]*Exit", mail)
    End Sub

    <Fact>
    Public Sub BadMailAddressIsReportedAndTheRunEndsNormally()
        Dim output As String = Run(login & " /db Example /list " & ListGID & " /tomail not-an-address", 0)

        Assert.Contains("Notification mails NOT sent", output)
        Assert.Contains("Logoff succeded", output)
    End Sub

    <Fact>
    Public Sub RefusedLoginStopsTheAppServerAndExits1()
        ' A database that is not found refuses the login. The run exits with 1 but still stops the
        ' server it started.
        Dim output As String = Run(login & " /db Nope", 1)

        Assert.Contains("Database Nope not found", output)
        Assert.Contains("Application Server stopped", output)
    End Sub

    <Fact>
    Public Sub UnhandledExceptionIsLoggedStopsTheAppServerAndExits1()
        ' A list id that is not a GUID raises FormatException. It is both printed and written to
        ' ES.log before the server stops.
        Dim output As String = Run(login & " /db Example /list not-a-guid", 1)

        Assert.Contains("System.FormatException", output)
        Assert.Contains("System.FormatException", ReadRoot("ES.log"))
        Assert.Contains("Application Server stopped", output)
    End Sub

    ''' <summary>Runs the console against the SQL Server stand-in, started first as SQL Server would be.</summary>
    Private Function RunRestore(ByVal backup As String, ByVal exitCode As Integer) As String
        ' The SQL server process gets its own port, separate from the app server's port in login.
        Dim port As Integer = FreePort()
        Using sqlServer As Process = Process.Start(New ProcessStartInfo(Path.Combine(Root, "SqlServer"), port.ToString()) With {.RedirectStandardOutput = True})
            ' Reading its first output line blocks until the process has written something, which
            ' the test takes as ready to accept connections.
            sqlServer.StandardOutput.ReadLine()
            Try
                Return Run(String.Format("/srv 127.0.0.1,{0} /uid sa /pwd x /db T1 /dbpath:{1} /bu:{2} {3} /list {4}",
                                         port, Path.Combine(Root, "Data") & Path.DirectorySeparatorChar, backup, login, ListGID), exitCode)
            Finally
                sqlServer.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub RestoreCopiesTheBackupAndTheRunUsesIt()
        Dim backup As String = Path.Combine(Root, "Data", "Example.bak")
        ' Deleting the target first means the byte comparison below can only pass if this run
        ' wrote the file.
        File.Delete(Path.Combine(Root, "Data", "T1_Data.mdf"))

        Dim output As String = RunRestore(backup, 0)

        Assert.Contains("Restoring database (" & backup & " -> T1) ...", output)
        Assert.Contains("Database restored succesfully", output)
        Assert.Equal(File.ReadAllBytes(backup), File.ReadAllBytes(Path.Combine(Root, "Data", "T1_Data.mdf")))
        Assert.True(File.Exists(Path.Combine(Root, "Data", "T1_Log.ldf")))
        ' Finding the list's final counters shows the run went on to execute the list against the
        ' restored database.
        Assert.Contains("2/2/1/1", output)
    End Sub

    <Fact>
    Public Sub MissingBackupFailsWithTheServersErrorAndExits1()
        ' The error text comes from the SQL server process and reaches the console output as a
        ' SqlException. The exit code is 1.
        Dim output As String = RunRestore(Path.Combine(Root, "Data", "Missing.bak"), 1)

        Assert.Contains("SqlException", output)
        Assert.Contains("Cannot open backup device", output)
    End Sub
End Class
