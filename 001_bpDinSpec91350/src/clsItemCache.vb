' Indexes every Item element of a GAEB document by its formatted OZ. The OZ is built from the
' RNoPart attributes of the enclosing BoQCtgy elements, the item's own RNoPart and its optional
' RNoIndex. Setting XmlDocument triggers the whole build: BoQInfo is read once, and each part is
' zero-padded to the Length of its matching BoQBkdn entry. Keys are added with Hashtable.Add, so
' two items that format to the same OZ raise an exception.
Imports System.Xml



Class clsItemCache
    Inherits Hashtable

    Dim _XmlDocument As XmlDocument
    ''' <summary>
    ''' Setting this runs Initialize at once, so the document must already have a root element.
    ''' </summary>
    Public WriteOnly Property XmlDocument() As XmlDocument
        Set(ByVal Value As XmlDocument)
            _XmlDocument = Value
            Initialize()
        End Set
    End Property

    Private _NSMgr As XmlNamespaceManager
    Private _BoQInfo As XmlNode
    Private Sub Initialize()
        _NSMgr = GetDefaultXmlNamespaceManager(_XmlDocument, "x")

        ' If there is no BoQInfo, both GetBoQBkdn overloads return Nothing and every part is left
        ' unpadded.
        _BoQInfo = _XmlDocument.SelectSingleNode("//x:BoQInfo", _NSMgr)

        '   Fill the table
        Dim LItemNodes As XmlNodeList = _XmlDocument.SelectNodes("//x:Item", _NSMgr)
        For Each item As XmlNode In LItemNodes
            Dim LItemKey As String = GetItemOz(item)
            Add(LItemKey, item)
        Next

    End Sub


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

    ''' <summary>
    ''' Every item needs an RNoPart attribute. Example with Lot length 2, Item length 4 and Index
    ''' length 1: category 1, item 5, index 2 gives "01." followed by "0005.2", that is "01.0005.2".
    ''' </summary>
    Private Function GetItemOz(ByVal AItem As XmlNode) As String
        Dim result As String

        '   get itemOZ from RNoPart and optional RNoIndex
        '   format each according to bkdn definitions

        result = FormatOzPart(AItem.Attributes.ItemOf("RNoPart").InnerText, _
                                GetBoQBkdn("Item"))

        Dim LRNoIndex As XmlAttribute
        LRNoIndex = AItem.Attributes.ItemOf("RNoIndex")
        If Not IsNothing(LRNoIndex) Then
            result = String.Format("{0}.{1}", _
                        result, _
                        FormatOzPart(LRNoIndex.InnerText, _
                            GetBoQBkdn("Index")))
        End If

        '   get parent catagory IDs
        '   format each according to bkdn definitions
        result = String.Format("{0}{1}", _
                                GetBoqCtgyOz(AItem), _
                                result)
        Return result
    End Function

    ''' <summary>
    ''' With more category levels than Lot/BoQLevel breakdowns, the index passed to Item goes
    ''' negative, Nothing comes back, and that part stays unpadded.
    ''' </summary>
    Private Function GetBoqCtgyOz(ByVal AItem As XmlNode) As String
        Dim result As String = ""

        Dim LNodeBOQCtgy As XmlNode
        LNodeBOQCtgy = GetParentBoQCtgy(AItem)
        Dim i = 0
        ' Walks upward from the item. Each category goes in front of the ones below it, so the
        ' outermost comes first; the nearest is padded by the last Lot/BoQLevel breakdown, the next
        ' by the one before it.
        Do While Not IsNothing(LNodeBOQCtgy)
            i = i + 1
            Dim LOzBoqCtgy As String
            LOzBoqCtgy = FormatOzPart(LNodeBOQCtgy.Attributes.ItemOf("RNoPart").InnerText, _
                                        GetBoQBkdn(i))
            result = LOzBoqCtgy + "." + result
            LNodeBOQCtgy = GetParentBoQCtgy(LNodeBOQCtgy)
        Loop

        Return result
    End Function

    ''' <summary>
    ''' An Item counts as belonging to a BoQCtgy three levels above it, and a category to one two
    ''' levels above it. Nothing ends the upward walk. Name includes any prefix, so only unprefixed
    ''' names match.
    ''' </summary>
    Private Function GetParentBoQCtgy(ByVal ANode As XmlNode) As XmlNode
        Dim result As XmlNode = Nothing

        Select Case ANode.Name
            Case "Item"
                If ANode.ParentNode.ParentNode.ParentNode.Name = "BoQCtgy" Then
                    result = ANode.ParentNode.ParentNode.ParentNode
                End If

            Case Else
                If ANode.ParentNode.ParentNode.Name = "BoQCtgy" Then
                    result = ANode.ParentNode.ParentNode
                End If
        End Select

        Return result
    End Function

    Private Function FormatOzPart(ByVal AValue As String, _
                                    ByVal ABoQBkdn As XmlNode) As String
        Dim result As String = AValue

        If Not IsNothing(ABoQBkdn) Then
            Dim LLengthNode As XmlNode
            LLengthNode = ABoQBkdn.SelectSingleNode("./x:Length", _NSMgr)
            If Not IsNothing(LLengthNode) Then
                ' The Length text is converted to an Integer implicitly. If the value is already
                ' longer than Length, it is returned unchanged; for example "5" with Length 4
                ' becomes "0005".
                result = AValue.PadLeft(LLengthNode.InnerText, "0")
            End If
        End If

        Return result
    End Function

    Private Function GetBoQBkdn(ByVal AType As String) As XmlNode
        Dim result As XmlNode = Nothing

        If Not IsNothing(_BoQInfo) Then
            ' AType is placed inside an XPath string literal.
            result = _BoQInfo.SelectSingleNode("./x:BoQBkdn[x:Type='" & AType & "']", _NSMgr)
        End If

        Return result
    End Function

    Private Function GetBoQBkdn(ByVal AReverseLevel As Integer) As XmlNode
        Dim result As XmlNode = Nothing

        If Not IsNothing(_BoQInfo) Then
            Dim LBoQBkdnNodes As XmlNodeList
            LBoQBkdnNodes = _BoQInfo.SelectNodes("./x:BoQBkdn[x:Type='Lot' or x:Type='BoQLevel']", _NSMgr)
            ' Level 1 takes the last breakdown and level 2 the one before it. For example, with
            ' Lot and BoQLevel entries (Count 2), level 1 gives index 1, the BoQLevel entry.
            result = LBoQBkdnNodes.Item(LBoQBkdnNodes.Count - AReverseLevel)
        End If

        Return result
    End Function

End Class
