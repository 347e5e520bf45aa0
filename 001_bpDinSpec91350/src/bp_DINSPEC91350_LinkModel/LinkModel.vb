Imports System.ComponentModel
Imports System.Xml
Imports System.Xml.Serialization.XmlSerializer
Imports System.Xml.Serialization

Namespace bp_DINSPEC91350_LinkModel

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0"), _
     System.Xml.Serialization.XmlRootAttribute("LinkModel", [Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0", IsNullable:=False)> _
    Public Class LinkModel_Type
        Inherits MetaData_Type

        ''' <summary>
        ''' Holds the Link elements in document order; it stays Nothing until AddLink runs or an
        ''' array is assigned to Link.
        ''' </summary>
        Private linkField() As Link_Type

        ''' <summary>
        ''' LinkModel_TypeFormatVersion has a single member, so even an unset value is Item20 and is
        ''' written as the attribute value 2.0.
        ''' </summary>
        Private formatVersionField As LinkModel_TypeFormatVersion

        '''<remarks/>
        Public Function AddLink() As Link_Type
            ' Appends one Link and returns it. ReDim Preserve to upper bound links.Count grows the
            ' array by exactly one: with two links the new array has three elements and the new
            ' Link sits at index 2. A Nothing array instead gets a single slot.
            Dim links As Link_Type()
            links = Me.Link
            If IsNothing(links) Then
                ReDim links(0)
            Else
                ReDim Preserve links(links.Count)
            End If
            links(links.Count - 1) = New Link_Type
            ' ReDim Preserve allocates a new array, so it has to be assigned back; otherwise
            ' linkField keeps the old array and the new Link is not serialized.
            Me.Link = links
            ' Last is the element created just above, so the caller fills in the Link it gets
            ' back.
            Return links.Last
        End Function

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Link")> _
        Public Property Link() As Link_Type()
            Get
                ' Because Link uses XmlElement instead of XmlArrayItem, its items are written as
                ' repeated Link elements directly under LinkModel with no wrapping element.
                Return Me.linkField
            End Get
            Set(value As Link_Type())
                Me.linkField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property formatVersion() As LinkModel_TypeFormatVersion
            Get
                Return Me.formatVersionField
            End Get
            Set(value As LinkModel_TypeFormatVersion)
                Me.formatVersionField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0")> _
    Public Class Link_Type
        Inherits MetaData_Type

        ''' <summary>
        ''' Relatum entries of this link, grown one at a time by AddRelatum and written as repeated
        ''' Relatum elements without a wrapper.
        ''' </summary>
        Private relatumField() As Relatum_Type

        '''<remarks/>
        Public Function AddRelatum() As Relatum_Type
            ' Same growth as AddLink: a link with one relatum gets a new two-element array with
            ' the new Relatum at index 1, which is stored back into Relatum and returned.
            Dim relata As Relatum_Type()
            relata = Me.Relatum
            If IsNothing(relata) Then
                ReDim relata(0)
            Else
                ReDim Preserve relata(relata.Count)
            End If
            relata(relata.Count - 1) = New Relatum_Type
            Me.Relatum = relata
            Return relata.Last
        End Function

        '''<remarks/>
        Public Function GetID(AModelID As String) As String
            ' Returns String.Empty unless exactly one Relatum has an m equal to AModelID, so no
            ' match and duplicate matches both give an empty result. The query reads Relatum
            ' directly, so the link is expected to hold a Relatum array.
            GetID = String.Empty
            ' The query is deferred: Count and the index lookup each run it again over the current
            ' Relatum array, comparing m with Visual Basic string equality.
            Dim relata As IEnumerable(Of Relatum_Type) = From x In Me.Relatum Where x.m = AModelID
            If relata.Count = 1 Then GetID = relata(0).id
        End Function
        <System.Xml.Serialization.XmlElementAttribute("Relatum")> _
        Public Property Relatum() As Relatum_Type()
            Get
                Return Me.relatumField
            End Get
            Set(value As Relatum_Type())
                Me.relatumField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0")> _
    Public Class Relatum_Type
        Inherits MetaData_Type

        ''' <summary>
        ''' Optional Rate children, written as repeated Rate elements directly under Relatum.
        ''' </summary>
        Private rateField() As Relatum_TypeRate

        Private idField As String

        ''' <summary>
        ''' The m attribute is the value that Link_Type.GetID compares against its model id
        ''' argument.
        ''' </summary>
        Private mField As String

        Private fField As String

        Private rField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Rate")> _
        Public Property Rate() As Relatum_TypeRate()
            Get
                Return Me.rateField
            End Get
            Set(value As Relatum_TypeRate())
                Me.rateField = value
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
        Public Property m() As String
            Get
                Return Me.mField
            End Get
            Set(value As String)
                Me.mField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property f() As String
            Get
                Return Me.fField
            End Get
            Set(value As String)
                Me.fField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property r() As String
            Get
                Return Me.rField
            End Get
            Set(value As String)
                Me.rField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, _
                                               [Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0")> _
    Public Class Relatum_TypeRate

        ''' <summary>
        ''' The Rate attributes t, v and m are kept as raw strings; no type conversion happens on
        ''' read or write.
        ''' </summary>
        Private tField As String

        Private vField As String

        Private mField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property t() As String
            Get
                Return Me.tField
            End Get
            Set(value As String)
                Me.tField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property v() As String
            Get
                Return Me.vField
            End Get
            Set(value As String)
                Me.vField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property m() As String
            Get
                Return Me.mField
            End Get
            Set(value As String)
                Me.mField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0")> _
    Public Class Meta_Type

        ''' <summary>
        ''' The Meta attributes k, v, t and c are plain strings; only t has a default.
        ''' </summary>
        Private kField As String

        Private vField As String

        Private tField As String

        Private cField As String

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' t starts as xs:string to agree with its DefaultValue attribute. XmlSerializer leaves
            ' t out of the output when it equals that default, and a Meta read back without t
            ' keeps xs:string from this constructor.
            Me.tField = "xs:string"
        End Sub

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property k() As String
            Get
                Return Me.kField
            End Get
            Set(value As String)
                Me.kField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property v() As String
            Get
                Return Me.vField
            End Get
            Set(value As String)
                Me.vField = value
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

        '''<remarks/>
        <System.Xml.Serialization.XmlAttributeAttribute()> _
        Public Property c() As String
            Get
                Return Me.cField
            End Get
            Set(value As String)
                Me.cField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.Xml.Serialization.XmlIncludeAttribute(GetType(Relatum_Type)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Link_Type)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(LinkModel_Type)), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.42"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0")> _
    Public MustInherit Class MetaData_Type

        ''' <summary>
        ''' Serialized through XmlArrayItem as one MetaData element wrapping Meta children, unlike
        ''' the flat Link and Relatum lists. The XmlInclude attributes on this class let the
        ''' serializer recognize the derived types wherever MetaData_Type is declared.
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
                                               [Namespace]:="http://www.buildingsmart.org/multi-model/LinkModel/2.0.0")> _
    Public Enum LinkModel_TypeFormatVersion

        '''<remarks/>
        <System.Xml.Serialization.XmlEnumAttribute("2.0")> _
        Item20
    End Enum

End Namespace
