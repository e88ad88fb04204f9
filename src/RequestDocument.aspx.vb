#Region "Namespace"

Imports System.Configuration
Imports MySql.Data.MySqlClient
Imports pRoMiSeLanguage
Imports POSMySQL.POSControl
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL.POSControl.UtilityFunction
Imports POSMySQL.POSControl.FormatClass
Imports ClsWebInventory
Imports POSInventoryPOROModule
Imports System.Text
Imports System.Web.UI.WebControls

#End Region

''' <summary>
''' Code-behind for the request document page: creating, loading, editing, saving, approving,
''' cancelling and printing a document and its material detail rows. The document is not kept
''' between postbacks. Each request rebuilds its context from the query string (LangID, StaffID,
''' StaffRoleID, DocumentTypeID, InvenID, Action, DocumentID, DocumentShopID) and from hidden
''' fields, then reloads the document through objInv before acting on it.
''' </summary>
Public Class Inventory_RequestDocument
    Inherits System.Web.UI.Page

#Region "Class defines"

    ''' <summary>
    ''' Helper and connection for the local database. Page_Load replaces objCnn with the result of
    ''' objDB.EstablishConnection, and Page_Unload closes it.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    Private objCnn As New MySqlConnection
    Private xUtilsFunc As New UtilityFunction
    Private formatObject As New FormatClass
    ''' <summary>
    ''' Decimal zero kept in a field so it can be formatted with MaterialQtyFormat when a material
    ''' lookup finds nothing and the amount box is reset.
    ''' </summary>
    Private Zero As Decimal = 0

#End Region

#Region "Class variables"

    ''' <summary>
    ''' Working document for this request. Page_Load creates it empty; LoadNewDocument,
    ''' CreateNewDocument and CheckForWorkingDocument fill it through objInv, and ShowReport and
    ''' DisableButton render from it. Because it starts empty on every postback, each handler
    ''' reloads it before using it.
    ''' </summary>
    Private docData As Document_Data
    Dim docTypeProperty As DocumentTypeProperty_Data
    ''' <summary>
    ''' Inventory module that handles document operations and most list lookups. Page_Load binds it
    ''' to either the remote connection or the local one, so it must be set before
    ''' InitialDocumentFormFromDocumentTypeProperty, ShopInfo or ToShopInfo run.
    ''' </summary>
    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule
    ''' <summary>
    ''' Culture used when formatting quantities. Page_Load sets it to en-US, so amounts render with
    ''' the same separators whatever the server culture is.
    ''' </summary>
    Private InvC As System.Globalization.CultureInfo
    ''' <summary>
    ''' Source inventory ID taken from the InvenID query value. A value of 1 selects the
    ''' headHQOrBranch = 0 path, where the local connection is used directly.
    ''' </summary>
    Dim InvId As Integer = 1
    Dim toInvID As Integer = 0
    Private langID As Integer = 1
    Private staffID As Integer = 2
    Private staffRoleID As Integer = 2
    ''' <summary>
    ''' Year range passed to DropDownListDate.Year for both the document and due year lists.
    ''' Page_Init, which runs before Page_Load, sets it from AppSettings, or to 5 when the setting
    ''' is missing or not numeric.
    ''' </summary>
    Private startYearInCombo As Integer
    Private endYearInCombo As Integer
    Private ListLangData As New List(Of Language_Data)
    ''' <summary>
    ''' Query-string tail (LangID, StaffID, StaffRoleID, DocumentTypeID, InvenID, later
    ''' headHQOrBranch) appended to every redirect and new-window URL, so the next request passes
    ''' the same checks in Page_Load.
    ''' </summary>
    Dim pms_url As String = ""

    ''' <summary>
    ''' Confirmation and alert texts that SetLanguage reads from group 5 of the language file.
    ''' DisableButton places them in confirm scripts, Page_Load shows msgCheckHQ, and
    ''' btnAppove_ServerClick alerts msgCheckMaterial. They stay empty if SetLanguage fails before
    ''' reaching them.
    ''' </summary>
    Private msgSave As String = ""
    Private msgApprove As String = ""
    Private msgCancel As String = ""
    Private msgDelete As String = ""
    Private msgCheckHQ As String = ""
    Private msgCheckMaterial As String = ""


    ''' <summary>
    ''' Default only; Page_Load overwrites it from the DocumentTypeID query value or redirects to
    ''' logout when that value is missing.
    ''' </summary>
    Private DocumentTypeID As Integer = 17
    ''' <summary>
    ''' 0 when InvenID is 1, otherwise 1. When it is 1, Page_Load tries to bind objInv to a
    ''' separately configured server before anything else uses objInv. It is also appended to
    ''' pms_url.
    ''' </summary>
    Private headHQOrBranch As Integer = 0
    ''' <summary>
    ''' Tells which input triggered a render. ShowReport and SetMaterialInControl use it to move
    ''' focus: Amount moves to the unit list and Unit to the save button. Initail marks a plain load
    ''' with no focus move.
    ''' </summary>
    Enum FocusControl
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
    ''' Set to False when the remote server could not be reached or connecting threw. Page_Load then
    ''' stops before loading a document, and the postback handlers that test it return at once.
    ''' Event handlers run after Page_Load, so they see the value set earlier in the same request.
    ''' </summary>
    Dim checkConHQ As Boolean = True
    Private objDBHQ As New POSMySQL.POSControl.CDBUtil
    Private objCnnHQ As New MySqlConnection
    Private IPServer As String = ""
    Private DBName As String = ""
    ''' <summary>
    ''' Property values from Shops.GetPropertyValue. Its PrintDefaultCystalOrPrintOtherCystal flag
    ''' decides both the default due date and which report page btnPrint opens.
    ''' </summary>
    Private ReceiveSetting As New ClsWebInventory.PropertyValue_Data
    ''' <summary>
    ''' Result of Documents.CheckRequestOnlineMode. 1 takes the database name and server from the
    ''' first IPConnection row; any other value takes them from the DBName and DBServer app
    ''' settings.
    ''' </summary>
    Private onlineMode As Integer = 1
    ''' <summary>
    ''' Mirrors objInv.AuthorizeWindowWhenApproveDocument as 1 or 0. DisableButton uses it to choose
    ''' between confirm prompts and an onclick that returns false for the approve and cancel
    ''' buttons.
    ''' </summary>
    Private propertyAuthoizeWindows As Integer = 0
#End Region


#Region "Page Load & Function"

    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("StartYearInCombo")) = True Then
            startYearInCombo = CInt(System.Configuration.ConfigurationManager.AppSettings("StartYearInCombo"))
        Else
            startYearInCombo = 5
        End If

        If IsNumeric(System.Configuration.ConfigurationManager.AppSettings("EndYearInCombo")) = True Then
            endYearInCombo = CInt(System.Configuration.ConfigurationManager.AppSettings("EndYearInCombo"))
        Else
            endYearInCombo = 5
        End If

    End Sub


    ''' <summary>
    ''' Runs on every request. It redirects to logout unless the user is authenticated and LangID,
    ''' StaffID, StaffRoleID and DocumentTypeID are all numeric, then chooses the database for
    ''' objInv. On the first (non-postback) load it also fills the header lists and dispatches on
    ''' Action. Postbacks stop after setup and leave document loading to the event handlers.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If User.Identity.IsAuthenticated = True Then
            Documents.ClickOnceButton(Me.Page, btnSaveMaterial)

            objCnn = objDB.EstablishConnection

            ' Response.Redirect with one argument ends the response, so a bad value stops
            ' Page_Load here. And (not AndAlso) still evaluates IsNumeric, which returns False for
            ' Nothing, so a missing key also takes the redirect branch.
            If Not Request.QueryString("LangID") Is Nothing And IsNumeric(Request.QueryString("LangID")) Then
                langID = CInt(Request.QueryString("LangID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("StaffID") Is Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("StaffRoleID") Is Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            If Not Request.QueryString("DocumentTypeID") Is Nothing And IsNumeric(Request.QueryString("DocumentTypeID")) Then
                DocumentTypeID = CInt(Request.QueryString("DocumentTypeID"))
            Else
                Response.Redirect("../logout.aspx")
            End If

            ' InvenID is copied raw, while the others are the parsed integers. For example,
            ' LangID=2, StaffID=7, StaffRoleID=3, DocumentTypeID=17 and InvenID=4 give
            ' "&LangID=2&StaffID=7&StaffRoleID=3&DocumentTypeID=17&InvenID=4".
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&DocumentTypeID=" & DocumentTypeID & "&InvenID=" & Request.QueryString("InvenID")


            Dim resultText As String = ""
            msgResponse.Text = ""

            Dim shopData As New List(Of Shop_Data)
            Shops.InventoryDefault(objDB, objCnn, staffRoleID, shopData, resultText)
            InvId = Request.QueryString("InvenID")
            If Request.QueryString("InvenID") = 1 Then
                headHQOrBranch = 0
            Else
                headHQOrBranch = 1
            End If

            ' Read before the first-load block, because both the due-date default and the print
            ' target depend on it.
            ReceiveSetting = Shops.GetPropertyValue(objDB, objCnn)

            pms_url = pms_url & "&headHQOrBranch=" & headHQOrBranch

            ' Must run before DisableButton, which embeds the msg texts in the confirm scripts,
            ' and before the remote check, which may show msgCheckHQ.
            SetLanguage()

            xUtilsFunc.FormatParam(formatObject, langID, objCnn)
            InvC = New System.Globalization.CultureInfo("en-US")
            ' Fresh empty document. On postbacks it stays empty until a handler calls
            ' LoadNewDocument. The failure paths of the remote check render it as-is.
            docData = New Document_Data

            Dim todue As Date
            ' The due default is computed only on first load, and only first-load blocks read it.
            ' Example with the setting at 1: opening a type 1002 page on the 30th of a 30-day
            ' month gives a due date of the 2nd of the next month; any other type gives the 1st.
            ' With the setting off, todue is today, but the due lists get -1 instead.
            If Not Page.IsPostBack Then
                If ReceiveSetting.PrintDefaultCystalOrPrintOtherCystal = 1 Then
                    If DocumentTypeID = 1002 Then
                        todue = Now.AddDays(2)
                    Else
                        todue = Now.AddDays(1)
                    End If
                Else
                    todue = Date.Now
                End If
            End If

            'Start Connect HQ or Branch
            If headHQOrBranch = 1 Then
                ' Runs only for non-HQ inventories. When onlineMode is 1, the list from
                ' Shops.GetIPConnection must hold at least one row, because IPConData(0) is
                ' indexed directly.
                Dim IPConData As List(Of IPConnection_Data) = Shops.GetIPConnection(objDB, objCnn, 1, resultText)
                onlineMode = Documents.CheckRequestOnlineMode(objDB, objCnn, 17)
                If onlineMode = 1 Then
                    DBName = IPConData(0).DatabaseName
                    IPServer = IPConData(0).IPConnection
                Else
                    DBName = ConfigurationManager.AppSettings("DBName")
                    IPServer = ConfigurationManager.AppSettings("DBServer")
                End If
                ' A connection is attempted only when both the server address and the database
                ' name are non-empty.
                If DBName <> "" And IPServer <> "" Then
                    Try


                        ' Reachability is tested with Shops.PingHost before connecting. On
                        ' success, objInv works against the remote database for the rest of the
                        ' request, so every document read and write made through objInv on this
                        ' page goes there.
                        If Shops.PingHost(IPServer) = True Then
                            objCnnHQ = objDBHQ.EstablishConnection(IPServer, DBName)
                            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDBHQ, objCnnHQ, staffID, InvId, langID)
                            ' Lets Page_Load continue into document-type setup and the Action
                            ' dispatch against the remote database.
                            checkConHQ = True
                        Else

                            ' Unreachable host: objInv falls back to the local connection so that
                            ' ShopInfo and ToShopInfo can still fill the inventory lists. On first
                            ' load the header is filled as usual; then every document button is
                            ' disabled and msgCheckHQ is shown.
                            objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
                            If Not Page.IsPostBack Then
                                ShowYear(0)
                                RdoDocs_DdlYear.SelectedValue = Now.Year
                                ShowDueYear()

                                ShowMonth(0)
                                RdoDocs_DdlMonth.SelectedValue = Now.Month
                                ShowDueMonth()

                                ShowDay(0)
                                RdoDocs_DdlDay.SelectedValue = Now.Day
                                ShowDueDay()

                                If ReceiveSetting.PrintDefaultCystalOrPrintOtherCystal = 1 Then
                                    RdoDues_DdlYear.SelectedValue = todue.Year
                                    RdoDues_DdlMonth.SelectedValue = todue.Month
                                    RdoDues_DdlDay.SelectedValue = todue.Day
                                Else
                                    RdoDues_DdlYear.SelectedValue = -1
                                    RdoDues_DdlMonth.SelectedValue = -1
                                    RdoDues_DdlDay.SelectedValue = -1
                                End If

                                If InvId = 1 Then
                                    ShopInfo(0)
                                Else
                                    ShopInfo(InvId)
                                End If

                                ToShopInfo(0, CInt(ddlInv.SelectedValue))
                            End If

                            msgResponse.Text = msgCheckHQ
                            checkConHQ = False
                            btnCreateDocument.Disabled = True
                            btnSeachDocument.Disabled = True
                            btnSave.Disabled = True
                            btnAppove.Disabled = True
                            btnCancelDocment.Disabled = True
                            btnPrint.Disabled = True
                            ' Renders the empty document so the status label, dates and footer
                            ' still display. checkConHQ is already False, so Page_Load exits right
                            ' after this block.
                            ShowReport(docData, FocusControl.Initail)
                            btnCreateDocumentfromTemplate.Disabled = True
                        End If
                    Catch ex As Exception
                        ' Same fallback as the unreachable-host branch, used when PingHost,
                        ' EstablishConnection or the module constructor throws. The exception text
                        ' itself is not displayed.
                        objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
                        If Not Page.IsPostBack Then
                            ShowYear(0)
                            RdoDocs_DdlYear.SelectedValue = Now.Year
                            ShowDueYear()

                            ShowMonth(0)
                            RdoDocs_DdlMonth.SelectedValue = Now.Month
                            ShowDueMonth()

                            ShowDay(0)
                            RdoDocs_DdlDay.SelectedValue = Now.Day
                            ShowDueDay()

                            If ReceiveSetting.PrintDefaultCystalOrPrintOtherCystal = 1 Then
                                RdoDues_DdlYear.SelectedValue = todue.Year
                                RdoDues_DdlMonth.SelectedValue = todue.Month
                                RdoDues_DdlDay.SelectedValue = todue.Day
                            Else
                                RdoDues_DdlYear.SelectedValue = -1
                                RdoDues_DdlMonth.SelectedValue = -1
                                RdoDues_DdlDay.SelectedValue = -1
                            End If

                            If InvId = 1 Then
                                ShopInfo(0)
                            Else
                                ShopInfo(InvId)
                            End If

                            ToShopInfo(0, CInt(ddlInv.SelectedValue))
                        End If

                        msgResponse.Text = msgCheckHQ
                        checkConHQ = False
                        btnCreateDocument.Disabled = True
                        btnSeachDocument.Disabled = True
                        btnSave.Disabled = True
                        btnAppove.Disabled = True
                        btnCancelDocment.Disabled = True
                        btnPrint.Disabled = True
                        btnCreateDocumentfromTemplate.Disabled = True
                        ShowReport(docData, FocusControl.Initail)
                    End Try

                End If

            Else
                ' HQ inventory (InvenID 1): the local connection is used directly with no
                ' reachability check, so checkConHQ stays True.
                objInv = New POSInventoryPOROModule.POSInventoryPOROModule(objDB, objCnn, staffID, InvId, langID)
                checkConHQ = True

            End If


            ' Stops before document-type setup and the Action dispatch when the remote server is
            ' unavailable. The disabled buttons and message set above are what the user sees.
            If Not checkConHQ Then Exit Sub
            'End Connect HQ

            InitialDocumentFormFromDocumentTypeProperty()
            ' First load only. The document date lists are filled completely so SelectedValue can
            ' pick today's year, month and day, and the due lists are filled completely as well.
            If Page.IsPostBack = False Then

                '*** Set Default Date
                ShowYear(0)
                RdoDocs_DdlYear.SelectedValue = Now.Year
                ShowDueYear()

                ShowMonth(0)
                RdoDocs_DdlMonth.SelectedValue = Now.Month
                ShowDueMonth()

                ShowDay(0)
                RdoDocs_DdlDay.SelectedValue = Now.Day
                ShowDueDay()
                '*** Set Default Due
                If ReceiveSetting.PrintDefaultCystalOrPrintOtherCystal = 1 Then
                    ' With the setting at 1, the due lists take todue. Otherwise -1 is selected,
                    ' which SaveDocument treats as no due date, so the due lists must contain an
                    ' item with value -1.
                    RdoDues_DdlYear.SelectedValue = todue.Year
                    RdoDues_DdlMonth.SelectedValue = todue.Month
                    RdoDues_DdlDay.SelectedValue = todue.Day
                Else
                    RdoDues_DdlYear.SelectedValue = -1
                    RdoDues_DdlMonth.SelectedValue = -1
                    RdoDues_DdlDay.SelectedValue = -1
                End If

                If InvId = 1 Then
                    ShopInfo(0)
                Else
                    ShopInfo(InvId)
                End If

                ' selShop 0 makes ToShopInfo fill the destination list for the chosen source
                ' without forcing a particular destination.
                ToShopInfo(0, CInt(ddlInv.SelectedValue))

                ' Dispatch on Action. 1 opens DocumentID, falling back to the staff's working
                ' document. 2 opens it for adding rows and focuses the code box. 3 opens it for
                ' editing one row, but only with ModeEdit. 4 opens it with the header and button
                ' areas hidden. 5 builds a document from a template and redirects to Action 1.
                ' With no Action, the working document is shown.
                If Not Request.QueryString("Action") Is Nothing Then
                    If IsNumeric(Request.QueryString("Action")) = True Then
                        If Request.QueryString("Action") = 1 Then
                            ' The query values are converted implicitly, so DocumentID must be
                            ' numeric here. A value of 0 or less names no document, and the
                            ' working-document check is used instead.
                            If Request.QueryString("DocumentID") > 0 Then
                                If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
                                    DisableButton(docData)
                                    ShowReport(docData, FocusControl.Initail)
                                Else
                                    CheckForWorkingDocument(staffID, resultText, docData)
                                End If
                            Else
                                CheckForWorkingDocument(staffID, resultText, docData)
                            End If

                        ElseIf Request.QueryString("Action") = 2 Then
                            If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
                                DisableButton(docData)
                                ShowReport(docData, FocusControl.Initail)
                                ' With ModeEdit present nothing is focused here. Without it, the
                                ' material code box gets focus so a new row can be typed.
                                If Not Request.QueryString("ModeEdit") Is Nothing Then
                                Else
                                    txtCode.Focus()
                                End If
                            Else
                                msgResponse.Text = resultText
                                CheckForWorkingDocument(staffID, resultText, docData)
                            End If
                        ElseIf Request.QueryString("Action") = 3 Then
                            ' Without ModeEdit, Action 3 loads nothing and the page keeps the
                            ' defaults set above.
                            If Not Request.QueryString("ModeEdit") Is Nothing Then
                                If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), 0, 0, resultText) = True Then
                                    DisableButton(docData)
                                    ShowReport(docData, FocusControl.Initail)
                                Else
                                    msgResponse.Text = resultText
                                    CheckForWorkingDocument(staffID, resultText, docData)
                                End If
                            End If
                        ElseIf Request.QueryString("Action") = 4 Then
                            If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
                                DisableButton(docData)
                                ShowReport(docData, FocusControl.Initail)
                                ' Hiding xHeader and xButton leaves only the rendered document.
                                ' DisableButton has still set the button states, but the buttons
                                ' are not displayed.
                                xHeader.Style.Add("display", "none")
                                xButton.Style.Add("display", "none")
                            Else
                                msgResponse.Text = resultText
                                CheckForWorkingDocument(staffID, resultText, docData)
                            End If

                        ElseIf Request.QueryString("Action") = 5 Then
                            ' Here DocumentID and DocumentShopID name the template, not a
                            ' document. On success, CreateNewDocument has stored the new
                            ' document's IDs in the hidden fields, and the redirect passes them as
                            ' Action 1 so the next load opens the new document.
                            If CreateNewDocument(Request.QueryString("DocumentID"), Request.QueryString("DocumentShopID"), resultText) = True Then
                                Response.Redirect("RequestDocument.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                            Else
                                msgResponse.Text = resultText
                                CheckForWorkingDocument(staffID, resultText, docData)
                            End If


                        End If
                    End If
                Else
                    ' No Action: CheckForWorkingDocument resumes the staff's working document, or
                    ' cancels it and shows a blank one if it is still at status 0.
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If

            End If

        Else
            Response.Redirect("../logout.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Applies document-type rules to the toolbar before any document is shown. It calls objInv, so
    ''' it must run after Page_Load has bound objInv.
    ''' </summary>
    Private Sub InitialDocumentFormFromDocumentTypeProperty()


        'btnCreateDocumentfromTemplate
        If objInv.HasTemplateForThisDocumentType(17) = False Then
            ' The template button is hidden when objInv reports no template for type 17.
            btnCreateDocumentfromTemplate.Style.Add("display", "none")
        End If

        ' Kept in docTypeProperty. A nonzero NewDocumentOnlyFromTemplate hides plain creation,
        ' leaving the template button as the way to start a document.
        docTypeProperty = objInv.GetDocumentTypePropertyData(25)

        If docTypeProperty.NewDocumentOnlyFromTemplate <> 0 Then
            btnCreateDocument.Style.Add("display", "none")
        End If

        If docTypeProperty.CanEditDocDetailOnlyAmount = 1 Then
        End If

        If objInv.CanEditMultipleDocDetail = False Then
            cmdEditMultipleDocDetail.Style.Add("display", "none")
        End If

        ' The flag goes both to propertyAuthoizeWindows, for DisableButton, and to the
        ' hdfAuthoizeWindows hidden field, so the rendered page carries it too.
        If objInv.AuthorizeWindowWhenApproveDocument = True Then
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
    ''' Fills button captions, labels and message texts from Resources\Language02.xml through
    ''' ListLangInfo, reading groups 1, 2, 3 and 5 of screen 10005 for langID. Entries are taken by
    ''' position, so the file order must match the controls here. Any exception, such as a missing
    ''' file or a short list, is swallowed. Controls after the failing index then keep their markup
    ''' text, and later msg fields stay empty.
    ''' </summary>
    Sub SetLanguage()
        Try
            Dim aFileName, appPath As String
            aFileName = "Language02.xml"
            appPath = Request.PhysicalApplicationPath
            appPath &= "\Resources\"
            appPath &= aFileName

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10005, 1, -1, langID, appPath)
            btnCreateDocument.InnerText = ListLangData(0).Lang
            btnSeachDocument.InnerText = ListLangData(1).Lang
            btnSave.InnerText = ListLangData(2).Lang
            btnAppove.InnerText = ListLangData(3).Lang
            btnCancelDocment.InnerText = ListLangData(4).Lang
            btnPrint.InnerText = ListLangData(5).Lang
            btnSaveMaterial.InnerText = ListLangData(6).Lang
            btnCancelMaterial.InnerText = ListLangData(7).Lang
            btnDelete.InnerText = ListLangData(8).Lang
            btnReload.InnerText = ListLangData(9).Lang
            btnCreateDocumentfromTemplate.InnerText = ListLangData(10).Lang
            ' Index 11 is read through GetLangText with a default English caption, rather than by
            ' direct indexing like the entries above.
            cmdEditMultipleDocDetail.InnerText = ClsWebInventory.InventoryUtil.GetLangText(ListLangData, 11, "Edit Multiple Detail")


            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10005, 2, -1, langID, appPath)
            lb1.Text = ListLangData(0).Lang
            lb2.Text = ListLangData(1).Lang
            lb3.Text = ListLangData(2).Lang
            lb4.Text = ListLangData(3).Lang
            lb5.Text = ListLangData(4).Lang
            lb6.Text = ListLangData(5).Lang
            lb7.Text = ListLangData(6).Lang
            lb8.Text = ListLangData(7).Lang
            lt.Text = ListLangData(8).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10005, 3, -1, langID, appPath)
            lh1.Text = ListLangData(0).Lang
            lh2.Text = ListLangData(1).Lang
            lh3.Text = ListLangData(2).Lang
            lh4.Text = ListLangData(3).Lang

            ListLangData = pRoMiSeLanguage.pRoMiSeLanguage.ListLangInfo(10005, 5, -1, langID, appPath)
            msgSave = ListLangData(0).Lang
            msgApprove = ListLangData(1).Lang
            msgCancel = ListLangData(2).Lang
            msgDelete = ListLangData(3).Lang
            msgCheckHQ = ListLangData(4).Lang
            msgCheckMaterial = ListLangData(5).Lang

            ' For document type 1002, the title label set from the language list is replaced with
            ' a fixed text.
            If DocumentTypeID = 1002 Then
                lt.Text = "ใบขอเบเกอรี"
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Renders objDocData into the form: status label, source and destination inventory, dates,
    ''' note and reference, the detail table, a footer of staff names, and the material editor. Rows
    ''' before the edited row go to the tr1 literal, rows after it go to tr2, and the edited row
    ''' itself seeds the editor. actionBy decides where focus goes.
    ''' </summary>
    Public Sub ShowReport(ByVal objDocData As Document_Data, ByVal actionBy As FocusControl)
        Dim resultText As String = ""
        Dim rowStyle As Integer = 0

        'edit materail varaible
        Dim FirstRow As Integer = 0
        Dim editDocDetailID As Integer = 0
        Dim controlColor As String = ""

        Dim alreadyShowMaterial As Boolean = False
        Dim initailMaterialCode As String = ""
        Dim initailUnitID As Integer = 0
        Dim initailAmount As Decimal = 0

        ' Status -1 means no document. Otherwise the label takes the text whose Value matches the
        ' status in Documents.Status(langID); if nothing matches, the label keeps its current
        ' text.
        If objDocData.DocumentStatus = -1 Then
            lbDocumentStatus.Text = "-"
        Else
            Dim DocStatus As List(Of ClsWebInventory.ListItem_Data)
            DocStatus = Documents.Status(langID)

            If DocStatus.Count > 0 Then
                Dim i As Integer = 0
                For i = 0 To DocStatus.Count - 1
                    If DocStatus(i).Value = objDocData.DocumentStatus Then
                        lbDocumentStatus.Text = DocStatus(i).Text
                        Exit For
                    End If
                Next
            End If
        End If


        'Bind Data for Transfer Document Form
        If objDocData.DocumentStatus > 0 Then
            ' Documents with status above 0 get single-entry date lists, because ShowYear(y),
            ' ShowMonth(m) and ShowDay(d) add only the matching item, so the date cannot be
            ' changed. The stored destination is selected only when ToShopInfo produced any items.
            ShopInfo(objDocData.DocumentShopID)
            ShowYear(objDocData.DocumentDate.Year)
            ShowMonth(objDocData.DocumentDate.Month)
            ShowDay(objDocData.DocumentDate.Day)

            ddlInv.SelectedValue = objDocData.DocumentShopID
            ToShopInfo(objDocData.DocumentToInventoryID, objDocData.DocumentShopID)
            If ddlToInv.Items.Count > 0 Then
                ddlToInv.SelectedValue = objDocData.DocumentToInventoryID
            End If

        Else


            ' Documents at status 0 or below. For the HQ inventory, the destination list is
            ' rebuilt with selShop 1. For other inventories, it is rebuilt only when the document
            ' names a shop, and destination value 1 is then selected whenever the list has items.
            If InvId = 1 Then
                ddlInv.SelectedValue = objDocData.DocumentShopID
                ToShopInfo(1, objDocData.DocumentShopID)
            Else
                If objDocData.DocumentShopID <> 0 Then
                    ddlInv.SelectedValue = objDocData.DocumentShopID
                    ToShopInfo(objDocData.DocumentToInventoryID, objDocData.DocumentShopID)
                End If

                If ddlToInv.Items.Count > 0 Then
                    ddlToInv.SelectedValue = 1
                End If
            End If

        End If

        lbDocumentName.Text = objDocData.DocumentTypeName
        lbDocumentNumber.Text = objDocData.DocumentNumber


        ' A date equal to Nothing (DateTime.MinValue) means the document has no date yet, so
        ' today's day, month and year are selected.
        If objDocData.DocumentDate = Nothing Then
            RdoDocs_DdlDay.SelectedValue = Now.Day
            RdoDocs_DdlMonth.SelectedValue = Now.Month
            RdoDocs_DdlYear.SelectedValue = Now.Year
        Else
            RdoDocs_DdlDay.SelectedValue = objDocData.DocumentDate.Day
            RdoDocs_DdlMonth.SelectedValue = objDocData.DocumentDate.Month
            RdoDocs_DdlYear.SelectedValue = objDocData.DocumentDate.Year
        End If

        txtInvoice.Text = objDocData.InvoiceRef

        txtNote.Text = objDocData.DocumentNote


        ' With no due date, only documents with status above 1 get the -1 "no due date" selection.
        ' Status 0 or 1 keeps the due default chosen in Page_Load.
        If objDocData.DueDate = Nothing Then
            If objDocData.DocumentStatus > 1 Then
                RdoDues_DdlDay.SelectedValue = -1
                RdoDues_DdlMonth.SelectedValue = -1
                RdoDues_DdlYear.SelectedValue = -1
            End If
        Else
            RdoDues_DdlDay.SelectedValue = objDocData.DueDate.Day
            RdoDues_DdlMonth.SelectedValue = objDocData.DueDate.Month
            RdoDues_DdlYear.SelectedValue = objDocData.DueDate.Year
        End If

        ' Action 2 and unrecognised Actions show save and delete; Action 3 swaps delete for
        ' cancel. Without an Action, the visibilities are left as the markup defines them.
        If Not Request.QueryString("Action") Is Nothing Then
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

        ' Header checkbox (class chks_11) for the row checkboxes (class chks_12). The row
        ' checkboxes share the name chk, which btnDelete_ServerClick reads from the posted form.
        chk.InnerHtml = " <input type=""checkbox"" id=""chks_11"" type=""checkbox"" class=""chks_11"">"

        Dim tr1Html As New System.Text.StringBuilder
        Dim tr2Html As New System.Text.StringBuilder
        Dim tfHtml As New System.Text.StringBuilder
        ' Delete is disabled when the document has no rows to select.
        If objDocData.DocDetailList.Count > 0 Then
            btnDelete.Disabled = False
        Else
            btnDelete.Disabled = True
        End If
        '*** Check Edit Material Process ***
        If objDocData.DocDetailList.Count > 0 Then
            ' Chooses the row being edited. A render for a picked material (selMaterial) with
            ' actionBy Initail uses -1, so no row is pulled into the editor. Otherwise ModeEdit
            ' supplies DocDetailID; without ModeEdit the ID stays 0.
            If Not Request.QueryString("selMaterial") Is Nothing Then
                Select Case actionBy
                    Case FocusControl.Initail
                        editDocDetailID = -1
                    Case Else
                        If Not Request.QueryString("ModeEdit") Is Nothing Then
                            editDocDetailID = Request.QueryString("DocDetailID")
                        End If
                End Select
            Else
                If Not Request.QueryString("ModeEdit") Is Nothing Then
                    editDocDetailID = Request.QueryString("DocDetailID")
                End If
            End If

            '*** Start Loop From Document ***
            For i As Integer = 0 To objDocData.DocDetailList.Count - 1
                ' The matching row is not written to the table. Its code, unit and amount seed the
                ' editor, its list index goes to hdfIndexList for UpdateMaterialInDocDetial, and
                ' FirstRow becomes -1 so later rows go to tr2. Example: with five rows and index 2
                ' being edited, rows 1 and 2 render in tr1 and rows 4 and 5 in tr2, with the
                ' editor between them.
                If editDocDetailID = objDocData.DocDetailList(i).DocDetailID Then

                    alreadyShowMaterial = True
                    initailMaterialCode = objDocData.DocDetailList(i).MaterialCode
                    initailUnitID = objDocData.DocDetailList(i).UnitID
                    initailAmount = objDocData.DocDetailList(i).Amount

                    FirstRow = -1
                    Me.hdfIndexList.Value = i
                Else

                    If objDocData.DocumentStatus = 1 Then
                    End If
                    If FirstRow > -1 Then
                        ' rowStyle is shared by tr1 and tr2, so the row1/row0 alternation
                        ' continues across the editor gap. controlColor stays empty throughout.
                        If rowStyle = 0 Then
                            tr1Html.Append("<tr class=""row1""" & controlColor & ">")
                            rowStyle = 1
                        Else
                            tr1Html.Append("<tr class=""row0""" & controlColor & ">")
                            rowStyle = 0
                        End If
                        tr1Html.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")
                        tr1Html.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objDocData.DocDetailList(i).DocDetailID & """></td>")

                        ' Only status 1 documents link each material code to Action 3 with
                        ' ModeEdit and that row's DocDetailID, which reopens this page with the
                        ' row in the editor. Other statuses show the code as plain text.
                        If objDocData.DocumentStatus = 1 Then
                            tr1Html.Append("<td style=""text-align:left;""><a href=""RequestDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.DocDetailList(i).DocDetailID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" & Server.HtmlEncode(objDocData.DocDetailList(i).MaterialCode) & "</a></td>")
                        Else
                            tr1Html.Append("<td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.DocDetailList(i).MaterialCode) & "</td>")
                        End If
                        tr1Html.Append(" <td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.DocDetailList(i).MaterialName) & "</td>")
                        ' Quantities use formatObject.MaterialQtyFormat with the en-US culture.
                        ' Codes and names pass through Server.HtmlEncode.
                        tr1Html.Append("<td style=""text-align:center;"">" & objDocData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        tr1Html.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).UnitName & "</td>")
                        tr1Html.Append("<td></td>")


                        tr1Html.Append("</tr>")
                    Else
                        If rowStyle = 0 Then
                            tr2Html.Append("<tr class=""row1""" & controlColor & ">")
                            rowStyle = 1
                        Else
                            tr2Html.Append("<tr class=""row0""" & controlColor & ">")
                            rowStyle = 0
                        End If
                        tr2Html.Append("<td style=""text-align:center;"">" & i + 1 & "</td>")

                        tr2Html.Append("<td style=""text-align:center;""><input type=""checkbox"" id=""cb" & i & """ class=""chks_12"" name=""chk"" value=""" & objDocData.DocDetailList(i).DocDetailID & """></td>")


                        If objDocData.DocumentStatus = 1 Then
                            tr2Html.Append("<td style=""text-align:left;""><a href=""RequestDocument.aspx?Action=3&ModeEdit=1&DocDetailID=" & objDocData.DocDetailList(i).DocDetailID & "&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & """>" & Server.HtmlEncode(objDocData.DocDetailList(i).MaterialCode) & "</a></td>")
                        Else
                            tr2Html.Append("<td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.DocDetailList(i).MaterialCode) & "</td>")
                        End If

                        tr2Html.Append(" <td style=""text-align:left;"">" & Server.HtmlEncode(objDocData.DocDetailList(i).MaterialName) & "</td>")
                        tr2Html.Append("<td style=""text-align:center;"">" & objDocData.DocDetailList(i).Amount.ToString(formatObject.MaterialQtyFormat, InvC) & "</td>")
                        tr2Html.Append("<td style=""text-align:left;"">" & objDocData.DocDetailList(i).UnitName & "</td>")
                        tr2Html.Append("<td></td>")

                        tr2Html.Append("</tr>")
                    End If
                End If
            Next i
        End If


        tfHtml.Append("<tfoot>")
        tfHtml.Append("<tr style=""height:25px;"">")
        tfHtml.Append("<td colspan=""7"">")
        tfHtml.Append("<div class=""pagination"">")
        ' Each staff ID above 0 adds a bold label and the name from StaffInfo, which makes one
        ' database lookup per name shown.
        If objDocData.InsertStaffID > 0 Then
            tfHtml.Append("<span style=""font-weight : bold;"">Created by: </span><span>" & StaffInfo(objDocData.InsertStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.UpdateStaffID > 0 Then
            tfHtml.Append("<span style=""font-weight : bold;"">Updated by: </span><span>" & StaffInfo(objDocData.UpdateStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.ApproveDocStaffID > 0 Then
            tfHtml.Append("<span style=""font-weight : bold;"">Approve by: </span><span>" & StaffInfo(objDocData.ApproveDocStaffID) & "</span> &nbsp;&nbsp;")
        End If
        If objDocData.CancelStaffID > 0 Then
            tfHtml.Append("<span style=""font-weight : bold;"">Cancel by: </span><span>" & StaffInfo(objDocData.CancelStaffID) & "</span> &nbsp;&nbsp;")
        End If
        tfHtml.Append("</div>")
        tfHtml.Append("</td>")
        tfHtml.Append("</tr>")
        tfHtml.Append("</tfoot>")
        ' Reads the page field docData rather than objDocData. The edit row stays visible only
        ' while that document is at status 1.
        If docData.DocumentStatus <> 1 Then
            trEdit.Style.Add("display", "none")
        End If
        tr1.Text = tr1Html.ToString()
        tr2.Text = tr2Html.ToString()
        ft.Text = tfHtml.ToString()

        '*** InitailMaterialfromAddDocDetailCock ***

        If alreadyShowMaterial = True Then
            ' Seeds the editor from the row being edited. The material is looked up again by code
            ' to get its current name and ID, and UnitName receives the row's unit ID so that unit
            ' is preselected. If the lookup returns nothing, the editor is left unfilled.
            Dim searchResult As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, initailMaterialCode, resultText)
            If searchResult.Count > 0 Then
                btnSaveMaterial.Disabled = False
                Me.txtCode.Text = initailMaterialCode
                Me.txtAmount.Text = initailAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                lbMaterialName.Text = Server.HtmlEncode(searchResult(0).MaterialName)
                lbMaterialName.ForeColor = Drawing.Color.Black
                UnitName(docData, FocusControl.Price, editDocDetailID, searchResult(0).MaterialID, initailUnitID, Request.QueryString("DocumentShopID"))

            End If
            ' Amount moves focus to the unit list. Unit moves it to the save button, but only for
            ' Action 2 or 3.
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

        ElseIf Not Request.QueryString("selMaterial") Is Nothing And actionBy = FocusControl.Initail Then
            ' A material chosen elsewhere arrives as MaterialCode together with selMaterial. If
            ' found, its AddAmount fills the amount box and its default unit is preselected
            ' (selUnitID -1). If not found, "No Data" shows in red, the amount resets to zero, and
            ' save is disabled.
            Dim searchResult As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, Request.QueryString("MaterialCode"), resultText)
            If searchResult.Count > 0 Then
                btnSaveMaterial.Disabled = False
                Me.txtCode.Text = Request.QueryString("MaterialCode")
                lbMaterialName.Text = Server.HtmlEncode(searchResult(0).MaterialName)
                lbMaterialName.ForeColor = Drawing.Color.Black
                Me.txtAmount.Text = searchResult(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                UnitName(docData, FocusControl.Code, editDocDetailID, searchResult(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                If IsNumeric(Me.txtAmount.Text) = True Then
                    initailAmount = CDec(Me.txtAmount.Text)
                End If
            Else
                btnSaveMaterial.Disabled = True
                lbMaterialName.Text = "No Data"
                lbMaterialName.ForeColor = Drawing.Color.Red
                Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                txtCode.Focus()

                UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))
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
        '*** EndInitailMaterialfromAddDocDetailCock ***


    End Sub

    ''' <summary>
    ''' selYear 0 lists every year from DropDownListDate.Year. Any other value lists only the
    ''' matching year, or nothing when that year is outside the range. ShowReport uses this to lock
    ''' the date of saved documents.
    ''' </summary>
    Sub ShowYear(ByVal selYear As Integer)
        RdoDocs_DdlYear.Items.Clear()
        Dim YearList As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Year(langID, startYearInCombo, endYearInCombo)
        If YearList.Count > 0 Then
            Dim li As ListItem
            If selYear = 0 Then
                For c As Integer = 0 To YearList.Count - 1
                    li = New ListItem
                    li.Text = YearList(c).Text
                    li.Value = YearList(c).Value
                    RdoDocs_DdlYear.Items.Add(li)
                Next
            Else
                For c As Integer = 0 To YearList.Count - 1
                    If selYear = YearList(c).Value Then
                        li = New ListItem
                        li.Text = YearList(c).Text
                        li.Value = YearList(c).Value
                        RdoDocs_DdlYear.Items.Add(li)
                        Exit For
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike ShowYear, the due lists are always filled completely, so the due date stays
    ''' selectable.
    ''' </summary>
    Sub ShowDueYear()
        RdoDues_DdlYear.Items.Clear()
        Dim YearList As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Year(langID, startYearInCombo, endYearInCombo)
        If YearList.Count > 0 Then
            For c As Integer = 0 To YearList.Count - 1
                Dim li As New ListItem
                li.Text = YearList(c).Text
                li.Value = YearList(c).Value
                RdoDues_DdlYear.Items.Add(li)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same rule as ShowYear, applied to months: 0 lists all of them, any other value lists only
    ''' the match.
    ''' </summary>
    Sub ShowMonth(ByVal selMonth As Integer)
        RdoDocs_DdlMonth.Items.Clear()
        Dim MonthList As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Month(langID)
        If MonthList.Count > 0 Then
            Dim li As ListItem
            If selMonth = 0 Then
                For c As Integer = 0 To MonthList.Count - 1
                    li = New ListItem
                    li.Text = MonthList(c).Text
                    li.Value = MonthList(c).Value
                    RdoDocs_DdlMonth.Items.Add(li)
                Next
            Else
                For c As Integer = 0 To MonthList.Count - 1
                    If selMonth = MonthList(c).Value Then
                        li = New ListItem
                        li.Text = MonthList(c).Text
                        li.Value = MonthList(c).Value
                        RdoDocs_DdlMonth.Items.Add(li)
                        Exit For
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the due month list completely, mirroring ShowDueYear.
    ''' </summary>
    Sub ShowDueMonth()
        RdoDues_DdlMonth.Items.Clear()
        Dim MonthList As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Month(langID)
        If MonthList.Count > 0 Then
            For c As Integer = 0 To MonthList.Count - 1
                Dim li As New ListItem
                li.Text = MonthList(c).Text
                li.Value = MonthList(c).Value
                RdoDues_DdlMonth.Items.Add(li)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same rule as ShowYear, applied to days.
    ''' </summary>
    Sub ShowDay(ByVal selDay As Integer)
        RdoDocs_DdlDay.Items.Clear()
        Dim DayList As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Day(langID)
        If DayList.Count > 0 Then
            Dim li As ListItem
            If selDay = 0 Then
                For c As Integer = 0 To DayList.Count - 1
                    li = New ListItem
                    li.Text = DayList(c).Text
                    li.Value = DayList(c).Value
                    RdoDocs_DdlDay.Items.Add(li)
                Next
            Else
                For c As Integer = 0 To DayList.Count - 1
                    If selDay = DayList(c).Value Then
                        li = New ListItem
                        li.Text = DayList(c).Text
                        li.Value = DayList(c).Value
                        RdoDocs_DdlDay.Items.Add(li)
                        Exit For
                    End If
                Next

            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the due day list completely, mirroring ShowDueYear.
    ''' </summary>
    Sub ShowDueDay()
        RdoDues_DdlDay.Items.Clear()
        Dim DayList As List(Of DropDownListDate_Data) = Shops.DropDownListDate.Day(langID)
        If DayList.Count > 0 Then
            For c As Integer = 0 To DayList.Count - 1
                Dim li As New ListItem
                li.Text = DayList(c).Text
                li.Value = DayList(c).Value
                RdoDues_DdlDay.Items.Add(li)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the source inventory list from objInv.ListInventoryName for this role and document
    ''' type. When that list is empty, it falls back to Shops.GetInventoryView on the local
    ''' connection. Items.Insert(i, text) first sets each value to the text, which the next line
    ''' replaces with the inventory ID.
    ''' </summary>
    Public Sub ShopInfo(ByVal selShop As Integer)
        Dim ShopList As New List(Of Shop_Data)
        Dim ListInv As New List(Of POSInventoryPOROModule.ListInventory_Data)
        objInv.ListInventoryName(staffRoleID, DocumentTypeID, ListInv, "")
        If ListInv.Count > 0 Then
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For i As Integer = 0 To ListInv.Count - 1
                    ddlInv.Items.Insert(i, ListInv(i).InventoryName)
                    ddlInv.Items(i).Value = ListInv(i).InventoryID
                Next
            End If
        Else
            ShopList = Shops.GetInventoryView(objDB, objCnn, InvId, staffRoleID)
            ddlInv.Items.Clear()
            If ddlInv.Items.Count = 0 Then
                For c As Integer = 0 To ShopList.Count - 1
                    ddlInv.Items.Insert(c, ShopList(c).ProductLevelName)
                    ddlInv.Items(c).Value = ShopList(c).ProductLevelID
                Next
            End If
        End If

        If ddlInv.Items.Count > 0 Then
            ' Setting SelectedValue to a value not in the list raises an exception in ASP.NET list
            ' controls, so InvId must be among the listed inventories.
            ddlInv.SelectedValue = InvId
        End If

    End Sub

    ''' <summary>
    ''' Fills the destination list for the inventory currently selected in ddlInv (objInv path) or
    ''' for fromInvID (fallback path), then selects selShop when it is not 0. A selShop missing from
    ''' the list is swallowed by the empty Catch, which leaves the first item selected.
    ''' </summary>
    Sub ToShopInfo(ByVal selShop As Integer, ByVal fromInvID As Integer)
        Dim ShopList As New List(Of Shop_Data)
        Dim ListInv As New List(Of POSInventoryPOROModule.ListInventory_Data)
        objInv.ListInventoryViewForSelectInventory(ddlInv.SelectedValue, DocumentTypeID, ListInv, "")
        If ListInv.Count > 0 Then
            ddlToInv.Items.Clear()
            If ddlToInv.Items.Count = 0 Then
                For i As Integer = 0 To ListInv.Count - 1
                    ddlToInv.Items.Insert(i, ListInv(i).InventoryName)
                    ddlToInv.Items(i).Value = ListInv(i).InventoryID
                Next
            End If
        Else
            ShopList = Shops.GetToInventoryView(objDB, objCnn, fromInvID, staffRoleID)
            ddlToInv.Items.Clear()
            If ddlToInv.Items.Count = 0 Then
                For c As Integer = 0 To ShopList.Count - 1
                    ddlToInv.Items.Insert(c, ShopList(c).ProductLevelName)
                    ddlToInv.Items(c).Value = ShopList(c).ProductLevelID
                Next
            End If
        End If

        If ddlToInv.Items.Count > 0 Then
            If selShop <> 0 Then
                Try
                    ddlToInv.SelectedValue = selShop
                Catch ex As Exception
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the toolbar from the document status. It first attaches confirm scripts (or, with the
    ''' authorize window on, an onclick that returns false to approve and cancel), then applies the
    ''' state for statuses 0, -1, 1 and 2/3/4/99. Any other status only gets the scripts.
    ''' </summary>
    Public Sub DisableButton(ByVal docData As Document_Data)
        ' The inline confirm returns false when the user chooses Cancel, which stops the button's
        ' postback.
        btnSave.Attributes("onclick") = "if (! confirm('" & msgSave & "')) return false;"
        btnDelete.Attributes("onclick") = "if (! confirm('" & msgDelete & "')) return false;"

        If propertyAuthoizeWindows = 0 Then
            btnAppove.Attributes("onclick") = "if (! confirm('" & msgApprove & "')) return false;"
            btnCancelDocment.Attributes("onclick") = "if (! confirm('" & msgCancel & "')) return false;"
        Else
            ' With the authorize window enabled, these two buttons do not post back through their
            ' own click.
            btnAppove.Attributes("onclick") = "return false;"
            btnCancelDocment.Attributes("onclick") = "return false;"
        End If

        Select Case docData.DocumentStatus
            ' Status 0, an open entry document: save and cancel stay usable, while create, search,
            ' approve and print are disabled, and several of them are also hidden.
            Case 0
                btnCreateDocument.Disabled = True
                btnSeachDocument.Disabled = True
                btnSave.Disabled = False
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = True
                btnCreateDocumentfromTemplate.Disabled = True
                btnCreateDocument.Style.Add("display", "none")
                cmdEditMultipleDocDetail.Style.Add("display", "none")
                btnSeachDocument.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                btnPrint.Style.Add("display", "none")
            Case -1
                ' Status -1, no document: create is usable only if StaffCanPODocument is true;
                ' search and template creation are usable. The source list is rebuilt, and then
                ' every header input is locked.
                If objInv.StaffCanPODocument = True Then
                    btnCreateDocument.Disabled = False
                Else
                    btnCreateDocument.Disabled = True
                End If
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = True
                btnPrint.Disabled = True
                btnCreateDocumentfromTemplate.Disabled = False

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

            ' Status 1: the document can be saved, approved, cancelled and printed. btnPrint is
            ' disabled and then enabled again, so it ends enabled and visible.
            Case 1
                '-- Show
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = False
                btnAppove.Disabled = False
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = True
                btnCreateDocumentfromTemplate.Disabled = False
                btnPrint.Disabled = False
                btnPrint.Style.Add("display", "")
            ' Statuses 2, 3, 4 and 99: save, approve and multi-edit are off and hidden. Cancel is
            ' enabled first, but StaffCanCancelDocument decides its final state.
            Case 2, 3, 4, 99
                btnCreateDocument.Disabled = False
                btnSeachDocument.Disabled = False
                btnSave.Disabled = True
                btnAppove.Disabled = True
                btnCancelDocment.Disabled = False
                btnPrint.Disabled = False
                btnCreateDocumentfromTemplate.Disabled = False

                cmdEditMultipleDocDetail.Style.Add("display", "none")
                btnSave.Style.Add("display", "none")
                btnAppove.Style.Add("display", "none")
                If objInv.StaffCanCancelDocument = True Then
                    btnCancelDocment.Disabled = False
                Else
                    btnCancelDocment.Disabled = True
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Fills ddlUnit with the units objInv offers for materialID on this document. It records
    ''' materialID, the chosen unit and editDocDetailID in hidden fields for the next postback.
    ''' selUnitID above -1 picks that unit; -1 picks the unit flagged IsDefault, and if several are
    ''' flagged the last one wins. With no match, hdfMaterialUnitID gets 0. An empty unit list gives
    ''' a single "--" item with value -1.
    ''' </summary>
    Sub UnitName(ByVal docData As Document_Data, ByVal actionby As FocusControl, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal selUnitID As Integer, ByVal ShopID As Integer)
        Dim materialUnitList As New List(Of MaterialUnitForDocDetail_Data)
        Dim listUnit As ListItem
        ddlUnit.Items.Clear()
        Dim defaultUnitID As Integer = 0
        Dim defaultPrice As Decimal = 0
        materialUnitList = objInv.GetMaterialUnitNameForAddUpdateDocDetail(docData, editDocDetailID, materialID, False, ShopID)

        If materialUnitList.Count > 0 Then
            For t As Integer = 0 To materialUnitList.Count - 1
                listUnit = New ListItem
                listUnit.Text = materialUnitList(t).UnitLargeName
                listUnit.Value = materialUnitList(t).UnitLargeID
                ddlUnit.Items.Add(listUnit)
                If selUnitID > -1 Then
                    If materialUnitList(t).UnitLargeID = selUnitID Then
                        defaultUnitID = materialUnitList(t).UnitLargeID
                        defaultPrice = materialUnitList(t).DefaultPrice
                    End If
                Else
                    If materialUnitList(t).IsDefault = True Then
                        defaultUnitID = materialUnitList(t).UnitLargeID
                        defaultPrice = materialUnitList(t).DefaultPrice
                    End If
                End If
            Next
        Else
            ddlUnit.Items.Insert(0, "--")
            ddlUnit.Items(0).Value = -1
        End If

        If defaultUnitID > 0 Then
            ddlUnit.SelectedValue = defaultUnitID
        End If
        hdfMaterialID.Value = materialID
        hdfMaterialUnitID.Value = defaultUnitID
        hdfDocDetailID.Value = editDocDetailID
    End Sub

    ''' <summary>
    ''' Handles a typed material code. It reloads the document named in the query string and
    ''' refreshes the buttons. It then either re-renders everything (ModeEdit with Initail) or looks
    ''' up txtCode to fill the name, suggested amount and default unit. txtCode_TextChanged calls it
    ''' with FocusControl.Code. If loading fails, the working document is shown with the error.
    ''' </summary>
    Public Sub InitailMaterialInControl(ByVal actionBy As FocusControl)
        Dim resultText As String = ""
        Dim amount As Decimal = 0
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
            DisableButton(docData)


            If Not Request.QueryString("ModeEdit") Is Nothing And actionBy = FocusControl.Initail Then
                ShowReport(docData, FocusControl.Initail)
            Else
                Dim searchResult As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, Me.txtCode.Text, resultText)
                If searchResult.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = Server.HtmlEncode(searchResult(0).MaterialName)
                    lbMaterialName.ForeColor = Drawing.Color.Black
                    Me.txtAmount.Text = searchResult(0).AddAmount.ToString(formatObject.MaterialQtyFormat, InvC)
                    UnitName(docData, FocusControl.Code, -1, searchResult(0).MaterialID, -1, Request.QueryString("DocumentShopID"))
                    If IsNumeric(Me.txtAmount.Text) = True Then
                        amount = CDec(Me.txtAmount.Text)
                    End If
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    txtCode.Focus()

                    UnitName(docData, FocusControl.Code, -1, 0, -1, Request.QueryString("DocumentShopID"))


                End If

            End If
        Else
            msgResponse.Text = resultText
            CheckForWorkingDocument(staffID, resultText, docData)
        End If
    End Sub

    ''' <summary>
    ''' Like InitailMaterialInControl, but keeps the amount already typed and the unit already
    ''' selected; updateRows chooses materialCode over txtCode. txtAmount must hold a number,
    ''' because CDec raises an exception otherwise. Focus then follows focusControls.
    ''' </summary>
    Public Sub SetMaterialInControl(ByVal focusControls As FocusControl, ByVal materialCode As String, ByVal updateRows As Boolean)
        Dim resultText As String = ""
        Dim materialCodeInControl As String = ""
        Dim amountInControl As Decimal = 0
        If Not updateRows Then
            materialCodeInControl = Me.txtCode.Text
        Else
            materialCodeInControl = materialCode
        End If
        amountInControl = CDec(Me.txtAmount.Text)
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
            DisableButton(docData)

            If Not Request.QueryString("ModeEdit") Is Nothing Then
                ShowReport(docData, focusControls)
            Else
                Dim searchResult As List(Of ListMaterialDetail_Data) = SearchMaterialByCodeAndName(docData, materialCodeInControl, resultText)
                If searchResult.Count > 0 Then
                    btnSaveMaterial.Disabled = False
                    lbMaterialName.Text = Server.HtmlEncode(searchResult(0).MaterialName)
                    lbMaterialName.ForeColor = Drawing.Color.Black
                    Me.txtAmount.Text = amountInControl.ToString(formatObject.MaterialQtyFormat, InvC)
                    ' Passing the current ddlUnit selection keeps the user's unit when UnitName
                    ' rebuilds the list.
                    UnitName(docData, focusControls, -1, searchResult(0).MaterialID, ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))
                    If IsNumeric(Me.txtAmount.Text) = True Then
                        amountInControl = CDec(Me.txtAmount.Text)
                    End If
                Else
                    btnSaveMaterial.Disabled = True
                    lbMaterialName.Text = "No Data"
                    lbMaterialName.ForeColor = Drawing.Color.Red
                    Me.txtAmount.Text = Zero.ToString(formatObject.MaterialQtyFormat, InvC)
                    UnitName(docData, focusControls, -1, 0, ddlUnit.SelectedValue, Request.QueryString("DocumentShopID"))

                End If
                Select Case focusControls
                    Case FocusControl.Amount
                        ddlUnit.Focus()
                    Case FocusControl.Unit
                        btnSaveMaterial.Focus()
                End Select

            End If
        Else
            msgResponse.Text = resultText
            CheckForWorkingDocument(staffID, resultText, docData)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the document from the query-string IDs, because docData does not survive postbacks,
    ''' then asks objInv to add the row. A failure in either step returns False with resultText from
    ''' that step.
    ''' </summary>
    Public Function AddMaterialInDocDetial(ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByRef resultText As String) As Boolean
        '*** Load Document ***
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then

            '*** Add Doc Detail ***
            If objInv.AddDocDetailForTransferRequest(docData, materialId, Amount, UnitId, resultText) = False Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' indexList is the position ShowReport stored in hdfIndexList, so the reloaded document must
    ''' list its rows in the same order for the index to point at the same row.
    ''' </summary>
    Public Function UpdateMaterialInDocDetial(ByVal indexList As Integer, ByVal materialId As Integer, ByVal Amount As Decimal, ByVal UnitId As Integer, ByRef resultText As String) As Boolean
        '*** Load Document ***
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then

            '*** Update Doc Detail ***
            If objInv.UpdateDocDetailForTransferRequest(docData, indexList, materialId, Amount, UnitId, resultText) = False Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' docDetailId holds the DocDetailID values of the checked rows. The document is reloaded first
    ''' so objInv deletes against the current document.
    ''' </summary>
    Public Function DeleteMaterialInDocDetail(ByVal docDetailId As Integer(), ByRef resultText As String) As Boolean
        '*** Load Document ***
        If LoadNewDocument(Request.QueryString("DocumentShopID"), Request.QueryString("DocumentID"), Request.QueryString("OldDocumentShopID"), Request.QueryString("OldDocumentID"), resultText) = True Then
            '*** Delete Doc Detail ***
            If objInv.DeleteDocDetail(docDetailId, docData, resultText) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks up materials matching searchCode in the context of docData. Callers use only the first
    ''' entry and treat an empty list as not found.
    ''' </summary>
    Public Function SearchMaterialByCodeAndName(ByVal docData As Document_Data, ByVal searchCode As String, ByRef resultText As String) As List(Of ListMaterialDetail_Data)
        Dim ServerResult As New List(Of ListMaterialDetail_Data)
        objInv.Material_GetMaterialByCode(searchCode, docData, ServerResult, resultText)
        Return ServerResult
    End Function

    ''' <summary>
    ''' Returns the first and last names joined by two spaces, or an empty string when the lookup
    ''' fails.
    ''' </summary>
    Function StaffInfo(ByVal staffId As Integer) As String
        Dim staffData As New Staff_Data
        Dim resultText As String = ""
        Dim StaffName As String = ""
        If Staffs.StaffInfo(objDB, objCnn, staffId, staffData, resultText) = True Then
            StaffName = staffData.StaffFirstName & "  " & staffData.StaffLastName
        Else
            StaffName = ""
        End If
        Return StaffName
    End Function

#End Region


#Region "Document Management Function"

    ''' <summary>
    ''' Starts a new document of DocumentTypeID for the inventory selected in ddlInv, and stores its
    ''' IDs in the hidden fields for the redirect that follows.
    ''' </summary>
    Public Function CreateNewDocument(ByRef resultText As String) As Boolean
        If objInv.NewRequestDocument(DocumentTypeID, ddlInv.SelectedValue, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Template overload: the template IDs are passed along with the fixed arguments 1, today's
    ''' date and False.
    ''' </summary>
    Public Function CreateNewDocument(ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef resultText As String) As Boolean
        If objInv.NewRequestDocumentFromTemplate(DocumentTypeID, ddlInv.SelectedValue, 1, Date.Now.Date, templateID, templateShopID, False, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds the document date from the lists, clamping the day to the month length, so day 31
    ''' with February 2023 becomes 28 February. Any -1 due part gives a due date of Nothing. The
    ''' hidden fields are refreshed whether or not the save succeeds.
    ''' </summary>
    Public Function SaveDocument(ByRef resultText As String) As Boolean
        Dim docDate As New DateTime(RdoDocs_DdlYear.SelectedValue, RdoDocs_DdlMonth.SelectedValue, Math.Min(CInt(RdoDocs_DdlDay.SelectedValue), Date.DaysInMonth(RdoDocs_DdlYear.SelectedValue, RdoDocs_DdlMonth.SelectedValue)))

        Dim dueDate As DateTime
        If RdoDues_DdlDay.SelectedValue > -1 And RdoDues_DdlMonth.SelectedValue > -1 And RdoDues_DdlYear.SelectedValue > -1 Then
            dueDate = New DateTime(RdoDues_DdlYear.SelectedValue, RdoDues_DdlMonth.SelectedValue, Math.Min(CInt(RdoDues_DdlDay.SelectedValue), Date.DaysInMonth(RdoDues_DdlYear.SelectedValue, RdoDues_DdlMonth.SelectedValue)))
        Else
            dueDate = Nothing
        End If

        ' Apostrophes and equals signs are removed from the note and the reference before they are
        ' passed to the save call.
        Dim note As String = txtNote.Text.Replace("'", "").Replace("=", "")
        Dim docref As String = txtInvoice.Text.Replace("'", "").Replace("=", "")
        If objInv.SaveTransferOrRequestDocumentDataIntoDB(docData, ddlInv.SelectedValue, ddlToInv.SelectedValue, docDate, note, dueDate, docref, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Asks objInv to cancel docData and refreshes the hidden fields on either outcome.
    ''' </summary>
    Public Function CancelDocment(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        If objInv.CancelDocument(docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If
    End Function

    ''' <summary>
    ''' Passes objInv's approval result straight through; resultText carries any error back to the
    ''' caller.
    ''' </summary>
    Public Function ApproveDocument(ByRef docData As Document_Data, ByRef resultText As String) As Boolean
        If objInv.ApproveRequestDocumentData(docData, resultText) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Looks for an unfinished document of this type for the staff member. A found document still
    ''' at status 0 is cancelled and replaced by a blank status -1 document; a failed search also
    ''' yields a blank status -1 document. The hidden fields, buttons and table are then refreshed,
    ''' which makes this the common error fallback in the handlers.
    ''' </summary>
    Private Sub CheckForWorkingDocument(ByVal StaffID As Integer, ByRef resultText As String, ByRef docData As Document_Data)
        Dim foundWorkingDoc As Boolean
        If objInv.SearchWorkingDocumentForThisStaff(StaffID, DocumentTypeID, foundWorkingDoc, docData, resultText) Then
            If docData.DocumentStatus = 0 Then
                objInv.CancelDocument(docData, resultText)
                docData = New Document_Data
                docData.DocumentStatus = -1
            End If
        Else
            docData = New Document_Data
            docData.DocumentStatus = -1
        End If

        hdfDocumentID.Value = docData.DocumentID
        hdfDocumentShopID.Value = docData.DocumentShopID
        DisableButton(docData)
        '*******
        ShowReport(docData, FocusControl.Initail)
    End Sub

    ''' <summary>
    ''' Loads document DocID in shop ShopID into docData, passing the old IDs through, and copies
    ''' the document's IDs to the hidden fields whether or not the load succeeded.
    ''' </summary>
    Public Function LoadNewDocument(ByVal ShopID As Integer, ByVal DocID As Integer, ByVal oldShopID As Integer, ByVal oldDocID As Integer, ByRef resultText As String) As Boolean
        If objInv.LoadDocumentDetail(DocID, ShopID, False, oldDocID, oldShopID, docData, resultText) Then
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return True
        Else
            hdfDocumentID.Value = docData.DocumentID
            hdfDocumentShopID.Value = docData.DocumentShopID
            Return False
        End If
    End Function

#End Region

#Region "User Controls Handle"

    ''' <summary>
    ''' Closes both connections at the end of the request. objCnnHQ is still the instance from the
    ''' field initializer when no remote connection was made.
    ''' </summary>
    Protected Sub Page_Unload(sender As Object, e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
        objCnnHQ.Close()
    End Sub

    ''' <summary>
    ''' Creates a plain document and redirects to Action 1 with its IDs. On failure, it shows the
    ''' error and falls back to the working document.
    ''' </summary>
    Protected Sub btnCreateDocument_ServerClick(sender As Object, e As System.EventArgs) Handles btnCreateDocument.ServerClick

        Dim resultText As String = ""
        If CreateNewDocument(resultText) = True Then
            Response.Redirect("RequestDocument.aspx?Action=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
        Else
            msgResponse.Text = resultText
            CheckForWorkingDocument(staffID, resultText, docData)
        End If
    End Sub

    ''' <summary>
    ''' Takes the document IDs from the hidden fields when Action is absent or 1, and from the query
    ''' string otherwise. It then reloads the document, saves the header inputs, and redirects to
    ''' Action 2 for adding rows. If the reload fails, the handler does nothing further.
    ''' </summary>
    Protected Sub btnSave_ServerClick(sender As Object, e As System.EventArgs) Handles btnSave.ServerClick
        If checkConHQ = False Then Exit Sub
        Dim resultText As String = ""
        Dim docId As Integer = 0
        Dim docShopId As Integer = 0
        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docId = hdfDocumentID.Value
            docShopId = hdfDocumentShopID.Value
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then
                docId = Request.QueryString("DocumentID")
            End If
            If Not Request.QueryString("DocumentShopID") Is Nothing Then
                docShopId = Request.QueryString("DocumentShopID")
            End If
        End If

        If LoadNewDocument(docShopId, docId, 0, 0, resultText) = True Then
            If SaveDocument(resultText) = False Then
                msgResponse.Text = resultText
                CheckForWorkingDocument(staffID, resultText, docData)
            Else
                Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the same ID selection as save. A successful cancel leaves this page for ../default.aspx
    ''' with a=1 and the staff parameters; a failed cancel shows the error and the working document.
    ''' </summary>
    Protected Sub btnCancelDocment_ServerClick(sender As Object, e As System.EventArgs) Handles btnCancelDocment.ServerClick
        If checkConHQ = False Then Exit Sub
        Dim resultText As String = ""
        Dim docId As Integer = 0
        Dim docShopId As Integer = 0
        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docId = hdfDocumentID.Value
            docShopId = hdfDocumentShopID.Value
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then
                docId = Request.QueryString("DocumentID")
            End If
            If Not Request.QueryString("DocumentShopID") Is Nothing Then
                docShopId = Request.QueryString("DocumentShopID")
            End If
        End If

        If LoadNewDocument(docShopId, docId, 0, 0, resultText) = True Then

            If CancelDocment(docData, resultText) = False Then
                msgResponse.Text = resultText
                CheckForWorkingDocument(staffID, resultText, docData)
            Else
                Response.Redirect("../default.aspx?a=1&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID"))
            End If
        End If


    End Sub

    ''' <summary>
    ''' Opens the document search page in a new window through a startup script, passing the current
    ''' IDs and both inventory selections in the URL.
    ''' </summary>
    Protected Sub btnSeachDocument_ServerClick(sender As Object, e As System.EventArgs) Handles btnSeachDocument.ServerClick
        If checkConHQ = False Then Exit Sub
        Dim script As String = ""
        script = "window.open('SearchTranferOrRequestDocument.aspx?Action=2&RequestFormID=RequestDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&selToInvID=" & ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    Protected Sub txtCode_TextChanged(sender As Object, e As System.EventArgs) Handles txtCode.TextChanged
        If checkConHQ = False Then Exit Sub
        InitailMaterialInControl(FocusControl.Code)
    End Sub

    ''' <summary>
    ''' A non-numeric amount becomes 0. Action 2 adds a row using hdfMaterialID and the selected
    ''' unit; Action 3 updates the row at hdfIndexList. Both redirect back to Action 2. Any
    ''' exception message is shown in msgResponse.
    ''' </summary>
    Protected Sub btnSaveMaterial_ServerClick(sender As Object, e As System.EventArgs) Handles btnSaveMaterial.ServerClick
        Try


            If checkConHQ = False Then Exit Sub
            Dim resultText As String = ""

            Dim amount As Decimal = 0

            If IsNumeric(txtAmount.Text) = True Then
                amount = CDec(txtAmount.Text)
            End If
            If Request.QueryString("Action") = 2 Then
                If AddMaterialInDocDetial(Me.hdfMaterialID.Value, amount, Me.ddlUnit.SelectedValue, resultText) = True Then
                    Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                Else
                    msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If
            ElseIf Request.QueryString("Action") = 3 Then
                If UpdateMaterialInDocDetial(Me.hdfIndexList.Value, Me.hdfMaterialID.Value, amount, Me.ddlUnit.SelectedValue, resultText) = True Then
                    Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                Else
                    msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If
            End If

        Catch ex As Exception
            msgResponse.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the row editor without saving by returning to Action 2 for the same document.
    ''' </summary>
    Protected Sub btnCancelMaterial_ServerClick(sender As Object, e As System.EventArgs) Handles btnCancelMaterial.ServerClick
        Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
    End Sub

    ''' <summary>
    ''' Saves the header first, so approval sees the current inputs, then approves only when the
    ''' document has at least one row. An approval error is shown as an alert with resultText
    ''' JavaScript-encoded; an empty document alerts msgCheckMaterial.
    ''' </summary>
    Protected Sub btnAppove_ServerClick(sender As Object, e As System.EventArgs) Handles btnAppove.ServerClick
        Dim resultText As String = ""
        If checkConHQ = False Then Exit Sub
        Dim docId As Integer = 0
        Dim docShopId As Integer = 0
        If Request.QueryString("Action") Is Nothing Or Request.QueryString("Action") = 1 Then
            docId = hdfDocumentID.Value
            docShopId = hdfDocumentShopID.Value
        Else
            If Not Request.QueryString("DocumentID") Is Nothing Then
                docId = Request.QueryString("DocumentID")
            End If
            If Not Request.QueryString("DocumentShopID") Is Nothing Then
                docShopId = Request.QueryString("DocumentShopID")
            End If
        End If

        If LoadNewDocument(docShopId, docId, 0, 0, resultText) = True Then
            If SaveDocument(resultText) = False Then
                msgResponse.Text = resultText
                CheckForWorkingDocument(staffID, resultText, docData)
            Else
                If docData.DocDetailList.Count > 0 Then
                    If ApproveDocument(docData, resultText) = False Then
                        ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & HttpUtility.JavaScriptStringEncode(resultText) & "');", True)
                    Else
                        Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                    End If
                Else
                    ClientScript.RegisterStartupScript(Me.GetType(), "myalert", "alert('" & msgCheckMaterial & "');", True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the posted chk values. Several checked boxes arrive comma-joined, so "12,15" becomes
    ''' {12, 15}. The array grows by one element per value, and deletion runs only for Action 2 or 3
    ''' before redirecting to Action 2.
    ''' </summary>
    Protected Sub btnDelete_ServerClick(sender As Object, e As System.EventArgs) Handles btnDelete.ServerClick
        If checkConHQ = False Then Exit Sub
        Dim resultText As String = ""
        Dim docDetailId As Integer()
        Dim data As String = ""
        data = Request.Form("chk")
        Dim value As String = ""
        ReDim docDetailId(-1)
        If data <> "" Then
            value = data
            If value.IndexOf(",") >= 0 Then
                Dim result() As String = value.Split(",")
                ReDim docDetailId(-1)
                For i As Integer = 0 To result.Length - 1
                    ReDim Preserve docDetailId(docDetailId.Length)
                    ' CInt requires every posted value to be numeric.
                    docDetailId(docDetailId.Length - 1) = CInt(result(i))
                Next

            Else
                ReDim docDetailId(-1)
                ReDim Preserve docDetailId(docDetailId.Length)
                docDetailId(docDetailId.Length - 1) = CInt(value)
            End If


        End If
        If docDetailId.Count > 0 Then
            If Request.QueryString("Action") = 2 Then
                If DeleteMaterialInDocDetail(docDetailId, resultText) = True Then
                    Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                Else
                    msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If

            ElseIf Request.QueryString("Action") = 3 Then
                If DeleteMaterialInDocDetail(docDetailId, resultText) = True Then
                    Response.Redirect("RequestDocument.aspx?Action=2&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url)
                Else
                    msgResponse.Text = resultText
                    CheckForWorkingDocument(staffID, resultText, docData)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the destination list for the newly chosen source and tries to select destination 1;
    ''' the Catch in ToShopInfo absorbs the case where 1 is not listed.
    ''' </summary>
    Protected Sub ddlInv_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlInv.SelectedIndexChanged
        ToShopInfo(1, CInt(ddlInv.SelectedValue))
    End Sub

    ''' <summary>
    ''' Opens the template search page in a new window with Action=5, which is the Action value
    ''' Page_Load uses to create a document from a template.
    ''' </summary>
    Protected Sub btnCreateDocumentfromTemplate_ServerClick(sender As Object, e As System.EventArgs) Handles btnCreateDocumentfromTemplate.ServerClick
        If checkConHQ = False Then Exit Sub
        Dim script As String = ""
        script = "window.open('SearchDocumentTemplate.aspx?Action=5&RequestFormID=RequestDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&selToInvID=" & ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    Protected Sub btnSearchMaterial_ServerClick(sender As Object, e As System.EventArgs) Handles btnSearchMaterial.ServerClick
        If checkConHQ = False Then Exit Sub

        Dim script As String = ""
        ' The current Action is URL-encoded before it is added to the material search URL.
        script = "window.open('SearchMaterials.aspx?Action=" & Server.UrlEncode(Request.QueryString("Action")) & "&RequestFormID=RequestDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    Protected Sub btnPrint_ServerClick(sender As Object, e As System.EventArgs) Handles btnPrint.ServerClick
        If checkConHQ = False Then Exit Sub

        Dim script As String = ""

        ' With the setting at 1, the CrDocRequestAndTransfer report opens with docID, docShopID
        ' and docTypeID. Otherwise CRReportTransferDocument opens with the document IDs and both
        ' inventory selections.
        If ReceiveSetting.PrintDefaultCystalOrPrintOtherCystal = 1 Then
            script = "window.open('Report/CrDocRequestAndTransfer.aspx?docID=" & hdfDocumentID.Value & "&docShopID=" & hdfDocumentShopID.Value & "&docTypeID=" & DocumentTypeID & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"

        Else
            script = "window.open('Report/CRReportTransferDocument.aspx?viewRPT=1&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & "&selInvID=" & ddlInv.SelectedValue & "&selToInvID=" & ddlToInv.SelectedValue & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        End If

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

    ''' <summary>
    ''' Opens the multi-row editor window with Action=6 and the current document IDs.
    ''' </summary>
    Protected Sub cmdEditMultipleDocDetail_ServerClick(sender As Object, e As System.EventArgs) Handles cmdEditMultipleDocDetail.ServerClick
        Dim script As String = ""
        script = "window.open('DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=RequestDocument&DocumentID=" & hdfDocumentID.Value & "&DocumentShopID=" & hdfDocumentShopID.Value & pms_url & "','_blank','location=1,status=1,scrollbars=1,width=980,height=600')"
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "KEY", script, True)
    End Sub

#End Region

End Class
