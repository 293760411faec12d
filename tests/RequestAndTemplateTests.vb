''' <summary>
''' Covers transfers started from a request document (Action=4) or from a template (Action=5), and
''' the compare form that keeps transferred amounts close to the requested ones. Lines renders
''' docdetail as "material unit amount" groups joined by semicolons, such as "1 2 2;2 3 1".
''' CompareTransfer turns the compare form on for document type 3 and saves a transfer from sample
''' request 1, and the compare tests start from that state.
''' </summary>
Public Class RequestAndTemplateTests
    Public Sub New()
        ResetDatabase()
    End Sub

    ''' <summary>
    ''' Points at sample request 1 of shop 2, in status 2.
    ''' </summary>
    Private Const FromRequest As String = "&Action=4&DocumentID=1&DocumentShopID=2&DocumentStatus=2&RefDocumentShopID=2"

    Private Shared Function Lines(ByVal id As Integer) As String
        Return String.Join(";", Sql("SELECT MaterialID, UnitID, Amount FROM docdetail WHERE DocumentID = @p0 ORDER BY DocDetailID", id).Rows.Cast(Of DataRow).
                           Select(Function(r) r(0) & " " & r(1) & " " & CDec(r(2)).ToString("0.##")))
    End Function

    <Fact>
    Public Sub ARequestDocumentStartsATransferWithItsLinesAndReference()
        Dim b As New Browser()
        b.Page(FromRequest)
        Dim id As Integer = b.DocumentID
        Assert.Contains("Action=2", b.Url.Query)
        ' The new transfer belongs to shop 1, takes destination 2 from the request and records
        ' request 1 of shop 2 as its reference.
        Assert.Equal({1, 2, 1, 2}, Sql("SELECT ShopID, ToInventoryID, DocumentRefID, DocumentRefShopID FROM document WHERE DocumentID = @p0", id).Rows(0).ItemArray.Select(Function(v) CInt(v)))
        Assert.Equal("1 2 2;2 3 1", Lines(id))
        ' The request's number is carried into the invoice field.
        Assert.Equal("RQ000001", b.Selected("txtInvoice"))

        b.Page(FromRequest.Replace("DocumentID=1", "DocumentID=999"))
        Assert.Equal("Source document not found", b.Text("msgResponse"))
        ' An unknown source creates no document, so the count stays at the 3 in the sample data.
        Assert.Equal(3L, Scalar("SELECT COUNT(*) FROM document"))
    End Sub

    <Fact>
    Public Sub ATemplateStartsATransferAndItsButtonsFollowTheDocumentType()
        Dim b As New Browser()
        Assert.True(b.Page().Shown("btnCreateDocumentfromTemplate"))
        b.Page("&Action=5&DocumentID=2&DocumentShopID=1")
        Dim id As Integer = b.DocumentID
        Assert.Contains("Action=2", b.Url.Query)
        ' A template copies its destination and lines but leaves no reference, so DocumentRefID is
        ' 0.
        Assert.Equal({1, 3, 0}, Sql("SELECT ShopID, ToInventoryID, DocumentRefID FROM document WHERE DocumentID = @p0", id).Rows(0).ItemArray.Select(Function(v) CInt(v)))
        Assert.Equal("3 5 2;1 2 1", Lines(id))

        Sql("UPDATE document SET DocumentStatus = 99 WHERE DocumentID = 2")
        ' With template 2 cancelled and the type limited to new documents from templates, neither
        ' create button is offered.
        Sql("UPDATE documenttype SET NewDocumentOnlyFromTemplate = 1 WHERE DocumentTypeID = 3")
        b.Page()
        Assert.False(b.Shown("btnCreateDocumentfromTemplate") Or b.Shown("btnCreateDocument"))
    End Sub

    <Fact>
    Public Sub TheRequestAndTemplateButtonsOpenTheirPopups()
        Dim b As New Browser()
        b.Page().Click("btnSearchRequestDocument")
        Assert.Contains("window.open('SearchTranferOrRequestDocument.aspx?Action=4&RequestFormID=TransferDocument&DocumentID=0&DocumentShopID=0&selInvID=1", b.Html)
        b.Click("btnCreateDocumentfromTemplate")
        Assert.Contains("window.open('SearchDocumentTemplate.aspx?Action=5&RequestFormID=TransferDocument&DocumentID=0&DocumentShopID=0&selInvID=1", b.Html)
    End Sub

    ' Makes a saved transfer from the sample request in the compare form; returns its id.
    Private Shared Function CompareTransfer(ByVal b As Browser) As Integer
        Sql("UPDATE documenttype SET IsUseCompareForm = 1 WHERE DocumentTypeID = 3")
        b.Page(FromRequest).Click("btnSave")
        Return b.DocumentID
    End Function

    Private Shared Function EditLink(ByVal b As Browser, ByVal index As Integer) As String
        ' index picks a line's edit link in grid order.
        Return Regex.Matches(b.Html, "href=""(TransferDocument.aspx\?Action=3&ModeEdit=1[^""]*)""")(index).Groups(1).Value
    End Function

    <Fact>
    Public Sub TheCompareFormShowsRequestedBesideTransferredAndKeepsEditsWithinThePercent()
        Dim b As New Browser()
        Dim id As Integer = CompareTransfer(b)
        Assert.Contains("disabled", b.Tag("txtCode"))
        Assert.True(b.Shown("thRequestOriginalAmount"))
        ' The requested amount is shown beside each line, and both lines start equal to the
        ' request with the checkbl marker.
        Assert.Matches("checkbl.gif.*>M001<.*>2.00</td>.*checkbl.gif.*>M002<.*>1.00</td>", b.Html.Replace(vbLf, ""))

        b.Open(EditLink(b, 0))
        Assert.Equal({"2.00", "2.00"}, {b.Text("lblOriginalRequestAmount"), b.Text("lbRequestAmount")})
        ' The limit is 10% above the requested 2.00, so 2.20 at most: 2.3 is refused and leaves
        ' the lines unchanged, while 2.2 is stored and turns the marker to crossbl.
        b.Click("btnSaveMaterial", "txtAmount", "2.3")
        Assert.Contains("alert('The system does not allow transferring more than 10.00 % of the requested amount')", b.Html)
        Assert.Equal("1 2 2;2 3 1", Lines(id))
        b.Click("btnSaveMaterial", "txtAmount", "2.2")
        Assert.Equal("1 2 2.2;2 3 1", Lines(id))
        Assert.Matches("crossbl.gif.*>M001<.*checkbl.gif.*>M002<", b.Html.Replace(vbLf, ""))

        ' Reopening returns to the same transfer and keeps the crossbl marker.
        b.Page()
        Assert.Equal(id, CInt(b.Selected("hdfDocumentID")))
        Assert.Contains("crossbl.gif", b.Html)
    End Sub

    <Fact>
    Public Sub ALaterTransferOfThePartlyTransferredRequestShowsTheOriginalAndWhatRemains()
        Dim b As New Browser()
        Dim first As Integer = CompareTransfer(b)
        ' Removes the M002 line, which was the last one added.
        b.Click("btnDelete", "chk", Sql("SELECT MAX(DocDetailID) FROM docdetail WHERE DocumentID = @p0", first).Rows(0)(0).ToString)
        b.Open(EditLink(b, 0))
        b.Click("btnSaveMaterial", "txtAmount", "0.5")
        ' Approving a transfer of only 0.5 moves request 1 to status 3, and the remaining-amount
        ' column is hidden.
        b.Click("btnAppove")
        Assert.Equal(3, Scalar("SELECT DocumentStatus FROM document WHERE DocumentID = 1"))
        Assert.False(b.Shown("thRequestAmount"))

        Dim second As Integer = CompareTransfer(b)
        Assert.True(b.Shown("thRequestAmount"))
        ' A second transfer of the same request shows the original 2.00 beside the 0.5 already
        ' sent.
        Assert.Matches("crossbl.gif.*>M001<.*<td style=""text-align:center;"">2.00</td> <td style=""text-align:center;"">0.5</td>", b.Html.Replace(vbLf, ""))
        b.Open(EditLink(b, 0))
        Assert.Equal({"2.00", "1.50"}, {b.Text("lblOriginalRequestAmount"), b.Text("lbRequestAmount")})
        ' The 10% allowance now applies to the 1.50 that remains, so 1.65 at most: 1.7 is refused
        ' and 1.65 is stored.
        b.Click("btnSaveMaterial", "txtAmount", "1.7")
        Assert.Equal("1 2 2;2 3 1", Lines(second))
        b.Click("btnSaveMaterial", "txtAmount", "1.65")
        Assert.Equal("1 2 1.65;2 3 1", Lines(second))
    End Sub
End Class
