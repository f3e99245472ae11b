Imports System.Data.Linq.Mapping
Imports System.ComponentModel

Namespace Evremex.DAO
    ''' <summary>
    ''' A formula row, keyed by formula code, base code and application code together.
    ''' </summary>
    <Table(Name:="EVREMEX_FORMULE")> _
    Public Class EvremexFormule
        Implements INotifyPropertyChanged, ICloneable

#Region "VARIABLES"

        Private _Code_evremex_formule As Integer
        ''' <summary>
        ''' Nullable and outside the key, so a formula may have no earlier formula.
        ''' </summary>
        Private _Code_evremex_formule_avant As System.Nullable(Of Integer)
        Private _Code_evremex_base As Integer
        Private _Code_evremex_presentation As Integer
        Private _Code_application_jalvelio As Integer
        Private _Formule As String
        Private _Code_evremex_mix_1 As System.Nullable(Of Integer)
        Private _Code_evremex_mix_2 As System.Nullable(Of Integer)
        Private _Code_evremex_mix_3 As System.Nullable(Of Integer)
        Private _Statut As System.Nullable(Of Byte)
        Private _Obsolete As Boolean

#End Region

#Region "EVENTS"

        ''' <summary>
        ''' Every setter except Statut's raises this event, and only after IsEquals reports that the
        ''' new value differs from the stored one, so assigning the same value again notifies no
        ''' one.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "METHODES"

        ''' <summary>
        ''' Each setter passes its own property name as a literal string, so renaming a property
        ''' means updating the matching string here too, or bound listeners will watch the wrong
        ''' name.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "PROPRIETES"

        ''' <summary>
        ''' Because each Column attribute names a Storage field, LINQ to SQL fills the private field
        ''' directly when it loads a row. Loaded rows therefore raise no PropertyChanged; only
        ''' assignments through these setters do.
        ''' </summary>
        <Column(Storage:="_Code_evremex_formule", IsPrimaryKey:=True)> _
        Public Property Code_evremex_formule() As Integer

            Get
                Return Me._Code_evremex_formule
            End Get
            Set(ByVal value As Integer)
                ' This guard is the same in every notifying setter: the field is written and the
                ' event raised only on a real change.
                If IsEquals(Me._Code_evremex_formule, value) = False Then
                    Me._Code_evremex_formule = value
                    Me.OnPropertyChanged("Code_evremex_formule")
                End If
            End Set

        End Property

        <Column(Storage:="_Code_evremex_formule_avant", IsPrimaryKey:=False)> _
        Public Property Code_evremex_formule_avant() As System.Nullable(Of Integer)

            Get
                Return Me._Code_evremex_formule_avant
            End Get
            Set(ByVal value As System.Nullable(Of Integer))
                ' The nullable value is handed to IsEquals whole, so a move between Nothing and a
                ' number goes through the same change check as a move between two numbers.
                If IsEquals(Me._Code_evremex_formule_avant, value) = False Then
                    Me._Code_evremex_formule_avant = value
                    Me.OnPropertyChanged("Code_evremex_formule_avant")
                End If
            End Set

        End Property

        ''' <summary>
        ''' The base code is part of the key, so the same formula code may exist once per base and
        ''' application. Changing it changes the row's identity.
        ''' </summary>
        <Column(Storage:="_Code_evremex_base", IsPrimaryKey:=True)> _
        Public Property Code_evremex_base() As Integer

            Get
                Return Me._Code_evremex_base
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_evremex_base, value) = False Then
                    Me._Code_evremex_base = value
                    Me.OnPropertyChanged("Code_evremex_base")
                End If
            End Set

        End Property

        ''' <summary>
        ''' The presentation code is an ordinary column. Changing it does not change the row's
        ''' identity.
        ''' </summary>
        <Column(Storage:="_Code_evremex_presentation", IsPrimaryKey:=False)> _
        Public Property Code_evremex_presentation() As Integer

            Get
                Return Me._Code_evremex_presentation
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_evremex_presentation, value) = False Then
                    Me._Code_evremex_presentation = value
                    Me.OnPropertyChanged("Code_evremex_presentation")
                End If
            End Set

        End Property

        ''' <summary>
        ''' Application code is the third part of the composite key, alongside formula code and base
        ''' code. Changing it also changes which row the object stands for.
        ''' </summary>
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer

            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_application_jalvelio, value) = False Then
                    Me._Code_application_jalvelio = value
                    Me.OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set

        End Property

        ''' <summary>
        ''' Formule is the raw formula text. GenererNom strips its hyphens when it builds the
        ''' display name, but the stored text keeps them.
        ''' </summary>
        <Column(Storage:="_Formule")> _
        Public Property Formule() As String

            Get
                Return Me._Formule
            End Get
            Set(ByVal value As String)
                If IsEquals(Me._Formule, value) = False Then
                    Me._Formule = value
                    Me.OnPropertyChanged("Formule")
                End If
            End Set

        End Property

        ''' <summary>
        ''' CanBeNull is set to True to match the Nullable field. A slot left as Nothing is stored
        ''' as a null column for that mix position.
        ''' </summary>
        <Column(Storage:="_Code_evremex_mix_1", CanBeNull:=True)> _
        Public Property Code_evremex_mix_1() As System.Nullable(Of Integer)

            Get
                Return Me._Code_evremex_mix_1
            End Get
            Set(ByVal value As System.Nullable(Of Integer))
                ' Mix codes 1 to 3 assign only on change and raise PropertyChanged when they are
                ' set.
                If IsEquals(Me._Code_evremex_mix_1, value) = False Then
                    Me._Code_evremex_mix_1 = value
                    Me.OnPropertyChanged("Code_evremex_mix_1")
                End If
            End Set

        End Property

        <Column(Storage:="_Code_evremex_mix_2", CanBeNull:=True)> _
        Public Property Code_evremex_mix_2() As System.Nullable(Of Integer)

            Get
                Return Me._Code_evremex_mix_2
            End Get
            Set(ByVal value As System.Nullable(Of Integer))
                If IsEquals(Me._Code_evremex_mix_2, value) = False Then
                    Me._Code_evremex_mix_2 = value
                    Me.OnPropertyChanged("Code_evremex_mix_2")
                End If
            End Set

        End Property

        <Column(Storage:="_Code_evremex_mix_3", CanBeNull:=True)> _
        Public Property Code_evremex_mix_3() As System.Nullable(Of Integer)

            Get
                Return Me._Code_evremex_mix_3
            End Get
            Set(ByVal value As System.Nullable(Of Integer))
                If IsEquals(Me._Code_evremex_mix_3, value) = False Then
                    Me._Code_evremex_mix_3 = value
                    Me.OnPropertyChanged("Code_evremex_mix_3")
                End If
            End Set

        End Property

        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                ' Statut raises no change notification and assigns even when the value is
                ' unchanged.
                Me._Statut = value
            End Set
        End Property

        ''' <summary>
        ''' Stored as a non-null flag. A new formula starts as not obsolete.
        ''' </summary>
        <Column(Storage:="_Obsolete", CanBeNull:=False)> _
        Public Property Obsolete() As Boolean

            Get
                ' Obsolete is a plain flag with no other effect in this class. Nothing here
                ' filters or hides obsolete formulas.
                Return Me._Obsolete
            End Get
            Set(ByVal value As Boolean)
                If IsEquals(Me._Obsolete, value) = False Then
                    Me._Obsolete = value
                    Me.OnPropertyChanged("Obsolete")
                End If
            End Set

        End Property

#End Region

#Region "FUNCTIONS"

        ''' <summary>
        ''' MemberwiseClone copies every field, including the unmapped Nom and the key codes. The
        ''' clone starts with the same identity as the original until its key properties are
        ''' changed.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' This is a shallow copy, so the clone shares the PropertyChanged subscribers with the
            ' original.
            Return Me.MemberwiseClone
        End Function

        ''' <summary>Name shown for this formula on a base, built as EvremexRecette.RenvoieNomMix builds it; not stored.</summary>
        Public Property Nom As String

        ''' <summary>
        ''' Nom is an auto-property, so this assignment raises no PropertyChanged. It is also not
        ''' recomputed when Formule or the base changes later, so callers must call GenererNom again
        ''' after such changes.
        ''' </summary>
        Public Sub GenererNom(base As EvremexBase)
            ' The prefix comes only from base.Code_evremex_base: 1 gives "A", 2 gives "B", and any
            ' other code gives "O". A Nothing base gives an empty prefix, and the name is then
            ' just the formula with its hyphens removed. Example: base code 2 with Formule "12-34"
            ' gives "B1234"; base code 7 with the same formula gives "O1234".
            Nom = If(IsNothing(base), "", If(base.Code_evremex_base = 1, "A", If(base.Code_evremex_base = 2, "B", "O"))) & Replace(Formule, "-", "")
        End Sub

#End Region

    End Class
End Namespace
