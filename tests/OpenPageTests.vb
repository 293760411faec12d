''' <summary>
''' Checks the page as it first opens, before any document exists: language texts, today's date,
''' disabled header fields and the inventory lists, along with sign-in and role checks. Query holds
''' the page's query string, and the tests edit it to change one value at a time.
''' </summary>
Public Class OpenPageTests
    Public Sub New()
        ResetDatabase()
    End Sub

    <Fact>
    Public Sub OpensWithLanguageTextsTodayAndTheInventoryListsOfTheSampleData()
        Dim b As New Browser()
        b.Page()
        Assert.Equal("Transfer document", b.Text("lt"))
        Assert.Equal("Create document", b.Text("btnCreateDocument"))
        Assert.Equal("From inventory", b.Text("lb3"))
        Assert.Equal("-", b.Text("lbDocumentStatus"))
        Assert.Equal({Today.Day.ToString, Today.Month.ToString, Today.Year.ToString}, {b.Selected("RdoDocs_DdlDay"), b.Selected("RdoDocs_DdlMonth"), b.Selected("RdoDocs_DdlYear")})
        ' The due date starts unset, with every part at -1.
        Assert.Equal({"-1", "-1", "-1"}, {b.Selected("RdoDues_DdlDay"), b.Selected("RdoDues_DdlMonth"), b.Selected("RdoDues_DdlYear")})
        Assert.All({"ddlInv", "ddlToInv", "RdoDocs_DdlDay", "RdoDocs_DdlMonth", "RdoDues_DdlYear"}, Sub(id) Assert.Contains("disabled=", b.Tag(id)))
        Assert.Equal({"1", "2", "3", "4"}, b.Options("ddlInv"))
        Assert.Equal("1", b.Selected("ddlInv"))
        ' The destination list leaves out inventory 1, the selected source.
        Assert.Equal({"2", "3", "4"}, b.Options("ddlToInv"))
        Assert.DoesNotContain("disabled", b.Tag("btnCreateDocument"))

        ' LangID=1 gives the Thai texts and month names, while the selected month stays today's.
        b.Open("TransferDocument.aspx?" & Query.Replace("LangID=2", "LangID=1"))
        Assert.Equal("สร้างเอกสาร", b.Text("btnCreateDocument"))
        Assert.Equal("จากคลัง", b.Text("lb3"))
        Assert.Equal("-มกราคมกุมภาพันธ์มีนาคมเมษายนพฤษภาคมมิถุนายนกรกฎาคมสิงหาคมกันยายนตุลาคมพฤศจิกายนธันวาคม", Regex.Replace(b.Text("RdoDocs_DdlMonth"), "\s", ""))
        Assert.Equal(Today.Month.ToString, b.Selected("RdoDocs_DdlMonth"))
    End Sub

    <Fact>
    Public Sub SendsToLogoutWhenNotSignedInOrAQueryValueIsMissing()
        Assert.Equal("/logout.aspx", New Browser(signIn:=False).Page().Url.AbsolutePath)
        Assert.Equal("/logout.aspx", New Browser().Open("TransferDocument.aspx?" & Query.Replace("StaffID=1&", "")).Url.AbsolutePath)
        ' The numeric StaffRoleID is removed and StaffRoleID=x is added, so a role that is not a
        ' number also sends the user to logout.
        Assert.Equal("/logout.aspx", New Browser().Open("TransferDocument.aspx?" & Query.Replace("InvenID=1", "InvenID=1&StaffRoleID=x").Replace("StaffRoleID=1&", "")).Url.AbsolutePath)
    End Sub

    <Fact>
    Public Sub ChoosingAnotherFromInventoryRefillsTheToInventoryList()
        Dim b As New Browser()
        b.Page().Click("btnCreateDocument")
        ' After create, the source inventory and the document date become editable.
        Assert.DoesNotContain("disabled=", b.Tag("ddlInv") & b.Tag("RdoDocs_DdlMonth"))
        b.Click("ddlInv", "ddlInv", "2")
        ' With source 2 the list holds only 1 and 3, so it is rebuilt from the chosen source.
        Assert.Equal({"1", "3"}, b.Options("ddlToInv"))
    End Sub

    <Fact>
    Public Sub TheCreateButtonFollowsTheRolePermission()
        Dim b As New Browser()
        ' Staff 3 may not create and sees only inventory 1 as a source.
        b.Page(staff:=3)
        Assert.Contains("disabled", b.Tag("btnCreateDocument"))
        Assert.Equal({"1"}, b.Options("ddlInv"))
    End Sub
End Class
