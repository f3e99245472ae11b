' Builds one mix-selection slot. The constructor stores the base, the formulas and the mix
' catalogue, reselects a given mix by its code, and names the slot from its 1-based index. It then
' calls InitListeMixes, which uses the previous formula code to keep only formulas of the same
' base that contain all its non-zero digits. The other mix codes of those formulas become the
' mixes offered for this slot. MixChoisi raises SelectionChanged on a real change, and
' SupprimerMixCommand clears the selection through that same setter.
Imports LansaTro.Evremex.Model

Namespace Evremex.Model
Public Class ChoixMix

    Private _listeFormules As List(Of Formule)
    Private _listeMixes As List(Of Mix)
    Private _base As Base
    ''' <summary>
    ''' Formula code whose non-zero decimal digits are read as mix codes already chosen;
    ''' InitListeMixes filters formulas and mixes on them.
    ''' </summary>
    Private _codeFormulePrecedent As Integer

    Public Event SelectionChanged()
    Public Event ElementSupprime()


    Public Sub New(base As Base, listeFormules As List(Of Formule), listeMixes As List(Of Mix), ByVal codeFormulePrecedent As Integer, ByVal index As Integer, mix As Mix)
        _listeFormules = listeFormules
        _base = base
        _codeFormulePrecedent = codeFormulePrecedent
        _listeMixes = listeMixes
        ' The mix is looked up by Code, so _mixChoisi refers to the catalogue instance rather than
        ' the passed object. It is set on the field, so no SelectionChanged fires during
        ' construction. If no code matches, nothing is selected.
        If Not IsNothing(mix) Then
            For Each mixIteration In _listeMixes
                If mixIteration.Code = mix.Code Then
                    _mixChoisi = mixIteration
                    Exit For
                End If
            Next
        End If

        ' The label number is index + 1, so index 0 gives a label ending in 1.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            _nomChoix = GestionTraduction.TraduireIcownic("Option") & " " & index + 1
        Else
            _nomChoix = GestionTraduction.TraduireSandifeed("Mix") & " " & index + 1
        End If

        ' Must run last, because it reads _listeFormules, _base and _codeFormulePrecedent assigned
        ' above.
        InitListeMixes()
    End Sub


    Private _nomChoix As String
    Public Property NomChoix As String
        Get
            Return _nomChoix
        End Get
        Set(value As String)
            _nomChoix = value
        End Set
    End Property

    Private _choixDisponible As Boolean
    Public Property ChoixDisponible As Boolean
        Get
            Return _choixDisponible
        End Get
        Set(value As Boolean)
            _choixDisponible = value
        End Set
    End Property

    Private _listeMixesDispo As List(Of Mix)
    Public Property ListeMixesDispo As List(Of Mix)
        Get
            Return _listeMixesDispo
        End Get
        Set(value As List(Of Mix))
            _listeMixesDispo = value
        End Set
    End Property

    Private _mixChoisi As Mix
    Public Property MixChoisi As Mix
        Get
            Return _mixChoisi
        End Get
        Set(value As Mix)
            ' Assigning a value equal per IsEquals leaves the field unchanged and raises no event.
            If Not IsEquals(_mixChoisi, value) Then
                _mixChoisi = value
                RaiseEvent SelectionChanged()
            End If
        End Set
    End Property

    Private _supprimerMixCommand As System.Windows.Input.ICommand
    Public ReadOnly Property SupprimerMixCommand As System.Windows.Input.ICommand
        Get
            ' Created on first read and reused afterwards, so bindings always see one command
            ' instance.
            If IsNothing(_supprimerMixCommand) Then
                _supprimerMixCommand = New RelayCommand(AddressOf SupprimerMix)
            End If
            Return _supprimerMixCommand
        End Get
    End Property


    Private Sub InitListeMixes()
        Dim listeCodesPresents As New List(Of Integer)
        ' Example: previous code 2010 gives the digits 0,0,1,2 after sorting; zeros are dropped
        ' below, so codes 1 and 2 are excluded.
        Dim listeCaract As List(Of Char) = _codeFormulePrecedent.ToString().ToCharArray().ToList()
        listeCaract.Sort()
        Dim listeCodesFutur As New List(Of Integer)
        Dim listeCodeExclus As New List(Of Integer)
        For Each carac In listeCaract
            If Val(carac) <> 0 Then
                listeCodeExclus.Add(Val(carac))
            End If
        Next
        Dim codeFormulePrecedent As String = _codeFormulePrecedent.ToString().Replace("0", "")

        For Each formuleIteration In _listeFormules
            If formuleIteration.CodeBase = _base.Code Then
                Dim formuleTrouvee As Boolean = True
                For Each codeExclus In listeCodeExclus
                    ' This is a substring match on the formula code's text, so a formula is kept
                    ' only if every excluded digit appears somewhere in it. With no excluded
                    ' codes, every formula of the base passes. E.g. with exclusions 1 and 2,
                    ' formula 1204 passes and 1304 fails.
                    If Not formuleIteration.CodeFormule.ToString.Contains(codeExclus.ToString()) Then
                        formuleTrouvee = False
                        Exit For
                    End If
                Next
                If formuleTrouvee = True Then
                    For Each mixFormule In formuleIteration.ListeMixes
                        ' Codes already collected or already in the previous formula are skipped,
                        ' so each offered code appears once; for formula 1204 above, only 4 is
                        ' added.
                        If Not listeCodesPresents.Contains(mixFormule.Code) AndAlso Not listeCodeExclus.Contains(mixFormule.Code) Then
                            listeCodesPresents.Add(mixFormule.Code)
                        End If
                    Next
                End If
            End If
        Next

        ListeMixesDispo = New List(Of Mix)

        ' Zero codes are ignored; each remaining code maps to the first catalogue mix with that
        ' Code.
        For Each codeMix As Integer In listeCodesPresents
            If codeMix <> 0 Then
                ListeMixesDispo.Add((From source In _listeMixes Where source.Code = codeMix Select source).FirstOrDefault)
            End If

        Next
        ' ChoixDisponible only ever becomes True here; an empty list leaves it at its previous
        ' value, which is False for a new instance.
        If ListeMixesDispo.Count > 0 Then
            ChoixDisponible = True
        End If
    End Sub

    Public Sub SupprimerMix()
        Logger.EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
        ' Goes through the MixChoisi setter, so SelectionChanged fires when a mix was selected.
        Me.MixChoisi = Nothing
    End Sub

End Class
End Namespace
