' Holds a single name string for a ration group, read and written through Name without any checks.
Imports LansaTro.WcfServiceIxnotecTest

Public Class GroupRation
  Private _name As String

#Region "Constructeur"
  Public Sub New()

  End Sub
#End Region
#Region "Propriétés"
  Public Property Name As String
    Get
      Return _name
    End Get
    Set(value As String)
      _name = value
    End Set
  End Property
#End Region


End Class
