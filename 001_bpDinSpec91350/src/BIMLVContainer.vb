' Keeps a BIM-LV container: a zip archive holding "MultiModel.xml", one XML entry per link model,
' and the packed bill-of-quantities (GAEB XML) and building-model files. The in-memory MultiModel
' lists application models, their data resources and their link models, and the LinkModels table
' holds the deserialized link-model documents, keyed by entry name. Callers first create or open a
' container, which clears earlier state, then add files and links, and finally save, which writes
' both XML parts and closes the archive. Extraction reads entries back into temporary files, and
' GAEB files are converted through the P3B converter on the way in and on the way out.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports C1.C1Zip
Imports bp_DinSpec91350.bp_DINSPec91350_MultiModel
Imports bp_DinSpec91350.bp_DINSPEC91350_LinkModel

''' <summary>
''' Exposes the class to COM under the three GUID constants declared below.
''' </summary>
<Microsoft.VisualBasic.ComClass(BIMLVContainer.ClassId, BIMLVContainer.InterfaceId, BIMLVContainer.EventsId)> _
Public Class BIMLVContainer
    Implements IDisposable

#Region " IDisposable Support "
    ' Dies wird von Visual Basic hinzugefügt, um die Dispose-Methode bereitzustellen.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Closes the zip archive and drops references, only on the first call.
        If Not _Disposed Then
            Clear()
            _P3BConverter = Nothing
        End If
        _Disposed = True
    End Sub
    Protected _Disposed As Boolean = False
    ''' <summary>
    ''' Created on first use and bound to this container, so every conversion in one session shares
    ''' one converter until it is dropped by Dispose or CloseMMC.
    ''' </summary>
    Private ReadOnly Property P3BConverter As clsP3BConverter
        Get
            If IsNothing(_P3BConverter) Then _P3BConverter = New clsP3BConverter(Me)
            Return _P3BConverter
        End Get
    End Property
#End Region
    ''' <summary>
    ''' COM creation needs a public parameterless constructor; all state is built lazily by the
    ''' properties below.
    ''' </summary>
    Public Sub New()
    End Sub

#Region " IDisposable Support "
    ' Visual Basic fügt hier diese Sub ein, um das Dispose-Muster zu korrekt zu implementieren.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Bereinigungscode nicht ändern. Bereinigungscode in Dispose(ByVal disposing As Boolean) einfügen.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Declaration"
    ''' <summary>
    ''' COM identifiers for the class, its interface and its events, referenced by the ComClass
    ''' attribute.
    ''' </summary>
    Public Const ClassId As String = "f45670d3-3ab8-4388-b880-ce033c6f0769"
    Public Const InterfaceId As String = "c07ff466-cfc7-4182-9eb4-8a015169e497"
    Public Const EventsId As String = "893166f1-407d-4eb8-af75-5dd959074231"

    ''' <summary>
    ''' Literal values written into modelType and formatType and matched again when the container is
    ''' read, so changing them breaks reading of existing containers.
    ''' </summary>
    Private Const CS_ModelType_BOQ As String = "Bill of Quantities"
    Private Const CS_ModelType_CAD As String = "Building Model"
    Private Const CS_FormatType_GXML As String = "GAEB-DA-XML"
    Private Const CS_FormatType_IFC As String = "IFC"
    Private Const CS_FormatType_REVIT As String = "Revit"

    Property PrjName As String
    Private _MultiModel As MultiModel_Type
    ''' <summary>
    ''' Link-model documents keyed by their zip entry name, which is the location stored in the
    ''' matching MultiModel link model.
    ''' </summary>
    Private _LinkModels As Hashtable
    Private _P3BConverter As clsP3BConverter
    Private _ZipFile As C1ZipFile
    Private _BuildingModelPath As String
    ''' <summary>
    ''' Built on first access with a fresh GUID as uuid, so callers that add models without creating
    ''' or opening a container still get a model to fill.
    ''' </summary>
    Friend ReadOnly Property MultiModel As MultiModel_Type
        Get
            If IsNothing(_MultiModel) Then
                _MultiModel = New MultiModel_Type
                _MultiModel.uuid = Guid.NewGuid.ToString
                _MultiModel.mmDomain = "http://www.DINSPEC91350.de/BIM-LV-Container"
            End If
            Return _MultiModel
        End Get
    End Property
    ''' <summary>
    ''' Target folder last given to one of the GAEB extraction calls; it is only set here, never
    ''' cleared by Clear.
    ''' </summary>
    Friend ReadOnly Property BuildingModelPath As String
        Get
            Return _BuildingModelPath
        End Get
    End Property

    Friend ReadOnly Property LinkModels As Hashtable
        Get
            If IsNothing(_LinkModels) Then
                _LinkModels = New Hashtable
            End If
            Return _LinkModels
        End Get
    End Property

    Private Property ZipFile() As C1ZipFile
        Get
            Return _ZipFile
        End Get
        Set(value As C1ZipFile)
            _ZipFile = value
        End Set
    End Property
#End Region

#Region "API of BIMLVContainer"
    Public Sub CreateMMC(AFileName As String)
        ' Clear runs first so that models and links from an earlier container are not carried into
        ' the new archive.
        Clear()
        ZipFile = New C1ZipFile(AFileName, True)
    End Sub

    ''' <summary>
    ''' Returns False when the path is missing and the file dialog is cancelled, or when the archive
    ''' has no readable "MultiModel.xml".
    ''' </summary>
    Public Function OpenMMC(AFileName As String) As Boolean
        Clear()
        Dim LSuccess As Boolean = (Not String.IsNullOrEmpty(AFileName) AndAlso File.Exists(AFileName))
        If Not LSuccess Then
            Dim LForm As New OpenFileDialog
            LForm.DefaultExt = "mmc"
            LForm.Filter = "BIM-LV Container (*.mmc)|*.mmc"
            LSuccess = (LForm.ShowDialog = DialogResult.OK)
            If LSuccess Then
                AFileName = LForm.FileName
                ' PrjName is only set when the file comes from the dialog; a path passed in
                ' directly leaves it unchanged.
                PrjName = IO.Path.GetFileNameWithoutExtension(AFileName)
            End If
        End If
        If LSuccess Then
            ZipFile = OpenZipFile(AFileName)
            LSuccess = DoLoadFromZipFile(ZipFile)
        End If
        Return LSuccess
    End Function

    ''' <summary>
    ''' Always returns True; when no archive is open nothing is cleared, so a model built without an
    ''' archive stays in memory.
    ''' </summary>
    Public Function CloseMMC() As Boolean
        If Not IsNothing(ZipFile) Then
            Clear()
            _P3BConverter = Nothing
        End If
        Return True
    End Function


    Public Function AddGaebXMLFileAsApplModelToMMC(AFilename As String, ALinkedElement As String, ALinkedElementIdType As String) As Boolean
        ' Vor dem "Laden" der gegebenen Datei wird sie mit Hilfe eines ggf. vorhandenen P3B-Converters in eine Multimodel-Version konvertiert

        Return DoAddGaebXMLFileAsApplModelToMM(AFilename, ALinkedElement, ALinkedElementIdType)
    End Function

    ''' <summary>
    ''' Without a name the archive opened earlier is rewritten; with a name a new file is created
    ''' (replacing an existing one) and receives all entries.
    ''' </summary>
    Public Sub SaveMMC(Optional AFileName As String = "")

        If String.IsNullOrEmpty(AFileName) Then
            SaveAsStream(Nothing)
        Else
            Using LOFile As FileStream = New FileStream(AFileName, FileMode.Create, FileAccess.Write)
                ' SaveAsStream closes the archive, which closes this stream too; the Using block
                ' then only disposes it again.
                SaveAsStream(LOFile)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only the first GAEB model whose unescaped resource name equals AResourceName is extracted,
    ''' converted to the P3B form and moved to ATargetPath under that name.
    ''' </summary>
    Public Function GetGaebXMLFileFromMMC(AResourceName As String, ATargetPath As String) As Boolean
        Dim LOK As Boolean = False

        _BuildingModelPath = ATargetPath

        If Not IsNothing(_MultiModel) Then
            For Each LItem As ApplicationModel_Type In _MultiModel.ApplicationModels

                If IsApplModelGaebXMLFile(LItem) Then
                    If String.Compare(GetDataResourceLocation(LItem), AResourceName) = 0 Then
                        Dim LTargetFile As String = IO.Path.Combine(ATargetPath, AResourceName)
                        ' A resource name such as "..\x.xml" would resolve outside the target
                        ' folder, so the search stops and False is returned.
                        If Not IsPathInsideFolder(ATargetPath, LTargetFile) Then Exit For
                        Dim LPath As String = Nothing
                        Dim LIsLocal As Boolean = False
                        If GetGaebXMLFileAsP3BFile(LItem, LPath, LIsLocal) Then
                            If File.Exists(LTargetFile) Then File.Delete(LTargetFile)
                            ' Any existing target is deleted first so the converted temporary file
                            ' can be moved into its place.
                            Rename(LPath, LTargetFile)
                            LOK = True
                            Exit For
                        End If
                    End If
                End If
            Next
        End If

        Return LOK
    End Function

    ''' <summary>
    ''' Each line has the form "&lt;temp file&gt;|1|&lt;flag&gt;", where the flag is -1 when the
    ''' converter reported a local P3B version and 0 otherwise; AFilesArray is left untouched when
    ''' no file was produced.
    ''' </summary>
    Public Function GetGaebXMLFilesFromMMC(ByRef AFilesArray() As String, ABuildingModelPath As String) As Boolean
        Dim LOK As Boolean = False
        _BuildingModelPath = ABuildingModelPath
        If Not IsNothing(_MultiModel) Then
            Dim LPathList As New List(Of String)
            For Each LItem As ApplicationModel_Type In _MultiModel.ApplicationModels
                If IsApplModelGaebXMLFile(LItem) Then
                    Dim LBoQFile As String = Nothing
                    Dim LIsLocal As Boolean = False
                    If GetGaebXMLFileAsP3BFile(LItem, LBoQFile, LIsLocal) Then
                        LPathList.Add(String.Format("{0}|{1}|{2}", LBoQFile, 1, If(LIsLocal, -1, 0)))
                    End If
                End If
            Next
            LOK = LPathList.Count > 0
            If LOK Then
                AFilesArray = LPathList.ToArray
            End If
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' Writes the list from GetGaebXMLFilesFromMMC into a new text file in the temp folder and
    ''' returns its path, or an empty string when no GAEB file could be produced.
    ''' </summary>
    Public Function GetP3BImportFile(ABuildingModelPath As String) As String
        Dim LPathArray() As String = Nothing
        Dim LImportFilePath As String = String.Empty
        If GetGaebXMLFilesFromMMC(LPathArray, ABuildingModelPath) Then
            Dim LTempPath As String = IO.Path.GetTempPath
            Dim LNow As Date = Now

            ' Day, month, year and time parts are not zero-padded, and the name only varies by the
            ' second, so two calls within one second write the same file.
            Dim LFileName As String = String.Format("P3B_[{0}.{1}.{2} {3}_{4}_{5}].txt",
                                                    LNow.Day, LNow.Month, LNow.Year,
                                                    LNow.Hour, LNow.Minute, LNow.Second)

            LImportFilePath = String.Format("{0}{1}", LTempPath, LFileName)

            If Not IsNothing(LPathArray) Then
                Dim LOFile As New StreamWriter(LImportFilePath, False)

                For Each LFileEntry As String In LPathArray
                    LOFile.WriteLine(LFileEntry)
                Next

                LOFile.Close()

            End If
        End If
        Return LImportFilePath
    End Function

    ''' <summary>
    ''' Unlike GetGaebXMLFilesFromMMC, entries are copied to the temp folder as stored, without P3B
    ''' conversion.
    ''' </summary>
    Public Function GetApplicationModel_BoQFiles(ByRef AFilesArray() As String) As Boolean
        Dim LOK As Boolean = False
        If Not IsNothing(_MultiModel) Then
            Dim LPathList As New List(Of String)
            For Each LItem As ApplicationModel_Type In _MultiModel.ApplicationModels
                If IsApplModelGaebXMLFile(LItem) Then
                    Dim LBoQFile As String = Nothing
                    If GetFileFromItem(LItem, LBoQFile) Then
                        LPathList.Add(LBoQFile)
                    End If
                End If
            Next
            LOK = LPathList.Count > 0
            If LOK Then
                AFilesArray = LPathList.ToArray
            End If
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' Collects building models whose format is IFC or Revit, copied unchanged to the temp folder.
    ''' </summary>
    Public Function GetApplicationModel_BuildingModelFiles(ByRef AFilesArray() As String) As Boolean
        Dim LOK As Boolean = False
        If Not IsNothing(_MultiModel) Then
            Dim LPathList As New List(Of String)
            For Each LItem As ApplicationModel_Type In _MultiModel.ApplicationModels
                If IsApplModelBuildingFile(LItem) Then
                    Dim LBuildingModelFile As String = Nothing
                    If GetFileFromItem(LItem, LBuildingModelFile) Then
                        LPathList.Add(LBuildingModelFile)
                    End If
                End If
            Next
            LOK = LPathList.Count > 0
            If LOK Then
                AFilesArray = LPathList.ToArray
            End If
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' Finds the BoQ model whose resource is AFile, then returns the resource names of every other
    ''' model named in a link model that contains it.
    ''' </summary>
    Public Function GetLinkedFiles(AFile As String, ByRef AFilesArray() As String) As Boolean
        Dim LOK As Boolean = False
        If Not IsNothing(_MultiModel) Then
            Dim LFileList As New List(Of String)

            Dim LBoQApplModel As ApplicationModel_Type = GetApplModel(CS_ModelType_BOQ, AFile)
            If Not IsNothing(LBoQApplModel) Then
                Dim LLinkModels() As bp_DINSPec91350_MultiModel.LinkModel_Type = GetLinkedModels(LBoQApplModel.id)
                If Not IsNothing(LLinkModels) Then
                    For Each LLModel As bp_DINSPec91350_MultiModel.LinkModel_Type In LLinkModels
                        For Each LLinkedModelId As String In LLModel.LinkedModel '--> Alle linked Entries zum ApplModel

                            ' The BoQ model is itself listed in each of its link models and is
                            ' skipped; a model reached through several link models is listed once
                            ' per link.
                            If Not LLinkedModelId = LBoQApplModel.id Then
                                Dim LLinkedApplModels = From LItm As ApplicationModel_Type In MultiModel.ApplicationModels
                                                        Where LItm.id = LLinkedModelId
                                For Each LAppModel As ApplicationModel_Type In LLinkedApplModels
                                    LFileList.Add(LAppModel.GetDataResourceLocation)
                                Next

                            End If
                        Next
                    Next
                End If
            End If

            LOK = LFileList.Count > 0
            If LOK Then
                AFilesArray = LFileList.ToArray
            End If

        End If

        Return LOK
    End Function

    ''' <summary>
    ''' Succeeds only when the model found for AFilename has exactly one ModelData entry; otherwise
    ''' AModelData keeps its value.
    ''' </summary>
    Public Function GetModelData(AFilename As String, ByRef AModelData As ModelData_Type) As Boolean
        Dim LOK As Boolean = False
        If Not IsNothing(_MultiModel) Then
            Dim LApplModel As ApplicationModel_Type = GetApplModel(AFilename)
            If Not IsNothing(LApplModel) Then
                If LApplModel.ModelData.Count = 1 Then
                    AModelData = LApplModel.ModelData(0)
                    LOK = True
                End If
            End If
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' Reads the file directly from disk, independent of any open container.
    ''' </summary>
    Public Function GetBoQInfo(AFileName As String, ByRef ABoQInfo As clsBoQInfo) As Boolean
        Dim LBoqInfo As New clsBoQInfo
        Dim LOK As Boolean = LBoqInfo.LoadFromFile(AFileName)
        If LOK Then
            ABoQInfo = LBoqInfo
        End If
        Return LOK
    End Function

#End Region

#Region "Private"
    ''' <summary>
    ''' Closing the archive releases its file; the references are dropped so that later lazy access
    ''' builds fresh, empty objects.
    ''' </summary>
    Private Sub Clear()
        _MultiModel = Nothing
        _LinkModels = Nothing

        If Not IsNothing(_ZipFile) Then
            _ZipFile.Close()
        End If
        _ZipFile = Nothing
    End Sub

    ''' <summary>
    ''' Records a BoQ application model with one GAEB XML data resource and four meta entries, then
    ''' packs the file only when it is a P3B GAEB version.
    ''' </summary>
    Private Function DoAddGaebXMLFileAsApplModelToMM(AFilename As String, ALinkedElement As String, ALinkedElementIdType As String) As Boolean

#Region "Add AppModel and ModelData"
        Dim LAppModel As ApplicationModel_Type = Nothing
        If Not IsNothing(MultiModel) Then
            LAppModel = MultiModel.AddApplicationModel
        End If
        LAppModel.modelType = CS_ModelType_BOQ
        Dim LModelData As ModelData_Type = LAppModel.AddModelData
        LModelData.formatType = CS_FormatType_GXML
        ' The format version is read from the GAEB file itself.
        LModelData.formatVersion = (New clsGXMLFile).GetGXMLVersion(AFilename)

        Dim LMeta As bp_DINSPec91350_MultiModel.Meta_Type = LModelData.AddMeta
        LMeta.key = "DP"
        ' Takes two characters from the extension starting at its third character, e.g. ".X83"
        ' gives "83".
        LMeta.value = Mid(IO.Path.GetExtension(AFilename), 3, 2)
        LMeta = LModelData.AddMeta
        LMeta.key = "fileFormat"
        LMeta.value = IO.Path.GetExtension(AFilename)

        LMeta = LModelData.AddMeta
        LMeta.key = "linkedElement"
        LMeta.value = ALinkedElement
        LMeta = LModelData.AddMeta
        LMeta.key = "linkedElementIdType"
        LMeta.value = ALinkedElementIdType

        ' Only the file name is stored, and GetDataResourceLocation and GetApplModel later match
        ' entries by this name.
        LModelData.AddDataResource.location = IO.Path.GetFileName(AFilename) '<-- BoQModel kann mehrere verschiedene GAEB-Dateien beinhalten, somit sind DataResourcen mehrere zulässig!

#End Region

#Region "P3B"

        ' Files that are not a P3B version are only described in the model, not put into the
        ' archive.
        If P3BConverter.IsP3BGXMLVersion(AFilename) Then

            'Vor dem Verpacken in den MMC wird die Datei in eine Multimodelversion konvertiert
            Dim LStream As Stream = New MemoryStream
            ' The converter writes a multimodel version of the file into LStream, and that stream,
            ' not the original file, becomes the archive entry.
            If P3BConverter.ConvertToMultiModel(AFilename, LAppModel, LStream) Then
                AddToZipFile(ZipFile, LStream, IO.Path.GetFileName(AFilename))
            End If
        End If

#End Region


        ' MultiModel never returns Nothing, so this is True whenever no exception was raised.
        Return Not IsNothing(LAppModel)
    End Function

    Private Sub SaveAsStream(AStream As Stream)

        ' With a target stream, a new archive is built on that stream, the current archive's
        ' entries are copied into it and the current archive is closed. Without one, the archive
        ' opened earlier is written to, and it must then exist.
        If Not IsNothing(AStream) Then
            Dim LNewZipFile As New C1ZipFile(AStream, True)
            If Not IsNothing(_ZipFile) Then
                For Each LEntry As C1ZipEntry In _ZipFile.Entries
                    Using LEntryStream As Stream = LEntry.OpenReader
                        AddToZipFile(LNewZipFile, LEntryStream, LEntry.FileName)
                    End Using
                Next
                ' The old archive is closed only after every entry has been copied out of it.
                _ZipFile.Close()
                _ZipFile = Nothing
            End If
            ZipFile = LNewZipFile
        End If

#Region "Write ModelData"
        ' One memory stream is reused for all XML parts; it is truncated and rewound before each
        ' write so no bytes from an earlier part remain.
        Dim LStream As Stream = New MemoryStream
        XMLSerialize(MultiModel, LStream)
        LStream.Position = 0
        AddToZipFile(ZipFile, LStream, "MultiModel.xml")
#End Region

#Region "Write LinkModels"
        ' Each link-model document becomes an entry named by its key, matching the location that
        ' DoLoadFromZipFile reads back.
        Dim Enumerator As IDictionaryEnumerator = LinkModels.GetEnumerator
        While Enumerator.MoveNext
            Dim entry As DictionaryEntry = Enumerator.Current
            LStream.SetLength(0)
            XMLSerialize(entry.Value, LStream)
            LStream.Position = 0
            AddToZipFile(ZipFile, LStream, entry.Key)
        End While
#End Region

        _ZipFile.Close() '<-- Stream wird hier geschlossen
        ' After a save no archive is open, so another save without a file name has no archive to
        ' write into.
        _ZipFile = Nothing

    End Sub

    ''' <summary>
    ''' Writes any object as XML to a file that is created or replaced.
    ''' </summary>
    Private Sub XMLSerialize(Obj As Object, FileName As String)
        ' Objekt -> Datei
        Dim Serializer As XmlSerializer = New XmlSerializer(Obj.GetType)
        Using Stream As New FileStream(FileName, FileMode.Create)
            Serializer.Serialize(Stream, Obj)
        End Using
    End Sub

    Private Sub XMLSerialize(Obj As Object, AStream As Stream)
        ' Objekt -> Stream
        Dim Serializer As XmlSerializer = New XmlSerializer(Obj.GetType)
        Serializer.Serialize(AStream, Obj)
    End Sub

    ''' <summary>
    ''' DTD processing is prohibited and no resolver is set, so a document containing a DTD makes
    ''' the reader raise an XmlException instead of loading it.
    ''' </summary>
    Private Function XMLDeSerialize(AStream As Stream, AType As Type) As Object
        ' Stream -> Objekt
        Dim Serializer As XmlSerializer = New XmlSerializer(AType)
        Dim LSettings As New XmlReaderSettings
        LSettings.DtdProcessing = DtdProcessing.Prohibit
        LSettings.XmlResolver = Nothing
        Using LReader As XmlReader = XmlReader.Create(AStream, LSettings)
            Return Serializer.Deserialize(LReader)
        End Using
    End Function

    ''' <summary>
    ''' Matches only link models with exactly two ids, BoQ model first and building model second, as
    ''' AddLinksModelToMM creates them; a location missing from LinkModels yields Nothing.
    ''' </summary>
    Private Function GetLinkModel(ABoqModelId As String, ABuildingModelID As String) As bp_DINSPEC91350_LinkModel.LinkModel_Type
        Dim LLinkModel As bp_DINSPEC91350_LinkModel.LinkModel_Type = Nothing

        For Each LItem As bp_DINSPec91350_MultiModel.LinkModel_Type In MultiModel.LinkModels
            If LItem.LinkedModel.Count = 2 Then
                If LItem.LinkedModel(0) = ABoqModelId And LItem.LinkedModel(1) = ABuildingModelID Then
                    LLinkModel = LinkModels(LItem.location)
                    Exit For
                End If
            End If
        Next
        Return LLinkModel
    End Function

    ' Packt eine Datei (Stream) in einen ZIP-Container.
    ' AStream darf nicht geschlossen werden und sollte irgendwann später auch vom 
    ' Aufrufer mit Dispose entsorgt werden.
    Private Sub AddToZipFile(AZip As C1ZipFile, AStream As Stream, AFilename As String)
        ' ... der Zip-Stream hier muss offen bleiben!!!!
        AZip.Entries.Add(AStream, AFilename)
    End Sub

    ' Liest eine Datei von Platte und packt sie in einen ZIP-Container
    ' Entfernt den FileStream, da er nur als Arbeitskopie benötigt wurde.
    Private Sub AddToZipFile(AZip As C1ZipFile, AFilename As String)

        ' The file stream is disposed right after the add, so the zip library must have read it
        ' within AddToZipFile.
        Using LFStream As New FileStream(AFilename, FileMode.Open, FileAccess.Read)
            AddToZipFile(AZip, LFStream, IO.Path.GetFileName(AFilename))
        End Using

    End Sub

    ''' <summary>
    ''' Unpacks the model's entry into memory, converts it to the P3B form and writes the result to
    ''' a new temporary file whose name is returned in AFilename.
    ''' </summary>
    Private Function GetGaebXMLFileAsP3BFile(AItem As ApplicationModel_Type, ByRef AFilename As String, ByRef AIsLocal As Boolean) As Boolean
        Dim LOK As Boolean = False
        Dim LFilename As String = GetDataResourceLocation(AItem)
        Dim LStream As Stream = GetStreamFromZipFile(ZipFile, LFilename)

        Dim LMemStream As New MemoryStream
        If Not IsNothing(LStream) Then
            LStream.CopyTo(LMemStream)
            LStream.Close()
            LMemStream.Position = 0

            If ConvertToP3B(AItem.id, LMemStream, AIsLocal) Then

                ' GetTempFileName creates an empty ".tmp" file; it is deleted and only its unique
                ' name is kept, with the resource's extension in place of ".tmp".
                AFilename = System.IO.Path.GetTempFileName
                File.Delete(AFilename) '<-- Name ist reserviert, wird aber später wieder als Dateiname genutzt!
                AFilename = Path.ChangeExtension(AFilename, IO.Path.GetExtension(LFilename))

                Using LOFile As FileStream = New FileStream(AFilename, FileMode.Create, FileAccess.Write, FileShare.None)
                    LMemStream.Position = 0
                    LMemStream.CopyTo(LOFile)
                    LOFile.Close()
                    LOK = True
                End Using

            End If
        End If
        LStream = Nothing

        Return LOK
    End Function

    ''' <summary>
    ''' Returns an empty string unless the model has exactly one ModelData with exactly one data
    ''' resource; escapes are decoded, e.g. "My%20Plan.x86" becomes "My Plan.x86".
    ''' </summary>
    Private Function GetDataResourceLocation(AItem As ApplicationModel_Type) As String
        Dim LFilename As String = String.Empty
        If AItem.ModelData.Count = 1 Then
            If AItem.ModelData(0).DataRessource.Count = 1 Then
                LFilename = System.Uri.UnescapeDataString(AItem.ModelData(0).DataRessource(0).location)
            End If
        End If
        Return LFilename
    End Function

    ''' <summary>
    ''' Non-P3B streams are converted and counted as not local; P3B streams are made local by the
    ''' converter, which itself sets AIsLocal.
    ''' </summary>
    Private Function ConvertToP3B(AApplModelID As String, AStream As Stream, ByRef AIsLocal As Boolean) As Boolean
        Dim LOK As Boolean = True
        If Not P3BConverter.IsP3BGXMLVersion(AStream) Then
            LOK = P3BConverter.ConvertToP3B(AApplModelID, AStream)
            AIsLocal = False
        Else
            LOK = P3BConverter.MakeLocalP3BGXMLVersion(AStream, AIsLocal)
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' Returns all link models of the loaded model that name AApplModelId, as an empty array when
    ''' none do.
    ''' </summary>
    Private Function GetLinkedModels(AApplModelId As String) As bp_DINSPec91350_MultiModel.LinkModel_Type()
        Dim LLinkModels As New List(Of bp_DINSPec91350_MultiModel.LinkModel_Type)
        For Each LLinkModel As bp_DINSPec91350_MultiModel.LinkModel_Type In _MultiModel.LinkModels

            If LLinkModel.IsLinkedModel(AApplModelId) Then
                LLinkModels.Add(LLinkModel)
            End If

        Next
        Return LLinkModels.ToArray
    End Function
    ''' <summary>
    ''' Returns Nothing when the entry is missing; otherwise the entry stream is closed after
    ''' deserializing.
    ''' </summary>
    Private Function GetLinkModelFromZip(AName As String) As bp_DINSPEC91350_LinkModel.LinkModel_Type
        Dim LLinkModel As bp_DINSPEC91350_LinkModel.LinkModel_Type = Nothing
        Dim LStream As Stream = GetStreamFromZipFile(ZipFile, AName)
        If Not IsNothing(LStream) Then
            LLinkModel = XMLDeSerialize(LStream, GetType(bp_DINSPEC91350_LinkModel.LinkModel_Type))
            LStream.Close()
        End If
        Return LLinkModel
    End Function

#Region "bim-Level Container Interface"
    ''' <summary>
    ''' Adds a building model with one data resource and packs the file, unless
    ''' ExistsApplicationModel finds an equal model, in which case nothing is packed and LApplModel
    ''' after the check decides the result.
    ''' </summary>
    Friend Function AddCadFileAsApplModelToMMC(AFilename As String, AFormatType As String, AVersion As String, ByRef ARefID As String) As Boolean
        Dim LApplModel As ApplicationModel_Type = Nothing

        Try

            If Not MultiModel.ExistsApplicationModel(CS_ModelType_CAD, IO.Path.GetFileName(AFilename), AFormatType, AVersion, LApplModel) Then
                LApplModel = MultiModel.AddApplicationModel
                LApplModel.modelType = CS_ModelType_CAD
                Dim LModelData As ModelData_Type = LApplModel.AddModelData
                LModelData.formatType = AFormatType
                LModelData.formatVersion = AVersion
                Dim lMeta As bp_DINSPec91350_MultiModel.Meta_Type = LModelData.AddMeta
                lMeta.key = "fileFormat"
                lMeta.value = IO.Path.GetExtension(AFilename)
                LModelData.AddDataResource.location = IO.Path.GetFileName(AFilename)

                'All in all add file to zipfile
                AddToZipFile(ZipFile, AFilename)
            End If
        Catch ex As Exception
            ' A model added for a file that could not be packed is taken out again.
            If Not IsNothing(LApplModel) Then MultiModel.ApplicationModels = MultiModel.ApplicationModels.Where(Function(LItem) LItem IsNot LApplModel).ToArray
            LApplModel = Nothing
        End Try
        Dim LOK As Boolean = Not IsNothing(LApplModel)
        ' On success ARefID receives the model id, which AddLinksModelToMM and AddLinkToLM use to
        ' refer to this model.
        If LOK Then ARefID = LApplModel.id

        Return LOK
    End Function

    ''' <summary>
    ''' The first id is the master: for [A, B, C] two link models are added, with ids {A, B} and {A,
    ''' C}, each with a new empty link-model document under its location.
    ''' </summary>
    Friend Function AddLinksModelToMM(AIdList As List(Of String))
        Dim LLinkModel As bp_DINSPec91350_MultiModel.LinkModel_Type = Nothing

        Try
            Dim MasterId As String = AIdList.First
            For Index As Integer = 1 To AIdList.Count - 1
                LLinkModel = MultiModel.AddLinkModel
                ' The ids are joined and split on commas, so an id containing a comma yields more
                ' than two entries and GetLinkModel will not match it.
                LLinkModel.LinkedModel = Split(AIdList.First & "," & AIdList(Index), ",")

                LinkModels.Add(LLinkModel.location, New bp_DINSPEC91350_LinkModel.LinkModel_Type())
            Next

        Catch ex As Exception
            LLinkModel = Nothing
        End Try

        ' The result counts all link-model documents, including those present before this call.
        Return LinkModels.Count > 0
    End Function

    ''' <summary>
    ''' Returns the first model of the given type whose single data resource, once unescaped, equals
    ''' the given name with a case-sensitive comparison; Nothing when none match.
    ''' </summary>
    Friend Function GetApplModel(AModelType As String, ADataResourceLocation As String) As ApplicationModel_Type
        Dim LApplModel As ApplicationModel_Type = Nothing

        Dim lApplModels = From lItm As ApplicationModel_Type In MultiModel.ApplicationModels
                          Where lItm.modelType = AModelType
        For Each LAppModel As ApplicationModel_Type In lApplModels
            If LAppModel.ModelData.Count = 1 Then
                If LAppModel.ModelData(0).DataRessource.Count = 1 Then
                    If ADataResourceLocation.CompareTo(System.Uri.UnescapeDataString(LAppModel.ModelData(0).DataRessource(0).location)) = 0 Then
                        LApplModel = LAppModel
                        Exit For
                    End If
                End If
            End If
        Next

        Return LApplModel
    End Function

    ''' <summary>
    ''' Same search as the overload above but across all model types, so with two models sharing a
    ''' file name the first in the list wins.
    ''' </summary>
    Friend Function GetApplModel(ADataResourceLocation As String) As ApplicationModel_Type
        Dim LApplModel As ApplicationModel_Type = Nothing
        For Each LAppModel As ApplicationModel_Type In MultiModel.ApplicationModels
            If LAppModel.ModelData.Count = 1 Then
                If LAppModel.ModelData(0).DataRessource.Count = 1 Then
                    If ADataResourceLocation.CompareTo(System.Uri.UnescapeDataString(LAppModel.ModelData(0).DataRessource(0).location)) = 0 Then
                        LApplModel = LAppModel
                        Exit For
                    End If
                End If
            End If
        Next
        Return LApplModel
    End Function

    ''' <summary>
    ''' Adds one link to the link-model document for this BoQ and building model pair; returns False
    ''' when no such pair was created by AddLinksModelToMM.
    ''' </summary>
    Friend Function AddLinkToLM(ABoqModelId As String, AQtySplitId As String, ABuildingModelID As String, AElementKey As String) As Boolean
        Dim LOK As Boolean = False
        Dim LLinkModel As bp_DINSPEC91350_LinkModel.LinkModel_Type = GetLinkModel(ABoqModelId, ABuildingModelID)
        If Not IsNothing(LLinkModel) Then
            Dim LLink As Link_Type = LLinkModel.AddLink
            If Not IsNothing(LLink) Then
                Dim lRelatum As Relatum_Type = Nothing
                ' The first relatum is the BoQ quantity split and the second is the building
                ' element. m carries the owning model id for each.
                lRelatum = LLink.AddRelatum
                If Not IsNothing(lRelatum) Then
                    lRelatum.id = AQtySplitId
                    lRelatum.m = ABoqModelId
                End If
                lRelatum = LLink.AddRelatum
                If Not IsNothing(lRelatum) Then
                    lRelatum.id = AElementKey
                    lRelatum.m = ABuildingModelID
                End If
                LOK = True
            End If
        End If
        Return LOK
    End Function
#End Region

#Region "Zip Pack Unpack"

    ''' <summary>
    ''' Loads "MultiModel.xml" and every link-model entry from the current archive, like
    ''' DoLoadFromZipFile, but fails with an exception when the model lists no link models.
    ''' </summary>
    Private Function DoLoadFromZipPackage() As Boolean
        Dim LOK As Boolean = False

        Dim LStream As Stream = Nothing

        LStream = GetStreamFromZipFile(ZipFile, "MultiModel.xml")
        If Not IsNothing(LStream) Then
            _MultiModel = XMLDeSerialize(LStream, GetType(MultiModel_Type))

            If Not IsNothing(_MultiModel) Then

                'Read link-modelfiles from zip
                For Each LLinkModel As bp_DINSPec91350_MultiModel.LinkModel_Type In _MultiModel.LinkModels
                    LinkModels.Add(LLinkModel.location, GetLinkModelFromZip(LLinkModel.location))
                Next

            End If

            LStream.Close()

            LOK = Not IsNothing(_MultiModel)
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' A GAEB file is a BoQ model with exactly one ModelData whose format is GAEB-DA-XML.
    ''' </summary>
    Private Function IsApplModelGaebXMLFile(AItem As ApplicationModel_Type) As Boolean
        Dim LOK As Boolean = False
        If AItem.modelType = CS_ModelType_BOQ Then
            If AItem.ModelData.Count = 1 Then
                LOK = AItem.ModelData(0).formatType = CS_FormatType_GXML
            End If
        End If
        Return LOK
    End Function

    Private Function IsApplModelBuildingFile(AItem As ApplicationModel_Type) As Boolean
        Dim LOK As Boolean = False
        If AItem.modelType = CS_ModelType_CAD Then
            If AItem.ModelData.Count = 1 Then
                ' Only the IFC and Revit formats count as building files.
                LOK = Array.IndexOf({CS_FormatType_IFC, CS_FormatType_REVIT}, AItem.ModelData(0).formatType) > -1
            End If
        End If
        Return LOK
    End Function

    Private Function OpenZipFile(AFileName As String) As C1ZipFile
        ' The False argument opens an existing archive instead of creating one.
        Return New C1ZipFile(AFileName, False)
    End Function

    Private Function DoLoadFromZipFile(AZipFile As C1ZipFile) As Boolean
        Dim LOK As Boolean = False

        Dim LStream As Stream = Nothing

        LStream = GetStreamFromZipFile(AZipFile, "MultiModel.xml")
        If Not IsNothing(LStream) Then
            ' A link model whose entry is missing is still added to LinkModels, with Nothing as
            ' value.
            _MultiModel = XMLDeSerialize(LStream, GetType(MultiModel_Type))

            If Not IsNothing(_MultiModel) Then

                'Read link-modelfiles from zip
                For Each LLinkModel As bp_DINSPec91350_MultiModel.LinkModel_Type In If(_MultiModel.LinkModels, {})
                    LinkModels.Add(LLinkModel.location, GetLinkModelFromZip(LLinkModel.location))
                Next

            End If

            LStream.Close()

            LOK = Not IsNothing(_MultiModel)
        End If
        Return LOK
    End Function

    ''' <summary>
    ''' Gives callers read access to any archive entry by name; they must close the returned stream.
    ''' </summary>
    Public Function GetStreamFromZipFile(AName As String) As Stream
        Return GetStreamFromZipFile(ZipFile, AName)
    End Function

    ''' <summary>
    ''' Returns Nothing when the name is not an entry; an open archive is needed, since AZipFile is
    ''' used without a check.
    ''' </summary>
    Private Function GetStreamFromZipFile(AZipFile As C1ZipFile, AName As String) As Stream
        Dim LStream As Stream = Nothing

        Dim LIndex As Integer = AZipFile.Entries.IndexOf(AName)
        If LIndex > -1 Then
            LStream = AZipFile.Entries(LIndex).OpenReader
        End If
        Return LStream
    End Function

    Private Function GetFileFromItem(AItem As ApplicationModel_Type, ByRef AFilename As String) As Boolean
        Dim LOK As Boolean = False
        Dim LFilename As String = GetDataResourceLocation(AItem)

        ' GetDataResourceLocation liefert die Quelldatei im ZIP-Container. 
        Dim LStream As Stream = GetStreamFromZipFile(ZipFile, LFilename)

        ' Die Datei wird vor dem Bereitstellen in ein MemoryStream kopiert,
        ' da dies viele Vorteile gegenüber dem Arbeiten mit Streams bietet.
        Dim LMemStream As New MemoryStream

        If Not IsNothing(LStream) Then
            LStream.CopyTo(LMemStream)
            LStream.Close()
            LMemStream.Position = 0

            ' The entry is written to the temp folder under its resource name, replacing any file
            ' of that name.
            Dim LTargetFile As String = IO.Path.Combine(IO.Path.GetTempPath, LFilename)
            If Not IsPathInsideFolder(IO.Path.GetTempPath, LTargetFile) Then
                ' AFilename is left unchanged when the name would leave the temp folder.
                Return False
            End If
            AFilename = LTargetFile
            Using LOFile As FileStream = New FileStream(AFilename, FileMode.Create, FileAccess.Write, FileShare.None)
                LMemStream.Position = 0
                LMemStream.CopyTo(LOFile)
                LOFile.Close()
                LOK = True
            End Using
            LStream = Nothing
        End If

        Return LOK
    End Function

    ''' <summary>
    ''' Both paths are resolved to full form and the base gets a trailing separator, so with base
    ''' "C:\Out", "C:\Out\a.xml" is inside, while "C:\OutX\a.xml", "C:\Out\..\a.xml" and "C:\Out"
    ''' itself are not.
    ''' </summary>
    Private Function IsPathInsideFolder(ABaseFolder As String, APath As String) As Boolean
        Dim LBase As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(ABaseFolder), ".", ABaseFolder))
        If Not LBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then LBase &= IO.Path.DirectorySeparatorChar
        Dim LFull As String = IO.Path.GetFullPath(APath)
        Return LFull.Length > LBase.Length AndAlso LFull.StartsWith(LBase, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region


#End Region

End Class
