' Builds a Telerik RadGrid hierarchy from in-memory DataTables and exports it to Excel. On
' NeedDataSource, the master table gets the employees from GetEmployeeList. DetailTableDataBind
' binds each employee's "Category" detail table to two category rows for that employee number. A
' nested grid inside each category row then shows either the EI or the EX table, filtered to the
' parent employee. The export button expands every level and rebinds before exporting, so the
' nested rows are bound when the file is written.
Imports Telerik.Web.UI

Partial Class _Default
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

#Region " code relevant to Telerik.Web.UI.RadGrid "

#Region " grdEmpData "

    Private Sub grdEmpData_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles grdEmpData.NeedDataSource
        ' Detail tables also raise NeedDataSource, with IsFromDetailTable set. Skipping those
        ' calls leaves their binding to DetailTableDataBind.
        If Not e.IsFromDetailTable Then grdEmpData.DataSource = GetEmployeeList()
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached as the nested grid's NeedDataSource
    ''' handler.
    ''' </summary>
    Protected Sub gridEmpData_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs)
        Dim currentGrid As RadGrid = TryCast(source, RadGrid)
        ' The grid's NamingContainer must be a GridNestedViewItem. Its ParentItem is the category
        ' row, whose cell text supplies EmployeeNo and CategoryId. Integer.Parse throws if that
        ' text is not numeric.
        Dim parentEmpNo As Integer = Integer.Parse(TryCast(currentGrid.NamingContainer, GridNestedViewItem).ParentItem("EmployeeNo").Text)
        Dim categoryId As String = TryCast(currentGrid.NamingContainer, GridNestedViewItem).ParentItem("CategoryId").Text
        ' Any category other than EI or EX leaves DataSource unset.
        Select Case categoryId
            Case "EI"
                ' For parent 12345 the filter becomes "EmployeeNo = 12345", so ToTable copies only
                ' the "Full Name 1" row into a new table.
                currentGrid.DataSource = New DataView(GetEIDataTable(), "EmployeeNo = " & parentEmpNo, "", DataViewRowState.CurrentRows).ToTable()
            Case "EX"
                currentGrid.DataSource = New DataView(GetEXDataTable(), "EmployeeNo = " & parentEmpNo, "", DataViewRowState.CurrentRows).ToTable()
        End Select
    End Sub

    Private Sub grdEmpData_DetailTableDataBind(ByVal source As Object, ByVal e As Telerik.Web.UI.GridDetailTableDataBindEventArgs) Handles grdEmpData.DetailTableDataBind
        Dim parentItem As GridDataItem = e.DetailTableView.ParentItem

        ' EmployeeNo must be listed among the master table's data keys, or no key value is
        ' available here.
        Dim empNo As Integer = CInt(parentItem.GetDataKeyValue("EmployeeNo"))

        ' Chosen by the detail table's Name, so a differently named detail table gets no data
        ' source.
        Select Case e.DetailTableView.Name
            Case "Category"
                e.DetailTableView.DataSource = GetCategoryDataTable(empNo)
        End Select
    End Sub

#End Region

#End Region


#Region " Data Retrieval Methods "

    Private Function GetEmployeeList() As DataTable
        Dim dtSource As New DataTable("EmpList")
        dtSource.Columns.Add(New DataColumn("EmployeeNo", GetType(Integer)))
        dtSource.Columns.Add(New DataColumn("DoB", GetType(String)))
        dtSource.Columns.Add(New DataColumn("FullName", GetType(String)))

        AddRowValues(dtSource, 12345, "10/09/1977", "Full Name 1")
        AddRowValues(dtSource, 67890, "04/20/1980", "Full Name 2")

        Return dtSource
    End Function

    ''' <summary>
    ''' The argument only fills EmployeeNo. Every employee gets the same two categories, EI and EX,
    ''' which are the values the nested grid's Select Case expects.
    ''' </summary>
    Private Function GetCategoryDataTable(ByVal intSAPNo As Integer) As DataTable
        Dim dtSource As New DataTable("Category")
        dtSource.Columns.Add(New DataColumn("EmployeeNo", GetType(Integer)))
        dtSource.Columns.Add(New DataColumn("CategoryId", GetType(String)))
        dtSource.Columns.Add(New DataColumn("CategoryName", GetType(String)))

        AddRowValues(dtSource, intSAPNo, "EI", "Employee Info")
        AddRowValues(dtSource, intSAPNo, "EX", "Extended Employee Info")

        Return dtSource
    End Function

    Private Function GetEIDataTable() As DataTable
        Dim dtSource As New DataTable("EmpInfo")
        dtSource.Columns.Add(New DataColumn("EmployeeNo", GetType(Integer)))
        dtSource.Columns.Add(New DataColumn("DoB", GetType(String)))
        dtSource.Columns.Add(New DataColumn("FullName", GetType(String)))

        AddRowValues(dtSource, 12345, "10/09/1977", "Full Name 1")
        AddRowValues(dtSource, 67890, "04/20/1980", "Full Name 2")

        Return dtSource
    End Function

    Private Function GetEXDataTable() As DataTable
        Dim dtSource As New DataTable("ExtEmpInfo")
        dtSource.Columns.Add(New DataColumn("EmployeeNo", GetType(Integer)))
        dtSource.Columns.Add(New DataColumn("City", GetType(String)))
        dtSource.Columns.Add(New DataColumn("State", GetType(String)))

        AddRowValues(dtSource, 12345, "Houston", "TX")
        AddRowValues(dtSource, 67890, "Dallas", "TX1")

        Return dtSource
    End Function

    ''' <summary>
    ''' Writes by column position, so each table must have an integer column first and two string
    ''' columns after it.
    ''' </summary>
    Private Sub AddRowValues(ByRef dt As DataTable, ByVal columnValue1 As Integer, ByVal columnValue2 As String, ByVal columnValue3 As String)
        Dim row As DataRow = dt.NewRow
        row(0) = columnValue1
        row(1) = columnValue2
        row(2) = columnValue3
        dt.Rows.Add(row)
    End Sub

#End Region

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click

        ' Setting HierarchyDefaultExpanded before Rebind makes the grid bind the expanded detail
        ' levels, so they appear in the export.
        grdEmpData.MasterTableView.HierarchyDefaultExpanded = True

        ' Counting from 1 and indexing with i - 1 visits each direct detail table of the master.
        ' Deeper detail tables are not changed here.
        For i As Integer = 1 To grdEmpData.MasterTableView.DetailTables.Count
            grdEmpData.MasterTableView.DetailTables(i - 1).HierarchyDefaultExpanded = True
        Next

        grdEmpData.MasterTableView.Rebind()

        ' These settings must be in place before ExportToExcel runs.
        grdEmpData.ExportSettings.ExportOnlyData = True
        grdEmpData.ExportSettings.OpenInNewWindow = True
        grdEmpData.MasterTableView.ExportToExcel()
    End Sub

#Region " Alternative methods to expand all nested grid levels on page load "

    'Call ConfigureExport() as the last thing before calling gridTable.ExportToExcel()
    ' Configures the settings to be used for exporting to Excel
    Public Sub ConfigureExport()
        grdEmpData.ExportSettings.ExportOnlyData = True
        grdEmpData.ExportSettings.OpenInNewWindow = True
    End Sub

    ' Call LoopHierarchyRecursive(gridTable.MasterTableView) before calling gridTable.ExportToExcel()
    Public Sub LoopHierarchyRecursive(ByVal gridTableView As GridTableView)
        ' Each nested item is marked expanded before recursing. Recursion follows only the first
        ' nested table view of each item.
        For Each nestedViewItem As GridNestedViewItem In gridTableView.GetItems(GridItemType.NestedView)
            nestedViewItem.Expanded = True
            If nestedViewItem.NestedTableViews.Length > 0 Then LoopHierarchyRecursive(nestedViewItem.NestedTableViews(0))
        Next
    End Sub

#End Region
End Class
