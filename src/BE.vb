Namespace Global.Telroro.Tests.BE

    ''' <summary>
    ''' A table of typed rows. Column types follow the names: "...GID" is a Guid, SeqNum an
    ''' Integer, Inactive, ExpectedException and ExecuteInThreads are Boolean, the rest String.
    ''' A GID column is the primary key.
    ''' </summary>
    Public Class TypedTable(Of TRow As DataRow)
        Inherits DataTable

        ''' <summary>
        ''' Builds each new row as TRow; NewRowFromBuilder calls it, so every row that Rows.Add or
        ''' NewRow creates in this table is typed.
        ''' </summary>
        Private ReadOnly createRow As Func(Of DataRowBuilder, TRow)

        Public Sub New(name As String, createRow As Func(Of DataRowBuilder, TRow), ParamArray columnNames() As String)
            MyBase.New(name)
            Me.createRow = createRow
            ' The column type comes from the name alone, and the match is case-sensitive:
            ' "fSetTestCaseGID" ends with "GID" and becomes a Guid, "SeqNum" becomes an Integer,
            ' and "ParamName" or a name ending in "Gid" stays a String.
            For Each columnName As String In columnNames
                Dim columnType As Type = GetType(String)
                If columnName.EndsWith("GID") Then
                    columnType = GetType(Guid)
                ElseIf columnName = "SeqNum" Then
                    columnType = GetType(Integer)
                ElseIf columnName = "Inactive" OrElse columnName = "ExpectedException" OrElse columnName = "ExecuteInThreads" Then
                    columnType = GetType(Boolean)
                End If
                ' Columns keep the order of columnNames, and that is the order in which Rows.Add
                ' takes its values, for example Rows.Add(gid, "case") for GID and Name.
                Columns.Add(columnName, columnType)
            Next
            ' Only a table with a column named exactly "GID" gets a primary key, which also makes
            ' GID non-null and unique, so a duplicate GID throws ConstraintException. ParamValues
            ' has no such column, so Rows.Find on it throws MissingPrimaryKeyException.
            If Columns.Contains("GID") Then PrimaryKey = {Columns("GID")}
        End Sub

        Public Function FindByGID(gid As Guid) As TRow
            ' Rows.Find returns Nothing when no row has this GID, so the caller gets Nothing
            ' rather than an exception.
            Return CType(Rows.Find(gid), TRow)
        End Function

        Protected Overrides Function NewRowFromBuilder(builder As DataRowBuilder) As DataRow
            ' DataTable calls this for every row it creates, so the casts to TRow in FindByGID and
            ' in the typed Select wrappers hold.
            Return createRow(builder)
        End Function

        Protected Overrides Function GetRowType() As Type
            ' Reports TRow as the row type. The array casts in GetActionsRows and
            ' GetParamValuesRows succeed only when Select returns arrays of this type rather than
            ' plain DataRow arrays.
            Return GetType(TRow)
        End Function
    End Class

    ''' <summary>Base of the typed rows with a GID: a null column read through a typed property throws.</summary>
    Public MustInherit Class TypedRow
        Inherits DataRow

        Protected Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' The DBNull check comes first because CType from DBNull to Guid, Integer or Boolean would
        ''' fail with a bare InvalidCastException. For example, a step added with Name Nothing holds
        ''' DBNull, and reading Name throws "The value for column 'Name' in table 'Actions' is
        ''' DBNull." Callers check the matching IsXxxNull method first.
        ''' </summary>
        Protected Function Value(Of T)(columnName As String) As T
            If IsNull(columnName) Then
                Throw New StrongTypingException(String.Format("The value for column '{0}' in table '{1}' is DBNull.", columnName, Table.TableName), Nothing)
            End If
            Return CType(Me(columnName), T)
        End Function

        ''' <summary>
        ''' In a table keyed on GID the primary key forbids DBNull, so this read cannot hit the
        ''' throw there.
        ''' </summary>
        Public ReadOnly Property GID As Guid
            Get
                Return Value(Of Guid)("GID")
            End Get
        End Property
    End Class

    Public MustInherit Class NamedRow
        Inherits TypedRow

        Protected Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Value(Of String)("Name")
            End Get
        End Property

        Public Function IsNameNull() As Boolean
            Return IsNull("Name")
        End Function
    End Class

    ''' <summary>The row of a set or a list.</summary>
    Public MustInherit Class GroupRow
        Inherits NamedRow

        Protected Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        Public ReadOnly Property ExecuteInThreads As Boolean
            Get
                Return Value(Of Boolean)("ExecuteInThreads")
            End Get
        End Property

        Public Function IsExecuteInThreadsNull() As Boolean
            Return IsNull("ExecuteInThreads")
        End Function
    End Class

    ''' <summary>A row that runs a test case (a step, a set's test case, a list item) and can be marked inactive.</summary>
    Public MustInherit Class ItemRow
        Inherits TypedRow

        Protected Sub New(builder As DataRowBuilder)
            MyBase.New(builder)
        End Sub

        ''' <summary>
        ''' No IsNull check is offered for this column, so reading a null fTestCaseGID throws
        ''' StrongTypingException.
        ''' </summary>
        Public ReadOnly Property fTestCaseGID As Guid
            Get
                Return Value(Of Guid)("fTestCaseGID")
            End Get
        End Property

        ''' <summary>
        ''' A null Inactive throws here, so a caller that wants null to mean active checks
        ''' IsInactiveNull first.
        ''' </summary>
        Public ReadOnly Property Inactive As Boolean
            Get
                Return Value(Of Boolean)("Inactive")
            End Get
        End Property

        Public Function IsInactiveNull() As Boolean
            Return IsNull("Inactive")
        End Function
    End Class

    Public Class Actions
        Inherits DataSet

        ''' <summary>
        ''' Property initializers run after MyBase.New and before Tables.Add, so the table exists
        ''' when it is added. The DataSet name "Actions" is also the folder that XmlStore.Read reads
        ''' from.
        ''' </summary>
        Public ReadOnly Property _Actions As New TypedTable(Of ActionsRow)("Actions", Function(b) New ActionsRow(b), "GID", "Name", "ExecutionClass")

        Public Sub New()
            MyBase.New("Actions")
            Tables.Add(_Actions)
        End Sub

        Public Class ActionsRow
            Inherits NamedRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ExecutionClass As String
                Get
                    Return Value(Of String)("ExecutionClass")
                End Get
            End Property

            Public Function IsExecutionClassNull() As Boolean
                Return IsNull("ExecutionClass")
            End Function
        End Class
    End Class

    Public Class TestCases
        Inherits DataSet

        Public ReadOnly Property _TestCases As New TypedTable(Of TestCasesRow)("TestCases", Function(b) New TestCasesRow(b), "GID", "Name")
        ''' <summary>
        ''' Holds the steps of a test case. A top-level step has fParentActionGID null, and a child
        ''' step holds its parent step's GID there.
        ''' </summary>
        Public ReadOnly Property Actions As New TypedTable(Of ActionsRow)("Actions", Function(b) New ActionsRow(b),
            "GID", "fTestCaseGID", "fParentActionGID", "fActionGID", "SeqNum", "Name", "Params", "Inactive", "ExpectedException")

        Public Sub New()
            MyBase.New("TestCases")
            Tables.Add(_TestCases)
            Tables.Add(Actions)
        End Sub

        Public Class TestCasesRow
            Inherits NamedRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub
        End Class

        ''' <summary>A step of a test case.</summary>
        Public Class ActionsRow
            Inherits ItemRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            ''' <summary>
            ''' This row derives from ItemRow and not from NamedRow, so it declares Name itself.
            ''' </summary>
            Public ReadOnly Property Name As String
                Get
                    Return Value(Of String)("Name")
                End Get
            End Property

            Public Function IsNameNull() As Boolean
                Return IsNull("Name")
            End Function

            Public ReadOnly Property SeqNum As Integer
                Get
                    Return Value(Of Integer)("SeqNum")
                End Get
            End Property

            Public Function IsSeqNumNull() As Boolean
                Return IsNull("SeqNum")
            End Function

            ''' <summary>
            ''' No IsNull check is offered; a null fActionGID throws StrongTypingException when
            ''' read.
            ''' </summary>
            Public ReadOnly Property fActionGID As Guid
                Get
                    Return Value(Of Guid)("fActionGID")
                End Get
            End Property

            Public ReadOnly Property Params As String
                Get
                    Return Value(Of String)("Params")
                End Get
            End Property

            Public Function IsParamsNull() As Boolean
                Return IsNull("Params")
            End Function

            Public ReadOnly Property ExpectedException As Boolean
                Get
                    Return Value(Of Boolean)("ExpectedException")
                End Get
            End Property

            Public Function IsExpectedExceptionNull() As Boolean
                Return IsNull("ExpectedException")
            End Function

            ''' <summary>The steps whose fParentActionGID is this step's GID.</summary>
            Public Function GetActionsRows() As ActionsRow()
                ' Without a sort argument, Select returns rows in primary-key (GID) order, not by
                ' SeqNum, so a caller that needs run order must sort the result. Top-level steps,
                ' whose fParentActionGID is null, never match this filter.
                Return CType(Table.Select(String.Format("fParentActionGID='{0}'", GID)), ActionsRow())
            End Function
        End Class
    End Class

    Public Class Sets
        Inherits DataSet

        Public ReadOnly Property _Sets As New TypedTable(Of SetsRow)("Sets", Function(b) New SetsRow(b), "GID", "Name", "ExecuteInThreads")
        ''' <summary>
        ''' Holds the entries of a set: fSetGID links each entry to its set row, and fTestCaseGID
        ''' names the test case the entry runs.
        ''' </summary>
        Public ReadOnly Property TestCases As New TypedTable(Of TestCasesRow)("TestCases", Function(b) New TestCasesRow(b),
            "GID", "fSetGID", "fTestCaseGID", "SeqNum", "Inactive")
        ''' <summary>Values for a set's test case, keyed to its row by fSetTestCaseGID.</summary>
        Public ReadOnly Property ParamValues As New TypedTable(Of ParamValuesRow)("ParamValues", Function(b) New ParamValuesRow(b),
            "fSetTestCaseGID", "ParamName", "ParamValue")

        Public Sub New()
            MyBase.New("Sets")
            Tables.Add(_Sets)
            Tables.Add(TestCases)
            Tables.Add(ParamValues)
        End Sub

        Public Class SetsRow
            Inherits GroupRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub
        End Class

        Public Class TestCasesRow
            Inherits ItemRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public Function GetParamValuesRows() As ParamValuesRow()
                ' Works only while this row's table belongs to a Sets DataSet; a detached table
                ' gives Nothing here, and the next line then fails with a NullReferenceException.
                Dim setsData As Sets = DirectCast(Table.DataSet, Sets)
                ' The join is done by a Select filter on this row's GID, with no DataRelation, so
                ' the result comes back in insertion order.
                Return CType(setsData.ParamValues.Select(String.Format("fSetTestCaseGID='{0}'", GID)), ParamValuesRow())
            End Function
        End Class

        ''' <summary>
        ''' Derives straight from DataRow, so a DBNull name or value read through CStr throws
        ''' InvalidCastException instead of StrongTypingException.
        ''' </summary>
        Public Class ParamValuesRow
            Inherits DataRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property ParamName As String
                Get
                    Return CStr(Me("ParamName"))
                End Get
            End Property

            Public Function IsParamNameNull() As Boolean
                Return IsNull("ParamName")
            End Function

            Public ReadOnly Property ParamValue As String
                Get
                    Return CStr(Me("ParamValue"))
                End Get
            End Property

            Public Function IsParamValueNull() As Boolean
                Return IsNull("ParamValue")
            End Function
        End Class
    End Class

    Public Class Lists
        Inherits DataSet

        Public ReadOnly Property _Lists As New TypedTable(Of ListsRow)("Lists", Function(b) New ListsRow(b), "GID", "Name", "ExecuteInThreads")
        ''' <summary>
        ''' Holds the items of a list, each pointing to its list by fListGID and to the test case it
        ''' runs by fTestCaseGID.
        ''' </summary>
        Public ReadOnly Property ListItems As New TypedTable(Of ListItemsRow)("ListItems", Function(b) New ListItemsRow(b),
            "GID", "fListGID", "fTestCaseGID", "SeqNum", "Inactive")

        Public Sub New()
            MyBase.New("Lists")
            Tables.Add(_Lists)
            Tables.Add(ListItems)
        End Sub

        Public Class ListsRow
            Inherits GroupRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub
        End Class

        Public Class ListItemsRow
            Inherits ItemRow

            Friend Sub New(builder As DataRowBuilder)
                MyBase.New(builder)
            End Sub

            Public ReadOnly Property fListGID As Guid
                Get
                    Return Value(Of Guid)("fListGID")
                End Get
            End Property
        End Class
    End Class

End Namespace
