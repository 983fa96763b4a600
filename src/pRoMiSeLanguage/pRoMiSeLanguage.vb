Namespace pRoMiSeLanguage
    Public Class Language_Data
        Public Lang As String
    End Class

    'Reads the texts of a page from a language file of <Text Page="" Section="" Item="" LangID="">text</Text> elements
    Public Class pRoMiSeLanguage
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal sectionID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal path As String) As List(Of Language_Data)
            Dim doc As New XmlDocument
            ' The file is loaded again on every call.
            doc.Load(path)
            Dim items As New SortedList(Of Integer, Language_Data)
            ' Only Text elements directly under the root element are read.
            For Each node As XmlElement In doc.DocumentElement.SelectNodes("Text")
                Dim item As Integer = CInt(node.GetAttribute("Item"))
                ' And and Or do not short-circuit, so every Text element needs integer Page,
                ' Section and LangID attributes even when an earlier test already fails. itemID -1
                ' takes every item.
                If CInt(node.GetAttribute("Page")) = pageID And CInt(node.GetAttribute("Section")) = sectionID And CInt(node.GetAttribute("LangID")) = langID And (itemID = -1 Or item = itemID) Then
                    ' Keyed by Item, so the list comes back in Item order, and a later element
                    ' with the same Item replaces an earlier one. For example, items 3 then 1 give
                    ' [1, 3].
                    items(item) = New Language_Data With {.Lang = node.InnerText}
                End If
            Next
            Return New List(Of Language_Data)(items.Values)
        End Function
    End Class
End Namespace
