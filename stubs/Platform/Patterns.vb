' Stand-in for the maker's platform interfaces of observers and messages, as the console implements them.
Namespace Telroro.Framework.Platform.DevPatterns.Observer

    Public Interface IObserver(Of T)
        Sub UpdateObserver(ByVal message As T)
    End Interface

    Public Interface ISubject(Of T)
        Sub AttachObserver(ByVal observer As IObserver(Of T))
        Sub DetachObserver(ByVal observer As IObserver(Of T))
        Sub NotifyObservers(ByVal message As T)
    End Interface

End Namespace

Namespace Telroro.Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems

    Public Interface IMessage(Of THeader, TBody, TAttachments)
        Function GetHeader() As THeader
        Function GetBody() As TBody
        Function GetAttacments() As TAttachments
    End Interface

End Namespace
