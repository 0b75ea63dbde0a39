Imports Message = Telroro.Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object)
Imports Telroro.Framework.Platform.DevPatterns.Observer

Namespace IEngine

    Public Interface Engine
        Sub ExecuteList(ByVal session As ESSession, ByVal listGID As Guid, ByVal context As Object)
    End Interface

End Namespace

Namespace EngineFactory

    Public NotInheritable Class Engine
        Public Shared Function Create() As IEngine.Engine
            Return New HeadlessEngine()
        End Function
    End Class

End Namespace

''' <summary>
''' Runs a list's active items in order and tells its observers about each: PRE_EXECUTE_TESTCASE,
''' PRE_FAIL_LISTITEM on a failure and POST_EXECUTE_LISTITEM. After a failure the list goes on only
''' when CONTINUE_LIST_EXECUTION_ON_FAIL reached the engine meanwhile.
''' </summary>
Friend Class HeadlessEngine
    Implements IEngine.Engine, ISubject(Of Message), IObserver(Of Message)

    ''' <summary>
    ''' Observers are kept in attach order, and NotifyObservers calls them in that order; an
    ''' observer attached twice is called twice.
    ''' </summary>
    Private ReadOnly observers As New List(Of IObserver(Of Message))
    ''' <summary>
    ''' Cleared before each list item and set by UpdateObserver, so only a
    ''' CONTINUE_LIST_EXECUTION_ON_FAIL that arrives while that item's messages are sent or its test
    ''' runs lets the list go on.
    ''' </summary>
    Private continueOnFail As Boolean

    Private Class EngineMessage
        Implements Message
        Private ReadOnly header As String
        Private ReadOnly body As IDictionary(Of String, Object)

        Public Sub New(ByVal header As String, ByVal body As IDictionary(Of String, Object))
            Me.header = header
            Me.body = body
        End Sub

        Public Function GetHeader() As String Implements Message.GetHeader
            Return header
        End Function

        Public Function GetBody() As IDictionary(Of String, Object) Implements Message.GetBody
            Return body
        End Function

        Public Function GetAttacments() As Object Implements Message.GetAttacments
            Return Nothing
        End Function
    End Class

    Public Sub ExecuteList(ByVal session As ESSession, ByVal listGID As Guid, ByVal context As Object) Implements IEngine.Engine.ExecuteList
        Dim list As BE.Lists = BLLFactory.Lists.Create().Read(session, listGID)
        For Each item As BE.Lists.ListItemsRow In list._Lists.FindByGID(listGID).GetListItemsRows()
            ' Only an explicit True skips an item; a null Inactive counts as active.
            If Not item.IsInactiveNull AndAlso item.Inactive Then Continue For

            ' PRE_EXECUTE_TESTCASE and POST_EXECUTE_LISTITEM share this dictionary, so an observer
            ' that changes it changes the later message too; the failure message gets a copy with
            ' "ex" added, which leaves this one without it.
            Dim body As New Dictionary(Of String, Object) From {{"listGID", listGID}, {"listItemGID", item.GID}}
            Dim failed As Boolean = False
            continueOnFail = False
            NotifyObservers(New EngineMessage("PRE_EXECUTE_TESTCASE", body))
            Try
                ExecuteTestCase(session, item)
            Catch ex As Exception
                failed = True
                NotifyObservers(New EngineMessage("PRE_FAIL_LISTITEM", New Dictionary(Of String, Object)(body) From {{"ex", ex}}))
            End Try
            NotifyObservers(New EngineMessage("POST_EXECUTE_LISTITEM", body))
            ' POST_EXECUTE_LISTITEM goes out before this check, also for a failed item; for
            ' example, item 2 of 3 fails: if an observer answered PRE_FAIL_LISTITEM with
            ' CONTINUE_LIST_EXECUTION_ON_FAIL, item 3 runs, otherwise the loop ends.
            If failed AndAlso Not continueOnFail Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' The test case's Namespace names a type that Type.GetType resolves and its Name a public method
    ''' of it, Shared or on a new instance; a one-parameter method gets the session. The exception it
    ''' throws is the failure.
    ''' </summary>
    Private Shared Sub ExecuteTestCase(ByVal session As ESSession, ByVal item As BE.Lists.ListItemsRow)
        ' Every problem found here is thrown, so ExecuteList reports it as a failed item, like an
        ' exception from the test itself.
        If item.IsfTestCaseGIDNull Then Throw New InvalidOperationException(String.Format("List item [{0}] has no test case", item.GID))
        Dim testCase As BE.TestCases.TestCasesRow = BLLFactory.TestCases.Create().Read(session, item.fTestCaseGID)._TestCases.FindByGID(item.fTestCaseGID)
        If testCase Is Nothing Then Throw New InvalidOperationException(String.Format("Test case [{0}] was not found", item.fTestCaseGID))
        ' Type.GetType returns Nothing rather than throwing for an unknown name, and a name
        ' without its assembly is looked up only in this assembly and the core library, so test
        ' types elsewhere need assembly-qualified names.
        Dim type As Type = If(testCase.Is_NamespaceNull, Nothing, Type.GetType(testCase._Namespace))
        If type Is Nothing Then Throw New TypeLoadException(String.Format("Type of test case [{0}] was not found", testCase.GID))
        ' GetMethods gives public Shared and instance methods, inherited ones included; the first
        ' one with the name and at most one parameter wins, and since the order of GetMethods is
        ' unspecified, which overload of that name runs is not fixed.
        Dim method As Reflection.MethodInfo = If(testCase.IsNameNull, Nothing, type.GetMethods().FirstOrDefault(
            Function(m) m.Name = testCase.Name AndAlso m.GetParameters().Length <= 1))
        If method Is Nothing Then Throw New MissingMethodException(String.Format("Method of test case [{0}] was not found in {1}", testCase.GID, type.FullName))

        ' Instance methods need a public parameterless constructor; otherwise CreateInstance
        ' throws MissingMethodException, which is reported as the item's failure.
        Dim target As Object = If(method.IsStatic, Nothing, Activator.CreateInstance(type))
        Try
            ' A one-parameter method gets the session whatever its parameter type is; a parameter
            ' type that cannot take an ESSession makes Invoke throw ArgumentException directly.
            method.Invoke(target, If(method.GetParameters().Length = 1, New Object() {session}, Nothing))
        Catch ex As Reflection.TargetInvocationException
            ' This rethrows the test's own exception with its original stack trace, so observers
            ' see it instead of the reflection wrapper.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    Public Sub AttachObserver(ByVal observer As IObserver(Of Message)) Implements ISubject(Of Message).AttachObserver
        observers.Add(observer)
    End Sub

    Public Sub DetachObserver(ByVal observer As IObserver(Of Message)) Implements ISubject(Of Message).DetachObserver
        observers.Remove(observer)
    End Sub

    Public Sub NotifyObservers(ByVal message As Message) Implements ISubject(Of Message).NotifyObservers
        ' An observer that attaches or detaches during this loop changes the list, and the
        ' enumerator then throws InvalidOperationException.
        For Each observer As IObserver(Of Message) In observers
            observer.UpdateObserver(message)
        Next
    End Sub

    Public Sub UpdateObserver(ByVal message As Message) Implements IObserver(Of Message).UpdateObserver
        ' Headers compare exactly and case-sensitively, and any other message is ignored.
        If message.GetHeader() = "CONTINUE_LIST_EXECUTION_ON_FAIL" Then continueOnFail = True
    End Sub
End Class
