<%@ Page AutoEventWireup="false" Inherits="Inventory_TransferDocument" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Transfer document</title>
</head>
<body>
<form id="form1" runat="server">
    <h2><asp:Label ID="lt" runat="server" /></h2>
    <div>
        <button id="btnCreateDocument" runat="server" type="button"></button>
        <button id="btnSearchRequestDocument" runat="server" type="button"></button>
        <button id="btnCreateDocumentfromTemplate" runat="server" type="button"></button>
        <button id="btnSeachDocument" runat="server" type="button"></button>
        <button id="btnSave" runat="server" type="button"></button>
        <button id="btnTemplate" runat="server" type="button" style="display:none">Template</button>
        <button id="btnAppove" runat="server" type="button"></button>
        <button id="btnCancelDocment" runat="server" type="button"></button>
        <button id="btnPreview" runat="server" type="button" style="display:none">Preview</button>
        <button id="btnPrint" runat="server" type="button"></button>
    </div>
    <asp:HiddenField ID="hdfDocumentID" runat="server" />
    <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
    <asp:HiddenField ID="hdfIndexList" runat="server" />
    <asp:HiddenField ID="hdfAuthoizeWindows" runat="server" />
    <table>
        <tr>
            <td colspan="4"><b><asp:Label ID="lbDocumentName" runat="server" /></b></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb1" runat="server" /></td>
            <td><asp:Label ID="lbDocumentStatus" runat="server" /></td>
            <td><asp:Label ID="lb2" runat="server" /></td>
            <td><asp:Label ID="lbDocumentNumber" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb3" runat="server" /></td>
            <td>
                <asp:DropDownList ID="ddlInv" runat="server" AutoPostBack="true" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlInv" Text="*" />
            </td>
            <td><asp:Label ID="lb6" runat="server" /></td>
            <td><asp:TextBox ID="txtInvoice" runat="server" /></td>
        </tr>
        <tr>
            <td><asp:Label ID="lb4" runat="server" /></td>
            <td>
                <asp:DropDownList ID="ddlToInv" runat="server" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ddlToInv" Text="*" />
            </td>
            <td><asp:Label ID="lb8" runat="server" /></td>
            <td>
                <asp:DropDownList ID="RdoDues_DdlDay" runat="server" />
                <asp:DropDownList ID="RdoDues_DdlMonth" runat="server" />
                <asp:DropDownList ID="RdoDues_DdlYear" runat="server" />
            </td>
        </tr>
        <tr>
            <td><asp:Label ID="lb5" runat="server" /></td>
            <td>
                <asp:DropDownList ID="RdoDocs_DdlDay" runat="server" />
                <asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" />
                <asp:DropDownList ID="RdoDocs_DdlYear" runat="server" />
            </td>
            <td><asp:Label ID="lb7" runat="server" /></td>
            <td><asp:TextBox ID="txtNote" runat="server" TextMode="MultiLine" /></td>
        </tr>
    </table>
    <div><button id="cmdEditMultipleDocDetail" runat="server" type="button"></button></div>
    <table>
        <thead>
            <tr>
                <th>#</th>
                <th><span id="chk" runat="server"></span></th>
                <th><asp:Label ID="lh1" runat="server" /></th>
                <th><asp:Label ID="lh2" runat="server" /></th>
                <th id="thRequestOriginalAmount" runat="server"><asp:Label ID="lblRequestOriginalAmount" runat="server" /></th>
                <th id="thRequestAmount" runat="server"><asp:Label ID="lblRequestAmount" runat="server" /></th>
                <th><asp:Label ID="lblCurrentStock" runat="server" /></th>
                <th><asp:Label ID="lblAmount" runat="server" /></th>
                <th><asp:Label ID="lh4" runat="server" /></th>
                <th></th>
            </tr>
        </thead>
        <asp:Label ID="tr1" runat="server" />
        <tr id="trEdit" runat="server">
            <td><button id="btnDelete" runat="server" type="button"></button></td>
            <td><button id="btnCancelMaterial" runat="server" type="button"></button></td>
            <td>
                <asp:TextBox ID="txtCode" runat="server" AutoPostBack="true" />
                <button id="btnSearchMaterial" runat="server" type="button">...</button>
            </td>
            <td><asp:Label ID="lbMaterialName" runat="server" /></td>
            <td id="tdRequestOriginalAmount" runat="server"><asp:Label ID="lblOriginalRequestAmount" runat="server" /></td>
            <td id="tdRequestAmount" runat="server">
                <asp:Label ID="lbRequestAmount" runat="server" />
                <asp:HiddenField ID="hdfCompareRequestAmount" runat="server" />
            </td>
            <td><asp:Label ID="lbMaterialStock" runat="server" /></td>
            <td><asp:TextBox ID="txtAmount" runat="server" /></td>
            <td><asp:DropDownList ID="ddlUnit" runat="server" AutoPostBack="true" /></td>
            <td>
                <button id="btnSaveMaterial" runat="server" type="button"></button>
                <asp:HiddenField ID="hdfMaterialID" runat="server" />
                <asp:HiddenField ID="hdfMaterialUnitID" runat="server" />
                <asp:HiddenField ID="hdfDocDetailID" runat="server" />
                <asp:HiddenField ID="hdfStockOnHand" runat="server" />
            </td>
        </tr>
        <asp:Label ID="tr2" runat="server" />
        <asp:Label ID="ft" runat="server" />
    </table>
    <div id="responseText" runat="server"><asp:Label ID="msgResponse" runat="server" ForeColor="Red" /></div>
    <asp:HiddenField ID="hfd_action_button" runat="server" />
</form>
</body>
</html>
