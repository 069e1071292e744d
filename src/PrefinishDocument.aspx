<%@ Page Inherits="Inventory_PrefinishDocument" %>
<%@ Register Src="UserControl/Menu.ascx" TagName="Menu" TagPrefix="uc" %>
<%@ Register Src="UserControl/Footer.ascx" TagName="Footer" TagPrefix="uc" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Prefinish Document</title></head>
<body>
<form id="form1" runat="server">
  <uc:Menu ID="menu" runat="server" />
  <h2><asp:Label ID="lt" runat="server" /></h2>
  <div>
    <button id="btnCreateDocument" runat="server" type="button"></button>
    <button id="btnCreateDocumentFromTemplate" runat="server" type="button"></button>
    <button id="btnSeachDocument" runat="server" type="button">Search Document</button>
    <button id="btnSearchRequestDocument" runat="server" type="button">Search Request Document</button>
    <button id="btnSave" runat="server" type="button"></button>
    <button id="btnAppove" runat="server" type="button"></button>
    <button id="btnCancelDocment" runat="server" type="button"></button>
    <button id="btnPreview" runat="server" type="button" visible="false">Preview</button>
    <button id="btnPrint" runat="server" type="button"></button>
    <button id="btnSummaryPrefinishMaterial" runat="server" type="button"></button>
    <button id="btnSetPrefinishPAR" runat="server" type="button"></button>
  </div>
  <div id="responseText" runat="server"><asp:Label ID="msgResponse" runat="server" ForeColor="Red" /></div>
  <asp:HiddenField ID="hdfDocumentID" runat="server" />
  <asp:HiddenField ID="hdfDocumentShopID" runat="server" />
  <asp:HiddenField ID="hdfIndexList" runat="server" />
  <table>
    <tr>
      <td colspan="2"><asp:Label ID="lbDocumentName" runat="server" /></td>
      <td><asp:Label ID="lb1" runat="server" />: <asp:Label ID="lbDocumentStatus" runat="server" /></td>
      <td><asp:Label ID="lb2" runat="server" />: <asp:Label ID="lbDocumentNumber" runat="server" /></td>
    </tr>
    <tr>
      <td><asp:Label ID="lblInventory" runat="server" /></td>
      <td><asp:DropDownList ID="ddlInv" runat="server" AutoPostBack="true" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlInv" ErrorMessage="*" /></td>
      <td><asp:Label ID="lblInvoiceRef" runat="server" /></td>
      <td><asp:TextBox ID="txtInvoice" runat="server" /></td>
    </tr>
    <tr id="trTransferToInv" runat="server">
      <td><asp:Label ID="lblTransferToInv" runat="server" /></td>
      <td colspan="3"><asp:DropDownList ID="ddlToInv" runat="server" /></td>
    </tr>
    <tr>
      <td><asp:Label ID="lblDocumentDate" runat="server" /></td>
      <td><asp:DropDownList ID="RdoDocs_DdlDay" runat="server" /><asp:DropDownList ID="RdoDocs_DdlMonth" runat="server" /><asp:DropDownList ID="RdoDocs_DdlYear" runat="server" /></td>
      <td><asp:Label ID="lb8" runat="server" /></td>
      <td><asp:DropDownList ID="RdoDues_DdlDay" runat="server" /><asp:DropDownList ID="RdoDues_DdlMonth" runat="server" /><asp:DropDownList ID="RdoDues_DdlYear" runat="server" /></td>
    </tr>
    <tr>
      <td><asp:Label ID="lblRemark" runat="server" /></td>
      <td colspan="3"><asp:TextBox ID="txtNote" runat="server" TextMode="MultiLine" /></td>
    </tr>
  </table>
  <button id="cmdEditMultipleDocDetail" runat="server" type="button"></button>
  <table>
    <thead>
      <tr>
        <th>#</th>
        <th><span id="chk" runat="server"></span></th>
        <th><asp:Label ID="lblMaterialCode" runat="server" /></th>
        <th><asp:Label ID="lblMaterialName" runat="server" /></th>
        <th id="thOrderPrefinishAmount" runat="server"><asp:Label ID="lblOrderPrefinishAmount" runat="server" /></th>
        <th><asp:Label ID="lblAmount" runat="server" /></th>
        <th><asp:Label ID="lblUnit" runat="server" /></th>
        <th></th>
      </tr>
    </thead>
    <tbody>
      <asp:Label ID="tr1" runat="server" />
      <tr id="trEdit" runat="server">
        <td colspan="2"><button id="btnDelete" runat="server" type="button"></button></td>
        <td><asp:TextBox ID="txtCode" runat="server" AutoPostBack="true" /><button id="btnSearchMaterial" runat="server" type="button">...</button></td>
        <td><asp:Label ID="lbMaterialName" runat="server" /></td>
        <td id="tdOrderPrefinishAmount" runat="server"><asp:TextBox ID="txtOrderPrefinishAmount" runat="server" /></td>
        <td><asp:TextBox ID="txtAmount" runat="server" /></td>
        <td><asp:DropDownList ID="ddlUnit" runat="server" /></td>
        <td><button id="btnSaveMaterial" runat="server" type="button"></button><button id="btnCancelMaterial" runat="server" type="button"></button>
          <asp:HiddenField ID="hdfMaterialID" runat="server" /><asp:HiddenField ID="hdfMaterialUnitID" runat="server" /><asp:HiddenField ID="hdfDocDetailID" runat="server" /></td>
      </tr>
      <asp:Label ID="tr2" runat="server" />
    </tbody>
    <asp:Label ID="ft" runat="server" />
  </table>
  <uc:Footer ID="Footer1" runat="server" />
</form>
</body>
</html>
