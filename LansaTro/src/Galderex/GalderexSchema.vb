' XmlSerializer mapping for the Galderex recipe exchange file. GalderexSchema is the root, with
' Version and Colang attributes and four wrapped lists: raw materials and characteristics as Lib_
' code/label pairs, RapCaracts, and recipes. Each Recette carries a code, a label, a comment and
' two lists of Val values, whose codes refer to the Lib_ entries of the root lists. XmlSerializer
' leaves null lists out of the written XML.
Imports System.Xml.Serialization
Imports System.ComponentModel

Namespace Galderex
''' <summary>
''' Root element "Export-Recettes" with no namespace. This shape is what GalderexExport serializes and
''' GalderexImport reads.
''' </summary>
<Serializable(), _
 DesignerCategory("code"), _
 XmlType(AnonymousType:=True), _
 XmlRoot("Export-Recettes", Namespace:="", IsNullable:=False)> _
Public Class GalderexSchema

    ''' <summary>
    ''' These defaults are written unless a caller sets the attributes; GalderexExport does not, so
    ''' its output always carries these two values.
    ''' </summary>
    Private _Version As String = "23.7.2"

    Private _Colang As String = "FR"

    Private _mps As List(Of Lib_)

    Private _caracts As List(Of Lib_)

    Private _rapCaracts As List(Of RapCaracts)

    Private _recettes As List(Of Recette)

    <XmlAttribute("Version", Namespace:="")> _
    Public Property Version() As String
        Get
            Return Me._Version
        End Get
        Set(ByVal value As String)
            Me._Version = value
        End Set
    End Property

    <XmlAttribute("Colang", Namespace:="")> _
    Public Property Colang() As String
        Get
            Return Me._Colang
        End Get
        Set(ByVal value As String)
            Me._Colang = value
        End Set
    End Property


    ''' <summary>
    ''' With no XmlArray attribute, the wrapper element takes the property name, here Mps with Mp
    ''' items; GalderexExport leaves it Nothing, so no Mps element is written.
    ''' </summary>
    <XmlArrayItem(ElementName:="Mp", IsNullable:=False)> _
    Public Property Mps As List(Of Lib_)
        Get
            Return _mps
        End Get
        Set(ByVal value As List(Of Lib_))
            _mps = value
        End Set
    End Property

    <XmlArrayItem(ElementName:="Caract", IsNullable:=False)> _
    Public Property Caracts() As List(Of Lib_)
        Get
            Return Me._caracts
        End Get
        Set(ByVal value As List(Of Lib_))
            Me._caracts = value
        End Set
    End Property

    ''' <summary>
    ''' RapCaracts has no members, so any content under these items is ignored on import, and only
    ''' empty items can be written.
    ''' </summary>
    <XmlArray("RapCaracts", Namespace:="")> _
    Public Property RapCaracts() As List(Of RapCaracts)
        Get
            Return Me._rapCaracts
        End Get
        Set(ByVal value As List(Of RapCaracts))
            Me._rapCaracts = value
        End Set
    End Property

    <XmlArray("Recettes", Namespace:="")> _
    Public Property Recettes() As List(Of Recette)
        Get
            Return Me._recettes
        End Get
        Set(ByVal value As List(Of Recette))
            Me._recettes = value
        End Set
    End Property

End Class

<Serializable(), _
 DesignerCategory("code"), _
 XmlType(AnonymousType:=True)> _
Public Class EqSuMps

    Private _rapCaracts As RapCaracts

    Public Property RapCaracts() As RapCaracts
        Get
            Return Me._rapCaracts
        End Get
        Set(ByVal value As RapCaracts)
            Me._rapCaracts = value
        End Set
    End Property
End Class

''' <summary>
''' The Export-Recettes root element comes from the XmlRoot attribute on GalderexSchema; this class
''' has no members.
''' </summary>
Public Class Export_Recettes

End Class

<Serializable(), _
 DesignerCategory("code"), _
 XmlType(AnonymousType:=True)> _
Public Class Lib_

    Private _code As String

    Private _lib As String

    <XmlElement("Code", Namespace:="")> _
    Public Property Code() As String
        Get
            Return Me._code
        End Get
        Set(ByVal value As String)
            Me._code = value
        End Set
    End Property

    ''' <summary>
    ''' The element name is fixed as Lib, so the property named kki can be renamed without changing
    ''' the XML.
    ''' </summary>
    <XmlElement("Lib", Namespace:="")> _
    Public Property kki() As String
        Get
            Return Me._lib
        End Get
        Set(ByVal value As String)
            Me._lib = value
        End Set
    End Property
End Class

<Serializable(), _
 DesignerCategory("code"), _
 XmlType(AnonymousType:=True)> _
Public Class RapCaracts


End Class

<Serializable(), _
 DesignerCategory("code"), _
 XmlType(AnonymousType:=True)> _
Public Class Recette

    Private _code As String

    Private _lib As String

    Private _comment As String

    Private _valMps As List(Of Val)

    Private _valCaracts As List(Of Val)

    <XmlElement("Code", Namespace:="")> _
    Public Property Code() As String
        Get
            Return Me._code
        End Get
        Set(ByVal value As String)
            Me._code = value
        End Set
    End Property

    <XmlElement("Lib", Namespace:="")> _
    Public Property Lib_() As String
        Get
            Return Me._lib
        End Get
        Set(ByVal value As String)
            Me._lib = value
        End Set
    End Property

    <XmlElement("Comment", Namespace:="")> _
    Public Property Comment() As String
        Get
            Return Me._comment
        End Get
        Set(ByVal value As String)
            Me._comment = value
        End Set
    End Property

    ''' <summary>
    ''' Items are ValMp elements inside a ValMps wrapper; GalderexExport leaves this list Nothing,
    ''' so the recipes it writes have no ValMps element.
    ''' </summary>
    <XmlArrayItem("ValMp", IsNullable:=False, Namespace:="")> _
    Public Property ValMps() As List(Of Val)
        Get
            Return Me._valMps
        End Get
        Set(ByVal value As List(Of Val))
            Me._valMps = value
        End Set
    End Property

    ''' <summary>
    ''' ValCaract items carry a characteristic code and value; GalderexExport adds one per Caract,
    ''' in the same order.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayItemAttribute("ValCaract", IsNullable:=False, Namespace:="")> _
    Public Property ValCaracts() As List(Of Val)
        Get
            Return Me._valCaracts
        End Get
        Set(ByVal value As List(Of Val))
            Me._valCaracts = value
        End Set
    End Property
End Class
End Namespace
