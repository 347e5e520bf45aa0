' Holds the settings of one drawing and writes them out as a Drawing element with DrawingID,
' DrawingApp and DrawingPath children, all in the namespace named P3B. InsertAsP3BDrawing places
' the element before a given node without a prefix. AddAsP3BDrawing appends it to a parent with
' the prefix P3B. BoQModelID, BuildingModelID and LinkModelLocation are not written here.
' clsP3BLinkInfoBuilder reads the two model IDs and P3BDrawingID to match links and to fill
' DrawingID.
Imports System.Xml

Class clsP3BDrawingBuilder

    Private _BoQModelID As String
    Public Property BoQModelID() As String
        Get
            Return _BoQModelID
        End Get
        Set(ByVal Value As String)
            _BoQModelID = Value
        End Set
    End Property

    Private _BuildingModelID As String
    Public Property BuildingModelID() As String
        Get
            Return _BuildingModelID
        End Get
        Set(ByVal Value As String)
            _BuildingModelID = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as decimal text, so 3 becomes "3".
    ''' </summary>
    Private _P3BDrawingID As Integer
    Public Property P3BDrawingID() As Integer
        Get
            Return _P3BDrawingID
        End Get
        Set(ByVal Value As Integer)
            _P3BDrawingID = Value
        End Set
    End Property

    Private _P3BDrawing As String
    Public Property P3BDrawing() As String
        Get
            Return _P3BDrawing
        End Get
        Set(ByVal Value As String)
            _P3BDrawing = Value
        End Set
    End Property

    Private _FormatType As String
    Public Property FormatType() As String
        Get
            Return _FormatType
        End Get
        Set(ByVal Value As String)
            _FormatType = Value
        End Set
    End Property

    Private _LinkModelLocation As String
    Public Property LinkModelLocation() As String
        Get
            Return _LinkModelLocation
        End Get
        Set(ByVal Value As String)
            _LinkModelLocation = Value
        End Set
    End Property


    ''' <summary>
    ''' These elements carry no prefix, so when the document is saved their P3B namespace is
    ''' expressed through a default namespace declaration. ABeforNode must have a parent.
    ''' </summary>
    Public Function InsertAsP3BDrawing(ByVal AXMLDocument As XmlDocument, ByVal ABeforNode As XmlNode) As XmlNode

        Dim LDrawingNode As XmlElement
        LDrawingNode = AXMLDocument.CreateElement("Drawing", "P3B")
        LDrawingNode.Attributes.RemoveAll()

        ABeforNode.ParentNode.InsertBefore(LDrawingNode, ABeforNode)

        '   take over for files 
        Dim LElement As XmlNode = Nothing

        LElement = AXMLDocument.CreateElement("DrawingID", "P3B")
        ' The Integer is converted implicitly to its decimal text.
        LElement.InnerText = P3BDrawingID
        LDrawingNode.AppendChild(LElement)

        LElement = AXMLDocument.CreateElement("DrawingApp", "P3B")
        LElement.InnerText = FormatType
        LDrawingNode.AppendChild(LElement)

        LElement = AXMLDocument.CreateElement("DrawingPath", "P3B")
        LElement.InnerText = P3BDrawing
        LDrawingNode.AppendChild(LElement)
        Return LDrawingNode
    End Function
    ''' <summary>
    ''' The new Drawing becomes the last child of AParentNode. The explicit prefix serialises the
    ''' element names as P3B:Drawing, P3B:DrawingID and so on.
    ''' </summary>
    Public Function AddAsP3BDrawing(ByVal AXMLDocument As XmlDocument, ByVal AParentNode As XmlNode) As XmlNode

        Dim LDrawingNode As XmlElement
        LDrawingNode = AXMLDocument.CreateElement("P3B", "Drawing", "P3B")
        LDrawingNode.Attributes.RemoveAll()

        AParentNode.AppendChild(LDrawingNode)

        '   take over for files 
        Dim LElement As XmlNode = Nothing

        LElement = AXMLDocument.CreateElement("P3B", "DrawingID", "P3B")
        LElement.InnerText = P3BDrawingID
        LDrawingNode.AppendChild(LElement)

        LElement = AXMLDocument.CreateElement("P3B", "DrawingApp", "P3B")
        LElement.InnerText = FormatType
        LDrawingNode.AppendChild(LElement)

        LElement = AXMLDocument.CreateElement("P3B", "DrawingPath", "P3B")
        LElement.InnerText = P3BDrawing
        LDrawingNode.AppendChild(LElement)
        Return LDrawingNode
    End Function

End Class
