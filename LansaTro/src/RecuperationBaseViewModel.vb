''' <summary>
''' Choice of the customer bases to download: a region, one of its technicians, then the bases
''' saved in that technician's folder on the server.
''' </summary>
Public Class RecuperationBaseViewModel
    Inherits MyBaseViewModel

    Public ReadOnly Property ListeRegions As List(Of Region) = RegionModel.GetListeElements()
    Public Property ListeTechniciens As List(Of Technicien)
    Public Property ListeBases As New List(Of BaseTechnicien)
    ''' <summary>The chosen technician's folder under /clients/.</summary>
    Public Property SousDossier As String = ""

    Private _regionChoisie As Region
    Public Property RegionChoisie As Region
        Get
            Return _regionChoisie
        End Get
        Set(value As Region)
            _regionChoisie = value
            ListeTechniciens = If(IsNothing(value), New List(Of Technicien), TechnicienModel.GetListeElementsByRegion(False, value.Code_region))
            TechnicienChoisi = Nothing
            OnPropertyChanged("RegionChoisie")
            OnPropertyChanged("ListeTechniciens")
        End Set
    End Property

    Private _technicienChoisi As Technicien
    Public Property TechnicienChoisi As Technicien
        Get
            Return _technicienChoisi
        End Get
        Set(value As Technicien)
            _technicienChoisi = value
            SousDossier = If(IsNothing(value), "", TechnicienViewModel.GetSousDossierTechnicien(value.NomPrenom))
            ListeBases = If(IsNothing(value), New List(Of BaseTechnicien), TechnicienViewModel.GetListeBasesTechnicien(SousDossier))
            OnPropertyChanged("TechnicienChoisi")
            OnPropertyChanged("ListeBases")
        End Set
    End Property

    ''' <summary>The file names of the bases ticked in the list.</summary>
    Public ReadOnly Property RenvoieListeARecuperer As List(Of String)
        Get
            Return ListeBases.Where(Function(b) b.Etat.EstSelectionne).Select(Function(b) b.Nom).ToList()
        End Get
    End Property
End Class
