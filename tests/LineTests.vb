''' <summary>
''' Exercises the line editor of a saved transfer: looking up a material, the stock shown in each
''' unit, and adding, editing and deleting lines. Each test builds its document through the
''' DocumentTests helpers on a freshly reset database. Lines reads docdetail back ordered by
''' DocDetailID, so row indexes follow the order in which lines were added. Stock is taken at the
''' document date and shown in the chosen unit, so 50,000 g reads as 50 kg.
''' </summary>
Public Class LineTests
    Public Sub New()
        ResetDatabase()
    End Sub

    Private Shared Function Lines(ByVal id As Integer) As DataTable
        Return Sql("SELECT DocDetailID, MaterialID, UnitID, Amount, UnitSmallAmount, ExtraText1 FROM docdetail WHERE DocumentID = @p0 ORDER BY DocDetailID", id)
    End Function

    <Fact>
    Public Sub FindingAMaterialShowsItsNameAmountAndStockInEachUnitAtTheDocumentDate()
        Dim b As New Browser()
        DocumentTests.CreateAndSave(b)
        ' The movement dated tomorrow falls after the document date and must not count, so the
        ' stock shown stays at 50,000 g.
        Sql("INSERT INTO stockmovement (InventoryID, MaterialID, StockDate, Amount) VALUES (1, 1, @p0, 7000)", Today.AddDays(1))
        b.Click("txtCode", "txtCode", "M001")
        Assert.Equal({"น้ำตาลทราย Sugar", "1.00"}, {b.Text("lbMaterialName"), b.Selected("txtAmount")})
        ' Each unit option carries the stock in that unit; the page then selects unit 2 and shows
        ' its figure.
        Assert.Equal({"1|<span style=""color:blue;"">50,000.00 กรัม g</span>", "2|<span style=""color:blue;"">50.00 กิโลกรัม kg</span>"}, b.Options("ddlUnit"))
        Assert.StartsWith("2|", b.Selected("ddlUnit"))
        Assert.Equal("50.00 กิโลกรัม kg", b.Text("lbMaterialStock"))

        ' Changing the unit posts back, and the stock label follows the new unit.
        b.Click("ddlUnit", "ddlUnit", b.Options("ddlUnit")(0))
        Assert.Equal("50,000.00 กรัม g", b.Text("lbMaterialStock"))

        ' An unknown code shows No Data in red, zeroes the amount and disables saving the line.
        b.Click("txtCode", "txtCode", "X99")
        Assert.Equal({"No Data", "0.00"}, {b.Text("lbMaterialName"), b.Selected("txtAmount")})
        Assert.Contains("color:Red", b.Tag("lbMaterialName"))
        Assert.Contains("disabled", b.Tag("btnSaveMaterial"))
    End Sub

    <Fact>
    Public Sub TheMaterialPopupsAnswerFillsTheEditor()
        Dim b As New Browser()
        Dim id As Integer = DocumentTests.CreateAndSave(b)
        ' selMaterial with MaterialCode is how the material popup returns its choice; the page
        ' then loads M003 as if it had been typed.
        b.Page("&Action=2&DocumentID=" & id & "&DocumentShopID=1&selMaterial=1&MaterialCode=M003")
        Assert.Equal({"M003", "นมสด Fresh milk", "2.00"}, {b.Selected("txtCode"), b.Text("lbMaterialName"), b.Selected("txtAmount")})
        ' Tags and the "id|" prefix are stripped to compare only the text: 2 boxes of 12 litres
        ' match the 24 litres shown.
        Assert.Equal("2.00 กล่อง 12 litre box", Regex.Replace(b.Options("ddlUnit")(2), "<[^>]+>|^\d+\|", ""))
        Assert.Equal("24.00 ลิตร litre", b.Text("lbMaterialStock"))
    End Sub

    <Fact>
    Public Sub AddingALineStoresItWithinTheStockUnlessThePropertyAllowsMore()
        Dim b As New Browser()
        Dim id As Integer = DocumentTests.CreateAndSave(b)
        DocumentTests.AddLine(b, "M001", "2", 2)
        Dim line As DataRow = Lines(id).Rows(0)
        ' 2 kg is stored with UnitSmallAmount 2000, and ExtraText1 keeps the stock text that was
        ' shown when the line was added.
        Assert.Equal({1, 2, 2D, 2000D}, {line("MaterialID"), line("UnitID"), line("Amount"), line("UnitSmallAmount")})
        Assert.Contains("50.00 กิโลกรัม kg", line("ExtraText1"))
        Assert.Contains(">M001</a>", b.Html)

        ' 2 of M002 in unit 3 exceeds its stock, so an alert refuses the line and nothing is
        ' stored.
        DocumentTests.AddLine(b, "M002", "2", 3)
        Assert.Contains("alert('! สต๊อกสินค้าไม่เพียงพอต่อการโอนย้าย", b.Html)
        Assert.Equal(1, Lines(id).Rows.Count)
        Sql("UPDATE property SET AllowTranferWhenNoMaterialInStock = 1")
        ' Once the property allows short stock, the same line is stored with UnitSmallAmount 50.
        DocumentTests.AddLine(b, "M002", "2", 3)
        Assert.Equal(50D, CDec(Lines(id).Rows(1)("UnitSmallAmount")))
    End Sub

    <Fact>
    Public Sub EditingALineUpdatesOnlyThatLineAndCancelLeavesItAsItWas()
        Dim b As New Browser()
        Dim id As Integer = DocumentTests.CreateAndSave(b)
        DocumentTests.AddLine(b, "M001", "2", 2)
        DocumentTests.AddLine(b, "M003", "1", 5)
        Dim milk As Integer = Lines(id).Rows(1)("DocDetailID")
        ' The edit link is picked out of the grid by DocDetailID, so it opens the M003 line and
        ' not the first line.
        b.Open(Regex.Match(b.Html, "href=""(TransferDocument.aspx\?Action=3&ModeEdit=1&DocDetailID=" & milk & "&[^""]*)""").Groups(1).Value)
        Assert.Equal({"M003", "1.00"}, {b.Selected("txtCode"), b.Selected("txtAmount")})
        Assert.StartsWith("5|", b.Selected("ddlUnit"))
        ' Cancel leaves edit mode for Action=2 without writing anything.
        b.Click("btnCancelMaterial")
        Assert.Contains("Action=2", b.Url.Query)

        b.Page("&Action=3&ModeEdit=1&DocDetailID=" & milk & "&DocumentID=" & id & "&DocumentShopID=1")
        ' Saving in edit mode with the first unit option stores 3 in unit 4 on this line only; the
        ' M001 line keeps 2 and 2000.
        b.Click("btnSaveMaterial", "txtAmount", "3", "ddlUnit", b.Options("ddlUnit")(0))
        Assert.Equal({2D, 2000D, 3D, 4, 3D}, {Lines(id).Rows(0)("Amount"), Lines(id).Rows(0)("UnitSmallAmount"), Lines(id).Rows(1)("Amount"), Lines(id).Rows(1)("UnitID"), Lines(id).Rows(1)("UnitSmallAmount")})
    End Sub

    <Fact>
    Public Sub SaveLineChecksTheStockInTheUnitChosenLastWhenAddingAndEditing()
        Dim b As New Browser()
        Dim id As Integer = DocumentTests.CreateAndSave(b)
        b.Click("txtCode", "txtCode", "M001")
        ' The unit and the amount change in one postback, and the typed amount has to survive the
        ' unit refresh.
        b.Click("ddlUnit", "ddlUnit", b.Options("ddlUnit")(0), "txtAmount", "60000")
        Assert.Equal({"50,000.00 กรัม g", "60000"}, {b.Text("lbMaterialStock"), b.Selected("txtAmount")})
        Assert.StartsWith("1|", b.Selected("ddlUnit"))
        ' 60000 g is over the 50,000 g stock in the unit chosen last, so the save is refused.
        b.Click("btnSaveMaterial")
        Assert.Contains("alert('! สต๊อกสินค้าไม่เพียงพอ", b.Html)
        Assert.Equal(0, Lines(id).Rows.Count)
        ' 500 g fits and is stored in unit 1, where the amount and the small amount are equal.
        b.Click("btnSaveMaterial", "txtAmount", "500")
        Assert.Equal({1, 500D, 500D}, {Lines(id).Rows(0)("UnitID"), Lines(id).Rows(0)("Amount"), Lines(id).Rows(0)("UnitSmallAmount")})

        DocumentTests.AddLine(b, "M001", "3", 2)
        DocumentTests.AddLine(b, "M003", "1", 5)
        b.Page("&Action=3&ModeEdit=1&DocDetailID=" & Lines(id).Rows(1)("DocDetailID") & "&DocumentID=" & id & "&DocumentShopID=1")
        ' The second line (3 kg of M001) is edited into 500 g; the stock check and the stored unit
        ' follow grams, and the M003 line after it is left as it was.
        b.Click("ddlUnit", "ddlUnit", b.Options("ddlUnit")(0), "txtAmount", "500")
        b.Click("btnSaveMaterial")
        Assert.Equal({500D, 500D, 1D, 1000D}, {Lines(id).Rows(1)("Amount"), Lines(id).Rows(1)("UnitSmallAmount"), Lines(id).Rows(2)("Amount"), Lines(id).Rows(2)("UnitSmallAmount")})
    End Sub

    <Fact>
    Public Sub DeleteRemovesOnlyTheTickedLines()
        Dim b As New Browser()
        Dim id As Integer = DocumentTests.CreateAndSave(b)
        DocumentTests.AddLine(b, "M001", "2", 2)
        DocumentTests.AddLine(b, "M003", "1", 5)
        DocumentTests.AddLine(b, "M002", "1", 3)
        ' With nothing ticked, delete removes no line.
        b.Click("btnDelete")
        Assert.Equal(3, Lines(id).Rows.Count)
        ' chk posts the ticked DocDetailIDs separated by commas; the first and third lines go, and
        ' only material 3 remains.
        b.Click("btnDelete", "chk", Lines(id).Rows(0)("DocDetailID") & "," & Lines(id).Rows(2)("DocDetailID"))
        Assert.Equal(3, Lines(id).Rows(0)("MaterialID"))
        Assert.Equal(1, Lines(id).Rows.Count)
    End Sub

    <Fact>
    Public Sub TheMaterialSearchAndSeveralLinesButtonsOpenTheirPopups()
        Dim b As New Browser()
        Dim id As Integer = DocumentTests.CreateAndSave(b)
        b.Click("btnSearchMaterial")
        Assert.Contains("window.open('SearchMaterials.aspx?Action=2&RequestFormID=TransferDocument&DocumentID=" & id & "&DocumentShopID=1", b.Html)
        b.Click("cmdEditMultipleDocDetail")
        Assert.Contains("window.open('DocumentTemplate_EditMultiMaterials.aspx?Action=6&requestFormID=TransferDocument&DocumentID=" & id & "&DocumentShopID=1", b.Html)
    End Sub
End Class
