Namespace ClsWebInventory

    Public Class Shop_Data
        Public ProductLevelID As Integer
        Public ProductLevelName As String
    End Class

    Public Class PropertyValue_Data
        Public PrintDefaultCystalOrPrintOtherCystal As Integer
    End Class

    Public Class ListItem_Data
        Public Value As Integer
        Public Text As String
    End Class

    Public Class DropDownListDate_Data
        Public Value As Integer
        Public Text As String
    End Class

    Public Class Staff_Data
        Public StaffID As Integer
        Public StaffFirstName As String
        Public StaffLastName As String
    End Class

    Public Class InventoryUtil
        ''' <summary>
        ''' Reads the entry at this position in the list, not the item whose ItemID equals index. It
        ''' falls back to defaultText when the index is past the end or the text is Nothing or
        ''' empty, so a three-entry list with index 3 gives defaultText.
        ''' </summary>
        Public Shared Function GetLangText(ByVal list As List(Of pRoMiSeLanguage.Language_Data), ByVal index As Integer, ByVal defaultText As String) As String
            If index < list.Count AndAlso Not String.IsNullOrEmpty(list(index).Lang) Then Return list(index).Lang
            Return defaultText
        End Function
    End Class

    Public Class Documents
        ' Once clicked, the button refuses further clicks until the page comes back.
        Public Shared Sub ClickOnceButton(ByVal page As System.Web.UI.Page, ByVal button As HtmlButton)
            ' The flag lives on the element in the browser, so a freshly rendered page starts
            ' without it. Setting this attribute replaces any onclick script the button had
            ' before.
            button.Attributes("onclick") = "if (this.getAttribute('data-clicked')) return false; this.setAttribute('data-clicked', '1');"
        End Sub

        Public Shared Function Status(ByVal langID As Integer) As List(Of ListItem_Data)
            ' Each row holds a code, its Thai text and its English text. The codes match the
            ' DocumentStatus values the document module writes: 0 on insert, 1 on save, 2 on
            ' approval, 3 and 4 from request refresh, and 99 on cancel.
            Dim names(,) As String = {{"0", "ใหม่", "New"}, {"1", "บันทึกแล้ว", "Saved"}, {"2", "อนุมัติแล้ว", "Approved"},
                                      {"3", "โอนบางส่วน", "Partly transferred"}, {"4", "โอนครบแล้ว", "Transferred"}, {"99", "ยกเลิก", "Cancelled"}}
            Dim list As New List(Of ListItem_Data)
            For i As Integer = 0 To names.GetUpperBound(0)
                ' A langID of 1 picks the Thai column and any other value picks the English one.
                list.Add(New ListItem_Data With {.Value = CInt(names(i, 0)), .Text = names(i, If(langID = 1, 1, 2))})
            Next
            Return list
        End Function

        ' Stock on hand (smallest unit) of the material at the inventory on the given date: opening stock and approved movements up to that date.
        Public Shared Function CreateDummyCurrentStockByMaterial(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal dateStart As DateTime, ByVal documentDate As DateTime, ByVal shopID As Integer, ByVal materialID As Integer) As DataTable
            ' Comparing against the date part of documentDate keeps movements from any time on
            ' that day. With no movements the table has no rows, and callers read that as zero.
            Return objDB.List("SELECT MaterialID AS productid, SUM(Amount) AS qty FROM stockmovement WHERE InventoryID = @p0 AND MaterialID = @p1 AND StockDate <= @p2 GROUP BY MaterialID",
                              objCnn, shopID, materialID, documentDate.Date)
        End Function
    End Class

    Public Class Shops
        Private Shared Function ToShopList(ByVal dt As DataTable) As List(Of Shop_Data)
            Dim list As New List(Of Shop_Data)
            For Each row As DataRow In dt.Rows
                ' Each row must carry InventoryID and InventoryName columns, as every query in
                ' this class selects, and they fill the ProductLevelID and ProductLevelName
                ' fields.
                list.Add(New Shop_Data With {.ProductLevelID = row("InventoryID"), .ProductLevelName = row("InventoryName")})
            Next
            Return list
        End Function

        Public Shared Sub InventoryDefault(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffRoleID As Integer, ByRef shops As List(Of Shop_Data), ByRef resultText As String)
            ' DISTINCT folds a role's several staffroleinventory rows for one inventory into one,
            ' since those rows are also kept per document type. Only rows marked IsDefault count.
            shops = ToShopList(objDB.List("SELECT DISTINCT i.InventoryID, i.InventoryName FROM inventory i JOIN staffroleinventory r ON r.InventoryID = i.InventoryID " &
                                          "WHERE r.StaffRoleID = @p0 AND r.IsDefault = 1 ORDER BY i.InventoryID", objCnn, staffRoleID))
        End Sub

        Public Shared Function GetPropertyValue(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As PropertyValue_Data
            Dim result As New PropertyValue_Data
            Dim dt As DataTable = objDB.List("SELECT PrintDefaultCystalOrPrintOtherCystal FROM property", objCnn)
            ' With an empty property table the field keeps its default of 0.
            If dt.Rows.Count > 0 Then result.PrintDefaultCystalOrPrintOtherCystal = dt.Rows(0)(0)
            Return result
        End Function

        ' The inventories that the role works with, for any document type.
        Public Shared Function GetInventoryView(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal invID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            Return ToShopList(objDB.List("SELECT DISTINCT i.InventoryID, i.InventoryName FROM inventory i JOIN staffroleinventory r ON r.InventoryID = i.InventoryID " &
                                         "WHERE r.StaffRoleID = @p0 ORDER BY i.InventoryID", objCnn, staffRoleID))
        End Function

        ' Every other inventory.
        Public Shared Function GetToInventoryView(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal fromInvID As Integer, ByVal staffRoleID As Integer) As List(Of Shop_Data)
            ' Lists every inventory except fromInvID, ordered by ID.
            Return ToShopList(objDB.List("SELECT InventoryID, InventoryName FROM inventory WHERE InventoryID <> @p0 ORDER BY InventoryID", objCnn, fromInvID))
        End Function

        Public Class DropDownListDate
            Private Shared Function NoDate() As List(Of DropDownListDate_Data)
                ' Every date list begins with this -1 "-" entry, which stands for no choice.
                Return New List(Of DropDownListDate_Data) From {New DropDownListDate_Data With {.Value = -1, .Text = "-"}}
            End Function

            Public Shared Function Year(ByVal langID As Integer, ByVal startYearInCombo As Integer, ByVal endYearInCombo As Integer) As List(Of DropDownListDate_Data)
                Dim list = NoDate()
                ' Years are relative to the current year. A startYearInCombo of 2 and an
                ' endYearInCombo of 1 give four entries after "-", from two years back to next
                ' year.
                For y As Integer = DateTime.Now.Year - startYearInCombo To DateTime.Now.Year + endYearInCombo
                    list.Add(New DropDownListDate_Data With {.Value = y, .Text = y.ToString})
                Next
                Return list
            End Function

            Public Shared Function Month(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                ' The en-US MonthNames array has 13 entries, the last one empty. Only the first 12
                ' are read, as names(m - 1) for months 1 to 12.
                Dim names() As String = If(langID = 1, {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม"},
                                           CultureInfo.GetCultureInfo("en-US").DateTimeFormat.MonthNames)
                Dim list = NoDate()
                For m As Integer = 1 To 12
                    list.Add(New DropDownListDate_Data With {.Value = m, .Text = names(m - 1)})
                Next
                Return list
            End Function

            Public Shared Function Day(ByVal langID As Integer) As List(Of DropDownListDate_Data)
                Dim list = NoDate()
                ' Always offers days 1 to 31, whatever month is picked.
                For d As Integer = 1 To 31
                    list.Add(New DropDownListDate_Data With {.Value = d, .Text = d.ToString})
                Next
                Return list
            End Function
        End Class
    End Class

    Public Class Staffs
        Public Shared Function StaffInfo(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByRef staffData As Staff_Data, ByRef resultText As String) As Boolean
            Dim dt As DataTable = objDB.List("SELECT StaffFirstName, StaffLastName FROM staff WHERE StaffID = @p0", objCnn, staffID)
            ' When no staff row matches, staffData is left as it was passed in and only resultText
            ' is set.
            If dt.Rows.Count = 0 Then
                resultText = "Staff not found"
                Return False
            End If
            staffData = New Staff_Data With {.StaffID = staffID, .StaffFirstName = dt.Rows(0)("StaffFirstName"), .StaffLastName = dt.Rows(0)("StaffLastName")}
            Return True
        End Function
    End Class

End Namespace
