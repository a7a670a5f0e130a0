' Builds XML elements that carry a text value and reads required settings by XPath, throwing when
' a setting is absent or blank.
Imports System.Xml

Public Class XmlUtil
    Public Shared Function CreateElement(ByVal document As XmlDocument, ByVal name As String, ByVal value As String) As XmlElement
        Dim node = document.CreateElement(name)
        node.InnerText = value
        Return node
    End Function

    Public Shared Function CreateNode(ByVal dokument As XmlDocument, ByVal name As String, ByVal value As String) As XmlNode
        ' An empty namespace URI gives an element in no namespace.
        Dim node = dokument.CreateNode(XmlNodeType.Element, name, "")
        node.InnerText = value
        Return node
    End Function

    ''' <summary>
    ''' Whitespace-only text counts as missing, but non-blank text is returned untrimmed: " x "
    ''' comes back with its spaces.
    ''' </summary>
    Public Shared Function GetRequiredSettingAsString(ByVal node As XmlNode, ByVal setting As String) As String
        Dim settingNode = node.SelectSingleNode(setting)
        If settingNode Is Nothing Then Throw New Exception("Missing required setting " & setting)
        If settingNode.InnerText.Trim.Length = 0 Then Throw New Exception("Missing required setting " & setting)
        Return settingNode.InnerText
    End Function
End Class
