' Describes a packaging option by code, names, volume and display flag, and supports cloning,
' ordering by code and custom serialization. GetObjectData writes the five fields under fixed
' names. The protected constructor reads them back by matching those same names, so the two lists
' must stay in step.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Evremex.Model

<Serializable()>
Public Class Conditionnement
    Implements ICloneable
    Implements IComparable(Of Conditionnement)
    Implements ISerializable

    Private _code As Integer
    Private _nom As String
    Private _nomImpression As String
    Private _volume As String
    Private _affiche As Boolean

    Public Property Code As Integer
        Get
            Return _code
        End Get
        Set(value As Integer)
            _code = value
        End Set
    End Property


    Public Property Nom As String
        Get
            Return _nom
        End Get
        Set(value As String)
            _nom = value
        End Set
    End Property


    Public Property NomImpression As String
        Get
            Return _nomImpression
        End Get
        Set(value As String)
            _nomImpression = value
        End Set
    End Property


    Public Property Volume As String
        Get
            Return _volume
        End Get
        Set(value As String)
            _volume = value
        End Set
    End Property


    Public Property Affiche As Boolean
        Get
            Return _affiche
        End Get
        Set(value As Boolean)
            _affiche = value
        End Set
    End Property

    ''' <summary>
    ''' Needed alongside the full constructor, which would otherwise remove the implicit
    ''' parameterless one.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(code As Integer, nom As String, nomImpression As String, volume As String, affiche As Boolean)
        _code = code
        _nom = nom
        _nomImpression = nomImpression
        _volume = volume
        _affiche = affiche
    End Sub

    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If

        ' Entries are matched by name, so their order does not matter. Unknown names are ignored,
        ' and any missing field keeps its default (0, Nothing or False).
        For Each mems In info
            Select Case mems.Name
                Case "Code"
                    ' Code is written as an Integer and read back as an Integer.
                    _code = info.GetInt32(mems.Name)
                Case "Nom"
                    _nom = info.GetString(mems.Name)
                Case "NomImpression"
                    _nomImpression = info.GetString(mems.Name)
                Case "Volume"
                    _volume = info.GetString(mems.Name)
                Case "Affiche"
                    _affiche = info.GetBoolean(mems.Name)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Overridable so a derived class can add entries; the ISerializable implementation below
    ''' forwards here.
    ''' </summary>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
    Protected Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        If info Is Nothing Then
            Throw New ArgumentNullException("info")
        End If
        info.AddValue("Code", _code)
        info.AddValue("Nom", _nom)
        info.AddValue("NomImpression", _nomImpression)
        info.AddValue("Volume", _volume)
        info.AddValue("Affiche", _affiche)
    End Sub

    Private Sub ISerializable_GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        Me.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' All fields are Integer, Boolean or String, so the shallow copy holds no shared mutable
    ''' state.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function

    Public Function CompareTo(other As Conditionnement) As Integer Implements IComparable(Of Conditionnement).CompareTo
        ' Orders by Code alone; two packagings with equal codes compare as 0 whatever their names.
        Return Code.CompareTo(other.Code)
    End Function

End Class
End Namespace
