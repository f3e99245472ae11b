''' <summary>A farmer read from the Heracles customer file.</summary>
Public Class TableauHeracles
    Public Property Code_eleveur As String
    Public Property Code_client As String
    Public Property Nom As String
    Public Property Prenom As String
    Public Property Type_eleveur As String
    Public Property Nom_exploitation As String
    Public Property Adresse As String
    Public Property CP As String
    Public Property Ville As String
    Public Property No_tel As String
    Public Property No_fax As String
End Class

''' <summary>A contact of a farmer read from the Heracles contacts file.</summary>
Public Class TableauHeraclesContacts
    Public Property Code_eleveur As String
    Public Property Nom As String
    Public Property Prenom As String
    Public Property Email As String
End Class
