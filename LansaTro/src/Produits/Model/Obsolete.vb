' Tracks whether a product is archived and when. After construction, only Archiver and Desarchiver
' change the flag and the date, and each sets both together.
Namespace Produits.Model
    Public Class Obsolete

#Region "Read/Write fields"
        Private _estObsolete As Boolean
        Private _dateArchivage As Date?
#End Region

#Region "Constructeur"
        Public Sub New(obsolete As Boolean, dateArchivage As Date?)
            _estObsolete = obsolete
            _dateArchivage = dateArchivage
        End Sub
#End Region

#Region "Properties"
        Public ReadOnly Property EstObsolete As Boolean
            Get
                Return _estObsolete
            End Get
        End Property
        '
        Public ReadOnly Property DateArchivage As Date?
            Get
                Return _dateArchivage
            End Get
        End Property
#End Region

#Region "Méthodes publiques"
        '
        Public Sub Archiver()
            _estObsolete = True
            ' Uses local time. Calling Archiver again overwrites the earlier archive date.
            _dateArchivage = DateTime.Now
        End Sub
        '
        Public Sub Desarchiver()
            _estObsolete = False
            ' Clearing the date means an unarchived product reports no archive date.
            _dateArchivage = Nothing
        End Sub
#End Region

    End Class
End Namespace
