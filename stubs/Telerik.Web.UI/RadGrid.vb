' Stand-in for the Telerik UI for ASP.NET AJAX library (Telerik.Web.UI), which no registry serves:
' the grid, with only the members that the page and its markup use. It binds what NeedDataSource hands it,
' sorts, filters and pages it, and binds again on every postback, so that a row's controls exist before their events.

Public Class GridNeedDataSourceEventArgs
    Inherits EventArgs
End Class

Public Class GridItemEventArgs
    Inherits EventArgs

    Public Sub New(ByVal Item As GridItem)
        Me.Item = Item
    End Sub

    Public ReadOnly Property Item As GridItem
End Class

Public Enum GridItemType
    ''' <summary>
    ''' Every data row gets Item here. In Telerik's grid, alternating rows are typed
    ''' AlternatingItem, so GetItems(GridItemType.Item) returns every row in this stub but only half
    ''' of them there.
    ''' </summary>
    Item
    NestedView
End Enum

Public Class GridItem
    Inherits TableRow
    Implements INamingContainer, IDataItemContainer

    Public Property ItemIndex As Integer
    Public Property ItemType As GridItemType
    Public Property OwnerTableView As GridTableView
    Public Property DataItem As Object Implements IDataItemContainer.DataItem

    Public ReadOnly Property DataItemIndex As Integer Implements IDataItemContainer.DataItemIndex, IDataItemContainer.DisplayIndex
        Get
            Return ItemIndex
        End Get
    End Property
End Class

Public Class GridDataItem
    Inherits GridItem

    Friend ReadOnly ColumnCells As New Dictionary(Of String, TableCell)

    Default Public ReadOnly Property Item(ByVal ColumnUniqueName As String) As TableCell
        Get
            Return ColumnCells(ColumnUniqueName)
        End Get
    End Property

    Public Function GetDataKeyValue(ByVal KeyName As String) As Object
        Return OwnerTableView.DataKeyValues(ItemIndex)(KeyName)
    End Function
End Class

Public Class GridNestedViewItem
    Inherits GridItem

    Public Property ParentItem As GridDataItem
End Class

Public MustInherit Class GridColumn
    Public Property UniqueName As String
    Public Property HeaderText As String

    Friend MustOverride Sub InitializeCell(ByVal Cell As TableCell, ByVal Row As DataRowView)
End Class

Public Class GridBoundColumn
    Inherits GridColumn

    Public Property DataField As String

    Friend Overrides Sub InitializeCell(ByVal Cell As TableCell, ByVal Row As DataRowView)
        ' The value is always HTML-encoded here. Telerik's GridBoundColumn encodes only when its
        ' HtmlEncode property is set, which is off by default.
        Cell.Text = HttpUtility.HtmlEncode(Row(DataField).ToString)
    End Sub
End Class

Public Class GridTemplateColumn
    Inherits GridColumn

    <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(GridDataItem))>
    Public Property ItemTemplate As ITemplate

    Friend Overrides Sub InitializeCell(ByVal Cell As TableCell, ByVal Row As DataRowView)
        ItemTemplate.InstantiateIn(Cell)
    End Sub
End Class

<ParseChildren(True)>
Public Class GridTableView
    <System.ComponentModel.TypeConverter(GetType(StringArrayConverter))>
    Public Property DataKeyNames As String() = {}

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property Columns As New List(Of GridColumn)

    <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(GridNestedViewItem))>
    Public Property NestedViewTemplate As ITemplate

    Public ReadOnly Property DataKeyValues As New List(Of Hashtable)
    Public ReadOnly Property SortExpressions As New List(Of String)
    Public ReadOnly Property GroupByExpressions As New List(Of String)
    Friend ReadOnly Items As New List(Of GridItem)

    Public Function GetItems(ByVal ParamArray ItemTypes() As GridItemType) As GridItem()
        Return Items.Where(Function(i) ItemTypes.Contains(i.ItemType)).ToArray
    End Function
End Class

Public Class GridFilterMenu
    Public ReadOnly Property Items As New List(Of RadMenuItem)(RadGrid.FilterFunctions.Keys.Select(Function(f) New RadMenuItem With {.Text = f}))
End Class

<ParseChildren(True), PersistChildren(False)>
Public Class RadGrid
    Inherits WebControl
    Implements INamingContainer, IPostBackEventHandler

    ' {0} the column, {1} the value, {2} the value as a LIKE pattern, {3} and {4} its two words (Between)
    Friend Shared ReadOnly FilterFunctions As New Dictionary(Of String, String) From {
        {"NoFilter", ""}, {"Contains", "{0} LIKE '*{2}*'"}, {"DoesNotContain", "{0} NOT LIKE '*{2}*'"},
        {"StartsWith", "{0} LIKE '{2}*'"}, {"EndsWith", "{0} LIKE '*{2}'"}, {"EqualTo", "{0} = '{1}'"},
        {"NotEqualTo", "{0} <> '{1}'"}, {"GreaterThan", "{0} > '{1}'"}, {"LessThan", "{0} < '{1}'"},
        {"GreaterThanOrEqualTo", "{0} >= '{1}'"}, {"LessThanOrEqualTo", "{0} <= '{1}'"},
        {"Between", "{0} >= '{3}' AND {0} <= '{4}'"}, {"NotBetween", "({0} < '{3}' OR {0} > '{4}')"},
        {"IsEmpty", "{0} = ''"}, {"NotIsEmpty", "{0} <> ''"}, {"IsNull", "{0} IS NULL"}, {"NotIsNull", "{0} IS NOT NULL"}}

    Private Bound As Boolean

    Public Event NeedDataSource As EventHandler(Of GridNeedDataSourceEventArgs)
    Public Event ItemDataBound As EventHandler(Of GridItemEventArgs)

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    Public Property DataSource As Object
    Public Property AllowSorting As Boolean
    Public Property AllowFilteringByColumn As Boolean
    Public ReadOnly Property FilterMenu As New GridFilterMenu

    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property MasterTableView As New GridTableView

    Public Property AllowPaging As Boolean
        Get
            Return If(ViewState("AllowPaging"), False)
        End Get
        Set(ByVal value As Boolean)
            ViewState("AllowPaging") = value
        End Set
    End Property

    Public Property PageSize As Integer
        Get
            Return If(ViewState("PageSize"), 10)
        End Get
        Set(ByVal value As Integer)
            ViewState("PageSize") = value
        End Set
    End Property

    Public Property CurrentPageIndex As Integer
        Get
            Return If(ViewState("CurrentPageIndex"), 0)
        End Get
        Set(ByVal value As Integer)
            ViewState("CurrentPageIndex") = value
        End Set
    End Property

    Public Sub Rebind()
        RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)

        ' The cast accepts only a DataTable, and any other source throws. Telerik's grid also
        ' binds DataViews, DataSets and other enumerable collections.
        Dim View As New DataView(CType(DataSource, DataTable), FilterExpression(), String.Join(",", MasterTableView.SortExpressions), DataViewRowState.CurrentRows)
        Dim Grid As New Table With {.CssClass = "rgMasterTable"}
        Dim Nested As ITemplate = MasterTableView.NestedViewTemplate

        Controls.Clear()
        Controls.Add(Grid)
        MasterTableView.Items.Clear()
        MasterTableView.DataKeyValues.Clear()
        Grid.Rows.Add(HeaderRow())
        If AllowFilteringByColumn Then Grid.Rows.Add(FilterRow())

        If AllowPaging Then CurrentPageIndex = Math.Min(CurrentPageIndex, Math.Max(0, View.Count - 1) \ PageSize)
        Dim First As Integer = If(AllowPaging, CurrentPageIndex * PageSize, 0)
        Dim Last As Integer = If(AllowPaging, Math.Min(First + PageSize, View.Count), View.Count) - 1

        For i As Integer = 0 To Last - First
            Dim Row As DataRowView = View(First + i)
            Dim Keys As New Hashtable
            For Each KeyName As String In MasterTableView.DataKeyNames
                Keys(KeyName) = Row(KeyName)
            Next
            MasterTableView.DataKeyValues.Add(Keys)

            Dim Item As New GridDataItem
            If Nested IsNot Nothing Then
                Dim Expand As New TableCell
                Expand.Controls.Add(New LiteralControl("<a href=""#"" class=""rgExpand"" onclick=""var r=this.parentNode.parentNode.nextElementSibling;r.style.display=r.style.display?'':'none';return false"">+</a>"))
                Item.Cells.Add(Expand)
                Item.ColumnCells("ExpandColumn") = Expand
            End If
            For Each Column As GridColumn In MasterTableView.Columns
                Dim Cell As New TableCell
                Column.InitializeCell(Cell, Row)
                Item.Cells.Add(Cell)
                If Column.UniqueName IsNot Nothing Then Item.ColumnCells(Column.UniqueName) = Cell
            Next
            AddItem(Grid, Item, "i", i, Row)
            RaiseEvent ItemDataBound(Me, New GridItemEventArgs(Item))

            If Nested IsNot Nothing Then
                Dim NestedItem As New GridNestedViewItem With {.ItemType = GridItemType.NestedView, .ParentItem = Item}
                Dim Cell As New TableCell With {.ColumnSpan = MasterTableView.Columns.Count + 1}
                Nested.InstantiateIn(Cell)
                NestedItem.Cells.Add(Cell)
                NestedItem.Style("display") = "none"
                AddItem(Grid, NestedItem, "n", i, Row)
            End If
        Next

        If AllowPaging AndAlso View.Count > PageSize Then
            Dim Pager As New TableCell With {.ColumnSpan = MasterTableView.Columns.Count + 1}
            For p As Integer = 0 To (View.Count - 1) \ PageSize
                Pager.Text &= If(p = CurrentPageIndex, " " & (p + 1), String.Format(" <a href=""{0}"">{1}</a>", Page.ClientScript.GetPostBackClientHyperlink(Me, "Page$" & p), p + 1))
            Next
            Grid.Rows.Add(New TableRow)
            Grid.Rows(Grid.Rows.Count - 1).Cells.Add(Pager)
        End If

        Bound = True
    End Sub

    Private Sub AddItem(ByVal Grid As Table, ByVal Item As GridItem, ByVal Prefix As String, ByVal Index As Integer, ByVal Row As DataRowView)
        Item.ID = Prefix & Index
        Item.ItemIndex = Index
        Item.DataItem = Row
        Item.OwnerTableView = MasterTableView
        Item.EnableViewState = False
        Grid.Rows.Add(Item)
        MasterTableView.Items.Add(Item)
        Item.DataBind()
    End Sub

    Private Function HeaderRow() As TableRow
        Dim Header As New TableHeaderRow
        If MasterTableView.NestedViewTemplate IsNot Nothing Then Header.Cells.Add(New TableHeaderCell)
        For Each Column As GridColumn In MasterTableView.Columns
            Dim Cell As New TableHeaderCell With {.Text = HttpUtility.HtmlEncode(Column.HeaderText)}
            If AllowSorting AndAlso TypeOf Column Is GridBoundColumn Then
                Cell.Text = String.Format("<a href=""{0}"">{1}</a>", Page.ClientScript.GetPostBackClientHyperlink(Me, "Sort$" & CType(Column, GridBoundColumn).DataField), Cell.Text)
            End If
            Header.Cells.Add(Cell)
        Next
        Return Header
    End Function

    ' Each bound column's filter box: its value and the chosen function come back with every postback of the form.
    Private Function FilterRow() As TableRow
        Dim Filters As New TableRow
        If MasterTableView.NestedViewTemplate IsNot Nothing Then Filters.Cells.Add(New TableCell)
        For i As Integer = 0 To MasterTableView.Columns.Count - 1
            Dim Cell As New TableCell
            If TypeOf MasterTableView.Columns(i) Is GridBoundColumn Then
                Dim Chosen As String = Page.Request.Form(UniqueID & "$f" & i)
                Dim Options As String = String.Concat(FilterMenu.Items.Select(Function(m) String.Format("<option{0}>{1}</option>", If(m.Text = Chosen, " selected=""selected""", ""), m.Text)))
                Cell.Text = String.Format("<input name=""{0}$v{1}"" value=""{2}"" /><select name=""{0}$f{1}"" onchange=""{3}"">{4}</select>", UniqueID, i, HttpUtility.HtmlAttributeEncode(Page.Request.Form(UniqueID & "$v" & i)), Page.ClientScript.GetPostBackEventReference(Me, "Filter"), Options)
            End If
            Filters.Cells.Add(Cell)
        Next
        Return Filters
    End Function

    Private Function FilterExpression() As String
        Dim Conditions As New List(Of String)
        For i As Integer = 0 To MasterTableView.Columns.Count - 1
            Dim Chosen As String = Page.Request.Form(UniqueID & "$f" & i)
            If AllowFilteringByColumn AndAlso FilterMenu.Items.Any(Function(m) m.Text = Chosen) AndAlso FilterFunctions(Chosen) <> "" Then
                Dim Value As String = Page.Request.Form(UniqueID & "$v" & i).Replace("'", "''")
                Dim Words() As String = (Value & " ").Split(New Char() {" "c}, 2)
                Dim Pattern As String = System.Text.RegularExpressions.Regex.Replace(Value, "[\[\]*%]", "[$0]")
                Conditions.Add(String.Format(FilterFunctions(Chosen), "[" & CType(MasterTableView.Columns(i), GridBoundColumn).DataField & "]", Value, Pattern, Words(0), Words(1).Trim))
            End If
        Next
        Return String.Join(" AND ", Conditions)
    End Function

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim Command() As String = eventArgument.Split("$"c)
        Select Case Command(0)
            Case "Page"
                CurrentPageIndex = CInt(Command(1))
            Case "Sort"
                Dim Current As String = MasterTableView.SortExpressions.FirstOrDefault
                MasterTableView.SortExpressions.Clear()
                If Current = Command(1) & " ASC" Then
                    MasterTableView.SortExpressions.Add(Command(1) & " DESC")
                ElseIf Current <> Command(1) & " DESC" Then
                    MasterTableView.SortExpressions.Add(Command(1) & " ASC")
                End If
            Case Else
                CurrentPageIndex = 0
        End Select
        Rebind()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Telerik's grid rebuilds its rows from view state on a plain postback and raises
        ' NeedDataSource only when it needs new data. This stub raises it on every postback.
        If Page.IsPostBack Then Rebind()
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        If Not Bound Then Rebind()
        MyBase.OnPreRender(e)
    End Sub

    Protected Overrides Function SaveViewState() As Object
        Return New Pair(MyBase.SaveViewState(), MasterTableView.SortExpressions.ToArray)
    End Function

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        MyBase.LoadViewState(CType(savedState, Pair).First)
        MasterTableView.SortExpressions.AddRange(CType(CType(savedState, Pair).Second, String()))
    End Sub
End Class
