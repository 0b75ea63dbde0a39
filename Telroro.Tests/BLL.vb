Namespace IBLL

    Public Interface Lists
        ''' <summary>The one list with its items; empty when the list does not exist.</summary>
        Function Read(ByVal session As ESSession, ByVal listGID As Guid) As BE.Lists
    End Interface

    Public Interface TestCases
        ''' <summary>The one test case; empty when it does not exist.</summary>
        Function Read(ByVal session As ESSession, ByVal testCaseGID As Guid) As BE.TestCases
        Function ReadAllForExport(ByVal session As ESSession) As BE.TestCases
    End Interface

End Namespace

Namespace BLLFactory

    Public NotInheritable Class Lists
        Public Shared Function Create() As IBLL.Lists
            Return New BLL.Lists()
        End Function
    End Class

    Public NotInheritable Class TestCases
        Public Shared Function Create() As IBLL.TestCases
            Return New BLL.TestCases()
        End Function
    End Class

End Namespace

Namespace BLL

    ''' <summary>Reads the session's database, the DataSet that the app server handed over at login.</summary>
    Friend Module Database
        Friend Sub Import(ByVal source As DataTable, ByVal target As DataTable, ByVal predicate As Func(Of DataRow, Boolean))
            ' Rows are tested in table order and each match is copied with ImportRow, so the
            ' result keeps the source's values and order while the session's database is left as
            ' it was; a table name missing from the database makes source Nothing and this line
            ' throw NullReferenceException.
            For Each row As DataRow In source.Rows.Cast(Of DataRow)().Where(predicate)
                target.ImportRow(row)
            Next
        End Sub
    End Module

    Friend Class Lists
        Implements IBLL.Lists

        Public Function Read(ByVal session As ESSession, ByVal listGID As Guid) As BE.Lists Implements IBLL.Lists.Read
            Dim result As New BE.Lists()
            ' Guid.Equals(Object) is False for DBNull or for a GID stored as another type, such as
            ' a string, so such rows are skipped rather than failing.
            Import(session.Database.Tables("Lists"), result._Lists, Function(row) listGID.Equals(row("GID")))
            ' Items are imported after their list, so the relation's key constraint in BE.Lists
            ' finds each item's parent already present.
            Import(session.Database.Tables("ListItems"), result.ListItems, Function(row) listGID.Equals(row("fListGID")))
            Return result
        End Function
    End Class

    Friend Class TestCases
        Implements IBLL.TestCases

        Public Function Read(ByVal session As ESSession, ByVal testCaseGID As Guid) As BE.TestCases Implements IBLL.TestCases.Read
            Return Read(session, Function(row) testCaseGID.Equals(row("GID")))
        End Function

        Public Function ReadAllForExport(ByVal session As ESSession) As BE.TestCases Implements IBLL.TestCases.ReadAllForExport
            ' A predicate that is always True copies the whole TestCases table; rows with a
            ' repeated GID would collide on the result's primary key.
            Return Read(session, Function(row) True)
        End Function

        Private Shared Function Read(ByVal session As ESSession, ByVal predicate As Func(Of DataRow, Boolean)) As BE.TestCases
            Dim result As New BE.TestCases()
            Import(session.Database.Tables("TestCases"), result._TestCases, predicate)
            Return result
        End Function
    End Class

End Namespace
