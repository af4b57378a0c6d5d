<%@ Page Language="C#" AutoEventWireup="false" Inherits="ImportMaterialProductCostTableData" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Import Cost File</title>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <input type="hidden" id="selMaterialCostGroupID" runat="server" />
        <h3><asp:Label ID="lblHeader" runat="server" /></h3>
        <div id="MessageText" runat="server"></div>
        <p>
            <asp:Label ID="lblPath" runat="server" />
            <asp:FileUpload ID="FileUpload1" runat="server" />
            <asp:Button ID="cmdUploadFile" runat="server" />
            <asp:Button ID="cmdImportfile" runat="server" />
            <asp:Button ID="cmdBack" runat="server" />
        </p>
        <asp:CheckBox ID="chkDisplayOnlyCanNotImport" runat="server" AutoPostBack="true" />
        <div id="responseText" runat="server"></div>
        <asp:Label ID="msgResponse" runat="server" />
        <div id="ErrorMessage" runat="server"></div>
    </form>
</body>
</html>
