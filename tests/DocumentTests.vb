''' <summary>
''' Drives a transfer document through its life cycle in a browser and checks both the page and the
''' document table after each step. The constructor resets the database, and xUnit builds a new
''' instance for every test, so each test starts from the same sample data. Create, CreateAndSave
''' and AddLine are shared with LineTests and act on the same Browser, so later clicks work on the
''' document the helper left open. Stock figures are in the material's smallest unit, so 2 kg of
''' M001 is 2000.
''' </summary>
Public Class DocumentTests
    Public Sub New()
        ResetDatabase()
    End Sub

    ' Creates a document on the page and returns its id.
    Public Shared Function Create(ByVal b As Browser, Optional ByVal staff As Integer = 1) As Integer
        ' The page is opened as the given staff, and the id is read from the Browser after the
        ' create postback has reopened the page on the new record.
        Return b.Page(staff:=staff).Click("btnCreateDocument").DocumentID
    End Function

    ' Creates a document and saves it to Silom branch (inventory 3).
    Public Shared Function CreateAndSave(ByVal b As Browser, Optional ByVal staff As Integer = 1) As Integer
        Dim id As Integer = Create(b, staff)
        ' The destination inventory is posted in the same postback as the save click.
        b.Click("btnSave", "ddlToInv", "3")
        Return id
    End Function

    ' Adds a line through the editor: types the code (a postback), then the amount and the unit.
    Public Shared Sub AddLine(ByVal b As Browser, ByVal code As String, ByVal amount As String, ByVal unitID As Integer)
        ' Typing the code posts back so that the page fills ddlUnit for that material; a unit can
        ' only be picked after that round trip.
        b.Click("txtCode", "txtCode", code)
        ' Option values start with the unit id and a bar, such as "2|" for unit 2, so the prefix
        ' match finds the unit whatever stock text follows.
        b.Click("btnSaveMaterial", "txtAmount", amount, "ddlUnit", b.Options("ddlUnit").First(Function(v) v.StartsWith(unitID & "|")))
    End Sub

    Private Shared Function Doc(ByVal id As Integer) As DataRow
        ' Rows(0) throws on an unknown id, so a missing document fails the test instead of
        ' yielding a blank row.
        Return Sql("SELECT * FROM document WHERE DocumentID = @p0", id).Rows(0)
    End Function

    <Fact>
    Public Sub CreateMakesANewDocumentAndReopensOnIt()
        Dim b As New Browser()
        Dim id As Integer = Create(b)
        ' A new document starts at status 0, in shop 1, with the creating staff recorded.
        Assert.Equal({0, 1, 1}, {Doc(id)("DocumentStatus"), Doc(id)("ShopID"), Doc(id)("InsertStaffID")})
        ' The number is TR plus the id padded to six digits, so id 4 gives TR000004.
        Assert.Equal("TR" & id.ToString("000000"), Doc(id)("DocumentNumber"))
        ' Action=1 marks a document that has not been saved yet; after a save the URL carries
        ' Action=2.
        Assert.Contains("Action=1", b.Url.Query)
        Assert.Equal(Doc(id)("DocumentNumber"), b.Text("lbDocumentNumber"))
        Assert.Equal("Transfer between inventories", b.Text("lbDocumentName"))
        Assert.Equal("New", b.Text("lbDocumentStatus"))
        Assert.Equal(Today.Day.ToString, b.Selected("RdoDocs_DdlDay"))
        Assert.Contains("Created by: </span><span>สมชาย  ใจดี</span>", b.Html)
        Assert.True(b.Shown("btnSave") And b.Shown("btnCancelDocment"))
        ' Approve and print are withheld until the header has been saved once.
        Assert.False(b.Shown("btnAppove") Or b.Shown("btnPrint") Or b.Shown("btnCreateDocument"))
    End Sub

    <Fact>
    Public Sub SaveStoresTheHeaderOpensTheDocumentAndRecordsWhoUpdatedIt()
        Dim b As New Browser()
        Dim id As Integer = Create(b)
        b.Click("btnSave", "ddlToInv", "3", "RdoDues_DdlDay", "20", "RdoDues_DdlMonth", "12", "RdoDues_DdlYear", Today.Year.ToString, "txtNote", "For Silom", "txtInvoice", "INV-7")
        Dim row As DataRow = Doc(id)
        ' The first save moves the status from 0 to 1 but leaves UpdateStaffID at 0; only a later
        ' save records who updated.
        Assert.Equal({1, 3, 0}, {row("DocumentStatus"), row("ToInventoryID"), row("UpdateStaffID")})
        Assert.Equal({"For Silom", "INV-7"}, {row("DocumentNote"), row("InvoiceRef")})
        Assert.Equal(New DateTime(Today.Year, 12, 20), row("DueDate"))
        Assert.Contains("Action=2", b.Url.Query)
        Assert.Equal({"Saved", "3", "20", "INV-7"}, {b.Text("lbDocumentStatus"), b.Selected("ddlToInv"), b.Selected("RdoDues_DdlDay"), b.Selected("txtInvoice")})
        Assert.True(b.Shown("btnAppove") And b.Shown("btnPrint") And b.Shown("trEdit"))
        Assert.Contains("disabled=", b.Tag("ddlInv"))

        ' Saving again with no fields posted keeps status 1 and now stores staff 1 as the updater.
        b.Click("btnSave")
        Assert.Equal({1, 1, 1}, {Doc(id)("DocumentStatus"), Doc(id)("UpdateStaffID"), Doc(id)("ShopID")})
        Assert.Contains("Updated by: </span><span>สมชาย  ใจดี</span>", b.Html)
    End Sub

    <Fact>
    Public Sub ApproveMovesTheStockShowsTheDocumentReadOnlyAndCancelGivesTheStockBack()
        Dim b As New Browser()
        Dim id As Integer = CreateAndSave(b)
        AddLine(b, "M001", "2", 2)
        b.Click("btnAppove")
        Assert.Equal({2, 1}, {Doc(id)("DocumentStatus"), Doc(id)("ApproveStaffID")})
        ' Inventory 1 starts with 50000 of material 1, so approving 2000 leaves 48000 there and
        ' puts 2000 into inventory 3.
        Assert.Equal(48000D, Stock(1, 1))
        Assert.Equal(2000D, Stock(3, 1))
        Assert.Equal("Approved", b.Text("lbDocumentStatus"))
        Assert.False(b.Shown("btnSave") Or b.Shown("btnAppove") Or b.Shown("trEdit"))
        ' No ModeEdit link remains, so the lines of an approved document can't be opened for
        ' editing.
        Assert.DoesNotContain("ModeEdit", b.Html)

        b.Click("btnCancelDocment")
        ' Cancelling an approved document sets status 99 and returns both inventories to their
        ' sample stock.
        Assert.Equal(99, Doc(id)("DocumentStatus"))
        Assert.Equal({50000D, 0D}, {Stock(1, 1), Stock(3, 1)})
    End Sub

    <Fact>
    Public Sub ApprovalIsRefusedForNoLinesForAFutureDateAndForShortStockUnlessThePropertyAllowsIt()
        Dim b As New Browser()
        Dim id As Integer = CreateAndSave(b)
        ' With no lines, approval stops at an alert and the status stays at 1.
        b.Click("btnAppove")
        Assert.Contains("alert('Add materials to the document before approving it')", b.Html)
        Assert.Equal(1, Doc(id)("DocumentStatus"))

        AddLine(b, "M001", "2", 2)
        ' A movement of -49000 leaves 1000 of material 1, short of the 2000 the line needs, so
        ' approval is refused and the shortage popup opens instead.
        Sql("INSERT INTO stockmovement (InventoryID, MaterialID, StockDate, Amount) VALUES (1, 1, '2020-01-02', -49000)")
        b.Click("btnAppove")
        Assert.Contains("MaterialInSockForTransfer.aspx?Action=1&DocumentID=" & id, b.Html)
        Assert.Equal(1, Doc(id)("DocumentStatus"))
        Sql("UPDATE property SET AllowTranferWhenNoMaterialInStock = 1")
        ' Once the property allows short stock, the approval goes through and drives the stock to
        ' 1000 - 2000 = -1000; the posted note is stored as well.
        b.Click("btnAppove", "txtNote", "Short of sugar")
        Assert.Equal({2, "Short of sugar"}, {Doc(id)("DocumentStatus"), Doc(id)("DocumentNote")})
        Assert.Equal(-1000D, Stock(1, 1))
        Assert.Contains("MaterialInSockForTransfer.aspx?Action=1&DocumentID=" & id, b.Html)
        Assert.Contains("window.location.href = 'TransferDocument.aspx?Action=2&DocumentID=" & id, b.Html)

        Dim tomorrow As DateTime = Today.AddDays(1)
        Dim future As Integer = Create(b)
        ' A document dated tomorrow is refused at approval even though it has a line.
        b.Click("btnSave", "ddlToInv", "3", "RdoDocs_DdlDay", tomorrow.Day.ToString, "RdoDocs_DdlMonth", tomorrow.Month.ToString, "RdoDocs_DdlYear", tomorrow.Year.ToString)
        AddLine(b, "M001", "1", 2)
        b.Click("btnAppove")
        Assert.Equal("A document dated after today can't be approved", b.Text("msgResponse"))
        Assert.Equal(1, Doc(future)("DocumentStatus"))
    End Sub

    <Fact>
    Public Sub ReopenShowsTheOpenDocumentCancelsANewOneAndReportsUnknownIds()
        Dim b As New Browser()
        Dim id As Integer = CreateAndSave(b)
        ' Opening the page with no document id brings back the open saved document.
        b.Page()
        Assert.Equal(Doc(id)("DocumentNumber"), b.Text("lbDocumentNumber"))

        Dim unsaved As Integer = Create(b)
        ' A created but unsaved document is cancelled by the reopen, with the viewing staff as
        ' canceller, and the page shows no document.
        b.Page()
        Assert.Equal({99, 1}, {Doc(unsaved)("DocumentStatus"), Doc(unsaved)("CancelStaffID")})
        Assert.Equal("-", b.Text("lbDocumentStatus"))

        ' An unknown id is reported both by an alert and in msgResponse.
        b.Page("&Action=2&DocumentID=999&DocumentShopID=1")
        Assert.Contains("alert('Document not found')", b.Html)
        Assert.Equal("Document not found", b.Text("msgResponse"))
    End Sub

    <Fact>
    Public Sub CancelEndsTheDocumentAndFollowsTheRolePermission()
        Dim b As New Browser()
        Dim id As Integer = CreateAndSave(b)
        b.Click("btnCancelDocment")
        Assert.Equal({99, 1}, {Doc(id)("DocumentStatus"), Doc(id)("CancelStaffID")})
        Assert.Equal("Cancelled", b.Text("lbDocumentStatus"))
        Assert.False(b.Shown("btnSave") Or b.Shown("trEdit"))

        Dim clerk As New Browser()
        ' Staff 2 can create and save but finds cancel and approve disabled.
        CreateAndSave(clerk, 2)
        Assert.Contains("disabled", clerk.Tag("btnCancelDocment"))
        Assert.Contains("disabled", clerk.Tag("btnAppove"))
    End Sub

    <Fact>
    Public Sub PrintAndSearchOpenTheirPopupsWithTheDocumentIds()
        Dim b As New Browser()
        Dim id As Integer = CreateAndSave(b)
        b.Click("btnPrint")
        Assert.Contains("window.open('Report/CRReportTransferDocument.aspx?viewRPT=1&DocumentID=" & id & "&DocumentShopID=1", b.Html)
        ' This property switches print from the default report, which takes DocumentID, to another
        ' one that takes docID, docShopID and docTypeID=3.
        Sql("UPDATE property SET PrintDefaultCystalOrPrintOtherCystal = 1")
        b.Click("btnPrint")
        Assert.Contains("window.open('Report/CrDocRequestAndTransfer.aspx?docID=" & id & "&docShopID=1&docTypeID=3", b.Html)
        b.Click("btnSeachDocument")
        Assert.Contains("window.open('SearchTranferOrRequestDocument.aspx?RequestFormID=TransferDocument&DocumentID=" & id, b.Html)
    End Sub
End Class
