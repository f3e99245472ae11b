' Describes, for XmlSerializer, the layout of an Export-Recettes XML document so it can be read
' into objects or written from them. The root ExportRecettes holds the lists of Mp and Caract
' entries and a Recettes wrapper containing one Recette. That Recette lists ValMp and ValCaract
' values whose Code types match those of Mp and Caract. Every class only stores values through
' plain properties. No checks or conversions happen here, so any validation of codes or values is
' left to the code that uses these objects.
Namespace Galderex
Public Class SchemaGalderex
    ''' <summary>
    ''' The root element name is fixed to Export-Recettes with an empty namespace, so a document
    ''' whose root differs in name or namespace will not deserialize into this class.
    ''' </summary>
    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True), _
     System.Xml.Serialization.XmlRootAttribute("Export-Recettes", [Namespace]:="", IsNullable:=False)> _
    Public Class ExportRecettes

        ''' <summary>
        ''' Holds the Mp entries; when the array is Nothing, the Mps element is left out on writing.
        ''' </summary>
        Private mpsField() As ExportRecettesMP

        Private caractsField() As ExportRecettesCaract

        ''' <summary>
        ''' EqSuMps, RapCaracts, ValRapCaracts and ValEqSuMps are typed Object, so their content is
        ''' not bound to any class here and users must check the runtime type before relying on it.
        ''' </summary>
        Private eqSuMpsField As Object

        Private rapCaractsField As Object

        Private recettesField As ExportRecettesRecettes

        Private valRapCaractsField As Object

        Private valEqSuMpsField As Object

        ''' <summary>
        ''' Serialized as an Mps element wrapping one Mp element per array item; Caracts, ValMps and
        ''' ValCaracts follow the same wrapper-plus-item pattern.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItemAttribute("Mp", IsNullable:=False)> _
        Public Property Mps() As ExportRecettesMP()
            Get
                Return Me.mpsField
            End Get
            Set(ByVal value As ExportRecettesMP())
                Me.mpsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("Caract", IsNullable:=False)> _
        Public Property Caracts() As ExportRecettesCaract()
            Get
                Return Me.caractsField
            End Get
            Set(ByVal value As ExportRecettesCaract())
                Me.caractsField = value
            End Set
        End Property

        Public Property EqSuMps() As Object
            Get
                Return Me.eqSuMpsField
            End Get
            Set(ByVal value As Object)
                Me.eqSuMpsField = value
            End Set
        End Property

        Public Property RapCaracts() As Object
            Get
                Return Me.rapCaractsField
            End Get
            Set(ByVal value As Object)
                Me.rapCaractsField = value
            End Set
        End Property

        ''' <summary>
        ''' A single Recettes object, not an array, matching the nesting Export-Recettes, Recettes,
        ''' Recette in the XML.
        ''' </summary>
        Public Property Recettes() As ExportRecettesRecettes
            Get
                Return Me.recettesField
            End Get
            Set(ByVal value As ExportRecettesRecettes)
                Me.recettesField = value
            End Set
        End Property

        Public Property ValRapCaracts() As Object
            Get
                Return Me.valRapCaractsField
            End Get
            Set(ByVal value As Object)
                Me.valRapCaractsField = value
            End Set
        End Property

        Public Property ValEqSuMps() As Object
            Get
                Return Me.valEqSuMpsField
            End Get
            Set(ByVal value As Object)
                Me.valEqSuMpsField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class ExportRecettesMP

        Private codeField As String

        Private libField As String

        ''' <summary>
        ''' Code identifies the entry as text; ValMp.Code uses the same String type to refer to
        ''' these entries.
        ''' </summary>
        Public Property Code() As String
            Get
                Return Me.codeField
            End Get
            Set(ByVal value As String)
                Me.codeField = value
            End Set
        End Property

        ''' <summary>
        ''' Brackets are needed because Lib is a Visual Basic keyword; the XML element is still
        ''' named Lib.
        ''' </summary>
        Public Property [Lib]() As String
            Get
                Return Me.libField
            End Get
            Set(ByVal value As String)
                Me.libField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class ExportRecettesCaract

        ''' <summary>
        ''' Code is a Byte, so a Caract code outside 0 to 255, or non-numeric text, makes
        ''' deserialization fail; ValCaract.Code has the same limit.
        ''' </summary>
        Private codeField As Byte

        Private libField As String

        Public Property Code() As Byte
            Get
                Return Me.codeField
            End Get
            Set(ByVal value As Byte)
                Me.codeField = value
            End Set
        End Property

        Public Property [Lib]() As String
            Get
                Return Me.libField
            End Get
            Set(ByVal value As String)
                Me.libField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class ExportRecettesRecettes

        ''' <summary>
        ''' Only one Recette is held per Recettes element.
        ''' </summary>
        Private recetteField As ExportRecettesRecettesRecette

        Public Property Recette() As ExportRecettesRecettesRecette
            Get
                Return Me.recetteField
            End Get
            Set(ByVal value As ExportRecettesRecettesRecette)
                Me.recetteField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class ExportRecettesRecettesRecette

        Private codeField As String

        Private libField As String

        Private commentField As String

        ''' <summary>
        ''' These arrays give this recipe's per-code values; nothing here checks that each code
        ''' exists in the root Mps or Caracts lists.
        ''' </summary>
        Private valMpsField() As ExportRecettesRecettesRecetteValMp

        Private valCaractsField() As ExportRecettesRecettesRecetteValCaract

        Public Property Code() As String
            Get
                Return Me.codeField
            End Get
            Set(ByVal value As String)
                Me.codeField = value
            End Set
        End Property

        Public Property [Lib]() As String
            Get
                Return Me.libField
            End Get
            Set(ByVal value As String)
                Me.libField = value
            End Set
        End Property

        Public Property Comment() As String
            Get
                Return Me.commentField
            End Get
            Set(ByVal value As String)
                Me.commentField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("ValMp", IsNullable:=False)> _
        Public Property ValMps() As ExportRecettesRecettesRecetteValMp()
            Get
                Return Me.valMpsField
            End Get
            Set(ByVal value As ExportRecettesRecettesRecetteValMp())
                Me.valMpsField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlArrayItemAttribute("ValCaract", IsNullable:=False)> _
        Public Property ValCaracts() As ExportRecettesRecettesRecetteValCaract()
            Get
                Return Me.valCaractsField
            End Get
            Set(ByVal value As ExportRecettesRecettesRecetteValCaract())
                Me.valCaractsField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class ExportRecettesRecettesRecetteValMp

        Private codeField As String

        ''' <summary>
        ''' Decimal keeps the digits read from the XML text exactly, with no binary rounding.
        ''' </summary>
        Private valField As Decimal

        Public Property Code() As String
            Get
                Return Me.codeField
            End Get
            Set(ByVal value As String)
                Me.codeField = value
            End Set
        End Property

        Public Property Val() As Decimal
            Get
                Return Me.valField
            End Get
            Set(ByVal value As Decimal)
                Me.valField = value
            End Set
        End Property
    End Class

    <System.SerializableAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
    Public Class ExportRecettesRecettesRecetteValCaract

        Private codeField As Byte

        Private valField As Decimal

        Public Property Code() As Byte
            Get
                Return Me.codeField
            End Get
            Set(ByVal value As Byte)
                Me.codeField = value
            End Set
        End Property

        Public Property Val() As Decimal
            Get
                Return Me.valField
            End Get
            Set(ByVal value As Decimal)
                Me.valField = value
            End Set
        End Property
    End Class

End Class

End Namespace
