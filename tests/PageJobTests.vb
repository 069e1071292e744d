' The page's jobs, each as a user does it in the browser.
Public Class PageJobTests

    ''' <summary>
    ''' Each test starts from the data Reset seeds; xUnit builds a new instance per test.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub OpenPage_ShowsLabelsDateAndInventories_ElseSendsToLogout()
        ' An empty query still carries the staff parameters that Page appends.
        Dim b As Browser = New Browser().Page("")
        Assert.Equal("Prefinish Document", b.Text("lt"))
        Assert.Equal("Create Document", b.Text("btnCreateDocument"))
        Assert.Equal("Inventory", b.Text("lblInventory"))
        Assert.Equal(Today.Day.ToString, b.Selected("RdoDocs_DdlDay"))
        Assert.Equal(Today.Year.ToString, b.Selected("RdoDocs_DdlYear"))
        ' The three inventories seeded by Reset fill the list.
        Assert.Equal({"1", "2", "3"}, b.Options("ddlInv"))

        ' Without StaffID the page ends at logout.aspx; Url holds the address after redirects.
        Assert.EndsWith("/logout.aspx", b.Open("Inventory/PrefinishDocument.aspx?LangID=2&StaffRoleID=1&InvenID=1").Url.AbsolutePath)
        ' A LangID that is not a number also sends the user to logout.
        Assert.EndsWith("/logout.aspx", b.Open("Inventory/PrefinishDocument.aspx?LangID=x&StaffID=1&StaffRoleID=1&InvenID=1").Url.AbsolutePath)
        ' A browser that never signed in ends there too.
        Assert.EndsWith("/logout.aspx", New Browser(False).Page("").Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub OpenPage_CancelsTheStaffsUnsavedDocument()
        ' Status 0 is shown as Working; opening the page is expected to turn it into 99.
        Dim id As Integer = SavedDocument(0)
        Call New Browser().Page("")
        Assert.Equal(99, Scalar("SELECT DocumentStatus FROM document WHERE DocumentID = @p0", id))
    End Sub

    <Fact>
    Public Sub CreateThenSaveHeader_GivesNumberedSavedDocument()
        ' Creating stores a status-0 document and moves the page to Action 1 with its id in the
        ' address.
        Dim b As Browser = New Browser().Page("").PostBack("btnCreateDocument")
        Assert.Equal("1", b.Query("Action"))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))
        Assert.Equal(0, Scalar("SELECT DocumentStatus FROM document WHERE DocumentID = @p0", b.Query("DocumentID")))
        ' April has 30 days, so day 31 of month 4 is refused.
        b.PostBack("btnSave", "RdoDocs_DdlDay", "31", "RdoDocs_DdlMonth", "4")
        Assert.Equal("The document date does not exist.", b.Text("msgResponse"))

        ' A second new document is saved with day 1, transfer to inventory 2, an invoice and a
        ' note; it becomes number 1 as the first document saved in shop 1.
        b.PostBack("btnCreateDocument").PostBack("btnSave", "ddlToInv", "2", "RdoDocs_DdlDay", "1", "txtInvoice", "INV-7", "txtNote", "for lunch")
        Assert.Equal("2", b.Query("Action"))
        Assert.Equal("Saved", b.Text("lbDocumentStatus"))
        Assert.Equal("1", b.Text("lbDocumentNumber"))
        Assert.Equal("2", b.Selected("ddlToInv"))
        Assert.Equal("1", b.Selected("RdoDocs_DdlDay"))
        Assert.Equal("INV-7", b.Text("txtInvoice"))
        Assert.Equal("for lunch", b.Text("txtNote").Trim())
        ' February never has a 30th, whatever the year, so the due date is refused.
        b.PostBack("btnSave", "RdoDues_DdlDay", "30", "RdoDues_DdlMonth", "2", "RdoDues_DdlYear", Today.Year.ToString)
        Assert.Equal("The due date does not exist.", b.Text("msgResponse"))
    End Sub

    <Fact>
    Public Sub AddLineByCode_ShowsMaterial_AddsLines_AndUpdatesAnExistingOne()
        Dim id As Integer = SavedDocument(1)
        ' An unknown code gives No Data and leaves the save button disabled.
        Dim b As Browser = New Browser().Document(id).PostBack("txtCode", "txtCode", "ZZ")
        Assert.Equal("No Data", b.Text("lbMaterialName"))
        Assert.Contains("disabled", b.Tag("btnSaveMaterial"))

        b.PostBack("txtCode", "txtCode", "P1")
        Assert.Equal("Tomato Sauce", b.Text("lbMaterialName"))
        ' Units 1 (Bottle) and 2 (Case) of Tomato Sauce, with unit 1 preselected.
        Assert.Equal({"1", "2"}, b.Options("ddlUnit"))
        Assert.Equal("1", b.Selected("ddlUnit"))
        ' 3 Cases of sauce, then 1 Tray of Dough as a second line.
        b.PostBack("btnSaveMaterial", "txtAmount", "3", "ddlUnit", "2")
        b.PostBack("txtCode", "txtCode", "P2").PostBack("btnSaveMaterial", "txtAmount", "1")
        Assert.Contains("Dough", b.Html)

        ' Entering P1 again loads its existing line, 3 in unit 2, shown with two decimals.
        b.PostBack("txtCode", "txtCode", "P1")
        Assert.Equal("3.00", b.Text("txtAmount"))
        Assert.Equal("2", b.Selected("ddlUnit"))
        b.PostBack("btnSaveMaterial", "txtAmount", "4")
        ' Saving 4 updates that line instead of adding one, so the document still has two lines.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM docdetail WHERE DocumentID = @p0", id))
        Assert.Equal(4D, CDec(Scalar("SELECT Amount FROM docdetail WHERE DocumentID = @p0 AND MaterialID = 10", id)))
    End Sub

    <Fact>
    Public Sub OrderAmounts_ShowTheColumn_AndFillTheStandardParInTheChosenUnit()
        ' Two statements in one Exec: order amounts are turned on for every document type and
        ' material 10 gets a standard par of 3000.
        Exec("UPDATE documenttype SET HasOrderAmountDocumentForPrefinish = 1; INSERT INTO prefinishstandardpar VALUES (1, 10, 3000)")
        Dim b As Browser = New Browser().Document(SavedDocument(1)).PostBack("txtCode", "txtCode", "P1")
        Assert.Contains("id=""thOrderPrefinishAmount""", b.Html)
        ' The par 3000 divided by the chosen Bottle's 500 gives 6, shown as 6.00.
        Assert.Equal("6.00", b.Text("txtOrderPrefinishAmount"))
    End Sub

    <Fact>
    Public Sub MaterialFromSearchWindow_IsShownInTheLine()
        ' The query imitates a return from the material search window, with selMaterial=1 and code
        ' P2 while the document holds a P1 line.
        Dim b As Browser = New Browser().Page("Action=2&selMaterial=1&MaterialCode=P2&DocumentID=" & SavedDocument(1, 10, 1) & "&DocumentShopID=1")
        Assert.Equal("Dough", b.Text("lbMaterialName"))
        Assert.Equal("P2", b.Text("txtCode"))
    End Sub

    <Fact>
    Public Sub EditLine_FromItsLink_ChangesThatLine()
        Dim id As Integer = SavedDocument(1, 10, 1, 11, 2)
        ' Lines are inserted in order, so the largest id is the Dough line; the test takes the ids
        ' as consecutive, second - 1 being the sauce line.
        Dim second As Integer = CInt(Scalar("SELECT MAX(DocDetailID) FROM docdetail"))
        Dim b As Browser = New Browser().Document(id)
        Assert.Contains("PrefinishDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & second & "&DocumentID=" & id, b.Html)
        b.Page("Action=3&ModeEdit=1&DocDetailID=" & second & "&DocumentID=" & id & "&DocumentShopID=1")
        Assert.Equal("P2", b.Text("txtCode"))
        Assert.Equal("2.00", b.Text("txtAmount"))
        b.PostBack("btnSaveMaterial", "txtAmount", "5")
        Assert.Equal(5D, CDec(Scalar("SELECT Amount FROM docdetail WHERE DocDetailID = @p0", second)))
        ' The other line keeps amount 1, so only the edited one changed.
        Assert.Equal(1D, CDec(Scalar("SELECT Amount FROM docdetail WHERE DocDetailID = @p0", second - 1)))
    End Sub

    <Fact>
    Public Sub DeleteCheckedLines_RemovesThem()
        Dim id As Integer = SavedDocument(1, 10, 1, 11, 2)
        Dim last As Integer = CInt(Scalar("SELECT MAX(DocDetailID) FROM docdetail"))
        ' PostBack never sends checkboxes, so the two ids go as one comma-joined chk value, the
        ' form in which two checked boxes of one name reach ASP.NET.
        Call New Browser().Document(id).PostBack("btnDelete", "chk", (last - 1) & "," & last)
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM docdetail WHERE DocumentID = @p0", id))
    End Sub

    <Fact>
    Public Sub Approve_MovesStock_IntoTheTransferToInventory()
        ' 2 Bottles of sauce; the document is then pointed at inventory 2.
        Dim id As Integer = SavedDocument(1, 10, 2)
        Exec("UPDATE document SET ToInventoryID = 2 WHERE DocumentID = @p0", id)
        Dim b As Browser = New Browser().Document(id).PostBack("btnAppove")
        Assert.Equal("Approved", b.Text("lbDocumentStatus"))
        Assert.Contains("Approve by: </span><span>Ann  Admin", b.Html)
        ' 1000 g of sauce takes 2000 g of Tomato, so 10000 becomes 8000 in inventory 1.
        Assert.Equal(8000D, Stock(1, 20))
        ' The sauce lands in inventory 2 and none stays in inventory 1.
        Assert.Equal(1000D, Stock(2, 10))
        Assert.Equal(0D, Stock(1, 10))
    End Sub

    <Fact>
    Public Sub Approve_WithoutLines_Alerts()
        Dim b As Browser = New Browser().Document(SavedDocument(1)).PostBack("btnAppove")
        Assert.Contains("alert('Add a material before approving this document.')", b.Html)
    End Sub

    <Fact>
    Public Sub Approve_WithTooLittleStock_OpensTheStockWindow_UnlessAllowed()
        ' 100 g of each raw material is left, far under the 2000 g of Tomato that 2 Bottles need.
        Exec("UPDATE materialstock SET SmallAmount = 100")
        Dim id As Integer = SavedDocument(1, 10, 2)
        Dim b As Browser = New Browser().Document(id).PostBack("btnAppove")
        ' The page opens the stock window for the document and leaves it saved at status 1.
        Assert.Contains("window.open('MaterialInSockForTransfer.aspx?Action=1&DocumentID=" & id & "&DocumentShopID=1", b.Html)
        Assert.Equal(1, Scalar("SELECT DocumentStatus FROM document WHERE DocumentID = @p0", id))

        ' Setting 2 lets approval go ahead with too little stock.
        Exec("UPDATE property SET AllowTranferWhenNoMaterialInStock = 2")
        b.Document(id).PostBack("btnAppove")
        Assert.Equal("Approved", b.Text("lbDocumentStatus"))
        ' 100 - 2000 leaves Tomato at -1900 in inventory 1.
        Assert.Equal(-1900D, Stock(1, 20))
    End Sub

    <Fact>
    Public Sub Approve_ADocumentDatedAfterToday_ShowsTheMessage()
        Dim id As Integer = SavedDocument(1, 10, 1)
        ' Moves the document date to tomorrow by the database server's clock.
        Exec("UPDATE document SET DocumentDate = CURDATE() + INTERVAL 1 DAY WHERE DocumentID = @p0", id)
        Dim b As Browser = New Browser().Document(id).PostBack("btnAppove")
        Assert.Equal("A document dated after today can not be approved.", b.Text("msgResponse"))
        Assert.Equal(1, Scalar("SELECT DocumentStatus FROM document WHERE DocumentID = @p0", id))
    End Sub

    <Fact>
    Public Sub Cancel_ASavedAndAnApprovedDocument_PutsTheStockBack()
        Dim b As Browser = New Browser().Document(SavedDocument(1, 10, 1)).PostBack("btnCancelDocment")
        Assert.Equal("Cancelled", b.Text("lbDocumentStatus"))
        Assert.Contains("Cancel by: </span><span>Ann  Admin", b.Html)

        Dim id As Integer = SavedDocument(1, 10, 2)
        ' Approving 2 Bottles takes 2000 g of Tomato and adds 1000 g of sauce; cancelling returns
        ' Tomato to 10000 and sauce to 0.
        b.Document(id).PostBack("btnAppove").PostBack("btnCancelDocment")
        Assert.Equal("Cancelled", b.Text("lbDocumentStatus"))
        Assert.Equal(10000D, Stock(1, 20))
        Assert.Equal(0D, Stock(1, 10))
    End Sub

    <Fact>
    Public Sub Template_ShowsItsButton_AndGivesANewDocumentWithItsLines()
        ' With no template in the data the button is hidden.
        Assert.Contains("display:none", New Browser().Page("").Tag("btnCreateDocumentFromTemplate"))
        Dim template As Integer = SavedDocument(1, 11, 4)
        Exec("UPDATE document SET IsTemplate = 1 WHERE DocumentID = @p0", template)
        Dim b As Browser = New Browser().Page("")
        Assert.DoesNotContain("display:none", b.Tag("btnCreateDocumentFromTemplate"))

        ' Action 4 opens from the template: the page comes back at Action 2 with a new document
        ' id, in Working status, carrying the template's Dough line.
        b.Document(template, 4)
        Assert.Equal("2", b.Query("Action"))
        Assert.NotEqual(template.ToString, b.Query("DocumentID"))
        Assert.Equal("Working", b.Text("lbDocumentStatus"))
        Assert.Contains("Dough", b.Html)
    End Sub

    <Fact>
    Public Sub OpenDocument_ShowsItAndItsStaff_OrTheModulesMessage()
        Dim id As Integer = SavedDocument(1, 10, 1)
        ' Staff 2 as updater shows as Bob Clerk next to creator Ann Admin.
        Exec("UPDATE document SET UpdateStaffID = 2 WHERE DocumentID = @p0", id)
        Dim b As Browser = New Browser().Document(id, 1)
        Assert.Contains("Tomato Sauce", b.Html)
        Assert.Contains("Created by: </span><span>Ann  Admin", b.Html)
        Assert.Contains("Updated by: </span><span>Bob  Clerk", b.Html)
        ' There is no document 999, so the module's message is shown.
        Assert.Equal("The document was not found.", b.Document(999).Text("msgResponse"))
    End Sub

    <Fact>
    Public Sub ChangeInventory_RefillsTheTransferToList()
        Dim b As Browser = New Browser().Page("").PostBack("btnCreateDocument").PostBack("ddlInv", "ddlInv", "2")
        ' With inventory 2 chosen, the transfer-to list keeps 0 for no transfer and the other
        ' inventories 1 and 3.
        Assert.Equal({"0", "1", "3"}, b.Options("ddlToInv"))
        Assert.Contains(">No transfer to another inventory</option>", b.Html)
    End Sub

    <Fact>
    Public Sub WindowButtons_OpenTheProgramsOtherWindowsWithTheDocument()
        Dim id As Integer = SavedDocument(1, 10, 1)
        Dim b As New Browser()
        For Each click As String() In {({"btnSeachDocument", "SearchDocumentPrefinish.aspx?RequestFormID=PrefinishDocument&DocumentID="}),
                ({"btnSearchRequestDocument", "SearchDocumentPrefinish.aspx?Action=4&RequestFormID=PrefinishDocument&DocumentID="}),
                ({"btnCreateDocumentFromTemplate", "SearchDocumentTemplate.aspx?Action=5&RequestFormID=PrefinishDocument&DocumentID="}),
                ({"btnSearchMaterial", "SearchMaterials.aspx?Action=2&RequestFormID=PrefinishDocument&DocumentID="}),
                ({"btnPrint", "Report/CRReportTransferDocument.aspx?viewRPT=1&DocumentID="}),
                ({"btnSummaryPrefinishMaterial", "SummaryPrefinishDocument.aspx?Load=4&DocumentID="}),
                ({"cmdEditMultipleDocDetail", "DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=PrefinishDocument&DocumentID="})}
            ' Each click reloads the document first, then expects a window.open of that button's
            ' address with the document id and DocumentShopID=1.
            Assert.Contains("window.open('" & click(1) & id & "&DocumentShopID=1", b.Document(id).PostBack(click(0)).Html)
        Next
    End Sub

    <Fact>
    Public Sub Buttons_FollowTheStaffsPermissions()
        Dim id As Integer = SavedDocument(1, 10, 1)
        Dim b As Browser = New Browser().Document(id)
        Assert.DoesNotContain("disabled", b.Tag("btnAppove"))
        Assert.DoesNotContain("disabled", b.Tag("btnCancelDocment"))
        Assert.DoesNotContain("display:none", b.Tag("cmdEditMultipleDocDetail"))
        Assert.DoesNotContain("disabled", b.Page("").Tag("btnCreateDocument"))

        ' Staff 2 belongs to role 2, whose permissions are all 0 in Reset, so the same buttons
        ' turn disabled or hidden even though StaffRoleID stays 1 in the address.
        b.Page("Action=2&DocumentID=" & id & "&DocumentShopID=1", 2)
        Assert.Contains("disabled", b.Tag("btnAppove"))
        Assert.Contains("disabled", b.Tag("btnCancelDocment"))
        Assert.Contains("display:none", b.Tag("cmdEditMultipleDocDetail"))
        Assert.Contains("disabled", b.Page("", 2).Tag("btnCreateDocument"))
    End Sub
End Class
