Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl.CDBUtil
Imports pRoMiSeLanguage.pRoMiSeLanguage
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Drawing
Imports POSMySQL.POSControl
Imports POSInventoryPOROModule
Imports POSInventoryPOROModule.POSInventoryPOROModule
Imports POSInventoryPOROModule.PrefinishDocument_Data
Imports POSInventoryPOROModule.DocumentType_Data
Imports POSInventoryPOROModule.DocumentStatus_Data
Imports POSInventoryPOROModule.DocumentTypeProperty_Data

Imports pRoMiSeLanguage
Imports ClsWebInventory
Imports ClsWebInventory.Shops

''' <summary>
''' ASP.NET page that edits one prefinish document per request. On the first GET, Page_Load reads
''' staff and language from the query string, builds the form and picks the document from Action,
''' DocumentID and DocumentShopID. On a postback, Page_Load only rebuilds labels and header buttons,
''' so every button handler reloads the document through LoadNewDocument before changing it.
''' Handlers then redirect back with Action=2, so the next GET shows the stored result.
''' </summary>
Public Class Inventory_PrefinishDocument
    Inherits System.Web.UI.Page

    Protected WithEvents menu As Global.UserControl_Menu
    Protected WithEvents lt As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnCreateDocument As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCreateDocumentFromTemplate As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSummaryPrefinishMaterial As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSearchRequestDocument As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSeachDocument As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSave As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnAppove As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCancelDocment As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnPreview As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnPrint As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSetPrefinishPAR As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents hdfDocumentID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfDocumentShopID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfIndexList As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lbDocumentName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbDocumentStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lb2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbDocumentNumber As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblInventory As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlInv As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lblInvoiceRef As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtInvoice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblTransferToInv As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ddlToInv As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents trTransferToInv As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblDocumentDate As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RdoDocs_DdlDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDocs_DdlMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDocs_DdlYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lb8 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblRemark As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RdoDues_DdlDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDues_DdlMonth As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDues_DdlYear As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtNote As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdEditMultipleDocDetail As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents chk As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMaterialCode As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMaterialName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblOrderPrefinishAmount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents thOrderPrefinishAmount As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblAmount As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblUnit As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tr1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnDelete As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCancelMaterial As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents txtCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchMaterial As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents lbMaterialName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtOrderPrefinishAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tdOrderPrefinishAmount As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents txtAmount As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlUnit As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSaveMaterial As Global.System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents hdfMaterialID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfMaterialUnitID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfDocDetailID As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents trEdit As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tr2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents ft As Global.System.Web.UI.WebControls.Label
    Protected WithEvents responseText As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents msgResponse As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Footer1 As Global.UserControl_Footer
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' The database helper and the connection it opens in Page_Load. The same connection is handed
    ''' to objInv and to the Shops and Staffs calls, and Page_Unload closes it.
    ''' </summary>
    Dim objDB As New POSMySQL.POSControl.CDBUtil
    Dim objCnn As New MySql.Data.MySqlClient.MySqlConnection
    ''' <summary>
    ''' Holds the document for the current request only. Page_Load creates it empty, and
    ''' LoadNewDocument, CreateNewDocument or CheckForWorkingDocument fill it. Nothing keeps it
    ''' between postbacks, so each handler must reload it before using it.
    ''' </summary>
    Dim docData As POSInventoryPOROModule.PrefinishDocument_Data
    ''' <summary>
    ''' Set by InitialDocumentFormFromDocumentTypeProperty from DocumentTypeID, and read there to
    ''' hide the plain create button when new documents may only come from a template.
    ''' </summary>
    Dim docTypeProperty As POSInventoryPOROModule.DocumentTypeProperty_Data
    Dim xUtilsFunc As New UtilityFunction
    Dim formatObject As New POSMySQL.POSControl.FormatClass

    ''' <summary>
    ''' Formatted with MaterialQtyFormat to show zero quantities in the line editor when a typed or
    ''' picked material code finds no match.
    ''' </summary>
    Dim Zero As Decimal = 0

    Dim objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Starts invariant, but Page_Load replaces it with en-US right after FormatParam. From then on
    ''' every quantity written to the table and the line editor is formatted in that culture.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' The inventory the page works in, taken from the InvenID query parameter. A value of 1 sets
    ''' headHQOrBranch to 0 and any other value sets it to 1, and that flag is added to pms_url.
    ''' </summary>
    Dim InvId As Integer = 1
    Dim toInvID As Integer = 0

    ''' <summary>
    ''' These defaults are replaced in Page_Load from LangID, StaffID and StaffRoleID. A missing or
    ''' non-numeric value redirects to logout instead, so later code always runs with query-supplied
    ''' values.
    ''' </summary>
    Dim langID As Integer = 2
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    ''' <summary>
    ''' The year range passed to DropDownListDate.Year for both the document-date and due-date year
    ''' lists. Page_Init reads it from app settings, and each bound defaults to 5.
    ''' </summary>
    Dim startYearInCombo, endYearInCombo As Integer

    ''' <summary>
    ''' SetLanguage overwrites this once per section. When it finishes the list holds section 5,
    ''' which is the list ToShopInfo searches for its first item text.
    ''' </summary>
    Private ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' A query-string suffix carrying language, staff, role, both document type IDs, inventory and
    ''' headHQOrBranch. It is appended to every redirect, row link and popup URL so the next request
    ''' passes Page_Load's identity checks.
    ''' </summary>
    Dim pms_url As String = ""

    ''' <summary>
    ''' Confirm and alert texts loaded by SetLanguage. DisableButton builds the save, approve,
    ''' cancel and delete prompts from the first four, and btnAppove_ServerClick shows
    ''' msgCheckMaterial when a document has no lines. They stay empty if loading the language list
    ''' fails.
    ''' </summary>
    Private msgSave As String = ""
    Private msgApprove As String = ""
    Private msgCancel As String = ""
    Private msgDelete As String = ""
    Private msgCheckMaterial As String = ""

    ''' <summary>
    ''' The document type this page handles. It is used for the template and property checks, the
    ''' inventory lists and the working-document lookup in CheckForWorkingDocument.
    ''' </summary>
    Private DocumentTypeID As Integer = 12
    Private RequestDocumentTypeID As Integer = 17

    Private headHQOrBranch As Integer = 0
    ''' <summary>
    ''' Page_Load, btnCreateDocumentFromTemplate_ServerClick and btnSearchMaterial_ServerClick each
    ''' return early when this is False, before any document is loaded or any popup is opened.
    ''' </summary>
    Private checkConHQ As Boolean = True
    Private IPServer As String = ""
    Private DBName As String = ""

    ''' <summary>
    ''' Filled in Page_Load from Shops.GetPropertyValue. Only HasPrefinishFeature = 2 shows the
    ''' transfer-to-inventory row, and that row's visibility then controls whether a destination
    ''' inventory is listed and saved.
    ''' </summary>
    Private ReceiveSetting As New PropertyValue_Data

    ''' <summary>
    ''' Tells ShowReport which control to focus after it fills the line editor. Its focus choice
    ''' handles Amount, Unit and Initail; Code and Price leave focus wherever earlier code, such as
    ''' UnitName, put it.
    ''' </summary>
    Enum FocusControl
        Initail = -1

        Code = 0
        [Amount] = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Runs before Page_Load, so the year range exists when the year dropdowns are filled.
    ''' IsNumeric is False for a missing key, so an absent or non-numeric setting falls back to 5.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'get period from webconfig
        If (IsNumeric(System.Configuration.ConfigurationManager.AppSettings("StartYearInCombo"))) Then
            startYearInCombo = CInt(System.Configuration.ConfigurationManager.AppSettings("StartYearInCombo"))
        Else
            startYearInCombo = 5
        End If
        If (IsNumeric(System.Configuration.ConfigurationManager.AppSettings("EndYearInCombo"))) Then
            endYearInCombo = CInt(System.Configuration.ConfigurationManager.AppSettings("EndYearInCombo"))
        Else
            endYearInCombo = 5
        End If
    End Sub

    ''' <summary>
    ''' Unauthenticated users go to logout. Otherwise this connects, reads identity and inventory
    ''' from the query, sets texts and header buttons on every request, and on the first GET also
    ''' fills the dropdowns and loads the document chosen by Action.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If User.Identity.IsAuthenticated Then

            Documents.ClickOnceButton(Me.Page, Me.btnSaveMaterial)


            Dim respone As String

            ' Opens the connection that every later call in this request shares; Page_Unload
            ' closes it.
            objCnn = objDB.EstablishConnection

            ' Each of the three identity parameters must be present and numeric. Response.Redirect
            ' ends the request by default, so nothing below runs without them.
            If Request.QueryString("LangID") Is Nothing = False And IsNumeric(Request.QueryString("LangID")) Then
                langID = CInt(Request.QueryString("LangID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Request.QueryString("StaffID") Is Nothing = False And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Request.QueryString("StaffRoleID") Is Nothing = False And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            Else
                Response.Redirect("../logout.aspx")
            End If


            ' Built before any document is loaded so that the row links written by ShowReport
            ' already carry it. headHQOrBranch is appended once InvenID has been checked.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&DocumentTypeID=" & DocumentTypeID & "&RequestDocumentTypeID=" & RequestDocumentTypeID & "&InvenID=" & Request.QueryString("InvenID")


            respone = ""
            Dim xShops As New List(Of ClsWebInventory.Shop_Data)
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, xShops, respone)

            InvId = CInt(Request.QueryString("InvenID"))

            ' The string InvenID is compared with the number 1 through VB's implicit conversion.
            ' The outcome only sets the headHQOrBranch flag.
            If Request.QueryString("InvenID") = 1 Then
                headHQOrBranch = 0
            Else
                headHQOrBranch = 1
            End If

            ' Must be read before InitialDocumentFormFromDocumentTypeProperty, which tests its
            ' HasPrefinishFeature to show or hide the transfer row.
            ReceiveSetting = ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn)
            pms_url = pms_url & "&headHQOrBranch=" & headHQOrBranch

            docData = New POSInventoryPOROModule.PrefinishDocument_Data
            ' objInv is bound to this request's connection, staff, inventory and language. Nearly
            ' every document operation below goes through it, so it must exist before
            ' InitialDocumentFormFromDocumentTypeProperty and any load.
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)

            ' Sets label texts and the confirm messages. It has to run before DisableButton, which
            ' copies those messages into the button prompts, and before ToShopInfo, which reads
            ' ListLangData.
            SetLanguage()
            xUtilsFunc.FormatParam(formatObject, langID, objCnn)
            InvC = New CultureInfo("en-US")

            ' Runs on postbacks as well as on first load, so header button visibility always
            ' follows the current document type properties and settings.
            InitialDocumentFormFromDocumentTypeProperty()
            If Me.Page.IsPostBack = False Then
                ' First load only. The document-date lists hold every entry and start on today.
                ' The due-date lists start at -1, which needs DropDownListDate to supply a -1
                ' entry, because setting SelectedValue to a value that is not listed throws.
                ShowYear(0)
                Me.RdoDocs_DdlYear.SelectedValue = Now.Year

                ' ShowDueDay also fills ddlInv, but the ShopInfo call a few lines below clears and
                ' refills that list for DocumentTypeID.
                ShowDueYear()
                Me.RdoDues_DdlYear.SelectedValue = -1

                ShowMonth(0)
                Me.RdoDocs_DdlMonth.SelectedValue = Now.Month

                ShowDueMonth()
                Me.RdoDues_DdlMonth.SelectedValue = -1

                ShowDay(0)
                Me.RdoDocs_DdlDay.SelectedValue = Now.Day

                ShowDueDay()
                Me.RdoDues_DdlDay.SelectedValue = -1

                ' Both branches end with ddlInv listing what this staff role may use for
                ' DocumentTypeID, with InvId selected.
                If InvId = 1 Then
                    ShopInfo(0)
                Else
                    ShopInfo(InvId)
                End If
                Me.ddlInv.SelectedValue = InvId


                ' With Action=2 the destination list is built from the inventory whose ID is the
                ' DocumentShopID query value; in every other case it is built from InvId.
                If Request.QueryString("Action") Is Nothing = False Then
                    If Request.QueryString("Action") = 2 Then
                        ToShopInfo(0, CInt(Request.QueryString("DocumentShopID")))
                    Else
                        ToShopInfo(0, InvId)
                    End If
                Else
                    ToShopInfo(0, InvId)
                End If


                If checkConHQ = False Then
                    Exit Sub
                End If

                ' Action picks how the document is found. 1 loads by ID when the ID is positive; 2
                ' loads after a create or a search; 3 loads one line for editing; 4 copies a
                ' template and redirects to Action=2. Any failure, or no Action at all, falls back
                ' to CheckForWorkingDocument, which shows the staff's open document or an empty
                ' page.
                If Request.QueryString("Action") Is Nothing = False Then 'have QueryString of Document
                    If IsNumeric(Request.QueryString("Action")) Then

                        If Request.QueryString("Action") = 1 Then 'load document (create by anyone)

                            If Request.QueryString("DocumentID") > 0 Then
                                ' The Old IDs from the query are handed to LoadNewDocument as the
                                ' old shop and document IDs.
                                If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), respone) = True Then
                                    DisableButton(docData)
                                    ShowReport(docData, FocusControl.Initail)
                                Else
                                    CheckForWorkingDocument(staffID, respone, docData)
                                End If
                            Else
                                CheckForWorkingDocument(staffID, respone, docData)
                            End If


                        ElseIf Request.QueryString("Action") = 2 Then ' come from input data search or create new
                            'create new
                            'Initail working document
                            If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), respone) = True Then
                                DisableButton(docData)
                                ShowReport(docData, FocusControl.Initail)

                                ' Without ModeEdit the cursor goes to the material code box, ready
                                ' for the next line to be typed.
                                If (Not Request.QueryString("ModeEdit") Is Nothing) Then
                                Else
                                    Me.txtCode.Focus()
                                End If

                            Else
                                Me.msgResponse.Text = respone
                                CheckForWorkingDocument(staffID, respone, docData)
                            End If
                        ElseIf Request.QueryString("Action") = 3 Then ' click from detail document
                            ' An Action=3 request without ModeEdit loads and shows nothing in this
                            ' branch.
                            If Request.QueryString("ModeEdit") Is Nothing = False Then
                                If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), 0, 0, respone) = True Then
                                    DisableButton(docData)
                                    ShowReport(docData, FocusControl.Initail)
                                Else
                                    Me.msgResponse.Text = respone
                                    CheckForWorkingDocument(staffID, respone, docData)
                                End If
                            End If
                        ElseIf Request.QueryString("Action") = 4 Then ' create document from template

                            'Initail working document
                            If CreateNewDocument(Request.QueryString("DocumentID"), Request.QueryString("DocumentShopID"), Request.QueryString("DocumentStatus"), Request.QueryString("RefDocumentShopID"), respone) = True Then
                                'Initail working document
                                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                            Else
                                ' On success the line above redirects to Action=2 with the new
                                ' IDs, so the copy opens as a working document. On failure the
                                ' message is shown and the working-document fallback runs.
                                Me.msgResponse.Text = respone
                                CheckForWorkingDocument(staffID, respone, docData)
                            End If
                        End If

                    End If
                Else
                    CheckForWorkingDocument(staffID, respone, docData)
                End If
            End If

            ' Replaces the title set by SetLanguage when RequestDocumentTypeID is 1002.
            If RequestDocumentTypeID = 1002 Then
                lt.Text = "Prefinish Document"
            End If

        Else
            Response.Redirect("../logout.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides header buttons and optional rows from the document type properties and from
    ''' ReceiveSetting. It needs objInv and ReceiveSetting, so Page_Load calls it only after both
    ''' are set.
    ''' </summary>
    Private Sub InitialDocumentFormFromDocumentTypeProperty()
        ' set button
        If objInv.HasTemplateForThisDocumentType(DocumentTypeID) = False Then
            btnCreateDocumentFromTemplate.Style.Add("display", "none")
        End If
        docTypeProperty = objInv.GetDocumentTypePropertyData(DocumentTypeID)
        If docTypeProperty.NewDocumentOnlyFromTemplate Then
            btnCreateDocument.Style.Add("display", "none")
        End If


        If objInv.CanEditMultipleDocDetail = False Then
            cmdEditMultipleDocDetail.Style.Add("display", "none")
        End If

        ' The Visible flag of this row is read again by ShowReport, SaveDocument and
        ' ddlInv_SelectedIndexChanged. While it is hidden no destination list is rebuilt and the
        ' saved destination inventory is 0.
        If ReceiveSetting.HasPrefinishFeature = 2 Then
            trTransferToInv.Visible = True
        Else
            trTransferToInv.Visible = False
        End If

        ' The PAR button appears only for document types with order amounts, the same feature that
        ' makes UnitName fill the order amount from the standard PAR.
        If docTypeProperty.HasOrderAmountDocumentForPrefinish Then
            btnSetPrefinishPAR.Visible = True
        Else
            btnSetPrefinishPAR.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Loads texts from Resources\Language02.xml section by section: 1 for buttons, 2 for header
    ''' labels, 3 for line columns and 5 for messages. Texts are assigned by list position, so each
    ''' index must match the file's order within its section; GetLangText calls also take a default
    ''' text. Any exception is swallowed, which leaves the remaining labels and messages as they
    ''' were.
    ''' </summary>
    Sub SetLanguage()
        Try

            Dim index As Integer = 0
            Dim langFile, langFolder As String
            langFile = "Language02.xml"
            langFolder = Request.PhysicalApplicationPath
            langFolder = langFolder & "\Resources\"
            langFolder = langFolder & langFile
            ListLangData = ListLangInfo(10004, 1, -1, langID, langFolder)

            btnCreateDocument.InnerText = ListLangData(0).Lang
            btnCreateDocumentFromTemplate.InnerText = ListLangData(10).Lang
            btnSeachDocument.InnerText = ListLangData(1).Lang
            btnSave.InnerText = ListLangData(2).Lang
            btnAppove.InnerText = ListLangData(3).Lang
            btnCancelDocment.InnerText = ListLangData(4).Lang
            btnPrint.InnerText = ListLangData(5).Lang
            btnSaveMaterial.InnerText = ListLangData(6).Lang
            btnCancelMaterial.InnerText = ListLangData(7).Lang
            btnDelete.InnerText = ListLangData(8).Lang
            btnSummaryPrefinishMaterial.InnerText = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 11, "แสดงวัตถุดิบที่ใช้ไป")

            cmdEditMultipleDocDetail.InnerText = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 12, "Edit Multiple Detail")
            ' This caption is not looked up and stays the same for every language.
            btnSetPrefinishPAR.InnerText = "Set Prefinsh PAR"
            ListLangData = ListLangInfo(10004, 2, -1, langID, langFolder)

            lb1.Text = ListLangData(0).Lang
            lb2.Text = ListLangData(1).Lang
            lblInventory.Text = ListLangData(2).Lang
            lblTransferToInv.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 14, "Transfer To Inventory")
            lblDocumentDate.Text = ListLangData(4).Lang
            lblInvoiceRef.Text = ListLangData(5).Lang
            lblRemark.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            lt.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 13, "Prefinish Document")
            ' The header title is set here, but Page_Load may replace it afterwards.
            ListLangData = ListLangInfo(10004, 3, -1, langID, langFolder)

            lblMaterialCode.Text = ListLangData(0).Lang
            lblMaterialName.Text = ListLangData(1).Lang
            lblAmount.Text = ListLangData(2).Lang
            lblUnit.Text = ListLangData(3).Lang
            lblOrderPrefinishAmount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 15, "Order Amount")
            ListLangData = ListLangInfo(10004, 5, -1, langID, langFolder)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang

            ' Index 4 of section 5 is not assigned to any field here.
            msgCheckMaterial = ListLangData(5).Lang
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the whole form from a loaded document: status text, header inputs, the line table, a
    ''' footer with staff names and the line editor. Rows before the line being edited go to tr1 and
    ''' rows after it go to tr2. The edited line's values go into the edit controls instead of the
    ''' table; when no line is being edited, every row ends up in tr1.
    ''' </summary>
    Sub ShowReport(ByVal objDocData As POSInventoryPOROModule.PrefinishDocument_Data, ByVal actionBy As FocusControl)
        Dim noColumn As Integer = 0
        Dim lastRowClass As Integer = 0

        Dim checkIsEditDocDetail As Boolean = False
        Dim sb As System.Text.StringBuilder
        Dim sbdat As System.Text.StringBuilder
        Dim sbft As System.Text.StringBuilder
        Dim strBrush As String = ""
        Dim editDocDetailID As Integer = 0
        Dim row As Integer
        Dim respone As String = ""

        Dim materialCode As String = ""
        Dim unitID As Integer = 0
        Dim amount As Decimal = 0
        Dim orderPrefinishAmount As Decimal = 0
        Dim materialName As String = ""


        '--- Set document status ---------------------------------------------------------------
        If objDocData.PrefinishDocument.DocumentStatus = -1 Then
            lbDocumentStatus.Text = "-"
        Else
            Dim lst As List(Of ListItem_Data)
            lst = Documents.Status(langID)
            If lst.Count > 0 Then
                For row = 0 To lst.Count - 1

                    If lst(row).Value = objDocData.PrefinishDocument.DocumentStatus Then
                        lbDocumentStatus.Text = lst(row).Text
                        Exit For
                    End If

                Next
            End If
        End If

        ' For any status above 0 the date lists are rebuilt to hold only the document's own year,
        ' month and day, so the date cannot be changed from the form. Status 0 and -1 keep the
        ' full lists.
        If objDocData.PrefinishDocument.DocumentStatus > 0 Then
            ShopInfo(objDocData.PrefinishDocument.DocumentShopID)
            ShowYear(objDocData.PrefinishDocument.DocumentDate.Year)
            ShowMonth(objDocData.PrefinishDocument.DocumentDate.Month)
            ShowDay(objDocData.PrefinishDocument.DocumentDate.Day)
        End If
        ' Selection happens only when the inventory list has entries, and DocumentInventoryID must
        ' be one of them.
        If Me.ddlInv.Items.Count > 0 Then
            ddlInv.SelectedValue = objDocData.PrefinishDocument.DocumentInventoryID

        End If
        ' The destination list is rebuilt from the document's own inventory before the stored
        ' destination is selected. A stored 0 selects the no-transfer entry that ToShopInfo always
        ' puts first.
        If Me.trTransferToInv.Visible Then
            ToShopInfo(objDocData.PrefinishDocument.DocumentToInventoryID, objDocData.PrefinishDocument.DocumentInventoryID)
            If Me.ddlToInv.Items.Count > 0 Then
                ddlToInv.SelectedValue = objDocData.PrefinishDocument.DocumentToInventoryID
            End If
        End If

        Me.lbDocumentName.Text = objDocData.PrefinishDocument.DocumentTypeName
        Me.lbDocumentNumber.Text = objDocData.PrefinishDocument.DocumentNumber
        ' Comparing a Date with Nothing tests for the default Date value, so an unset document
        ' date shows today.
        If objDocData.PrefinishDocument.DocumentDate = Nothing Then
            Me.RdoDocs_DdlDay.SelectedValue = Now.Day
            Me.RdoDocs_DdlMonth.SelectedValue = Now.Month
            Me.RdoDocs_DdlYear.SelectedValue = Now.Year
        Else
            Me.RdoDocs_DdlDay.SelectedValue = objDocData.PrefinishDocument.DocumentDate.Day
            Me.RdoDocs_DdlMonth.SelectedValue = objDocData.PrefinishDocument.DocumentDate.Month
            Me.RdoDocs_DdlYear.SelectedValue = objDocData.PrefinishDocument.DocumentDate.Year
        End If

        Me.txtInvoice.Text = objDocData.PrefinishDocument.DocumentRefNumber
        Me.txtNote.Text = objDocData.PrefinishDocument.DocumentNote

        ' An unset due date selects -1 in all three lists, which SaveDocument reads back as no due
        ' date.
        If objDocData.PrefinishDocument.DueDate = Nothing Then
            Me.RdoDues_DdlDay.SelectedValue = -1
            Me.RdoDues_DdlMonth.SelectedValue = -1
            Me.RdoDues_DdlYear.SelectedValue = -1
        Else
            Me.RdoDues_DdlDay.SelectedValue = objDocData.PrefinishDocument.DueDate.Day
            Me.RdoDues_DdlMonth.SelectedValue = objDocData.PrefinishDocument.DueDate.Month
            Me.RdoDues_DdlYear.SelectedValue = objDocData.PrefinishDocument.DueDate.Year
        End If


        ' Action 3 means one line is open for editing, so delete is hidden and cancel-edit is
        ' shown. Action 2 and any other non-empty Action show add and delete. Without Action the
        ' buttons keep their markup state.
        If Request.QueryString("Action") Is Nothing = False Then
            If Request.QueryString("Action") = 2 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            ElseIf Request.QueryString("Action") = 3 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = False
                btnCancelMaterial.Visible = True
            Else
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            End If
        End If

        ' The order amount column and input appear only when the document carries order amounts.
        ' btnSaveMaterial_ServerClick tests txtOrderPrefinishAmount.Visible to decide whether to
        ' read that input.
        If objDocData.HasOrderAmountPrefinishDocument Then
            thOrderPrefinishAmount.Visible = True
            tdOrderPrefinishAmount.Visible = True
            txtOrderPrefinishAmount.Visible = True
        Else
            thOrderPrefinishAmount.Visible = False
            tdOrderPrefinishAmount.Visible = False
            txtOrderPrefinishAmount.Visible = False
        End If
        ' The header checkbox has no name attribute, so only the row checkboxes named chk post
        ' their DocDetailID values to btnDelete_ServerClick.
        chk.InnerHtml = " <input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11"">"

        sb = New System.Text.StringBuilder
        sbdat = New System.Text.StringBuilder
        sbft = New System.Text.StringBuilder

        ' Delete is disabled when there are no lines to select.
        If objDocData.PrefinishDocument.DocDetailList.Count > 0 Then
            btnDelete.Disabled = False
        Else
            btnDelete.Disabled = True
        End If

        If objDocData.PrefinishDocument.DocDetailList.Count > 0 Then
            ' Decides which DocDetailID goes into the line editor. On first render with a material
            ' picked in the search popup (selMaterial), -1 is used, so the later branch fills the
            ' editor from that MaterialCode. Otherwise ModeEdit takes the line from DocDetailID,
            ' and 0 is left when neither applies.
            If Request.QueryString("selMaterial") Is Nothing = False Then
                If actionBy = FocusControl.Initail Then
                    editDocDetailID = -1
                Else
                    If Request.QueryString("ModeEdit") Is Nothing = False Then
                        editDocDetailID = CInt(Request.QueryString("DocDetailID"))
                    End If
                End If
            Else
                If Request.QueryString("ModeEdit") Is Nothing = False Then
                    editDocDetailID = CInt(Request.QueryString("DocDetailID"))
                End If
            End If


            For row = 0 To objDocData.PrefinishDocument.DocDetailList.Count - 1

                ' The matched line is kept out of the table and its code, unit and amounts seed
                ' the edit controls. noColumn switches to -1 so later rows go to tr2, and the
                ' row's list position goes to hdfIndexList for UpdateMaterialInDocDetial.
                If editDocDetailID = objDocData.PrefinishDocument.DocDetailList(row).DocDetailID Then
                    checkIsEditDocDetail = True
                    materialCode = objDocData.PrefinishDocument.DocDetailList(row).MaterialCode
                    unitID = objDocData.PrefinishDocument.DocDetailList(row).UnitID
                    amount = objDocData.PrefinishDocument.DocDetailList(row).Amount

                    If objDocData.HasOrderAmountPrefinishDocument Then
                        ' OrderAmountForPrefinishDocument.DocDetailList is read with the same row
                        ' index, so it must keep the same order and count as
                        ' PrefinishDocument.DocDetailList. Without order amounts the order amount
                        ' is taken equal to the line amount.
                        orderPrefinishAmount = objDocData.OrderAmountForPrefinishDocument.DocDetailList(row).Amount
                    Else
                        orderPrefinishAmount = amount
                    End If

                    noColumn = -1
                    hdfIndexList.Value = row
                Else

                    If noColumn > -1 Then
                        ' lastRowClass alternates row1 and row0 across both tr1 and tr2, so
                        ' striping carries on past the edited line. For example, with row 1 in
                        ' edit, row 0 gets row1 and row 2 gets row0.
                        If lastRowClass = 0 Then
                            sb.Append("<tr class=""row1""" & strBrush & ">")
                            lastRowClass = 1
                        Else
                            sb.Append("<tr class=""row0""" & strBrush & ">")
                            lastRowClass = 0
                        End If
                        ' The number column is 1-based. The checkbox value is the DocDetailID that
                        ' a delete passes to objInv.
                        sb.Append("<td style=""text-align:center;"">" & row + 1 & "</td>")
                        sb.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & row & """ class=""chks_12"" name=""chk"" value=""" & objDocData.PrefinishDocument.DocDetailList(row).DocDetailID & """></td>")
                        ' Only at status 1 is the code a link, and it reopens this page with
                        ' Action=3, ModeEdit and that line's DocDetailID.
                        If objDocData.PrefinishDocument.DocumentStatus = 1 Then
                            sb.Append("<td style=""text-align:left;""><a href=""PrefinishDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.PrefinishDocument.DocDetailList(row).DocDetailID & "&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url & """>" & objDocData.PrefinishDocument.DocDetailList(row).MaterialCode & "</a></td>")
                        Else
                            sb.Append("<td style=""text-align:left;"">" & objDocData.PrefinishDocument.DocDetailList(row).MaterialCode & "</td>")
                        End If


                        sb.Append(" <td style=""text-align:left;"">" & objDocData.PrefinishDocument.DocDetailList(row).MaterialName & "</td>")
                        ' The first quantity column shows the order amount when the document has
                        ' one and otherwise repeats the line amount.
                        If objDocData.HasOrderAmountPrefinishDocument Then
                            sb.Append("<td style=""text-align:center;"">" & objDocData.OrderAmountForPrefinishDocument.DocDetailList(row).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        Else
                            sb.Append("<td style=""text-align:center;"">" & objDocData.PrefinishDocument.DocDetailList(row).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        End If
                        sb.Append("<td style=""text-align:center;"">" & objDocData.PrefinishDocument.DocDetailList(row).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        sb.Append("<td style=""text-align:left;"">" & objDocData.PrefinishDocument.DocDetailList(row).UnitName & "</td>")
                        sb.Append("<td></td>")
                        sb.Append("</tr>")
                    Else
                        ' The same markup as the branch above, written to sbdat for rows that
                        ' follow the edited line.
                        If lastRowClass = 0 Then
                            sbdat.Append("<tr class=""row1""" & strBrush & ">")
                            lastRowClass = 1
                        Else
                            sbdat.Append("<tr class=""row0""" & strBrush & ">")
                            lastRowClass = 0
                        End If
                        sbdat.Append("<td style=""text-align:center;"">" & row + 1 & "</td>")
                        sbdat.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & row & """ class=""chks_12"" name=""chk"" value=""" & objDocData.PrefinishDocument.DocDetailList(row).DocDetailID & """></td>")
                        If objDocData.PrefinishDocument.DocumentStatus = 1 Then
                            sbdat.Append("<td style=""text-align:left;""><a href=""PrefinishDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.PrefinishDocument.DocDetailList(row).DocDetailID & "&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url & """>" & objDocData.PrefinishDocument.DocDetailList(row).MaterialCode & "</a></td>")
                        Else
                            sbdat.Append("<td style=""text-align:left;"">" & objDocData.PrefinishDocument.DocDetailList(row).MaterialCode & "</td>")
                        End If


                        sbdat.Append(" <td style=""text-align:left;"">" & objDocData.PrefinishDocument.DocDetailList(row).MaterialName & "</td>")

                        If objDocData.HasOrderAmountPrefinishDocument Then
                            sbdat.Append("<td style=""text-align:center;"">" & objDocData.OrderAmountForPrefinishDocument.DocDetailList(row).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        Else
                            sbdat.Append("<td style=""text-align:center;"">" & objDocData.PrefinishDocument.DocDetailList(row).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        End If
                        sbdat.Append("<td style=""text-align:center;"">" & objDocData.PrefinishDocument.DocDetailList(row).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        sbdat.Append("<td style=""text-align:left;"">" & objDocData.PrefinishDocument.DocDetailList(row).UnitName & "</td>")
                        sbdat.Append("<td></td>")
                        sbdat.Append("</tr>")
                    End If

                End If

            Next
        End If

        ' The footer spans the table's seven columns and names each staff member recorded on the
        ' document. An ID of 0 or less leaves that entry out.
        sbft.Append("<tfoot>")
        sbft.Append("<tr style=""height:25px;"">")
        sbft.Append("<td colspan=""7"">")
        sbft.Append("<div class=""pagination"">")
        If objDocData.PrefinishDocument.InsertStaffID > 0 Then
            sbft.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If objDocData.PrefinishDocument.UpdateStaffID > 0 Then
            sbft.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If objDocData.PrefinishDocument.ApproveDocStaffID > 0 Then
            sbft.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If objDocData.PrefinishDocument.CancelStaffID > 0 Then
            sbft.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(objDocData.PrefinishDocument.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If
        sbft.Append("</div>")
        sbft.Append("</td>")
        sbft.Append("</tr>")

        sbft.Append("</tfoot>")

        ' The line editor row is shown only while the document is at status 1.
        If objDocData.PrefinishDocument.DocumentStatus <> 1 Then
            trEdit.Style.Add("display", "none")
        End If

        ' tr1, tr2 and ft are Labels whose Text becomes the table's leading rows, trailing rows
        ' and footer.
        tr1.Text = sb.ToString
        tr2.Text = sbdat.ToString

        ft.Text = sbft.ToString

        ' For a line being edited, its material is searched again by code to get the current name
        ' and ID. If the search finds nothing, the edit controls stay empty. UnitName then lists
        ' the units and selects the line's own unit.
        If checkIsEditDocDetail = True Then
            Dim lst As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, materialCode, respone)
            If lst.Count > 0 Then
                btnSaveMaterial.Disabled = False
                txtCode.Text = materialCode
                txtOrderPrefinishAmount.Text = orderPrefinishAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                txtAmount.Text = amount.ToString(formatObject.MaterialQtyFormat, InvC)

                lbMaterialName.Text = lst(0).MaterialName
                lbMaterialName.ForeColor = System.Drawing.Color.Black

                ' The shop ID comes from the DocumentShopID query value rather than from the
                ' loaded document.
                UnitName(docData, FocusControl.Price, editDocDetailID, lst(0).MaterialID, unitID, Request.QueryString("DocumentShopID"))

            End If

            ' The last Focus call in a request is the one rendered, so this overrides any focus
            ' UnitName set.
            Select Case actionBy
                Case FocusControl.Amount
                    Me.ddlUnit.Focus()
                Case FocusControl.Unit
                    If Request.QueryString("Action") Is Nothing = False Then
                        If Request.QueryString("Action") = 2 Then
                            Me.btnSaveMaterial.Focus()
                        ElseIf Request.QueryString("Action") = 3 Then
                            Me.btnSaveMaterial.Focus()
                        End If
                    End If
                Case FocusControl.Initail
                    If Me.txtOrderPrefinishAmount.Visible Then
                        If Me.txtOrderPrefinishAmount.Text = "" Then
                            Me.txtOrderPrefinishAmount.Focus()
                        Else
                            Me.txtAmount.Focus()
                        End If
                    Else
                        Me.txtAmount.Focus()
                    End If
            End Select
        Else
            ' A material chosen in the search popup is placed in the line editor. Its amount
            ' starts at AddAmount and UnitName picks the default unit (-1). A code with no match
            ' shows "No Data" in red, zero amounts and a disabled save button.
            If Not (Request.QueryString("selMaterial") Is Nothing) And actionBy = FocusControl.Initail Then ' สำหรับการคีย์ข้อมูลปกติ
                Dim lst As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, Request.QueryString("MaterialCode"), respone)
                If lst.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    txtCode.Text = Request.QueryString("MaterialCode")

                    lbMaterialName.Text = lst(0).MaterialName
                    lbMaterialName.ForeColor = System.Drawing.Color.Black

                    txtAmount.Text = lst(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)

                    UnitName(docData, FocusControl.Code, editDocDetailID, lst(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                    If IsNumeric(txtAmount.Text) Then
                        amount = CDec(txtAmount.Text)
                    End If

                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = System.Drawing.Color.Red
                    Me.txtOrderPrefinishAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)

                    txtCode.Focus()

                    UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If
            Else
                ' With no line in edit and no picked material, only the focus is set.
                Select Case actionBy
                    Case FocusControl.Amount
                        Me.ddlUnit.Focus()
                    Case FocusControl.Unit
                        If Request.QueryString("Action") Is Nothing = False Then
                            If Request.QueryString("Action") = 2 Then
                                Me.btnSaveMaterial.Focus()
                            ElseIf Request.QueryString("Action") = 3 Then
                                Me.btnSaveMaterial.Focus()
                            End If
                        End If
                    Case FocusControl.Initail
                        If Me.txtOrderPrefinishAmount.Visible Then
                            If Me.txtOrderPrefinishAmount.Text = "" Then
                                Me.txtOrderPrefinishAmount.Focus()
                            Else
                                Me.txtAmount.Focus()
                            End If
                        Else
                            Me.txtAmount.Focus()
                        End If
                End Select
            End If
        End If
    End Sub


    ''' <summary>
    ''' selYear 0 lists every year in the configured range. Any other value lists only that year,
    ''' which locks the dropdown to one choice; a year outside the range leaves it empty.
    ''' </summary>
    Sub ShowYear(ByVal selYear As Integer)
        Dim item As ListItem
        Dim xDateList As List(Of DropDownListDate_Data)
        Dim row As Integer

        Me.RdoDocs_DdlYear.Items.Clear()
        xDateList = ClsWebInventory.Shops.DropDownListDate.Year(langID, startYearInCombo, endYearInCombo)

        If xDateList.Count > 0 Then
            If selYear = 0 Then
                For row = 0 To xDateList.Count - 1
                    item = New ListItem
                    item.Text = xDateList.Item(row).Text
                    item.Value = xDateList.Item(row).Value
                    Me.RdoDocs_DdlYear.Items.Add(item)

                Next
            Else
                For row = 0 To xDateList.Count - 1
                    If selYear = xDateList.Item(row).Value Then
                        item = New ListItem
                        item.Text = xDateList.Item(row).Text
                        item.Value = xDateList.Item(row).Value
                        Me.RdoDocs_DdlYear.Items.Add(item)
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' The due-date year list always holds the full range, whatever the document status.
    ''' </summary>
    Sub ShowDueYear()
        Dim item As ListItem
        Dim xDateList As List(Of DropDownListDate_Data)
        Dim row As Integer

        Me.RdoDues_DdlYear.Items.Clear()
        xDateList = ClsWebInventory.Shops.DropDownListDate.Year(langID, startYearInCombo, endYearInCombo)

        If xDateList.Count > 0 Then
            For row = 0 To xDateList.Count - 1
                item = New ListItem
                item.Text = xDateList.Item(row).Text
                item.Value = xDateList.Item(row).Value
                Me.RdoDues_DdlYear.Items.Add(item)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same rule as ShowYear: 0 lists every month and any other value lists only that month.
    ''' </summary>
    Sub ShowMonth(ByVal selMonth As Integer)
        Dim item As ListItem
        Dim xDateList As List(Of DropDownListDate_Data)
        Dim row As Integer

        Me.RdoDocs_DdlMonth.Items.Clear()
        xDateList = ClsWebInventory.Shops.DropDownListDate.Month(langID)

        If xDateList.Count > 0 Then
            If selMonth = 0 Then
                For row = 0 To xDateList.Count - 1
                    item = New ListItem
                    item.Text = xDateList.Item(row).Text
                    item.Value = xDateList.Item(row).Value
                    Me.RdoDocs_DdlMonth.Items.Add(item)
                Next
            Else
                For row = 0 To xDateList.Count - 1
                    If selMonth = xDateList.Item(row).Value Then
                        item = New ListItem
                        item.Text = xDateList.Item(row).Text
                        item.Value = xDateList.Item(row).Value
                        Me.RdoDocs_DdlMonth.Items.Add(item)
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub


    ''' <summary>
    ''' The due-date month list always holds every entry.
    ''' </summary>
    Sub ShowDueMonth()
        Dim item As ListItem
        Dim xDateList As List(Of DropDownListDate_Data)
        Dim row As Integer

        Me.RdoDues_DdlMonth.Items.Clear()
        xDateList = ClsWebInventory.Shops.DropDownListDate.Month(langID)

        If xDateList.Count > 0 Then
            For row = 0 To xDateList.Count - 1
                item = New ListItem
                item.Text = xDateList.Item(row).Text
                item.Value = xDateList.Item(row).Value
                Me.RdoDues_DdlMonth.Items.Add(item)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same rule as ShowYear: 0 lists every day and any other value lists only that day.
    ''' </summary>
    Sub ShowDay(ByVal selDay As Integer)
        Dim item As ListItem
        Dim xDateList As List(Of DropDownListDate_Data)
        Dim row As Integer

        Me.RdoDocs_DdlDay.Items.Clear()
        xDateList = ClsWebInventory.Shops.DropDownListDate.Day(langID)

        If xDateList.Count > 0 Then
            If selDay = 0 Then
                For row = 0 To xDateList.Count - 1
                    item = New ListItem
                    item.Text = xDateList.Item(row).Text
                    item.Value = xDateList.Item(row).Value
                    Me.RdoDocs_DdlDay.Items.Add(item)
                Next
            Else
                For row = 0 To xDateList.Count - 1
                    If selDay = xDateList.Item(row).Value Then
                        item = New ListItem
                        item.Text = xDateList.Item(row).Text
                        item.Value = xDateList.Item(row).Value
                        Me.RdoDocs_DdlDay.Items.Add(item)
                        Exit For
                    End If
                Next
            End If
        End If

    End Sub


    ''' <summary>
    ''' Fills the due-day list in full, then also refills ddlInv.
    ''' </summary>
    Sub ShowDueDay()
        Dim invRow As Integer
        Dim item As ListItem
        Dim xDateList As List(Of DropDownListDate_Data)
        Dim row As Integer

        Me.RdoDues_DdlDay.Items.Clear()
        xDateList = ClsWebInventory.Shops.DropDownListDate.Day(langID)

        If xDateList.Count > 0 Then
            For row = 0 To xDateList.Count - 1
                item = New ListItem
                item.Text = xDateList.Item(row).Text
                item.Value = xDateList.Item(row).Value
                Me.RdoDues_DdlDay.Items.Add(item)
            Next
        End If

        '-----
        Dim xShopList As New List(Of Shop_Data)
        Dim xInvList As New List(Of ListInventory_Data)

        ' Builds the inventory list for document type 39 instead of DocumentTypeID. When that list
        ' is empty, the inventory view for InvId and the staff role is used.
        objInv.ListInventoryName(Me.staffRoleID, 39, xInvList, "")

        If xInvList.Count > 0 Then
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For invRow = 0 To xInvList.Count - 1
                    ddlInv.Items.Insert(invRow, xInvList(invRow).InventoryName)
                    ddlInv.Items.Item(invRow).Value = xInvList(invRow).InventoryID
                Next
            End If
        Else
            xShopList = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, Me.InvId, staffRoleID)
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For invRow = 0 To xShopList.Count - 1
                    ddlInv.Items.Insert(invRow, xShopList(invRow).ProductLevelName)
                    ddlInv.Items.Item(invRow).Value = xShopList(invRow).ProductLevelID
                Next
            End If
        End If
        '-----
    End Sub

    ''' <summary>
    ''' Fills the source-inventory list with the inventories this role may use for DocumentTypeID.
    ''' If there are none, it uses the inventory view for InvId, then selects InvId, which must be
    ''' present in the list.
    ''' </summary>
    Sub ShopInfo(ByVal selShop As Integer)
        Dim xShopList As New List(Of Shop_Data)
        Dim xInvList As New List(Of ListInventory_Data)
        Dim invRow As Integer

        objInv.ListInventoryName(Me.staffRoleID, DocumentTypeID, xInvList, "")

        If xInvList.Count > 0 Then
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For invRow = 0 To xInvList.Count - 1
                    ddlInv.Items.Insert(invRow, xInvList(invRow).InventoryName)
                    ddlInv.Items.Item(invRow).Value = xInvList(invRow).InventoryID
                Next
            End If
        Else
            xShopList = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, Me.InvId, staffRoleID)

            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For invRow = 0 To xShopList.Count - 1
                    ddlInv.Items.Insert(invRow, xShopList(invRow).ProductLevelName)
                    ddlInv.Items.Item(invRow).Value = xShopList(invRow).ProductLevelID
                Next
            End If
        End If

        If ddlInv.Items.Count > 0 Then
            ddlInv.SelectedValue = InvId
        End If
    End Sub

    ''' <summary>
    ''' Fills the destination list with a first entry valued 0, meaning no transfer. It then adds
    ''' the inventories objInv lists for fromInvID and this document type, or the to-inventory view
    ''' when that list is empty.
    ''' </summary>
    Sub ToShopInfo(ByVal selShop As Integer, ByVal fromInvID As Integer)
        Dim xShopList As New List(Of Shop_Data)
        Dim xInvList As New List(Of ListInventory_Data)

        Dim invRow As Integer

        Me.ddlToInv.Items.Clear()
        Dim item As ListItem
        item = New ListItem
        ' The text comes from index 15 of ListLangData, with a default; after SetLanguage that
        ' list holds the section 5 messages.
        item.Text = InventoryUtil.GetLangText(ListLangData, 15, "ไม่มีการโอนไปคลังอื่น")
        item.Value = 0
        ddlToInv.Items.Add(item)
        objInv.ListInventoryViewForSelectInventory(fromInvID, DocumentTypeID, xInvList, "")
        If xInvList.Count > 0 Then
            For invRow = 0 To xInvList.Count - 1
                item = New ListItem
                item.Text = xInvList.Item(invRow).InventoryName
                item.Value = xInvList.Item(invRow).InventoryID
                ddlToInv.Items.Add(item)
            Next
        Else
            xShopList = ClsWebInventory.Shops.GetToInventoryView(objDB, objCnn, fromInvID, staffRoleID)
            For invRow = 0 To xShopList.Count - 1
                item = New ListItem
                item.Text = xShopList.Item(invRow).ProductLevelName
                item.Value = xShopList.Item(invRow).ProductLevelID
                ddlToInv.Items.Add(item)
            Next
        End If

    End Sub


    ''' <summary>
    ''' Sets button states from the document status and attaches confirm prompts to save, approve,
    ''' cancel and delete on every call. -1 is the empty page, with only create and search and the
    ''' header inputs locked. 0 allows only save and cancel. 1 is editable, with approve and cancel
    ''' gated by staff rights. 2, 3, 4 and 99 hide save and approve and keep cancel per rights.
    ''' </summary>
    Sub DisableButton(ByVal docData As POSInventoryPOROModule.PrefinishDocument_Data)
        ' The prompt returns false when the user declines, which stops the click before it posts
        ' back.
        btnSave.Attributes("onclick") = "if (! confirm('" & msgSave & "')) return false;"
        btnAppove.Attributes("onclick") = "if (! confirm('" & msgApprove & "')) return false;"
        btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"

        Select Case docData.PrefinishDocument.DocumentStatus
            Case 0
                btnCreateDocument.Disabled = True
                btnCreateDocumentFromTemplate.Disabled = True
                btnSeachDocument.Disabled = True

                btnSave.Disabled = False
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = True


                ' A status-0 document hides the create, search, approve and print buttons, so only
                ' save or cancel can move it on.
                cmdEditMultipleDocDetail.Style.Add("display", "none")

                btnCreateDocument.Style.Add("display", "none")
                btnCreateDocumentFromTemplate.Style.Add("display", "none")
                btnSeachDocument.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnPrint.Style.Add("display", "none")

            Case -1
                ' With no document open, StaffCanPODocument decides whether the create buttons are
                ' usable.
                If objInv.StaffCanPODocument Then
                    btnCreateDocument.Disabled = False
                    btnCreateDocumentFromTemplate.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                    btnCreateDocumentFromTemplate.Disabled = True
                End If

                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnPrint.Disabled = True

                ' Reselects the page's own inventory before the selector is locked.
                ShopInfo(InvId)
                ddlInv.Enabled = False
                ddlToInv.Enabled = False

                RdoDocs_DdlDay.Enabled = False
                RdoDocs_DdlMonth.Enabled = False
                RdoDocs_DdlYear.Enabled = False

                RdoDues_DdlDay.Enabled = False
                RdoDues_DdlMonth.Enabled = False
                RdoDues_DdlYear.Enabled = False

                txtInvoice.ReadOnly = True
                txtNote.ReadOnly = True

                cmdEditMultipleDocDetail.Style.Add("display", "none")
                btnSave.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnCancelDocment.Style.Add("display", "none")
                btnPrint.Style.Add("display", "none")

                btnSummaryPrefinishMaterial.Style.Add("display", "none")
            Case 1
                btnCreateDocument.Disabled = False
                btnCreateDocumentFromTemplate.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = False
                ' At status 1, approve and cancel each depend on their own staff right, while save
                ' and print stay available.
                If objInv.StaffCanApproveDocument Then
                    btnAppove.Disabled = False
                Else
                    btnAppove.Disabled = True
                End If

                If objInv.StaffCanCancelDocument Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If
                btnPrint.Disabled = False
                btnPrint.Style.Add("display", "")
                ddlInv.Enabled = False
            Case 2, 3, 4, 99
                btnCreateDocument.Disabled = False
                btnCreateDocumentFromTemplate.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = False

                cmdEditMultipleDocDetail.Style.Add("display", "none")
                btnSave.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                If objInv.StaffCanCancelDocument Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If

                ddlInv.Enabled = False
                ddlToInv.Enabled = False
        End Select

    End Sub

    ''' <summary>
    ''' Fills ddlUnit for one material and selects a unit: selUnitID above -1 picks that unit, and
    ''' -1 picks the unit marked IsDefault. With order amounts, the material's standard PAR is
    ''' converted into the chosen unit and written to txtOrderPrefinishAmount. Material, unit and
    ''' line IDs are stored in hidden fields for the next postback.
    ''' </summary>
    Sub UnitName(ByVal docData As POSInventoryPOROModule.PrefinishDocument_Data, ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)
        Dim row As Integer
        Dim item As ListItem
        Dim lst As New List(Of MaterialUnitForDocDetail_Data)
        Dim dataStandardPAR As DataTable
        Dim standardPARSmallAmount As Decimal
        Dim standardAmount As Decimal = 0
        Dim selectedUnitID As Integer = 0

        ddlUnit.Items.Clear()


        lst = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData.PrefinishDocument, editDocDetailID, materialID, False, ShopID)
        If lst.Count > 0 Then
            ' Without order amounts an empty table is used, so standardPARSmallAmount is 0. With
            ' order amounts, only the first PAR row is read.
            If docData.HasOrderAmountPrefinishDocument = False Then
                dataStandardPAR = New DataTable
            Else
                dataStandardPAR = objInv.PrefinishDocument_ListMaterialStandardPARDataTable(materialID)
            End If

            If dataStandardPAR.Rows.Count = 0 Then
                standardPARSmallAmount = Decimal.Zero
            Else
                standardPARSmallAmount = CDec(dataStandardPAR.Rows(0)("PARSmallAmount"))
            End If


            For row = 0 To lst.Count - 1
                item = New ListItem
                item.Text = lst(row).UnitLargeName
                item.Value = lst(row).UnitLargeID
                ddlUnit.Items.Add(item)

                If selUnitID > -1 Then
                    If lst(row).UnitLargeID = selUnitID Then
                        selectedUnitID = lst(row).UnitLargeID

                        If docData.HasOrderAmountPrefinishDocument Then
                            If lst(row).UnitSmallRatio > Decimal.Zero Then
                                ' Converts the PAR from small units into the selected unit. For
                                ' example, PARSmallAmount 24 with UnitLargeRatio 1 and
                                ' UnitSmallRatio 12 gives 24 × 1 / 12 = 2. A small ratio of 0
                                ' gives 0 instead of dividing.
                                standardAmount = standardPARSmallAmount * lst(row).UnitLargeRatio / lst(row).UnitSmallRatio
                            Else
                                standardAmount = Decimal.Zero
                            End If
                        End If
                    End If
                Else
                    ' If several units are marked default the last one wins. If nothing matches,
                    ' selectedUnitID stays 0 and no unit is explicitly selected.
                    If lst(row).IsDefault Then
                        selectedUnitID = lst(row).UnitLargeID

                        If docData.HasOrderAmountPrefinishDocument Then
                            If lst(row).UnitSmallRatio > Decimal.Zero Then
                                standardAmount = standardPARSmallAmount * lst(row).UnitLargeRatio / lst(row).UnitSmallRatio
                            Else
                                standardAmount = Decimal.Zero
                            End If
                        End If
                    End If
                End If

            Next
        Else
            ' A material with no units gets a single "--" entry valued -1.
            ddlUnit.Items.Insert(0, "--")
            ddlUnit.Items.Item(0).Value = -1
        End If


        If selectedUnitID > 0 Then
            ddlUnit.SelectedValue = selectedUnitID
        End If

        If docData.HasOrderAmountPrefinishDocument Then
            ' A zero result blanks the order amount, which makes ShowReport focus that box on
            ' first render. A non-zero result is written with QtyFormat rather than
            ' MaterialQtyFormat, and focus moves to the amount.
            If standardAmount = Decimal.Zero Then
                txtOrderPrefinishAmount.Text = ""
            Else
                txtOrderPrefinishAmount.Text = standardAmount.ToString(formatObject.QtyFormat, InvC)
                txtAmount.Focus()
            End If
        End If

        ' btnSaveMaterial_ServerClick reads hdfMaterialID, but takes the unit from
        ' ddlUnit.SelectedValue rather than from hdfMaterialUnitID.
        hdfMaterialID.Value = materialID
        hdfMaterialUnitID.Value = selectedUnitID
        hdfDocDetailID.Value = editDocDetailID
    End Sub

    ''' <summary>
    ''' Packs a unit ID and a stock amount into one "ID|amount" value, the form that
    ''' RetrieveAllUnitValueFromUnitCombo splits back.
    ''' </summary>
    Private Function GetUnitValueFromMaterialUnitForDocDetail(ByVal materialUnitForDocDetail As List(Of MaterialUnitForDocDetail_Data), ByVal index As Integer, ByVal strCurrentStockAmount As String) As String
        Return materialUnitForDocDetail(index).UnitLargeID & "|" & strCurrentStockAmount
    End Function


    ''' <summary>
    ''' Parses an "ID|amount" value. For example, "5|12.50" gives 5 and "12.50". Empty input gives 0
    ''' and an empty amount, a non-numeric ID gives 0, and a value without "|" gives the ID with an
    ''' empty amount.
    ''' </summary>
    Private Sub RetrieveAllUnitValueFromUnitCombo(ByVal unitValue As String, ByRef unitLargeID As Integer, ByRef strCurrentStockAmount As String)
        unitLargeID = 0
        strCurrentStockAmount = ""

        If (unitValue = "") Then
            Exit Sub
        End If

        Dim listStockInfo() As String = Split(unitValue, "|")
        If ((listStockInfo.Length > 0) AndAlso IsNumeric(listStockInfo(0))) Then
            unitLargeID = CInt(listStockInfo(0))
        End If

        If (listStockInfo.Length > 1) Then
            strCurrentStockAmount = listStockInfo(1)
        End If
    End Sub

    ''' <summary>
    ''' Returns only the ID part, which is 0 when it is missing or not numeric.
    ''' </summary>
    Private Function RetrieveUnitLargeIDFromUnitCombo(ByVal unitValue As String) As Integer
        Dim unitLargeID As Integer = 0
        Dim strCurrentStockAmount As String = ""
        RetrieveAllUnitValueFromUnitCombo(unitValue, unitLargeID, strCurrentStockAmount)

        Return unitLargeID
    End Function

    ''' <summary>
    ''' Handles a typed material code. Because docData is empty on a postback, it reloads the
    ''' document named in the query, refreshes the buttons, then looks up the code and fills the
    ''' line editor. The amount starts at AddAmount and the unit at AddUnitLargeID when that is
    ''' positive, otherwise the default unit. If the load fails, the working-document fallback runs.
    ''' </summary>
    Sub InitailMaterialInControl(ByVal actionBy As FocusControl)
        Dim resultText As String = ""
        Dim amount As Decimal = 0
        Dim lst As List(Of ListMaterialDetail_Data)

        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then

            DisableButton(docData)

            ' ModeEdit on first render redraws the editor through ShowReport instead of using the
            ' typed code.
            If Not (Request.QueryString("ModeEdit") Is Nothing) And actionBy = FocusControl.Initail Then
                'สำหรับการแก้ไข
                ShowReport(docData, FocusControl.Initail)
            Else
                ' สำหรับการคีย์ข้อมูลปกตินอกจากแก้ไข
                lst = SearchMaterialByCodeAndName(docData, txtCode.Text, resultText)
                If lst.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = lst(0).MaterialName
                    lbMaterialName.ForeColor = System.Drawing.Color.Black
                    txtAmount.Text = lst(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    Dim unitId As Integer = -1
                    Try
                        If (lst(0).AddUnitLargeID > 0) Then
                            unitId = lst(0).AddUnitLargeID
                        Else
                            unitId = -1
                        End If
                    Catch ex As Exception

                    End Try

                    UnitName(docData, FocusControl.Code, -1, lst(0).MaterialID, unitId, Request.QueryString("DocumentShopID"))
                    If IsNumeric(txtAmount.Text) Then
                        amount = CDec(txtAmount.Text)
                    End If
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = System.Drawing.Color.Red
                    txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)

                    txtCode.Focus()

                    UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If

            End If

        Else
            Me.msgResponse.Text = resultText
            CheckForWorkingDocument(staffID, resultText, docData)
        End If
    End Sub


    ''' <summary>
    ''' Reloads the document, then adds one line. The material ID comes from hdfMaterialID as set by
    ''' UnitName. It returns False, with objInv's message in resultText, when either step fails.
    ''' </summary>
    Function AddMaterialInDocDetial(ByVal materialID As Integer, ByVal orderPrefinishAmount As Decimal, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As Boolean
        Dim noRow As Integer
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then

            If objInv.PrefinishDocument_AddMaterialInDocDetail(docData, materialID, orderPrefinishAmount, amount, unitID, noRow, True, resultText) = False Then
                Return False
            Else

                Return True
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' indexList is the position in DocDetailList that ShowReport stored in hdfIndexList when the
    ''' line was opened, so the list order must be the same in both requests.
    ''' </summary>
    Function UpdateMaterialInDocDetial(ByVal indexList As Integer, ByVal materialID As Integer, ByVal orderPrefinishAmount As Decimal, ByVal amount As Decimal, ByVal unitID As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then

            If objInv.PrefinishDocument_UpdateDocDetail(docData, indexList, materialID, orderPrefinishAmount, amount, unitID, resultText) = False Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' docDetailId holds the DocDetailID values of the checked rows. The document is reloaded
    ''' first, because nothing else loads it on a postback.
    ''' </summary>
    Function DeleteMaterialInDocDetail(ByVal docDetailId() As Integer, ByRef resultText As String) As Boolean
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
            If objInv.PrefinishDocument_DeleteDocDetail(docDetailId, docData, resultText) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the matches for a code. An empty list means no match, with objInv's message left in
    ''' resultText.
    ''' </summary>
    Function SearchMaterialByCodeAndName(ByVal docData As PrefinishDocument_Data, ByVal searchCode As String, ByRef resultText As String) As List(Of ListMaterialDetail_Data)
        Dim lst As New List(Of ListMaterialDetail_Data)

        objInv.Material_GetPrefinishMaterialByCode(searchCode, docData.PrefinishDocument, lst, resultText)
        Return lst
    End Function


    ''' <summary>
    ''' Returns the first and last name joined by two spaces, or an empty string when the staff
    ''' record cannot be read.
    ''' </summary>
    Function StaffInfo(ByVal userStaffID As Integer) As String
        Dim result As String
        Dim data As New Staff_Data
        Dim resultText As String = ""

        result = ""

        If Staffs.StaffInfo(objDB, objCnn, userStaffID, data, resultText) Then
            result = data.StaffFirstName & "  " & data.StaffLastName
        Else
            result = ""
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates an empty document for the inventory selected in ddlInv, where "-1" means the page's
    ''' own inventory. The hidden IDs are set on both outcomes, so the caller's redirect uses
    ''' whatever docData holds.
    ''' </summary>
    Function CreateNewDocument(ByRef resultText As String, ByVal documentdate As Date) As Boolean
        Dim invenID As Integer

        If ddlInv.SelectedValue = -1 Then
            invenID = InvId
        Else
            invenID = CInt(ddlInv.SelectedValue)
        End If

        If objInv.PrefinishDocument_NewDocument(invenID, documentdate, 0, 0, docData, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If

    End Function

    ''' <summary>
    ''' Creates a document from the one named by documentId and documentShopId, dated now, for the
    ''' selected inventory. The hidden IDs follow docData on both outcomes.
    ''' </summary>
    Function CreateNewDocument(ByVal documentId As Integer, ByVal documentShopId As Integer, ByVal documentStatusId As Integer, ByVal refDocumentShopID As Integer, ByRef resultText As String) As Boolean
        Dim invenID As Integer
        Dim documentdate As DateTime

        If ddlInv.SelectedValue = -1 Then
            invenID = InvId
        Else
            invenID = CInt(ddlInv.SelectedValue)
        End If
        documentdate = Date.Now

        If objInv.PrefinishDocument_NewDocumentFromTemplate(invenID, documentdate, 0, 0, documentId, documentShopId, docData, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function


    ''' <summary>
    ''' Validates the form's header and writes it through objInv. A day past the end of its month
    ''' fails with a message; for example, day 31 with month 4 fails because DaysInMonth gives 30.
    ''' The due date is saved only when day, month and year are all above -1, otherwise it is
    ''' Nothing. Single quotes and equals signs are removed from the note and the reference.
    ''' </summary>
    Function SaveDocument(ByRef resultText As String) As Boolean
        Dim DocumentDate, DueDate As Date
        Dim transferToInvID As Integer

        If Me.RdoDocs_DdlDay.SelectedValue > Date.DaysInMonth(Me.RdoDocs_DdlYear.SelectedValue, Me.RdoDocs_DdlMonth.SelectedValue) Then
            resultText = "The document date does not exist."
            Return False
        End If
        DocumentDate = New Date(Me.RdoDocs_DdlYear.SelectedValue, Me.RdoDocs_DdlMonth.SelectedValue, Me.RdoDocs_DdlDay.SelectedValue)
        If (Me.RdoDues_DdlDay.SelectedValue > -1 And Me.RdoDues_DdlMonth.SelectedValue > -1 And Me.RdoDues_DdlYear.SelectedValue > -1) Then
            If Me.RdoDues_DdlDay.SelectedValue > Date.DaysInMonth(Me.RdoDues_DdlYear.SelectedValue, Me.RdoDues_DdlMonth.SelectedValue) Then
                resultText = "The due date does not exist."
                Return False
            End If
            DueDate = New Date(Me.RdoDues_DdlYear.SelectedValue, Me.RdoDues_DdlMonth.SelectedValue, Me.RdoDues_DdlDay.SelectedValue)
        Else
            DueDate = Nothing
        End If
        Dim note As String = txtNote.Text.Replace("'", "").Replace("=", "")
        Dim refNumber As String = txtInvoice.Text.Replace("'", "").Replace("=", "")

        ' The destination inventory is 0 whenever the transfer row is hidden, whatever ddlToInv
        ' holds.
        If trTransferToInv.Visible = False Then
            transferToInvID = 0
        Else
            transferToInvID = ddlToInv.SelectedValue
        End If

        If objInv.PrefinishDocument_SaveDocumentDataIntoDB(docData, ddlInv.SelectedValue, transferToInvID, DocumentDate, DueDate, note, refNumber, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Cancels through objInv as this staff member and refreshes the hidden IDs on both outcomes.
    ''' </summary>
    Function CancelDocment(ByRef docData As PrefinishDocument_Data, ByRef resultText As String) As Boolean

        If objInv.PrefinishDocument_CancelDocument(docData, staffID, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Approves with the date CheckApproveDateDocument returns, which may differ from the stored
    ''' date. A failed date check returns False with its message and approves nothing.
    ''' </summary>
    Function ApproveDocument(ByRef docData As POSInventoryPOROModule.PrefinishDocument_Data, ByRef resultText As String) As Boolean
        Dim newDocumentDate As DateTime


        If CheckApproveDateDocument(docData, newDocumentDate, resultText) Then
            If objInv.PrefinishDocument_ApproveDocumentData(docData, newDocumentDate, staffID, resultText) Then
                Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
                Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
                Return True
            Else
                Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
                Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Asks objInv whether the document may be approved and on which date. On failure
    ''' newDocumentDate is reset to the stored date; on success it keeps the value the check
    ''' produced.
    ''' </summary>
    Function CheckApproveDateDocument(ByRef docData As POSInventoryPOROModule.PrefinishDocument_Data, ByRef newDocumentDate As DateTime, ByRef resultText As String) As Boolean
        If objInv.Document_CheckValidDateForApproveDocument(docData.PrefinishDocument, newDocumentDate, resultText) = False Then
            newDocumentDate = docData.PrefinishDocument.DocumentDate
            Return False
        Else
            If docData.PrefinishDocument.DocumentDate = newDocumentDate Then
                newDocumentDate = docData.PrefinishDocument.DocumentDate
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' True when objInv's stock check for this document passes. materialInStock receives whatever
    ''' per-material data that check fills.
    ''' </summary>
    Function CheckMaterialInSockForTransfer(ByVal docData As PrefinishDocument_Data, ByRef materialInStock As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        If objInv.PrefinishDocument_CheckMaterialInStockEnoughForReduceMaterialForCreatePrefinishDocument(docData, materialInStock) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' The fallback after any failure, and for a page opened without Action: it finds the document
    ''' this staff member has open for DocumentTypeID. A found document still at status 0 is
    ''' cancelled and replaced by an empty one at -1, and a failed search also gives an empty one.
    ''' It then sets the hidden IDs, the buttons and the table.
    ''' </summary>
    Private Sub CheckForWorkingDocument(ByVal workingStaffID As Integer, ByRef resultText As String, ByRef docData As PrefinishDocument_Data)
        Dim isWorking As Boolean
        If objInv.SearchWorkingDocumentForThisStaff(workingStaffID, DocumentTypeID, isWorking, docData.PrefinishDocument, resultText) Then
            If isWorking Then
                'Retrieve data
                objInv.PrefinishDocument_LoadPrefinishDocument(docData.PrefinishDocument.DocumentID, docData.PrefinishDocument.DocumentShopID, -1, -1, docData, resultText)

                If docData.PrefinishDocument.DocumentStatus = 0 Then
                    'Cancel Document because not click save or approve
                    objInv.PrefinishDocument_CancelDocument(docData, workingStaffID, resultText)
                    docData = New PrefinishDocument_Data
                    docData.PrefinishDocument.DocumentStatus = -1
                End If
            End If
        Else
            docData = New PrefinishDocument_Data
            docData.PrefinishDocument.DocumentStatus = -1
        End If

        Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
        Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
        DisableButton(docData)
        ShowReport(docData, FocusControl.Initail)
    End Sub

    ''' <summary>
    ''' Callers pass the shop ID before the document ID, while objInv takes the document ID first.
    ''' On both outcomes the hidden IDs are made to mirror docData.
    ''' </summary>
    Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        If objInv.PrefinishDocument_LoadPrefinishDocument(DocID, ShopID, oldDocID, oldShopID, docData, resultText) Then
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return True
        Else
            Me.hdfDocumentID.Value = docData.PrefinishDocument.DocumentID
            Me.hdfDocumentShopID.Value = docData.PrefinishDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes the connection opened in Page_Load for this request.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

#Region "Button event"

    ''' <summary>
    ''' Builds the date from the dropdowns, creates a document and redirects to Action=1 with the
    ''' hidden IDs. On failure CheckForWorkingDocument runs first, so the redirect goes to whatever
    ''' document it left in the hidden fields.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateDocument.ServerClick
        Dim resultText As String = ""
        Dim documentdate As DateTime

        documentdate = New DateTime(Me.RdoDocs_DdlYear.SelectedValue, Me.RdoDocs_DdlMonth.SelectedValue, Me.RdoDocs_DdlDay.SelectedValue)
        If CreateNewDocument(resultText, documentdate) Then
            Response.Redirect("PrefinishDocument.aspx?Action=1&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
        Else
            Me.msgResponse.Text = resultText
            CheckForWorkingDocument(staffID, resultText, docData)
            Response.Redirect("PrefinishDocument.aspx?Action=1&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
        End If
    End Sub


    Protected Sub btnCreateDocumentFromTemplate_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateDocumentFromTemplate.ServerClick

        ' No template popup opens when checkConHQ is False.
        If checkConHQ = False Then
            Exit Sub
        End If

        Dim script As String = ""

        script = "window.open('SearchDocumentTemplate.aspx?Action=5&RequestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & "&selInvID=" & Me.ddlInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        ' Every popup on this page is registered under the same type and key.
        ' RegisterStartupScript keeps only the first script for a key within one request, and each
        ' handler registers just one.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    ''' <summary>
    ''' docData is empty on a postback, so the document is reloaded first. With no Action or
    ''' Action=1 the IDs come from the posted hidden fields, otherwise from the query. A failed load
    ''' does nothing, a failed save shows the message and falls back, and success redirects to
    ''' Action=2.
    ''' </summary>
    Protected Sub btnSave_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.ServerClick
        Dim resultText As String = ""
        Dim document_ID As Integer = 0
        Dim documentShop_ID As Integer = 0

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            document_ID = Me.hdfDocumentID.Value
            documentShop_ID = Me.hdfDocumentShopID.Value
        Else
            If Request.QueryString("DocumentID") Is Nothing = False Then
                document_ID = CInt(Request.QueryString("DocumentID"))
            End If
            If Request.QueryString("DocumentShopID") Is Nothing = False Then
                documentShop_ID = CInt(Request.QueryString("DocumentShopID"))
            End If
        End If

        If LoadNewDocument(documentShop_ID, document_ID, 0, 0, resultText) Then

            If SaveDocument(resultText) = False Then
                Me.msgResponse.Text = resultText
                CheckForWorkingDocument(staffID, resultText, docData)
            Else
                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Same ID choice and reload as the save handler. A successful cancel redirects to Action=2,
    ''' and a failure shows objInv's message and falls back.
    ''' </summary>
    Protected Sub btnCancelDocment_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelDocment.ServerClick
        Dim resultText As String = ""
        Dim document_ID As Integer = 0
        Dim documentShop_ID As Integer = 0

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            document_ID = Me.hdfDocumentID.Value
            documentShop_ID = Me.hdfDocumentShopID.Value
        Else
            If Request.QueryString("DocumentID") Is Nothing = False Then
                document_ID = CInt(Request.QueryString("DocumentID"))
            End If
            If Request.QueryString("DocumentShopID") Is Nothing = False Then
                documentShop_ID = CInt(Request.QueryString("DocumentShopID"))
            End If
        End If

        If LoadNewDocument(documentShop_ID, document_ID, 0, 0, resultText) Then

            If CancelDocment(docData, resultText) = False Then
                Me.msgResponse.Text = resultText
                CheckForWorkingDocument(staffID, resultText, docData)
            Else
                Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
            End If


        End If
    End Sub


    ''' <summary>
    ''' The search popup gets the current IDs, both selected inventories and pms_url.
    ''' </summary>
    Protected Sub btnSeachDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSeachDocument.ServerClick
        Dim script As String = ""

        script = "window.open('SearchDocumentPrefinish.aspx?RequestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & "&selInvID=" & Me.ddlInv.SelectedValue & "&selToInvID=" & Me.ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    ''' <summary>
    ''' Fires on the postback after the code box text changes, and fills the line editor from the
    ''' typed code.
    ''' </summary>
    Protected Sub txtCode_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtCode.TextChanged
        InitailMaterialInControl(FocusControl.Code)
    End Sub

    ''' <summary>
    ''' Reads the amounts from the line editor; non-numeric input becomes 0, and a hidden
    ''' order-amount box makes the order amount equal the line amount. Action 2 adds a line and
    ''' Action 3 updates the one at hdfIndexList. Success redirects to Action=2, which also leaves
    ''' edit mode, and exceptions appear in msgResponse.
    ''' </summary>
    Protected Sub btnSaveMaterial_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveMaterial.ServerClick
        Dim resultText As String
        Dim amount As Decimal
        Dim orderPrefinishAmount As Decimal

        Try
            resultText = ""

            If IsNumeric(txtAmount.Text) Then
                amount = CDec(txtAmount.Text)
            Else
                amount = 0
            End If

            If txtOrderPrefinishAmount.Visible Then
                If IsNumeric(txtOrderPrefinishAmount.Text) Then
                    orderPrefinishAmount = CDec(txtOrderPrefinishAmount.Text)
                Else
                    orderPrefinishAmount = 0
                End If
            Else
                orderPrefinishAmount = amount
            End If

            If Request.QueryString("Action") = 2 Then
                If AddMaterialInDocDetial(hdfMaterialID.Value, orderPrefinishAmount, amount, ddlUnit.SelectedValue, resultText) = True Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                Else
                    Me.msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If
            ElseIf Request.QueryString("Action") = 3 Then
                If UpdateMaterialInDocDetial(hdfIndexList.Value, hdfMaterialID.Value, orderPrefinishAmount, amount, ddlUnit.SelectedValue, resultText) = True Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                Else
                    Me.msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If

            End If

        Catch ex As Exception
            Me.msgResponse.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Leaves edit mode by reopening the document with Action=2.
    ''' </summary>
    Protected Sub btnCancelMaterial_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelMaterial.ServerClick
        Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
    End Sub

    ''' <summary>
    ''' Approval runs in order: reload, require at least one line, check stock, save the header,
    ''' then approve. When stock is short and AllowTranferWhenNoMaterialInStock is 2, the document
    ''' is still saved and approved; 2 is also the value used when the row is missing or the read
    ''' fails. Any other value opens the stock popup and approves nothing.
    ''' </summary>
    Protected Sub btnAppove_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnAppove.ServerClick
        Dim resultText As String = ""
        Dim document_ID As Integer = 0
        Dim documentShop_ID As Integer = 0
        Dim dt As New DataTable
        Dim materialInStock As List(Of MaterialTransferAndCurrentAmount_Data)
        Dim strSql As String = ""
        Dim allowTranferLessZero As Integer = 2

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            document_ID = Me.hdfDocumentID.Value
            documentShop_ID = Me.hdfDocumentShopID.Value
        Else
            If Request.QueryString("DocumentID") Is Nothing = False Then
                document_ID = CInt(Request.QueryString("DocumentID"))
            End If
            If Request.QueryString("DocumentShopID") Is Nothing = False Then
                documentShop_ID = CInt(Request.QueryString("DocumentShopID"))
            End If
        End If

        strSql = "select AllowTranferWhenNoMaterialInStock from property"

        Try
            dt = objDB.List(strSql, objCnn)
            If dt.Rows.Count > 0 Then
                allowTranferLessZero = dt.Rows(0)("AllowTranferWhenNoMaterialInStock")
            End If
        Catch ex As Exception
            allowTranferLessZero = 2
        End Try

        materialInStock = New List(Of MaterialTransferAndCurrentAmount_Data)

        If LoadNewDocument(documentShop_ID, document_ID, 0, 0, resultText) Then
            If docData.PrefinishDocument.DocDetailList.Count > 0 Then
                If CheckMaterialInSockForTransfer(docData, materialInStock) Then
                    ' The header is saved before approval, so date, inventory and note edits made
                    ' on the form are part of what gets approved.
                    If SaveDocument(resultText) = False Then
                        Me.msgResponse.Text = resultText
                        CheckForWorkingDocument(staffID, resultText, docData)
                    Else
                        If ApproveDocument(docData, resultText) = False Then
                            Me.msgResponse.Text = resultText
                            CheckForWorkingDocument(staffID, resultText, docData)
                        Else
                            Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                        End If
                    End If
                Else
                    If allowTranferLessZero = 2 Then
                        ' OrElse runs ApproveDocument only after SaveDocument has succeeded.
                        If SaveDocument(resultText) = False OrElse ApproveDocument(docData, resultText) = False Then
                            Me.msgResponse.Text = resultText
                            CheckForWorkingDocument(staffID, resultText, docData)
                        Else
                            Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                        End If
                    Else
                        Dim script As String = ""

                        script = "window.open('MaterialInSockForTransfer.aspx?Action=1&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & "&selInvID=" & Me.ddlInv.SelectedValue & "&selToInvID=" & Me.ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=800,height=600')"
                        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
                    End If
                End If

            Else
                ' A document with no lines gets an alert showing msgCheckMaterial and is not
                ' approved.
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & msgCheckMaterial & "');", True)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Request.Form joins the values of all checked boxes named chk with commas. For example,
    ''' "12,15" becomes {12, 15} and "7" becomes {7}; with nothing checked the array is empty and
    ''' nothing is deleted. Only Action 2 or 3 deletes, and success redirects to Action=2.
    ''' </summary>
    Protected Sub btnDelete_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.ServerClick
        Dim chked As String = ""
        Dim arrList() As Integer
        Dim resultText As String = ""

        chked = Request.Form("chk")

        If chked <> "" Then
            If chked.IndexOf(",") >= 0 Then
                Dim vValues() As String
                Dim i As Integer

                vValues = chked.Split(",")
                ' ReDim arrList(-1) makes an empty array, and each ReDim Preserve below grows it
                ' by one.
                ReDim arrList(-1)

                For i = 0 To vValues.Length - 1
                    ReDim Preserve arrList(arrList.Length)
                    ' CInt throws on a value that is not numeric.
                    arrList(arrList.Length - 1) = CInt(vValues(i))
                Next
            Else
                ReDim arrList(-1)
                ReDim Preserve arrList(arrList.Length)
                arrList(arrList.Length - 1) = CInt(chked)

            End If
        Else

            ReDim arrList(-1)

        End If

        If arrList.Count > 0 Then

            If Request.QueryString("Action") = 2 Then
                If DeleteMaterialInDocDetail(arrList, resultText) Then

                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                Else
                    Me.msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If
            ElseIf Request.QueryString("Action") = 3 Then
                If DeleteMaterialInDocDetail(arrList, resultText) Then
                    Response.Redirect("PrefinishDocument.aspx?Action=2&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url)
                Else
                    Me.msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the destination inventories for the newly chosen source inventory when the transfer
    ''' row is visible.
    ''' </summary>
    Protected Sub ddlInv_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlInv.SelectedIndexChanged
        If Me.trTransferToInv.Visible Then
            ToShopInfo(0, Me.ddlInv.SelectedValue)
        End If
    End Sub

    ''' <summary>
    ''' Opens the document search with Action=4, the current IDs and both selected inventories.
    ''' </summary>
    Protected Sub btnSearchRequestDocument_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchRequestDocument.ServerClick
        Dim script As String = ""

        script = "window.open('SearchDocumentPrefinish.aspx?Action=4&RequestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & "&selInvID=" & Me.ddlInv.SelectedValue & "&selToInvID=" & Me.ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)

    End Sub

    ''' <summary>
    ''' Opens the report page for the current document IDs and the selected source inventory.
    ''' </summary>
    Protected Sub btnPrint_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.ServerClick
        Dim script As String = ""

        script = "window.open('Report/CRReportTransferDocument.aspx?viewRPT=1&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & "&selInvID=" & Me.ddlInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)

    End Sub


    ''' <summary>
    ''' Passes the current Action on to the material search along with the document IDs.
    ''' </summary>
    Protected Sub btnSearchMaterial_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchMaterial.ServerClick
        Dim script As String = ""

        If checkConHQ = False Then
            Exit Sub
        End If
        script = "window.open('SearchMaterials.aspx?Action=" & Request.QueryString("Action") & "&RequestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    Protected Sub btnSummaryPrefinishMaterial_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSummaryPrefinishMaterial.ServerClick
        Dim script As String = ""

        ' selInvID is fixed at 1 here, while pms_url carries the page's InvenID.
        script = "window.open('SummaryPrefinishDocument.aspx?Load=4&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url & "&selInvID=1','_blank','location=1,status=1,scrollbars=1,width=800,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    Protected Sub cmdEditMultipleDocDetail_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEditMultipleDocDetail.ServerClick
        Dim script As String = ""

        ' The multi-line editor opens with Action=6 and the current document IDs.
        script = "window.open('DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=PrefinishDocument&DocumentID=" & Me.hdfDocumentID.Value & "&DocumentShopID=" & Me.hdfDocumentShopID.Value & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    Protected Sub btnSetPrefinishPAR_ServerClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSetPrefinishPAR.ServerClick
        Dim script As String = ""

        ' The PAR settings page opens without pms_url or any document IDs.
        script = "window.open('PrefinishStock_StandardPARSetting.aspx','_blank','location=1,status=1,scrollbars=1,width=650,height=600')"

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)

    End Sub
#End Region


End Class
