<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="GridHierarchy._Default" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head>
    <title>GridHierarchy</title>
</head>
<body>
    <form id="form1" runat="server">
        <telerik:RadScriptManager ID="ScriptManager" runat="server" />
        <asp:Button ID="btnExport" runat="server" Text="Export to Excel" />
        <telerik:RadGrid ID="grdEmpData" runat="server">
            <MasterTableView DataKeyNames="EmployeeNo">
                <DetailTables>
                    <telerik:GridTableView Name="Category">
                        <NestedViewTemplate>
                            <telerik:RadGrid ID="gridEmpData" runat="server" OnNeedDataSource="gridEmpData_NeedDataSource" />
                        </NestedViewTemplate>
                    </telerik:GridTableView>
                </DetailTables>
            </MasterTableView>
        </telerik:RadGrid>
    </form>
</body>
</html>
