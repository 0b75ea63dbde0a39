' Stand-in for the app server's 32-bit helper process ES32Server: it only waits until it is killed.
Module Program
    Sub Main()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
