' Stand-in for the maker's platform library (Telroro.Framework.Platform): only what the console calls.
Namespace Telroro.Framework.Platform

    Public Enum ESDirectoryPath
        ESRoot
    End Enum

    Public NotInheritable Class ESConstants
        ''' <summary>ESRoot is the program's folder, ending with a separator.</summary>
        Public Shared Function GetDirectoryPath(ByVal path As ESDirectoryPath) As String
            Return AppContext.BaseDirectory
        End Function
    End Class

    Public NotInheritable Class ESResMngr
        Public Shared Function CreateCIHashTable() As Hashtable
            Return New Hashtable(StringComparer.OrdinalIgnoreCase)
        End Function
    End Class

    Public NotInheritable Class ESProxySession
        ''' <summary>Loads &lt;ESRoot&gt;&lt;name&gt;.dll when it exists, else Nothing.</summary>
        Public Shared Function _Dom_AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Reflection.Assembly
            Dim path As String = ESConstants.GetDirectoryPath(ESDirectoryPath.ESRoot) & New Reflection.AssemblyName(args.Name).Name & ".dll"
            Return If(IO.File.Exists(path), Reflection.Assembly.LoadFrom(path), Nothing)
        End Function

        Public Shared Function GetESVersion() As Version
            Return GetType(ESProxySession).Assembly.GetName().Version
        End Function
    End Class

    Namespace ESDiagnostics
        ''' <summary>Appends time, level and text to &lt;ESRoot&gt;ES.log.</summary>
        Public NotInheritable Class ESLog
            Public Shared Sub LogError(ByVal text As String)
                Write("Error", text)
            End Sub

            Public Shared Sub LogInformation(ByVal text As String)
                Write("Information", text)
            End Sub

            Public Shared Sub LogException(ByVal ex As Exception)
                Write("Exception", ex.ToString())
            End Sub

            Private Shared Sub Write(ByVal level As String, ByVal text As String)
                IO.File.AppendAllText(ESConstants.GetDirectoryPath(ESDirectoryPath.ESRoot) & "ES.log",
                                      String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}{3}", Date.Now, level, text, System.Environment.NewLine))
            End Sub
        End Class
    End Namespace

    Namespace BHelper
        Public NotInheritable Class ES0StringUtil
            ''' <summary>Whole seconds as hh:mm:ss, e.g. 3725 gives "01:02:05".</summary>
            Public Shared Function DurationToString(ByVal seconds As Long) As String
                Return String.Format("{0:00}:{1:00}:{2:00}", seconds \ 3600, (seconds \ 60) Mod 60, seconds Mod 60)
            End Function
        End Class
    End Namespace

End Namespace
