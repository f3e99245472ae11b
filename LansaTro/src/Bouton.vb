''' <summary>
''' Maps the BOUTON table.
''' </summary>
<Table(Name:="BOUTON")>
Public Class Bouton
    Inherits SelectableItem

    ''' <summary>
    ''' Code_bouton is the single primary key, and the Code override returns it.
    ''' </summary>
    Private _Code_bouton As Integer

    <Column(Storage:="_Code_bouton", IsPrimaryKey:=True)>
    Public Property Code_bouton() As Integer
        Get
            Return _Code_bouton
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_bouton, value) Then
                _Code_bouton = value
                OnPropertyChanged("Code_bouton")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not a Column, so LINQ to SQL neither loads nor saves it; it stays Nothing until code assigns
    ''' a list.
    ''' </summary>
    Public Property ListeProductions As List(Of Production)

    Private _Nom As String

    <Column(Storage:="_Nom")>
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
            End If
        End Set
    End Property

    Private _Code_type_bouton As Integer

    <Column(Storage:="_Code_type_bouton")>
    Public Property Code_type_bouton() As Integer
        Get
            Return _Code_type_bouton
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_type_bouton, value) Then
                _Code_type_bouton = value
                OnPropertyChanged("Code_type_bouton")
            End If
        End Set
    End Property

    Private _Ordre_affichage As Integer

    <Column(Storage:="_Ordre_affichage")>
    Public Property Ordre_affichage() As Integer
        Get
            Return _Ordre_affichage
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Ordre_affichage, value) Then
                _Ordre_affichage = value
                OnPropertyChanged("Ordre_affichage")
            End If
        End Set
    End Property

    Private _Hauteur_pc As String

    ''' <summary>
    ''' Height kept as text, like Largeur_pc; no conversion to a number happens here.
    ''' </summary>
    <Column(Storage:="_Hauteur_pc")>
    Public Property Hauteur_pc() As String
        Get
            Return _Hauteur_pc
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Hauteur_pc, value) Then
                _Hauteur_pc = value
                OnPropertyChanged("Hauteur_pc")
            End If
        End Set
    End Property

    Private _Largeur_pc As String

    <Column(Storage:="_Largeur_pc")>
    Public Property Largeur_pc() As String
        Get
            Return _Largeur_pc
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Largeur_pc, value) Then
                _Largeur_pc = value
                OnPropertyChanged("Largeur_pc")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Code As Integer
        Get
            Return Code_bouton
        End Get
    End Property

    ''' <summary>
    ''' Copies each writable public property of origin's runtime type onto this instance through its
    ''' setter, so changed mapped values raise PropertyChanged. ListeProductions is copied as the
    ''' same list reference. A Nothing origin leaves the instance unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As Bouton)
        If Not IsNothing(origin) Then
            For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                Try
                    ' Each property is tried on its own. An exception, such as a property of a
                    ' derived origin type that this instance lacks, is dropped and the loop goes
                    ' on.
                    If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cache for NomTraduction, where an empty value means the lookup has not run.
    ''' </summary>
    Private _NomTraduction As String = ""

    Public ReadOnly Property NomTraduction As String
        Get
            ' Looked up by RenvoieNom with the code and the upper-cased runtime type name,
            ' "BOUTON" for a Bouton. The cache is not cleared when Code_bouton changes later, and
            ' a lookup that yields an empty string is repeated on every read.
            If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Code_bouton, UCase(Me.GetType().Name))
            Return _NomTraduction
        End Get
    End Property

    Public ReadOnly Property NomTraduit As String
        Get
            ' Same value as NomTraduction under a second name.
            Return NomTraduction
        End Get
    End Property

End Class
