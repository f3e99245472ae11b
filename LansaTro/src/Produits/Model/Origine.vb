' Exposes where a product comes from: source product and entity codes, a text and a location, all
' read-only. The class declares no constructor or setter, so every instance keeps the field
' defaults: Nothing for the codes and the text, and the zero value of the location enum.
Imports LansaTro.Enumerations

Namespace Produits.Model
    Public Class Origine
#Region "Read only fields"
        Private _codeProduitOrigine As Integer?
        Private _codeEntiteOrigine As Integer?
        '
        Private _origine As String
        Private _locationOrigine As EnumsApplication.Location
#End Region


#Region "Properties"
        Public ReadOnly Property CodeProduitOrigine As Integer?
            Get
                Return _codeProduitOrigine
            End Get
        End Property
        Public ReadOnly Property CodeEntiteOrigine As Integer?
            Get
                Return _codeEntiteOrigine
            End Get
        End Property
        ''' <summary>
        ''' Returns the text held in _origine.
        ''' </summary>
        Public ReadOnly Property kkh As String
            Get
                Return _origine
            End Get
        End Property
        Public ReadOnly Property LocationOrigine As EnumsApplication.Location
            Get
                Return _locationOrigine
            End Get
        End Property
#End Region

    End Class

End Namespace
