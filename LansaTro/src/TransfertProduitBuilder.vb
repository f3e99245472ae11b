''' <summary>
''' Fluent builder that prepares a TransfertProduit and then starts it. Each Set method writes one
''' field of the wrapped transfert and returns the same builder, so calls can be chained. The base
''' never creates the transfert, so each concrete subclass constructor must do it before any setter
''' runs. The four subclasses differ only in the TransfertProduit subtype they create, and that
''' subtype fixes the destination level. Callers finish with LancerTransfert or convert the builder
''' to TransfertProduit.
''' </summary>
Public MustInherit Class TransfertProduitBuilder

    ''' <summary>
    ''' Assigned in each subclass constructor; every setter, the conversion and LancerTransfert act
    ''' on this one instance.
    ''' </summary>
    Friend Property transfert As TransfertProduit

    Public Function SetSource(ByVal source As ProduitCommun) As TransfertProduitBuilder
        transfert.source = source
        Return Me
    End Function

    Public Function SetDestination(ByVal destination As ProduitCommun) As TransfertProduitBuilder
        transfert.destination = destination
        Return Me
    End Function

    Public Function SetLogger(ByVal logger As MajLogger) As TransfertProduitBuilder
        transfert.myLogger = logger
        Return Me
    End Function

    Public Function SetNutrimentsDestination(ByVal listeNutrimentsDestination As List(Of Nutriment)) As TransfertProduitBuilder
        transfert.listeNutrimentsDestination = listeNutrimentsDestination
        Return Me
    End Function

    Public Function SetMajAutomatique(ByVal majAutomatique As Boolean) As TransfertProduitBuilder
        transfert.majAutomatique = majAutomatique
        Return Me
    End Function

    Public Function SetProduitFetiche(ByVal produitFetiche As Boolean) As TransfertProduitBuilder
        transfert.produitFetiche = produitFetiche
        Return Me
    End Function

    Public Function SetMajPrix(ByVal majPrix As Boolean) As TransfertProduitBuilder
        transfert.majPrix = majPrix
        Return Me
    End Function

    Public Function SetRegionSource(ByVal regionSource As Region) As TransfertProduitBuilder
        transfert.regionSource = regionSource
        Return Me
    End Function

    ''' <summary>
    ''' Hands back the configured transfert itself rather than a copy, so later Set calls on the
    ''' builder still change the object the caller holds.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal tr As TransfertProduitBuilder) As TransfertProduit
        Return tr.transfert
    End Operator
    ''' <summary>
    ''' Runs the transfer with whatever has been set; fields whose setters were not called keep the
    ''' transfert's own values.
    ''' </summary>
    Public Sub LancerTransfert()
        transfert.TransferProduit()
    End Sub

End Class

Public Class TransfertVersProduitNationalBuilder
    Inherits TransfertProduitBuilder

    Public Sub New()
        MyBase.transfert = New TransfertVersProduitNational()
    End Sub

End Class

Public Class TransfertVersProduitRegionalBuilder
    Inherits TransfertProduitBuilder

    Public Sub New()
        MyBase.transfert = New TransfertVersProduitRegional()
    End Sub
End Class

Public Class TransfertVersProduitmondialBuilder
    Inherits TransfertProduitBuilder

    Public Sub New()
        MyBase.transfert = New TransfertVersProduitMondial()
    End Sub
End Class

Public Class TransfertVersProduitEleveurlBuilder
    Inherits TransfertProduitBuilder

    Public Sub New()
        MyBase.transfert = New TransfertVersProduitEleveur()
    End Sub
End Class
