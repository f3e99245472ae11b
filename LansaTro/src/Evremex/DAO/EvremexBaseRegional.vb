' Maps one EVREMEX_BASE_REGIONAL row for LINQ to SQL and serves as an editable settings element
' through IParametrageElement. Code_evremex_base_regional, Code_region and
' Code_application_jalvelio form the composite key. Setters raise PropertyChanged, and the
' user-editable Affiche, Nom and Ordre_affichage also raise ElementChanged. Before saving, Valide
' normalizes and checks the name, using IsModification (a non-zero code) to tell an edit from a
' new record. SetCodeBase gives a new record its code, while CopyFrom and EstEgal support editing
' a copy and comparing it with its source.
Imports System.Windows.Controls
Imports System.Data.Linq.Mapping
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports LansaTro.Evremex.Repository
Imports LansaTro.Functions

Namespace Evremex.DAO
    <Table(Name:="EVREMEX_BASE_REGIONAL")> _
    Public Class EvremexBaseRegional
        Implements INotifyPropertyChanged, ICloneable, IParametrageElement

#Region "VARIABLES"

        Private _Code_evremex_base_regional As Integer
        Private _Code_region As Integer
        Private _Code_application_jalvelio As Integer
        ''' <summary>
        ''' Defaults to True, so a newly constructed base counts as displayed and falls under the
        ''' four-base check in Valide.
        ''' </summary>
        Private _Affiche As Boolean = True
        Private _Nom As String
        Private _Ordre_affichage As Integer
        Private _NomTraduction As String = ""
        Private _Statut As System.Nullable(Of Byte)

#End Region

#Region "EVENTS"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Parameterless notice that Affiche, Nom or Ordre_affichage changed. Key and Statut
        ''' changes do not raise it.
        ''' </summary>
        Public Event ElementChanged()
#End Region

#Region "METHODS"

        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "PROPRIETES"

        <Column(Storage:="_Code_evremex_base_regional", IsPrimaryKey:=True)> _
        Public Property Code_evremex_base_regional() As Integer

            Get
                Return Me._Code_evremex_base_regional
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_evremex_base_regional, value) = False Then
                    Me._Code_evremex_base_regional = value
                    Me.OnPropertyChanged("Code_evremex_base_regional")
                End If
            End Set

        End Property

        <Column(Storage:="_Code_region", IsPrimaryKey:=True)> _
        Public Property Code_region() As Integer

            Get
                Return Me._Code_region
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_region, value) = False Then
                    Me._Code_region = value
                    Me.OnPropertyChanged("Code_region")
                End If
            End Set

        End Property

        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer

            Get
                Return Me._Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Code_application_jalvelio, value) = False Then
                    Me._Code_application_jalvelio = value
                    OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set

        End Property

        <Column(Storage:="_Affiche", CanBeNull:=False)> _
        Public Property Affiche() As Boolean

            Get
                Return Me._Affiche
            End Get
            Set(ByVal value As Boolean)
                If IsEquals(Me._Affiche, value) = False Then
                    Me._Affiche = value
                    Me.OnPropertyChanged("Affiche")
                    ' ElementChanged is raised after PropertyChanged and after the field is
                    ' stored, so handlers of either event read the new value.
                    RaiseEvent ElementChanged()
                End If
            End Set

        End Property


        <Column(Storage:="_Nom")> _
        Public Property Nom() As String

            Get
                Return Me._Nom
            End Get
            Set(ByVal value As String)
                If IsEquals(Me._Nom, value) = False Then
                    Me._Nom = value
                    Me.OnPropertyChanged("Nom")
                    RaiseEvent ElementChanged()
                End If
            End Set

        End Property

        <Column(Storage:="_Ordre_affichage", CanBeNull:=False)> _
        Public Property Ordre_affichage() As Integer

            Get
                Return Me._Ordre_affichage
            End Get
            Set(ByVal value As Integer)
                If IsEquals(Me._Ordre_affichage, value) = False Then
                    Me._Ordre_affichage = value
                    Me.OnPropertyChanged("Ordre_affichage")
                    RaiseEvent ElementChanged()
                End If

            End Set

        End Property

        Public ReadOnly Property NomTraduction() As String
            Get
                ' The empty string means not loaded, so a lookup returning "" is repeated on each
                ' read. A cached name is not refreshed when the code changes, including after
                ' SetCodeBase.
                If _NomTraduction = "" Then _NomTraduction = RenvoieNom(Me.Code_evremex_base_regional, "EVREMEX_BASE_REGIONAL")
                Return _NomTraduction
            End Get
        End Property

        <Column(Storage:="_Statut")> _
        Public Property Statut() As System.Nullable(Of Byte)
            Get
                Return Me._Statut
            End Get
            Set(ByVal value As System.Nullable(Of Byte))
                ' There is no change check here and neither PropertyChanged nor ElementChanged is
                ' raised, so Statut updates go unnoticed by listeners of both events.
                Me._Statut = value
            End Set
        End Property

#End Region

#Region "FUNCTIONS"

        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

        Public Function Valide() As Boolean

            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            ' Nom is passed through SansAccents, then upper-cased and trimmed, and the result is
            ' assigned back through the property. This raises PropertyChanged and ElementChanged
            ' whenever the text actually changes. The duplicate-name checks below use this
            ' normalized form.
            Nom = Trim(UCase(SansAccents(Nom)))

            ' A name made only of spaces is empty after Trim, so it is rejected here as well.
            If Nom = "" Then
                MsgBox(Traduire("Vous devez saisir un nom de base correct !"))
                Return False
            End If

            ' For an edit, finding the name is accepted only when it belongs to this same record.
            ' Example: editing base 12 named ABC, a RenvoieCode result of "12" passes and "7"
            ' fails. An empty result means no record holds the name.
            If Me.IsModification Then
                Dim codeTrouve As String = RenvoieCode(Nom, "EVREMEX_BASE_REGIONAL")
                If codeTrouve <> "" And codeTrouve <> Code_evremex_base_regional.ToString Then
                    MsgBox(Traduire("Ce nom est déjà pris!"))
                    Return False
                End If
            Else
                ' A new record has code 0, so any code returned for the name counts as a conflict.
                If RenvoieCode(Nom, "EVREMEX_BASE_REGIONAL") <> "" Then
                    MsgBox(Traduire("Ce nom est déjà pris!"))
                    Return False
                End If
            End If

            If IsNothing(Ordre_affichage) Then
                Return False
            End If

            ' The four-base limit applies only in the Cynobex mineral module and only to
            ' displayed bases. Hidden bases skip it.
            If CODE_MODULE_MINERAL = EnumsApplication.ModulesMineraux.Cynobex Then
                If Affiche = True Then
                    Return Me.ValiderNombreBase
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' The limit depends on the list from GetListeBaseDispo. With exactly 4 entries, only
        ''' editing one of those 4 passes. Adding a fifth, or editing a base not in the list, fails.
        ''' More than 4 always fails, and 0 to 3 always pass. Any exception is shown and logged,
        ''' and returns False.
        ''' </summary>
        Private Function ValiderNombreBase() As Boolean
            Logger.EcritFunctionName(MethodBase.GetCurrentMethod)

            Try
                ' GetListeBaseDispo supplies the list that the four-base limit is counted against.
                Dim listeBases As List(Of EvremexBaseRegional) = EvremexRegionalBaseRepository.GetListeBaseDispo
                Dim nombreValide As Boolean = False
                If listeBases.Count = 4 Then
                    If Me.IsModification Then
                        ' The loop scans the whole list without exiting early. One entry carrying
                        ' this base's code is enough to allow the edit.
                        For Each base As EvremexBaseRegional In listeBases
                            If base.Code_evremex_base_regional = Me.Code_evremex_base_regional Then
                                nombreValide = True
                            End If
                        Next
                    End If
                ElseIf listeBases.Count > 4 Then
                    nombreValide = False
                Else
                    nombreValide = True
                End If

                ' Both the over-four case and the adding-a-fifth case end here with the same
                ' message.
                If Not nombreValide Then
                    MsgBox(Traduire("Vous ne pouvez ajouter que 4 bases"))
                    Return False
                End If

                Return True
            Catch ex As Exception
                Logger.ErrorMessage(ex, MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Compares only the code and the three user-editable values. Code_region,
        ''' Code_application_jalvelio and Statut are ignored, so elements that differ only there
        ''' count as equal. VB string comparison treats Nothing as equal to "" for Nom. A Nothing
        ''' elementSource throws on its first access.
        ''' </summary>
        Friend Function EstEgal(elementSource As EvremexBaseRegional) As Boolean
            If elementSource.Code_evremex_base_regional <> Code_evremex_base_regional Then Return False
            If elementSource.Nom <> Nom Then Return False
            If elementSource.Affiche <> Affiche Then Return False
            If elementSource.Ordre_affichage <> Ordre_affichage Then Return False
            Return True
        End Function

        ''' <summary>
        ''' A code of 0 marks a record that has not been given a code. Any other value counts as an
        ''' edit, whether or not it has been saved.
        ''' </summary>
        Public ReadOnly Property IsModification As Boolean
            Get
                If Me.Code_evremex_base_regional = 0 Then
                    Return False
                End If

                Return True
            End Get
        End Property

        ''' <summary>
        ''' After this call IsModification returns True, so a Valide run afterwards applies the
        ''' edit-mode duplicate check instead of the creation check. The cached NomTraduction is not
        ''' cleared.
        ''' </summary>
        Public Sub SetCodeBase()
            Me.Code_evremex_base_regional = NewCode("EVREMEX_BASE_REGIONAL")
        End Sub

        ''' <summary>
        ''' Copies each public writable property, found by reflection on origin's runtime type,
        ''' through its setter. Changed values therefore raise PropertyChanged, and ElementChanged
        ''' for Affiche, Nom and Ordre_affichage. Read-only properties such as NomTraduction and
        ''' IsModification are skipped, so this object's name cache stays as it was. A Nothing
        ''' origin leaves this object unchanged.
        ''' </summary>
        Public Sub CopyFrom(ByRef origin As EvremexBaseRegional)
            If IsNothing(origin) Then
                Exit Sub
            End If

            For Each PropertyInfoItem As PropertyInfo In origin.GetType.GetProperties
                ' A failure on one property is swallowed and copying continues with the next, so a
                ' partial copy gives no sign of error.
                Try
                    If PropertyInfoItem.CanWrite Then
                        PropertyInfoItem.SetValue(Me, PropertyInfoItem.GetValue(origin, Nothing), Nothing)
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Returns the raw Nom rather than NomTraduction.
        ''' </summary>
        Public ReadOnly Property NomAffichage() As String Implements IParametrageElement.NomAffichage
            Get
                Return Nom
            End Get
        End Property

#End Region

    End Class
End Namespace
