Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public ItemID As Integer
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage
        ' Texts of one group of a page in one language, read from the language file; itemID -1 takes every item of the group.
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal groupID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal path As String) As List(Of Language_Data)
            Dim result As New List(Of Language_Data)
            ' Loads the whole XML file on each call and walks Page, Group and Item elements
            ' matched on their ID attributes. Items come out sorted by numeric ID, so with items
            ' 1, 2 and 5 the list index 2 holds item 5.
            Dim items = From page In XDocument.Load(path).Root.Elements("Page") Where CInt(page.@ID) = pageID
                        From grp In page.Elements("Group") Where CInt(grp.@ID) = groupID
                        From item In grp.Elements("Item") Where itemID = -1 OrElse CInt(item.@ID) = itemID
                        Order By CInt(item.@ID)
                        Select item
            For Each item As XElement In items
                ' An item with no Lang element for langID gets Nothing, which GetLangText then
                ' replaces with its default.
                Dim text = (From l In item.Elements("Lang") Where CInt(l.@ID) = langID Select l.Value).FirstOrDefault()
                result.Add(New Language_Data With {.ItemID = CInt(item.@ID), .Lang = text})
            Next
            Return result
        End Function
    End Class

End Namespace
