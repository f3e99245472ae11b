' Maps a national CDC record for one country through the overridable members of EvremexCDCCommun,
' and supports comparing and copying two instances during editing. EstEgal checks the identifying
' and displayed fields, the production statuses and the nutrient bounds against another instance,
' and returns False at the first difference. CopyFrom overwrites this instance from another one
' through reflection.
Imports System.ComponentModel
Imports System.Data.Linq.Mapping
Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' Row of EVREMEX_CDC_NATIONAL, keyed by national code and country.
''' </summary>
<Table(Name:="EVREMEX_CDC_NATIONAL")>
Public Class EvremexCDCNational
    Inherits EvremexCDCCommun

    Private _Code_evremex_CDC_national As Integer
    ''' <summary>
    ''' This overrides the base Code_evremex_CDC but maps to the column
    ''' Code_evremex_CDC_national.
    ''' </summary>
    <Column(Storage:="_Code_evremex_CDC_national", IsPrimaryKey:=True, Name:="Code_evremex_CDC_national")>
    Public Overrides Property Code_evremex_CDC() As Integer
        Get
            Return _Code_evremex_CDC_national
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_evremex_CDC_national, value) Then
                _Code_evremex_CDC_national = value
                ' The notification uses the base property name rather than the column name, so
                ' anything bound to Code_evremex_CDC sees the change.
                OnPropertyChanged("Code_evremex_CDC")
            End If
        End Set
    End Property

    Private _Code_pays As Integer
    <Column(Storage:="_Code_pays", IsPrimaryKey:=True)>
    Public Property Code_pays() As Integer
        Get
            Return _Code_pays
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_pays, value) Then
                _Code_pays = value
                OnPropertyChanged("Code_pays")
            End If
        End Set
    End Property

    Private _cdc_ration As Boolean
    <Column(Storage:="_cdc_ration", IsPrimaryKey:=False, CanBeNull:=False)>
    Public Overrides Property CDC_ration() As Boolean
        Get
            Return Me._cdc_ration
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_cdc_ration, value) Then
                _cdc_ration = value
                OnPropertyChanged("CDC_ration")
            End If
        End Set
    End Property

    Private _Nom As String
    <Column(Storage:="_Nom")>
    Public Overrides Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")
                OnElementChanged()
            End If
        End Set
    End Property

    Private _Affiche As Boolean
    <Column(Storage:="_Affiche", CanBeNull:=False)>
    Public Overrides Property Affiche() As Boolean
        Get
            Return _Affiche
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Affiche, value) Then
                _Affiche = value
                OnPropertyChanged("Affiche")
                OnElementChanged()
            End If
        End Set
    End Property

    Private _Statut As System.Nullable(Of Byte)
    <Column(Storage:="_Statut")>
    Public Overrides Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(ByVal value As Byte?)
            _Statut = value
        End Set
    End Property

    Friend Overrides ReadOnly Property GetNomTableBase() As String
        Get
            ' This must match the Table attribute name; changing one without the other makes the
            ' two disagree.
            Return "EVREMEX_CDC_NATIONAL"
        End Get
    End Property

    Friend Function EstEgal(ByVal elementSource As EvremexCDCNational) As Boolean
        If Not elementSource.Code_evremex_CDC = Code_evremex_CDC Then Return False
        ' VB string equality treats Nothing and an empty string as equal, so a name changed from
        ' Nothing to empty counts as unchanged.
        If Not elementSource.Nom = Nom Then Return False
        If Not elementSource.Affiche = Affiche Then Return False

        ' A False result from EstStatutChange over the two production lists, called with True,
        ' makes the records unequal.
        If Not EstStatutChange(elementSource.ListeProductions, Me.ListeProductions, True) Then Return False

        ' Nutrients are compared by position and only when both lists exist. There is no count
        ' check, so the two lists must hold the same nutrients in the same order, and Me must have
        ' at least as many entries as the source.
        If Not IsNothing(elementSource.ListeNutriments) AndAlso Not IsNothing(Me.ListeNutriments) Then
            For index = 0 To elementSource.ListeNutriments.Count - 1
                ' Object.Equals on boxed Single? values treats two missing bounds as equal, and a
                ' missing bound against 2.5 as different.
                If Not Object.Equals(elementSource.ListeNutriments(index).Mini, Me.ListeNutriments(index).Mini) Then Return False
                If Not Object.Equals(elementSource.ListeNutriments(index).Maxi, Me.ListeNutriments(index).Maxi) Then Return False
            Next
        End If

        Return True
    End Function

    Public Sub CopyFrom(ByRef origin As EvremexCDCNational)
        If Not IsNothing(origin) Then
            Dim pi() As PropertyInfo

            ' GetProperties without flags returns only the public properties of origin's runtime
            ' type. The Friend GetNomTableBase is therefore left out, while the key columns are
            ' copied, so this instance takes on origin's row identity.
            pi = origin.GetType.GetProperties

            For Each p In pi
                ' Each property is set inside its own Try, so a setter that throws is skipped
                ' silently and the rest are still copied. Reference-typed values are assigned as
                ' the same objects, not duplicated.
                Try
                    If p.CanWrite Then p.SetValue(Me, p.GetValue(origin, Nothing), Nothing)
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

End Class
