Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Drives the request document page over HTTP through Site, which keeps one cookie jar per instance
''' and posts pages back with their own form fields, and checks both the rendered HTML and the
''' database through Db. xUnit builds a new instance for each fact, so the constructor and Dispose
''' bracket every test with Db.Reset: no documents or lines, no added materials, the print setting
''' at 1 and the HQ connection pointing at the local inventory database. The helpers chain the usual
''' flow: sign in, press Create Document to get an Action=1 address, press Save to get an Action=2
''' address, then add lines by posting txtCode and btnSaveMaterial. The facts run one at a time
''' because they share one database.
''' </summary>
Public Class RequestDocumentTests
    Implements IDisposable
    ''' <summary>
    ''' One signed-in browser per test; a second Site is a separate browser with no auth cookie.
    ''' </summary>
    Private ReadOnly site As New Site
    ''' <summary>
    ''' Query tail that staff 1 at inventory 1 is expected to find at the end of every popup
    ''' address.
    ''' </summary>
    Private Const Staff1Query As String = "&LangID=1&StaffID=1&StaffRoleID=1&DocumentTypeID=17&InvenID=1&headHQOrBranch=0"

    Public Sub New()
        ' Resetting before as well as after means rows left by an aborted run cannot leak into
        ' this test.
        Db.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Reset()
    End Sub

    'Presses Create Document on the opened page; returns the address of the new document (Action=1)
    Private Function CreateDocument(url As String) As String
        ' Opening first supplies the fields and view state the postback must echo; Location
        ' asserts a 302, so a page that re-renders instead of redirecting fails here.
        Return Site.Location(site.PostBack(url, site.Open(url), "btnCreateDocument"))
    End Function

    'Creates a document and saves it with these field values; returns its address (Action=2)
    Private Function SaveNewDocument(url As String, ParamArray values() As String) As String
        ' Values are name/value pairs laid over the page's fields; an odd count runs PostBack past
        ' the end of the array.
        Dim created As String = CreateDocument(url)
        Return Site.Location(site.PostBack(created, site.Open(created), "btnSave", values))
    End Function

    'Types the code, then presses Save Line with the amount
    Private Sub AddLine(url As String, code As String, amount As String)
        ' Targeting txtCode mimics the text box's own postback, so the returned page carries the
        ' looked-up material and units that the Save Line post then reuses.
        Dim page As String = Site.Text(site.PostBack(url, site.Open(url), "txtCode", "txtCode", code))
        ' Saving a line must redirect back to the same document address.
        Assert.Equal(url, Site.Location(site.PostBack(url, page, "btnSaveMaterial", "txtAmount", amount)))
    End Sub

    Private Shared Function Status(page As String) As String
        Return Site.Inner(page, "lbDocumentStatus")
    End Function

    Private Shared Sub AssertLines(pattern As String, page As String)
        ' Singleline lets .* cross the line breaks between cells, so a pattern fixes the order of
        ' codes, names, amounts and units across rows.
        Assert.Matches(New Regex(pattern, RegexOptions.Singleline), page)
    End Sub

    <Fact>
    Sub OpenPage_ShowsTheTextsOfTheLanguageAndTheInventoryLists()
        ' Staff 1 at inventory 1 in language 1.
        Dim page As String = site.Open(site.SignIn(1, 1, 1))
        Assert.Equal("Request Document", Site.Inner(page, "lt"))
        Assert.Equal("Status", Site.Inner(page, "lb1"))
        Assert.Equal("Code", Site.Inner(page, "lh1"))
        Assert.Equal("Create Document", Site.Inner(page, "btnCreateDocument"))
        Assert.Contains("Save this document?", Site.Tag(page, "btnSave"))
        Assert.Equal("-", Status(page))
        ' HQ staff sees every inventory as the source, and the target list leaves out the selected
        ' source, inventory 1.
        Assert.Equal({"1=HQ", "2=Branch Siam", "3=Branch Silom"}, Site.Options(page, "ddlInv"))
        Assert.Equal({"2=Branch Siam", "3=Branch Silom"}, Site.Options(page, "ddlToInv"))

        Dim branch As New Site
        ' A fresh Site signs in as staff 2 at inventory 2 with language 2, whose texts are
        ' expected in Thai.
        page = branch.Open(branch.SignIn(2, 2, 2))
        Assert.Equal("ใบขอวัตถุดิบ", Site.Inner(page, "lt"))
        Assert.Equal("สถานะ", Site.Inner(page, "lb1"))
        Assert.Equal("รหัส", Site.Inner(page, "lh1"))
        Assert.Equal("สร้างเอกสาร", Site.Inner(page, "btnCreateDocument"))
        Assert.Equal({"2=Branch Siam", "3=Branch Silom"}, Site.Options(page, "ddlInv"))
        Assert.Equal({"1=HQ"}, Site.Options(page, "ddlToInv"))
        Assert.Contains("12=ธันวาคม", Site.Options(page, "RdoDues_DdlMonth"))
        ' Year options keep the Gregorian year as the value and show it plus 543, e.g. 2024 is
        ' shown as 2567.
        Assert.Contains(Now.Year & "=" & (Now.Year + 543), Site.Options(page, "RdoDues_DdlYear"))
    End Sub

    <Fact>
    Sub OpenPage_ShowsTheWorkingDocumentAndCancelsANewOneLeftBehind()
        Dim url As String = site.SignIn(1, 1)
        ' The New document is left unsaved; opening the plain address afterwards is expected to
        ' store it with status 99 and show no document.
        CreateDocument(url)
        Dim page As String = site.Open(url)
        Assert.Equal("-", Status(page))
        Assert.Equal(99, CInt(Db.Value("SELECT DocumentStatus FROM document")))

        ' A saved document has status 1 and is shown again on a plain opening.
        SaveNewDocument(url)
        page = site.Open(url)
        Assert.Equal("Working", Status(page))
        Assert.Equal(CStr(Db.Value("SELECT DocumentNumber FROM document WHERE DocumentStatus = 1")), Site.Inner(page, "lbDocumentNumber"))
    End Sub

    <Fact>
    Sub Visitor_NotSignedInOrWithoutTheQuery_IsSentToLogout()
        Dim url As String = site.SignIn(1, 1)
        ' A new Site has no auth cookie, so even a valid address must go to logout.
        Assert.EndsWith("/logout.aspx", Site.Location(New Site().Send(url)))
        For Each name As String In {"LangID", "StaffID", "StaffRoleID", "DocumentTypeID"}
            ' Each pass blanks one required value, e.g. StaffID=1 becomes StaffID=, while the
            ' cookie stays.
            Assert.EndsWith("/logout.aspx", Site.Location(site.Send(Regex.Replace(url, name & "=\d+", name & "="))))
        Next
    End Sub

    <Fact>
    Sub CreateDocument_StoresANewDocumentOfThisStaffAndInventory()
        Dim created As String = CreateDocument(site.SignIn(1, 1))
        Assert.Contains("Action=1&", created)
        Dim page As String = site.Open(created)
        Assert.Equal("New", Status(page))
        Assert.Equal("Request Document", Site.Inner(page, "lbDocumentName"))
        ' The row must carry today's date, staff 1, shop 1 and type 17 from the sign-in address.
        Assert.Equal(CStr(Db.Value("SELECT DocumentNumber FROM document WHERE DocumentStatus = 0 AND ShopID = 1 AND DocumentTypeID = 17 AND InsertStaffID = 1 AND DocumentDate = CURDATE()")), Site.Inner(page, "lbDocumentNumber"))
        Assert.Contains("Created by: </span><span>Somchai  Dee", page)
    End Sub

    <Fact>
    Sub CreateFromTemplate_CopiesTheTemplateLines_AndAnUnknownTemplateIsReported()
        Dim url As String = site.SignIn(1, 1)
        ' Action=5 with a known template redirects; following it shows a New document holding the
        ' template's lines.
        Dim page As String = site.Open(Site.Location(site.Send(url.Replace("?", "?Action=5&DocumentID=1&DocumentShopID=1&"))))
        Assert.Equal("New", Status(page))
        AssertLines("M001.*Flour.*10\.00.*Kg.*M003.*Egg.*30\.00.*Piece", page)

        ' Template 9 gives a 200 page with a message instead of a redirect.
        page = site.Open(url.Replace("?", "?Action=5&DocumentID=9&DocumentShopID=1&"))
        Assert.Equal("No template of this document type", Site.Inner(page, "msgResponse"))
    End Sub

    <Fact>
    Sub SaveHeader_StoresTheFieldsAndShowsThemAgain()
        Dim url As String = site.SignIn(1, 1)
        Dim saved As String = SaveNewDocument(url, "ddlToInv", "3", "txtNote", "rush order", "txtInvoice", "INV-7",
                                    "RdoDues_DdlDay", "20", "RdoDues_DdlMonth", "1", "RdoDues_DdlYear", Now.Year + 1)
        Dim page As String = site.Open(saved)
        Assert.Equal("Working", Status(page))
        Assert.Contains("value=""rush order""", Site.Tag(page, "txtNote"))
        Assert.Contains("value=""INV-7""", Site.Tag(page, "txtInvoice"))
        Dim fields As Dictionary(Of String, String) = Site.Fields(page)
        Assert.Equal("3", fields("ddlToInv"))
        Assert.Equal({"20", "1", (Now.Year + 1).ToString()}, {fields("RdoDues_DdlDay"), fields("RdoDues_DdlMonth"), fields("RdoDues_DdlYear")})
        ' The document date lists default to today.
        Assert.Equal({Now.Day.ToString(), Now.Month.ToString(), Now.Year.ToString()}, {fields("RdoDocs_DdlDay"), fields("RdoDocs_DdlMonth"), fields("RdoDocs_DdlYear")})
        ' Only one document exists at this point, so no filter is needed.
        Assert.Equal(New Date(Now.Year + 1, 1, 20), CDate(Db.Value("SELECT DueDate FROM document")))

        'the "--" due date saves none
        SaveNewDocument(url, "RdoDues_DdlDay", "-1", "RdoDues_DdlMonth", "-1", "RdoDues_DdlYear", "-1")
        ' -1 in all three lists is expected to store a null due date.
        Assert.Equal(1L, Db.Value("SELECT COUNT(*) FROM document WHERE DueDate IS NULL AND DocumentStatus = 1"))

        'a day past the end of the month saves the month's last day
        SaveNewDocument(url, "RdoDues_DdlDay", "31", "RdoDues_DdlMonth", "4", "RdoDues_DdlYear", Now.Year + 1)
        ' April has 30 days, so day 31 is expected to become 30 April; the highest DocumentID
        ' picks this newest document.
        Assert.Equal(New Date(Now.Year + 1, 4, 30), CDate(Db.Value("SELECT DueDate FROM document ORDER BY DocumentID DESC LIMIT 1")))
    End Sub

    <Fact>
    Sub DueDate_FollowsTheSetting()
        Dim url As String = site.SignIn(1, 1)
        Dim fields As Dictionary(Of String, String) = Site.Fields(site.Open(CreateDocument(url)))
        Dim tomorrow As Date = Now.AddDays(1)
        ' With the setting at its reset value of 1, a new document's due date defaults to
        ' tomorrow.
        Assert.Equal({tomorrow.Day.ToString(), tomorrow.Month.ToString(), tomorrow.Year.ToString()}, {fields("RdoDues_DdlDay"), fields("RdoDues_DdlMonth"), fields("RdoDues_DdlYear")})

        Db.Value("UPDATE programproperty SET PropertyValue = '0' WHERE PropertyName = 'PrintDefaultCystalOrPrintOtherCystal'")
        fields = Site.Fields(site.Open(CreateDocument(url)))
        ' With the setting at 0, no due date is proposed and all three lists show -1.
        Assert.Equal({"-1", "-1", "-1"}, {fields("RdoDues_DdlDay"), fields("RdoDues_DdlMonth"), fields("RdoDues_DdlYear")})
    End Sub

    <Fact>
    Sub AddLine_ByCode_AndAnUnknownCodeShowsNoData()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1))
        ' Targeting txtCode looks the material up without saving a line.
        Dim page As String = Site.Text(site.PostBack(saved, site.Open(saved), "txtCode", "txtCode", "M002"))
        Assert.Equal("Sugar", Site.Inner(page, "lbMaterialName"))
        Assert.Contains("value=""1.00""", Site.Tag(page, "txtAmount"))
        Assert.Equal({"1=Kg", "2=Bag"}, Site.Options(page, "ddlUnit"))
        ' The first unit is the selected one.
        Assert.Equal("1", Site.Fields(page)("ddlUnit"))
        ' Amount 3 in unit 2 (Bag) overrides the proposed 1.00 and Kg.
        Assert.Equal(saved, Site.Location(site.PostBack(saved, page, "btnSaveMaterial", "txtAmount", "3", "ddlUnit", "2")))
        page = site.Open(saved)
        AssertLines("M002</a>.*Sugar.*3\.00.*Bag", page)

        page = Site.Text(site.PostBack(saved, page, "txtCode", "txtCode", "X999"))
        Assert.Equal("No Data", Site.Inner(page, "lbMaterialName"))
        ' Fields skips disabled inputs, so this button cannot be posted from this page.
        Assert.Contains("disabled=", Site.Tag(page, "btnSaveMaterial"))

        'a name is shown as it is stored
        Db.Value("INSERT INTO materials VALUES (4, 'M004', 'Rye <fine>', 1); INSERT INTO materialunit VALUES (4, 1, 1, 40)")
        AddLine(saved, "M004", "1")
        ' The stored brackets must reach the page HTML-encoded.
        Assert.Contains("Rye &lt;fine&gt;</td>", site.Open(saved))
    End Sub

    <Fact>
    Sub EditLine_ChangesIt_AndCancelGoesBack()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1))
        AddLine(saved, "M001", "5")
        ' The edit link of the only line opens it with Action=3 and ModeEdit=1.
        Dim edit As String = Regex.Match(site.Open(saved), "href=""(RequestDocument.aspx\?Action=3&ModeEdit=1[^""]*)""").Groups(1).Value
        Dim page As String = site.Open(edit)
        Assert.Contains("value=""M001""", Site.Tag(page, "txtCode"))
        Assert.Contains("value=""5.00""", Site.Tag(page, "txtAmount"))
        ' Edit mode is expected to show no line check boxes.
        Assert.Empty(Site.LineIDs(page))
        Assert.Equal(saved, Site.Location(site.PostBack(edit, page, "btnSaveMaterial", "txtAmount", "8", "ddlUnit", "2")))
        AssertLines("M001</a>.*Flour.*8\.00.*Bag", site.Open(saved))

        ' Cancel also redirects back, and the amount 9 posted with it must not be stored.
        Assert.Equal(saved, Site.Location(site.PostBack(edit, site.Open(edit), "btnCancelMaterial", "txtAmount", "9")))
        Assert.Equal(8D, CDec(Db.Value("SELECT Amount FROM docdetail")))
    End Sub

    <Fact>
    Sub DeleteLines_RemovesTheCheckedOnes()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1))
        AddLine(saved, "M001", "1")
        AddLine(saved, "M002", "2")
        AddLine(saved, "M003", "3")
        Dim page As String = site.Open(saved)
        Dim ids As String() = Site.LineIDs(page)
        ' Fields leaves check boxes out, so only these ids are sent, joined by commas the way the
        ' form collection joins same-named values.
        Assert.Equal(saved, Site.Location(site.PostBack(saved, page, "btnDelete", "chk", ids(0) & "," & ids(2))))
        Assert.Equal({ids(1)}, Site.LineIDs(site.Open(saved)))
    End Sub

    <Fact>
    Sub Approve_IsRefusedWithoutLines_AndDoneWithThem()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1))
        ' Without lines the post re-renders with a script alert instead of redirecting.
        Dim page As String = Site.Text(site.PostBack(saved, site.Open(saved), "btnAppove"))
        Assert.Contains("alert('Please add material lines first.')", page)

        AddLine(saved, "M001", "2")
        Assert.Equal(saved, Site.Location(site.PostBack(saved, site.Open(saved), "btnAppove")))
        page = site.Open(saved)
        Assert.Equal("Approved", Status(page))
        Assert.Contains("Approve by: </span><span>Somchai  Dee", page)
        ' Approval stores status 2 and the approving staff.
        Assert.Equal(1, CInt(Db.Value("SELECT ApproveStaffID FROM document WHERE DocumentStatus = 2")))
        ' HQ staff may still cancel an approved document.
        Assert.DoesNotContain("disabled=", Site.Tag(page, "btnCancelDocment"))
    End Sub

    <Fact>
    Sub ApprovedDocument_TakesNoMoreLines_AndBranchStaffMayNotCancelIt()
        ' Staff 2 at branch inventory 2, in the default language 1.
        Dim url As String = site.SignIn(2, 2)
        Dim saved As String = SaveNewDocument(url)
        AddLine(saved, "M001", "2")
        site.PostBack(saved, site.Open(saved), "btnAppove")
        Dim page As String = site.Open(saved)
        Assert.Equal("Approved", Status(page))
        ' Branch staff get the cancel button disabled once the document is approved.
        Assert.Contains("disabled=", Site.Tag(page, "btnCancelDocment"))

        page = Site.Text(site.PostBack(saved, page, "txtCode", "txtCode", "M002"))
        ' Save Line is posted anyway; the server is expected to answer with a message and keep the
        ' single line.
        page = Site.Text(site.PostBack(saved, page, "btnSaveMaterial", "txtAmount", "4"))
        Assert.Equal("The document can no longer be changed", Site.Inner(page, "msgResponse"))
        Assert.Equal(1L, Db.Value("SELECT COUNT(*) FROM docdetail"))
    End Sub

    <Fact>
    Sub CancelDocument_GoesToTheStartPage_AndStaysCancelled()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1))
        Dim location As String = Site.Location(site.PostBack(saved, site.Open(saved), "btnCancelDocment"))
        ' The start page gets a=1 and the sign-in values, without DocumentTypeID.
        Assert.EndsWith("/default.aspx?a=1&LangID=1&StaffID=1&StaffRoleID=1&InvenID=1", location)
        Dim page As String = site.Open(saved)
        Assert.Equal("Cancelled", Status(page))
        Assert.Contains("Cancel by: </span><span>Somchai  Dee", page)
    End Sub

    <Fact>
    Sub ChangeInventory_TheRequestToListFollows()
        Dim created As String = CreateDocument(site.SignIn(1, 1))
        ' Choosing inventory 2 as the source posts back and rebuilds the target list to HQ only.
        Dim page As String = Site.Text(site.PostBack(created, site.Open(created), "ddlInv", "ddlInv", "2"))
        Assert.Equal({"1=HQ"}, Site.Options(page, "ddlToInv"))
    End Sub

    <Fact>
    Sub WindowButtons_OpenTheirPagesWithTheDocument()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1), "ddlToInv", "2")
        Dim page As String = site.Open(saved)
        Dim id As String = Db.Value("SELECT DocumentID FROM document")
        Dim doc As String = "DocumentID=" & id & "&DocumentShopID=1"
        ' Each button re-renders the page with a window.open script; the regex takes the first
        ' quoted address.
        Dim opens = Function(button As String) Regex.Match(Site.Text(site.PostBack(saved, page, button)), "window.open\('([^']*)'").Groups(1).Value
        ' selToInvID=2 comes from the ddlToInv value saved above.
        Assert.Equal("SearchTranferOrRequestDocument.aspx?Action=2&RequestFormID=RequestDocument&" & doc & "&selInvID=1&selToInvID=2" & Staff1Query, opens("btnSeachDocument"))
        Assert.Equal("SearchDocumentTemplate.aspx?Action=5&RequestFormID=RequestDocument&" & doc & "&selInvID=1&selToInvID=2" & Staff1Query, opens("btnCreateDocumentfromTemplate"))
        Assert.Equal("SearchMaterials.aspx?Action=2&RequestFormID=RequestDocument&" & doc & Staff1Query, opens("btnSearchMaterial"))
        Assert.Equal("DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=RequestDocument&" & doc & Staff1Query, opens("cmdEditMultipleDocDetail"))
        Assert.Equal("Report/CrDocRequestAndTransfer.aspx?docID=" & id & "&docShopID=1&docTypeID=17" & Staff1Query, opens("btnPrint"))

        ' With the setting at 0 the print button opens a different report page.
        Db.Value("UPDATE programproperty SET PropertyValue = '0' WHERE PropertyName = 'PrintDefaultCystalOrPrintOtherCystal'")
        page = site.Open(saved)
        Assert.Equal("Report/CRReportTransferDocument.aspx?viewRPT=1&" & doc & "&selInvID=1&selToInvID=2" & Staff1Query, opens("btnPrint"))

        'the action of the address goes on encoded
        saved = saved.Replace("Action=2", "Action=2'")
        page = site.Open(saved)
        Assert.StartsWith("SearchMaterials.aspx?Action=2%27&", opens("btnSearchMaterial"))
    End Sub

    <Fact>
    Sub ViewMode_HidesMenuAndToolBar_AndAChosenMaterialFillsTheForm()
        Dim saved As String = SaveNewDocument(site.SignIn(1, 1))
        Dim number As String = Db.Value("SELECT DocumentNumber FROM document")
        ' Action=4 is view mode: header and toolbar are hidden but the document is still shown.
        Dim page As String = site.Open(saved.Replace("Action=2", "Action=4"))
        Assert.Contains("display:none", Site.Tag(page, "xHeader"))
        Assert.Contains("display:none", Site.Tag(page, "xButton"))
        Assert.Equal(number, Site.Inner(page, "lbDocumentNumber"))

        ' selMaterial=1 with MaterialCode fills the line form with M003, its proposed amount 12.00
        ' and its two units.
        page = site.Open(saved & "&selMaterial=1&MaterialCode=M003")
        Assert.DoesNotContain("display:none", Site.Tag(page, "xButton"))
        Assert.Equal(number, Site.Inner(page, "lbDocumentNumber"))
        Assert.Contains("value=""M003""", Site.Tag(page, "txtCode"))
        Assert.Equal("Egg", Site.Inner(page, "lbMaterialName"))
        Assert.Contains("value=""12.00""", Site.Tag(page, "txtAmount"))
        Assert.Equal({"3=Piece", "4=Box"}, Site.Options(page, "ddlUnit"))
    End Sub

    <Fact>
    Sub Branch_WorksThroughHQ_AndWithHQNotAnsweringDisablesItsButtons()
        Dim url As String = site.SignIn(2, 2)
        Dim saved As String = SaveNewDocument(url)
        Assert.Equal("Working", Status(site.Open(saved)))
        ' A branch document is stored with HQ, inventory 1, as its target.
        Assert.Equal(1, CInt(Db.Value("SELECT DocumentToInventoryID FROM document WHERE ShopID = 2 AND InsertStaffID = 2")))

        ' The reserved .invalid domain never resolves, so HQ cannot be reached.
        Db.Value("UPDATE ipconnection SET IPConnection = 'hq.invalid'")
        Dim page As String = site.Open(url)
        Assert.Equal("HQ cannot be reached, please try again later.", Site.Inner(page, "msgResponse"))
        ' Each listed document button must be disabled while HQ cannot be reached.
        For Each button As String In {"btnCreateDocument", "btnCreateDocumentfromTemplate", "btnSeachDocument", "btnSave", "btnAppove", "btnCancelDocment", "btnPrint"}
            Assert.Contains("disabled=", Site.Tag(page, button))
        Next

        'HQ is the database that the connection names
        Db.Value("UPDATE ipconnection SET IPConnection = '127.0.0.1', DatabaseName = 'nohq'")
        Assert.Equal("HQ cannot be reached, please try again later.", Site.Inner(site.Open(url), "msgResponse"))
    End Sub
End Class
