' Maps one mix of EVREMEX_MIX for LINQ to SQL. The mix is keyed by its own code plus the
' application code, and carries a name, a description and Statut. EvremexFormuleRegional holds
' lists of these objects in memory. Setters for the mapped columns, apart from Statut, raise
' PropertyChanged only when FunctionsApplication.IsEquals sees a different value. Loading fills
' the Storage fields directly and raises nothing.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_MIX")> _
    Public Class EvremexMix
        Implements INotifyPropertyChanged, ICloneable

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _Code_evremex_mix As Integer
        ''' <summary>
        ''' Together with Code_application_jalvelio, this identifies a mix. The same mix code can
        ''' therefore appear under different applications.
        ''' </summary>
        <Column(Storage:="_Code_evremex_mix", IsPrimaryKey:=True)> _
        Public Property Code_evremex_mix() As Integer
            Get
                Return Me._Code_evremex_mix
            End Get
            Set(ByVal value As Integer)
                ' An unchanged value produces no event.
                If Not FunctionsApplication.IsEquals(Me._Code_evremex_mix, value) Then
                    Me._Code_evremex_mix = value
                    OnPropertyChanged("Code_evremex_mix")
                End If
            End Set
        End Property

        Private _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If Not FunctionsApplication.IsEquals(Me._Code_application_jalvelio, value) Then
                    Me._Code_application_jalvelio = value
                    OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
        End Property

        Private _Nom As String
        ''' <summary>
        ''' Mapped without CanBeNull, so a NULL name loads as Nothing.
        ''' </summary>
        <Column(Storage:="_Nom")> _
        Public Property Nom() As String
            Get
                Return Me._Nom
            End Get
            Set(ByVal value As String)
                If Not FunctionsApplication.IsEquals(Me._Nom, value) Then
                    Me._Nom = value
                    OnPropertyChanged("Nom")
                End If
            End Set
        End Property

        Private _Description As String
        <Column(Storage:="_Description")> _
        Public Property Description() As String
            Get
                Return Me._Description
            End Get
            Set(ByVal value As String)
                If Not FunctionsApplication.IsEquals(Me._Description, value) Then
                    Me._Description = value
                    OnPropertyChanged("Description")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The only setter that skips the comparison and the PropertyChanged notification.
        ''' </summary>
        Private _Statut As System.Nullable(Of Byte)
        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                Me._Statut = value
            End Set
        End Property

        ''' <summary>
        ''' Shallow copy. String fields are shared references, and the copy keeps the original's
        ''' PropertyChanged subscribers.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone()
        End Function

    End Class
End Namespace
