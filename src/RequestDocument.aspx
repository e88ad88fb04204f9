<%@ Page Language="C#" Inherits="Inventory_RequestDocument" %>
<%@ Register Src="~/UserControl/Menu.ascx" TagPrefix="uc" TagName="Menu" %>
<%@ Register Src="~/UserControl/Footer.ascx" TagPrefix="uc" TagName="Footer" %>
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>Request Document</title>
</head>
<body>
<form id="form1" runat="server">
    <div id="xHeader" runat="server"><uc:Menu ID="menu" runat="server" /></div>
    <h2><asp:Label ID="lt" runat="server" /></h2>
    <div id="xButton" runat="server">
        <button id="btnCreateDocument" runat="server"></button>
        <button id="btnCreateDocumentfromTemplate" runat="server"></button>
        <button id="btnSeachDocument" runat="server"></button>
        <button id="btnSave" runat="server"></button>
        <button id="btnTemplate" runat="server" style="display:none"></button>
        <button id="btnAppove" runat="server"></button>
        <button id="btnCancelDocment" runat="server"></button>
        <button id="btnPreview" runat="server" style="display:none"></button>
        <button id="btnPrint" runat="server"></button>
        <button id="btnReload" runat="server"></button>
        <asp:HiddenField ID="hdfDocumentID" runat="server" />
        <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
        <asp:HiddenField ID="hdfIndexList" runat="server" />
        <asp:HiddenField ID="hdfAuthoizeWindows" runat="server" />
    </div>
    <h3><asp:Label ID="lbDocumentName" runat="server" /></h3>
    <table>
        <tr>
            <td><asp:Label ID="lb1" runat="server" /></td>
            <td><asp:Label ID="lbDocumentStatus" runat="server" /></td>
            <td><asp:Label ID="lb2" runat="server" /></td>
            <td><asp:Label ID="lbDocumentNumber" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb3" runat="server" /></td>
            <td><asp:DropDownList ID="ddlInv" runat="server" AutoPostBack="true" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlInv" ErrorMessage="*" /></td>
            <td><asp:Label ID="lb8" runat="server" /></td>
            <td><asp:DropDownList ID="RdoDues_DdlDay" runat="server" />
                <asp:DropDownList ID="RdoDues_DdlMonth" runat="server" />
                <asp:DropDownList ID="RdoDues_DdlYear" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb4" runat="server" /></td>
            <td><asp:DropDownList ID="ddlToInv" runat="server" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ddlToInv" ErrorMessage="*" /></td>
            <td><asp:Label ID="lb7" runat="server" /></td>
            <td><asp:TextBox ID="txtNote" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb5" runat="server" /></td>
            <td><asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
                <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
                <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" /></td>
            <td><asp:Label ID="lb6" runat="server" /></td>
            <td><asp:TextBox ID="txtInvoice" runat="server" /></td>
        </tr>
    </table>
    <button id="cmdEditMultipleDocDetail" runat="server"></button>
    <table>
        <thead>
            <tr>
                <th>#</th>
                <th><span id="chk" runat="server"></span></th>
                <th><asp:Label ID="lh1" runat="server" /></th>
                <th><asp:Label ID="lh2" runat="server" /></th>
                <th><asp:Label ID="lh3" runat="server" /></th>
                <th><asp:Label ID="lh4" runat="server" /></th>
                <th></th>
            </tr>
        </thead>
        <tbody>
            <asp:Label ID="tr1" runat="server" />
            <tr id="trEdit" runat="server">
                <td runat="server"><button id="btnDelete" runat="server"></button></td>
                <td runat="server"><button id="btnCancelMaterial" runat="server"></button></td>
                <td runat="server"><asp:TextBox ID="txtCode" runat="server" AutoPostBack="true" />
                    <button id="btnSearchMaterial" runat="server">...</button></td>
                <td runat="server"><asp:Label ID="lbMaterialName" runat="server" /></td>
                <td runat="server"><asp:TextBox ID="txtAmount" runat="server" /></td>
                <td runat="server"><asp:DropDownList ID="ddlUnit" runat="server" /></td>
                <td runat="server"><button id="btnSaveMaterial" runat="server"></button>
                    <asp:HiddenField ID="hdfMaterialID" runat="server" />
                    <asp:HiddenField ID="hdfMaterialUnitID" runat="server" />
                    <asp:HiddenField ID="hdfDocDetailID" runat="server" /></td>
            </tr>
            <asp:Label ID="tr2" runat="server" />
        </tbody>
        <asp:Label ID="ft" runat="server" />
    </table>
    <div id="responseText" runat="server"><asp:Label ID="msgResponse" runat="server" /></div>
    <asp:HiddenField ID="hfd_action_button" runat="server" />
    <uc:Footer ID="Footer1" runat="server" />
    <script>
        document.addEventListener('change', function (e) {
            if (e.target.className != 'chks_11') return;
            var boxes = document.querySelectorAll('.chks_12');
            for (var i = 0; i < boxes.length; i++) boxes[i].checked = e.target.checked;
        });
    </script>
</form>
</body>
</html>
