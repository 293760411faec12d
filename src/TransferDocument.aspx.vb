Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSInventoryPOROModule
Imports pRoMiSeLanguage
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Text

''' <summary>
''' Runs the page for creating, editing, saving, approving, cancelling and printing stock-transfer
''' documents between a source inventory and a destination inventory. The page reads its identity
''' parameters from the query string, opens a MySQL connection, and loads the requested document
''' through POSInventoryPOROModule. A document loads into a plain Document_Data or a
''' DocumentWithCompareMaterial_Data, depending on the document type's IsUseCompareForm flag. Each
''' server action first reloads the document with LoadNewDocument, then changes it and redirects
''' with Action=2 so the page is redrawn from stored data. On failure the page falls back to
''' CheckForWorkingDocument, which redraws through DisableButton and ShowReport.
''' </summary>
Public Class Inventory_TransferDocument
    Inherits System.Web.UI.Page

#Region "Controls"

    Protected WithEvents menu As UserControl_Menu
    Protected WithEvents lt As System.Web.UI.WebControls.Label
    Protected WithEvents btnCreateDocument As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSearchRequestDocument As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCreateDocumentfromTemplate As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSeachDocument As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnSave As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnTemplate As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnAppove As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCancelDocment As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnPreview As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnPrint As System.Web.UI.HtmlControls.HtmlButton
    ''' <summary>
    ''' Carries the loaded document's ID across postbacks. LoadNewDocument sets it to the requested
    ''' ID on success and to 0 on failure. The create, save and approve functions set it from the
    ''' document object. Every redirect and pop-up URL reads it back.
    ''' </summary>
    Protected WithEvents hdfDocumentID As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfDocumentShopID As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Index of the edited row inside DocDetailList. ShowReport writes it while building the table.
    ''' btnSaveMaterial passes it to UpdateDocDetailForTransferRequest, so the list order must not
    ''' change between the render and the save.
    ''' </summary>
    Protected WithEvents hdfIndexList As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Mirrors propertyAuthoizeWindows (1 or 0) into the rendered page. When it is 1, DisableButton
    ''' makes the approve and cancel buttons' client onclick return false instead of showing a
    ''' confirm prompt.
    ''' </summary>
    Protected WithEvents hdfAuthoizeWindows As System.Web.UI.WebControls.HiddenField
    Protected WithEvents lbDocumentName As System.Web.UI.WebControls.Label
    Protected WithEvents lb1 As System.Web.UI.WebControls.Label
    Protected WithEvents lbDocumentStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lb2 As System.Web.UI.WebControls.Label
    Protected WithEvents lbDocumentNumber As System.Web.UI.WebControls.Label
    Protected WithEvents lb3 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlInv As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lb6 As System.Web.UI.WebControls.Label
    Protected WithEvents txtInvoice As System.Web.UI.WebControls.TextBox
    Protected WithEvents lb4 As System.Web.UI.WebControls.Label
    Protected WithEvents ddlToInv As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents lb8 As System.Web.UI.WebControls.Label
    Protected WithEvents RdoDues_DdlDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDues_DdlMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDues_DdlYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lb5 As System.Web.UI.WebControls.Label
    Protected WithEvents RdoDocs_DdlDay As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDocs_DdlMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RdoDocs_DdlYear As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lb7 As System.Web.UI.WebControls.Label
    Protected WithEvents txtNote As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdEditMultipleDocDetail As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents chk As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lh1 As System.Web.UI.WebControls.Label
    Protected WithEvents lh2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblRequestOriginalAmount As System.Web.UI.WebControls.Label
    Protected WithEvents thRequestOriginalAmount As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblRequestAmount As System.Web.UI.WebControls.Label
    Protected WithEvents thRequestAmount As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lblCurrentStock As System.Web.UI.WebControls.Label
    Protected WithEvents lblAmount As System.Web.UI.WebControls.Label
    Protected WithEvents lh4 As System.Web.UI.WebControls.Label
    Protected WithEvents tr1 As System.Web.UI.WebControls.Label
    Protected WithEvents btnDelete As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents btnCancelMaterial As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents txtCode As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchMaterial As System.Web.UI.HtmlControls.HtmlButton
    Protected WithEvents lbMaterialName As System.Web.UI.WebControls.Label
    Protected WithEvents lblOriginalRequestAmount As System.Web.UI.WebControls.Label
    Protected WithEvents tdRequestOriginalAmount As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lbRequestAmount As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' In compare mode this holds the display amount of the edited row. btnSaveMaterial uses it as
    ''' the base when it applies CanReceiveAmountUpToPercent to the amount typed in.
    ''' </summary>
    Protected WithEvents hdfCompareRequestAmount As System.Web.UI.WebControls.HiddenField
    Protected WithEvents tdRequestAmount As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lbMaterialStock As System.Web.UI.WebControls.Label
    Protected WithEvents txtAmount As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlUnit As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSaveMaterial As System.Web.UI.HtmlControls.HtmlButton
    ''' <summary>
    ''' This field and the three after it are filled at the end of UnitName, so they describe the
    ''' material and unit shown in the single-line editor. hdfStockOnHand is the stock converted
    ''' into the selected unit. btnSaveMaterial compares the typed amount against it.
    ''' </summary>
    Protected WithEvents hdfMaterialID As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfMaterialUnitID As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfDocDetailID As System.Web.UI.WebControls.HiddenField
    Protected WithEvents hdfStockOnHand As System.Web.UI.WebControls.HiddenField
    ''' <summary>
    ''' Editor row that sits between the two rendered row groups. Both ShowReport variants hide it
    ''' unless the document status is 1. The compare variant shows it again while a row is being
    ''' edited.
    ''' </summary>
    Protected WithEvents trEdit As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tr2 As System.Web.UI.WebControls.Label
    Protected WithEvents ft As System.Web.UI.WebControls.Label
    Protected WithEvents responseText As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents msgResponse As System.Web.UI.WebControls.Label
    Protected WithEvents hfd_action_button As System.Web.UI.WebControls.HiddenField
    Protected WithEvents Footer1 As UserControl_Footer
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

#End Region

#Region "Declare Variable"

    ''' <summary>
    ''' Both fields live for a single request. Page_Load opens the connection through
    ''' objDB.EstablishConnection, and Page_Unload closes it.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim objCnn As New MySqlConnection

    ''' <summary>
    ''' Only one of these two objects is used in a request, chosen by
    ''' docTypeProperty.IsUseCompareForm. In compare mode the working document is
    ''' docTransferCompareData.MainDocument. Both are replaced with fresh instances in each
    ''' Page_Load, before any load.
    ''' </summary>
    Dim docTransferData As POSInventoryPOROModule.Document_Data
    Dim docTransferCompareData As POSInventoryPOROModule.DocumentWithCompareMaterial_Data

    ''' <summary>
    ''' Loaded in InitialDocumentFormFromDocumentTypeProperty with the literal type 3, not with the
    ''' DocumentTypeID field. It decides the compare form, the template-only rule and the percentage
    ''' limit used throughout the page.
    ''' </summary>
    Dim docTypeProperty As POSInventoryPOROModule.DocumentTypeProperty_Data

    Dim xUtilsFunc As New UtilityFunction
    Dim formatObject As New FormatClass
    Dim Zero As Decimal = 0
    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Page_Load replaces this with the en-US culture. Every quantity is formatted with a '.'
    ''' decimal point, whatever the server culture is.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' These defaults are overwritten from the query string in Page_Load. Any missing or
    ''' non-numeric LangID, StaffID or StaffRoleID redirects to logout before the defaults are used.
    ''' </summary>
    Private InvId As Integer = 1
    Private toInvID As Integer = 0
    Private langID As Integer = 2
    Private staffID As Integer = 2
    Dim staffRoleID As Integer = 2

    ''' <summary>
    ''' Passed to DropDownListDate.Year to bound the year lists. Page_Init fills them from
    ''' appSettings and uses 5 when a setting is not numeric.
    ''' </summary>
    Dim startYearInCombo As Integer
    Dim endYearInCombo As Integer

    Dim ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' Query-string suffix appended to every redirect and pop-up URL, so the target pages get the
    ''' same language, staff, role, type and inventory parameters. It starts with '&amp;' so it can
    ''' follow any existing parameter.
    ''' </summary>
    Dim pms_url As String = ""

    ''' <summary>
    ''' Localised texts filled by SetLanguage. DisableButton embeds the first four in confirm()
    ''' prompts. msgTransferUpToAmount and msgCheckMaterial are shown in alerts.
    ''' </summary>
    Dim msgSave As String = ""
    Dim msgApprove As String = ""
    Dim msgCancel As String = ""
    Dim msgDelete As String = ""
    Dim msgTransferUpToAmount As String = ""
    Dim msgCheckMaterial As String = ""

    ''' <summary>
    ''' Both type IDs are replaced from the query string in Page_Load. A missing or non-numeric
    ''' value sends the user to logout.
    ''' </summary>
    Dim DocumentTypeID As Integer = 3 '' โอนสินค้าผ่านคลัง
    Dim RequestDocumentTypeID As Integer = 17 '' ขอสินค้าผ่านฝ่ายผลิต/คลัง

    ''' <summary>
    ''' Tells ShowReport, SetMaterialInControl and UnitName which input caused the redraw. Amount
    ''' moves focus to the unit list and Unit moves it to the save button. Initail marks a first
    ''' render, in which a material picked from the search window (selMaterial) is loaded into the
    ''' editor.
    ''' </summary>
    Public Enum FocusControl
        Initail = -1
        Code = 0
        Amount = 1
        Price = 2
        Unit = 3
        Discount = 4
        isDiscount = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Set to 0 when InvenID is 1 and to 1 for any other value, then appended to pms_url so other
    ''' pages get it.
    ''' </summary>
    Dim headHQOrBranch As Integer = 0
    ''' <summary>
    ''' Starts as True. It gates the whole Action dispatch in Page_Load and the material search
    ''' pop-up.
    ''' </summary>
    Dim checkConHQ As Boolean = True

    ''' <summary>
    ''' Its PrintDefaultCystalOrPrintOtherCystal value picks which report page btnPrint_ServerClick
    ''' opens.
    ''' </summary>
    Dim ReceiveSetting As New ClsWebInventory.PropertyValue_Data

    ''' <summary>
    ''' Derived from AuthorizeWindowWhenApproveDocument. DisableButton reads it to decide how
    ''' approve and cancel behave on the client.
    ''' </summary>
    Dim propertyAuthoizeWindows As Integer = 0

#End Region

#Region "Page Event"

    ''' <summary>
    ''' Runs before Page_Load, so the year range is known before ShowYear and ShowDueYear build
    ''' their lists.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("StartYearInCombo")) Then
            startYearInCombo = CType(System.Configuration.ConfigurationManager.AppSettings("StartYearInCombo"), Integer)
        Else
            startYearInCombo = 5
        End If

        If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("EndYearInCombo")) Then
            endYearInCombo = CType(System.Configuration.ConfigurationManager.AppSettings("EndYearInCombo"), Integer)
        Else
            endYearInCombo = 5
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Unauthenticated users are sent to logout. Every other step, including opening the
        ' database connection, runs only for signed-in users.
        If User.Identity.IsAuthenticated Then
            ' Registered before anything else so the save-material button is guarded against
            ' double submission on each request.
            ClsWebInventory.Documents.ClickOnceButton(Page, btnSaveMaterial)

            objCnn = objDB.EstablishConnection

            ' And evaluates both sides, which is harmless here because IsNumeric of Nothing is
            ' False. Response.Redirect ends the response, so later lines never run with the
            ' default IDs when a parameter is missing.
            If Not Request.QueryString("LangID") Is Nothing And IsNumeric(Request.QueryString("LangID")) Then
                langID = CType(Request.QueryString("LangID"), Integer)
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("StaffID") Is Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CType(Request.QueryString("StaffID"), Integer)
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("StaffRoleID") Is Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CType(Request.QueryString("StaffRoleID"), Integer)
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("DocumentTypeID") Is Nothing And IsNumeric(Request.QueryString("DocumentTypeID")) Then
                DocumentTypeID = CType(Request.QueryString("DocumentTypeID"), Integer)
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("RequestDocumentTypeID") Is Nothing And IsNumeric(Request.QueryString("RequestDocumentTypeID")) Then
                RequestDocumentTypeID = CType(Request.QueryString("RequestDocumentTypeID"), Integer)
            Else
                Response.Redirect("../logout.aspx")
            End If

            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&DocumentTypeID=" & DocumentTypeID & "&" & _
                        "RequestDocumentTypeID=" & RequestDocumentTypeID & "&" & _
                        "InvenID=" & Request.QueryString("InvenID")

            Dim msg As String = ""
            Dim dtShops As New List(Of ClsWebInventory.Shop_Data)
            ClsWebInventory.Shops.InventoryDefault(objDB, objCnn, staffRoleID, dtShops, msg)

            ' InvenID is converted without an IsNumeric check. A missing value becomes 0, which
            ' gives headHQOrBranch 1. A non-numeric value throws.
            InvId = CType(Request.QueryString("InvenID"), Integer)

            If InvId = 1 Then
                headHQOrBranch = 0
            Else
                headHQOrBranch = 1
            End If
            ReceiveSetting = ClsWebInventory.Shops.GetPropertyValue(objDB, objCnn)

            pms_url += "&headHQOrBranch=" & headHQOrBranch

            ' Order matters here. objInv must exist before
            ' InitialDocumentFormFromDocumentTypeProperty, which queries it. docTypeProperty must
            ' be loaded before SetLanguage, which reads IsUseCompareForm and
            ' CanReceiveAmountUpToPercent.
            docTransferData = New Document_Data
            docTransferCompareData = New DocumentWithCompareMaterial_Data
            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)

            InitialDocumentFormFromDocumentTypeProperty()

            SetLanguage()

            ' Fills formatObject, whose MaterialQtyFormat and CurrencyFormat are used for every
            ' quantity printed on the page.
            xUtilsFunc.FormatParam(formatObject, langID, objCnn)

            InvC = CultureInfo.CreateSpecificCulture("en-US")

            ' The date lists and the document are loaded only on the first GET. On postbacks each
            ' event handler reloads the document itself through LoadNewDocument before acting.
            If Not Page.IsPostBack Then
                ShowYear(0)
                RdoDocs_DdlYear.SelectedValue = System.DateTime.Now.Year
                ShowDueYear()
                ' Each due-date list is set to -1 after being filled. This relies on the
                ' DropDownListDate lists holding an item with value -1, which SaveDocument reads
                ' as "no due date".
                RdoDues_DdlYear.SelectedValue = -1

                ShowMonth(0)
                RdoDocs_DdlMonth.SelectedValue = System.DateTime.Now.Month
                ShowDueMonth()
                RdoDues_DdlMonth.SelectedValue = -1

                ShowDay(0)
                RdoDocs_DdlDay.SelectedValue = System.DateTime.Now.Day
                ShowDueDay()
                RdoDues_DdlDay.SelectedValue = -1

                If InvId = 1 Then
                    ShopInfo(0)
                Else
                    ShopInfo(InvId)
                End If
                ddlInv.SelectedValue = InvId

                ' With Action=2 the destination list is built from DocumentShopID. In every other
                ' case it is built from the page inventory InvId.
                If Not Request.QueryString("Action") Is Nothing Then
                    If CType(Request.QueryString("Action"), Integer) = 2 Then
                        ToShopInfo(0, CType(Request.QueryString("DocumentShopID"), Integer))
                    Else
                        ToShopInfo(0, InvId)
                    End If
                Else
                    ToShopInfo(0, InvId)
                End If

                ' Dispatch on Action. 1 loads a newly created document. 2 shows an existing one
                ' and focuses the code box unless ModeEdit is set. 3 reloads for row editing when
                ' ModeEdit is present. 4 creates from an existing document and 5 from a template,
                ' and both redirect to Action=2. Without Action the staff member's working
                ' document is looked up. A non-numeric Action or a value above 5 leaves the form
                ' unloaded.
                If checkConHQ Then
                    If Not Request.QueryString("Action") Is Nothing Then
                        If IsNumeric(Request.QueryString("Action")) Then
                            If CType(Request.QueryString("Action"), Integer) = 1 Then
                                If CType(Request.QueryString("DocumentID"), Integer) > 0 Then
                                    ' Old IDs that are missing from the query string convert to 0.
                                    ' A failed load falls back to the working-document lookup so
                                    ' the page still renders something.
                                    If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), msg) Then
                                        DisableButton()
                                        ShowReport(FocusControl.Initail)
                                    Else
                                        CheckForWorkingDocument(staffID, msg)
                                    End If
                                Else
                                    CheckForWorkingDocument(staffID, msg)
                                End If
                            ElseIf CType(Request.QueryString("Action"), Integer) = 2 Then
                                If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), msg) Then
                                    DisableButton()
                                    ShowReport(FocusControl.Initail)

                                    If Request.QueryString("ModeEdit") Is Nothing Then
                                        txtCode.Focus()
                                    End If
                                Else
                                    msgResponse.Text = msg
                                    CheckForWorkingDocument(staffID, msg)
                                End If
                            ElseIf CType(Request.QueryString("Action"), Integer) = 3 Then
                                If Not Request.QueryString("ModeEdit") Is Nothing Then
                                    If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), 0, 0, msg) Then
                                        DisableButton()
                                        ShowReport(FocusControl.Initail)
                                    Else
                                        msgResponse.Text = msg
                                        CheckForWorkingDocument(staffID, msg)
                                    End If
                                End If
                            ElseIf CType(Request.QueryString("Action"), Integer) = 4 Then
                                ' The redirect to Action=2 happens after a successful create. A
                                ' refresh of the resulting page then reloads the document instead
                                ' of creating another one.
                                If CreateNewDocument(CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentStatus"), Integer), CType(Request.QueryString("RefDocumentShopID"), Integer), msg) Then
                                    Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                                Else
                                    msgResponse.Text = msg
                                    CheckForWorkingDocument(staffID, msg)
                                End If
                            ElseIf CType(Request.QueryString("Action"), Integer) = 5 Then
                                If CreateNewDocumentFromTemplate(CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("DocumentShopID"), Integer), msg) Then
                                    Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                                Else
                                    msgResponse.Text = msg
                                    CheckForWorkingDocument(staffID, msg)
                                End If
                            End If

                        End If
                    Else
                        CheckForWorkingDocument(staffID, msg)
                    End If
                End If
            End If

            If RequestDocumentTypeID = 1002 Then
                lt.Text = "เอกสารโอนเบเกอรี"
            End If

        Else
            Response.Redirect("../logout.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Shapes the form from the stored properties of document type 3. It hides the template button
    ''' when no template exists, and hides plain creation when new documents must come from a
    ''' template. In compare mode it shows the request-quantity columns and disables free material
    ''' entry. It also records whether approval uses the authorisation window.
    ''' </summary>
    Private Sub InitialDocumentFormFromDocumentTypeProperty()
        If Not objInv.HasTemplateForThisDocumentType(3) Then
            btnCreateDocumentfromTemplate.Style.Add("display", "none")
        End If

        docTypeProperty = objInv.GetDocumentTypePropertyData(3)

        If docTypeProperty.NewDocumentOnlyFromTemplate <> 0 Then
            btnCreateDocument.Style.Add("display", "none")
        End If

        If docTypeProperty.CanEditDocDetailOnlyAmount = 1 Then
        End If

        ' Without the compare form, all request-amount columns are hidden and materials can be
        ' typed or searched. With it, the code box and search button are switched off, so rows can
        ' only be changed through the edit links.
        If Not docTypeProperty.IsUseCompareForm Then
            thRequestAmount.Style.Add("display", "none")
            thRequestOriginalAmount.Style.Add("display", "none")

            tdRequestAmount.Style.Add("display", "none")
            tdRequestOriginalAmount.Style.Add("display", "none")
            lblOriginalRequestAmount.Style.Add("display", "none")
            lblRequestAmount.Style.Add("display", "none")

            txtCode.Enabled = True
            btnSearchMaterial.Visible = True
        Else
            thRequestOriginalAmount.Style.Add("display", "")
            tdRequestOriginalAmount.Style.Add("display", "")
            lblOriginalRequestAmount.Style.Add("display", "")

            ' The last-transfer column starts hidden. ShowReport_CompareDocument turns it on for
            ' particular reference statuses.
            SetDisplayLastTransferAmountColumn(False)

            txtCode.Enabled = False
            btnSearchMaterial.Visible = False
        End If

        If Not objInv.CanEditMultipleDocDetail Then
            cmdEditMultipleDocDetail.Style.Add("display", "none")
        End If

        If objInv.AuthorizeWindowWhenApproveDocument Then
            propertyAuthoizeWindows = 1
        Else
            propertyAuthoizeWindows = 0
        End If

        If propertyAuthoizeWindows = 1 Then
            hdfAuthoizeWindows.Value = 1
        Else
            hdfAuthoizeWindows.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the header cell, the editor cell and the editor label of the last-transfer
    ''' column together, so the table columns stay aligned.
    ''' </summary>
    Private Sub SetDisplayLastTransferAmountColumn(ByVal isDisplayColumn As Boolean)
        If isDisplayColumn Then
            thRequestAmount.Style.Add("display", "")
            tdRequestAmount.Style.Add("display", "")
            lblRequestAmount.Style.Add("display", "")
        Else
            thRequestAmount.Style.Add("display", "none")
            tdRequestAmount.Style.Add("display", "none")
            lblRequestAmount.Style.Add("display", "none")
        End If
    End Sub

    ''' <summary>
    ''' Loads the texts for screen 10004 from Resources\Language02.xml in four sections (1 buttons,
    ''' 2 header labels, 3 table headings, 5 messages). Direct indexing depends on the order of
    ''' entries in the XML. GetLangText supplies a default when an optional index is missing. Any
    ''' exception is swallowed, leaving the remaining controls with their markup text.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim languageFile As String = "Language02.xml"
            Dim path As String = Request.PhysicalApplicationPath
            path = path & "\Resources\"
            path = path & languageFile

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 1, -1, langID, path)
            btnCreateDocument.InnerText = ListLangData(0).Lang
            btnSeachDocument.InnerText = ListLangData(1).Lang
            btnSave.InnerText = ListLangData(2).Lang
            btnAppove.InnerText = ListLangData(3).Lang
            btnCancelDocment.InnerText = ListLangData(4).Lang
            btnPrint.InnerText = ListLangData(5).Lang
            btnSaveMaterial.InnerText = ListLangData(6).Lang
            btnCancelMaterial.InnerText = ListLangData(7).Lang
            btnDelete.InnerText = ListLangData(8).Lang

            btnSearchRequestDocument.InnerText = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 9, "สร้างเอกสารจากใบขอสินค้า")
            btnCreateDocumentfromTemplate.InnerText = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 10, "สร้างเอกสารใหม่จากเทมเพลท")

            cmdEditMultipleDocDetail.InnerText = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 12, "Edit Multiple Detail")

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 2, -1, langID, path)
            lb1.Text = ListLangData(0).Lang
            lb2.Text = ListLangData(1).Lang
            lb3.Text = ListLangData(2).Lang
            lb4.Text = ListLangData(3).Lang
            lb5.Text = ListLangData(4).Lang
            lb6.Text = ListLangData(5).Lang
            lb7.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            lt.Text = ListLangData(9).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 3, -1, langID, path)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            ' The transfer-amount heading depends on docTypeProperty, so this method must run
            ' after InitialDocumentFormFromDocumentTypeProperty has loaded it.
            If docTypeProperty.IsUseCompareForm Then
                lblAmount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 12, "Qty(Transfer)")
            Else
                lblAmount.Text = ListLangData(2).Lang
            End If

            lblRequestOriginalAmount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 11, "Qty(Request)")
            lblRequestAmount.Text = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 11, "Qty (Request)") & "#"

            lh4.Text = ListLangData(3).Lang
            lblCurrentStock.Text = ListLangData(5).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10004, 5, -1, langID, path)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang
            msgCheckMaterial = ListLangData(4).Lang
            ' The limit message is built around the configured percentage. With
            ' CanReceiveAmountUpToPercent = 10 it reads "<text 5> 10 <text 6>", using the two
            ' localised parts or their built-in defaults.
            msgTransferUpToAmount = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 5, "ระบบไม่อนุญาตให้โอนสินค้าเกิน") & " " &
                    docTypeProperty.CanReceiveAmountUpToPercent & " " & ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 6, "% ของจำนวนขอสินค้า")
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Show Data"
    ''' <summary>
    ''' Single entry point for drawing the table and the editor. The document type decides which
    ''' layout is used.
    ''' </summary>
    Private Sub ShowReport(ByVal actionBy As FocusControl)
        If docTypeProperty.IsUseCompareForm Then
            ShowReport_CompareDocument(actionBy)
        Else
            ShowReport_NormalDocument(actionBy)
        End If
    End Sub

    ''' <summary>
    ''' Builds the detail table as raw HTML. Rows before the edited row go into tr1 and rows after
    ''' it into tr2, so the editor row in the markup appears at the edited row's position. Example:
    ''' with five rows and DocDetailID of the third in the query string, rows 1–2 go to tr1, rows
    ''' 4–5 go to tr2, and hdfIndexList becomes 2. With no row being edited, every row goes to tr1.
    ''' </summary>
    Private Sub ShowReport_NormalDocument(ByVal actionBy As FocusControl)
        Dim displayDocDetailID As Integer = 0
        Dim editDocDetailID As Integer = 0
        Dim modColor As Integer = 0

        Dim color As String = ""
        Dim colormsg As String = ""

        Dim editMode As Boolean = False

        Dim editMaterialCode As String = ""

        Dim editAmount As Decimal = Nothing
        Dim editUnitID As Integer = Nothing

        Dim materialList As List(Of ListMaterialDetail_Data)

        DisplayDocumentHeaderAndSummary(docTransferData)

        Dim tr1 As New StringBuilder
        Dim tr2 As New StringBuilder

        If docTransferData.DocDetailList.Count > 0 Then
            btnDelete.Disabled = False
        Else
            btnDelete.Disabled = True
        End If

        ' editDocDetailID stays 0 unless ModeEdit is present. With selMaterial on a first render
        ' it is forced to -1, so a material chosen in the search window fills the editor instead
        ' of an existing row.
        If docTransferData.DocDetailList.Count > 0 Then
            If Not Request.QueryString("selMaterial") Is Nothing Then
                Select Case actionBy
                    Case FocusControl.Initail
                        editDocDetailID = -1

                    Case Else
                        If Not Request.QueryString("ModeEdit") Is Nothing Then
                            editDocDetailID = CType(Request.QueryString("DocDetailID"), Integer)
                        End If
                End Select
            Else
                If Not Request.QueryString("ModeEdit") Is Nothing Then
                    editDocDetailID = CType(Request.QueryString("DocDetailID"), Integer)
                End If
            End If

            For i As Integer = 0 To docTransferData.DocDetailList.Count - 1
                If editDocDetailID = docTransferData.DocDetailList(i).DocDetailID Then
                    editMode = True
                    editMaterialCode = docTransferData.DocDetailList(i).MaterialCode
                    editUnitID = docTransferData.DocDetailList(i).UnitID
                    editAmount = docTransferData.DocDetailList(i).Amount

                    ' From this row on, displayDocDetailID is -1, which sends all later rows into
                    ' tr2. The edited row itself is not drawn, because the editor takes its place.
                    displayDocDetailID = -1

                    hdfIndexList.Value = i
                Else
                    If displayDocDetailID > -1 Then
                        ' modColor alternates the row0/row1 classes across both groups and skips
                        ' the edited row, so the stripes stay continuous around the editor.
                        If modColor = 0 Then
                            tr1.Append("<tr class=""row1""" & color & ">")
                            modColor = 1
                        Else
                            tr1.Append("<tr class=""row0""" & color & ">")
                            modColor = 0
                        End If

                        tr1.Append("<td style=""text-align:center;"">" + CType(i + 1, String) + "</td>")
                        ' Each checkbox is named chk and carries its DocDetailID.
                        ' btnDelete_ServerClick reads the posted, comma-joined values to know
                        ' which rows to remove.
                        tr1.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & docTransferData.DocDetailList(i).DocDetailID & """></td>")

                        ' Only status 1 gets an edit link (Action=3&ModeEdit=1). For every other
                        ' status the material code is plain text.
                        If docTransferData.DocumentStatus = 1 Then
                            tr1.Append("<td style=""text-align:left;""><a href=""TransferDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & docTransferData.DocDetailList(i).DocDetailID & "&" & _
                            "DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" + docTransferData.DocDetailList(i).MaterialCode + "</a></td>")
                        Else
                            tr1.Append("<td style=""text-align:left;"">" + docTransferData.DocDetailList(i).MaterialCode + "</td>")
                        End If

                        tr1.Append(" <td style=""text-align:left;"">" + docTransferData.DocDetailList(i).MaterialName + "</td>")
                        tr1.Append("<td>" + docTransferData.DocDetailList(i).ExtraText1 + "</td>")

                        tr1.Append("<td style=""text-align:center;"">" + docTransferData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) + "</td>")
                        tr1.Append("<td style=""text-align:left;"">" + docTransferData.DocDetailList(i).UnitName + "</td>")
                        tr1.Append("<td></td>")

                        tr1.Append("</tr>")
                    Else
                        If modColor = 0 Then
                            tr2.Append("<tr class=""row1""" & color & ">")
                            modColor = 1
                        Else
                            tr2.Append("<tr class=""row0""" & color & ">")
                            modColor = 0
                        End If

                        tr2.Append("<td style=""text-align:center;"">" + CType(i + 1, String) + "</td>")
                        tr2.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & docTransferData.DocDetailList(i).DocDetailID & """></td>")

                        If docTransferData.DocumentStatus = 1 Then
                            tr2.Append("<td style=""text-align:left;""><a href=""TransferDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & docTransferData.DocDetailList(i).DocDetailID & "&" & _
                            "DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" + docTransferData.DocDetailList(i).MaterialCode + "</a></td>")
                        Else
                            tr2.Append("<td style=""text-align:left;"">" + docTransferData.DocDetailList(i).MaterialCode + "</td>")
                        End If

                        tr2.Append(" <td style=""text-align:left;"">" + docTransferData.DocDetailList(i).MaterialName + "</td>")
                        tr2.Append("<td>" + docTransferData.DocDetailList(i).ExtraText1 + "</td>")

                        tr2.Append("<td style=""text-align:center;"">" + docTransferData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) + "</td>")
                        tr2.Append("<td style=""text-align:left;"">" + docTransferData.DocDetailList(i).UnitName + "</td>")
                        tr2.Append("<td></td>")

                        tr2.Append("</tr>")
                    End If
                End If
            Next
        End If

        If docTransferData.DocumentStatus <> 1 Then
            trEdit.Style.Add("display", "none")
        End If
        Me.tr1.Text = tr1.ToString
        Me.tr2.Text = tr2.ToString

        ' In edit mode the editor is filled from the stored row. UnitName is given the row's
        ' UnitID so that unit is preselected. The material is looked up again to obtain its name
        ' and MaterialID.
        If editMode Then
            materialList = SearchMaterialByCodeAndName(editMaterialCode, colormsg)
            If materialList.Count > 0 Then
                btnSaveMaterial.Disabled = False
                txtCode.Text = editMaterialCode
                txtAmount.Text = editAmount.ToString(formatObject.MaterialQtyFormat, InvC)

                lbMaterialName.Text = materialList(0).MaterialName
                lbMaterialName.ForeColor = Drawing.Color.Black

                UnitName(FocusControl.Price, editDocDetailID, materialList(0).MaterialID, editUnitID, Request.QueryString("DocumentShopID"))
            End If

            Select Case actionBy
                Case FocusControl.Amount
                    ddlUnit.Focus()
                Case FocusControl.Unit
                    If Not Request.QueryString("Action") Is Nothing Then
                        If Request.QueryString("Action") = 2 Then
                            btnSaveMaterial.Focus()
                        ElseIf Request.QueryString("Action") = 3 Then
                            btnSaveMaterial.Focus()
                        End If
                    End If
            End Select
        Else
            ' A material picked from the search window arrives as MaterialCode with selMaterial.
            ' Its AddAmount becomes the suggested quantity and its default unit is selected. If
            ' the code is not found, the editor shows "No Data" in red, the save button is
            ' disabled and the unit list falls back to "--".
            If Not Request.QueryString("selMaterial") Is Nothing And actionBy = FocusControl.Initail Then
                materialList = SearchMaterialByCodeAndName(Request.QueryString("MaterialCode"), colormsg)
                If materialList.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    txtCode.Text = Request.QueryString("MaterialCode")
                    lbMaterialName.Text = materialList(0).MaterialName
                    lbMaterialName.ForeColor = Drawing.Color.Black

                    txtAmount.Text = materialList(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    UnitName(FocusControl.Code, editDocDetailID, materialList(0).MaterialID, -1, Request.QueryString("DocumentShopID"))

                    If IsNumeric(txtAmount.Text) Then
                        editAmount = CType(txtAmount.Text, Decimal)
                    End If
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Drawing.Color.Red

                    txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtCode.Focus()

                    UnitName(FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If

            Else
                Select Case actionBy
                    Case FocusControl.Amount
                        ddlUnit.Focus()
                    Case FocusControl.Unit
                        If Not Request.QueryString("Action") Is Nothing Then
                            If Request.QueryString("Action") = 2 Then
                                btnSaveMaterial.Focus()
                            ElseIf Request.QueryString("Action") = 3 Then
                                btnSaveMaterial.Focus()
                            End If
                        End If
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same before/after split as the normal layout. Here each row is compared with its request
    ''' line in CompareWithMaterialList, which is read with the same index i as DocDetailList, so
    ''' the two lists must line up one to one. A row whose transfer Amount differs from the
    ''' requested display amount gets a cross icon, and in tr2 also red text. A matching row gets a
    ''' check icon.
    ''' </summary>
    Private Sub ShowReport_CompareDocument(ByVal actionBy As FocusControl)
        Dim displayDocDetailID As Integer = 0
        Dim editDocDetailID As Integer = 0
        Dim modColor As Integer = 0

        Dim color As String = ""
        Dim colormsg As String = ""

        Dim editMode As Boolean = False

        Dim editMaterialCode As String = ""

        Dim editAmount As Decimal = Nothing
        Dim editUnitID As Integer = Nothing
        Dim displayAmount As Decimal = Nothing
        Dim diffOriginalAmount As Decimal = Nothing
        Dim SumAmount As Decimal = Nothing

        Dim materialList As List(Of ListMaterialDetail_Data)

        DisplayDocumentHeaderAndSummary(docTransferCompareData.MainDocument)

        Dim tr1 As New StringBuilder
        Dim tr2 As New StringBuilder

        If docTransferCompareData.MainDocument.DocDetailList.Count > 0 Then
            btnDelete.Disabled = False
        Else
            btnDelete.Disabled = True
        End If

        If docTransferCompareData.MainDocument.DocDetailList.Count > 0 Then
            If Not Request.QueryString("selMaterial") Is Nothing Then
                Select Case actionBy
                    Case FocusControl.Initail
                        editDocDetailID = -1

                    Case Else
                        If Not Request.QueryString("ModeEdit") Is Nothing Then
                            editDocDetailID = CType(Request.QueryString("DocDetailID"), Integer)
                        End If
                End Select
            Else
                If Not Request.QueryString("ModeEdit") Is Nothing Then
                    editDocDetailID = CType(Request.QueryString("DocDetailID"), Integer)
                End If
            End If

            ' The extra last-transfer column is shown when DocumentRefStatus is 3 or 4 and
            ' CountNoForCompare is 0 or greater than 1. Otherwise it is hidden.
            Select Case docTransferCompareData.MainDocument.DocumentRefStatus
                Case 3, 4
                    Dim displayLastTransferAmount As Integer = docTransferCompareData.MainDocument.CountNoForCompare

                    If displayLastTransferAmount = 0 OrElse displayLastTransferAmount > 1 Then
                        SetDisplayLastTransferAmountColumn(True)
                    Else
                        SetDisplayLastTransferAmountColumn(False)
                    End If

                Case Else
                    SetDisplayLastTransferAmountColumn(False)
            End Select

            For i As Integer = 0 To docTransferCompareData.MainDocument.DocDetailList.Count - 1
                Dim smallRatio As Decimal

                smallRatio = docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio

                If docTransferCompareData.MainDocument.DocumentRefStatus = 3 Or docTransferCompareData.MainDocument.DocumentRefStatus = 4 Then
                    ' The requested amount is formatted with MaterialQtyFormat and parsed back,
                    ' which rounds it to the displayed precision before comparison. For example,
                    ' if the format had two decimals, a UnitSmallAmount of 3 times a ratio of
                    ' 0.333 gives 0.999, which becomes 1.00. Statuses 3 and 4 use the request's
                    ' small-unit amount, and other statuses use OriginalDisplayAmount.
                    displayAmount = CType((docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitSmallAmount * smallRatio).ToString(formatObject.MaterialQtyFormat, InvC), Decimal)
                Else
                    displayAmount = CType((docTransferCompareData.CompareWithMaterialList(i).OriginalDisplayAmount).ToString(formatObject.MaterialQtyFormat, InvC), Decimal)
                End If

                If editDocDetailID = docTransferCompareData.MainDocument.DocDetailList(i).DocDetailID Then
                    editMode = True
                    editMaterialCode = docTransferCompareData.MainDocument.DocDetailList(i).MaterialCode
                    editUnitID = docTransferCompareData.MainDocument.DocDetailList(i).UnitID
                    editAmount = docTransferCompareData.MainDocument.DocDetailList(i).Amount

                    ' The two formatted strings are subtracted, and VB converts them to numbers.
                    ' Example with ratio 1: original 10 and request 4 give "10.00" - "4.00" = 6.
                    ' If displayAmount is 4, SumAmount becomes 10 and is shown as the original
                    ' request amount.
                    diffOriginalAmount = CType(((docTransferCompareData.CompareWithMaterialList(i).OriginalSmallAmount * docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio).ToString(formatObject.MaterialQtyFormat, InvC) - (docTransferCompareData.CompareWithMaterialList(i).RequestSmallAmount * docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio).ToString(formatObject.MaterialQtyFormat, InvC)), Decimal)
                    SumAmount = displayAmount + diffOriginalAmount

                    ' Stored for btnSaveMaterial, which caps the new transfer amount at this value
                    ' plus CanReceiveAmountUpToPercent.
                    hdfCompareRequestAmount.Value = displayAmount

                    displayDocDetailID = -1

                    hdfIndexList.Value = i
                Else
                    If displayDocDetailID > -1 Then
                        If modColor = 0 Then
                            tr1.Append("<tr class=""row1""" & color & ">")
                            modColor = 1
                        Else
                            tr1.Append("<tr class=""row0""" & color & ">")
                            modColor = 0
                        End If

                        tr1.Append("<td style=""text-align:center;"">" + CType(i + 1, String) + "</td>")
                        If displayAmount <> docTransferCompareData.MainDocument.DocDetailList(i).Amount Then
                            tr1.Append("<td style=""text-align:center;""><img src=""../Images/crossbl.gif"" /></td>")
                        Else
                            tr1.Append("<td style=""text-align:center;""><img src=""../Images/checkbl.gif"" /></td>")
                        End If

                        If docTransferCompareData.MainDocument.DocumentStatus = 1 Then
                            tr1.Append("<td style=""text-align:left;""><a href=""TransferDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & docTransferCompareData.MainDocument.DocDetailList(i).DocDetailID & "&" & _
                            "DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" + docTransferCompareData.MainDocument.DocDetailList(i).MaterialCode + "</a></td>")
                        Else
                            tr1.Append("<td style=""text-align:left;"">" + docTransferCompareData.MainDocument.DocDetailList(i).MaterialCode + "</td>")
                        End If

                        tr1.Append(" <td style=""text-align:left;"">" + docTransferCompareData.MainDocument.DocDetailList(i).MaterialName + "</td>")

                        Select Case docTransferCompareData.MainDocument.DocumentRefStatus
                            Case 3, 4
                                Dim displayLastTransferAmount As Integer = docTransferCompareData.MainDocument.CountNoForCompare

                                If displayLastTransferAmount = 0 OrElse displayLastTransferAmount > 1 Then
                                    tr1.Append(" <td style=""text-align:center;"">" &
                                        (docTransferCompareData.CompareWithMaterialList(i).OriginalSmallAmount * docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio).ToString(formatObject.MaterialQtyFormat, InvC) &
                                        "</td>")

                                    ' Subtraction binds tighter than &, so the two formatted
                                    ' strings are turned into numbers and their difference is
                                    ' written into the cell without the quantity format.
                                    tr1.Append(" <td style=""text-align:center;"">" &
                                        (docTransferCompareData.CompareWithMaterialList(i).OriginalSmallAmount * docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio).ToString(formatObject.MaterialQtyFormat, InvC) - (docTransferCompareData.CompareWithMaterialList(i).RequestSmallAmount * docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio).ToString(formatObject.MaterialQtyFormat, InvC) &
                                        "</td>")
                                Else
                                    tr1.Append(" <td style=""text-align:center;"">" + displayAmount.ToString(formatObject.MaterialQtyFormat, InvC) + "</td>")
                                End If

                            Case Else
                                tr1.Append(" <td style=""text-align:center;"">" + displayAmount.ToString(formatObject.MaterialQtyFormat, InvC) + "</td>")
                        End Select

                        tr1.Append("<td>" + docTransferCompareData.MainDocument.DocDetailList(i).ExtraText1 + "</td>")

                        tr1.Append("<td style=""text-align:center;"">" + docTransferCompareData.MainDocument.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) + "</td>")
                        tr1.Append("<td style=""text-align:left;"">" + docTransferCompareData.MainDocument.DocDetailList(i).UnitName + "</td>")
                        tr1.Append("<td></td>")

                        tr1.Append("</tr>")
                    Else
                        color = ""

                        If displayAmount <> docTransferCompareData.MainDocument.DocDetailList(i).Amount Then
                            color = " style=""color:red;"""
                        End If

                        If modColor = 0 Then
                            tr2.Append("<tr class=""row1""" & color & ">")
                            modColor = 1
                        Else
                            tr2.Append("<tr class=""row0""" & color & ">")
                            modColor = 0
                        End If

                        tr2.Append("<td style=""text-align:center;"">" + CType(i + 1, String) + "</td>")

                        If displayAmount <> docTransferCompareData.MainDocument.DocDetailList(i).Amount Then
                            tr2.Append("<td style=""text-align:center;""><img src=""../Images/crossbl.gif"" /></td>")
                        Else
                            tr2.Append("<td style=""text-align:center;""><img src=""../Images/checkbl.gif"" /></td>")
                        End If

                        If docTransferCompareData.MainDocument.DocumentStatus = 1 Then
                            tr2.Append("<td style=""text-align:left;""><a href=""TransferDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & docTransferCompareData.MainDocument.DocDetailList(i).DocDetailID & "&" & _
                            "DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" + docTransferCompareData.MainDocument.DocDetailList(i).MaterialCode + "</a></td>")
                        Else
                            tr2.Append("<td style=""text-align:left;"">" + docTransferCompareData.MainDocument.DocDetailList(i).MaterialCode + "</td>")
                        End If

                        tr2.Append(" <td style=""text-align:left;"">" + docTransferCompareData.MainDocument.DocDetailList(i).MaterialName + "</td>")

                        Select Case docTransferCompareData.MainDocument.DocumentRefStatus
                            Case 3, 4
                                Dim displayLastTransferAmount As Integer = docTransferCompareData.MainDocument.CountNoForCompare

                                If displayLastTransferAmount = 0 OrElse displayLastTransferAmount > 1 Then
                                    tr2.Append(" <td style=""text-align:center;"">" &
                                    (docTransferCompareData.CompareWithMaterialList(i).OriginalSmallAmount * docTransferCompareData.CompareWithMaterialList(i).MainMaterialData.UnitRatio).ToString(formatObject.MaterialQtyFormat, InvC) &
                                    "</td>")
                                End If
                        End Select

                        tr2.Append("<td>" + docTransferCompareData.MainDocument.DocDetailList(i).ExtraText1 + "</td>")
                        tr2.Append("<td style=""text-align:center;"">" + docTransferCompareData.MainDocument.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) + "</td>")

                        tr2.Append("<td style=""text-align:left;"">" + docTransferCompareData.MainDocument.DocDetailList(i).UnitName + "</td>")
                        tr2.Append("<td></td>")

                        tr2.Append("</tr>")
                    End If
                End If
            Next
        End If

        If docTransferCompareData.MainDocument.DocumentStatus <> 1 Then
            trEdit.Style.Add("display", "none")
        End If

        Me.tr1.Text = tr1.ToString
        Me.tr2.Text = tr2.ToString

        If editMode Then
            ' Edit mode re-shows the editor row after the status check above may have hidden it.
            trEdit.Style.Add("display", "")
            materialList = SearchMaterialByCodeAndName(editMaterialCode, colormsg)
            If materialList.Count > 0 Then
                btnSaveMaterial.Disabled = False
                txtCode.Text = editMaterialCode
                txtAmount.Text = editAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                lbMaterialName.Text = materialList(0).MaterialName
                lbMaterialName.ForeColor = Drawing.Color.Black

                UnitName(FocusControl.Price, editDocDetailID, materialList(0).MaterialID, editUnitID, Request.QueryString("DocumentShopID"))

                ' Both request figures in the editor use CurrencyFormat rather than
                ' MaterialQtyFormat, so their decimals can differ from the table cells.
                lblOriginalRequestAmount.Text = SumAmount.ToString(formatObject.CurrencyFormat, InvC)
                lbRequestAmount.Text = CType(hdfCompareRequestAmount.Value, Decimal).ToString(formatObject.CurrencyFormat, InvC)
            End If


            Select Case actionBy
                Case FocusControl.Amount
                    ddlUnit.Focus()
                Case FocusControl.Unit
                    If Not Request.QueryString("Action") Is Nothing Then
                        If Request.QueryString("Action") = 2 Then
                            btnSaveMaterial.Focus()
                        ElseIf Request.QueryString("Action") = 3 Then
                            btnSaveMaterial.Focus()
                        End If
                    End If
            End Select
        Else
            trEdit.Style.Add("display", "none")

            If Not Request.QueryString("selMaterial") Is Nothing And actionBy = FocusControl.Initail Then
                materialList = SearchMaterialByCodeAndName(Request.QueryString("MaterialCode"), colormsg)
                If materialList.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    txtCode.Text = Request.QueryString("MaterialCode")
                    lbMaterialName.Text = materialList(0).MaterialName
                    lbMaterialName.ForeColor = Drawing.Color.Black

                    txtAmount.Text = materialList(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    UnitName(FocusControl.Code, editDocDetailID, materialList(0).MaterialID, -1, Request.QueryString("DocumentShopID"))

                    If IsNumeric(txtAmount.Text) Then
                        editAmount = CType(txtAmount.Text, Decimal)
                    End If
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Drawing.Color.Red

                    txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtCode.Focus()

                    UnitName(FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If

            Else
                Select Case actionBy
                    Case FocusControl.Amount
                        ddlUnit.Focus()
                    Case FocusControl.Unit
                        If Not Request.QueryString("Action") Is Nothing Then
                            If Request.QueryString("Action") = 2 Then
                                btnSaveMaterial.Focus()
                            ElseIf Request.QueryString("Action") = 3 Then
                                btnSaveMaterial.Focus()
                            End If
                        End If
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the header, the date lists, the button visibility and the footer from one document,
    ''' for both layouts. Status -1 is shown as "-". Otherwise the status text comes from the
    ''' localised list in ClsWebInventory.Documents.Status. For statuses above 0 the date lists are
    ''' cut down to the document's own day, month and year, so the date cannot be changed.
    ''' </summary>
    Private Sub DisplayDocumentHeaderAndSummary(ByVal dData As Document_Data)

        If dData.DocumentStatus = -1 Then
            lbDocumentStatus.Text = "-"
        Else
            Dim listStatus As List(Of ClsWebInventory.ListItem_Data) = ClsWebInventory.Documents.Status(langID)
            If listStatus.Count > 0 Then
                For i As Integer = 0 To listStatus.Count - 1
                    If listStatus(i).Value = dData.DocumentStatus Then
                        lbDocumentStatus.Text = listStatus(i).Text
                        Exit For
                    End If
                Next
            End If
        End If

        If dData.DocumentStatus > 0 Then
            ShopInfo(dData.DocumentShopID)
            ShowYear(dData.DocumentDate.Year)
            ShowMonth(dData.DocumentDate.Month)
            ShowDay(dData.DocumentDate.Day)
            ' Selection is skipped when either inventory list is empty, because selecting a value
            ' in an empty list would fail.
            If ddlInv.Items.Count > 0 And ddlToInv.Items.Count > 0 Then
                ddlInv.SelectedValue = dData.DocumentInventoryID
                ddlToInv.SelectedValue = dData.DocumentToInventoryID
            End If
        Else
            If ddlInv.Items.Count > 0 And ddlToInv.Items.Count > 0 Then
                ddlInv.SelectedValue = dData.DocumentInventoryID
                ddlToInv.SelectedValue = dData.DocumentToInventoryID
            End If
        End If

        lbDocumentName.Text = dData.DocumentTypeName

        lbDocumentNumber.Text = dData.DocumentNumber

        ' An unset DocumentDate equals DateTime.MinValue, which is shown as today. An unset due
        ' date selects the -1 entries.
        If dData.DocumentDate = Nothing Then
            RdoDocs_DdlDay.SelectedValue = System.DateTime.Now.Day
            RdoDocs_DdlMonth.SelectedValue = System.DateTime.Now.Month
            RdoDocs_DdlYear.SelectedValue = System.DateTime.Now.Year
        Else
            RdoDocs_DdlDay.SelectedValue = dData.DocumentDate.Day
            RdoDocs_DdlMonth.SelectedValue = dData.DocumentDate.Month
            RdoDocs_DdlYear.SelectedValue = dData.DocumentDate.Year
        End If

        ' A document created from another document shows that document's number in the invoice box
        ' instead of its own InvoiceRef.
        If dData.DocumentRefID <> 0 Then
            txtInvoice.Text = dData.DocumentRefNumber
        Else
            txtInvoice.Text = dData.InvoiceRef
        End If

        txtNote.Text = dData.DocumentNote

        If dData.DueDate = Nothing Then
            RdoDues_DdlDay.SelectedValue = -1
            RdoDues_DdlMonth.SelectedValue = -1
            RdoDues_DdlYear.SelectedValue = -1
        Else
            RdoDues_DdlDay.SelectedValue = dData.DueDate.Day
            RdoDues_DdlMonth.SelectedValue = dData.DueDate.Month
            RdoDues_DdlYear.SelectedValue = dData.DueDate.Year
        End If

        ' Action=3 is row editing, so the delete button gives way to the cancel-material button.
        ' Actions 2, 1, 4 and 5 show delete. Without Action the visibility is left as in the
        ' markup.
        If Not Request.QueryString("Action") Is Nothing Then
            If Request.QueryString("Action") = 2 Then
                btnSaveMaterial.Visible = True
                btnDelete.Visible = True
                btnCancelMaterial.Visible = False
            Else
                If Request.QueryString("Action") = 3 Then
                    btnSaveMaterial.Visible = True
                    btnDelete.Visible = False
                    btnCancelMaterial.Visible = True
                Else
                    btnSaveMaterial.Visible = True
                    btnDelete.Visible = True
                    btnCancelMaterial.Visible = False
                End If
            End If
        End If

        chk.InnerHtml = " <input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11"">"

        Dim tr4 As New StringBuilder
        Dim colspan As Integer
        ' The footer spans 12 columns in compare mode and 10 otherwise, matching the extra request
        ' columns.
        If docTypeProperty.IsUseCompareForm Then
            colspan = 12
        Else
            colspan = 10
        End If
        tr4.Append("<tfoot>")
        tr4.Append("<tr style=""height:25px;"">")
        tr4.Append("<td colspan=""" & colspan.ToString & """>")
        tr4.Append("<div class=""pagination"">")

        ' Each staff ID above 0 is turned into a name through StaffInfo. A lookup that fails adds
        ' a label with an empty name.
        If dData.InsertStaffID > 0 Then
            tr4.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(dData.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If dData.UpdateStaffID > 0 Then
            tr4.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(dData.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If dData.ApproveDocStaffID > 0 Then
            tr4.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(dData.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If

        If dData.CancelStaffID > 0 Then
            tr4.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(dData.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If

        tr4.Append("</div>")
        tr4.Append("</td>")
        tr4.Append("</tr>")
        tr4.Append("</tfoot>")
        ft.Text = tr4.ToString
    End Sub

    ''' <summary>
    ''' selYear 0 loads the whole configured range. Any other value adds just the matching year and
    ''' stops, which locks the list to the document's year. A year outside the range leaves the list
    ''' empty.
    ''' </summary>
    Sub ShowYear(ByVal selYear As Integer)
        RdoDocs_DdlYear.Items.Clear()
        Dim yearDatas As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, startYearInCombo, endYearInCombo)

        If yearDatas.Count > 0 Then
            Dim dListItem As ListItem

            If selYear = 0 Then
                For read As Integer = 0 To yearDatas.Count - 1
                    dListItem = New ListItem
                    dListItem.Text = yearDatas(read).Text
                    dListItem.Value = yearDatas(read).Value

                    RdoDocs_DdlYear.Items.Add(dListItem)
                Next
            Else
                For read As Integer = 0 To yearDatas.Count - 1
                    If selYear = yearDatas(read).Value Then
                        dListItem = New ListItem
                        dListItem.Text = yearDatas(read).Text
                        dListItem.Value = yearDatas(read).Value

                        RdoDocs_DdlYear.Items.Add(dListItem)

                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the document-date lists, the due-date lists are loaded in full every time, so the due
    ''' date stays selectable.
    ''' </summary>
    Sub ShowDueYear()
        RdoDues_DdlYear.Items.Clear()
        Dim yearDatas As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Year(langID, startYearInCombo, endYearInCombo)

        If yearDatas.Count > 0 Then
            Dim dListItem As ListItem

            For read As Integer = 0 To yearDatas.Count - 1
                dListItem = New ListItem
                dListItem.Text = yearDatas(read).Text
                dListItem.Value = yearDatas(read).Value

                RdoDues_DdlYear.Items.Add(dListItem)
            Next
        End If
    End Sub

    Sub ShowMonth(ByVal selMonth As Integer)
        RdoDocs_DdlMonth.Items.Clear()
        Dim monthDatas As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)

        If monthDatas.Count > 0 Then
            Dim dListItem As ListItem

            If selMonth = 0 Then
                For read As Integer = 0 To monthDatas.Count - 1
                    dListItem = New ListItem
                    dListItem.Text = monthDatas(read).Text
                    dListItem.Value = monthDatas(read).Value

                    RdoDocs_DdlMonth.Items.Add(dListItem)
                Next
            Else
                For read As Integer = 0 To monthDatas.Count - 1
                    If selMonth = monthDatas(read).Value Then
                        dListItem = New ListItem
                        dListItem.Text = monthDatas(read).Text
                        dListItem.Value = monthDatas(read).Value

                        RdoDocs_DdlMonth.Items.Add(dListItem)

                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    Sub ShowDueMonth()
        RdoDues_DdlMonth.Items.Clear()
        Dim monthDatas As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Month(langID)

        If monthDatas.Count > 0 Then
            Dim dListItem As ListItem

            For read As Integer = 0 To monthDatas.Count - 1
                dListItem = New ListItem
                dListItem.Text = monthDatas(read).Text
                dListItem.Value = monthDatas(read).Value

                RdoDues_DdlMonth.Items.Add(dListItem)
            Next
        End If
    End Sub

    Sub ShowDay(ByVal selDay As Integer)
        RdoDocs_DdlDay.Items.Clear()
        Dim dayDatas As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)

        If dayDatas.Count > 0 Then
            Dim dListItem As ListItem

            If selDay = 0 Then
                For read As Integer = 0 To dayDatas.Count - 1
                    dListItem = New ListItem
                    dListItem.Text = dayDatas(read).Text
                    dListItem.Value = dayDatas(read).Value

                    RdoDocs_DdlDay.Items.Add(dListItem)
                Next
            Else
                For read As Integer = 0 To dayDatas.Count - 1
                    If selDay = dayDatas(read).Value Then
                        dListItem = New ListItem
                        dListItem.Text = dayDatas(read).Text
                        dListItem.Value = dayDatas(read).Value

                        RdoDocs_DdlDay.Items.Add(dListItem)

                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Besides the due-day list, this also rebuilds ddlInv from ListInventoryName with
    ''' C_Shop_Update in place of DocumentTypeID. When that returns nothing it falls back to
    ''' GetInventoryView. Page_Load calls ShopInfo after this, which rebuilds ddlInv again.
    ''' </summary>
    Sub ShowDueDay()
        RdoDues_DdlDay.Items.Clear()
        Dim dayDatas As List(Of ClsWebInventory.DropDownListDate_Data) = ClsWebInventory.Shops.DropDownListDate.Day(langID)

        If dayDatas.Count > 0 Then
            Dim dListItem As ListItem

            For read As Integer = 0 To dayDatas.Count - 1
                dListItem = New ListItem
                dListItem.Text = dayDatas(read).Text
                dListItem.Value = dayDatas(read).Value

                RdoDues_DdlDay.Items.Add(dListItem)
            Next
        End If

        Dim ShopDatas As New List(Of ClsWebInventory.Shop_Data)
        Dim C_Shop_Update As Integer = 39

        Dim dataView As New List(Of POSInventoryPOROModule.ListInventory_Data)
        Dim inventoryName As String = ""
        objInv.ListInventoryName(staffRoleID, C_Shop_Update, dataView, inventoryName)

        If dataView.Count > 0 Then
            ddlInv.Items.Clear()

            If ddlInv.Items.Count = 0 Then
                For j As Integer = 0 To dataView.Count - 1
                    ddlInv.Items.Insert(j, dataView(j).InventoryName)
                    ddlInv.Items(j).Value = dataView(j).InventoryID
                Next
            End If
        Else
            ShopDatas = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            ddlInv.Items.Clear()

            If ddlInv.Items.Count = 0 Then
                For j As Integer = 0 To ShopDatas.Count - 1
                    ddlInv.Items.Insert(j, ShopDatas(j).ProductLevelName)
                    ddlInv.Items(j).Value = ShopDatas(j).ProductLevelID
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Source inventories come from ListInventoryName for the staff role and DocumentTypeID. When
    ''' that is empty they come from GetInventoryView, which uses ProductLevelName/ProductLevelID as
    ''' text and value. InvId is selected afterwards, so the page inventory is the default source.
    ''' </summary>
    Sub ShopInfo(ByVal selShop As Integer)
        Dim ShopDatas As New List(Of ClsWebInventory.Shop_Data)

        Dim dataView As New List(Of POSInventoryPOROModule.ListInventory_Data)
        Dim inventoryName As String = ""
        objInv.ListInventoryName(staffRoleID, DocumentTypeID, dataView, inventoryName)

        If dataView.Count > 0 Then
            ddlInv.Items.Clear()

            If ddlInv.Items.Count = 0 Then
                For j As Integer = 0 To dataView.Count - 1
                    ddlInv.Items.Insert(j, dataView(j).InventoryName)
                    ddlInv.Items(j).Value = dataView(j).InventoryID
                Next
            End If
        Else
            ShopDatas = ClsWebInventory.Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            ddlInv.Items.Clear()

            If ddlInv.Items.Count = 0 Then
                For j As Integer = 0 To ShopDatas.Count - 1
                    ddlInv.Items.Insert(j, ShopDatas(j).ProductLevelName)
                    ddlInv.Items(j).Value = ShopDatas(j).ProductLevelID
                Next
            End If
        End If

        If ddlInv.Items.Count > 0 Then
            ddlInv.SelectedValue = InvId
        End If

    End Sub

    ''' <summary>
    ''' Destination inventories depend on the chosen source: ListInventoryViewForSelectInventory for
    ''' fromInvID, falling back to GetToInventoryView. ddlInv_SelectedIndexChanged calls this so the
    ''' destination list follows the source.
    ''' </summary>
    Sub ToShopInfo(ByVal selShop As Integer, ByVal fromInvID As Integer)
        Dim ShopDatas As New List(Of ClsWebInventory.Shop_Data)

        Dim dataView As New List(Of POSInventoryPOROModule.ListInventory_Data)
        Dim inventoryName As String = ""
        objInv.ListInventoryViewForSelectInventory(fromInvID, DocumentTypeID, dataView, inventoryName)

        If dataView.Count > 0 Then
            ddlToInv.Items.Clear()

            If ddlToInv.Items.Count = 0 Then
                For j As Integer = 0 To dataView.Count - 1
                    ddlToInv.Items.Insert(j, dataView(j).InventoryName)
                    ddlToInv.Items(j).Value = dataView(j).InventoryID
                Next
            End If
        Else
            ShopDatas = ClsWebInventory.Shops.GetToInventoryView(objDB, objCnn, fromInvID, staffRoleID)
            ddlToInv.Items.Clear()

            If ddlToInv.Items.Count = 0 Then
                For j As Integer = 0 To ShopDatas.Count - 1
                    ddlToInv.Items.Insert(j, ShopDatas(j).ProductLevelName)
                    ddlToInv.Items(j).Value = ShopDatas(j).ProductLevelID
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the confirm prompts first, then enables, disables or hides the toolbar by document
    ''' status. -1 means no document: only creation and search are offered and the header is locked.
    ''' Status 0 allows save and cancel. Status 1 is editable, with approve and cancel gated by
    ''' staff rights. Statuses 2, 3, 4 and 99 are read-only apart from cancel and print. Any other
    ''' status leaves the markup defaults.
    ''' </summary>
    Sub DisableButton()
        Dim docData As Document_Data

        If docTypeProperty.IsUseCompareForm Then
            docData = docTransferCompareData.MainDocument
        Else
            docData = docTransferData
        End If

        btnSave.Attributes("onclick") = "if (! confirm('" & msgSave & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"

        ' When the authorisation window is in use, the buttons' onclick returns false, so no
        ' confirm prompt appears and the button does not submit from that handler.
        If propertyAuthoizeWindows = 0 Then
            btnAppove.Attributes("onclick") = "if (! confirm('" & msgApprove & "')) return false;"
            btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        Else
            btnAppove.Attributes("onclick") = "return false;"
            btnCancelDocment.Attributes("onclick") = "return false;"
        End If

        Select Case docData.DocumentStatus
            Case 0
                btnCreateDocument.Disabled = True
                btnCreateDocumentfromTemplate.Disabled = True
                btnSearchRequestDocument.Disabled = True
                btnSeachDocument.Disabled = True
                btnSave.Disabled = False
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = True

                btnCreateDocument.Style.Add("display", "none")
                btnCreateDocumentfromTemplate.Style.Add("display", "none")
                cmdEditMultipleDocDetail.Style.Add("display", "none")
                btnSeachDocument.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnPrint.Style.Add("display", "none")

            Case -1
                If objInv.StaffCanPODocument Then
                    btnCreateDocument.Disabled = False
                    btnCreateDocumentfromTemplate.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                    btnCreateDocumentfromTemplate.Disabled = True
                End If

                btnSearchRequestDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnPrint.Disabled = True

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

            Case 1
                btnCreateDocument.Disabled = False
                btnCreateDocumentfromTemplate.Disabled = False
                btnSeachDocument.Disabled = False
                btnSearchRequestDocument.Disabled = False
                btnSave.Disabled = False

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
                ' The source inventory is locked once a document reaches status 1, while the
                ' destination list stays editable.
                ddlInv.Enabled = False

            Case 2, 3, 4, 99
                btnCreateDocument.Disabled = False
                btnCreateDocumentfromTemplate.Disabled = False
                btnSearchRequestDocument.Disabled = False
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
        End Select
    End Sub

    ''' <summary>
    ''' Packs a unit list value as "UnitLargeID|stock text", for example "5|&lt;span ...&gt;2.00
    ''' Box&lt;/span&gt;". The selected option then carries the stock display of its unit without
    ''' another lookup.
    ''' </summary>
    Private Function GetUnitValueFromMaterialUnitForDocDetail(ByVal materialUnitForDocDetail As List(Of MaterialUnitForDocDetail_Data), ByVal index As Integer, ByVal strCurrentStockAmount As String) As String
        Return materialUnitForDocDetail(index).UnitLargeID & "|" & strCurrentStockAmount
    End Function

    ''' <summary>
    ''' Reverses the packing. Empty input gives 0 and "". A non-numeric first part leaves
    ''' unitLargeID at 0. Only the text between the first and second '|' is kept as the stock text.
    ''' </summary>
    Private Sub RetrieveAllUnitValueFromUnitCombo(ByVal unitValue As String, ByRef unitLargeID As Integer, ByRef strCurrentStockAmount As String)
        unitLargeID = 0
        strCurrentStockAmount = ""
        If unitValue = "" Then
            Exit Sub
        End If

        Dim splitText = Split(unitValue, "|")
        If splitText.Length > 0 AndAlso IsNumeric(splitText(0)) Then
            unitLargeID = CType(splitText(0), Integer)
        End If
        If splitText.Length > 1 Then
            strCurrentStockAmount = splitText(1)
        End If
    End Sub

    Private Function RetrieveUnitLargeIDFromUnitCombo(ByVal unitValue As String) As Integer
        Dim unitLargeID As Integer = Nothing
        Dim strCurrentStockAmount As String = ""

        RetrieveAllUnitValueFromUnitCombo(unitValue, unitLargeID, strCurrentStockAmount)
        Return unitLargeID
    End Function

    ''' <summary>
    ''' Rebuilds the unit list for one material and shows its stock in the chosen unit. Stock is
    ''' read for the document's shop, from the first day of the document's month up to the document
    ''' date. It ends by storing the material, the selected packed value and the detail ID in hidden
    ''' fields for the later save.
    ''' </summary>
    Private Sub UnitName(ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)

        Dim currentStockAmount As Decimal = Nothing
        Dim remainAmount As Decimal = Nothing
        Dim docData As Document_Data
        Dim dtCurrentStock As New DataTable
        Dim checkData As String = ""
        Dim datarow As System.Data.DataRow()
        Dim documentDate As DateTime
        Dim dateStart As DateTime

        Dim materialUnitForDocDetail As New List(Of MaterialUnitForDocDetail_Data)

        Dim displayValue As String = ""

        ddlUnit.Items.Clear()

        If docTypeProperty.IsUseCompareForm Then
            docData = docTransferCompareData.MainDocument
        Else
            docData = docTransferData
        End If

        ' An exception here is swallowed and the empty table created above is kept, so the stock
        ' lookup below runs against it.
        Try
            documentDate = docData.DocumentDate

            dateStart = New DateTime(docData.DocumentDate.Year, docData.DocumentDate.Month, 1)

            dtCurrentStock = ClsWebInventory.Documents.CreateDummyCurrentStockByMaterial(objDB, objCnn, dateStart, documentDate, docData.DocumentShopID, materialID)

        Catch ex As Exception

        End Try
        checkData = "productid=" & materialID
        datarow = dtCurrentStock.Select(checkData)

        ' Only the first row matching the material is used. Without a match the stock stays 0.
        If datarow.GetUpperBound(0) >= 0 Then
            currentStockAmount = datarow(0)("qty")
        End If

        Dim strBackResultText As String = ""
        Dim strFrontResultText As String = ""

        materialUnitForDocDetail = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData, editDocDetailID, materialID, False, ShopID)

        If materialUnitForDocDetail.Count > 0 Then
            For i As Integer = 0 To materialUnitForDocDetail.Count - 1
                ' Converts stock into each unit as stock × UnitLargeRatio ÷ UnitSmallRatio.
                ' Example: stock 24 with ratios 1 and 12 gives 2. A non-positive small ratio gives
                ' 0 instead of a division by zero.
                If (materialUnitForDocDetail(i).UnitSmallRatio > 0) Then
                    remainAmount = currentStockAmount * materialUnitForDocDetail(i).UnitLargeRatio / materialUnitForDocDetail(i).UnitSmallRatio
                Else
                    remainAmount = 0
                End If

                strBackResultText = "<span style=""color:blue;"">" & remainAmount.ToString(formatObject.MaterialQtyFormat, InvC) & " " & materialUnitForDocDetail(i).UnitLargeName & "</span>"

                Dim dListItem As New ListItem()
                dListItem.Text = materialUnitForDocDetail(i).UnitLargeName
                dListItem.Value = GetUnitValueFromMaterialUnitForDocDetail(materialUnitForDocDetail, i, strBackResultText)

                ddlUnit.Items.Add(dListItem)

                ' A unit ID of -1 or less selects the material's default unit. Any other ID
                ' selects that unit. If several entries match, the last one wins. hdfStockOnHand
                ' is formatted with CurrencyFormat in the first case and MaterialQtyFormat in the
                ' second.
                If selUnitID > -1 Then
                    If materialUnitForDocDetail(i).UnitLargeID = selUnitID Then
                        displayValue = dListItem.Value
                        hdfStockOnHand.Value = remainAmount.ToString(formatObject.CurrencyFormat, InvC)
                        strFrontResultText = strBackResultText
                    End If
                Else
                    If materialUnitForDocDetail(i).IsDefault Then
                        displayValue = dListItem.Value
                        hdfStockOnHand.Value = remainAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                        strFrontResultText = strBackResultText
                    End If
                End If
            Next
        Else
            ' With no units, a single "--" item with value -1 is added, and the stock label and
            ' unit hidden field are left empty.
            ddlUnit.Items.Insert(0, "--")
            ddlUnit.Items(0).Value = -1
        End If

        If displayValue <> "" Then
            ddlUnit.SelectedValue = displayValue
        End If

        lbMaterialStock.Text = strFrontResultText

        hdfMaterialID.Value = materialID
        hdfMaterialUnitID.Value = displayValue
        hdfDocDetailID.Value = editDocDetailID
    End Sub

#End Region

#Region "Search Initial Material/Unit"
    ''' <summary>
    ''' Handles a typed material code. It reloads the document first so button states and the unit
    ''' stock reflect current data, then looks up the code. On a match it fills the name, the
    ''' suggested AddAmount and the default unit. On a miss it resets the editor. If the load fails,
    ''' it falls back to the working-document lookup.
    ''' </summary>
    Public Sub InitailMaterialInControl(ByVal actionBy As FocusControl)
        Dim colormsg As String = ""
        Dim materialList As List(Of ListMaterialDetail_Data)

        If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), colormsg) Then
            DisableButton()
            If Not Request.QueryString("ModeEdit") Is Nothing And actionBy = FocusControl.Initail Then
                ShowReport(FocusControl.Initail)
            Else
                materialList = SearchMaterialByCodeAndName(txtCode.Text, colormsg)
                If materialList.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = materialList(0).MaterialName
                    lbMaterialName.ForeColor = Drawing.Color.Black
                    txtAmount.Text = materialList(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    UnitName(FocusControl.Code, -1, materialList(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Drawing.Color.Red
                    txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtCode.Focus()

                    UnitName(FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
                End If
            End If
        Else
            msgResponse.Text = colormsg
            CheckForWorkingDocument(staffID, colormsg)
        End If
    End Sub

    ''' <summary>
    ''' Like InitailMaterialInControl, but it keeps the amount already typed and keeps the unit
    ''' already selected. updateRows chooses between materialCode and the code box. txtAmount must
    ''' be numeric, because it is converted without a check.
    ''' </summary>
    Public Sub SetMaterialInControl(ByVal focusControls As FocusControl, ByVal materialCode As String, ByVal updateRows As Boolean)
        Dim colormsg As String = ""
        Dim code As String = ""
        Dim amount As Decimal = Nothing
        Dim materialList As List(Of ListMaterialDetail_Data)

        If Not updateRows Then
            code = txtCode.Text
        Else
            code = materialCode
        End If

        amount = CType(txtAmount.Text, Decimal)

        If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), colormsg) Then
            DisableButton()
            If Not Request.QueryString("ModeEdit") Is Nothing Then
                ShowReport(focusControls)
            Else
                materialList = SearchMaterialByCodeAndName(code, colormsg)
                If materialList.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = materialList(0).MaterialName
                    lbMaterialName.ForeColor = Drawing.Color.Black
                    txtAmount.Text = amount.ToString(formatObject.MaterialQtyFormat, InvC)

                    ' The unit ID is read from ddlUnit as an argument before UnitName runs,
                    ' because UnitName clears the list first. Reading it afterwards would lose the
                    ' user's unit choice.
                    UnitName(focusControls, -1, materialList(0).MaterialID, RetrieveUnitLargeIDFromUnitCombo(ddlUnit.SelectedValue), Request.QueryString("DocumentShopID"))

                    If IsNumeric(txtAmount.Text) Then
                        amount = CType(txtAmount.Text, Decimal)
                    End If
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Drawing.Color.Red
                    txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)

                    UnitName(focusControls, -1, 0, RetrieveUnitLargeIDFromUnitCombo(ddlUnit.SelectedValue), Request.QueryString("DocumentShopID"))
                End If

                Select Case focusControls
                    Case FocusControl.Amount
                        ddlUnit.Focus()
                    Case FocusControl.Unit
                        btnSaveMaterial.Focus()
                End Select
            End If
        Else
            msgResponse.Text = colormsg
            CheckForWorkingDocument(staffID, colormsg)
        End If
    End Sub
#End Region

#Region "Material Table"
    ''' <summary>
    ''' Reloads the document so the row is added to its stored state, not to a copy built for the
    ''' page. extra_text1 receives the stock label HTML, which is stored as ExtraText1 and shown in
    ''' the table's extra column. The other optional values are passed as zero or empty.
    ''' </summary>
    Function AddMaterialInDocDetial(ByVal materialId As Integer,
                                    ByVal Amount As Decimal,
                                    ByVal UnitId As Integer,
                                    ByVal extra_text1 As String,
                                    ByRef resultText As String) As Boolean
        Dim tmpDocument As Document_Data
        If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), resultText) Then
            If docTypeProperty.IsUseCompareForm Then
                tmpDocument = docTransferCompareData.MainDocument
            Else
                tmpDocument = docTransferData
            End If

            If Not objInv.AddDocDetailForTransferRequest(tmpDocument, materialId, Amount, UnitId, "", 0, 0, 0, 0, 0, 0, 0, extra_text1, "", "", "", "", resultText) Then
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' indexList is the row position that ShowReport stored in hdfIndexList, so the document must
    ''' list its rows in the same order as when the editor was drawn.
    ''' </summary>
    Function UpdateMaterialInDocDetial(ByVal indexList As Integer,
                                        ByVal materialId As Integer,
                                        ByVal Amount As Decimal,
                                        ByVal UnitId As Integer,
                                        ByVal extra_text1 As String,
                                        ByRef resultText As String) As Boolean
        Dim tmpDocument As Document_Data
        If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), resultText) Then
            If docTypeProperty.IsUseCompareForm Then
                tmpDocument = docTransferCompareData.MainDocument
            Else
                tmpDocument = docTransferData
            End If

            If Not objInv.UpdateDocDetailForTransferRequest(tmpDocument, indexList, materialId, Amount, UnitId, "", 0, 0, 0, 0, 0, 0, 0, extra_text1, "", "", "", "", resultText) Then
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Takes the DocDetailIDs posted from the row checkboxes. Like the add and update functions, it
    ''' reloads the document first and returns False when the reload fails.
    ''' </summary>
    Function DeleteMaterialInDocDetail(ByVal docDetailId() As Integer, ByRef resultText As String) As Boolean
        Dim tmpDocument As Document_Data

        If LoadNewDocument(CType(Request.QueryString("DocumentShopID"), Integer), CType(Request.QueryString("DocumentID"), Integer), CType(Request.QueryString("OldDocumentShopID"), Integer), CType(Request.QueryString("OldDocumentID"), Integer), resultText) Then
            If docTypeProperty.IsUseCompareForm Then
                tmpDocument = docTransferCompareData.MainDocument
            Else
                tmpDocument = docTransferData
            End If

            If Not objInv.DeleteDocDetail(docDetailId, tmpDocument, resultText) Then
                Return False
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The search is tied to the working document, so the lookup can depend on it. Callers use the
    ''' first entry of the list and treat an empty list as "not found".
    ''' </summary>
    Function SearchMaterialByCodeAndName(ByVal searchCode As String, ByRef resultText As String) As List(Of ListMaterialDetail_Data)
        Dim materialList As New List(Of ListMaterialDetail_Data)
        Dim tmpDocument As Document_Data

        If docTypeProperty.IsUseCompareForm Then
            tmpDocument = docTransferCompareData.MainDocument
        Else
            tmpDocument = docTransferData
        End If

        objInv.Material_GetMaterialByCode(searchCode, tmpDocument, materialList, resultText)

        Return materialList
    End Function
#End Region

#Region "Staff"
    ''' <summary>
    ''' Returns first and last name joined by two spaces, or an empty string when the lookup fails.
    ''' </summary>
    Function StaffInfo(ByVal staffId As Integer) As String
        Dim staffData As New ClsWebInventory.Staff_Data
        Dim resultText As String = ""
        If ClsWebInventory.Staffs.StaffInfo(objDB, objCnn, staffId, staffData, resultText) Then
            Return staffData.StaffFirstName & "  " & staffData.StaffLastName
        End If

        Return ""
    End Function
#End Region

#Region "Document Table"
    ''' <summary>
    ''' ddlInv selected value -1 falls back to the page inventory InvId. Both hidden fields are set
    ''' whether creation succeeds or not, so the caller can redirect or fall back with whatever IDs
    ''' the module left on the document.
    ''' </summary>
    Function CreateNewDocument(ByRef resultText As String) As Boolean
        Dim tmpNewDocument As Document_Data
        If docTypeProperty.IsUseCompareForm Then
            tmpNewDocument = docTransferCompareData.MainDocument
        Else
            tmpNewDocument = docTransferData
        End If

        Dim docInvId As Integer
        If ddlInv.SelectedValue = -1 Then
            docInvId = InvId
        Else
            docInvId = ddlInv.SelectedValue
        End If

        If objInv.NewTransferDocument(DocumentTypeID, docInvId, tmpNewDocument, resultText) Then
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Variant used by Action=4: the new transfer is based on the document, status and reference
    ''' shop given in the query string. Otherwise it behaves like the first overload.
    ''' </summary>
    Function CreateNewDocument(ByVal documentId As Integer, ByVal documentShopId As Integer, ByVal documentStatusId As Integer, ByVal refDocumentShopID As Integer, ByRef resultText As String) As Boolean
        Dim tmpNewDocument As Document_Data
        If docTypeProperty.IsUseCompareForm Then
            tmpNewDocument = docTransferCompareData.MainDocument
        Else
            tmpNewDocument = docTransferData
        End If

        Dim docInvId As Integer
        If ddlInv.SelectedValue = -1 Then
            docInvId = InvId
        Else
            docInvId = ddlInv.SelectedValue
        End If

        If objInv.NewTransferDocument(DocumentTypeID, docInvId, documentId, documentShopId, documentStatusId, refDocumentShopID, tmpNewDocument, resultText) Then
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Variant used by Action=5: the new document copies the template identified by templateID and
    ''' templateShopID.
    ''' </summary>
    Function CreateNewDocumentFromTemplate(ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef resultText As String) As Boolean
        Dim tmpNewDocument As Document_Data
        If docTypeProperty.IsUseCompareForm Then
            tmpNewDocument = docTransferCompareData.MainDocument
        Else
            tmpNewDocument = docTransferData
        End If

        Dim docInvId As Integer
        If ddlInv.SelectedValue = -1 Then
            docInvId = InvId
        Else
            docInvId = ddlInv.SelectedValue
        End If

        If objInv.NewTransferDocumentFromTemplate(DocumentTypeID, docInvId, templateID, templateShopID, tmpNewDocument, resultText) Then
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the header fields into the loaded document and stores it. The caller must have run
    ''' LoadNewDocument first so the right document is in memory.
    ''' </summary>
    Function SaveDocument(ByRef resultText As String) As Boolean
        Dim editDocDate As Date
        Dim editDueDate As Date
        Dim editNote As String = ""
        Dim editInvoiceRef As String = ""

        ' The three lists are combined without a calendar check, so the DateTime constructor
        ' throws for a day the month does not have.
        editDocDate = New DateTime(CType(RdoDocs_DdlYear.SelectedValue, Integer), CType(RdoDocs_DdlMonth.SelectedValue, Integer), CType(RdoDocs_DdlDay.SelectedValue, Integer))

        ' The due date is set only when all three parts are above -1. Example: day 15 with month
        ' -1 leaves it Nothing.
        If RdoDues_DdlDay.SelectedValue > -1 And RdoDues_DdlMonth.SelectedValue > -1 And RdoDues_DdlYear.SelectedValue > -1 Then
            editDueDate = New DateTime(CType(RdoDues_DdlYear.SelectedValue, Integer), CType(RdoDues_DdlMonth.SelectedValue, Integer), CType(RdoDues_DdlDay.SelectedValue, Integer))
        Else
            editDueDate = Nothing
        End If

        ' Single quotes and equals signs are removed from the note and the invoice reference.
        ' Example: "A'B=C" is stored as "ABC".
        editNote = txtNote.Text.Replace("'", "").Replace("=", "")
        editInvoiceRef = txtInvoice.Text.Replace("'", "").Replace("=", "")

        Dim tmpNewDocument As Document_Data
        If docTypeProperty.IsUseCompareForm Then
            tmpNewDocument = docTransferCompareData.MainDocument
        Else
            tmpNewDocument = docTransferData
        End If

        If objInv.SaveTransferOrRequestDocumentDataIntoDB(tmpNewDocument, ddlInv.SelectedValue, ddlToInv.SelectedValue, editDocDate, editNote, editDueDate, editInvoiceRef, resultText) Then
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return False
        End If
    End Function

    Function CancelDocment(ByRef resultText As String) As Boolean
        Dim tmpNewDocument As Document_Data
        If docTypeProperty.IsUseCompareForm Then
            tmpNewDocument = docTransferCompareData.MainDocument
        Else
            tmpNewDocument = docTransferData
        End If

        If objInv.CancelDocument(tmpNewDocument, resultText) Then
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = tmpNewDocument.DocumentID
            hdfDocumentShopID.Value = tmpNewDocument.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' The date is checked first. Document_CheckValidDateForApproveDocument may return a different
    ''' approval date, which is then passed to ApproveTransferDocumentData. A failed check returns
    ''' False without touching the hidden fields.
    ''' </summary>
    Function ApproveDocument(ByRef resultText As String) As Boolean
        Dim docTransfer As Document_Data
        If docTypeProperty.IsUseCompareForm Then
            docTransfer = docTransferCompareData.MainDocument
        Else
            docTransfer = docTransferData
        End If

        Dim newDocumentDate As DateTime
        If CheckApproveDateDocument(docTransfer, newDocumentDate, resultText) Then
            If objInv.ApproveTransferDocumentData(docTransfer, newDocumentDate, resultText) Then
                hdfDocumentID.Value = docTransfer.DocumentID
                hdfDocumentShopID.Value = docTransfer.DocumentShopID
                Return True
            Else
                hdfDocumentID.Value = docTransfer.DocumentID
                hdfDocumentShopID.Value = docTransfer.DocumentShopID
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' On failure newDocumentDate is reset to the document's own date, so callers never receive an
    ''' unset date.
    ''' </summary>
    Function CheckApproveDateDocument(ByRef docData As Document_Data, ByRef newDocumentDate As DateTime, ByRef resultText As String) As Boolean
        If Not objInv.Document_CheckValidDateForApproveDocument(docData, newDocumentDate, resultText) Then
            newDocumentDate = docData.DocumentDate
            Return False
        Else
            If docData.DocumentDate = newDocumentDate Then
                newDocumentDate = docData.DocumentDate
            End If

            Return True
        End If
    End Function
#End Region

#Region "DocDetail"

    ''' <summary>
    ''' Returns True when stock covers every row. Either way, dtMaterialInStock is passed to the
    ''' module to be filled with per-material transfer and stock figures.
    ''' </summary>
    Public Function CheckMaterialInSockForTransfer(ByRef dtMaterialInStock As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
        Dim docData As Document_Data

        If docTypeProperty.IsUseCompareForm Then
            docData = docTransferCompareData.MainDocument
        Else
            docData = docTransferData
        End If

        If objInv.CheckMaterialInStockEnoughForTransferDocument(docData, dtMaterialInStock) Then
            Return True '' จำนวนสินค้าคงเหลือพอ
        Else
            Return False '' จำนวนสินค้าคงเหลือไม่พอ
        End If
    End Function

#End Region

    ''' <summary>
    ''' Recovery path used after most failures. It looks up the staff member's open document of this
    ''' type. A found document with status 0 is cancelled and replaced by an empty one with status
    ''' -1. A failed lookup also yields an empty status -1 document. Any other found document stays
    ''' loaded. The page is then redrawn.
    ''' </summary>
    Private Sub CheckForWorkingDocument(ByVal StaffID As Integer, ByRef resultText As String)
        Dim isExistWorkingDocument As Boolean
        If docTypeProperty.IsUseCompareForm Then
            ' resultText is passed ByRef and may be overwritten by the search. Callers set
            ' msgResponse.Text before calling, so the original error stays on screen.
            If objInv.CompareDocument_SearchWorkingDocumentForThisStaff(StaffID, DocumentTypeID, isExistWorkingDocument, docTransferCompareData, resultText) Then
                If docTransferCompareData.MainDocument.DocumentStatus = 0 Then
                    objInv.CancelDocument(docTransferCompareData.MainDocument, resultText)

                    docTransferCompareData = New DocumentWithCompareMaterial_Data
                    docTransferCompareData.MainDocument.DocumentStatus = -1
                End If
            Else
                docTransferCompareData = New DocumentWithCompareMaterial_Data
                docTransferCompareData.MainDocument.DocumentStatus = -1
            End If

            hdfDocumentID.Value = docTransferCompareData.MainDocument.DocumentID
            hdfDocumentShopID.Value = docTransferCompareData.MainDocument.DocumentShopID
        Else
            If objInv.SearchWorkingDocumentForThisStaff(StaffID, DocumentTypeID, isExistWorkingDocument, docTransferData, resultText) Then
                If docTransferData.DocumentStatus = 0 Then
                    objInv.CancelDocument(docTransferData, resultText)

                    docTransferData = New Document_Data
                    docTransferData.DocumentStatus = -1
                End If
            Else
                docTransferData = New Document_Data
                docTransferData.DocumentStatus = -1
            End If

            hdfDocumentID.Value = docTransferData.DocumentID
            hdfDocumentShopID.Value = docTransferData.DocumentShopID
        End If

        DisableButton()
        ShowReport(FocusControl.Initail)
    End Sub

    ''' <summary>
    ''' Loads the requested document into whichever object the document type uses; old IDs of 0 are
    ''' passed when no earlier document applies. On success the hidden fields take the requested
    ''' IDs. On failure they are set to 0 and resultText is shown in a browser alert.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        Dim loadResult As Boolean = False
        If docTypeProperty.IsUseCompareForm Then
            loadResult = objInv.CompareDocument_LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docTransferCompareData, resultText)
        Else
            loadResult = objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docTransferData, resultText)
        End If

        If loadResult Then
            hdfDocumentID.Value = DocID
            hdfDocumentShopID.Value = ShopID

            Return True
        Else
            hdfDocumentID.Value = 0
            hdfDocumentShopID.Value = 0

            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & resultText & "');", True)

            Return False
        End If
    End Function

#Region "Button Event"

    ''' <summary>
    ''' Closes the connection opened in Page_Load. It runs after redirects too, so no request leaves
    ''' it open.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' On success the browser is redirected to Action=1 with the new IDs. On failure the working
    ''' document is redrawn, and a script shows the message and then navigates to Action=1 with
    ''' whatever IDs CheckForWorkingDocument left in the hidden fields.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCreateDocument.ServerClick
        Dim msg As String = ""
        If CreateNewDocument(msg) Then
            Response.Redirect("TransferDocument.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
        Else
            msgResponse.Text = msg
            CheckForWorkingDocument(staffID, msg)
            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & msgResponse.Text & "'); window.location.href = 'TransferDocument.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "';", True)
        End If
    End Sub

    Protected Sub btnSave_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.ServerClick
        Dim msg As String = ""

        Dim docID As Integer = 0
        Dim docShopID As Integer = 0

        ' With Action missing or 1, the IDs come from the hidden fields filled on the first
        ' render. Otherwise they come from the query string. The document is then reloaded before
        ' saving so the save works on stored data.
        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docID = CType(hdfDocumentID.Value, Integer)
            docShopID = CType(hdfDocumentShopID.Value, Integer)
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then docID = CType(Request.QueryString("DocumentID"), Integer)
            If Not Request.QueryString("DocumentShopID") Is Nothing Then docShopID = CType(Request.QueryString("DocumentShopID"), Integer)
        End If

        ' If the reload fails, LoadNewDocument has already queued an alert and nothing else is
        ' drawn.
        If LoadNewDocument(docShopID, docID, 0, 0, msg) Then
            If SaveDocument(msg) Then
                Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            Else
                msgResponse.Text = msg
                CheckForWorkingDocument(staffID, msg)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same ID selection and reload as save, then the module's CancelDocument. Success redirects to
    ''' Action=2, so the page shows the document in its new status.
    ''' </summary>
    Protected Sub btnCancelDocment_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelDocment.ServerClick
        Dim msg As String = ""

        Dim docID As Integer = 0
        Dim docShopID As Integer = 0

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docID = CType(hdfDocumentID.Value, Integer)
            docShopID = CType(hdfDocumentShopID.Value, Integer)
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then docID = CType(Request.QueryString("DocumentID"), Integer)
            If Not Request.QueryString("DocumentShopID") Is Nothing Then docShopID = CType(Request.QueryString("DocumentShopID"), Integer)
        End If

        If LoadNewDocument(docShopID, docID, 0, 0, msg) Then
            If CancelDocment(msg) Then
                Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            Else
                msgResponse.Text = msg
                CheckForWorkingDocument(staffID, msg)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the search window in a new browser window. It passes the current document, source and
    ''' destination inventories, and pms_url.
    ''' </summary>
    Protected Sub btnSeachDocument_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSeachDocument.ServerClick
        Dim msg As String = ""
        msg = "window.open('SearchTranferOrRequestDocument.aspx?RequestFormID=TransferDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&selToInvID=" & ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
    End Sub

    Protected Sub txtCode_TextChanged(sender As Object, e As EventArgs) Handles txtCode.TextChanged
        InitailMaterialInControl(FocusControl.Code)
    End Sub

    ''' <summary>
    ''' Validates and then adds or updates one detail row. A non-numeric amount becomes 0. When the
    ''' property table's AllowTranferWhenNoMaterialInStock is 0 or missing, an amount above
    ''' hdfStockOnHand is rejected with an alert. Action=2 adds a row, and Action=3 updates the row
    ''' at hdfIndexList. Any exception is shown in msgResponse.
    ''' </summary>
    Protected Sub btnSaveMaterial_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveMaterial.ServerClick
        Try
            Dim CanOverTransfer As Integer
            Dim msg As String = ""
            Dim TransferAmount As Decimal = Nothing
            Dim dtProperty As New DataTable

            If IsNumeric(txtAmount.Text) Then
                TransferAmount = CType(txtAmount.Text, Decimal)
            End If

            dtProperty = objDB.List("SELECT AllowTranferWhenNoMaterialInStock FROM property", objCnn)

            If dtProperty.Rows.Count > 0 Then
                CanOverTransfer = CType(dtProperty.Rows(0).Item("AllowTranferWhenNoMaterialInStock"), Integer)
            Else
                CanOverTransfer = 0
            End If

            If CanOverTransfer = 0 Then
                ' Example: with hdfStockOnHand "5.00", an amount of 6 is refused and nothing is
                ' saved.
                If TransferAmount > hdfStockOnHand.Value Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "StockAlert", "alert('! สต๊อกสินค้าไม่เพียงพอต่อการโอนย้าย กรุณาตรวจสอบสต๊อกสินค้าอีกครั้ง');", True)
                    Exit Sub
                End If
            End If

            If Request.QueryString("Action") = 2 Then
                If AddMaterialInDocDetial(CType(hdfMaterialID.Value, Integer), TransferAmount, RetrieveUnitLargeIDFromUnitCombo(ddlUnit.SelectedValue), lbMaterialStock.Text, msg) Then
                    Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                Else
                    msgResponse.Text = msg
                    CheckForWorkingDocument(staffID, msg)
                End If
            Else
                If Request.QueryString("Action") = 3 Then
                    ' In compare mode with a positive percentage, the edited amount may exceed the
                    ' request by at most that percentage. Example: request 20 at 10 percent gives
                    ' a limit of 20 × 110 ÷ 100 = 22, so 23 is refused and focus returns to the
                    ' amount box.
                    If docTypeProperty.IsUseCompareForm AndAlso docTypeProperty.CanReceiveAmountUpToPercent > 0 Then
                        Dim maxUpToAmuont As Decimal = hdfCompareRequestAmount.Value * (100 + docTypeProperty.CanReceiveAmountUpToPercent) / 100

                        If TransferAmount > maxUpToAmuont Then
                            ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & msgTransferUpToAmount & "');", True)

                            txtAmount.Focus()

                            Exit Sub
                        End If
                    End If

                    If UpdateMaterialInDocDetial(CType(hdfIndexList.Value, Integer), CType(hdfMaterialID.Value, Integer), TransferAmount, RetrieveUnitLargeIDFromUnitCombo(ddlUnit.SelectedValue), lbMaterialStock.Text, msg) Then
                        Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    Else
                        msgResponse.Text = msg
                        CheckForWorkingDocument(staffID, msg)
                    End If
                End If
            End If
        Catch ex As Exception
            msgResponse.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Leaves row-edit mode by redirecting to Action=2 without ModeEdit, so the edited row
    ''' reappears in the table.
    ''' </summary>
    Protected Sub btnCancelMaterial_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelMaterial.ServerClick
        Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
    End Sub

    ''' <summary>
    ''' Approval needs at least one row. With enough stock, the header is saved and then approved,
    ''' so edits made on screen are stored first. With too little stock, the shortage window is
    ''' opened. If over-transfer is allowed, the document is still saved and approved.
    ''' </summary>
    Protected Sub btnAppove_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAppove.ServerClick
        Dim msg As String = ""
        Dim docID As Integer = 0
        Dim docShopID As Integer = 0
        Dim dtMaterialInStock As List(Of MaterialTransferAndCurrentAmount_Data)

        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docID = CType(hdfDocumentID.Value, Integer)
            docShopID = CType(hdfDocumentShopID.Value, Integer)
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then docID = CType(Request.QueryString("DocumentID"), Integer)
            If Not Request.QueryString("DocumentShopID") Is Nothing Then docShopID = CType(Request.QueryString("DocumentShopID"), Integer)
        End If

        dtMaterialInStock = New List(Of MaterialTransferAndCurrentAmount_Data)
        If LoadNewDocument(docShopID, docID, 0, 0, msg) Then
            Dim currentDocument As Document_Data

            If docTypeProperty.IsUseCompareForm Then
                currentDocument = docTransferCompareData.MainDocument
            Else
                currentDocument = docTransferData
            End If

            ' An empty document gets the localised check-material alert, with single quotes
            ' removed so the message cannot break the script string.
            If currentDocument.DocDetailList.Count > 0 Then
                If CheckMaterialInSockForTransfer(dtMaterialInStock) Then
                    If SaveDocument(msg) Then
                        If ApproveDocument(msg) Then
                            Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                        Else
                            msgResponse.Text = msg
                            CheckForWorkingDocument(staffID, msg)
                        End If
                    Else
                        msgResponse.Text = msg
                        CheckForWorkingDocument(staffID, msg)
                    End If
                Else
                    Dim dtProperty As New DataTable
                    Dim CanOverTransfer As Integer

                    dtProperty = objDB.List("SELECT AllowTranferWhenNoMaterialInStock FROM property", objCnn)

                    If dtProperty.Rows.Count > 0 Then
                        CanOverTransfer = CType(dtProperty.Rows(0).Item("AllowTranferWhenNoMaterialInStock"), Integer)
                    Else
                        CanOverTransfer = 0
                    End If

                    ' Registered under its own key so it can sit next to the "Approved" script
                    ' below in the same response.
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", "window.open('MaterialInSockForTransfer.aspx?Action=1&DocumentID=" & hdfDocumentID.Value &
                                                        "&DocumentShopID=" & hdfDocumentShopID.Value &
                                                        "&selInvID=" & ddlInv.SelectedValue &
                                                        "&selToInvID=" & ddlToInv.SelectedValue & pms_url &
                                                        "','_blank','location=1,status=1,scrollbars=1,width=800,height=600')", True)

                    If CanOverTransfer <> 0 Then
                        If SaveDocument(msg) AndAlso ApproveDocument(msg) = True Then
                            ' A client-side navigation is used here instead of Response.Redirect,
                            ' so the shortage window script registered above still reaches the
                            ' browser.
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "Approved", vbLf & "window.location.href = 'TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "';", True)
                        Else
                            msgResponse.Text = msg
                            CheckForWorkingDocument(staffID, msg)
                        End If
                    End If
                End If
            Else
                ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & msgCheckMaterial.Replace("'", "") & "');", True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Checked boxes that share the name chk are posted as one comma-joined string. Example:
    ''' "12,15" becomes {12, 15}, and "12" becomes {12}. The array grows one element per value.
    ''' Deletion runs for Action 2 or 3 and then redirects to Action=2.
    ''' </summary>
    Protected Sub btnDelete_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.ServerClick
        Dim docDetailIds() As Integer
        Dim resultText As String = ""

        Dim chkList As String = Request.Form("chk")

        If Not chkList = "" Then
            If chkList.IndexOf(",") >= 0 Then
                Dim strs() As String = chkList.Split(","c)

                docDetailIds = New Integer() {}
                For i As Integer = 0 To strs.Length - 1
                    ReDim Preserve docDetailIds(docDetailIds.Length)
                    docDetailIds(docDetailIds.Length - 1) = CType(strs(i), Integer)
                Next
            Else
                docDetailIds = New Integer() {}
                ReDim Preserve docDetailIds(docDetailIds.Length)
                docDetailIds(docDetailIds.Length - 1) = CType(chkList, Integer)
            End If
        Else
            docDetailIds = New Integer() {}
        End If

        If docDetailIds.Count() > 0 Then
            If Request.QueryString("Action") = 2 Then
                If DeleteMaterialInDocDetail(docDetailIds, resultText) Then
                    Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                Else
                    msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText)
                End If
            Else
                If Request.QueryString("Action") = 3 Then
                    If DeleteMaterialInDocDetail(docDetailIds, resultText) Then
                        Response.Redirect("TransferDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    Else
                        msgResponse.Text = resultText
                        CheckForWorkingDocument(staffID, resultText)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the destination list whenever the source changes, so the chosen pair comes from the
    ''' lists offered for that source.
    ''' </summary>
    Protected Sub ddlInv_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlInv.SelectedIndexChanged
        ToShopInfo(0, CType(ddlInv.SelectedValue, Integer))
    End Sub

    ''' <summary>
    ''' Opens the request-document search with Action=4, the same value Page_Load uses to create a
    ''' document from an existing one.
    ''' </summary>
    Protected Sub btnSearchRequestDocument_ServerClick(sender As Object, e As EventArgs) Handles btnSearchRequestDocument.ServerClick
        Dim msg As String = ""
        msg = "window.open('SearchTranferOrRequestDocument.aspx?Action=4&RequestFormID=TransferDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&selToInvID=" & ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
    End Sub

    ''' <summary>
    ''' The report page depends on ReceiveSetting. Both report URLs get the document IDs, pms_url
    ''' and a UseCompareForm flag of 1 or 0. The second report also gets the chosen inventories.
    ''' </summary>
    Protected Sub btnPrint_ServerClick(sender As Object, e As EventArgs) Handles btnPrint.ServerClick
        Dim msg As String = ""
        Dim canPrintReport As Integer = 1
        Dim intUseCompareForm As Integer
        If docTypeProperty.IsUseCompareForm Then
            intUseCompareForm = 1
        Else
            intUseCompareForm = 0
        End If

        If ReceiveSetting.PrintDefaultCystalOrPrintOtherCystal = 1 Then
            msg = "window.open('Report/CrDocRequestAndTransfer.aspx?docID=" & hdfDocumentID.Value &
                "&docShopID=" & hdfDocumentShopID.Value &
                "&docTypeID=" & DocumentTypeID &
                pms_url & "&UseCompareForm=" & intUseCompareForm &
                "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Else
            msg = "window.open('Report/CRReportTransferDocument.aspx?viewRPT=1&DocumentID=" & hdfDocumentID.Value &
            "&DocumentShopID=" & hdfDocumentShopID.Value &
            "&selInvID=" & ddlInv.SelectedValue &
            "&selToInvID=" & ddlToInv.SelectedValue &
            pms_url & "&UseCompareForm=" & intUseCompareForm &
            "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        End If

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
    End Sub

#End Region

    ''' <summary>
    ''' Passes the current Action through to the search window along with the document IDs.
    ''' </summary>
    Protected Sub btnSearchMaterial_ServerClick(sender As Object, e As EventArgs) Handles btnSearchMaterial.ServerClick
        If checkConHQ Then
            Dim msg As String = ""
            msg = "window.open('SearchMaterials.aspx?Action=" & Request.QueryString("Action") & "&RequestFormID=TransferDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
        End If
    End Sub

    ''' <summary>
    ''' First shows the stock text packed into the selected unit value. It then reloads the document
    ''' and rebuilds the unit list with that unit selected, which recalculates hdfStockOnHand.
    ''' tmpAmount is reused as the load's result text after its value has already been copied to the
    ''' label.
    ''' </summary>
    Protected Sub ddlUnit_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlUnit.SelectedIndexChanged
        Dim tmpUnitLargeID As Integer = Nothing
        Dim tmpAmount As String = ""
        RetrieveAllUnitValueFromUnitCombo(ddlUnit.SelectedValue, tmpUnitLargeID, tmpAmount)
        lbMaterialStock.Text = tmpAmount
        If LoadNewDocument(CType(hdfDocumentShopID.Value, Integer), CType(hdfDocumentID.Value, Integer), 0, 0, tmpAmount) Then UnitName(FocusControl.Unit, CType(hdfDocDetailID.Value, Integer), CType(hdfMaterialID.Value, Integer), tmpUnitLargeID, hdfDocumentShopID.Value)
    End Sub

    ''' <summary>
    ''' Opens template selection with Action=5, the value Page_Load uses to build a document from a
    ''' template.
    ''' </summary>
    Protected Sub btnCreateDocumentfromTemplate_ServerClick(sender As Object, e As EventArgs) Handles btnCreateDocumentfromTemplate.ServerClick
        Dim msg As String = ""
        msg = "window.open('SearchDocumentTemplate.aspx?Action=5&RequestFormID=TransferDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
    End Sub

    ''' <summary>
    ''' Opens the multi-row editor with Action=6 and DisplayCurrentStock=1, passing the current
    ''' document IDs and pms_url.
    ''' </summary>
    Protected Sub cmdEditMultipleDocDetail_ServerClick(sender As Object, e As EventArgs) Handles cmdEditMultipleDocDetail.ServerClick
        Dim msg As String = ""
        msg = "window.open('DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=TransferDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & _
              "&DisplayCurrentStock=1" & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", msg, True)
    End Sub
End Class
