' Maps a Code string and a Single value to the XML elements Code and Val for XmlSerializer.
Imports System.Xml.Serialization

Namespace Galderex
<System.SerializableAttribute(), _
 System.ComponentModel.DesignerCategoryAttribute("code"), _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)> _
Public Class Val
    Private _code As String
    Private _val As Single
    <XmlElement("Code", [Namespace]:="")>
    Public Property Code() As String
        Get
            Return Me._code
        End Get
        Set(value As String)
            Me._code = value
        End Set
    End Property
    ''' <summary>
    ''' The property kkj is read and written as the element named Val, with no namespace.
    ''' </summary>
    <XmlElement("Val", [Namespace]:="")>
    Public Property kkj() As Single
        Get
            Return Me._val
        End Get
        Set(value As Single)
            Me._val = value
        End Set
    End Property
End Class
End Namespace
