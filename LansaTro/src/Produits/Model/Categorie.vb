' Holds one product category as read from the database: a code, a name, an ingestibility and a
' flag saying whether that ingestibility is active. The constructor sets every value and the
' properties are read-only, so an instance does not change after creation. A shared helper
' classifies a bare category code, so it needs no Categorie instance.
Imports LansaTro.Enumerations

Namespace Produits.Model
    Public Class Categorie

        '****************************
        '** **     ATTRIBUTES      * *
        '****************************
#Region "Attributes"

        '
#Region "Récupérés depuis la base"
        Private _code As Integer
        Private _nom As String

        Private _ingestibiliteActive As Boolean
        ''' <summary>
        ''' Kept next to the _ingestibiliteActive flag. The constructor stores both as given and
        ''' does not check that an ingestibility is present when the flag is True.
        ''' </summary>
        Private _ingestibilite As Ingestibilite
#End Region

#End Region

        '****************************
        '*   EVENTS & DELEGATES   * *
        '****************************
#Region "Events & Delegates"

#End Region

        '****************************
        '* * **     PROPERTIES  * * *
        '****************************
#Region "Properties"
        Public ReadOnly Property Code() As Int32
            Get
                Return _code
            End Get
        End Property
        '
        Public ReadOnly Property Nom() As String
            Get
                Return _nom
            End Get
        End Property
        '
        Public ReadOnly Property IngestibiliteActive() As Boolean
            Get
                Return _ingestibiliteActive
            End Get
        End Property
        '
        Public ReadOnly Property Ingestibilite() As Ingestibilite
            Get
                Return _ingestibilite
            End Get
        End Property
#End Region


        '****************************
        '* * **     METHODS    * * **
        '****************************
#Region "Methods"

        '
        Public Sub New(code As Integer, nom As String, ingestibiliteActive As Boolean, ingestibilite As Ingestibilite)
            ' Each argument is stored unchanged. Nothing is accepted for the name and for the
            ' ingestibility.
            _code = code
            _nom = nom
            _ingestibiliteActive = ingestibiliteActive
            _ingestibilite = ingestibilite
        End Sub

#End Region


        ''' <summary>
        ''' Mineral objectives belong to the mineral and feed activator categories, as the product
        ''' sheet's minerals settings button does.
        ''' </summary>
        Public Shared Function EstUnTypeAvecObjectif(code As Integer) As Boolean
            ' Builds a two-element array of category constants and tests whether the code is in
            ' it. Any other code, known or unknown, gives False.
            Return {CodesCategories.Mineral, CodesCategories.ActivateurAlimentaire}.Contains(code)
        End Function

    End Class
End Namespace
