' Represents one regional mix option row of EVREMEX_MIX_REGIONAL, identified by three integer key
' codes. Setters store a value only when IsEquals reports a difference, then raise
' PropertyChanged. The editable fields (Affiche, Nom, Description and both illustration paths)
' also raise ElementChanged, and the two illustration paths also raise IllustrationChanged. Before
' saving, a caller sets IsModification and calls Valide. Valide normalises Nom, rejects empty or
' duplicate names and, when CODE_MODULE_MINERAL is 8, caps displayed options at ten. CopyFrom,
' Clone and EstEgal let an edit copy be made, written back and compared with its source.
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports System.Reflection

Namespace Evremex.DAO
<Table(Name:="EVREMEX_MIX_REGIONAL")> _
Public Class EvremexMixRegional
    Implements INotifyPropertyChanged
    Implements ICloneable
    Implements Interfaces.IParametrageElement

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _Code_evremex_mix_regional As Integer

    ''' <summary>
    ''' First of three primary key columns. LINQ to SQL reads and writes the field named in Storage
    ''' directly, so loading a row does not run this setter or raise any event.
    ''' </summary>
    <Column(IsPrimaryKey:=True, Storage:="_Code_evremex_mix_regional")> _
    Public Property Code_evremex_mix_regional() As Integer
        Get
            Return _Code_evremex_mix_regional
        End Get
        Set(value As Integer)
            If Not IsEquals(_Code_evremex_mix_regional, value) Then
                _Code_evremex_mix_regional = value
                OnPropertyChanged("Code_evremex_mix_regional")
            End If
        End Set
    End Property

    Private _Code_application_jalvelio As Integer

    <Column(IsPrimaryKey:=True, Storage:="_Code_application_jalvelio")> _
    Public Property Code_application_jalvelio() As Integer
        Get
            Return _Code_application_jalvelio
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_application_jalvelio, value) Then
                _Code_application_jalvelio = value
                OnPropertyChanged("Code_application_jalvelio")
            End If
        End Set
    End Property

    Private _Code_region As Integer

    <Column(IsPrimaryKey:=True, Storage:="_Code_region")> _
    Public Property Code_region() As Integer
        Get
            Return _Code_region
        End Get
        Set(ByVal value As Integer)
            If Not IsEquals(_Code_region, value) Then
                _Code_region = value
                OnPropertyChanged("Code_region")
            End If
        End Set
    End Property

    ''' <summary>
    ''' New options start displayed, so a new option is subject to the ten-option check in Valide
    ''' when CODE_MODULE_MINERAL is 8.
    ''' </summary>
    Private _Affiche As Boolean = True

    <Column(Storage:="_Affiche", CanBeNull:=False)> _
    Public Property Affiche() As Boolean
        Get
            Return _Affiche
        End Get
        Set(ByVal value As Boolean)
            If Not IsEquals(_Affiche, value) Then
                _Affiche = value
                OnPropertyChanged("Affiche")

                RaiseEvent ElementChanged()
            End If
        End Set
    End Property

    Private _Nom As String

    <Column(Storage:="_Nom")> _
    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Nom, value) Then
                _Nom = value
                OnPropertyChanged("Nom")

                RaiseEvent ElementChanged()
            End If
        End Set
    End Property

    Private _Description As String
    <Column(Storage:="_Description")> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            If Not IsEquals(_Description, value) Then
                _Description = value
                OnPropertyChanged("Description")

                RaiseEvent ElementChanged()
            End If
        End Set
    End Property


    ''' <summary>
    ''' This property has no Column attribute, so it lives only in memory and is never loaded or
    ''' saved. Changing it still raises ElementChanged and IllustrationChanged like the mapped path.
    ''' </summary>
    Private _dossier_illustration As String = ""
    Public Property Dossier_illustration() As String
        Get
            Return _dossier_illustration
        End Get
        Set(value As String)
            If Not IsEquals(_dossier_illustration, value) Then
                _dossier_illustration = value
                OnPropertyChanged("Dossier_illustration")

                RaiseEvent ElementChanged()
                RaiseEvent IllustrationChanged()
            End If
        End Set
    End Property


    Private _chemin_illustration As String = ""
    <Column(Storage:="_chemin_illustration")> _
    Public Property Chemin_illustration() As String
        Get
            Return _chemin_illustration
        End Get
        Set(value As String)
            If Not IsEquals(_chemin_illustration, value) Then
                _chemin_illustration = value
                OnPropertyChanged("Chemin_illustration")

                RaiseEvent ElementChanged()
                RaiseEvent IllustrationChanged()
            End If
        End Set
    End Property

    Private _Statut As Byte?

    <Column(Storage:="_Statut")> _
    Public Property Statut() As Byte?
        Get
            Return _Statut
        End Get
        Set(value As Byte?)
            _Statut = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False after showing a translated message at the first failed rule. The rules are
    ''' checked in order: non-empty name, unique name, then the option count.
    ''' </summary>
    Public Function Valide() As Boolean Implements Interfaces.IParametrageElement.Valide
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

        ' Nom is rewritten in place through its setter, so the SansAccents, upper-cased, trimmed
        ' form is what gets checked for duplicates and later saved. Listeners also see this
        ' rewrite as a change.
        Me.Nom = Trim(UCase(SansAccents(Me.Nom)))

        If Me.Nom = "" Then
            MsgBox(GestionTraduction.Traduire("Vous devez saisir un nom d'option correct !", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
            Return False
        End If

        ' When editing, finding the name is acceptable only if it belongs to this row. Editing row
        ' 5 named ALPHA returns "5" and passes, while a returned "7" means another row already
        ' owns the name.
        If IsModification Then
            Dim code As String = RenvoieCode(Me.Nom, "EVREMEX_MIX_REGIONAL", "", "", False, True)
            ' The code is compared as text against Code_evremex_mix_regional.ToString.
            If code <> "" And code <> Me.Code_evremex_mix_regional.ToString Then
                MsgBox(GestionTraduction.Traduire("Ce nom est déjà pris!", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        Else
            ' A new row may not reuse any name that RenvoieCode finds.
            If RenvoieCode(Me.Nom, "EVREMEX_MIX_REGIONAL", "", "", False, True) <> "" Then
                MsgBox(GestionTraduction.Traduire("Ce nom est déjà pris!", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
        End If

        ' The ten-option ceiling applies only when CODE_MODULE_MINERAL equals 8 and this option is
        ' displayed. Setting Affiche to False always passes this step.
        If CODE_MODULE_MINERAL = 8 Then
            If Me.Affiche Then
                Return Me.ValiderNombreMixes
            Else
                Return True
            End If
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Counts the options returned by GetListeMixDispo and decides whether this one fits within
    ''' ten.
    ''' </summary>
    Private Function ValiderNombreMixes() As Boolean

        Logger.EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Dim MixDispo As List(Of EvremexMixRegional) = Repository.EvremexRegionalMixRepository.GetListeMixDispo
            Dim possible As Boolean = False

            ' At exactly ten, only an edit of one of those ten passes, since it adds nothing to
            ' the count. A new option is refused. So is an edited one that is not in the list, for
            ' example one being switched back to displayed.
            If MixDispo.Count = 10 Then
                If IsModification Then
                    For Each item As EvremexMixRegional In MixDispo
                        If item.Code_evremex_mix_regional = Me.Code_evremex_mix_regional Then
                            possible = True
                        End If
                    Next
                End If
            ElseIf MixDispo.Count > 10 Then
                ' Above ten, everything is refused, including edits of options already in the
                ' list.
                possible = False
            Else
                possible = True
            End If

            If Not possible Then
                MsgBox(GestionTraduction.Traduire("Vous ne pouvez ajouter que 10 options", False, False, "", EnumsApplication.CodesApplicationJalvelio.Inexistant), MsgBoxStyle.OkOnly, Nothing)
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including one from the repository call, is shown by its message and
            ' counts as invalid.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Compares only the code, Nom, Affiche and Chemin_illustration. Differences in Description,
    ''' Dossier_illustration, the other keys or Statut are ignored.
    ''' </summary>
    Friend Function EstEgal(elementSource As EvremexMixRegional) As Boolean

        If elementSource.Code_evremex_mix_regional <> Me.Code_evremex_mix_regional Then Return False

        ' VB string comparison treats Nothing and "" as equal, so a value left unset on one side
        ' and empty on the other is not counted as a difference.
        If elementSource.Nom <> Me.Nom Then Return False

        If elementSource.Affiche <> Me.Affiche Then Return False

        If elementSource.Chemin_illustration <> Me.Chemin_illustration Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Set by the caller before Valide. It selects the duplicate-name branch and decides whether an
    ''' option already in a full list of ten may pass.
    ''' </summary>
    Private _isModification As Boolean = False
    Public Property IsModification As Boolean Implements Interfaces.IParametrageElement.IsModification
        Get
            Return _isModification
        End Get
        Set(value As Boolean)
            _isModification = value
        End Set
    End Property

    Public Event ElementChanged() Implements Interfaces.IParametrageElement.ElementChanged

    ''' <summary>
    ''' Takes a fresh code from NewCode for this table. The setter raises PropertyChanged if the
    ''' code differs.
    ''' </summary>
    Public Sub SetCodeMix() Implements Interfaces.IParametrageElement.SetCodeMix
        Me.Code_evremex_mix_regional = NewCode("EVREMEX_MIX_REGIONAL")
    End Sub

    ''' <summary>
    ''' Copies every writable public property of origin onto this instance through reflection.
    ''' Read-only NomAffichage is skipped by the CanWrite test.
    ''' </summary>
    Public Sub CopyFrom(ByRef origin As EvremexMixRegional) Implements Interfaces.IParametrageElement.CopyFrom
        If Not IsNothing(origin) Then
            Dim infos() As PropertyInfo = origin.GetType.GetProperties
            For Each info As PropertyInfo In infos
                ' A property that throws is skipped silently, so the remaining properties are
                ' still copied.
                Try
                    If info.CanWrite Then
                        ' Values go through each setter, so changed values raise PropertyChanged,
                        ' ElementChanged and IllustrationChanged on this instance.
                        info.SetValue(Me, info.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is shallow: the strings and the event delegate fields are shared, so the
        ' clone keeps the same subscribers.
        Return Me.MemberwiseClone
    End Function

    Public ReadOnly Property NomAffichage As String Implements Interfaces.IParametrageElement.NomAffichage
        Get
            Return Me.Nom
        End Get
    End Property

    ''' <summary>
    ''' Raised only by the two illustration path setters, after ElementChanged.
    ''' </summary>
    Public Event IllustrationChanged()

End Class
End Namespace
