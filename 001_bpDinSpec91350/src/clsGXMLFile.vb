' Reads the GAEB version text from an XML file on disk. GetGXMLVersion loads the file into a new
' XmlDocument and binds the prefix x to the root element's namespace through
' GetDefaultXmlNamespaceManager. It then selects the first GAEBInfo/Version element found anywhere
' in the document.
Imports System.Xml

Friend Class clsGXMLFile

    ''' <summary>
    ''' Returns an empty string when no GAEBInfo/Version element exists. Errors raised by Load reach
    ''' the caller.
    ''' </summary>
    Public Function GetGXMLVersion(ByVal AFilename As String) As String
        Dim result As String = String.Empty

        Dim GAEBXmlDoc As New XmlDocument()
        GAEBXmlDoc.Load(AFilename)
        Dim root As XmlElement = GAEBXmlDoc.DocumentElement

        Dim NSMgr As XmlNamespaceManager
        NSMgr = GetDefaultXmlNamespaceManager(GAEBXmlDoc, "x")

        Dim LVersionNode As XmlNode
        ' The x prefix is required because an XPath name without a prefix only matches elements
        ' that have no namespace.
        LVersionNode = root.SelectSingleNode("//x:GAEBInfo/x:Version", NSMgr)

        If Not IsNothing(LVersionNode) Then
            result = LVersionNode.InnerText
        End If

        Return result
    End Function

    Private Function GetDefaultXmlNamespaceManager(ByVal XmlDoc As XmlDocument, _
                                            ByVal DefaultNamespacePrefix As String) As XmlNamespaceManager
        '--------------------------------------------------------------------------------
        ' Purpose: Creates a NamespaceManager with default namespace
        '             pointing to the namespace of the given XmlDocument.
        '--------------------------------------------------------------------------------
        Dim mgr As XmlNamespaceManager = New XmlNamespaceManager(XmlDoc.NameTable)
        mgr.AddNamespace(DefaultNamespacePrefix, XmlDoc.DocumentElement.NamespaceURI)

        Return mgr
    End Function

End Class
