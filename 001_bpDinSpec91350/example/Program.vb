' Does the COM client's part: packs the GAEB XML bills given on the command line into a new container
' and saves it (with no bills, the container is only opened), opens it again and prints what the
' container hands back.
' Usage: mono bpDinSpec91350.Example.exe <container.mmc> <models folder> [<bill.x86> ...]
Module Program

    Function Main(AArgs As String()) As Integer
        If AArgs.Length < 2 Then
            Console.WriteLine("usage: bpDinSpec91350.Example <container.mmc> <models folder> [<bill.x86> ...]")
            Return 2
        End If
        Dim LContainerFile As String = Path.GetFullPath(AArgs(0))
        Dim LModelPath As String = Path.GetFullPath(AArgs(1))
        Directory.CreateDirectory(LModelPath)
        Dim LContainer As New bp_DinSpec91350.BIMLVContainer

        ' Create, add the bills (linked to quantity splits by their catalogue code), save.
        If AArgs.Length > 2 Then
            LContainer.CreateMMC(LContainerFile)
            For LIndex As Integer = 2 To AArgs.Length - 1
                Console.WriteLine("add {0}: {1}", AArgs(LIndex), LContainer.AddGaebXMLFileAsApplModelToMMC(AArgs(LIndex), "QtySplit", "CtlgCode"))
            Next
            LContainer.SaveMMC()
        End If

        ' Open, extract the bills and the building models.
        Console.WriteLine("open {0}: {1}", LContainerFile, LContainer.OpenMMC(LContainerFile))
        Dim LBills() As String = {}
        Dim LFiles() As String = Nothing
        If LContainer.GetApplicationModel_BoQFiles(LBills) Then Console.WriteLine("bills: " & String.Join(", ", LBills))
        If LContainer.GetApplicationModel_BuildingModelFiles(LFiles) Then Console.WriteLine("building models: " & String.Join(", ", LFiles))

        ' Linked models, model data, name and label of each bill.
        For Each LBill As String In LBills
            Dim LName As String = Path.GetFileName(LBill)
            If LContainer.GetLinkedFiles(LName, LFiles) Then Console.WriteLine("{0} links to: {1}", LName, String.Join(", ", LFiles))
            Dim LModelData As bp_DinSpec91350.bp_DINSPec91350_MultiModel.ModelData_Type = Nothing
            If LContainer.GetModelData(LName, LModelData) Then Console.WriteLine("{0}: {1} {2}", LName, LModelData.formatType, LModelData.formatVersion)
            Dim LInfo As bp_DinSpec91350.clsBoQInfo = Nothing
            If LContainer.GetBoQInfo(LBill, LInfo) Then Console.WriteLine("{0}: name {1}, label {2}", LName, LInfo.Name, LInfo.LblBoQ)
        Next

        ' The bills as P3B files (import list: path|1|-1 when local), building models into the folder.
        Dim LImportFile As String = LContainer.GetP3BImportFile(LModelPath)
        If Not String.IsNullOrEmpty(LImportFile) Then Console.WriteLine("P3B import list {0}:{1}{2}", LImportFile, vbLf, File.ReadAllText(LImportFile))
        Console.WriteLine("models folder: " & String.Join(", ", Directory.GetFiles(LModelPath)))
        LContainer.CloseMMC()
        Return 0
    End Function

End Module
