' Converts between a BoQ XML document that carries P3B drawing and link elements and the owner's
' multi-model container, in both directions. ConvertToP3B writes each building model linked to a
' BoQ application model into BuildingModelPath, then adds P3B:Drawing and P3B:LinkInfo elements to
' the document. ConvertToMultiModel works the other way: it registers each P3B:Drawing as an
' application model, turns each LinkInfo into catalogue assignments and container links, and turns
' each P3B:QtyCalculation into quantity-determination rows. The link conversion helpers rely on
' ConvertToMultiModel having set _Model and refilled the drawing map first. Every P3B lookup uses
' the literal namespace URI "P3B", the same value InsertP3BDrawing declares on the root element.
Imports System.Xml
Imports System.Xml.XPath
Imports System.IO

Friend Class clsP3BConverter

    Private _Owner As BIMLVContainer '   owner of this class
    Private _DrawingCache As New Hashtable
    ''' <summary>
    ''' Application model of the BoQ being converted; set by ConvertToMultiModel and read by
    ''' ConvertLinkInfo as the source side of every link it adds.
    ''' </summary>
    Private _Model As bp_DinSpec91350.bp_DINSPec91350_MultiModel.ApplicationModel_Type
    ''' <summary>
    ''' One address generator for the converter's lifetime, advanced once per Item in
    ''' ConvertQtySplits and handed to each quantity-determination builder; nothing here resets it,
    ''' so addresses continue across conversions.
    ''' </summary>
    Private _REBAddrBuilder As New clsREBAddrBuilder

#Region "properties"

    ''' <summary>
    ''' Maps a P3B DrawingID to the application model id and file name registered for that drawing.
    ''' Drawing ids are numbered per document, so ConvertToMultiModel empties it for each one.
    ''' </summary>
    Private ReadOnly Property DrawingMapCache As Hashtable
        Get
            ' Recreates the table if the field was ever set to Nothing, so callers never get
            ' Nothing back.
            If IsNothing(_DrawingCache) Then _DrawingCache = New Hashtable
            Return _DrawingCache
        End Get
    End Property

#End Region 'properties

#Region "construction and destruction"

    Public Sub New(ByVal AOwner As BIMLVContainer)
        _Owner = AOwner
    End Sub

#End Region  'construction and destruction

#Region "public methods"

    ''' <summary>
    ''' Opens the file read-only just for the detection and closes it again.
    ''' </summary>
    Public Function IsP3BGXMLVersion(ByVal AFileName As String) As Boolean
        Dim lIsP3B As Boolean = False
        Using lStream As New FileStream(AFileName, FileMode.Open, FileAccess.Read)
            lIsP3B = IsP3BGXMLVersion(lStream)
        End Using
        Return lIsP3B
    End Function

    ''' <summary>
    ''' Detection is textual: the first line containing "xmlns:P3B=" makes it True and stops the
    ''' scan, so a declaration with another prefix, or one split across lines, is not detected. The
    ''' stream must be seekable.
    ''' </summary>
    Public Function IsP3BGXMLVersion(ByVal AStream As Stream) As Boolean
        Dim lReader As StreamReader
        Dim lIsP3B As Boolean = False

        ' The reader is left undisposed, since disposing a StreamReader closes the stream it
        ' wraps, and callers such as MakeLocalP3BGXMLVersion still load AStream afterwards.
        lReader = New StreamReader(AStream)

        While Not lReader.EndOfStream
            lIsP3B = lReader.ReadLine.Contains("xmlns:P3B=")
            If lIsP3B Then Exit While
        End While

        ' Rewinds whatever was found, so the caller can parse the document from its start.
        AStream.Seek(0, SeekOrigin.Begin)

        Return lIsP3B
    End Function

    ''' <summary>
    ''' AStream must be readable, writable and seekable: it is parsed here and, on success,
    ''' overwritten in place with the extended document.
    ''' </summary>
    Public Function ConvertToP3B(ByVal AApplModelId As String, ByVal AStream As Stream) As Boolean
        Dim lResult As Boolean = True
        Dim lDstModels As Bp_DINSPEC91350_MultiModel.LinkModel_Type() = _Owner.MultiModel.GetLinkedModels(AApplModelId)
        Dim lP3BDrawings As New Hashtable
        Dim lXMLDocument As New XmlDocument
        Dim lPrjName As String

        lXMLDocument.Load(AStream)
        ' The BoQ name becomes the file-name prefix of every saved building model.
        lPrjName = GetBoQName(lXMLDocument)
        ' AndAlso runs the steps in order and stops at the first False, so the document is only
        ' saved when all four succeed; the first step also fills lP3BDrawings, which the last two
        ' read.
        If SaveBuildingModels(AApplModelId, lDstModels, lPrjName, lP3BDrawings) _
            AndAlso CheckPrjName(lXMLDocument, _Owner.PrjName) _
            AndAlso InsertP3BDrawing(lXMLDocument, lP3BDrawings) _
            AndAlso InsertP3BLinkInfos(lXMLDocument, lP3BDrawings) Then
            ' Truncates first so no tail of the old, possibly longer content survives after the
            ' new document, then rewinds for the caller.
            AStream.SetLength(0)
            lXMLDocument.Save(AStream)
            AStream.Position = 0
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Fills an empty project name from the owner's name: text is only written when a NamePrj node
    ''' exists but is blank after trimming; a missing PrjInfo or NamePrj is left as is, and the
    ''' result is True in every case.
    ''' </summary>
    Private Function CheckPrjName(ByVal AXmlDocument As XmlDocument, ByVal APrjName As String) As Boolean
        Dim lResult As Boolean = True
        Dim lRoot As XmlElement
        Dim lNSmgr As XmlNamespaceManager
        Dim lNode As XmlNode
        Dim lPrjInfoNode As XmlNode
        Dim lPrjName As String

        If Not IsNothing(AXmlDocument) Then
            lRoot = AXmlDocument.DocumentElement
            lNSmgr = GetDefaultXmlNamespaceManager(AXmlDocument, "x")

            lPrjInfoNode = lRoot.SelectSingleNode("//x:PrjInfo", lNSmgr)

            If Not IsNothing(lPrjInfoNode) Then
                ' The path starts with "//", so it is evaluated from the document root and returns
                ' the first NamePrj anywhere, not only one below lPrjInfoNode.
                lNode = lPrjInfoNode.SelectSingleNode("//x:NamePrj", lNSmgr)
                lPrjName = String.Empty
                If Not IsNothing(lNode) Then
                    lPrjName = Trim(lNode.InnerText)
                End If
                If lPrjName = String.Empty AndAlso Not IsNothing(lNode) Then lNode.InnerText = APrjName
            End If

        End If


        Return lResult
    End Function

    ''' <summary>
    ''' Order matters: the model and a cleared drawing map are set first, GetP3BDrawings registers
    ''' the drawings and collects their ids, the owner links them, and only then is the document
    ''' rewritten and its splits converted, since ConvertLinkInfo resolves drawings through the map
    ''' filled here.
    ''' </summary>
    Public Function ConvertToMultiModel(ByVal AFileName As String, ByVal AModel As bp_DinSpec91350.bp_DINSPec91350_MultiModel.ApplicationModel_Type, ByVal AStream As IO.Stream) As Boolean
        Dim lResult As Boolean = False
        Dim lModelIds As List(Of String)

        _Model = AModel
        DrawingMapCache.Clear()

        lModelIds = New List(Of String)
        ' The BoQ model's own id goes first, followed by one id per registered drawing.
        lModelIds.Add(_Model.id)

        If GetP3BDrawings(AFileName, lModelIds) Then
            If _Owner.AddLinksModelToMM(lModelIds) Then
                Dim lXMLDocument As New Xml.XmlDocument

                ' The file is parsed a second time as an editable XmlDocument; GetP3BDrawings read
                ' it through a read-only XPathDocument.
                lXMLDocument.Load(AFileName)
                MakeGXML32Conform(lXMLDocument)

                If InsertCtlgDefinitions(lXMLDocument) Then

                    ' This value is replaced two lines down, so the return value only tells
                    ' whether a non-empty document was written to AStream.
                    lResult = ConvertQtySplits(lXMLDocument)

                    lXMLDocument.Save(AStream)
                    AStream.Position = 0
                    lResult = AStream.Length > 0
                End If
            End If
        End If

        Return lResult
    End Function

#End Region 'public methods

#Region "private methods"

    ''' <summary>
    ''' Returns True once any drawing was registered; a file with no P3B:Drawing elements, or none
    ''' accepted by the owner, yields False and stops ConvertToMultiModel.
    ''' </summary>
    Private Function GetP3BDrawings(ByVal AFileName As String, ByVal AModelIds As List(Of String)) As Boolean
        Dim lID As String
        Dim lResult As Boolean = False
        Dim lDrawingPath As String
        Dim lDrawingApp As String
        Dim lIter As XPathNodeIterator
        Dim lNode As XPathNavigator
        Dim lChildNode As XPathNavigator
        Dim lChildIter As XPathNodeIterator
        Dim lNsResolver As XmlNamespaceManager
        Dim lDrawingID As String
        Dim lVersion As String

        lID = String.Empty

        Dim lXMLDoc As XPathDocument = New XPathDocument(AFileName)
        Dim lNavigator As XPathNavigator

        lNavigator = lXMLDoc.CreateNavigator()
        lNsResolver = New XmlNamespaceManager(New NameTable)
        ' Binds the prefix to the literal URI "P3B", matching the xmlns:P3B="P3B" declaration
        ' written by InsertP3BDrawing.
        lNsResolver.AddNamespace("P3B", "P3B")

        lIter = lNavigator.Select("//P3B:Drawing", lNsResolver)
        While lIter.MoveNext
            lNode = lIter.Current
            lChildIter = lNode.SelectChildren("", "P3B")

            ' Reset per drawing, so a missing child leaves an empty string instead of the previous
            ' drawing's value; a repeated child keeps its last value.
            lDrawingApp = String.Empty
            lDrawingPath = String.Empty
            lDrawingID = String.Empty

            While lChildIter.MoveNext
                lChildNode = lChildIter.Current
                Select Case lChildNode.Name
                    Case "P3B:DrawingApp"
                        lDrawingApp = lChildNode.Value
                    Case "P3B:DrawingPath"
                        lDrawingPath = lChildNode.Value
                    Case "P3B:DrawingID"
                        lDrawingID = lChildNode.Value
                End Select
            End While

            lVersion = GetFileVersion(lDrawingPath, lDrawingApp)

            ' Every drawing is tried, and only one that was added is linked and cached. The result
            ' becomes True once any drawing was added.
            If _Owner.AddCadFileAsApplModelToMMC(lDrawingPath, lDrawingApp, lVersion, lID) Then
                lResult = True
                AModelIds.Add(lID)
                ' The first drawing with a given DrawingID wins the map entry; a duplicate is
                ' still registered and linked. The location is stored as the bare file name, the
                ' same form GetDrawingCacheItem's fallback uses.
                If Not DrawingMapCache.ContainsKey(lDrawingID) Then
                    DrawingMapCache.Add(lDrawingID, New clsDrawingMapCacheItem With {.ID = lID, .location = System.IO.Path.GetFileName(lDrawingPath)})
                End If
            End If
        End While

        Return lResult
    End Function

    ''' <summary>
    ''' Passes the BoQInfo's Ctlg child to the catalogue builder, which receives Nothing when
    ''' BoQInfo has no Ctlg; without a BoQInfo nothing is inserted. The result is True either way.
    ''' </summary>
    Private Function InsertCtlgDefinitions(ByVal AXMLDocument As Xml.XmlDocument) As Boolean
        Dim lRoot As Xml.XmlElement
        Dim lNode As Xml.XmlNode
        Dim lCtlgNode As Xml.XmlNode
        Dim lNSmgr As Xml.XmlNamespaceManager
        Dim lResult As Boolean = True
        Dim lCtlgBuilder As New clsCtlgBuilder

        If Not IsNothing(AXMLDocument) Then
            lRoot = AXMLDocument.DocumentElement
            lNSmgr = GetDefaultXmlNamespaceManager(AXMLDocument, "x")
            lNode = lRoot.SelectSingleNode("//x:BoQInfo", lNSmgr)

            If Not IsNothing(lNode) Then
                lCtlgNode = lNode.SelectSingleNode("./x:Ctlg", lNSmgr)
                With lCtlgBuilder
                    .XMLDocument = AXMLDocument
                    .InsertCtlgDefinitions(lCtlgNode)
                End With
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' XPath 1.0 has no default namespace, so unprefixed names only match elements in no namespace;
    ''' binding a prefix to the root element's namespace URI lets queries such as "//x:Item" find
    ''' the document's elements. The document must have a root element.
    ''' </summary>
    Private Function GetDefaultXmlNamespaceManager(ByVal XmlDoc As Xml.XmlDocument, ByVal DefaultNamespacePrefix As String) As XmlNamespaceManager
        Dim lResult As New XmlNamespaceManager(XmlDoc.NameTable)
        lResult.AddNamespace(DefaultNamespacePrefix, XmlDoc.DocumentElement.NamespaceURI)
        Return lResult
    End Function

    Private Function GetFileVersion(ByVal AFileName As String, ByVal AFormat As String) As String
        Dim lResult As String = String.Empty

        ' The comparison is exact and case-sensitive; any other format gives an empty version.
        Select Case AFormat
            Case "IFC"
                lResult = clsIFCFile.GetFileVersion(AFileName)
            Case "Revit"
                lResult = clsRevitFile.GetFileVersion(AFileName)
        End Select

        Return lResult
    End Function

    ''' <summary>
    ''' The result is the Or of all link conversions: True if at least one LinkInfo converted, False
    ''' when there is none. Or, not OrElse, so every LinkInfo is converted even after one succeeded.
    ''' </summary>
    Private Function ConvertQtySplit(ByVal AXMLDocument As Xml.XmlDocument, ByVal AQtySplit As XmlNode, AIndex As Integer) As Boolean
        Dim lResult As Boolean = False
        Dim lNSManager As Xml.XmlNamespaceManager
        Dim lLinkInfos As xml.XmlNodeList
        Dim lLinkInfo As XmlNode

        lNSManager = New XmlNamespaceManager(AXMLDocument.NameTable)
        lNSManager.AddNamespace("P3B", "P3B")


        lLinkInfos = AQtySplit.SelectNodes("./P3B:LinkInfo", lNSManager)
        For Each lLinkInfo In lLinkInfos
            lResult = lResult Or ConvertLinkInfo(AXMLDocument, lLinkInfo, AIndex, lNSManager) 'gaeb::ctlgassign
        Next


        Dim lQtyCalculationDetermSgl As XmlNode
        lQtyCalculationDetermSgl = AQtySplit.SelectSingleNode("./P3B:QtyCalculation", lNSManager)
        If Not IsNothing(lQtyCalculationDetermSgl) Then
            ' The quantity calculation is applied whether or not any link converted, and its own
            ' result is not used.
            AddP3BQtyCalculationToQtyDetermin(AXMLDocument, AQtySplit, lQtyCalculationDetermSgl, lNSManager)
        End If


        Return lResult
    End Function

    ''' <summary>
    ''' Walks every Item in document order and its QtySplit children; And, not AndAlso, keeps
    ''' converting after a failed split, and the result is True only if every split had at least one
    ''' converted link.
    ''' </summary>
    Private Function ConvertQtySplits(ByVal AXMLDocument As Xml.XmlDocument) As Boolean
        Dim lResult As Boolean = True
        Dim lPos As Integer
        Dim lQtySplits As XmlNodeList
        Dim lQtySplit As XmlNode
        Dim lNSmgr As XmlNamespaceManager

        lNSmgr = GetDefaultXmlNamespaceManager(AXMLDocument, "x")
        For Each lItem As Object In AXMLDocument.DocumentElement.SelectNodes("//x:Item", lNSmgr)
            ' Advanced once per Item before its splits, including Items that have none, so every
            ' Item consumes one address.
            _REBAddrBuilder.GetNextBlattAddr()
            lQtySplits = lItem.SelectNodes("./x:QtySplit", lNSmgr)
            ' The split index is 1-based and restarts per Item: an Item with three splits passes
            ' 1, 2 and 3, and the next Item starts at 1 again.
            lPos = 0
            For Each lQtySplit In lQtySplits
                lPos += 1
                lResult = lResult And ConvertQtySplit(AXMLDocument, lQtySplit, lPos)
            Next
        Next

        Return lResult
    End Function

    ''' <summary>
    ''' A missing LktName, P3CadID, DrawingID or CadElemKey, or an unresolvable drawing, throws a
    ''' NullReferenceException that the Catch turns into False; catalogue assignments inserted
    ''' before the failure stay in the document.
    ''' </summary>
    Private Function ConvertLinkInfo(ByVal AXMLDocument As Xml.XmlDocument, ByVal ALinkInfo As XmlNode, AIndex As Integer, ByVal ANSManager As XmlNamespaceManager) As Boolean
        Dim lResult As Boolean = True
        Dim lLinkAssign As String
        Dim lCtlgBuilder As New clsCtlgBuilder
        Dim lDrawingIdNode As XmlNode
        Dim lDrawingInfo As clsDrawingMapCacheItem
        Dim lDrawingApplModelId As String
        Dim lCADElem As XmlNode
        Dim lCADElemId As String

        Try
            With lCtlgBuilder
                .XMLDocument = AXMLDocument
                .InsertCtlgAssign(ALinkInfo, clsGlobals.enumCtlgId.idP3B_LocalityName, ALinkInfo.SelectSingleNode("./P3B:LktName", ANSManager).InnerText)
                .InsertCtlgAssign(ALinkInfo, clsGlobals.enumCtlgId.idP3B_LocalityID, ALinkInfo.SelectSingleNode("./P3B:P3CadID", ANSManager).InnerText)
            End With

            lLinkAssign = lCtlgBuilder.InsertCtlgAssignForDrawing(ALinkInfo, AIndex)

            lDrawingIdNode = ALinkInfo.SelectSingleNode("./P3B:DrawingID", ANSManager)
            ' Resolves the per-document DrawingID to the application model id registered for that
            ' drawing; Nothing from GetDrawingCacheItem fails on .ID and ends in the Catch.
            lDrawingInfo = GetDrawingCacheItem(AXMLDocument, ANSManager, lDrawingIdNode.InnerText)
            lDrawingApplModelId = lDrawingInfo.ID

            lCADElem = ALinkInfo.SelectSingleNode("./P3B:CadElemKey", ANSManager)
            lCADElemId = lCADElem.InnerText
            ' _Model must already be set by ConvertToMultiModel, otherwise _Model.id throws and
            ' the link is reported as failed.
            lResult = _Owner.AddLinkToLM(_Model.id, lLinkAssign, lDrawingApplModelId, lCADElemId)

        Catch ex As Exception
            lResult = False
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Appends the split's formulas to the parent Item's QtyDeterm; all VarFormula entries are
    ''' added before all ValFormula entries, whatever their order in the document. ANSManager
    ''' resolves the P3B children, lNSmanager the document's own elements.
    ''' </summary>
    Private Function AddP3BQtyCalculationToQtyDetermin(ByVal AXMLDocument As Xml.XmlDocument, ByVal ASplit As XmlNode, ByVal AQtyCalulation As XmlNode, ByVal ANSManager As XmlNamespaceManager) As Boolean
        Dim lResult As Boolean = True
        Dim lNSmanager As XmlNamespaceManager
        Dim lQtyDetermNode As XmlNode
        Dim lQtyDeterm As clsQtyDetermBuilder
        Dim lNodes As XmlNodeList
        Dim lNode As XmlNode

        Try
            lNSmanager = GetDefaultXmlNamespaceManager(AXMLDocument, "x")
            ' The parent of a QtySplit is its Item, so every split of one Item writes into the
            ' same QtyDeterm.
            lQtyDetermNode = GetQtyDetermNode(AXMLDocument, ASplit.ParentNode)
            ' The CtlgAssign whose CtlgID is 'DINSPEC91350_QtyLink' may be absent, leaving that
            ' property Nothing; sharing _REBAddrBuilder keeps addresses consecutive across the
            ' Item's splits.
            lQtyDeterm = New clsQtyDetermBuilder With {.XMLDocument = AXMLDocument _
                                                       , .CtlgAssign = ASplit.SelectSingleNode("./x:CtlgAssign[x:CtlgID = 'DINSPEC91350_QtyLink']", lNSmanager) _
                                                       , .QtyDeterm = lQtyDetermNode _
                                                       , .AddrGenerator = _REBAddrBuilder _
                                                       , .NS = lNSmanager}
            If Not IsNothing(lQtyDeterm) Then
                lNodes = Nothing
                lNodes = AQtyCalulation.SelectNodes("./P3B:VarFormula", ANSManager)
                For Each lNode In lNodes
                    lQtyDeterm.AddVariableFormulaToQtyDeterm(lNode.InnerText)
                Next

                lNodes = AQtyCalulation.SelectNodes("./P3B:ValFormula", ANSManager)
                For Each lNode In lNodes
                    lQtyDeterm.AddValueFormulaToQtyDeterm(lNode.InnerText)
                Next
            End If

        Catch ex As Exception
            lResult = False
        End Try

        Return lResult
    End Function


    ''' <summary>
    ''' Looks in the drawing map first; on a miss it finds the P3B:Drawing with that DrawingID,
    ''' takes the file name of its DrawingPath and asks the owner for the "Building Model"
    ''' application model with that location. Fallback results are not added to the map, so each
    ''' miss repeats the search; Nothing comes back when neither finds a match. ANSManager must bind
    ''' the P3B prefix.
    ''' </summary>
    Private Function GetDrawingCacheItem(ByVal AXMLDocument As XmlDocument, ByVal ANSManager As XmlNamespaceManager, ByVal AValue As String) As clsDrawingMapCacheItem
        Dim lResult As clsDrawingMapCacheItem = Nothing
        Dim lNode As XmlNode
        Dim lDrawingPath As String
        Dim lModel As bp_DinSpec91350.bp_DINSPec91350_MultiModel.ApplicationModel_Type
        Dim lDrawing As clsDrawingMapCacheItem

        lDrawing = CType(DrawingMapCache.Item(AValue), clsDrawingMapCacheItem)

        If Not IsNothing(lDrawing) Then
            lResult = lDrawing
        Else
            lNode = AXMLDocument.SelectSingleNode("//P3B:Drawing[P3B:DrawingID = '" & AValue & "']", ANSManager)
            If Not IsNothing(lNode) Then
                lDrawingPath = lNode.SelectSingleNode("./P3B:DrawingPath", ANSManager).InnerText
                lDrawingPath = System.IO.Path.GetFileName(lDrawingPath)

                lModel = _Owner.GetApplModel("Building Model", lDrawingPath)
                If Not IsNothing(lModel) Then
                    lResult = New clsDrawingMapCacheItem With {.ID = lModel.id, .location = lDrawingPath}
                End If
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Writes each linked building model into BuildingModelPath and records one drawing builder per
    ''' model in ACache, keyed by building model id. Any exception, including ACache.Add on an id
    ''' seen twice, ends the loop and returns False; files already written stay in place.
    ''' </summary>
    Private Function SaveBuildingModels(ByVal AApplModelId As String, ByVal ALinkedModels As bp_DINSPEC91350_MultiModel.LinkModel_Type(), AProjectName As String, ByVal ACache As Hashtable) As Boolean
        Dim lDrawing As clsP3BDrawingBuilder
        Dim lBuildingModelID As String
        Dim lFormatType As String
        Dim lLocation As String
        Dim lResult As Boolean = True
        Dim lDrawingId As Integer = 0
        Dim lStream As Stream
        Dim lPath As String


        Try
            For Each lLinkedModel As bp_DinSpec91350.bp_DINSPec91350_MultiModel.LinkModel_Type In ALinkedModels
                ' Counted for every linked model, including skipped ones, so ids can have gaps:
                ' with three links whose second has no linked model, the drawings get ids 1 and 3.
                lDrawingId += 1
                lBuildingModelID = lLinkedModel.GetLinkedApplModelId(AApplModelId)
                If Not String.IsNullOrEmpty(lBuildingModelID) Then
                    Dim lApplModel As bp_DinSpec91350.bp_DINSPec91350_MultiModel.ApplicationModel_Type = _Owner.MultiModel.GetApplicationModel(lBuildingModelID)
                    If Not IsNothing(lApplModel) Then
                        lFormatType = lApplModel.GetModelDataFormatType
                        ' The stored location is unescaped before it is used as zip entry name and
                        ' file-name part.
                        lLocation = System.Uri.UnescapeDataString(_Owner.MultiModel.GetApplicationModel(lBuildingModelID).GetDataResourceLocation)
                        If Not String.IsNullOrEmpty(lLocation) Then
                            ' save model 
                            lPath = Path.Combine(_Owner.BuildingModelPath, AProjectName & "_" & lLocation)
                            ' A location that resolves outside BuildingModelPath, for example one
                            ' containing "..", is skipped with no file and no drawing entry.
                            If Not IsInsideFolder(_Owner.BuildingModelPath, lPath) Then Continue For

                            ' The file is created or truncated before the zip stream is fetched,
                            ' so a location missing from the zip leaves an empty file and no cache
                            ' entry.
                            Using lFile As New FileStream(lPath, FileMode.Create, FileAccess.Write)
                                lStream = _Owner.GetStreamFromZipFile(lLocation)
                                If Not IsNothing(lStream) Then
                                    lStream.CopyTo(lFile)
                                    lStream.Close()

                                    lDrawing = New clsP3BDrawingBuilder With {.BoQModelID = AApplModelId _
                                                                        , .BuildingModelID = lBuildingModelID _
                                                                        , .P3BDrawing = lPath _
                                                                        , .P3BDrawingID = lDrawingId _
                                                                        , .FormatType = lFormatType _
                                                                        , .LinkModelLocation = lLinkedModel.location}
                                    ACache.Add(lBuildingModelID, lDrawing)
                                End If
                            End Using
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            lResult = False
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Both paths are made absolute, which resolves ".." segments, and the base gets a trailing
    ''' separator so a sibling folder sharing the prefix fails: with base C:\m, C:\m\a passes but
    ''' C:\m2\a does not. Case is ignored; an empty base means the current directory.
    ''' </summary>
    Private Function IsInsideFolder(ByVal ABasePath As String, ByVal APath As String) As Boolean
        Dim lBase As String = If(String.IsNullOrEmpty(ABasePath), Directory.GetCurrentDirectory, ABasePath)
        lBase = Path.GetFullPath(lBase)
        If Not lBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then lBase &= Path.DirectorySeparatorChar
        Return Path.GetFullPath(APath).StartsWith(lBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The P3B namespace declaration is only added when there is at least one drawing. The
    ''' insertion point is the BoQInfo under Award/BoQ and is passed on even when Nothing. Hashtable
    ''' enumeration order is unspecified, so the written drawings need not follow their P3BDrawingID
    ''' order.
    ''' </summary>
    Private Function InsertP3BDrawing(ByVal AXmlDocument As Xml.XmlDocument, ByVal AP3BDrawings As Hashtable) As Boolean
        Dim lPos As XmlNode
        Dim lNSmgr As XmlNamespaceManager
        Dim lResult As Boolean = True

        Try

            lNSmgr = GetDefaultXmlNamespaceManager(AXmlDocument, "x")
            lPos = AXmlDocument.SelectSingleNode("//x:Award/x:BoQ/x:BoQInfo", lNSmgr)

            If AP3BDrawings.Count > 0 Then
                AXmlDocument.DocumentElement.SetAttribute("xmlns:P3B", "P3B")
                For Each lEntry As Object In AP3BDrawings
                    ' Enumerating a Hashtable yields DictionaryEntry values; lEntry is Object, so
                    ' .Value is resolved late-bound.
                    CType(lEntry.Value, clsP3BDrawingBuilder).AddAsP3BDrawing(AXmlDocument, lPos)
                Next
            End If

        Catch ex As Exception
            lResult = False
        End Try

        Return lResult
    End Function

    ''' <summary>
    ''' Acts only when GAEBInfo/Version is exactly "3.1": it then sets the version and its date and
    ''' adds empty Street and City elements around each Address's PCode. A second run changes
    ''' nothing because the version is no longer "3.1".
    ''' </summary>
    Private Sub MakeGXML32Conform(ByVal AXMLDocument As XmlDocument)
        Dim lNSmgr As XmlNamespaceManager
        Dim lNode As XmlNode
        Dim lAddresses As XmlNodeList
        Dim lZipCode As XmlNode
        Dim lNewItem As XmlElement

        If Not IsNothing(AXMLDocument) Then
            lNSmgr = GetDefaultXmlNamespaceManager(AXMLDocument, "x")
            lNode = Nothing

            lNode = AXMLDocument.SelectSingleNode("//x:GAEBInfo/x:Version", lNSmgr)
            If Not IsNothing(lNode) AndAlso lNode.InnerText = "3.1" Then
                lNode.InnerText = "3.2"

                lNode = AXMLDocument.SelectSingleNode("//x:GAEBInfo/x:VersDate", lNSmgr)
                If Not IsNothing(lNode) Then lNode.InnerText = "2013-10"

                lAddresses = AXMLDocument.SelectNodes("//x:Address", lNSmgr)
                If Not IsNothing(lAddresses) Then
                    For Each lAddress As XmlNode In lAddresses
                        lZipCode = lAddress.SelectSingleNode("./x:PCode", lNSmgr)

                        lNewItem = Nothing
                        lNewItem = AXMLDocument.CreateElement("Street", AXMLDocument.DocumentElement.NamespaceURI)
                        lNewItem.Attributes.RemoveAll()
                        ' With no PCode, lZipCode is Nothing: InsertBefore then appends Street as
                        ' last child and InsertAfter puts City first.
                        lAddress.InsertBefore(lNewItem, lZipCode)

                        lNewItem = AXMLDocument.CreateElement("City", AXMLDocument.DocumentElement.NamespaceURI)
                        lAddress.InsertAfter(lNewItem, lZipCode)

                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Points every drawing path of a P3B document at an existing file: each DrawingPath that does
    ''' not exist is replaced by a copy extracted from the owner's zip into BuildingModelPath under
    ''' the same file name. AIsLocal turns False once any path was missing, even if extraction
    ''' failed; only then is the stream truncated and rewritten, and its position is left at the
    ''' end.
    ''' </summary>
    Public Function MakeLocalP3BGXMLVersion(ByVal AStream As Stream, ByRef AIsLocal As Boolean) As Boolean
        Dim lResult As Boolean = True
        Dim lXMLDocument As XmlDocument
        Dim lNamespaceManager As XmlNamespaceManager
        Dim lNodes As xml.XmlNodeList
        Dim lFullPath As String
        Dim lLocalPath As String
        Dim lStream As Stream

        AIsLocal = True
        If IsP3BGXMLVersion(AStream) Then
            lXMLDocument = New XmlDocument
            lXMLDocument.Load(AStream)

            lNamespaceManager = New XmlNamespaceManager(lXMLDocument.NameTable)
            lNamespaceManager.AddNamespace("P3B", "P3B")

            lNodes = lXMLDocument.SelectNodes("//P3B:Drawing/P3B:DrawingPath", lNamespaceManager)

            If Not IsNothing(lNodes) Then
                For Each lNode As XmlNode In lNodes
                    If Not File.Exists(lNode.InnerText) Then
                        AIsLocal = False
                        lFullPath = lNode.InnerText
                        ' GetFileName drops any directory part, so the target sits directly in
                        ' BuildingModelPath; a path ending in a separator gives an empty name and
                        ' is skipped.
                        lLocalPath = Path.GetFileName(lFullPath)
                        If Not String.IsNullOrEmpty(lLocalPath) Then
                            Dim lTargetPath As String = Path.Combine(_Owner.BuildingModelPath, lLocalPath)
                            Using lFile As New FileStream(lTargetPath, FileMode.Create, FileAccess.Write)
                                lStream = _Owner.GetStreamFromZipFile(lLocalPath)
                                If Not IsNothing(lStream) Then
                                    lStream.CopyTo(lFile)
                                    lStream.Close()

                                    ' The node is only repointed when the zip supplied the file;
                                    ' otherwise it keeps its old path while an empty target file
                                    ' remains.
                                    lNode.InnerText = lTargetPath
                                End If
                            End Using
                        End If
                    End If
                Next
            End If
            If Not AIsLocal Then
                AStream.SetLength(0)
                lXMLDocument.Save(AStream)
            End If
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' Returns the Item's QtyDeterm, or creates one after Description with a Qty child copied from
    ''' the Item's Qty. Without a Description, InsertAfter with Nothing makes it the first child; an
    ''' Item without Qty throws, and the caller's Catch turns that into False.
    ''' </summary>
    Private Function GetQtyDetermNode(ByVal AXMLDocument As XmlDocument, ByVal AItem As XmlNode) As Xml.XmlNode
        Dim lNSmgr As XmlNamespaceManager
        Dim lResult As XmlNode

        lNSmgr = GetDefaultXmlNamespaceManager(AXMLDocument, "x")
        lResult = AItem.SelectSingleNode("./x:QtyDeterm", lNSmgr)
        If IsNothing(lResult) Then
            lResult = AXMLDocument.CreateElement("QtyDeterm", AXMLDocument.DocumentElement.NamespaceURI)
            lResult.Attributes.RemoveAll()
            AItem.InsertAfter(lResult, AItem.SelectSingleNode("./x:Description", lNSmgr))

            Dim lQtyNode As XmlNode
            lQtyNode = AXMLDocument.CreateElement("Qty", AXMLDocument.DocumentElement.NamespaceURI)
            lQtyNode.Attributes.RemoveAll()
            lQtyNode.InnerText = AItem.SelectSingleNode("./x:Qty", lNSmgr).InnerText

            ' InsertBefore with Nothing appends, so Qty becomes the only child of the new node.
            lResult.InsertBefore(lQtyNode, Nothing)
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' One item cache serves all drawings. Each drawing's link model is looked up in the owner's
    ''' LinkModels by the location of its multi-model link; a drawing without one is skipped, and
    ''' every link of the others is inserted through a builder that knows the drawing.
    ''' </summary>
    Private Function InsertP3BLinkInfos(ByVal AXmlDocument As Xml.XmlDocument, ByVal AP3BDrawings As Hashtable) As Boolean
        Dim lResult As Boolean = True
        Dim lP3BLinkInfoBuilder As clsP3BLinkInfoBuilder
        Dim lLinkModel As bp_DinSpec91350.bp_DINSPEC91350_LinkModel.LinkModel_Type
        Dim lNSmgr As XmlNamespaceManager
        Dim lItemCache As Hashtable
        Try
            lNSmgr = GetDefaultXmlNamespaceManager(AXmlDocument, "x")
            lItemCache = GetItemCache(AXmlDocument)
            For Each lEntry As Object In AP3BDrawings
                Dim lDrawing As clsP3BDrawingBuilder = CType(lEntry.Value, clsP3BDrawingBuilder)
                lLinkModel = CType(_Owner.LinkModels.Item(lDrawing.LinkModelLocation), bp_DinSpec91350.bp_DINSPEC91350_LinkModel.LinkModel_Type)
                If Not IsNothing(lLinkModel) Then
                    lP3BLinkInfoBuilder = New clsP3BLinkInfoBuilder With {.XMLDocument = AXmlDocument, .Owner = _Owner, .NsMgr = lNSmgr, .ItemCache = lItemCache, .DrawingInfo = lDrawing}
                    For Each lLink As bp_DinSpec91350.bp_DINSPEC91350_LinkModel.Link_Type In lLinkModel.Link
                        lP3BLinkInfoBuilder.InsertP3BLink(lLink)
                    Next
                End If
            Next
        Catch ex As Exception
            lResult = False
        End Try

        Return lResult
    End Function

    Private Function GetItemCache(ByVal AXmlDocument As Xml.XmlDocument) As Hashtable
        ' Returned as a Hashtable, so clsItemCache derives from it; it is built over the document
        ' being extended.
        Return New clsItemCache With {.XmlDocument = AXmlDocument}
    End Function

    ''' <summary>
    ''' Joins NamePrj and BoQInfo/Name with "_": "P" and "L" give "P_L", only "L" gives "L", neither
    ''' gives an empty string.
    ''' </summary>
    Private Function GetBoQName(ByVal AXmlDocument As Xml.XmlDocument) As String
        Dim lResult As String = String.Empty
        Dim lName As String
        Dim lNode As Xml.XmlNode
        Dim lNSmgr As Xml.XmlNamespaceManager

        If Not IsNothing(AXmlDocument) Then
            lNSmgr = GetDefaultXmlNamespaceManager(AXmlDocument, "x")
            lNode = AXmlDocument.SelectSingleNode("//x:PrjInfo/x:NamePrj", lNSmgr)
            If Not IsNothing(lNode) Then
                lResult = lNode.InnerText
            End If

            lNode = AXmlDocument.SelectSingleNode("//x:BoQInfo/x:Name", lNSmgr)
            If Not IsNothing(lNode) Then
                lName = lNode.InnerText
                If Not String.IsNullOrEmpty(lResult) Then lResult &= "_"
                lResult &= lName
            End If

        End If

        Return lResult
    End Function

#End Region 'private methods

End Class
