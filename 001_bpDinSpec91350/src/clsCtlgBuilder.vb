' Builds GAEB catalogue XML inside the document held by XMLDocument: catalogue definitions placed
' before a given node, and catalogue assignments (a CtlgID plus a CtlgCode) either inserted before
' a node or appended as a child. Every new element takes the namespace of the document's root
' element. XMLDocument must be set before any insert or add call. InsertCtlgDefinitions stores the
' parent of its reference node in OwnerNode, which InsertCtlgDefinition then inserts into.
' InsertCtlgAssignForDrawing derives a code from the ID attribute two levels above a link node and
' records it as a QtyLink assignment.
Imports System.Xml


Friend Class clsCtlgBuilder

    Dim _XMLDocument As XmlDocument
    Public Property XMLDocument() As XmlDocument
        Get
            Return _XMLDocument
        End Get
        Set(ByVal Value As XmlDocument)
            _XMLDocument = Value
        End Set
    End Property


    Private OwnerNode As XmlNode
    ''' <summary>
    ''' Does nothing when the document or the node is Nothing. Each InsertCtlgDefinition call
    ''' returns its new node, which becomes the reference for the next call, so the order comes out
    ''' reversed: idP3B_LocalityID, then idP3B_LocalityName, then DINSPEC91350_QtyLink, then
    ''' ABeforNode.
    ''' </summary>
    Public Sub InsertCtlgDefinitions(ByVal ABeforNode As XmlNode)
        If Not IsNothing(XMLDocument) AndAlso Not IsNothing(ABeforNode) Then
            ' OwnerNode is shared with InsertCtlgDefinition and must be set before that function
            ' runs.
            OwnerNode = ABeforNode.ParentNode

            Dim RefNode As XmlNode = ABeforNode
            If Not IsNothing(RefNode) Then
                ' GetNames returns the names in order of their values, so indexes 0 to 2 are the
                ' three members declared in clsGlobals.
                Dim LCtlgIds As String() = System.Enum.GetNames(GetType(clsGlobals.enumCtlgId))

                '   hier die Catalogues einfügen
                RefNode = InsertCtlgDefinition(RefNode, LCtlgIds(0), clsGlobals.CS_miscellaneous)
                RefNode = InsertCtlgDefinition(RefNode, LCtlgIds(1), clsGlobals.CS_miscellaneous)
                RefNode = InsertCtlgDefinition(RefNode, LCtlgIds(2), clsGlobals.CS_miscellaneous)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a Ctlg element with CtlgID, CtlgType and CtlgName children under OwnerNode, before
    ''' ABeforNode. AID is used as both the ID and the name. The new Ctlg is returned so that the
    ''' caller can chain insertions.
    ''' </summary>
    Private Function InsertCtlgDefinition(ByVal ABeforNode As XmlNode, ByVal AID As String, ByVal AType As String) As XmlNode
        Dim LCtlgNode As XmlElement
        Dim LCtlgID As XmlElement

        LCtlgNode = XMLDocument.CreateElement(clsGlobals.CS_Ctlg, XMLDocument.DocumentElement.NamespaceURI)
        LCtlgNode.Attributes.RemoveAll()

        OwnerNode.InsertBefore(LCtlgNode, ABeforNode)

        LCtlgID = XMLDocument.CreateElement(clsGlobals.CS_CtlgId, XMLDocument.DocumentElement.NamespaceURI)
        LCtlgID.InnerText = AID
        LCtlgNode.AppendChild(LCtlgID)

        Dim LCtlgType As XmlElement
        LCtlgType = XMLDocument.CreateElement(clsGlobals.CS_CtlgType, XMLDocument.DocumentElement.NamespaceURI)
        LCtlgType.InnerText = AType
        LCtlgNode.AppendChild(LCtlgType)

        Dim LCtlgName As XmlElement
        LCtlgName = XMLDocument.CreateElement(clsGlobals.CS_CtlgName, XMLDocument.DocumentElement.NamespaceURI)
        LCtlgName.InnerText = AID
        LCtlgNode.AppendChild(LCtlgName)


        Return LCtlgNode
    End Function


    ''' <summary>
    ''' The code joins the ID attribute of the link node's grandparent and the split index. For
    ''' example, ID "A1" and index 2 give "A1_2", and a missing ID gives "_2". The assignment goes
    ''' before ALinkInfo, and the code is returned for reuse.
    ''' </summary>
    Public Function InsertCtlgAssignForDrawing(ByVal ALinkInfo As XmlNode, ByVal AQtySplitIndex As Integer) As String

        Dim RefID As String
        RefID = GetIDfromParentItem(ALinkInfo)

        Dim LValue As String
        LValue = String.Format("{0}_{1}", RefID, AQtySplitIndex)
        InsertCtlgAssign(ALinkInfo, clsGlobals.enumCtlgId.DINSPEC91350_QtyLink, LValue)

        Return LValue
    End Function

    ''' <summary>
    ''' Creates the CtlgAssign as a preceding sibling of ABeforNode. CtlgID holds the enum member's
    ''' name, for example "DINSPEC91350_QtyLink". Nothing is added when ABeforNode is Nothing.
    ''' </summary>
    Public Sub InsertCtlgAssign(ByVal ABeforNode As XmlNode, _
                                ByVal ACtldID As clsGlobals.enumCtlgId, _
                                ByVal AValue As String)

        If Not IsNothing(ABeforNode) Then
            Dim CtlgAssignNode As XmlElement
            CtlgAssignNode = XMLDocument.CreateElement(clsGlobals.CS_CtlgAssign, XMLDocument.DocumentElement.NamespaceURI)
            ABeforNode.ParentNode.InsertBefore(CtlgAssignNode, ABeforNode)

            Dim CtlgIDElement As XmlNode
            CtlgIDElement = XMLDocument.CreateElement(clsGlobals.CS_CtlgId, XMLDocument.DocumentElement.NamespaceURI)
            CtlgIDElement.InnerText = ACtldID.ToString
            CtlgAssignNode.AppendChild(CtlgIDElement)

            Dim CtlgCodeElement As XmlNode
            CtlgCodeElement = XMLDocument.CreateElement(clsGlobals.CS_CtlgCode, XMLDocument.DocumentElement.NamespaceURI)
            CtlgCodeElement.InnerText = AValue
            CtlgAssignNode.AppendChild(CtlgCodeElement)
        End If
    End Sub


    ''' <summary>
    ''' Same structure as InsertCtlgAssign, but appended as the last child of ANode, and the
    ''' catalogue ID is taken as free text.
    ''' </summary>
    Public Sub AddCtlgAssign(ByVal ANode As XmlNode, _
                                ByVal ACtldID As String, _
                                ByVal ACtlgCode As String)

        If Not IsNothing(ANode) Then
            Dim CtlgAssignNode As XmlElement
            CtlgAssignNode = XMLDocument.CreateElement(clsGlobals.CS_CtlgAssign, XMLDocument.DocumentElement.NamespaceURI)
            ANode.AppendChild(CtlgAssignNode)

            Dim CtlgIDElement As XmlNode
            CtlgIDElement = XMLDocument.CreateElement(clsGlobals.CS_CtlgId, XMLDocument.DocumentElement.NamespaceURI)
            CtlgIDElement.InnerText = ACtldID
            CtlgAssignNode.AppendChild(CtlgIDElement)

            Dim CtlgCodeElement As XmlNode
            CtlgCodeElement = XMLDocument.CreateElement(clsGlobals.CS_CtlgCode, XMLDocument.DocumentElement.NamespaceURI)
            CtlgCodeElement.InnerText = ACtlgCode
            CtlgAssignNode.AppendChild(CtlgCodeElement)
        End If
    End Sub


    ''' <summary>
    ''' Returns an empty string when the grandparent has no ID attribute. ALinkInfo must have a
    ''' grandparent that carries attributes.
    ''' </summary>
    Private Function GetIDfromParentItem(ByVal ALinkInfo As XmlNode) As String
        Dim result = String.Empty

        Dim IDAttr As XmlAttribute
        IDAttr = ALinkInfo.ParentNode.ParentNode.Attributes.ItemOf("ID")
        If Not IsNothing(IDAttr) Then
            result = IDAttr.Value
        End If

        Return result
    End Function

End Class
