' Reads a name and a label from the first BoQInfo element of an XML file and exposes them as
' properties to COM and .NET callers. LoadFromFile loads the file into a lazily created
' XmlDocument. GetNode and GetNodeValue then run namespace-aware XPath queries, using the prefix x
' that NSManager binds to the root element's namespace. The document and the namespace manager are
' kept and reused for later loads.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO

<ComClass(clsBoQInfo.ClassId, clsBoQInfo.InterfaceId, clsBoQInfo.EventsId)> _
Public Class clsBoQInfo

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "7ad9c56f-8276-4e09-8cb7-3ebc5a3f5e35"
    Public Const InterfaceId As String = "4716ec08-8629-46cc-a882-3fd2e8dc985f"
    Public Const EventsId As String = "a24e237c-5635-4d01-8965-ec27007408c9"
#End Region

#Region "Member Variables"
    Private _Name As String
    Private _LblBoQ As String
    Private _Doc As XmlDocument
    Private _NsMgr As XmlNamespaceManager
#End Region

#Region "Public Properties"
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            Me._Name = value
        End Set
    End Property
    Public Property LblBoQ() As String
        Get
            Return Me._LblBoQ
        End Get
        Set(ByVal value As String)
            Me._LblBoQ = value
        End Set
    End Property
#End Region

#Region "Constructor and Destructor"
    Public Sub New()

        MyBase.New()

    End Sub
#End Region

#Region "Public Mehtods"
    ''' <summary>
    ''' Returns True only when a BoQInfo element is found; Name and LblBoQ are then overwritten,
    ''' with String.Empty for a missing child. If the file cannot be opened or parsed, or BoQInfo is
    ''' absent, it returns False and leaves both properties as they were.
    ''' </summary>
    Public Function LoadFromFile(ByVal AFilename As String) As Boolean
        Dim retval As Boolean = False
        Try

            Dim stream As New FileStream(AFilename, IO.FileMode.Open, IO.FileAccess.Read)
            Try
                Me.Doc.Load(stream)
                ' Searches from the document node with .//, so BoQInfo may sit at any depth; the
                ' first one in document order wins.
                Dim LBoQInfoNode As XmlNode = Me.GetNode(Me.Doc, "BoQInfo")
                If Not IsNothing(LBoQInfoNode) Then
                    retval = True
                    Me.Name = Me.GetNodeValue(LBoQInfoNode, "Name")
                    Me.LblBoQ = Me.GetNodeValue(LBoQInfoNode, "LblBoQ")
                End If
            Finally
                ' The Finally closes the file even when Load throws; the outer Catch then turns
                ' that exception into a False result.
                stream.Close()
                stream = Nothing
            End Try

        Catch ex As Exception

            ' do nothing

        End Try

        Return retval

    End Function
#End Region

#Region "Protected Properties"
    Protected ReadOnly Property Doc() As XmlDocument
        Get
            If IsNothing(Me._Doc) Then
                Me._Doc = New XmlDocument
            End If
            Return Me._Doc
        End Get
    End Property
#End Region

#Region "Private Methods"

    Private Function NSManager(ByVal ADefault As String) As XmlNamespaceManager
        Dim retval As XmlNamespaceManager = Me.NsMgr
        If Not retval.HasNamespace(ADefault) OrElse retval.LookupNamespace(ADefault) <> Me.Doc.DocumentElement.NamespaceURI Then
            ' Prefix x is bound to the root namespace of the loaded document, and bound again when
            ' a later load into the same Doc has another one.
            retval.AddNamespace(ADefault, Me.Doc.DocumentElement.NamespaceURI)
        End If
        Return retval
    End Function

    Private Function GetNode(ANode As XmlNode, AElementName As String) As XmlNode
        GetNode = Nothing
        Dim xmlNsMgr As XmlNamespaceManager = Me.NSManager("x")
        ' The path starts with .//, so it searches below ANode only: Name is the first Name
        ' element under BoQInfo.
        Dim node = ANode.SelectSingleNode(String.Format(".//x:{0}", AElementName), xmlNsMgr)
        If Not IsNothing(node) Then GetNode = node
    End Function

    Private Function GetNodeValue(ANode As XmlNode, AElementName As String) As String
        GetNodeValue = String.Empty
        Dim node = Me.GetNode(ANode, AElementName)
        If Not IsNothing(node) Then
            Dim text = node.FirstChild
            ' Only a first child that is a plain text node counts. An empty element, or one whose
            ' first child is CDATA, a comment or another element, gives String.Empty.
            If Not IsNothing(text) AndAlso (text.NodeType = XmlNodeType.Text) Then GetNodeValue = text.Value
        End If
    End Function

    Private ReadOnly Property NsMgr As XmlNamespaceManager
        Get
            If IsNothing(Me._NsMgr) Then
                ' Built once over the NameTable of the reused Doc, so later loads share this
                ' manager, and NSManager updates its x binding.
                Me._NsMgr = New XmlNamespaceManager(Me.Doc.NameTable)
            End If
            Return Me._NsMgr
        End Get
    End Property

#End Region

End Class
