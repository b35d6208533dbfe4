Imports System.Text
Imports System.Xml

''' <summary>
''' Helpers for the result and system-log XML exports.
''' </summary>
Module modxml

    ''' <summary>
    ''' Appends a new empty element called name to parent and returns it.
    ''' </summary>
    Public Function createXMLNewNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String) As XmlNode
        Dim node As XmlNode = doc.CreateElement(name)
        parent.AppendChild(node)
        Return node
    End Function

    ''' <summary>
    ''' Appends a new element called name holding text to parent and returns it. InnerText does
    ''' the escaping of &amp;, &lt; and &gt;.
    ''' </summary>
    Public Function createXMLInnerTextNode(ByVal doc As XmlDocument, ByVal parent As XmlNode, ByVal name As String, ByVal text As String) As XmlNode
        Dim node As XmlNode = createXMLNewNode(doc, parent, name)
        node.InnerText = text
        Return node
    End Function

    ''' <summary>
    ''' Makes a text fit the US-ASCII documents the exports declare: the degree sign becomes an
    ''' apostrophe (as in the CSV exports), accented letters lose their accents, other characters
    ''' beyond ASCII become "?", and control characters other than tab and line breaks, which XML
    ''' cannot hold, are left out. Escaping is left to InnerText.
    ''' </summary>
    Public Function formatstringforXML(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Dim plain As New StringBuilder
        For Each c As Char In s.Replace("°", "'").Normalize(NormalizationForm.FormD)
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) = Globalization.UnicodeCategory.NonSpacingMark Then
                ' the accent of a letter that FormD split off
            ElseIf AscW(c) > 126 Then
                plain.Append("?"c)
            ElseIf AscW(c) >= 32 OrElse c = ControlChars.Tab OrElse c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                plain.Append(c)
            End If
        Next
        Return plain.ToString
    End Function

End Module
