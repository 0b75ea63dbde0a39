Namespace BE

    ''' <summary>A typed table keyed by its Guid column GID, with rows of type TRow.</summary>
    Public Class GIDTable(Of TRow As GIDRow)
        Inherits DataTable

        ''' <summary>
        ''' GID is always added first and becomes the primary key, and the given columns follow it
        ''' in order, so every typed table has the key column that FindByGID, GIDRow.GID and the BLL
        ''' predicates rely on.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal ParamArray columns() As DataColumn)
            MyBase.New(name)
            Me.Columns.Add("GID", GetType(Guid))
            Me.Columns.AddRange(columns)
            ' Setting the key makes GID unique and non-null, and gives Rows.Find a column to
            ' search; without it Find throws MissingPrimaryKeyException.
            Me.PrimaryKey = {Me.Columns("GID")}
        End Sub

        Public Function FindByGID(ByVal GID As Guid) As TRow
            ' Find returns Nothing when no row has this GID, and CType passes Nothing through, so
            ' callers must test the result; the cast to TRow holds because NewRowFromBuilder
            ' creates every row as TRow.
            Return CType(Me.Rows.Find(GID), TRow)
        End Function

        Protected Overrides Function GetRowType() As Type
            ' Together with NewRowFromBuilder, this makes NewRow and ImportRow build TRow rows
            ' instead of plain DataRow objects.
            Return GetType(TRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            ' TRow needs a public constructor that takes a DataRowBuilder, as every row class here
            ' has; without one, Activator.CreateInstance throws MissingMethodException when the
            ' first row is created.
            Return CType(Activator.CreateInstance(GetType(TRow), builder), DataRow)
        End Function
    End Class

    ''' <summary>A row of a GIDTable.</summary>
    Public Class GIDRow
        Inherits DataRow

        Public Sub New(ByVal builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property GID As Guid
            Get
                ' GID is the primary key and so is never null, which is why it has no IsNull
                ' companion, unlike the other columns.
                Return CType(Me("GID"), Guid)
            End Get
        End Property
    End Class

    ''' <summary>Typed DataSet of one or more test lists with their items.</summary>
    Public Class Lists
        Inherits DataSet

        Public ReadOnly Property _Lists As New GIDTable(Of ListsRow)("Lists", New DataColumn("Name", GetType(String)))
        Public ReadOnly Property ListItems As New GIDTable(Of ListItemsRow)("ListItems", New DataColumn("fListGID", GetType(Guid)),
                                                                          New DataColumn("fTestCaseGID", GetType(Guid)), New DataColumn("Inactive", GetType(Boolean)))

        Public Sub New()
            Me.Tables.Add(Me._Lists)
            Me.Tables.Add(Me.ListItems)
            ' The relation joins each ListItems row to the Lists row whose GID equals its
            ' fListGID; GetListItemsRows navigates it by this name, and Relations.Add also adds
            ' key constraints between the two tables.
            Me.Relations.Add("Lists_ListItems", Me._Lists.Columns("GID"), Me.ListItems.Columns("fListGID"))
        End Sub

        Public Class ListsRow
            Inherits GIDRow

            Public Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property Name As String
                Get
                    ' CStr of a DBNull throws InvalidCastException, so callers check IsNameNull
                    ' first; the same holds for every column getter in these row classes.
                    Return CStr(Me("Name"))
                End Get
            End Property

            Public Function IsNameNull() As Boolean
                Return Me.IsNull("Name")
            End Function

            Public Function GetListItemsRows() As ListItemsRow()
                Return Me.GetChildRows("Lists_ListItems").Cast(Of ListItemsRow)().ToArray()
            End Function
        End Class

        Public Class ListItemsRow
            Inherits GIDRow

            Public Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property fTestCaseGID As Guid
                Get
                    Return CType(Me("fTestCaseGID"), Guid)
                End Get
            End Property

            Public ReadOnly Property Inactive As Boolean
                Get
                    ' An empty Inactive cell throws here; the engine calls IsInactiveNull first
                    ' and treats such an item as active.
                    Return CBool(Me("Inactive"))
                End Get
            End Property

            Public Function IsfTestCaseGIDNull() As Boolean
                Return Me.IsNull("fTestCaseGID")
            End Function

            Public Function IsInactiveNull() As Boolean
                Return Me.IsNull("Inactive")
            End Function
        End Class
    End Class

    ''' <summary>Typed DataSet of test cases.</summary>
    Public Class TestCases
        Inherits DataSet

        Public ReadOnly Property _TestCases As New GIDTable(Of TestCasesRow)("TestCases", New DataColumn("Namespace", GetType(String)),
                                                                              New DataColumn("Name", GetType(String)), New DataColumn("Description", GetType(String)))

        Public Sub New()
            Me.Tables.Add(Me._TestCases)
        End Sub

        Public Class TestCasesRow
            Inherits GIDRow

            Public Sub New(ByVal builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property _Namespace As String
                Get
                    Return CStr(Me("Namespace"))
                End Get
            End Property

            Public ReadOnly Property Name As String
                Get
                    Return CStr(Me("Name"))
                End Get
            End Property

            Public ReadOnly Property Description As String
                Get
                    Return CStr(Me("Description"))
                End Get
            End Property

            Public Function Is_NamespaceNull() As Boolean
                Return Me.IsNull("Namespace")
            End Function

            Public Function IsNameNull() As Boolean
                Return Me.IsNull("Name")
            End Function

            Public Function IsDescriptionNull() As Boolean
                Return Me.IsNull("Description")
            End Function
        End Class
    End Class

End Namespace
