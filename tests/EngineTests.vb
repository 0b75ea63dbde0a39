Imports Message = Telroro.Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)
Imports Telroro.Framework.Platform.DevPatterns.Observer

''' <summary>The headless engine's rules, run on a database built here as the app server hands it over.</summary>
Public Class EngineTests
    ''' <summary>
    ''' Each test instance builds its own tables, so a single shared list id is enough.
    ''' </summary>
    Private Shared ReadOnly ListGID As Guid = Guid.NewGuid()
    Private ReadOnly database As New DataSet()
    Private ReadOnly session As ESSession

    Public Sub New()
        ' Each table has only the columns the engine reads. Lists holds the one list all items
        ' point to.
        database.Tables.Add("Lists").Columns.Add("GID", GetType(Guid))
        With database.Tables.Add("ListItems").Columns
            .Add("GID", GetType(Guid))
            .Add("fListGID", GetType(Guid))
            .Add("fTestCaseGID", GetType(Guid))
            .Add("Inactive", GetType(Boolean))
        End With
        With database.Tables.Add("TestCases").Columns
            .Add("GID", GetType(Guid))
            .Add("Namespace", GetType(String))
            .Add("Name", GetType(String))
        End With
        database.Tables("Lists").Rows.Add(ListGID)
        ' The session wraps the DataSet, so rows added later by AddItem are present when
        ' ExecuteList runs.
        session = New ESSession("localhost", 0, String.Empty, database)
    End Sub

    ''' <summary>Adds a list item running the given method; Nothing as type name leaves the test case out.</summary>
    Private Function AddItem(ByVal typeName As String, ByVal method As String, Optional ByVal inactive As Object = Nothing) As Guid
        Dim testCaseGID As Guid = Guid.NewGuid()
        ' Without a TestCases row, the item refers to a test case id that no row holds.
        If typeName IsNot Nothing Then database.Tables("TestCases").Rows.Add(testCaseGID, typeName, method)
        Dim itemGID As Guid = Guid.NewGuid()
        database.Tables("ListItems").Rows.Add(itemGID, ListGID, testCaseGID, If(inactive, DBNull.Value))
        Return itemGID
    End Function

    ''' <summary>Records what the engine tells; answers a failure with CONTINUE_LIST_EXECUTION_ON_FAIL when asked to.</summary>
    Private Class Recorder
        Implements IObserver(Of Message), Message
        ''' <summary>
        ''' Messages are kept in arrival order, so the tests can check the order of headers.
        ''' </summary>
        Public ReadOnly Messages As New List(Of Message)
        Public Engine As IObserver(Of Message)

        Public Sub UpdateObserver(ByVal message As Message) Implements IObserver(Of Message).UpdateObserver
            Messages.Add(message)
            ' The recorder sends itself back to the engine as a CONTINUE_LIST_EXECUTION_ON_FAIL
            ' message. It does this during the failure notice, only when Engine is set.
            If message.GetHeader() = "PRE_FAIL_LISTITEM" AndAlso Engine IsNot Nothing Then Engine.UpdateObserver(Me)
        End Sub

        Public Function GetHeader() As String Implements Message.GetHeader
            Return "CONTINUE_LIST_EXECUTION_ON_FAIL"
        End Function

        Public Function GetBody() As IDictionary(Of String, Object) Implements Message.GetBody
            Return Nothing
        End Function

        Public Function GetAttacments() As Object Implements Message.GetAttacments
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the bodies of all recorded messages with the given header, in the order they
        ''' came.
        ''' </summary>
        Public Function Bodies(ByVal header As String) As IEnumerable(Of IDictionary(Of String, Object))
            Return Messages.Where(Function(m) m.GetHeader() = header).Select(Function(m) m.GetBody())
        End Function
    End Class

    Private Function Execute(ByVal answerContinue As Boolean) As Recorder
        Dim engine As IEngine.Engine = EngineFactory.Engine.Create()
        ' Engine is left as Nothing unless the test wants failures answered, so without it the
        ' engine gets no reply.
        Dim recorder As New Recorder With {.Engine = If(answerContinue, CType(engine, IObserver(Of Message)), Nothing)}
        ' The observer is attached before ExecuteList, so every notice of the run is recorded.
        CType(engine, ISubject(Of Message)).AttachObserver(recorder)
        engine.ExecuteList(session, ListGID, Nothing)
        Return recorder
    End Function

    <Fact>
    Public Sub RunsActiveItemsInOrderAndSkipsInactiveOnes()
        Dim first As Guid = AddItem("System.GC", "WaitForPendingFinalizers")
        AddItem("System.GC", "WaitForPendingFinalizers", True)
        Dim third As Guid = AddItem("System.GC", "WaitForPendingFinalizers", False)

        Dim recorder As Recorder = Execute(False)

        ' An item marked True yields no messages. Items with DBNull or False each give a
        ' PRE_EXECUTE_TESTCASE then a POST_EXECUTE_LISTITEM.
        Assert.Equal({"PRE_EXECUTE_TESTCASE", "POST_EXECUTE_LISTITEM", "PRE_EXECUTE_TESTCASE", "POST_EXECUTE_LISTITEM"}, recorder.Messages.Select(Function(m) m.GetHeader()))
        Assert.Equal(New Object() {first, third}, recorder.Bodies("POST_EXECUTE_LISTITEM").Select(Function(b) b("listItemGID")))
    End Sub

    <Theory>
    <InlineData(False, 1)>
    <InlineData(True, 2)>
    Public Sub StopsAfterAFailureUnlessAnObserverAnswersContinue(ByVal answerContinue As Boolean, ByVal itemsRun As Integer)
        Dim failing As Guid = AddItem("System.Threading.Monitor", "Exit")
        AddItem("System.GC", "WaitForPendingFinalizers")

        Dim recorder As Recorder = Execute(answerContinue)

        Dim failure As IDictionary(Of String, Object) = Assert.Single(recorder.Bodies("PRE_FAIL_LISTITEM"))
        Assert.Equal(failing, failure("listItemGID"))
        Assert.IsType(Of Threading.SynchronizationLockException)(failure("ex"))
        ' Without an answer, only the failing first item posts POST_EXECUTE_LISTITEM, giving 1.
        ' With the answer, the second item runs too, giving 2.
        Assert.Equal(itemsRun, recorder.Bodies("POST_EXECUTE_LISTITEM").Count())
    End Sub

    <Fact>
    Public Sub MissingTestCaseTypeOrMethodFailsItsItem()
        AddItem(Nothing, Nothing)
        AddItem("No.Such.Type", "Run")
        AddItem("System.GC", "NoSuchMethod")

        ' Continue is answered so that all three failing items are reached. Their exceptions come
        ' in item order.
        Dim failures As Object() = Execute(True).Bodies("PRE_FAIL_LISTITEM").Select(Function(b) b("ex")).ToArray()

        Assert.Equal(3, failures.Length)
        Assert.IsType(Of InvalidOperationException)(failures(0))
        Assert.IsType(Of TypeLoadException)(failures(1))
        Assert.IsType(Of MissingMethodException)(failures(2))
    End Sub

    Public Class Probe
        ''' <summary>
        ''' Shared, so the value set on the instance the engine creates can be read by the test
        ''' afterwards.
        ''' </summary>
        Public Shared Received As Object

        Public Sub Receive(ByVal session As Object)
            Received = session
        End Sub
    End Class

    <Fact>
    Public Sub OneParameterMethodOnANewInstanceGetsTheSession()
        ' The assembly-qualified name lets the engine resolve a type from the test assembly.
        AddItem(GetType(Probe).AssemblyQualifiedName, "Receive")

        Assert.Empty(Execute(False).Bodies("PRE_FAIL_LISTITEM"))
        ' The engine passes the very session object it was given, not a copy.
        Assert.Same(session, Probe.Received)
    End Sub
End Class
