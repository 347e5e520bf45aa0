' Attaches P3B link information for one link of a link model to the matching element of a GAEB
' document. Setting DrawingInfo, once Owner is assigned, reads the linkedElement and
' linkedElementIdType meta values of the BoQ application model. InsertP3BLink then finds the
' target element according to these settings and appends a LinkInfo that carries the drawing ID
' and the element's ID in the building model. XMLDocument and NsMgr (x bound to the GAEB
' namespace) must be set before InsertP3BLink, and ItemCache must also be set for lookups by OZ.
Imports System.Xml

Friend Class clsP3BLinkInfoBuilder

    Private _DrawingInfo As clsP3BDrawingBuilder
    Public Property DrawingInfo() As clsP3BDrawingBuilder
        Get
            Return _DrawingInfo
        End Get
        Set(ByVal Value As clsP3BDrawingBuilder)
            _DrawingInfo = Value
            If Not IsNothing(Owner) Then
                Initialize()
            End If
        End Set
    End Property

    Public NsMgr As XmlNamespaceManager
    Public Owner As BIMLVContainer

    Public XMLDocument As XmlDocument

    Public Sub InsertP3BLink(ByVal ALink As bp_DINSPEC91350_LinkModel.Link_Type)

        Dim LinkedElementNode As XmlNode = Nothing

        ' The link's ID in the BoQ model. It is used as a catalogue code, an OZ or an item ID,
        ' depending on the settings.
        Dim LinkedElementID As String = ALink.GetID(_DrawingInfo.BoQModelID)

        Select Case _LinkedElement
            Case "QtySplit"
                ' Targets the first QtySplit whose CtlgAssign has a CtlgCode equal to the ID. The
                ' ID is placed inside an XPath literal.
                LinkedElementNode = Me.XMLDocument.SelectSingleNode("//x:QtySplit[x:CtlgAssign/x:CtlgCode='" & LinkedElementID & "']", NsMgr)
                If Not IsNothing(LinkedElementNode) Then
                    AddP3BLinkToNode(LinkedElementNode, _
                                     _DrawingInfo.P3BDrawingID, ALink.GetID(_DrawingInfo.BuildingModelID))
                End If

            Case "Item"
                Select Case _LinkedElementIdType
                    Case "OZ"
                        LinkedElementNode = GetBoQItemByOZ(Me.XMLDocument, NsMgr, LinkedElementID)
                    Case "ItemID"
                        LinkedElementNode = Me.XMLDocument.SelectSingleNode("//x:Item[@ID='" & LinkedElementID & "']", NsMgr)
                End Select
                If Not IsNothing(LinkedElementNode) Then
                    ' Every link to an Item creates a new QtySplit with quantity 0 under it and
                    ' puts the LinkInfo inside that, so repeated links add repeated splits.
                    LinkedElementNode = AddQtySplit(LinkedElementNode, 0)
                    AddP3BLinkToNode(LinkedElementNode, _
                                    _DrawingInfo.P3BDrawingID, ALink.GetID(_DrawingInfo.BuildingModelID))
                End If
        End Select
    End Sub

    Public ItemCache As Hashtable

    Private _LinkedElement As String
    Private _LinkedElementIdType As String
    Private Sub Initialize()
        _LinkedElement = _
                Owner.MultiModel.GetApplicationModel( _
                                            DrawingInfo.BoQModelID).GetMetaValue("linkedElement")
        _LinkedElementIdType = _
                    Owner.MultiModel.GetApplicationModel( _
                                                DrawingInfo.BoQModelID).GetMetaValue("linkedElementIdType")

    End Sub


    ''' <summary>
    ''' Appends a LinkInfo as the last child of AParentNode, holding DrawingID and CadElemKey.
    ''' </summary>
    Private Sub AddP3BLinkToNode(ByVal AParentNode As XmlNode, ByVal ADrawingID As Integer, ByVal AElementID As String)

        Dim LLinkInfoNode As XmlElement
        LLinkInfoNode = Me.XMLDocument.CreateElement("P3B", "LinkInfo", "P3B")
        LLinkInfoNode.Attributes.RemoveAll()
        AParentNode.AppendChild(LLinkInfoNode)

        '   take over for files 
        Dim LElement As XmlNode = Nothing

        LElement = Me.XMLDocument.CreateElement("P3B", "DrawingID", "P3B")
        LElement.InnerText = ADrawingID
        LLinkInfoNode.AppendChild(LElement)

        LElement = Me.XMLDocument.CreateElement("P3B", "CadElemKey", "P3B")
        LElement.InnerText = AElementID
        LLinkInfoNode.AppendChild(LElement)
    End Sub

    ''' <summary>
    ''' Lookup happens only through ItemCache, whose keys must be OZ strings formatted like those
    ''' built by clsItemCache. Returns Nothing when the cache is unset or has no such key.
    ''' </summary>
    Private Function GetBoQItemByOZ(ByVal AXMLDocument As XmlDocument, _
                                        ByVal ANsMgr As XmlNamespaceManager, _
                                        ByVal AOz As String) As XmlNode

        Dim result As XmlNode = Nothing

        If Not IsNothing(ItemCache) Then
            If ItemCache.ContainsKey(AOz) Then
                result = ItemCache(AOz)
            End If
        End If
        Return result
    End Function

    Private Function AddQtySplit(ByVal AOwnerNode As XmlNode, ByVal AQty As Integer) As XmlNode

        Dim LQtySplitNode As XmlElement
        ' Created in the root namespace, so later x-prefixed queries such as the QtySplit lookup
        ' above can find it.
        LQtySplitNode = Me.XMLDocument.CreateElement("QtySplit", XMLDocument.DocumentElement.NamespaceURI)
        LQtySplitNode.Attributes.RemoveAll()
        ' The split goes before the item's QU child. When there is no QU, InsertBefore receives
        ' Nothing and appends the split at the end.
        AOwnerNode.InsertBefore(LQtySplitNode, AOwnerNode.SelectSingleNode("./x:QU", Me.NsMgr))

        Dim LElement As XmlElement
        LElement = Me.XMLDocument.CreateElement("Qty", XMLDocument.DocumentElement.NamespaceURI)
        LElement.InnerText = AQty.ToString
        LQtySplitNode.AppendChild(LElement)

        Return LQtySplitNode
    End Function

End Class
