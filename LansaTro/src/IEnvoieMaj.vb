''' <summary>One way of sending a prepared update (by mail, to the site, to a file).</summary>
Public Interface IEnvoieMaj
    Sub EnvoieMaj(ByVal preparation As PreparationMaj, ByVal destinationMAJ As Declarations.Location, ByVal typeMaj As ITypeMAJ)
End Interface
