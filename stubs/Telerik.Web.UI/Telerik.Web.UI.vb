' Stand-in for the commercial Telerik.Web.UI library, which no registry serves: only the types and
' members that GridHierarchy's page calls, written from those callers.

''' <summary>The page's script manager: ASP.NET's own does the work.</summary>
Public Class RadScriptManager
    Inherits ScriptManager
End Class

Public Class GridNeedDataSourceEventArgs
    Inherits EventArgs
    Public IsFromDetailTable As Boolean
End Class

Public Class GridDetailTableDataBindEventArgs
    Inherits EventArgs
    Public DetailTableView As GridTableView
End Class

Public Class GridExportSettings
    Public ExportOnlyData As Boolean
    Public OpenInNewWindow As Boolean
End Class

Public Enum GridItemType
    NestedView
End Enum

<ParseChildren(True)>
Public Class RadGrid
    Inherits Control
    Implements IPostBackEventHandler, INamingContainer

    Public Event NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs)
    Public Event DetailTableDataBind(source As Object, e As GridDetailTableDataBindEventArgs)
    Public Property DataSource As Object
    Public ReadOnly Property ExportSettings As New GridExportSettings
    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property MasterTableView As New GridTableView With {.OwnerGrid = Me, .EnableViewState = False}
    Friend Exporting As Boolean
    Friend ReadOnly NestedItems As New Dictionary(Of String, GridNestedViewItem)

    ''' <summary>Which rows are expanded, by the path of their nested view item.</summary>
    Friend ReadOnly Property Expansions As StateBag
        Get
            Return ViewState
        End Get
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Controls.Add(MasterTableView)
        MasterTableView.Rebind()
    End Sub

    ''' <summary>Raises the events that give the view its data, then makes a row of each record.</summary>
    Friend Sub Bind(view As GridTableView)
        view.Rows.Clear()
        RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs With {.IsFromDetailTable = view.ParentItem IsNot Nothing})
        If view.ParentItem IsNot Nothing Then RaiseEvent DetailTableDataBind(Me, New GridDetailTableDataBindEventArgs With {.DetailTableView = view})
        Dim table As DataTable = If(view.ParentItem Is Nothing, DataSource, view.DataSource)
        If table Is Nothing Then Return
        Dim hierarchical As Boolean = view.DetailTables.Count > 0 OrElse view.NestedViewTemplate IsNot Nothing
        Dim header As New TableRow
        If hierarchical Then header.Cells.Add(New TableHeaderCell)
        For Each column As DataColumn In table.Columns
            header.Cells.Add(New TableHeaderCell With {.Text = column.ColumnName})
        Next
        view.Rows.Add(header)
        For i As Integer = 0 To table.Rows.Count - 1
            Dim item As New GridDataItem
            For Each key As String In view.DataKeyNames
                item.DataKeys(key) = table.Rows(i)(key)
            Next
            For Each column As DataColumn In table.Columns
                item.Columns(column.ColumnName) = New TableCell With {.Text = table.Rows(i)(column).ToString()}
                item.Cells.Add(item(column.ColumnName))
            Next
            view.Rows.Add(item)
            If hierarchical Then
                item.NestedItem = New GridNestedViewItem With {.ParentItem = item, .View = view, .Path = view.Path & ":" & i}
                view.Rows.Add(item.NestedItem)
                NestedItems(item.NestedItem.Path) = item.NestedItem
                item.NestedItem.Expanded = view.HierarchyDefaultExpanded OrElse CBool(Expansions(item.NestedItem.Path))
            End If
        Next
    End Sub

    ''' <summary>The postback of a row's expand control names the row's nested view item.</summary>
    Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        Dim item As GridNestedViewItem = Nothing
        If NestedItems.TryGetValue(eventArgument, item) Then item.Expanded = Not item.Expanded
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        If Not Exporting Then
            MyBase.Render(writer)
            Return
        End If
        Dim html As New IO.StringWriter
        MyBase.Render(New HtmlTextWriter(html))
        With Page.Response
            .Clear()
            .ContentType = "application/vnd.ms-excel"
            .AddHeader("Content-Disposition", If(ExportSettings.OpenInNewWindow, "attachment", "inline") & "; filename=" & ID & ".xls")
            .Write("<html><body>" & html.ToString() & "</body></html>")
            .End()
        End With
    End Sub
End Class

<ParseChildren(True)>
Public Class GridTableView
    Inherits Table

    Public Property Name As String
    <TypeConverter(GetType(StringArrayConverter))>
    Public Property DataKeyNames As String() = {}
    Public Property HierarchyDefaultExpanded As Boolean
    Public Property DataSource As Object
    Public Property ParentItem As GridDataItem
    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property DetailTables As New List(Of GridTableView)
    <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(GridNestedViewItem))>
    Public Property NestedViewTemplate As ITemplate
    Friend OwnerGrid As RadGrid
    Friend Path As String

    Public Sub Rebind()
        OwnerGrid.Bind(Me)
    End Sub

    ''' <summary>The grid, as bound when it renders, takes the place of the page.</summary>
    Public Sub ExportToExcel()
        OwnerGrid.Exporting = True
    End Sub

    ''' <summary>The items of a type: the page asks only for NestedView.</summary>
    Public Function GetItems(itemType As GridItemType) As GridNestedViewItem()
        ' The itemType argument is ignored in this stub, which always returns the view's nested
        ' view items; Telerik's GetItems returns the items of the type that is asked for.
        Return Rows.OfType(Of GridNestedViewItem)().ToArray()
    End Function
End Class

Public Class GridDataItem
    Inherits TableRow

    Friend ReadOnly Columns As New Dictionary(Of String, TableCell)
    Friend ReadOnly DataKeys As New Hashtable
    Friend NestedItem As GridNestedViewItem

    Default Public ReadOnly Property Item(columnName As String) As TableCell
        Get
            Return Columns(columnName)
        End Get
    End Property

    ''' <summary>Only the fields listed in the table view's DataKeyNames are kept.</summary>
    Public Function GetDataKeyValue(keyName As String) As Object
        Return DataKeys(keyName)
    End Function

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        If NestedItem IsNot Nothing Then
            Dim grid As RadGrid = NestedItem.View.OwnerGrid
            writer.Write("<td>")
            If Not (grid.Exporting AndAlso grid.ExportSettings.ExportOnlyData) Then writer.Write("<a href=""{0}"">{1}</a>", Page.ClientScript.GetPostBackClientHyperlink(grid, NestedItem.Path), If(NestedItem.Expanded, "-", "+"))
            writer.Write("</td>")
        End If
        MyBase.RenderContents(writer)
    End Sub
End Class

''' <summary>The row under a data row that holds its detail table views or its nested view.</summary>
Public Class GridNestedViewItem
    Inherits TableRow
    Implements INamingContainer

    Public Property ParentItem As GridDataItem
    Friend View As GridTableView
    Friend Path As String
    Private ReadOnly Cell As New TableCell With {.ColumnSpan = 99}

    Public Sub New()
        Cells.Add(Cell)
    End Sub

    Public Property Expanded As Boolean
        Get
            Return Visible
        End Get
        Set(value As Boolean)
            Visible = value
            View.OwnerGrid.Expansions(Path) = value
            Cell.Controls.Clear()
            If Not value Then Return
            If View.NestedViewTemplate IsNot Nothing Then View.NestedViewTemplate.InstantiateIn(Cell)
            For i As Integer = 0 To View.DetailTables.Count - 1
                Dim pattern As GridTableView = View.DetailTables(i)
                Dim detail As New GridTableView With {.OwnerGrid = View.OwnerGrid, .ParentItem = ParentItem, .Path = Path & "_" & i,
                    .Name = pattern.Name, .DataKeyNames = pattern.DataKeyNames, .HierarchyDefaultExpanded = pattern.HierarchyDefaultExpanded,
                    .NestedViewTemplate = pattern.NestedViewTemplate}
                detail.DetailTables.AddRange(pattern.DetailTables)
                Cell.Controls.Add(detail)
                detail.Rebind()
            Next
        End Set
    End Property

    Public ReadOnly Property NestedTableViews As GridTableView()
        Get
            Return Cell.Controls.OfType(Of GridTableView)().ToArray()
        End Get
    End Property
End Class
