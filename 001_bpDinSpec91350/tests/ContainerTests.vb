' The container library through BIMLVContainer, as a COM client calls it, then the rules its calls
' rest on. Every file is made in a temp folder.
Public Class ContainerTests
    Implements IDisposable

    Private Const CS_Gaeb As String = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
        "<GAEB xmlns=""http://www.gaeb.de/GAEB_DA_XML/DA86/3.{0}""{1}>" & vbLf &
        "<GAEBInfo><Version>3.{0}</Version><VersDate>2010-12</VersDate></GAEBInfo><PrjInfo><NamePrj>Tower</NamePrj></PrjInfo>" &
        "<Award><AwardInfo><Address><PCode>1</PCode></Address></AwardInfo><BoQ><BoQInfo><Name>LV1</Name><LblBoQ>Shell</LblBoQ>" &
        "<BoQBkdn><Type>BoQLevel</Type><Length>2</Length></BoQBkdn><BoQBkdn><Type>Item</Type><Length>4</Length></BoQBkdn><Ctlg><CtlgID>1</CtlgID></Ctlg>{2}</BoQInfo>" &
        "<BoQBody><BoQCtgy RNoPart=""1""><BoQBody><Itemlist><Item ID=""I1"" RNoPart=""1""><Qty>10</Qty><QtySplit><Qty>6</Qty>{3}</QtySplit>{4}<QU>m2</QU></Item>" &
        "</Itemlist></BoQBody></BoQCtgy></BoQBody></BoQ></Award></GAEB>"
    Private Const CS_Drawing As String = "<P3B:Drawing><P3B:DrawingID>{0}</P3B:DrawingID><P3B:DrawingApp>{1}</P3B:DrawingApp><P3B:DrawingPath>{2}</P3B:DrawingPath></P3B:Drawing>"
    Private Const CS_LinkInfo As String = "<P3B:LinkInfo><P3B:DrawingID>{0}</P3B:DrawingID><P3B:LktName>Wall</P3B:LktName><P3B:P3CadID>C{0}</P3B:P3CadID><P3B:CadElemKey>E{0}</P3B:CadElemKey></P3B:LinkInfo>"
    Private Const CS_PlainSplit As String = "<CtlgAssign><CtlgID>DINSPEC91350_QtyLink</CtlgID><CtlgCode>I1_1</CtlgCode></CtlgAssign>"

    Private ReadOnly _Dir As String = Path.Combine(Path.GetTempPath, "bp91350_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_Dir, "models"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Dir, True)
    End Sub

#Region "Helpers"
    ' A P3B bill (GAEB 3.1) with an IFC and a Revit drawing, both beside it.
    Private Function WriteP3BBill() As String
        Dim LIfc As String = Path.Combine(_Dir, "house.ifc")
        Dim LRvt As String = Path.Combine(_Dir, "house.rvt")
        File.WriteAllText(LIfc, "ISO-10303-21;" & vbLf & "FILE_SCHEMA(('IFC4'));" & vbLf & "DATA;" & vbLf)
        File.WriteAllBytes(LRvt, Text.Encoding.Unicode.GetBytes(vbLf & "Revit Build: x" & vbLf & "Format: 2021" & vbLf))
        Dim LDrawings As String = String.Format(CS_Drawing, 1, "IFC", LIfc) & String.Format(CS_Drawing, 2, "Revit", LRvt)
        Dim LSplit1 As String = String.Format(CS_LinkInfo, 1) & "<P3B:QtyCalculation><P3B:VarFormula>L=3</P3B:VarFormula><P3B:ValFormula>2*3</P3B:ValFormula></P3B:QtyCalculation>"
        Dim LSplit2 As String = "<QtySplit><Qty>4</Qty>" & String.Format(CS_LinkInfo, 2) & "</QtySplit>"
        Return WriteFile("bill.x86", String.Format(CS_Gaeb, 1, " xmlns:P3B=""P3B""", LDrawings, LSplit1, LSplit2))
    End Function

    Private Function WriteFile(AName As String, AText As String) As String
        Dim LFile As String = Path.Combine(_Dir, AName)
        File.WriteAllText(LFile, AText)
        Return LFile
    End Function

    Private Function MakeContainer(ParamArray ABills() As String) As String
        Dim LFile As String = Path.Combine(_Dir, "c.mmc")
        Dim LContainer As New BIMLVContainer
        LContainer.CreateMMC(LFile)
        For Each LBill As String In ABills
            Assert.True(LContainer.AddGaebXMLFileAsApplModelToMMC(LBill, "QtySplit", "CtlgCode"))
        Next
        LContainer.SaveMMC()
        Return LFile
    End Function

    Private Function OpenContainer(AFile As String) As BIMLVContainer
        Dim LContainer As New BIMLVContainer
        Assert.True(LContainer.OpenMMC(AFile))
        Return LContainer
    End Function

    Private Function ReadEntries(AFile As String) As Dictionary(Of String, String)
        Dim LResult As New Dictionary(Of String, String)
        Using LArchive As New ZipArchive(File.OpenRead(AFile), ZipArchiveMode.Read)
            For Each LEntry As ZipArchiveEntry In LArchive.Entries
                Using LReader As New StreamReader(LEntry.Open)
                    LResult.Add(LEntry.FullName, LReader.ReadToEnd)
                End Using
            Next
        End Using
        Return LResult
    End Function

    ' A container as another program writes it: a plain bill at ALocation, one IFC model and one
    ' link model tying the bill's element AElementId to the wall WALL-1.
    Private Function MakeForeignContainer(ALocation As String, ALinkedElement As String, AElementId As String, Optional ABill As String = Nothing) As String
        Dim LFile As String = Path.Combine(_Dir, "foreign.mmc")
        Dim LEntries As New Dictionary(Of String, String) From {
            {"MultiModel.xml", String.Format("<MultiModel xmlns=""http://www.buildingsmart.org/multi-model/MMContainer/2.0.0""><ApplicationModels>" &
                "<ApplicationModel id=""M1"" modelType=""Bill of Quantities""><ModelData formatType=""GAEB-DA-XML""><MetaData><Meta key=""linkedElement"" value=""{1}"" />" &
                "<Meta key=""linkedElementIdType"" value=""OZ"" /></MetaData><DataRessource location=""{0}"" /></ModelData></ApplicationModel>" &
                "<ApplicationModel id=""M2"" modelType=""Building Model""><ModelData formatType=""IFC""><DataRessource location=""house.ifc"" /></ModelData></ApplicationModel>" &
                "</ApplicationModels><LinkModels><LinkModel location=""Links_1.xml""><LinkedModel>M1</LinkedModel><LinkedModel>M2</LinkedModel></LinkModel></LinkModels></MultiModel>",
                ALocation, ALinkedElement)},
            {"Links_1.xml", "<LinkModel xmlns=""http://www.buildingsmart.org/multi-model/LinkModel/2.0.0""><Link><Relatum id=""" & AElementId & """ m=""M1"" /><Relatum id=""WALL-1"" m=""M2"" /></Link></LinkModel>"},
            {ALocation, If(ABill, String.Format(CS_Gaeb, 2, "", "", CS_PlainSplit, ""))},
            {"house.ifc", "FILE_SCHEMA(('IFC2X3'));"}}
        Using LArchive As New ZipArchive(File.Create(LFile), ZipArchiveMode.Create)
            For Each LEntry In LEntries
                Using LWriter As New StreamWriter(LArchive.CreateEntry(LEntry.Key).Open)
                    LWriter.Write(LEntry.Value)
                End Using
            Next
        End Using
        Return LFile
    End Function

    Private Function LoadXml(AFile As String) As XmlDocument
        Dim LDoc As New XmlDocument
        LDoc.Load(AFile)
        Return LDoc
    End Function

    ' The building element that handing back links to the bill's only item, found by its OZ.
    Private Function HandBackLinkedElement(AElementId As String, Optional ABill As String = Nothing) As String
        Dim LModels As String = Path.Combine(_Dir, "models")
        Assert.True(OpenContainer(MakeForeignContainer("bill.x86", "Item", AElementId, ABill)).GetGaebXMLFileFromMMC("bill.x86", LModels))
        Dim LDoc As XmlDocument = LoadXml(Path.Combine(LModels, "bill.x86"))
        Dim LNs As New XmlNamespaceManager(LDoc.NameTable)
        LNs.AddNamespace("x", LDoc.DocumentElement.NamespaceURI)
        LNs.AddNamespace("P3B", "P3B")
        Return LDoc.SelectSingleNode("//x:Item/x:QtySplit[x:Qty='0']/P3B:LinkInfo/P3B:CadElemKey", LNs).InnerText
    End Function
#End Region

#Region "Calls"
    <Fact>
    Public Sub P3BBillIsPackedWithItsModelsAndLinks()
        Dim LEntries = ReadEntries(MakeContainer(WriteP3BBill()))

        Assert.Equal({"Links_1.xml", "Links_2.xml", "MultiModel.xml", "bill.x86", "house.ifc", "house.rvt"}, LEntries.Keys.OrderBy(Function(LKey) LKey, StringComparer.Ordinal))
        Assert.Contains("formatVersion=""IFC4""", LEntries("MultiModel.xml"))
        Assert.Contains("formatVersion=""2021""", LEntries("MultiModel.xml"))
        Assert.Contains("<Relatum id=""I1_1"" m=""M1"" />", LEntries("Links_1.xml"))
        Assert.Contains("<Relatum id=""E2"" m=""M3"" />", LEntries("Links_2.xml"))
    End Sub

    <Fact>
    Public Sub PlainBillOnlyRecordsItsModel()
        Dim LFile As String = MakeContainer(WriteFile("plain.x86", String.Format(CS_Gaeb, 2, "", "", "", "")))

        Assert.Equal({"MultiModel.xml"}, ReadEntries(LFile).Keys)
        Dim LModelData As bp_DINSPec91350_MultiModel.ModelData_Type = Nothing
        Assert.True(OpenContainer(LFile).GetModelData("plain.x86", LModelData))
        Assert.Equal("3.2", LModelData.formatVersion)
    End Sub

    <Fact>
    Public Sub ExtractsBillAndBuildingModelFiles()
        Dim LContainer As BIMLVContainer = OpenContainer(MakeContainer(WriteP3BBill()))
        Dim LFiles() As String = Nothing

        Assert.True(LContainer.GetApplicationModel_BoQFiles(LFiles))
        Assert.Contains("<CtlgCode>I1_1</CtlgCode>", File.ReadAllText(LFiles.Single))
        Assert.True(LContainer.GetApplicationModel_BuildingModelFiles(LFiles))
        Assert.Equal({"house.ifc", "house.rvt"}, LFiles.Select(Function(LFile) Path.GetFileName(LFile)))
        Assert.Contains("IFC4", File.ReadAllText(LFiles(0)))
    End Sub

    <Fact>
    Public Sub LinkedModelsAndModelData()
        Dim LContainer As BIMLVContainer = OpenContainer(MakeContainer(WriteP3BBill()))
        Dim LFiles() As String = Nothing
        Dim LModelData As bp_DINSPec91350_MultiModel.ModelData_Type = Nothing

        Assert.True(LContainer.GetLinkedFiles("bill.x86", LFiles))
        Assert.Equal({"house.ifc", "house.rvt"}, LFiles)
        Assert.True(LContainer.GetModelData("house.rvt", LModelData))
        Assert.Equal({"Revit", "2021"}, {LModelData.formatType, LModelData.formatVersion})
        Assert.False(LContainer.GetModelData("none.ifc", LModelData))
    End Sub

    <Fact>
    Public Sub OwnBillComesBackWithModelsInFolderWhenDrawingsAreGone()
        Dim LFile As String = MakeContainer(WriteP3BBill())
        File.Delete(Path.Combine(_Dir, "house.ifc"))
        File.Delete(Path.Combine(_Dir, "house.rvt"))
        Dim LModels As String = Path.Combine(_Dir, "models")

        Dim LLine As String = File.ReadAllLines(OpenContainer(LFile).GetP3BImportFile(LModels)).Single
        Assert.EndsWith("|1|0", LLine)
        Dim LBill As String = File.ReadAllText(LLine.Split("|"c)(0))
        Assert.Contains("<P3B:DrawingPath>" & Path.Combine(LModels, "house.rvt") & "</P3B:DrawingPath>", LBill)
        Assert.Contains("<P3B:CadElemKey>E1</P3B:CadElemKey>", LBill)
        Assert.True(File.Exists(Path.Combine(LModels, "house.ifc")) And File.Exists(Path.Combine(LModels, "house.rvt")))
    End Sub

    <Fact>
    Public Sub PlainBillIsMadeP3BFromTheLinkModel()
        Dim LContainer As BIMLVContainer = OpenContainer(MakeForeignContainer("bill.x86", "QtySplit", "I1_1"))
        Dim LModels As String = Path.Combine(_Dir, "models")

        Assert.True(LContainer.GetGaebXMLFileFromMMC("bill.x86", LModels))
        Dim LDoc As XmlDocument = LoadXml(Path.Combine(LModels, "bill.x86"))
        Dim LNs As New XmlNamespaceManager(LDoc.NameTable)
        LNs.AddNamespace("P3B", "P3B")
        Assert.Equal(Path.Combine(LModels, "Tower_LV1_house.ifc"), LDoc.SelectSingleNode("//P3B:Drawing/P3B:DrawingPath", LNs).InnerText)
        Assert.Equal("WALL-1", LDoc.SelectSingleNode("//P3B:LinkInfo/P3B:CadElemKey", LNs).InnerText)
        Assert.True(File.Exists(Path.Combine(LModels, "Tower_LV1_house.ifc")))
    End Sub

    <Fact>
    Public Sub BoQInfoNameAndLabel()
        Dim LInfo As clsBoQInfo = Nothing

        Assert.True(New BIMLVContainer().GetBoQInfo(WriteP3BBill(), LInfo))
        Assert.Equal({"LV1", "Shell"}, {LInfo.Name, LInfo.LblBoQ})
        Assert.False(New BIMLVContainer().GetBoQInfo(WriteFile("no.x86", "<GAEB />"), LInfo))
    End Sub

    <Fact>
    Public Sub OpenReadEntryClose()
        Dim LContainer As BIMLVContainer = OpenContainer(MakeContainer(WriteP3BBill()))

        Using LReader As New StreamReader(LContainer.GetStreamFromZipFile("house.ifc"))
            Assert.Contains("IFC4", LReader.ReadToEnd)
        End Using
        Assert.Null(LContainer.GetStreamFromZipFile("none.ifc"))
        Assert.True(LContainer.CloseMMC())
        Assert.False(LContainer.GetApplicationModel_BoQFiles(Nothing))
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub Packing_WritesCatalogueAndQuantityRowsAndMakesGaeb31Conform()
        Dim LDoc As New XmlDocument
        LDoc.LoadXml(ReadEntries(MakeContainer(WriteP3BBill()))("bill.x86").TrimStart(ChrW(&HFEFF)))
        Dim LNs As New XmlNamespaceManager(LDoc.NameTable)
        LNs.AddNamespace("x", LDoc.DocumentElement.NamespaceURI)
        Dim LTexts = Function(AXPath As String) LDoc.SelectNodes(AXPath, LNs).Cast(Of XmlNode).Select(Function(LNode) LNode.InnerText).ToArray

        Assert.Equal({"3.2", "2013-10"}, LTexts("//x:GAEBInfo/*"))
        Assert.Equal({"", "1", ""}, LTexts("//x:Address/*"))
        Assert.Equal({"idP3B_LocalityID", "idP3B_LocalityName", "DINSPEC91350_QtyLink", "1"}, LTexts("//x:BoQInfo/x:Ctlg/x:CtlgID"))
        Assert.Equal({"Wall", "C1", "I1_1"}, LTexts("//x:QtySplit[1]/x:CtlgAssign/x:CtlgCode"))
        Assert.Equal({"*L=3", "912*3"}, LTexts("//x:QtyDeterm/x:QDetermItem/x:QTakeoff/@Row").Select(Function(LRow) LRow.Substring(12, 56).Trim))
        Assert.Equal({"0001A0", "0001B0"}, LTexts("//x:QtyDeterm/x:QDetermItem/x:QTakeoff/@Row").Select(Function(LRow) LRow.Substring(69).Trim))
        Assert.Equal({"I1_1", "I1_1"}, LTexts("//x:QDetermItem/x:CtlgAssign/x:CtlgCode"))
    End Sub

    <Fact>
    Public Sub Packing_SaveUnderAnotherNameKeepsThePackedFiles()
        Dim LContainer As New BIMLVContainer
        LContainer.CreateMMC(Path.Combine(_Dir, "c.mmc"))
        Assert.True(LContainer.AddGaebXMLFileAsApplModelToMMC(WriteP3BBill(), "QtySplit", "CtlgCode"))
        LContainer.SaveMMC(Path.Combine(_Dir, "copy.mmc"))

        Assert.Equal({"Links_1.xml", "Links_2.xml", "MultiModel.xml", "bill.x86", "house.ifc", "house.rvt"}, ReadEntries(Path.Combine(_Dir, "copy.mmc")).Keys.OrderBy(Function(LKey) LKey, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub Packing_SecondBillLinksItsOwnDrawingsOfTheSameIds()
        Dim LBill As String = WriteP3BBill()
        For Each LExt As String In {".ifc", ".rvt"}
            File.Copy(Path.Combine(_Dir, "house" & LExt), Path.Combine(_Dir, "barn" & LExt))
        Next
        Dim LEntries = ReadEntries(MakeContainer(LBill, WriteFile("bill2.x86", File.ReadAllText(LBill).Replace("house.", "barn."))))

        Assert.Contains("<Relatum id=""E1"" m=""M5"" />", LEntries("Links_3.xml"))
        Assert.Contains("<Relatum id=""E2"" m=""M6"" />", LEntries("Links_4.xml"))
    End Sub

    <Fact>
    Public Sub Packing_DrawingThatCannotBePackedIsNeitherModelNorLink()
        Dim LBill As String = WriteP3BBill()
        File.WriteAllText(LBill, File.ReadAllText(LBill).Replace("<P3B:DrawingApp>Revit<", "<P3B:DrawingApp>DWG<"))
        File.Delete(Path.Combine(_Dir, "house.rvt"))
        Dim LEntries = ReadEntries(MakeContainer(LBill))

        Assert.Equal({"Links_1.xml", "MultiModel.xml", "bill.x86", "house.ifc"}, LEntries.Keys.OrderBy(Function(LKey) LKey, StringComparer.Ordinal))
        Assert.DoesNotContain("house.rvt", LEntries("MultiModel.xml"))
        Assert.DoesNotContain("E2", LEntries("Links_1.xml"))
    End Sub

    <Fact>
    Public Sub HandingBack_FindsItemsByOZPaddedFromBoQBkdn()
        Assert.Equal("WALL-1", HandBackLinkedElement("01.0001"))
    End Sub

    <Fact>
    Public Sub HandingBack_FindsNestedItemsByOZOutermostFirst()
        Dim LBill As String = String.Format(CS_Gaeb, 2, "", "", CS_PlainSplit, "").
            Replace("<BoQBkdn><Type>BoQLevel", "<BoQBkdn><Type>Lot</Type><Length>1</Length></BoQBkdn><BoQBkdn><Type>BoQLevel").
            Replace("<Itemlist>", "<BoQCtgy RNoPart=""2""><BoQBody><Itemlist>").Replace("</Itemlist>", "</Itemlist></BoQBody></BoQCtgy>")

        Assert.Equal("WALL-1", HandBackLinkedElement("1.02.0001", LBill))
    End Sub

    <Fact>
    Public Sub HandingBack_RefusesResourceNameOutsideTargetFolder()
        Dim LModels As String = Path.Combine(_Dir, "models")

        Assert.False(OpenContainer(MakeForeignContainer("../bill.x86", "QtySplit", "I1_1")).GetGaebXMLFileFromMMC("../bill.x86", LModels))
        Assert.False(File.Exists(Path.Combine(_Dir, "bill.x86")))
    End Sub
#End Region

End Class
