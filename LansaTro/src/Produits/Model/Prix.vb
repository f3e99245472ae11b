' Holds a product price entered per kg together with a dry-matter value (ValeurMS), and keeps the
' dry-matter (MS) and gross (MB) prices derived from it. The constructor and the setters of the
' price, the decimals, the mode and ValeurMS all go through RecalculerPrix, so the derived fields
' stay in step with the inputs. SetPrixMsChoisi and SetPrixMbChoisi are the exceptions, as they
' change the mode without recalculating. The rounded string getters read the derived fields, so
' they show the last recalculation.
Imports System.Reflection
Imports LansaTro.Produits.Model

Namespace Produits.Model
''' <summary>
''' Représente le Prix en KG du produit.
''' </summary>
''' <remarks>Les prix en MS et MB du produits sont recalculés automatiquement.</remarks>
Public Class Prix
    Implements ICloneable

    ''' <summary>
    ''' Le prix en Kg est renseigne par l'utilisateur.
    ''' Ces propriétes sont recalculées automatiquement à chaque changement de prix en Kg.
    ''' </summary>
    ''' <remarks>Le prix en MB et MS est recalculé automatiquement à chaque modifacation
    ''' du prix en KG par modif du prix en KG ou des propriétés TypeConsult, PourcentageMatiereSeche
    ''' </remarks>
    ''' 
    Private _prixMS As Nullable(Of Single)   'Recalculé
    Private _prixMB As Nullable(Of Single)     'Recalculé
    Private _prixExprimeEnMS As Boolean
    Private _valeurMS As Single

    ''' <summary>
    ''' Starts at 3, but the constructor overwrites it, possibly with Nothing; the rounding getters
    ''' then fall back to 3 decimals.
    ''' </summary>
    Private _nbDecimales As Nullable(Of Integer) = 3
    Private _prixKg As Nullable(Of Single)

    Public ReadOnly Property PrixExprimeEnMS As Boolean
        Get
            Return _prixExprimeEnMS
        End Get
    End Property

    Public ReadOnly Property ValeurMS As Single
        Get
            Return _valeurMS
        End Get
    End Property

    Public ReadOnly Property NbDecimales As Nullable(Of Integer)
        Get
            Return _nbDecimales
        End Get
    End Property


    ''' <summary>
    ''' In MS mode the entered value is returned as it is; otherwise it is multiplied by
    ''' ValeurMS/100 when both are nonzero (2 with ValeurMS 40 gives 0.8) and returned unchanged
    ''' when either is zero.
    ''' </summary>
    Public ReadOnly Property PrixAffichage As Nullable(Of Single)
        Get
            If _prixExprimeEnMS Then
                Return _prixKg
            Else
                If (Val(_prixKg) <> 0 And Val(_valeurMS) <> 0) Then
                    Return (_prixKg * _valeurMS) / 100.0F
                Else : Return _prixKg
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PrixMS As Nullable(Of Single)
        Get
            Return _prixMS
        End Get
    End Property

    Public ReadOnly Property PrixMB As Nullable(Of Single)
        Get
            Return _prixMB
        End Get
    End Property

    Sub New(ByVal prixKg As Nullable(Of Single), ByVal prixExprimeEnMs As Boolean, ByVal valeurMS As Single, ByVal NbDecimales As Nullable(Of Integer))
        _prixKg = prixKg
        _prixExprimeEnMS = prixExprimeEnMs
        _valeurMS = valeurMS
        _nbDecimales = NbDecimales
        RecalculerPrix()
    End Sub

    Public Sub SetPrix(ByVal prix As Nullable(Of Single))
        _prixKg = prix
        RecalculerPrix()
    End Sub

    Public Sub SetNbDecimales(ByVal nbDecimales As Integer)
        _nbDecimales = nbDecimales
        RecalculerPrix()
    End Sub

    Public Function GetPrix() As Nullable(Of Single)
        Return _prixKg
    End Function

    ''' <summary>
    ''' Derives both prices from the entered one: with ValeurMS 40 and an entered 2, MS mode gives
    ''' PrixMS 2 and PrixMB 0.8, while MB mode gives PrixMS 5 and PrixMB 2. Invalid input clears
    ''' both to Nothing instead of leaving values from an earlier state.
    ''' </summary>
    Private Sub RecalculerPrix()
        If Not IsPrixValide() Then
            _prixMS = Nothing
            _prixMB = Nothing
        Else
            If _prixExprimeEnMS Then
                _prixMS = _prixKg
                _prixMB = (_prixKg * ValeurMS) / 100.0F
            Else
                ' Le prix saisi par le client est un prix MB.
                _prixMS = (_prixKg * 100.0F) / ValeurMS
                _prixMB = _prixKg
            End If
        End If
    End Sub

    ''' <summary>
    ''' A missing price or a zero ValeurMS makes the price invalid, which also keeps RecalculerPrix
    ''' from dividing by zero in MB mode.
    ''' </summary>
    Friend Function IsPrixValide() As Boolean
        If IsNothing(_prixKg) Then
            Return False
        ElseIf Val(_valeurMS) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function GetPrixMBArrondi() As String
        Dim nb = _nbDecimales.GetValueOrDefault(3)
        ' Builds an optional-digit mask: with 2 decimals the format is "0.##", so 0.8 prints as
        ' "0.8" and 1.2345 as "1.23", with no trailing zeros.
        Dim strFormat As String = New String("#"c, nb)
        Return Format(_prixMB, "0." + strFormat)
    End Function

    Friend Function GetPrixMSArrondi() As String
        Dim nb = _nbDecimales.GetValueOrDefault(3)
        ' Uses the same mask as GetPrixMBArrondi, applied to PrixMS.
        Dim strFormat As String = New String("#"c, nb)
        Return Format(_prixMS, "0." + strFormat)
    End Function

    Friend Sub SetPrixExprimeEnMs(ByVal value As Boolean)
        _prixExprimeEnMS = value
        RecalculerPrix()
    End Sub

    Friend Sub SetValeurMS(ByVal value As Single)
        _valeurMS = value
        RecalculerPrix()
    End Sub

    ''' <summary>
    ''' Shows the price in the unit it was entered in, since in each mode the matching derived field
    ''' equals the entered value.
    ''' </summary>
    Friend Function GetPrixAffichage() As String
        If _prixExprimeEnMS Then
            Return GetPrixMSArrondi()
        Else
            Return GetPrixMBArrondi()
        End If
    End Function

    ''' <summary>
    ''' Has the same effect as SetPrix.
    ''' </summary>
    Friend Sub SetPrixAffichage(ByVal value As Nullable(Of Single))
        _prixKg = value
        RecalculerPrix()
    End Sub

    Friend Function GetPrixMsChoisi() As Boolean
        Return _prixExprimeEnMS
    End Function

    ''' <summary>
    ''' Only flips the mode: unlike SetPrixExprimeEnMs it does not recalculate, so PrixMS and PrixMB
    ''' keep the values from the previous mode until another setter runs.
    ''' </summary>
    Friend Sub SetPrixMsChoisi(ByVal value As Boolean)
        _prixExprimeEnMS = value
    End Sub

    Friend Function GetPrixMbChoisi() As Boolean
        Return Not _prixExprimeEnMS
    End Function

    ''' <summary>
    ''' Stores the inverse of the flag, also without recalculating.
    ''' </summary>
    Friend Sub SetPrixMbChoisi(ByVal value As Boolean)
        _prixExprimeEnMS = Not value
    End Sub


    ''' <summary>
    ''' Compares only the entered price, the mode and ValeurMS, since the derived prices follow from
    ''' these. NbDecimales is ignored, so two prices that differ only in display precision count as
    ''' identical.
    ''' </summary>
    Friend Function EstIdentique(ByVal prix As Prix) As Boolean
        Logger.EcritFunctionName(MethodBase.GetCurrentMethod())
        If Not FunctionsApplication.IsEquals(_prixKg, prix.GetPrix()) Then Return False
        If Not FunctionsApplication.IsEquals(_prixExprimeEnMS, prix.PrixExprimeEnMS) Then Return False
        If Not FunctionsApplication.IsEquals(_valeurMS, prix.ValeurMS) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' All fields are value types, so the shallow copy is fully independent of the source.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function
End Class
End Namespace
