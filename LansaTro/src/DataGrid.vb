''' <summary>
''' Column Config
''' </summary>
Public Class ColumnConfig

    'Colonnes
    Private _Columns As IEnumerable(Of Column)
    ''' <summary>
    ''' Columns to display, stored exactly as given with no copy or null check, so consumers
    ''' enumerate the caller's own sequence.
    ''' </summary>
    Public Property Columns() As IEnumerable(Of Column)
        Get
            Return _Columns
        End Get

        Set(ByVal value As IEnumerable(Of Column))
            _Columns = value
        End Set
    End Property
End Class
''' <summary>
''' Colonne DataGrid
''' </summary>
Public Class Column

    'Libelle colonne
    Private _Header As String
    ''' <summary>
    ''' Text shown as the column title.
    ''' </summary>
    Public Property Header() As String
        Get
            Return _Header
        End Get

        Set(ByVal value As String)
            _Header = value
        End Set
    End Property

    'Champ associé
    Private _DataField As String
    ''' <summary>
    ''' Name of the field on each bound item whose value fills this column; it is stored as given
    ''' and not checked against any type.
    ''' </summary>
    Public Property DataField() As String

        Get
            Return _DataField
        End Get

        Set(ByVal value As String)
            _DataField = value
        End Set
    End Property

End Class
