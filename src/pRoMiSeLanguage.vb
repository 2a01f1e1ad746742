Namespace pRoMiSeLanguage

    Public Class Language_Data
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage
        ' Items of a page's section from the language file, in file order; Lang is the item's L{langID} text
        Public Shared Function ListLangInfo(pageID As Integer, sectionID As Integer, itemID As Integer, langID As Integer, pathXML As String) As List(Of Language_Data)
            Dim listLang As New List(Of Language_Data)
            Dim xDoc As New XmlDocument
            ' The file is read whole on every call, and FileMode.Open throws when pathXML does not
            ' exist.
            Using xFile As New FileStream(pathXML, FileMode.Open, FileAccess.Read)
                xDoc.Load(xFile)
            End Using
            ' pageID and sectionID are written into the XPath as plain numbers, so only Page and
            ' Section elements with exactly those ID attributes match.
            For Each xItem As XmlElement In xDoc.SelectNodes("/Language/Page[@ID=" & pageID & "]/Section[@ID=" & sectionID & "]/Item")
                ' itemID -1 keeps every item of the section. An item without the L{langID}
                ' attribute yields an empty Lang, which GetLangText treats as missing.
                If (itemID = -1 Or xItem.GetAttribute("ID") = itemID.ToString) Then
                    listLang.Add(New Language_Data With {.Lang = xItem.GetAttribute("L" & langID)})
                End If
            Next
            Return listLang
        End Function
    End Class

End Namespace
