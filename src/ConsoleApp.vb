' Runs an automated test pass from the console, with each step gated by slash switches that Main
' parses into module-level option fields. The steps run in a fixed order: restore a SQL Server
' database from a backup, start the application server process and find the ES32Server process it
' spawns, log in through the COM wrapper, export the test case catalog, and run one test list on a
' headless engine. After that it writes per-test-case timings to XML, mails a summary, logs off
' and kills the server processes. During the list run the engine and a RunListObserver exchange
' messages through observer interfaces. The observer updates the shared counters, the failure list
' and the timing counters that later steps read. Login has to succeed before Export, RunList,
' SendNotifications and LogOff do anything, because each of them returns early while session is
' Nothing.
Imports System.Text

Imports Telroro.Framework.Platform
Imports Telroro.Framework.Platform.DevPatterns
Imports Telroro.Framework.Platform.CommonActivities
Imports Telroro.Framework.Platform.CommonHelpers
Imports Telroro.Framework.Platform.DevPatterns.IntegrationPatterns
Imports Telroro.Tests
Imports Telroro.Tests.BE
Imports Utilities.Environment

Module ConsoleApp


#Region " Private Members "
    ''' <summary>
    ''' Declared WithEvents so the Handles clause on _Dom_AssemblyResolve is wired up only when Main
    ''' assigns the current domain to this field.
    ''' </summary>
    Private WithEvents _Dom As AppDomain = Nothing
    ''' <summary>
    ''' Each option field holds the parsed switch with the matching name, or Nothing when it was not
    ''' given. The steps test these fields for Nothing to decide whether to run, and they read only
    ''' Parameters(0).
    ''' </summary>
    Private debugOption As [Option] = Nothing
    Private srvOption As [Option] = Nothing
    Private uidOption As [Option] = Nothing
    Private pwdOption As [Option] = Nothing
    Private authOption As [Option] = Nothing
    Private dbOption As [Option] = Nothing
    Private dbpathOption As [Option] = Nothing
    Private buOption As [Option] = Nothing
    Private listOption As [Option] = Nothing
    Private exportOption As [Option] = Nothing
    Private essrvOption As [Option] = Nothing
    Private esportOption As [Option] = Nothing
    Private esdbOption As [Option] = Nothing
    Private esuidOption As [Option] = Nothing
    Private espwdOption As [Option] = Nothing
    Private escompanyOption As [Option] = Nothing
    Private esbranchOption As [Option] = Nothing
    Private frommailOption As [Option] = Nothing
    Private tomailOption As [Option] = Nothing
    ''' <summary>
    ''' Snapshot of ES32Server processes taken before the application server starts, so that
    ''' locate_es32server can tell a newly spawned one from those already running.
    ''' </summary>
    Private existing_es32servers As IEnumerable(Of System.Diagnostics.Process) = Nothing
    Private appServerProcess As System.Diagnostics.Process = Nothing
    Private es32ServerProcess As System.Diagnostics.Process = Nothing
    Private session As ESSession = Nothing
    ''' <summary>
    ''' Set by RunList to the number of active list items, and shown as the total in the console
    ''' progress line and in the mail.
    ''' </summary>
    Private numToExecute As Integer = 0
    ''' <summary>
    ''' Incremented once per POST_EXECUTE_LISTITEM message by RunListObserver, which updates these
    ''' module-level fields directly.
    ''' </summary>
    Private numOfExecuted As Integer = 0
    Private numOfSucceded As Integer = 0
    ''' <summary>
    ''' Stays Nothing unless RunList reaches the end of the engine run. SendNotifications treats
    ''' Nothing as meaning the list was not run.
    ''' </summary>
    Private listExceptions As ArrayList = Nothing

    ''' <summary>
    ''' Filled from RunListObserver.InstrumentationData after the list runs. LogResults writes a
    ''' file only when this is not Nothing.
    ''' </summary>
    Private instrumentationResultsDataSet As DataSet = Nothing

    ''' <summary>
    ''' Times the whole run, from just before RestoreDB until after LogResults. Its value is
    ''' reported as the duration in the notification mail.
    ''' </summary>
    Private durationCounter As CommonHelpers.Counters.IDurationCounter = _
                                                CommonHelpers.Counters.DurationCounterFactory.Create
    Private listsBO As Tests.IBLL.Lists = Tests.BLLFactory.Lists.Create
    Private testCasesBO As Tests.IBLL.TestCases = Tests.BLLFactory.TestCases.Create


#End Region

#Region " Internal Classes Definitions "

#Region "  RunList "
    ''' <summary>
    ''' Message hub that RunList registers the engine on as an observer. RunListObserver sends its
    ''' continue-on-fail message back to the engine through this object.
    ''' </summary>
    Private Class RunListSubject
        Implements Framework.Platform.DevPatterns.Observer.ISubject(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object))
        Private _session As ESSession = Nothing
        ''' <summary>
        ''' Observers are notified in the order they were attached. NotifyObservers enumerates this
        ''' live list, so an observer that attaches or detaches while being notified makes the List
        ''' enumerator throw InvalidOperationException.
        ''' </summary>
        Private observersList As IList(Of Framework.Platform.DevPatterns.Observer.IObserver(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object))) = _
                         New List(Of Framework.Platform.DevPatterns.Observer.IObserver(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)))
        Public Sub New(ByVal session As ESSession)
            Me._session = session
        End Sub

        Public Sub AttachObserver(ByVal observer As Framework.Platform.DevPatterns.Observer.IObserver(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object))) Implements Framework.Platform.DevPatterns.Observer.ISubject(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)).AttachObserver
            observersList.Add(observer)
        End Sub

        Public Sub DetachObserver(ByVal observer As Framework.Platform.DevPatterns.Observer.IObserver(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object))) Implements Framework.Platform.DevPatterns.Observer.ISubject(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)).DetachObserver
            observersList.Remove(observer)
        End Sub

        Public Sub NotifyObservers(ByVal message As Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)) Implements Framework.Platform.DevPatterns.Observer.ISubject(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)).NotifyObservers
            For Each observer As Framework.Platform.DevPatterns.Observer.IObserver(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)) In Me.observersList
                observer.UpdateObserver(message)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' One record per PRE_FAIL_LISTITEM message. ListItemGID marks the item as failed when its
    ''' POST_EXECUTE_LISTITEM arrives, and SendNotifications uses it to look up the failed test case
    ''' name.
    ''' </summary>
    Private Class ListItemFailData
        Public Property ListGID As Guid
        Public Property ListItemGID As Guid
        Public Property ex As Exception
    End Class
    ''' <summary>
    ''' Receives engine messages during a list run. It pairs PRE_EXECUTE_TESTCASE with
    ''' POST_EXECUTE_LISTITEM to time each test case and stores the duration as a counter value. It
    ''' also collects failures and sends a continue message back to the engine after each one.
    ''' </summary>
    Private Class RunListObserver
        Implements Framework.Platform.DevPatterns.Observer.IObserver(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object))
        Private _session As ESSession = Nothing
        Private _runListSubject As Framework.Platform.DevPatterns.Observer.ISubject(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object))
        Private _listExceptions As ArrayList = Nothing

        Private testCasesBO As Tests.IBLL.TestCases
        Private testCaseDataSet As TestCases
        Private listsBO As Tests.IBLL.Lists
        Private listDataSet As Lists
        ''' <summary>
        ''' Key of the counter set that holds every timing this observer records. The constructor
        ''' fixes it from CounterHelper, and InstrumentationData reads the same set.
        ''' </summary>
        Private instrumentationSetGID As Guid
        Private testCasesAdmin As CommonHelpers.Counters.Administration.ICountersAdministration
        Private testCaseDurationCounter As CommonHelpers.Counters.IDurationCounter

        Public ReadOnly Property ListExceptions As ArrayList
            Get
                Return Me._listExceptions
            End Get
        End Property

        ''' <summary>
        ''' Builds a new DataSet on every read from the counter set's XML, producing one
        ''' Instrumentation row per counter row that has a GID. A counter row is skipped when
        ''' reading its test case does not return exactly one row. Code and Description on the
        ''' counter take priority over the test case's Name and Description. A missing Value gives a
        ''' Duration of zero.
        ''' </summary>
        Public ReadOnly Property InstrumentationData As Data.DataSet
            Get
                Dim testCaseCountersDataSet As DataSet = New DataSet()
                ' The XML must yield a table named Counters, because the loop below reads
                ' Tables("Counters") without checking for it.
                testCaseCountersDataSet.ReadXml(New IO.StringReader(Me.testCasesAdmin.ToXml(Me.instrumentationSetGID)))

                Dim ds As DataSet = New DataSet
                Dim instrumentationTable As DataTable = New DataTable("Instrumentation")
                With instrumentationTable
                    With .Columns
                        .Add("GID", GetType(Guid))
                        .Add("Name", GetType(String))
                        .Add("Description", GetType(String))
                        .Add("Duration", GetType(Decimal))
                    End With
                    ' GID is the primary key, so two counter rows with the same test case GID make
                    ' Rows.Add throw a ConstraintException.
                    .PrimaryKey = New DataColumn() {.Columns("GID")}
                End With
                ds.Tables.Add(instrumentationTable)

                Dim counter As DataRow = Nothing
                Dim testCaseGID As Guid
                Dim row As DataRow = Nothing
                Dim testCaseRow As TestCases.TestCasesRow = Nothing
                For Each counter In testCaseCountersDataSet.Tables("Counters").Rows
                    If (counter.Table.Columns.Contains("GID") AndAlso Not counter.IsNull("GID")) Then
                        testCaseGID = New Guid(CStr(counter("GID")))
                        ' Each counter row costs one read through the session, and the result
                        ' replaces the testCaseDataSet field.
                        Me.testCaseDataSet = testCasesBO.Read(Me._session, testCaseGID)
                        If (Me.testCaseDataSet._TestCases.Rows.Count = 1) Then
                            testCaseRow = testCaseDataSet._TestCases.Rows(0)
                            row = instrumentationTable.NewRow
                            row("GID") = testCaseGID
                            If (counter.Table.Columns.Contains("Code") AndAlso Not counter.IsNull("Code")) Then
                                row("Name") = counter("Code")
                            ElseIf Not testCaseRow.IsNameNull Then
                                row("Name") = testCaseRow.Name
                            Else
                                row("Name") = DBNull.Value
                            End If
                            If (counter.Table.Columns.Contains("Description") AndAlso Not counter.IsNull("Description")) Then
                                row("Description") = counter("Description")
                            ElseIf Not testCaseRow.IsDescriptionNull Then
                                row("Description") = testCaseRow.Description
                            Else
                                row("Description") = DBNull.Value
                            End If
                            If (counter.Table.Columns.Contains("Value") AndAlso Not counter.IsNull("Value")) Then
                                ' Parsed with the invariant culture so that a value such as "2.75"
                                ' becomes 2.75 whatever the machine locale, instead of failing or
                                ' shifting the decimal point.
                                row("Duration") = Decimal.Parse(CStr(counter("Value")), System.Globalization.CultureInfo.InvariantCulture)
                            Else
                                row("Duration") = Decimal.Zero
                            End If
                            instrumentationTable.Rows.Add(row)
                        End If
                    End If
                Next counter

                ' Marks every added row as Unchanged before the set is handed to RunList.
                ds.AcceptChanges()

                Return ds
            End Get
        End Property

        ''' <summary>
        ''' Base for messages sent back to the engine. The header carries the message ID, the body
        ''' is a dictionary that starts out empty, and attachments are always Nothing.
        ''' </summary>
        Private MustInherit Class RunListMessage
            Implements Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)
            Private _messageID As String
            Protected body As IDictionary(Of String, Object) = New Dictionary(Of String, Object)

            Public Sub New(ByVal messageID As String)
                MyBase.New()
                Me._messageID = messageID
            End Sub

            Public Function GetAttacments() As Object Implements Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object).GetAttacments
                Return Nothing
            End Function

            Public Function GetBody() As System.Collections.Generic.IDictionary(Of String, Object) Implements Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object).GetBody
                Return body
            End Function

            Public Function GetHeader() As String Implements Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object).GetHeader
                Return Me._messageID
            End Function

            ''' <summary>
            ''' Carries only its header. UpdateObserver sends one of these through the run-list
            ''' subject after recording each failure.
            ''' </summary>
            Friend Class ContinueListExecutionOnFailMessage
                Inherits RunListMessage
                Public Sub New()
                    MyBase.New("CONTINUE_LIST_EXECUTION_ON_FAIL")
                End Sub
            End Class
        End Class

        ''' <summary>
        ''' Dispatches on the message header. Headers other than the three handled here are ignored.
        ''' </summary>
        Public Sub UpdateObserver(ByVal m As MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)) Implements Framework.Platform.DevPatterns.Observer.IObserver(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)).UpdateObserver
            Select Case m.GetHeader()
                Case "PRE_EXECUTE_TESTCASE"
                    ' The same counter instance is restarted for each test case, so the duration
                    ' read at POST_EXECUTE_LISTITEM belongs to the test case started most
                    ' recently.
                    Me.testCaseDurationCounter.Start()

                Case "POST_EXECUTE_LISTITEM"
                    Me.testCaseDurationCounter.Stop()

                    ' Check to see the item is already failed.
                    Dim isSuccessExecution As Boolean = True
                    ' The body must hold listItemGID as a Guid. The dictionary indexer throws
                    ' KeyNotFoundException if the key is missing.
                    Dim listItemGID As Guid = CType(m.GetBody()("listItemGID"), Guid)
                    ' An item counts as failed only if a PRE_FAIL_LISTITEM for the same list item
                    ' was recorded before this message arrived.
                    For Each item As ListItemFailData In Me.ListExceptions
                        If (Object.Equals(item.ListItemGID, listItemGID)) Then
                            isSuccessExecution = False
                            Exit For
                        End If
                    Next item
                    numOfExecuted = numOfExecuted + 1
                    If (isSuccessExecution) Then
                        numOfSucceded = numOfSucceded + 1
                    End If
                    ' Prints total/executed/succeeded/failed (seconds). For example, with 10 items
                    ' to run, 4 executed and 1 failure so far, it prints "10/4/3/1 (2.5)".
                    Console.WriteLine(String.Format("{0}/{1}/{2}/{3} ({4})", numToExecute, numOfExecuted, numOfSucceded, numOfExecuted - numOfSucceded, testCaseDurationCounter.DurationInSeconds))

                    Dim listGID As Guid = CType(m.GetBody()("listGID"), Guid)
                    ' The list is read again on every item so that the list item can be mapped to
                    ' its test case GID, which is the key for the counter value.
                    listDataSet = listsBO.Read(Me._session, listGID)
                    Dim list As Lists.ListsRow = listDataSet._Lists.FindByGID(listGID)

                    If (list IsNot Nothing) Then
                        Dim listItemRow As Lists.ListItemsRow = Nothing
                        For Each item As Lists.ListItemsRow In list.GetListItemsRows
                            If (item.GID.Equals(listItemGID)) Then
                                listItemRow = item
                                Exit For
                            End If
                        Next item

                        If (listItemRow IsNot Nothing) Then
                            ' Stores this test case's duration under the instrumentation set.
                            ' InstrumentationData later turns these values into the Duration
                            ' column.
                            testCasesAdmin.AddCounterValue(Me.instrumentationSetGID, listItemRow.fTestCaseGID, Me.testCaseDurationCounter.DurationInSeconds)
                        End If
                    End If

                Case "PRE_FAIL_LISTITEM"
                    ' Gather exception

                    Dim listGID As Guid = CType(m.GetBody()("listGID"), Guid)
                    Dim listItemGID As Guid = CType(m.GetBody()("listItemGID"), Guid)
                    Dim ex As Exception = CType(m.GetBody()("ex"), Exception)
                    ' The body must hold listGID, listItemGID and ex. The failure is kept both for
                    ' the success check above and for the notification mail.
                    Dim listExItem As ListItemFailData = New ListItemFailData With {.ListGID = listGID, .ListItemGID = listItemGID, .ex = ex}
                    Me._listExceptions.Add(listExItem)

                    ESDiagnostics.ESLog.LogException(listExItem.ex)

                    ' Reaches the engine only if RunList attached it to this subject, which
                    ' happens only when the engine implements the observer interface. Otherwise
                    ' nothing receives this message.
                    Me._runListSubject.NotifyObservers(New RunListMessage.ContinueListExecutionOnFailMessage())

            End Select
        End Sub

        ''' <summary>
        ''' runListSubject is the channel back to the engine. The failure list starts empty and
        ''' grows with each PRE_FAIL_LISTITEM message.
        ''' </summary>
        Public Sub New(ByVal session As ESSession, ByVal runListSubject As Framework.Platform.DevPatterns.Observer.ISubject(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)))
            Me._session = session
            Me._runListSubject = runListSubject
            Me._listExceptions = New ArrayList

            testCasesBO = BLLFactory.TestCases.Create
            listsBO = BLLFactory.Lists.Create

            Me.instrumentationSetGID = CounterHelper.InstrumentationSetGID
            ' Selects the counters administration for this observer's instrumentation set. Both
            ' AddCounterValue and ToXml go through it.
            Me.testCasesAdmin = CounterHelper.CountersAdministration.[Select](Me.instrumentationSetGID)

            Me.testCaseDurationCounter = CommonHelpers.Counters.DurationCounterFactory.Create
        End Sub
    End Class
#End Region

#End Region

#Region " Handlers "
    ''' <summary>
    ''' Last-chance handler for any exception that escapes Main. It prints and logs the exception
    ''' object, kills any started server processes through StopAppServer, and ends the process with
    ''' exit code 1.
    ''' </summary>
    Public Sub UnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Console.WriteLine("")
        Console.WriteLine(e.ExceptionObject.ToString())
        Console.WriteLine("")
        If (TypeOf e.ExceptionObject Is Exception) Then
            ESDiagnostics.ESLog.LogException(CType(e.ExceptionObject, Exception))
        Else
            ESDiagnostics.ESLog.LogError(e.ExceptionObject.ToString())
        End If

        StopAppServer()

        Environment.Exit(1)

    End Sub
    ''' <summary>
    ''' Hands assembly resolution for the current domain to ESProxySession.
    ''' </summary>
    Function _Dom_AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly Handles _Dom.AssemblyResolve
        Return ESProxySession._Dom_AssemblyResolve(sender, args)
    End Function
#End Region

    ''' <summary>
    ''' The main thread is a single-threaded apartment, so the COM wrapper used by Login is created
    ''' on an STA thread.
    ''' </summary>
    <STAThread()>
    Sub Main(ByVal args() As String)
        _Dom = AppDomain.CurrentDomain
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledExceptionHandler
        Console.WriteLine("")

#Region " Parse Arguments "

        Dim parser As ArgsParser
        ' Every switch starts with "/".
        parser = New ArgsParser("/")
        Dim listOfParsedOptions As IList(Of [Option]) = Nothing
        ' With no arguments every option stays Nothing. The application server is still started
        ' and stopped, but every gated step returns early.
        If (args IsNot Nothing AndAlso args.Length > 0) Then
            listOfParsedOptions = parser.Parse(args)
        End If

        If (listOfParsedOptions IsNot Nothing) Then
            Dim [option] As [Option]
            For Each [option] In listOfParsedOptions
                ' Switch names are matched case-insensitively and unknown switches are ignored. If
                ' a switch is repeated, the last occurrence wins.
                Select Case [option].Command.ToLower
                    Case "debug"
                        debugOption = [option]
                    Case "srv"
                        srvOption = [option]
                    Case "uid"
                        uidOption = [option]
                    Case "pwd"
                        pwdOption = [option]
                    Case "auth"
                        authOption = [option]
                    Case "db"
                        dbOption = [option]
                    Case "dbpath"
                        dbpathOption = [option]
                    Case "bu"
                        buOption = [option]
                    Case "essrv"
                        essrvOption = [option]
                    Case "esport"
                        esportOption = [option]
                    Case "esdb"
                        esdbOption = [option]
                    Case "esuid"
                        esuidOption = [option]
                    Case "espwd"
                        espwdOption = [option]
                    Case "escompany"
                        escompanyOption = [option]
                    Case "esbranch"
                        esbranchOption = [option]
                    Case "frommail"
                        frommailOption = [option]
                    Case "tomail"
                        tomailOption = [option]
                    Case "list"
                        listOption = [option]
                    Case "export"
                        exportOption = [option]
                End Select
            Next [option]
        End If

#End Region

        ' /debug blocks on console input so a debugger can be attached before any work starts.
        If (debugOption IsNot Nothing) Then
            Console.WriteLine("*** Attach debugger ***")
            Console.ReadLine()
        End If

        durationCounter.Start()

        RestoreDB()

        StartAppServer()

        Login()

        Export()

        ' RunList has to follow Login, because it needs the session, and it has to precede
        ' LogResults and SendNotifications, which read what it fills in.
        RunList()

        LogResults()

        durationCounter.Stop()

        ' Runs before LogOff because the mail is sent through the session.
        SendNotifications()

        LogOff()

        StopAppServer()
    End Sub

    Public Sub RestoreDB()
        ' A restore needs /srv, /db, /dbpath and /bu, plus either /auth for integrated security or
        ' both /uid and /pwd. If any is missing the step is skipped.
        If (srvOption Is Nothing OrElse dbOption Is Nothing OrElse dbpathOption Is Nothing OrElse buOption Is Nothing) Then
            Exit Sub
        End If
        If (authOption Is Nothing AndAlso (uidOption Is Nothing OrElse pwdOption Is Nothing)) Then
            Exit Sub
        End If


        Console.WriteLine("Restoring database ({0} -> {1}) ...", buOption.Parameters(0), dbOption.Parameters(0))
        Dim cnstr As StringBuilder = New StringBuilder
        With cnstr
            .AppendFormat("server={0}", srvOption.Parameters(0))
            ' Connects to master, because the target database is replaced by the restore and
            ' cannot be the connection's own database.
            .AppendFormat(";database={0}", "master")
            .AppendFormat(";Application Name={0}", AppDomain.CurrentDomain.BaseDirectory)
            If (authOption IsNot Nothing) Then
                .Append(";integrated security=SSPI")
            Else
                .AppendFormat(";pwd={0}", pwdOption.Parameters(0))
                .AppendFormat(";uid={0}", uidOption.Parameters(0))
            End If
            .Append(";Connect Timeout=60")
        End With


        Dim cn As SqlClient.SqlConnection = Nothing
        Dim cmd As SqlClient.SqlCommand = Nothing
        Try
            cn = New SqlClient.SqlConnection(cnstr.ToString)
            cn.Open()
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cn
            ' A timeout of zero removes the command time limit so a long restore is not cut off.
            ' The connection itself still allows 60 seconds to open.
            cmd.CommandTimeout = 0
            cmd.CommandText = "USE MASTER"
            cmd.ExecuteNonQuery()
            ' REPLACE overwrites an existing database of the same name. The two logical files in
            ' the backup are moved to files named after the target database.
            cmd.CommandText =
                "RESTORE DATABASE @db FROM DISK = @disk WITH MOVE 'ESERPZero_Data' TO @dataFile,MOVE 'ESERPZero_Log' TO @logFile,REPLACE"
            cmd.Parameters.AddWithValue("@db", dbOption.Parameters(0))
            cmd.Parameters.AddWithValue("@disk", buOption.Parameters(0))
            ' The path is plain concatenation, so /dbpath must end with a separator. For example,
            ' C:\Data\ and T1 give C:\Data\T1_Data.mdf and C:\Data\T1_Log.ldf.
            cmd.Parameters.AddWithValue("@dataFile", String.Format("{0}{1}_Data.mdf", dbpathOption.Parameters(0), dbOption.Parameters(0)))
            cmd.Parameters.AddWithValue("@logFile", String.Format("{0}{1}_Log.ldf", dbpathOption.Parameters(0), dbOption.Parameters(0)))
            cmd.ExecuteNonQuery()
        Finally
            If (cmd IsNot Nothing) Then
                cmd.Dispose()
            End If

            If (cn IsNot Nothing) Then
                cn.Close()
                cn.Dispose()
            End If
        End Try
        Console.WriteLine("Database restored succesfully")
    End Sub

    Public Sub StartAppServer()
        Console.WriteLine("Starting Application Server...")

        ' The snapshot is forced into an array so that it does not re-query processes later, after
        ' the server has spawned its own.
        existing_es32servers = processes("ES32Server").ToArray()

        Dim esport As String = String.Empty
        If (esportOption IsNot Nothing) Then
            esport = esportOption.Parameters(0)
        End If
        ' The /esport value is the server's only argument, and an empty port passes no arguments.
        ' The five-second pause gives the server time to come up before the search and the login.
        appServerProcess = start("ESSessionSrvConsole.exe", esport)
        Threading.Thread.Sleep(5000)

        es32ServerProcess = locate_es32server(existing_es32servers)

        Console.WriteLine("Application Server started")
    End Sub

    ''' <summary>
    ''' Does nothing if the server was never started. Otherwise it kills the located ES32Server
    ''' process first and then the application server, skipping any process that has already exited.
    ''' Kill throws on an exited process.
    ''' </summary>
    Public Sub StopAppServer()
        If (appServerProcess Is Nothing) Then
            Exit Sub
        End If
        Console.WriteLine("Stoping Application Server...")

        If (es32ServerProcess IsNot Nothing AndAlso Not es32ServerProcess.HasExited) Then
            es32ServerProcess.Kill()
        End If

        If (Not appServerProcess.HasExited) Then
            appServerProcess.Kill()
        End If

        Threading.Thread.Sleep(5000)

        Console.WriteLine("Application Server stopped")
    End Sub

    Public Sub Login()
        ' Login needs a database from /esdb, or from /db when /esdb is absent, together with
        ' /essrv, /esuid, /espwd, /escompany and /esbranch. /esport is optional.
        If (dbOption Is Nothing AndAlso esdbOption Is Nothing) Then
            Exit Sub
        End If

        If (essrvOption Is Nothing OrElse esuidOption Is Nothing OrElse espwdOption Is Nothing OrElse escompanyOption Is Nothing OrElse esbranchOption Is Nothing) Then
            Exit Sub
        End If

        Console.WriteLine("Starting login...")

        session = GetCreateSessionThroughCOMWrapper(
                                                    essrvOption.Parameters(0),
                                                    If(esportOption IsNot Nothing, esportOption.Parameters(0), String.Empty),
                                                    esuidOption.Parameters(0),
                                                    espwdOption.Parameters(0),
                                                    If(esdbOption IsNot Nothing, esdbOption.Parameters(0), dbOption.Parameters(0)),
                                                    escompanyOption.Parameters(0),
                                                    esbranchOption.Parameters(0),
                                                    DateTime.Now
                                                   )

        Console.WriteLine("Login succeded")
    End Sub

    Public Sub LogOff()
        If (session Is Nothing) Then
            Exit Sub
        End If

        Console.WriteLine("Starting logoff ...")

        session.LogOff()

        Console.WriteLine("Logoff succeded")
    End Sub

    Private Function GetCreateSessionThroughCOMWrapper(ByVal appServerID As String,
                                                       ByVal port As String,
                                                       ByVal userID As String,
                                                       ByVal pwdID As String,
                                                       ByVal dbID As String,
                                                       ByVal companyID As String,
                                                       ByVal branchID As String,
                                                       ByVal loginDate As DateTime
                                                      ) As ESSession


        Dim comw As ESCOMWrapper.ESCOMWrapper = New ESCOMWrapper.ESCOMWrapper
        ' With a port the server is addressed as "server:port", for example "host1:8000". Without
        ' one the plain server name is used.
        If (port <> String.Empty) Then
            comw.Init(String.Format("{0}:{1}", appServerID, port)) 'server and port
        Else
            comw.Init(appServerID)
        End If

        ' Extra login context passed to LoginToSession: an APP key set to an empty string and a
        ' DoUpgrade key with no value.
        Dim custCtxData As Hashtable = ESResMngr.CreateCIHashTable
        custCtxData.Add("APP", String.Empty)
        custCtxData.Add("DoUpgrade", Nothing)
        Dim newSession As ESSession = comw.LoginToSession(dbID,   'database
                                                            userID,   'user
                                                            pwdID,   'password
                                                            companyID,   'company
                                                            branchID,   'branch
                                                            loginDate,
                                                            custCtxData
                                                           )
        Return newSession
    End Function

    Public Sub Export()
        ' Runs only when /export is given and a session exists.
        If (exportOption Is Nothing OrElse session Is Nothing) Then
            Exit Sub
        End If

        Console.WriteLine("Exporting...")

        ' The root path and "Tests" are concatenated directly, so the root path must end with a
        ' separator. The same folder is used by LogResults.
        Dim directory As String = ESConstants.GetDirectoryPath(ESDirectoryPath.ESRoot) + "Tests"
        If Not IO.Directory.Exists(directory) Then
            IO.Directory.CreateDirectory(directory)
        End If

        Dim filePath As String = IO.Path.Combine(directory, "Export.txt")
        Dim sb As New System.Text.StringBuilder(100)

        Dim data As TestCases = testCasesBO.ReadAllForExport(session)
        Dim row As TestCases.TestCasesRow
        ' Writes one line per test case as namespace,name,description, using the GID when the name
        ' is null. Fields are not quoted, so a comma inside a value adds a column; for example,
        ' A.B,Login,Checks login, fast has four fields.
        For Each row In data._TestCases.Rows
            If Not row.Is_NamespaceNull Then
                sb.Append(row._Namespace)
            End If
            sb.Append(",")
            If Not row.IsNameNull Then
                sb.Append(row.Name)
            Else
                sb.Append(row.GID.ToString())
            End If
            sb.Append(",")
            If Not row.IsDescriptionNull Then
                sb.Append(row.Description)
            End If
            sb.Append(ControlChars.NewLine)
        Next row

        ' Replaces any previous Export.txt.
        IO.File.WriteAllText(filePath, sb.ToString)
    End Sub

    Public Sub RunList()
        If (listOption Is Nothing OrElse session Is Nothing) Then
            Exit Sub
        End If

        ' The /list parameter must be a Guid string, otherwise New Guid throws FormatException.
        Dim listGID As Guid = New Guid(listOption.Parameters(0))
        Dim list As Lists = listsBO.Read(session, listGID)
        If (list Is Nothing) Then
            ESDiagnostics.ESLog.LogError(String.Format("List [{0}] was not found", listGID))
            Exit Sub
        End If

        Dim listsRow As Lists.ListsRow = list._Lists.FindByGID(listGID)
        If (listsRow Is Nothing) Then
            ESDiagnostics.ESLog.LogError(String.Format("List [{0}] was not found", listGID))
            Exit Sub
        End If

        ' Counts only items whose Inactive flag is null or False, giving the total that is shown
        ' and mailed.
        numToExecute = 0
        For Each item As Lists.ListItemsRow In listsRow.GetListItemsRows
            If item.IsInactiveNull OrElse item.Inactive = False Then
                numToExecute = numToExecute + 1
            End If
        Next item

        instrumentationResultsDataSet = Nothing

        Console.WriteLine("Executing list...")
        ' Wiring depends on what the engine implements. As a subject, it feeds its messages to the
        ' observer. As an observer, it is attached to the local subject so that continue-on-fail
        ' messages reach it. The observer is attached to the engine only when the engine
        ' implements both interfaces.
        Dim headlessEngine As IEngine.Engine = EngineFactory.Engine.Create()
        Dim runListSubject As Framework.Platform.DevPatterns.Observer.ISubject(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)) = Nothing
        Dim runListObserver As Framework.Platform.DevPatterns.Observer.IObserver(Of MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)) = Nothing
        Dim attachedListSubject As RunListSubject = New RunListSubject(session)
        Dim attachedListObserver As RunListObserver = New RunListObserver(session, attachedListSubject)
        If (TypeOf headlessEngine Is Framework.Platform.DevPatterns.Observer.ISubject(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object))) Then
            runListSubject = CType(headlessEngine, Framework.Platform.DevPatterns.Observer.ISubject(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)))
        End If

        If (TypeOf headlessEngine Is Framework.Platform.DevPatterns.Observer.IObserver(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object))) Then
            runListObserver = CType(headlessEngine, Framework.Platform.DevPatterns.Observer.IObserver(Of Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)))
            attachedListSubject.AttachObserver(runListObserver)
            If (runListSubject IsNot Nothing) Then
                runListSubject.AttachObserver(attachedListObserver)
            End If
        End If

        ' The results are read as soon as ExecuteList returns.
        headlessEngine.ExecuteList(session, listGID, Nothing)
        If (TypeOf attachedListObserver Is RunListObserver) Then
            ' Setting listExceptions to a non-Nothing list is what lets SendNotifications send
            ' mail later.
            listExceptions = attachedListObserver.ListExceptions
            instrumentationResultsDataSet = attachedListObserver.InstrumentationData
        End If

        Console.WriteLine("List executed")
    End Sub

    Public Sub LogResults()
        Console.WriteLine("Logging results started...")
        If (instrumentationResultsDataSet IsNot Nothing) Then
            Dim currentDate As Date = Date.Now
            Dim directory As String = ESConstants.GetDirectoryPath(ESDirectoryPath.ESRoot) + "Tests"
            If Not IO.Directory.Exists(directory) Then
                IO.Directory.CreateDirectory(directory)
            End If

            ' The file name is the current local time as a four-digit year followed by two-digit
            ' month, day, hour, minute and second, joined by underscores, so each run writes a new
            ' file.
            Dim filePath As String = IO.Path.Combine(directory, String.Format("{0:0000}_{1:00}_{2:00}_{3:00}_{4:00}_{5:00}.xml", currentDate.Year, currentDate.Month, currentDate.Day, currentDate.Hour, currentDate.Minute, currentDate.Second))
            instrumentationResultsDataSet.WriteXml(filePath)
        End If
        Console.WriteLine("Logging results finished")
    End Sub

    Public Sub SendNotifications()
        ' Mail is sent only when both /list and /tomail are given and the list was run.
        ' /frommail is optional and defaults to an empty sender.
        If (listOption Is Nothing OrElse tomailOption Is Nothing OrElse listExceptions Is Nothing) Then
            Exit Sub
        End If

        ' Sends only when /list and /tomail were given and the list run completed. The list is
        ' read again to get its name, falling back to its GID.
        Dim listGID As Guid = New Guid(listOption.Parameters(0))
        Dim listName As String = String.Empty
        Dim list As Lists = listsBO.Read(session, listGID)
        Dim listRow As Lists.ListsRow = list._Lists.FindByGID(listGID)
        If Not listRow.IsNameNull Then
            listName = listRow.Name
        Else
            listName = listRow.GID.ToString()
        End If

        Dim failedTestCasesAppended As Boolean = False
        Dim failedTestCases As System.Text.StringBuilder = New Text.StringBuilder(100)
        ' Builds a comma-separated list of failed test case names, or GIDs when the name is null.
        ' A failure whose list item, test case GID or test case row cannot be found is left out.
        ' An item that failed twice appears twice.
        For Each item As ListItemFailData In listExceptions
            list = listsBO.Read(session, item.ListGID)
            Dim listItemRow As Lists.ListItemsRow = list.ListItems.FindByGID(item.ListItemGID)
            If (listItemRow IsNot Nothing) Then
                If Not listItemRow.IsfTestCaseGIDNull Then
                    Dim testCases As TestCases = testCasesBO.Read(session, listItemRow.fTestCaseGID)
                    Dim testCaseRow As TestCases.TestCasesRow = testCases._TestCases.FindByGID(listItemRow.fTestCaseGID)
                    If (testCaseRow IsNot Nothing) Then
                        If (failedTestCasesAppended) Then
                            failedTestCases.Append(",")
                        End If
                        If Not testCaseRow.IsNameNull Then
                            failedTestCases.Append(testCaseRow.Name)
                        Else
                            failedTestCases.Append(testCaseRow.GID)
                        End If
                        failedTestCasesAppended = True
                    End If
                End If
            End If
        Next item

        Console.WriteLine("Sending notification mails...")

        ' The subject combines the version from ESProxySession with the list name.
        Dim subject As String = String.Format("ESUnit ({0}) ({1})", ESProxySession.GetESVersion().ToString, listName)
        Dim fromMail As String = String.Empty
        If (frommailOption IsNot Nothing) Then
            fromMail = frommailOption.Parameters(0)
        End If
        Dim body As New System.Text.StringBuilder(100)
        ' Duration is the whole-run time in seconds, rounded by Convert.ToInt64 to the nearest
        ' whole number, with ties to even. Failed is the number of failure records, not executed
        ' minus succeeded.
        body.AppendLine(String.Format("Duration: {0}", BHelper.ES0StringUtil.DurationToString(Convert.ToInt64(durationCounter.DurationInSeconds)))) _
            .AppendLine(String.Format("Count: {0}", numToExecute)) _
            .AppendLine(String.Format("Succeeded: {0}", numOfSucceded)) _
            .AppendLine(String.Format("Failed: {0}", listExceptions.Count)) _
            .AppendLine(failedTestCases.ToString())
        ESDiagnostics.ESLog.LogInformation(body.ToString)
        ' A mail failure is logged and reported but not rethrown, so Main still logs off and stops
        ' the server.
        Try
            MailActivitiesBC.SendMailThroughAppServer(session, fromMail, tomailOption.Parameters(0), subject, body.ToString)
            Console.WriteLine("Notification mails sent")
        Catch ex As Exception
            ESDiagnostics.ESLog.LogException(ex)
            Console.WriteLine("Notification mails NOT sent")
            System.Threading.Thread.Sleep(5)
        End Try
    End Sub


#Region " Private Static "


    ''' <summary>
    ''' Launches the executable directly without the shell, in a console window, with output left
    ''' unredirected. The working directory is this program's base directory, and an empty argument
    ''' string leaves Arguments unset.
    ''' </summary>
    Public Function start(ByVal processName As String,
                          Optional ByVal args As String = ""
                         ) As System.Diagnostics.Process
        ' Prepare the process to run.
        Dim startInfo = New System.Diagnostics.ProcessStartInfo
        ' Enter the executable to run, including the complete path
        startInfo.FileName = processName
        startInfo.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        startInfo.UseShellExecute = False
        startInfo.ErrorDialog = False
        startInfo.CreateNoWindow = False
        startInfo.RedirectStandardOutput = False
        startInfo.RedirectStandardError = False
        If (args <> String.Empty) Then
            startInfo.Arguments = args
        End If
        ' Run the external process
        Return System.Diagnostics.Process.Start(startInfo)
    End Function

    ''' <summary>
    ''' Looks processes up by name without the .exe extension. The query is deferred, so the lookup
    ''' runs again each time the result is enumerated.
    ''' </summary>
    Public Function processes(ByVal name As String) As IEnumerable(Of System.Diagnostics.Process)
        Return From p As Process In Process.GetProcessesByName(name) Select p
    End Function

    ''' <summary>
    ''' On a 32-bit OS it returns Nothing straight away. Otherwise it polls up to 100 times, a
    ''' second apart, and returns the first ES32Server process that was not in the snapshot, or
    ''' Nothing when none appears.
    ''' </summary>
    Public Function locate_es32server(ByVal existing_es32servers As IEnumerable(Of System.Diagnostics.Process)) As System.Diagnostics.Process
        If Not Environment.Is64BitOperatingSystem Then
            Return Nothing
        End If

        Dim i As Integer = 0
        Do While i < 100
            For Each p As System.Diagnostics.Process In processes("ES32Server")
                ' Compared by Id, because each call to processes returns new Process objects even
                ' for the same running process.
                If Not existing_es32servers.Any(Function(e) e.Id = p.Id) Then
                    Return p
                End If
            Next

            Threading.Thread.Sleep(1000)
            Console.WriteLine("try {0}", i)
            i = i + 1
        Loop

        Return Nothing
    End Function

#End Region

End Module
