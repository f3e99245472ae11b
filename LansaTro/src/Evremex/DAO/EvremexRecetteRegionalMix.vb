' Describes one row of EVREMEX_RECETTE_REGIONAL_MIX for LINQ to SQL, with each mapped column
' backed by the private field named in its Column attribute. Every setter except Statut's compares
' the new value with FunctionsApplication.IsEquals and raises PropertyChanged only when it
' differs, so bound views refresh only on real changes. CopyFrom fills the row by reflection from
' an EvremexRecette, Clone makes a shallow copy, and EstEgal decides whether two instances
' describe the same link.
Imports System.Data.Linq.Mapping

Namespace Evremex.DAO

    ''' <summary>
    ''' Links one regional recipe to one regional mix for a user and a user region. The key spans
    ''' four columns; Code_application_jalvelio is mapped but is not part of the key.
    ''' </summary>
    <Table(Name:="EVREMEX_RECETTE_REGIONAL_MIX")> _
    Public Class EvremexRecetteRegionalMix
        Implements System.ComponentModel.INotifyPropertyChanged
        Implements ICloneable

        ''' <summary>
        ''' Raised by OnPropertyChanged with the property's name passed as a literal string, so
        ''' renaming a property also means updating the string in its setter, or listeners will
        ''' watch a name that never fires.
        ''' </summary>
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Public Event NomEvremexChanged()

        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        Private Sub OnNomEvremexChanged()
            RaiseEvent NomEvremexChanged()
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Backing field named by Storage, so LINQ to SQL reads and writes it directly when it
        ''' loads a row, without going through the setter or raising PropertyChanged.
        ''' </summary>
        Private _Code_evremex_recette_regional As Integer
        <Column(Storage:="_Code_evremex_recette_regional", IsPrimaryKey:=True)> _
        Public Property Code_evremex_recette_regional() As Integer
            Get
                Return _Code_evremex_recette_regional
            End Get
            Set(ByVal value As Integer)

                ' Assigning the current value does nothing; on a change the field is stored before
                ' the event fires, so handlers that read the property see the new value.
                If (Not (FunctionsApplication.IsEquals(_Code_evremex_recette_regional, value))) Then
                    _Code_evremex_recette_regional = value
                    Me.OnPropertyChanged("Code_evremex_recette_regional")
                End If
            End Set
        End Property

        Private _Code_user As Integer
        <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
        Public Property Code_user() As Integer
            Get
                Return _Code_user
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_user, value))) Then
                    _Code_user = value
                    Me.OnPropertyChanged("Code_user")
                End If
            End Set
        End Property

        Private _Code_region_user As Integer
        <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
        Public Property Code_region_user() As Integer
            Get
                Return _Code_region_user
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_region_user, value))) Then
                    _Code_region_user = value
                    Me.OnPropertyChanged("Code_region_user")
                End If
            End Set
        End Property


        Private _Code_application_jalvelio As Integer
        ''' <summary>
        ''' CanBeNull:=False matches the non-nullable Integer; a new instance holds 0 here until a
        ''' value is set or loaded.
        ''' </summary>
        <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_Code_application_jalvelio", IsPrimaryKey:=False, CanBeNull:=False)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If (Not (FunctionsApplication.IsEquals(Me._Code_application_jalvelio, value))) Then
                    Me._Code_application_jalvelio = value
                    Me.OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
        End Property

        Private _Code_evremex_mix_regional As Integer
        <Column(Storage:="_Code_evremex_mix_regional", IsPrimaryKey:=True)> _
        Public Property Code_evremex_mix_regional() As Integer
            Get
                Return _Code_evremex_mix_regional
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_evremex_mix_regional, value))) Then
                    _Code_evremex_mix_regional = value
                    Me.OnPropertyChanged("Code_evremex_mix_regional")
                End If
            End Set
        End Property

        Private _ordre_affichage As Integer
        <Column(Storage:="_ordre_affichage", IsPrimaryKey:=False)> _
        Public Property Ordre_affichage() As Integer
            Get
                Return _ordre_affichage
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_ordre_affichage, value))) Then
                    _ordre_affichage = value
                    Me.OnPropertyChanged("Ordre_affichage")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other columns, the setter stores any value, including Nothing, with no
        ''' comparison and no PropertyChanged, so a bound view is not told when Statut changes.
        ''' </summary>
        Private _Statut As Nullable(Of Byte)
        <Column(Storage:="_Statut")> _
        Public Property Statut() As Nullable(Of Byte)
            Get
                Return _Statut
            End Get
            Set(ByVal value As Nullable(Of Byte))
                _Statut = value

            End Set
        End Property

        ''' <summary>
        ''' Shallow copy: the clone keeps the original's PropertyChanged and NomEvremexChanged
        ''' handlers, so subscribers to one also hear changes made to the other.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function

        ''' <summary>
        ''' Copies by name, not by type: each public property of origin's runtime type is looked up
        ''' on this object, and only same-named writable ones are set, through their setters, so
        ''' changed values raise PropertyChanged. Properties absent here are skipped, and a failed
        ''' SetValue, such as a type mismatch, is swallowed, leaving that property unchanged while
        ''' the loop goes on. A Nothing origin changes nothing, and origin is passed ByRef but never
        ''' reassigned.
        ''' </summary>
        Public Sub CopyFrom(ByRef origin As EvremexRecette)
            If ((Not IsNothing(origin))) Then
                Dim list As Reflection.PropertyInfo() = origin.GetType().GetProperties()
                For Each prop As Reflection.PropertyInfo In list
                    Try
                        Dim target As Reflection.PropertyInfo = Me.GetType().GetProperty(prop.Name)
                        If (Not IsNothing(target)) AndAlso target.CanWrite() Then
                            target.SetValue(Me, prop.GetValue(origin, Nothing), Nothing)
                        End If
                    Catch e As Exception
                    End Try
                Next
            End If
        End Sub


        ''' <summary>
        ''' Compares the four key columns plus Code_application_jalvelio; Ordre_affichage and Statut
        ''' are ignored. obj must not be Nothing, because its members are read without a check.
        ''' </summary>
        Public Function EstEgal(ByRef obj As EvremexRecetteRegionalMix) As Boolean
            ' Each check returns False at the first differing column, so later columns are not
            ' read once a mismatch is found; Code_user is compared first.
            If (Not FunctionsApplication.IsEquals(obj.Code_user, Code_user)) Then
                Return False
            End If
            If (Not FunctionsApplication.IsEquals(obj.Code_evremex_recette_regional, Me.Code_evremex_recette_regional)) Then
                Return False
            End If
            If (Not FunctionsApplication.IsEquals(obj.Code_region_user, Code_region_user)) Then
                Return False
            End If
            If (Not FunctionsApplication.IsEquals(obj.Code_application_jalvelio, Code_application_jalvelio)) Then
                Return False
            End If
            If (Not FunctionsApplication.IsEquals(obj.Code_evremex_mix_regional, Code_evremex_mix_regional)) Then
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
