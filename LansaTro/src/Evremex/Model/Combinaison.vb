' Holds the combination being edited (workshop, base, mixes, formula, packaging and nutriments)
' and turns setter changes into events. Atelier, Base, Mixes and Conditionnement raise
' CombinaisonChanged with a property name. Atelier, Base and Mixes also raise FormuleChanged; for
' Atelier and Base this happens only when the new value is not comparable to the old one.
' RenvoieNomMix builds a name from the base and the sorted mix codes. EstIdentique compares with
' another instance, and ChargerListeNutriments fetches nutriments through the injected repository.
Imports LansaTro.Evremex.Repository

Namespace Evremex.Model
Public Class Combinaison
    Implements ICloneable

    Private ReadOnly _repository As IEvremexRepository
    Private _atelier As Atelier
    Private _base As Base
    Private _ListeNutriments As List(Of Nutriment)
    Private _codeFormule As Integer
    Private _mixes As New List(Of Mix)
    Private _formule As Formule
    Private _conditionnement As Conditionnement

    ''' <summary>
    ''' Carries the changed property's name, e.g. "Atelier", "Base", "EstBaseChoisi", "ListeMixes"
    ''' or "Conditionnement".
    ''' </summary>
    Public Event CombinaisonChanged(ByVal name As String)
    Public Event FormuleChanged(ByVal typeChangement As TypeChangement)

    Public Sub New(ByVal repository As Repository.IEvremexRepository)
        _repository = repository
    End Sub

    Public Property Atelier As Atelier
        Get
            Return Me._atelier
        End Get
        Set(value As Atelier)
            If Not IsEquals(_atelier, value) Then
                Dim rechargerFormule As Boolean = False
                ' Checked before the assignment because it needs both the old and the new value.
                ' CombinaisonChanged fires on every change, FormuleChanged only when this
                ' comparison fails.
                If Not CompareHelper.IsComparable(_atelier, value) Then
                    rechargerFormule = True
                End If
                _atelier = value
                ' GetCurrentMethod inside the setter yields "set_Atelier"; RenvoieNomMethode
                ' strips the prefix to give "Atelier".
                OnCombinaisonChanged(RenvoieNomMethode(System.Reflection.MethodInfo.GetCurrentMethod().Name))

                If rechargerFormule Then
                    RaiseEvent FormuleChanged(TypeChangement.Atelier)
                End If

            End If
        End Set
    End Property

    Public Property Base As Base
        Get
            Return _base
        End Get
        Set(value As Base)
            If Not IsEquals(Me._base, value) Then
                If Not IsEquals(_base, value) Then
                    Dim rechargerFormule As Boolean = False
                    If Not CompareHelper.IsComparable(_base, value) Then
                        rechargerFormule = True
                    End If
                    _base = value
                    OnCombinaisonChanged(RenvoieNomMethode(System.Reflection.MethodInfo.GetCurrentMethod().Name))

                    ' Clearing the base raises only "Base"; "EstBaseChoisi" and FormuleChanged
                    ' require a non-null new base.
                    If Not IsNothing(_base) Then
                        OnCombinaisonChanged("EstBaseChoisi")

                        If rechargerFormule Then
                            RaiseEvent FormuleChanged(TypeChangement.Base)
                        End If

                    End If
                End If
            End If
        End Set
    End Property

    Public Property ListeNutriments As List(Of Nutriment)
        Get
            Return _ListeNutriments
        End Get
        Set(value As List(Of Nutriment))
            _ListeNutriments = value
        End Set
    End Property

    Public Property CodeFormule As Integer
        Get
            Return _codeFormule
        End Get
        Set(value As Integer)
            If Not IsEquals(_codeFormule, value) Then
                _codeFormule = value
                Return
            End If
        End Set
    End Property

    Public ReadOnly Property CodeBase As Integer?
        Get
            ' Nothing when no base is set, otherwise the base's Code wrapped as a nullable.
            Return If(IsNothing(Me.Base), Nothing, New Integer?(Me.Base.Code))
        End Get
    End Property


    Public Property Mixes As List(Of Mix)
        Get
            Return _mixes
        End Get
        Set(value As List(Of Mix))
            ' Replacing the list raises both events; adding to or removing from the current list
            ' in place raises neither.
            If Not IsEquals(_mixes, value) Then
                _mixes = value
                OnCombinaisonChanged("ListeMixes")
                RaiseEvent FormuleChanged(TypeChangement.Mix1)
            End If
        End Set
    End Property



    ''' <summary>
    ''' Unlike the other setters, this one raises no event, so listeners are not told of a formula
    ''' change.
    ''' </summary>
    Public Property Formule As Formule
        Get
            Return _formule
        End Get
        Set(value As Formule)
            _formule = value
        End Set
    End Property

    Public Property Conditionnement As Conditionnement
        Get
            Return _conditionnement
        End Get
        Set(value As Conditionnement)
            If Not IsEquals(_conditionnement, value) Then
                _conditionnement = value
                OnCombinaisonChanged(RenvoieNomMethode(System.Reflection.MethodInfo.GetCurrentMethod().Name))
            End If
        End Set
    End Property

    Public Function RenvoieNomMix() As String
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(Me.Base) Then
            Return ""
        Else
            Dim NomMix As String = Me.Base.Nom
            ' Without a formula, the name is just the base name.
            If Not IsNothing(Formule) Then

                ' Mixes are sorted by Code and padded with "0" up to ConfigMineral.MaxMixes();
                ' mixes beyond that count are left out. Example: base name "B", mix codes 3 and 1
                ' and a limit of 3 give "B130".
                Dim Liste As List(Of Mix) = (From x As Mix In Me.Mixes Order By x.Code).ToList
                For i = 0 To ConfigMineral.MaxMixes() - 1
                    If Liste.Count > i Then
                        NomMix &= Liste.Item(i).Code.ToString
                    Else
                        NomMix &= "0"
                    End If
                Next
                Return NomMix
            Else
                Return NomMix
            End If
        End If
    End Function

    Private Sub OnCombinaisonChanged(nomMethode As String)
        RaiseEvent CombinaisonChanged(nomMethode)

    End Sub
    Private Function RenvoieNomMethode(nomMethode As String) As String
        nomMethode = Replace(nomMethode, "set_", "")
        Return nomMethode
    End Function

    ''' <summary>
    ''' Only Atelier, Base, Conditionnement and Formule are compared, through
    ''' CompareHelper.IsComparable; Mixes, CodeFormule and ListeNutriments do not affect the result.
    ''' A null argument gives False.
    ''' </summary>
    Friend Function EstIdentique(combinaisonEvremexInitialState As Combinaison) As Boolean
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        If IsNothing(combinaisonEvremexInitialState) Then
            Return False
        ElseIf Not CompareHelper.IsComparable(Me.Atelier, combinaisonEvremexInitialState.Atelier) Then
            Return False
        ElseIf Not CompareHelper.IsComparable(Me.Base, combinaisonEvremexInitialState.Base) Then
            Return False
        ElseIf Not CompareHelper.IsComparable(Me.Conditionnement, combinaisonEvremexInitialState.Conditionnement) Then
            Return False
        ElseIf Not CompareHelper.IsComparable(Me.Formule, combinaisonEvremexInitialState.Formule) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is shallow: the copy shares the Mixes and ListeNutriments lists, the
        ' repository and every referenced object.
        Return MemberwiseClone()
    End Function
    Public Sub ChargerListeNutriments()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Replaces ListeNutriments with whatever the repository returns for the current Base and
        ' Formule; no change event is raised.
        ListeNutriments = _repository.NutrimentsRepository.GetListNutriments(Base, Formule)
    End Sub

End Class
End Namespace
