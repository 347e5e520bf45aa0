Imports System.Xml
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace bp_DINSPec91350_MultiModel
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0"), _
     System.Xml.Serialization.XmlRootAttribute("MultiModel", [Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0", IsNullable:=False)> _
    Public Class MultiModel_Type
        Inherits MetaData_Type

        ''' <summary>
        ''' Application models in insertion order; AddApplicationModel numbers new ones from the
        ''' length of this array.
        ''' </summary>
        Private applicationModelsField() As ApplicationModel_Type

        ''' <summary>
        ''' Link model entries; each carries the ids of the application models it connects plus a
        ''' location string.
        ''' </summary>
        Private linkModelsField() As LinkModel_Type

        Private uuidField As String

        ''' <summary>
        ''' The enum has a single member, so an unset value is already Item20 and is written as 2.0.
        ''' </summary>
        Private formatVersionField As MultiModel_TypeFormatVersion

        ''' <summary>
        ''' Written as an attribute typed anyURI; the string itself is not checked or converted.
        ''' </summary>
        Private mmDomainField As String

        ''' <summary>
        ''' Looks for an application model with the given modelType that has exactly one ModelData
        ''' with matching formatType and formatVersion and exactly one DataRessource whose location
        ''' equals AFilename. On the first match it returns True and sets AModel; with no match
        ''' AModel keeps whatever the caller passed. The location is compared as stored, not
        ''' percent-decoded as in GetDataResourceLocation, so a stored a%20b.ifc only matches that
        ''' exact string.
        ''' </summary>
        Public Function ExistsApplicationModel(ByVal AModelType As String, AFilename As String, AFormatType As String, AVersion As String, ByRef AModel As ApplicationModel_Type) As Boolean

            ExistsApplicationModel = False
            ' Iterates ApplicationModels directly, so the container must already hold an array.
            For Each applmod As ApplicationModel_Type In ApplicationModels
                If (applmod.modelType = AModelType AndAlso applmod.ModelData.Count = 1) AndAlso (applmod.ModelData(0).formatType = AFormatType And applmod.ModelData(0).formatVersion = AVersion) AndAlso (applmod.ModelData(0).DataRessource.Count = 1 AndAlso applmod.ModelData(0).DataRessource(0).location = AFilename) Then
                    ExistsApplicationModel = True
                    AModel = applmod
                    Exit For
                End If
            Next

        End Function

        ''' <remarks/>
        Public Function AddApplicationModel() As ApplicationModel_Type
            ' Appends one ApplicationModel. ReDim Preserve to upper bound models.Count adds
            ' exactly one slot, and a Nothing array gets one slot.
            Dim models As ApplicationModel_Type()
            models = Me.ApplicationModels
            If IsNothing(models) Then
                ReDim models(0)
            Else
                ReDim Preserve models(models.Count)
            End If

            models(models.Count - 1) = New ApplicationModel_Type
            ' ReDim Preserve builds a new array, so assigning it back is what makes the new model
            ' part of the container.
            Me.ApplicationModels = models
            AddApplicationModel = models(models.Count - 1)
            If Not IsNothing(AddApplicationModel) Then
                ' The id comes from the new array length, so the third model added gets M3. Ids
                ' already present, such as ones read from a file, are not consulted.
                AddApplicationModel.id = String.Format("M{0}", models.Count)
            End If
        End Function

        ''' <remarks/>
        Public Function AddLinkModel() As LinkModel_Type
            ' Same grow-by-one and store-back steps as AddApplicationModel, applied to LinkModels.
            Dim links As LinkModel_Type()
            links = Me.LinkModels
            If IsNothing(links) Then
                ReDim links(0)
            Else
                ReDim Preserve links(links.Count)
            End If

            links(links.Count - 1) = New LinkModel_Type
            Me.LinkModels = links
            AddLinkModel = links(links.Count - 1)
            If Not IsNothing(AddLinkModel) Then
                ' The location likewise follows the new length: the second link model gets
                ' Links_2.xml.
                AddLinkModel.location = String.Format("Links_{0}.xml", links.Count)
            End If
        End Function

        ''' <remarks/>
        Public Function GetLinkedModels(AApplModelId As String) As LinkModel_Type()
            ' Collects every LinkModel whose LinkedModel list contains AApplModelId and returns an
            ' empty array when none match. LinkModels itself must be set.
            Dim linked As New List(Of LinkModel_Type)
            For Each linkmodel As LinkModel_Type In Me.LinkModels
                If linkmodel.IsLinkedModel(AApplModelId) Then linked.Add(linkmodel)
            Next
            Return linked.ToArray
        End Function

        ''' <remarks/>
        Public Function GetApplicationModel(AId As String) As ApplicationModel_Type
            ' Returns the first ApplicationModel whose id equals AId, or Nothing; later models
            ' with the same id are never reached.
            GetApplicationModel = Nothing
            For Each appmod As ApplicationModel_Type In Me.ApplicationModels
                If appmod.id = AId Then
                    GetApplicationModel = appmod
                    Exit For
                End If
            Next
            Return GetApplicationModel
        End Function


        ''' <remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("ApplicationModel", IsNullable:=False)> _
        Public Property ApplicationModels() As ApplicationModel_Type()
            Get
                Return Me.applicationModelsField
            End Get
            Set(value As ApplicationModel_Type())
                Me.applicationModelsField = value
            End Set
        End Property

        ''' <remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("LinkModel", IsNullable:=False)> _
        Public Property LinkModels() As LinkModel_Type()
            Get
                Return Me.linkModelsField
            End Get
            Set(value As LinkModel_Type())
                Me.linkModelsField = value
            End Set
        End Property

        ''' <remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property uuid() As String
            Get
                Return Me.uuidField
            End Get
            Set(value As String)
                Me.uuidField = value
            End Set
        End Property

        ''' <remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property formatVersion() As MultiModel_TypeFormatVersion
            Get
                Return Me.formatVersionField
            End Get
            Set(value As MultiModel_TypeFormatVersion)
                Me.formatVersionField = value
            End Set
        End Property

        ''' <remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property mmDomain() As String
            Get
                Return Me.mmDomainField
            End Get
            Set(value As String)
                Me.mmDomainField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0")> _
    Public Class ApplicationModel_Type
        Inherits MetaData_Type

        Private modelDataField() As ModelData_Type

        Private idField As String

        Private modelTypeField As String

        ''' <summary>
        ''' Appends one ModelData and gives it the parent id plus _MD, so model M2 yields M2_MD. The
        ''' parent id must be set before the call; with no id the result is just _MD. A second call
        ''' on the same model gives the same id again.
        ''' </summary>
        Public Function AddModelData() As ModelData_Type
            Dim mdat As ModelData_Type()
            mdat = Me.ModelData
            If IsNothing(mdat) Then
                ReDim mdat(0)
            Else
                ReDim Preserve mdat(mdat.Count)
            End If

            mdat(mdat.Count - 1) = New ModelData_Type
            Me.ModelData = mdat
            AddModelData = mdat.Last
            AddModelData.id = Me.id & "_MD"
        End Function

        '''<remarks/>
        Public Function GetDataResourceLocation() As String
            ' Returns empty unless there is exactly one ModelData holding exactly one
            ' DataRessource. The stored location is then percent-decoded, so My%20File.ifc becomes
            ' My File.ifc.
            GetDataResourceLocation = String.Empty
            If Me.ModelData.Count = 1 AndAlso Me.ModelData(0).DataRessource.Count = 1 Then
                GetDataResourceLocation = Uri.UnescapeDataString(Me.ModelData(0).DataRessource(0).location)
            End If
        End Function

        '''<remarks/>
        Public Function GetModelDataFormatType() As String
            ' Reads formatType only when exactly one ModelData exists; with several it returns
            ' empty rather than picking one.
            GetModelDataFormatType = String.Empty
            If Me.ModelData.Count = 1 Then
                GetModelDataFormatType = Me.ModelData(0).formatType
            End If
        End Function

        '''<remarks/>
        Public Function GetMetaValue(AKey As String) As String
            ' Looks up a Meta entry of the single ModelData by exact key. A missing key, duplicate
            ' keys or more than one ModelData all give String.Empty. This reads the ModelData's
            ' own MetaData, not the Meta list of the application model.
            GetMetaValue = String.Empty
            If Me.ModelData.Count = 1 Then
                Dim metas As IEnumerable(Of Meta_Type) = From x In Me.ModelData(0).MetaData Where x.key = AKey
                If metas.Count = 1 Then GetMetaValue = metas(0).value
            End If
        End Function

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("ModelData")> _
        Public Property ModelData() As ModelData_Type()
            Get
                Return Me.modelDataField
            End Get
            Set(value As ModelData_Type())
                Me.modelDataField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set(value As String)
                Me.idField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property modelType() As String
            Get
                Return Me.modelTypeField
            End Get
            Set(value As String)
                Me.modelTypeField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.SerializableAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0"), _
     Microsoft.VisualBasic.ComClass(ModelData_Type.ClassId, ModelData_Type.InterfaceId, ModelData_Type.EventsId)> _
    Public Class ModelData_Type
        Inherits MetaData_Type

#Region "COM GUIDs"
        ' These  GUIDs provide the COM identity for this class 
        ' and its COM interfaces. If you change them, existing 
        ' clients will no longer be able to access the class.
        Public Const ClassId As String = "90BB43F6-FB82-42A5-AFA5-AE39099D69F9"
        Public Const InterfaceId As String = "D3652D55-2E77-4855-A7BD-DF314BA383D0"
        Public Const EventsId As String = "69CCF7FC-BA43-4EF6-BFAF-568C9B74F1C3"
#End Region

        ''' <summary>
        ''' Written as repeated DataRessource elements directly under ModelData, with no wrapper
        ''' element.
        ''' </summary>
        Private dataRessourceField() As DataRessource_Type

        Private idField As String

        Private formatTypeField As String

        Private formatVersionField As String

        ''' <summary>
        ''' Appends one Meta to the MetaData list inherited from MetaData_Type, using the same
        ''' grow-by-one and store-back steps. New entries start with t set to xs:string by the
        ''' Meta_Type constructor.
        ''' </summary>
        Public Function AddMeta() As Meta_Type
            Dim mdat As Meta_Type()
            mdat = Me.MetaData
            If IsNothing(mdat) Then
                ReDim mdat(0)
            Else
                ReDim Preserve mdat(mdat.Count)
            End If

            mdat(mdat.Count - 1) = New Meta_Type
            Me.MetaData = mdat
            Return mdat.Last
        End Function

        '''<remarks/>
        Public Function AddDataResource() As DataRessource_Type
            ' Appends one DataRessource and names it after this ModelData, so M1_MD gives
            ' M1_MD_DR. Every resource added to the same ModelData receives that same id.
            Dim contents As DataRessource_Type()
            contents = Me.DataRessource
            If IsNothing(contents) Then
                ReDim contents(0)
            Else
                ReDim Preserve contents(contents.Count)
            End If

            contents(contents.Count - 1) = New DataRessource_Type
            Me.DataRessource = contents
            AddDataResource = contents.Last
            AddDataResource.id = Me.id & "_DR"
        End Function

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("DataRessource")> _
        Public Property DataRessource() As DataRessource_Type()
            Get
                Return Me.dataRessourceField
            End Get
            Set(value As DataRessource_Type())
                Me.dataRessourceField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set(value As String)
                Me.idField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property formatType() As String
            Get
                Return Me.formatTypeField
            End Get
            Set(value As String)
                Me.formatTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property formatVersion() As String
            Get
                Return Me.formatVersionField
            End Get
            Set(value As String)
                Me.formatVersionField = value
            End Set
        End Property

    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0")> _
    Public Class DataRessource_Type

        Private idField As String

        Private locationField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property id() As String
            Get
                Return Me.idField
            End Get
            Set(value As String)
                Me.idField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property location() As String
            Get
                ' Stored and written exactly as given; GetDataResourceLocation decodes it only
                ' when reading.
                Return Me.locationField
            End Get
            Set(value As String)
                Me.locationField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0")> _
    Public Class LinkModel_Type
        Inherits MetaData_Type

        ''' <summary>
        ''' Ids of the linked application models, written as repeated LinkedModel elements.
        ''' GetLinkedApplModelId treats exactly two entries as the two ends of a link.
        ''' </summary>
        Private linkedModelField() As String

        Private locationField As String

        '''<remarks/>
        Public Function IsLinkedModel(AApplModelId As String) As Boolean
            ' Exact match against the id list; a LinkModel with no LinkedModel array counts as not
            ' linked.
            IsLinkedModel = Not IsNothing(Me.LinkedModel) AndAlso Me.LinkedModel.Contains(AApplModelId)
        End Function

        '''<remarks/>
        Public Function GetLinkedApplModelId(AApplModelId As String) As String
            ' The other id of a two-ended link that holds AApplModelId, otherwise empty.
            GetLinkedApplModelId = String.Empty
            If Not IsNothing(Me.LinkedModel) AndAlso Me.LinkedModel.Count = 2 Then
                ' If both ends equal AApplModelId, the second check wins and the same id comes
                ' back. With M1 and M2 and input M2, the result is M1.
                If Me.LinkedModel(0) = AApplModelId Then GetLinkedApplModelId = Me.LinkedModel(1)
                If Me.LinkedModel(1) = AApplModelId Then GetLinkedApplModelId = Me.LinkedModel(0)
            End If
        End Function

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("LinkedModel")> _
        Public Property LinkedModel() As String()
            Get
                Return Me.linkedModelField
            End Get
            Set(value As String())
                Me.linkedModelField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(DataType:="anyURI")> _
        Public Property location() As String
            Get
                Return Me.locationField
            End Get
            Set(value As String)
                Me.locationField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0")> _
    Public Class Meta_Type

        Private keyField As String

        Private valueField As String

        Private tField As String

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' Starts as xs:string so that a new or read-back Meta matches the DefaultValue, and
            ' XmlSerializer omits t while it is unchanged.
            Me.tField = "xs:string"
        End Sub

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property key() As String
            Get
                Return Me.keyField
            End Get
            Set(value As String)
                Me.keyField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property value() As String
            Get
                Return Me.valueField
            End Get
            Set(value As String)
                Me.valueField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute(), _
         System.ComponentModel.DefaultValueAttribute("xs:string")> _
        Public Property t() As String
            Get
                Return Me.tField
            End Get
            Set(value As String)
                Me.tField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.Xml.Serialization.XmlIncludeAttribute(GetType(LinkModel_Type)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ModelData_Type)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(ApplicationModel_Type)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(MultiModel_Type)), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0")> _
    Public MustInherit Class MetaData_Type

        ''' <summary>
        ''' Written as a MetaData wrapper element with Meta children. XmlInclude lists the derived
        ''' classes so the serializer handles them through this base type.
        ''' </summary>
        Private metaDataField() As Meta_Type

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("Meta", IsNullable:=False)> _
        Public Property MetaData() As Meta_Type()
            Get
                Return Me.metaDataField
            End Get
            Set(value As Meta_Type())
                Me.metaDataField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, _
                                               [Namespace]:="http://www.buildingsmart.org/multi-model/MMContainer/2.0.0")> _
    Public Enum MultiModel_TypeFormatVersion

        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("2.0")> _
        Item20
    End Enum
End Namespace
