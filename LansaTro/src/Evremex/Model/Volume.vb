' Holds one volume entry and carries its own serialization, writing Code, Nom, Affiche and Valeur
' as named entries and reading them back by the same names. Prix is neither written nor read, so a
' round trip returns it as 0. Copies are shallow, and sorting orders volumes by Code alone.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Evremex.Model
    <Serializable()> _
    Public Class Volume
        Implements IComparable(Of Volume), ICloneable, ISerializable

        Public Property Code As Integer
        Public Property Nom As String
        Public Property Valeur As Integer
        Public Property Affiche As Boolean
        Public Property Prix As Single

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Prix is not set here and stays at 0.
        ''' </summary>
        Public Sub New(ByVal code As Integer, ByVal nom As String, ByVal affiche As Boolean, ByVal valeur As Integer)
            Me.Code = code
            Me.Nom = nom
            Me.Affiche = affiche
            Me.Valeur = valeur
        End Sub

        'Constructeur utilisé pour la désérialisation
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            If (info Is Nothing) Then Throw New ArgumentNullException("info")
            ' Walking the stored entries, rather than asking for each name, means a missing name
            ' leaves that property at its default instead of throwing, and unknown names are
            ' skipped.
            Dim enumerator As SerializationInfoEnumerator = info.GetEnumerator()
            While enumerator.MoveNext()
                Dim entry As SerializationEntry = enumerator.Current
                Select Case entry.Name
                    Case "Code"
                        Code = info.GetInt32(entry.Name)
                    Case "Nom"
                        Nom = info.GetString(entry.Name)
                    Case "Affiche"
                        Affiche = info.GetBoolean(entry.Name)
                    Case "Valeur"
                        Valeur = info.GetInt32(entry.Name)
                End Select
            End While
        End Sub

        'Méthode utilisée pour la sérialisation
        <SecurityPermissionAttribute(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
        Protected Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            If (info Is Nothing) Then Throw New ArgumentNullException("info")
            ' These names must match the Case labels in the deserialization constructor, or the
            ' value is silently dropped on reading.
            info.AddValue("Code", Code)
            info.AddValue("Nom", Nom)
            info.AddValue("Affiche", Affiche)
            info.AddValue("Valeur", Valeur)
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            ' The copy shares the same Nom string reference.
            Return Me.MemberwiseClone()
        End Function

        Public Function CompareTo(ByVal other As Volume) As Integer Implements IComparable(Of Volume).CompareTo
            ' Only Code decides the order: a volume with Code 3 against one with Code 7 gives a
            ' negative result, whatever their names or values.
            Return Me.Code.CompareTo(other.Code)
        End Function

    End Class
End Namespace
