Imports System.Xml

Namespace pRoMiSeLanguage

    ''' <summary>
    ''' One text entry: ItemID comes from the ItemID attribute and Lang from the element's inner
    ''' text.
    ''' </summary>
    Public Class Language_Data
        Public ItemID As Integer
        Public Lang As String
    End Class

    Public Class pRoMiSeLanguage

        'The texts of one page and group in one language, in item order; itemID -1 gives every item
        Public Shared Function ListLangInfo(ByVal pageID As Integer, ByVal groupID As Integer, ByVal itemID As Integer, ByVal langID As Integer, ByVal xmlPath As String) As List(Of Language_Data)
            Dim doc As New XmlDocument
            ' The file is read anew on every call, and a missing or malformed file throws.
            doc.Load(xmlPath)
            Dim result As New List(Of Language_Data)
            For Each node As XmlElement In doc.SelectNodes("/Languages/Text[@PageID='" & pageID & "' and @GroupID='" & groupID & "' and @LangID='" & langID & "']")
                Dim data As New Language_Data
                data.ItemID = CInt(node.GetAttribute("ItemID"))
                data.Lang = node.InnerText
                ' itemID filtering happens here, after the XPath has matched page, group and
                ' language.
                If itemID = -1 Or itemID = data.ItemID Then result.Add(data)
            Next
            ' Sorting makes list positions follow ItemID, which GetLangText relies on when it
            ' picks a text by index.
            result.Sort(Function(a, b) a.ItemID.CompareTo(b.ItemID))
            Return result
        End Function

    End Class

End Namespace
