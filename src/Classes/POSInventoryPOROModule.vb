Namespace POSInventoryPOROModule

    ' A line of a document. UnitRatio is the amount in the line's unit for one smallest unit.
    Public Class DocDetail_Data
        Public DocDetailID As Integer
        Public MaterialID As Integer
        Public MaterialCode As String
        Public MaterialName As String
        Public ExtraText1 As String
        Public Amount As Decimal
        Public UnitID As Integer
        Public UnitName As String
        Public UnitRatio As Decimal
        ''' <summary>
        ''' Amount converted to the smallest unit: 2 of a unit worth 12 smallest units gives 24.
        ''' </summary>
        Public UnitSmallAmount As Decimal
    End Class

    Public Class Document_Data
        Public DocumentID As Integer
        Public DocumentShopID As Integer
        Public DocumentTypeID As Integer
        Public DocumentTypeName As String
        Public DocumentNumber As String
        Public DocumentStatus As Integer
        Public DocumentDate As DateTime
        Public DueDate As DateTime
        Public DocumentInventoryID As Integer
        Public DocumentToInventoryID As Integer
        Public DocumentNote As String
        Public InvoiceRef As String
        Public DocumentRefID As Integer
        Public DocumentRefNumber As String
        Public DocumentRefStatus As Integer
        Public CountNoForCompare As Integer
        Public InsertStaffID As Integer
        Public UpdateStaffID As Integer
        Public ApproveDocStaffID As Integer
        Public CancelStaffID As Integer
        ''' <summary>
        ''' LoadDocumentDetail refills this list in DocDetailID order, and
        ''' UpdateDocDetailForTransferRequest picks lines from it by position.
        ''' </summary>
        Public DocDetailList As New List(Of DocDetail_Data)
    End Class

    ' Beside a line of the main document: the requested amount (smallest unit), what remains requested after the other approved transfers
    ' of the request, and in MainMaterialData the line's unit ratio with what remains requested.
    Public Class CompareMaterial_Data
        Public MainMaterialData As DocDetail_Data
        Public OriginalDisplayAmount As Decimal
        Public OriginalSmallAmount As Decimal
        Public RequestSmallAmount As Decimal
    End Class

    Public Class DocumentWithCompareMaterial_Data
        Public MainDocument As New Document_Data
        Public CompareWithMaterialList As New List(Of CompareMaterial_Data)
    End Class

    Public Class DocumentTypeProperty_Data
        Public NewDocumentOnlyFromTemplate As Integer
        Public CanEditDocDetailOnlyAmount As Integer
        Public IsUseCompareForm As Boolean
        Public CanReceiveAmountUpToPercent As Decimal
    End Class

    Public Class ListInventory_Data
        Public InventoryID As Integer
        Public InventoryName As String
    End Class

    Public Class ListMaterialDetail_Data
        Public MaterialID As Integer
        Public MaterialCode As String
        Public MaterialName As String
        Public AddAmount As Decimal
    End Class

    ' An amount in the unit times UnitSmallRatio / UnitLargeRatio is the amount in the smallest unit.
    Public Class MaterialUnitForDocDetail_Data
        Public UnitLargeID As Integer
        Public UnitLargeName As String
        Public UnitLargeRatio As Decimal
        Public UnitSmallRatio As Decimal
        Public IsDefault As Boolean
    End Class

    ''' <summary>
    ''' Filled by CheckMaterialInStockEnoughForTransferDocument for each material that is short of
    ''' stock, with both amounts in the smallest unit.
    ''' </summary>
    Public Class MaterialTransferAndCurrentAmount_Data
        Public MaterialID As Integer
        Public TransferAmount As Decimal
        Public CurrentAmount As Decimal
    End Class

    Public Class POSInventoryPOROModule
        ''' <summary>
        ''' Every method shares the helper, connection, staff and language given to the constructor.
        ''' This staffID is the one stamped as inserter, updater, approver or canceller.
        ''' </summary>
        Private objDB As CDBUtil
        Private objCnn As MySqlConnection
        Private staffID As Integer
        Private langID As Integer

        Public Sub New(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer, ByVal invID As Integer, ByVal langID As Integer)
            Me.objDB = objDB
            Me.objCnn = objCnn
            Me.staffID = staffID
            Me.langID = langID
        End Sub

        Private Function Text(ByVal thai As String, ByVal english As String) As String
            ' A langID of 1 picks Thai and any other value picks English.
            Return If(langID = 1, thai, english)
        End Function

#Region "Settings and permissions"
        Public Function GetDocumentTypePropertyData(ByVal documentTypeID As Integer) As DocumentTypeProperty_Data
            Dim result As New DocumentTypeProperty_Data
            Dim dt As DataTable = objDB.List("SELECT NewDocumentOnlyFromTemplate, CanEditDocDetailOnlyAmount, IsUseCompareForm, CanReceiveAmountUpToPercent FROM documenttype WHERE DocumentTypeID = @p0", objCnn, documentTypeID)
            ' An unknown document type returns 0 or False in every field.
            If dt.Rows.Count > 0 Then
                result.NewDocumentOnlyFromTemplate = dt.Rows(0)("NewDocumentOnlyFromTemplate")
                result.CanEditDocDetailOnlyAmount = dt.Rows(0)("CanEditDocDetailOnlyAmount")
                result.IsUseCompareForm = CInt(dt.Rows(0)("IsUseCompareForm")) <> 0
                result.CanReceiveAmountUpToPercent = dt.Rows(0)("CanReceiveAmountUpToPercent")
            End If
            Return result
        End Function

        Public Function HasTemplateForThisDocumentType(ByVal documentTypeID As Integer) As Boolean
            ' Only a template in status 2 counts here, while NewDocumentFrom also accepts a source
            ' in status 3.
            Return objDB.List("SELECT DocumentID FROM document WHERE IsTemplate = 1 AND DocumentTypeID = @p0 AND DocumentStatus = 2", objCnn, documentTypeID).Rows.Count > 0
        End Function

        Private Function IsSet(ByVal sql As String, ByVal ParamArray values() As Object) As Boolean
            Dim dt As DataTable = objDB.List(sql, objCnn, values)
            ' Returns False when the query yields no row or its first column is 0; any nonzero
            ' value counts as set.
            Return dt.Rows.Count > 0 AndAlso CInt(dt.Rows(0)(0)) <> 0
        End Function

        Public Function CanEditMultipleDocDetail() As Boolean
            Return IsSet("SELECT CanEditMultipleDocDetail FROM property")
        End Function

        Public Function AuthorizeWindowWhenApproveDocument() As Boolean
            Return IsSet("SELECT AuthorizeWindowWhenApproveDocument FROM property")
        End Function

        Private Function RoleAllows(ByVal permission As String) As Boolean
            ' permission names a staffrole column and is placed in the statement text, because
            ' parameters carry only values. The staff checked is the one given to the constructor.
            Return IsSet("SELECT r." & permission & " FROM staff s JOIN staffrole r ON r.StaffRoleID = s.StaffRoleID WHERE s.StaffID = @p0", staffID)
        End Function

        Public Function StaffCanPODocument() As Boolean
            ' Creating documents is governed by the role's CanCreateDocument column.
            Return RoleAllows("CanCreateDocument")
        End Function

        Public Function StaffCanApproveDocument() As Boolean
            Return RoleAllows("CanApproveDocument")
        End Function

        Public Function StaffCanCancelDocument() As Boolean
            Return RoleAllows("CanCancelDocument")
        End Function

        Private Sub FillInventoryList(ByVal dt As DataTable, ByRef dataView As List(Of ListInventory_Data), ByRef inventoryName As String)
            ' dataView is always replaced with a new list. inventoryName joins the names with ",
            ' ", giving an empty string when there are no rows.
            dataView = New List(Of ListInventory_Data)
            For Each row As DataRow In dt.Rows
                dataView.Add(New ListInventory_Data With {.InventoryID = row("InventoryID"), .InventoryName = row("InventoryName")})
            Next
            inventoryName = String.Join(", ", dataView.Select(Function(inv) inv.InventoryName))
        End Sub

        ' The inventories that the role may use for the document type.
        Public Sub ListInventoryName(ByVal staffRoleID As Integer, ByVal documentTypeID As Integer, ByRef dataView As List(Of ListInventory_Data), ByRef inventoryName As String)
            ' Because staffroleinventory rows are kept per document type, the same role can see
            ' different inventories for another type.
            FillInventoryList(objDB.List("SELECT i.InventoryID, i.InventoryName FROM staffroleinventory r JOIN inventory i ON i.InventoryID = r.InventoryID " &
                                         "WHERE r.StaffRoleID = @p0 AND r.DocumentTypeID = @p1 ORDER BY i.InventoryID", objCnn, staffRoleID, documentTypeID), dataView, inventoryName)
        End Sub

        ' The inventories that a document of the type may send to from the inventory.
        Public Sub ListInventoryViewForSelectInventory(ByVal fromInvID As Integer, ByVal documentTypeID As Integer, ByRef dataView As List(Of ListInventory_Data), ByRef inventoryName As String)
            ' Destinations come from the inventoryroute rows for the source inventory and document
            ' type, not from the staff role.
            FillInventoryList(objDB.List("SELECT i.InventoryID, i.InventoryName FROM inventoryroute t JOIN inventory i ON i.InventoryID = t.ToInventoryID " &
                                         "WHERE t.FromInventoryID = @p0 AND t.DocumentTypeID = @p1 ORDER BY i.InventoryID", objCnn, fromInvID, documentTypeID), dataView, inventoryName)
        End Sub
#End Region

#Region "Documents"
        Public Function LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal forUpdate As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer,
                                           ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' The LEFT JOIN keeps documents that have no reference, leaving RefNumber and
            ' RefStatus as DBNull; they are read below as "" and 0. The document must also have
            ' ShopID equal to shopID.
            Dim dt As DataTable = objDB.List("SELECT d.*, t.DocumentTypeName, t.DocumentTypeNameEN, r.DocumentNumber AS RefNumber, r.DocumentStatus AS RefStatus " &
                                             "FROM document d JOIN documenttype t ON t.DocumentTypeID = d.DocumentTypeID LEFT JOIN document r ON r.DocumentID = d.DocumentRefID " &
                                             "WHERE d.DocumentID = @p0 AND d.ShopID = @p1", objCnn, documentID, shopID)
            If dt.Rows.Count = 0 Then
                resultText = Text("ไม่พบเอกสาร", "Document not found")
                Return False
            End If
            Dim row As DataRow = dt.Rows(0)
            doc.DocumentID = documentID
            doc.DocumentShopID = shopID
            ' The inventory that stock leaves is taken to be the document's shop. Both the stock
            ' check and approval read it from this field.
            doc.DocumentInventoryID = shopID
            doc.DocumentToInventoryID = row("ToInventoryID")
            doc.DocumentTypeID = row("DocumentTypeID")
            ' A langID of 1 reads the Thai type name column and any other value reads the English
            ' one.
            doc.DocumentTypeName = row(If(langID = 1, "DocumentTypeName", "DocumentTypeNameEN"))
            doc.DocumentNumber = row("DocumentNumber")
            doc.DocumentStatus = row("DocumentStatus")
            doc.DocumentDate = row("DocumentDate")
            ' A NULL due date becomes Nothing, which is DateTime.MinValue.
            ' SaveTransferOrRequestDocumentDataIntoDB writes that value back as NULL.
            doc.DueDate = If(IsDBNull(row("DueDate")), Nothing, row("DueDate"))
            doc.DocumentNote = row("DocumentNote")
            doc.InvoiceRef = row("InvoiceRef")
            doc.DocumentRefID = row("DocumentRefID")
            doc.DocumentRefNumber = If(IsDBNull(row("RefNumber")), "", row("RefNumber"))
            doc.DocumentRefStatus = If(IsDBNull(row("RefStatus")), 0, row("RefStatus"))
            doc.InsertStaffID = row("InsertStaffID")
            doc.UpdateStaffID = row("UpdateStaffID")
            ' The approver comes from the column ApproveStaffID and is stored in
            ' ApproveDocStaffID.
            doc.ApproveDocStaffID = row("ApproveStaffID")
            doc.CancelStaffID = row("CancelStaffID")

            ' Clearing before refilling means reloading into the same object never doubles the
            ' lines.
            doc.DocDetailList.Clear()
            ' Because these are inner joins, a line whose unit has no materialunit row for its
            ' material is not loaded. UnitRatio is UnitLargeRatio / UnitSmallRatio: for ratios 1
            ' and 12 it is 1/12, so 24 smallest units display as 2.
            For Each line As DataRow In objDB.List("SELECT dd.*, m.MaterialCode, m.MaterialName, u.UnitName, mu.UnitLargeRatio / mu.UnitSmallRatio AS UnitRatio FROM docdetail dd " &
                                                   "JOIN material m ON m.MaterialID = dd.MaterialID JOIN unit u ON u.UnitID = dd.UnitID " &
                                                   "JOIN materialunit mu ON mu.MaterialID = dd.MaterialID AND mu.UnitID = dd.UnitID WHERE dd.DocumentID = @p0 ORDER BY dd.DocDetailID", objCnn, documentID).Rows
                doc.DocDetailList.Add(New DocDetail_Data With {.DocDetailID = line("DocDetailID"), .MaterialID = line("MaterialID"), .MaterialCode = line("MaterialCode"),
                                      .MaterialName = line("MaterialName"), .ExtraText1 = line("ExtraText1"), .Amount = line("Amount"), .UnitID = line("UnitID"),
                                      .UnitName = line("UnitName"), .UnitRatio = line("UnitRatio"), .UnitSmallAmount = line("UnitSmallAmount")})
            Next
            Return True
        End Function

        Public Function CompareDocument_LoadDocumentDetail(ByVal documentID As Integer, ByVal shopID As Integer, ByVal forUpdate As Boolean, ByVal oldDocumentID As Integer, ByVal oldShopID As Integer,
                                                           ByRef data As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
            ' The main document is loaded first, and its DocumentRefID names the request whose
            ' amounts are compared.
            If Not LoadDocumentDetail(documentID, shopID, forUpdate, oldDocumentID, oldShopID, data.MainDocument, resultText) Then Return False

            Dim doc As Document_Data = data.MainDocument
            ' Requested amounts of the referenced request, summed per material in the smallest
            ' unit.
            Dim requested As DataTable = objDB.List("SELECT MaterialID, SUM(UnitSmallAmount) AS Amount FROM docdetail WHERE DocumentID = @p0 GROUP BY MaterialID", objCnn, doc.DocumentRefID)
            ' Sums the other approved transfers of the same request, excluding this document. The
            ' @p0 <> 0 test yields no rows when there is no request.
            Dim transferred As DataTable = objDB.List("SELECT dd.MaterialID, SUM(dd.UnitSmallAmount) AS Amount FROM docdetail dd JOIN document d ON d.DocumentID = dd.DocumentID " &
                                                      "WHERE @p0 <> 0 AND d.DocumentRefID = @p0 AND d.DocumentStatus = 2 AND d.DocumentID <> @p1 GROUP BY dd.MaterialID", objCnn, doc.DocumentRefID, documentID)
            ' The place of this document among the approved transfers of its request: 1 when no other was approved.
            doc.CountNoForCompare = If(doc.DocumentRefID = 0, 0, 1 + CInt(objDB.List("SELECT COUNT(*) FROM document WHERE DocumentRefID = @p0 AND DocumentStatus = 2 AND DocumentID <> @p1",
                                                                                      objCnn, doc.DocumentRefID, documentID).Rows(0)(0)))

            ' Adds one entry per line in line order, so entry i matches DocDetailList(i). A
            ' material on two lines gets the same figures twice.
            data.CompareWithMaterialList.Clear()
            For Each line As DocDetail_Data In doc.DocDetailList
                Dim original As Decimal = SumOf(requested, line.MaterialID)
                Dim done As Decimal = SumOf(transferred, line.MaterialID)
                ' Example: the request asks 100 smallest units, other approved transfers moved 60,
                ' and the unit ratio is 1/10. This gives OriginalSmallAmount 100,
                ' OriginalDisplayAmount 10, and 40 in both RequestSmallAmount and
                ' MainMaterialData.UnitSmallAmount. The figure goes below zero when the others
                ' moved more than was asked.
                data.CompareWithMaterialList.Add(New CompareMaterial_Data With {.OriginalSmallAmount = original, .OriginalDisplayAmount = original * line.UnitRatio, .RequestSmallAmount = original - done,
                                                 .MainMaterialData = New DocDetail_Data With {.UnitRatio = line.UnitRatio, .UnitSmallAmount = original - done}})
            Next
            Return True
        End Function

        Private Shared Function SumOf(ByVal dt As DataTable, ByVal materialID As Integer) As Decimal
            ' Looks the material up in one of the summed tables; a material missing from it counts
            ' as 0.
            Dim rows() As DataRow = dt.Select("MaterialID = " & materialID)
            Return If(rows.Length > 0, rows(0)("Amount"), 0)
        End Function

        ' The staff's latest document of the type that is still new or open (status 0 or 1).
        Private Function FindWorkingDocument(ByVal staffID As Integer, ByVal documentTypeID As Integer) As DataRow
            ' The most recent document is the one with the highest DocumentID. ShopID is returned
            ' because LoadDocumentDetail matches on the shop as well.
            Dim dt As DataTable = objDB.List("SELECT DocumentID, ShopID FROM document WHERE InsertStaffID = @p0 AND DocumentTypeID = @p1 AND DocumentStatus IN (0, 1) ORDER BY DocumentID DESC LIMIT 1",
                                             objCnn, staffID, documentTypeID)
            Return If(dt.Rows.Count > 0, dt.Rows(0), Nothing)
        End Function

        Public Function SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, ByRef isExistWorkingDocument As Boolean, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            Dim row As DataRow = FindWorkingDocument(staffID, documentTypeID)
            isExistWorkingDocument = row IsNot Nothing
            ' AndAlso skips the load when no row is found. A False result therefore means either
            ' no working document or a failed load, and isExistWorkingDocument tells the two
            ' apart.
            Return isExistWorkingDocument AndAlso LoadDocumentDetail(row("DocumentID"), row("ShopID"), False, 0, 0, doc, resultText)
        End Function

        Public Function CompareDocument_SearchWorkingDocumentForThisStaff(ByVal staffID As Integer, ByVal documentTypeID As Integer, ByRef isExistWorkingDocument As Boolean, ByRef data As DocumentWithCompareMaterial_Data, ByRef resultText As String) As Boolean
            Dim row As DataRow = FindWorkingDocument(staffID, documentTypeID)
            isExistWorkingDocument = row IsNot Nothing
            ' Same search as above, but the found document is loaded together with its comparison
            ' figures.
            Return isExistWorkingDocument AndAlso CompareDocument_LoadDocumentDetail(row("DocumentID"), row("ShopID"), False, 0, 0, data, resultText)
        End Function

        ' A new document (status 0) dated today, numbered from its type's prefix, with the staff as its creator.
        Private Function InsertDocument(ByVal documentTypeID As Integer, ByVal invID As Integer, ByVal toInvID As Integer, ByVal refID As Integer, ByVal refShopID As Integer, ByVal note As String,
                                        ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' The number is left empty until the new ID is known, and the date is the database
            ' server's current date.
            objDB.Execute("INSERT INTO document (ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, DocumentDate, ToInventoryID, DocumentNote, InvoiceRef, DocumentRefID, DocumentRefShopID, InsertStaffID, InsertDate) " &
                          "VALUES (@p0, @p1, '', 0, CURDATE(), @p2, @p3, '', @p4, @p5, @p6, NOW())", objCnn, invID, documentTypeID, toInvID, note, refID, refShopID, staffID)
            ' LAST_INSERT_ID is kept per connection, so it returns the ID from the insert just run
            ' on objCnn.
            Dim newID As Integer = CInt(objDB.List("SELECT LAST_INSERT_ID()", objCnn).Rows(0)(0))
            ' The number is the type's prefix followed by the ID padded to six digits, so ID 42
            ' gives the prefix plus 000042. LPAD also cuts a longer ID down to its first six
            ' characters.
            objDB.Execute("UPDATE document d JOIN documenttype t ON t.DocumentTypeID = d.DocumentTypeID SET d.DocumentNumber = CONCAT(t.DocumentPrefix, LPAD(d.DocumentID, 6, '0')) WHERE d.DocumentID = @p0", objCnn, newID)
            ' Loading with invID as the shop matches the ShopID just inserted.
            Return LoadDocumentDetail(newID, invID, False, 0, 0, doc, resultText)
        End Function

        Public Function NewTransferDocument(ByVal documentTypeID As Integer, ByVal invID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Creates a blank document with no destination inventory (0), no reference and an
            ' empty note.
            Return InsertDocument(documentTypeID, invID, 0, 0, 0, "", doc, resultText)
        End Function

        ' A new document with the lines of an approved document (a request, or a template of the type).
        Private Function NewDocumentFrom(ByVal documentTypeID As Integer, ByVal invID As Integer, ByVal sourceID As Integer, ByVal sourceShopID As Integer, ByVal isTemplate As Boolean,
                                         ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' The source must be approved or partly transferred (status 2 or 3), and its
            ' IsTemplate flag must match the kind asked for.
            Dim source As DataTable = objDB.List("SELECT ShopID, ToInventoryID, DocumentNote FROM document WHERE DocumentID = @p0 AND ShopID = @p1 AND IsTemplate = @p2 AND DocumentStatus IN (2, 3)",
                                                 objCnn, sourceID, sourceShopID, If(isTemplate, 1, 0))
            If source.Rows.Count = 0 Then
                resultText = Text("ไม่พบเอกสารต้นทาง", "Source document not found")
                Return False
            End If
            Dim row As DataRow = source.Rows(0)
            If isTemplate Then
                ' A template passes on its destination and note, and no reference is kept.
                If Not InsertDocument(documentTypeID, invID, row("ToInventoryID"), 0, 0, row("DocumentNote"), doc, resultText) Then Return False
            Else
                ' A transfer for a request goes to the inventory that asked.
                If Not InsertDocument(documentTypeID, invID, row("ShopID"), sourceID, sourceShopID, "", doc, resultText) Then Return False
            End If
            ' Lines are copied after the header is created, in the source's DocDetailID order.
            ' Amounts in both units are copied as they stand, and ExtraText1 is emptied.
            objDB.Execute("INSERT INTO docdetail (DocumentID, MaterialID, UnitID, Amount, UnitSmallAmount, ExtraText1) SELECT @p0, MaterialID, UnitID, Amount, UnitSmallAmount, '' FROM docdetail WHERE DocumentID = @p1 ORDER BY DocDetailID",
                          objCnn, doc.DocumentID, sourceID)
            ' Reloads so that doc holds the copied lines.
            Return LoadDocumentDetail(doc.DocumentID, doc.DocumentShopID, False, 0, 0, doc, resultText)
        End Function

        Public Function NewTransferDocument(ByVal documentTypeID As Integer, ByVal invID As Integer, ByVal documentID As Integer, ByVal documentShopID As Integer, ByVal documentStatusID As Integer, ByVal refDocumentShopID As Integer,
                                            ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Copies an approved request's lines and records that request as the new document's
            ' reference.
            Return NewDocumentFrom(documentTypeID, invID, documentID, documentShopID, False, doc, resultText)
        End Function

        Public Function NewTransferDocumentFromTemplate(ByVal documentTypeID As Integer, ByVal invID As Integer, ByVal templateID As Integer, ByVal templateShopID As Integer, ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            Return NewDocumentFrom(documentTypeID, invID, templateID, templateShopID, True, doc, resultText)
        End Function

        ' Saving a new document opens it (status 1); saving an open one records who updated it.
        Public Function SaveTransferOrRequestDocumentDataIntoDB(ByRef doc As Document_Data, ByVal fromInvID As Integer, ByVal toInvID As Integer, ByVal documentDate As DateTime, ByVal note As String,
                                                                ByVal dueDate As DateTime, ByVal invoiceRef As String, ByRef resultText As String) As Boolean
            ' Only documents in status 0 or 1 can be saved. MySQL assigns left to right in a
            ' single-table UPDATE, so both IF tests see the status before DocumentStatus = 1 is
            ' set at the end. A first save therefore leaves UpdateStaffID and UpdateDate
            ' unchanged.
            If objDB.Execute("UPDATE document SET ShopID = @p0, ToInventoryID = @p1, DocumentDate = @p2, DueDate = @p3, DocumentNote = @p4, InvoiceRef = @p5, " &
                             "UpdateStaffID = IF(DocumentStatus = 1, @p6, UpdateStaffID), UpdateDate = IF(DocumentStatus = 1, NOW(), UpdateDate), DocumentStatus = 1 " &
                             "WHERE DocumentID = @p7 AND DocumentStatus IN (0, 1)", objCnn, fromInvID, toInvID, documentDate.Date, If(dueDate = Nothing, CObj(DBNull.Value), dueDate.Date),
                             note, invoiceRef, staffID, doc.DocumentID) = 0 Then
                resultText = Text("บันทึกเอกสารไม่ได้", "The document can't be saved")
                Return False
            End If
            ' Reloads under fromInvID, which is the ShopID just written.
            Return LoadDocumentDetail(doc.DocumentID, fromInvID, False, 0, 0, doc, resultText)
        End Function

        Public Function CancelDocument(ByRef doc As Document_Data, ByRef resultText As String) As Boolean
            ' Any status except 99 can be cancelled, approved documents included. A second cancel
            ' changes no row and returns False.
            If objDB.Execute("UPDATE document SET DocumentStatus = 99, CancelStaffID = @p0, CancelDate = NOW() WHERE DocumentID = @p1 AND DocumentStatus <> 99", objCnn, staffID, doc.DocumentID) = 0 Then
                resultText = Text("ยกเลิกเอกสารไม่ได้", "The document can't be cancelled")
                Return False
            End If
            ' Removes the stock movements written at approval so stock no longer counts them. The
            ' request's status is then recomputed without this transfer.
            objDB.Execute("DELETE FROM stockmovement WHERE DocumentID = @p0", objCnn, doc.DocumentID)
            RefreshRequestStatus(doc.DocumentRefID)
            Return LoadDocumentDetail(doc.DocumentID, doc.DocumentShopID, False, 0, 0, doc, resultText)
        End Function

        Public Function Document_CheckValidDateForApproveDocument(ByRef doc As Document_Data, ByRef newDocumentDate As DateTime, ByRef resultText As String) As Boolean
            ' newDocumentDate is set to the document's date whether or not the check passes. A
            ' document dated today is allowed.
            newDocumentDate = doc.DocumentDate
            If doc.DocumentDate.Date > DateTime.Today Then
                resultText = Text("ไม่สามารถอนุมัติเอกสารที่ลงวันที่หลังวันนี้", "A document dated after today can't be approved")
                Return False
            End If
            Return True
        End Function

        ' Lists the materials whose stock on hand at the document's inventory and date is less than the document moves.
        Public Function CheckMaterialInStockEnoughForTransferDocument(ByVal doc As Document_Data, ByRef materialInStock As List(Of MaterialTransferAndCurrentAmount_Data)) As Boolean
            materialInStock = New List(Of MaterialTransferAndCurrentAmount_Data)
            ' Lines are grouped by material so that all lines of one material are checked against
            ' stock together. Lines of 24 and 6 need 30; with 20 on hand, the material is listed
            ' with 30 and 20.
            For Each material In doc.DocDetailList.GroupBy(Function(line) line.MaterialID)
                Dim needed As Decimal = material.Sum(Function(line) line.UnitSmallAmount)
                Dim stock As DataTable = ClsWebInventory.Documents.CreateDummyCurrentStockByMaterial(objDB, objCnn, New DateTime(doc.DocumentDate.Year, doc.DocumentDate.Month, 1),
                                                                                                     doc.DocumentDate, doc.DocumentInventoryID, material.Key)
                ' No movement rows means 0 on hand.
                Dim onHand As Decimal = If(stock.Rows.Count > 0, stock.Rows(0)("qty"), 0)
                If needed > onHand Then
                    materialInStock.Add(New MaterialTransferAndCurrentAmount_Data With {.MaterialID = material.Key, .TransferAmount = needed, .CurrentAmount = onHand})
                End If
            Next
            ' Returns True only when no material is short.
            Return materialInStock.Count = 0
        End Function

        ' Approves an open document at the date: its lines leave the from-inventory and enter the to-inventory.
        Public Function ApproveTransferDocumentData(ByRef doc As Document_Data, ByVal approveDate As DateTime, ByRef resultText As String) As Boolean
            ' Only an open document (status 1) can be approved, and its date becomes the approval
            ' date. The status changes before any movement is written, so a second approval
            ' changes no row and adds no movements.
            If objDB.Execute("UPDATE document SET DocumentStatus = 2, DocumentDate = @p0, ApproveStaffID = @p1, ApproveDate = NOW() WHERE DocumentID = @p2 AND DocumentStatus = 1",
                             objCnn, approveDate.Date, staffID, doc.DocumentID) = 0 Then
                resultText = Text("อนุมัติเอกสารไม่ได้", "The document can't be approved")
                Return False
            End If
            For Each line As DocDetail_Data In doc.DocDetailList
                ' Each line writes a pair of rows on the approval date: minus the smallest-unit
                ' amount at the from-inventory and plus it at the to-inventory. The lines come
                ' from doc as loaded, so doc must match the stored lines.
                objDB.Execute("INSERT INTO stockmovement (InventoryID, MaterialID, StockDate, Amount, DocumentID) VALUES (@p0, @p1, @p2, -@p3, @p4), (@p5, @p1, @p2, @p3, @p4)",
                              objCnn, doc.DocumentInventoryID, line.MaterialID, approveDate.Date, line.UnitSmallAmount, doc.DocumentID, doc.DocumentToInventoryID)
            Next
            ' The referenced request's status is recomputed to include this approved total.
            RefreshRequestStatus(doc.DocumentRefID)
            Return LoadDocumentDetail(doc.DocumentID, doc.DocumentShopID, False, 0, 0, doc, resultText)
        End Function

        ' A request is 2 while none of it was transferred by approved transfers, 3 when some was, 4 when all was.
        Private Sub RefreshRequestStatus(ByVal requestID As Integer)
            ' A requestID of 0 means there is no request.
            If requestID = 0 Then Exit Sub
            ' For each requested material, compares the smallest-unit amount asked with the total
            ' of all approved transfers that reference the request.
            Dim dt As DataTable = objDB.List("SELECT r.MaterialID, SUM(r.UnitSmallAmount) AS Requested, (SELECT COALESCE(SUM(t.UnitSmallAmount), 0) FROM docdetail t JOIN document d ON d.DocumentID = t.DocumentID " &
                                             "WHERE d.DocumentRefID = @p0 AND d.DocumentStatus = 2 AND t.MaterialID = r.MaterialID) AS Transferred FROM docdetail r WHERE r.DocumentID = @p0 GROUP BY r.MaterialID", objCnn, requestID)
            Dim status As Integer = 2
            ' When no material is short, the request is fully transferred (status 4), which also
            ' holds for a request with no lines. Example: asked 10 and 5 against transferred 10
            ' and 0 gives 3, while transferred 0 and 0 gives 2.
            If dt.Select("Transferred < Requested").Length = 0 Then
                status = 4
            ElseIf dt.Select("Transferred > 0").Length > 0 Then
                status = 3
            End If
            ' The request's status is overwritten, whatever it was before.
            objDB.Execute("UPDATE document SET DocumentStatus = @p0 WHERE DocumentID = @p1", objCnn, status, requestID)
        End Sub
#End Region

#Region "Lines"
        Public Sub Material_GetMaterialByCode(ByVal materialCode As String, ByVal doc As Document_Data, ByRef materialList As List(Of ListMaterialDetail_Data), ByRef resultText As String)
            materialList = New List(Of ListMaterialDetail_Data)
            ' Matches the code exactly, and each material found gets its DefaultAmount as
            ' AddAmount.
            For Each row As DataRow In objDB.List("SELECT MaterialID, MaterialCode, MaterialName, DefaultAmount FROM material WHERE MaterialCode = @p0", objCnn, materialCode).Rows
                materialList.Add(New ListMaterialDetail_Data With {.MaterialID = row("MaterialID"), .MaterialCode = row("MaterialCode"), .MaterialName = row("MaterialName"), .AddAmount = row("DefaultAmount")})
            Next
            ' resultText is left untouched when any material is found.
            If materialList.Count = 0 Then resultText = "No Data"
        End Sub

        Public Function GetMaterialUnitNameForAddUpdateDocDetail(ByVal doc As Document_Data, ByVal editDocDetailID As Integer, ByVal materialID As Integer, ByVal forRequest As Boolean, ByVal shopID As Integer) As List(Of MaterialUnitForDocDetail_Data)
            Dim list As New List(Of MaterialUnitForDocDetail_Data)
            ' Units are sorted by the smallest units per one of the unit, smallest first. A unit
            ' with ratios 1 and 1 (value 1) comes before one with 1 and 12 (value 12).
            For Each row As DataRow In objDB.List("SELECT mu.UnitID, u.UnitName, mu.UnitLargeRatio, mu.UnitSmallRatio, mu.IsDefault FROM materialunit mu JOIN unit u ON u.UnitID = mu.UnitID " &
                                                  "WHERE mu.MaterialID = @p0 ORDER BY mu.UnitSmallRatio / mu.UnitLargeRatio", objCnn, materialID).Rows
                list.Add(New MaterialUnitForDocDetail_Data With {.UnitLargeID = row("UnitID"), .UnitLargeName = row("UnitName"), .UnitLargeRatio = row("UnitLargeRatio"),
                                                               .UnitSmallRatio = row("UnitSmallRatio"), .IsDefault = CInt(row("IsDefault")) <> 0})
            Next
            Return list
        End Function

        ' The line keeps its amount in its unit and in the smallest unit.
        Public Function AddDocDetailForTransferRequest(ByVal doc As Document_Data, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByVal note As String,
                                                       ByVal value1 As Decimal, ByVal value2 As Decimal, ByVal value3 As Decimal, ByVal value4 As Decimal, ByVal value5 As Decimal, ByVal value6 As Decimal, ByVal value7 As Decimal,
                                                       ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
            ' INSERT ... SELECT inserts nothing when the material has no such unit, which gives 0
            ' rows and a False result. The smallest-unit amount is amount × UnitSmallRatio /
            ' UnitLargeRatio, so 2 with ratios 1 and 12 gives 24. Of the text arguments only
            ' extraText1 is stored.
            If objDB.Execute("INSERT INTO docdetail (DocumentID, MaterialID, UnitID, Amount, UnitSmallAmount, ExtraText1) SELECT @p0, MaterialID, UnitID, @p2, @p2 * UnitSmallRatio / UnitLargeRatio, @p3 " &
                             "FROM materialunit WHERE MaterialID = @p1 AND UnitID = @p4", objCnn, doc.DocumentID, materialID, amount, extraText1, unitID) = 0 Then
                resultText = Text("ไม่พบหน่วยของสินค้า", "The material has no such unit")
                Return False
            End If
            Return True
        End Function

        Public Function UpdateDocDetailForTransferRequest(ByVal doc As Document_Data, ByVal indexList As Integer, ByVal materialID As Integer, ByVal amount As Decimal, ByVal unitID As Integer, ByVal note As String,
                                                          ByVal value1 As Decimal, ByVal value2 As Decimal, ByVal value3 As Decimal, ByVal value4 As Decimal, ByVal value5 As Decimal, ByVal value6 As Decimal, ByVal value7 As Decimal,
                                                          ByVal extraText1 As String, ByVal extraText2 As String, ByVal extraText3 As String, ByVal extraText4 As String, ByVal extraText5 As String, ByRef resultText As String) As Boolean
            ' indexList picks the line by position in doc.DocDetailList, so doc must be loaded in
            ' the current order, and an index past the end throws. The join to materialunit makes
            ' the update match nothing when the material lacks the unit, and the DocumentID test
            ' limits it to this document.
            If objDB.Execute("UPDATE docdetail dd JOIN materialunit mu ON mu.MaterialID = @p1 AND mu.UnitID = @p2 SET dd.MaterialID = @p1, dd.UnitID = @p2, dd.Amount = @p3, " &
                             "dd.UnitSmallAmount = @p3 * mu.UnitSmallRatio / mu.UnitLargeRatio, dd.ExtraText1 = @p4 WHERE dd.DocDetailID = @p0 AND dd.DocumentID = @p5",
                             objCnn, doc.DocDetailList(indexList).DocDetailID, materialID, unitID, amount, extraText1, doc.DocumentID) = 0 Then
                resultText = Text("ไม่พบหน่วยของสินค้า", "The material has no such unit")
                Return False
            End If
            Return True
        End Function

        Public Function DeleteDocDetail(ByVal docDetailIDs() As Integer, ByVal doc As Document_Data, ByRef resultText As String) As Boolean
            ' IDs that don't belong to this document match no row and are skipped silently. The
            ' result is True for any list, including an empty one.
            For Each docDetailID As Integer In docDetailIDs
                objDB.Execute("DELETE FROM docdetail WHERE DocDetailID = @p0 AND DocumentID = @p1", objCnn, docDetailID, doc.DocumentID)
            Next
            Return True
        End Function
#End Region

    End Class

End Namespace
