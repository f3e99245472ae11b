' Carries a product's creation, last-modification and last-use timestamps, any of which may be
' absent. The constructor sets all three. After that, the only change is stamping the modification
' date with the current time. EstIdentique compares two instances date by date. Clone gives a
' shallow copy, which is complete here because every field is a nullable value.
Imports LansaTro.Enumerations
Imports System.Reflection

Namespace Produits.Model
    Public Class DateProduit
        Implements ICloneable
        '
#Region "Propriétés"

        '
        Private _dateCreation As Date?
        Private _dateModification As Date?
        Private _dateDerniereUtilisation As Date?

        Public ReadOnly Property DateCreation As Date?
            Get
                Return _dateCreation
            End Get
        End Property
        Public ReadOnly Property DateModification As Date?
            Get
                Return _dateModification
            End Get
        End Property
        Public ReadOnly Property DateDerniereUtilisation As Date?
            Get
                Return _dateDerniereUtilisation
            End Get
        End Property
#End Region


#Region "Constructeur"
        '
        ''' <summary>
        ''' Constructeur
        ''' </summary>
        Public Sub New(dateCreation As Date?, dateModification As Date?, dateDerniereUtilisation As Date?)

            _dateCreation = dateCreation
            _dateModification = dateModification
            _dateDerniereUtilisation = dateDerniereUtilisation
        End Sub
#End Region

#Region "Méthodes publiques"

#End Region

#Region "Méthodes internes"

        Friend Sub MettreAJourDateModification()
            ' Uses local time from DateTime.Now, so the stored value follows the machine clock and
            ' time zone. The creation and last-use dates are left untouched.
            _dateModification = DateTime.Now
        End Sub

        ''' <summary>
        ''' Checks the three dates in order and returns False at the first difference. The argument
        ''' must not be Nothing, because its properties are read directly. Whether two absent dates
        ''' match is decided by FunctionsApplication.IsEquals.
        ''' </summary>
        Friend Function EstIdentique(datesProduit As DateProduit) As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            'contrôle DateCreation
            If Not FunctionsApplication.IsEquals(_dateCreation, datesProduit.DateCreation) Then Return False

            'contrôle DateModification
            If Not FunctionsApplication.IsEquals(_dateModification, datesProduit.DateModification) Then Return False

            'contrôle DateDerniereUtilisation
            If Not FunctionsApplication.IsEquals(_dateDerniereUtilisation, datesProduit.DateDerniereUtilisation) Then Return False

            Return True
        End Function

#End Region

#Region "ICloneable Membres"

        '
        ''' <summary>
        ''' Duplique le produit.
        ''' <para>- Cette méthode (Clone) est nécessaire afin de pouvoir dupliquer les objets Infrastructure. C'est la pratique Microsoft à adopter dès que l'on veut dupliquer un objet.</para>
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' Every field is a Nullable(Of Date) value, so this shallow copy is independent. A
            ' later MettreAJourDateModification on either object leaves the other unchanged.
            Return MemberwiseClone()
        End Function

#End Region

    End Class
End Namespace
