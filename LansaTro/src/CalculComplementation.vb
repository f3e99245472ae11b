' Maps one row of the CALCUL_COMPLEMENTATION table through LINQ to SQL attributes, keyed jointly
' by calculation code, user code and user region code. Each setter asks IsEquals whether the value
' differs and only then writes the backing field and raises PropertyChanged with the property's
' name. Because each Column names its private field as Storage, LINQ to SQL fills those fields
' directly when loading rows, without running the setters or raising events. Clone returns a
' shallow memberwise copy.
Imports System.Data.Linq.Mapping

<Table(Name:="CALCUL_COMPLEMENTATION")>
Public Class CalculComplementation
    Implements System.ComponentModel.INotifyPropertyChanged, ICloneable


    Private _Code_calcul As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    ''' <summary>
    ''' A new instance starts with Cumul_ci False and every numeric field at 0 until it is set or
    ''' loaded.
    ''' </summary>
    Private _Cumul_ci As Boolean = False
    Private _Niveau_minimum_complementation As Single
    Private _Niveau_maximum_complementation As Single
    Private _Pas_progression As Single

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Friend rather than Private, unlike the CommandeAppli version, so other code in the same
    ''' assembly can raise change notifications for this object.
    ''' </summary>
    Friend Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub


    ''' <summary>
    ''' Code_calcul, Code_user and Code_region_user together form the composite key, so two rows
    ''' that differ only in Code_region_user are distinct entities.
    ''' </summary>
    <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)>
    Public Property Code_calcul() As Integer
        Get
            Return Me._Code_calcul
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Code_calcul, value) = False Then
                Me._Code_calcul = value
                Me.OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)>
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Code_user, value) = False Then
                Me._Code_user = value
                Me.OnPropertyChanged("Code_user")
            End If
        End Set
    End Property


    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
  Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            If IsEquals(Me._Code_region_user, value) = False Then
                Me._Code_region_user = value
                Me.OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Cumul_ci")>
    Public Property Cumul_ci() As Boolean
        Get
            Return Me._Cumul_ci
        End Get
        Set(ByVal value As Boolean)
            If IsEquals(Me._Cumul_ci, value) = False Then
                Me._Cumul_ci = value
                Me.OnPropertyChanged("Cumul_ci")
            End If
        End Set
    End Property

    <Column(Storage:="_Niveau_minimum_complementation")>
    Public Property Niveau_minimum_complementation() As Single
        Get
            Return Me._Niveau_minimum_complementation
        End Get
        Set(ByVal value As Single)
            If IsEquals(Me._Niveau_minimum_complementation, value) = False Then
                Me._Niveau_minimum_complementation = value
                Me.OnPropertyChanged("Niveau_minimum_complementation")
            End If
        End Set
    End Property

    <Column(Storage:="_Niveau_maximum_complementation")>
    Public Property Niveau_maximum_complementation() As Single
        Get
            Return Me._Niveau_maximum_complementation
        End Get
        Set(ByVal value As Single)
            If IsEquals(Me._Niveau_maximum_complementation, value) = False Then
                Me._Niveau_maximum_complementation = value
                Me.OnPropertyChanged("Niveau_maximum_complementation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only this Single column states CanBeNull False; its backing field, like the two level
    ''' fields, is a plain Single with no null state.
    ''' </summary>
    <Column(Storage:="_Pas_progression", CanBeNull:=False)>
    Public Property Pas_progression() As Single
        Get
            Return Me._Pas_progression
        End Get
        Set(ByVal value As Single)
            If IsEquals(Me._Pas_progression, value) = False Then
                Me._Pas_progression = value
                Me.OnPropertyChanged("Pas_progression")
            End If
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone copies all seven fields, including the composite key, so the clone carries
    ''' the same identity as its source. It also copies the PropertyChanged delegate, so handlers
    ''' attached to the original are also raised by the clone's setters. Overridable lets subclasses
    ''' extend the copy.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
End Class
