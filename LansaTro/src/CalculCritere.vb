' Maps one row of the CALCUL_CRITERE table through LINQ to SQL attributes: a criterion value held
' for one calculation, user and user region, and linked to its Critere by Code_critere. Most
' property setters raise change notification through OnPropertyChanged, and most of those do so
' only when IsEquals reports a new value. Valeur is rounded to nbDecimales places when that count
' is set. IndexTypeRation keeps a zero-based index in step with Valeur for the ration-type case.
' InitCritere and InitCritereTypeRation set the three flags EstTypeRation, PasTypeRation and
' EstGMQ that mark which kind of criterion the row is, and the second also fixes Valeur and the
' index.
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

<Table(Name:="CALCUL_CRITERE")> _
Public Class CalculCritere
    Inherits CalculCritereCommun

    Private _Code_critere As Integer
    Private _Code_calcul As Integer
    Private _Code_user As Integer
    Private _Code_region_user As Integer
    Private _Valeur As Single
    Private _Statut As Nullable(Of Byte)
    Public _Min As Nullable(Of Single)
    Public _Max As Nullable(Of Single)
    Public _nbDecimales As Nullable(Of Integer)

    Private _CritereX As EntityRef(Of Critere)

    Private _estTypeRation As Boolean
    Private _estGMQ As Boolean
    Private _pasTypeRation As Boolean
    Private _indexTypeRation As Integer
    Private _typeRationDisponible As Boolean = True
    Private _etat As New Etat()

#Region "Propriétés"
    ''' <summary>
    ''' Code_critere is one of four key columns, so a row is identified by criterion, calculation,
    ''' user and user region together.
    ''' </summary>
    <Column(Storage:="_Code_critere", IsPrimaryKey:=True)> _
    Public Property Code_critere() As Integer
        Get
            Return Me._Code_critere
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_critere, value) Then
                Me._Code_critere = value
                Me.OnPropertyChanged("Code_critere")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_calcul", IsPrimaryKey:=True)> _
    Public Property Code_calcul() As Integer
        Get
            Return Me._Code_calcul
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_calcul, value) Then
                Me._Code_calcul = value
                Me.OnPropertyChanged("Code_calcul")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_user", IsPrimaryKey:=True)> _
    Public Property Code_user() As Integer
        Get
            Return Me._Code_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_user, value) Then
                Me._Code_user = value
                Me.OnPropertyChanged("Code_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Code_region_user", IsPrimaryKey:=True)> _
    Public Property Code_region_user() As Integer
        Get
            Return Me._Code_region_user
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(Me._Code_region_user, value) Then
                Me._Code_region_user = value
                Me.OnPropertyChanged("Code_region_user")
            End If
        End Set
    End Property

    <Column(Storage:="_Valeur", CanBeNull:=False)> _
    Public Overrides Property Valeur() As Single
        Get
            Return Me._Valeur
        End Get
        Set(ByVal value As Single)
            If Not IsEquals(Me._Valeur, value) Then
                If Not IsNothing(Me.nbDecimales) Then
                    ' Rounds through Double with Math.Round, which rounds midpoints to even, and
                    ' converts through strings in the current culture. Example: with nbDecimales
                    ' 2, the value 3.14159 is stored as 3.14. IsEquals compares the unrounded
                    ' input with the stored rounded value, so setting 3.14159 again still passes
                    ' the check and notifies again.
                    Me._Valeur = Single.Parse(CStr(Math.Round(CDbl(Single.Parse(CStr(value))), Integer.Parse(CStr(nbDecimales.Value)))))
                Else
                    Me._Valeur = value
                End If
                Me.OnPropertyChanged("Valeur")
            End If
        End Set
    End Property


    <Column(Storage:="_Statut")> _
    Public Property Statut() As Nullable(Of Byte)
        Get
            Return Me._Statut
        End Get
        Set(ByVal value As Nullable(Of Byte))
            ' Unlike the other mapped properties, Statut is stored without an equality check and
            ' raises no change notification.
            Me._Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Min, Max and nbDecimales carry no Column attribute, so LINQ to SQL neither loads nor saves
    ''' them; they hold only what the program assigns.
    ''' </summary>
    Public Overrides Property Min() As Nullable(Of Single)
        Get
            Return Me._Min
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(Me._Min, value) Then
                Me._Min = value
                Me.OnPropertyChanged("Min")
            End If
        End Set
    End Property

    Public Overrides Property Max() As Nullable(Of Single)
        Get
            Return Me._Max
        End Get
        Set(ByVal value As Nullable(Of Single))
            If Not IsEquals(Me._Max, value) Then
                Me._Max = value
                Me.OnPropertyChanged("Max")
            End If
        End Set
    End Property

    Public Property nbDecimales() As Nullable(Of Integer)
        Get
            Return Me._nbDecimales
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not IsEquals(Me._nbDecimales, value) Then
                Me._nbDecimales = value
                Me.OnPropertyChanged("nbDecimales")
            End If
        End Set
    End Property

    <Association(Storage:="_CritereX", ThisKey:="Code_critere")> _
    Public Property CritereX() As Critere
        Get
            ' Returns the Critere reached through the association on Code_critere, or Nothing when
            ' none is associated.
            Return Me._CritereX.Entity
        End Get
        Set(ByVal value As Critere)
            Me._CritereX.Entity = value
        End Set
    End Property

    Public Property EstTypeRation() As Boolean
        Get
            Return Me._estTypeRation
        End Get
        Set(ByVal value As Boolean)
            Me._estTypeRation = value
            Me.OnPropertyChanged("EstTypeRation")
        End Set
    End Property

    Public Property EstGMQ() As Boolean
        Get
            Return Me._estGMQ
        End Get
        Set(ByVal value As Boolean)
            Me._estGMQ = value
            Me.OnPropertyChanged("EstGMQ")
        End Set
    End Property

    Public Property PasTypeRation() As Boolean
        Get
            Return Me._pasTypeRation
        End Get
        Set(ByVal value As Boolean)
            Me._pasTypeRation = value
            Me.OnPropertyChanged("PasTypeRation")
        End Set
    End Property

    Public Property IndexTypeRation() As Integer
        Get
            Return Me._indexTypeRation
        End Get
        Set(ByVal value As Integer)
            Me._indexTypeRation = value
            ' Writes the field directly, so Valeur is not rounded here and no "Valeur"
            ' notification is raised. Index 0 gives Valeur 1, and index 1 gives Valeur 2.
            _Valeur = value + 1
            Me.OnPropertyChanged("IndexTypeRation")
        End Set
    End Property

    Public Property TypeRationDisponible() As Boolean
        Get
            Return Me._typeRationDisponible
        End Get
        Set(value As Boolean)
            Me._typeRationDisponible = value
            Me.OnPropertyChanged("TypeRationDisponible")
        End Set
    End Property

    Public Property Etat() As Etat
        Get
            Return Me._etat
        End Get
        Set(ByVal value As Etat)
            Me._etat = value
        End Set
    End Property
#End Region

    Public Sub InitCritere()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        ' Marks the row as an ordinary criterion, neither the ration type nor GMQ.
        EstTypeRation = False
        PasTypeRation = True
        EstGMQ = False
    End Sub

    Public Sub InitCritereTypeRation(TypeRationChoisi As Boolean, valCalcul As CalculCritere, ByRef RationBiPhase As Boolean)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod())
        EstTypeRation = True
        PasTypeRation = False
        EstGMQ = False
        If TypeRationChoisi Then
            TypeRationDisponible = False
            ' RationBiPhase is ByRef and this code only ever sets it to True. A True passed in by
            ' the caller therefore stays True even when valCalcul is Nothing or its Valeur is not
            ' 2.
            If Not IsNothing(valCalcul) AndAlso valCalcul.Valeur = 2 Then
                RationBiPhase = True
            End If

            If RationBiPhase Then
                Valeur = 2
            Else
                Valeur = 1
            End If

            ' Gives index 1 for a two-phase ration and index 0 otherwise. The IndexTypeRation
            ' setter then writes the same value back into _Valeur.
            IndexTypeRation = CInt(Valeur - 1)
        Else
            TypeRationDisponible = True
            ' Derives the index from the current Valeur. CInt rounds halves to even, so Valeur 1.5
            ' gives index 0, and the setter then rewrites Valeur as 1.
            IndexTypeRation = CInt(Valeur - 1)
        End If
    End Sub

    Public Overrides Function GetCode() As Integer
        Return Code_critere
    End Function

    Public Overrides Function GetNomTraduction() As String
        ' Depends on CritereX being loaded; with no associated Critere, the member access throws
        ' NullReferenceException.
        Return Me.CritereX.NomTraduction
    End Function

    ' The criteria ProductionPermisePolaris reads: PL and GMQ, as its RenvoieValeurCritere does.
    Public Enum eCodeCritere
        ''' <summary>
        ''' The values come from Declarations.CodesCriteres, so a member can be compared directly
        ''' with Code_critere or the result of GetCode.
        ''' </summary>
        Production_Permise_PL = Declarations.CodesCriteres.PLRationDeBase
        Production_Permise_GMQ = Declarations.CodesCriteres.GMQ
    End Enum
End Class
