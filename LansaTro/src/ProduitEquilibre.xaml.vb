' A WPF user control for one product slot with two quantity boxes, MS and MB. Init stores a
' cumulative ProduitCalcul as the DataContext and a second ProduitCalcul, produitEnCours, that
' receives copies of both quantities. Choosing, showing and clearing the product are left to the
' host through the ChangerProduit, AfficherProduit and ProduitDeleted events. Each edit of a
' quantity box runs ChangerMS or ChangerMB, which filter the text, write it to the DataContext,
' mirror both values into produitEnCours, refresh the other box and raise QuantiteChanged. The
' shared Changement flag stops each method from re-entering when it sets text that fires
' TextChanged again.
Option Explicit On
Imports System.Data.Linq.SqlClient
Imports System.Globalization.CultureInfo

Imports System.Data.Linq
Imports System.Linq
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class ProduitEquilibre
    Inherits UserControl


    Public Event ChangerProduit As EventHandler
    Public Event AfficherProduit As EventHandler
    Public Event ProduitDeleted As EventHandler
    Public Event QuantiteChanged As EventHandler
    ''' <summary>
    ''' Re-entry guard shared by ChangerMS and ChangerMB. While it is True, the TextChanged handlers
    ''' fired by their own writes to either box return at once.
    ''' </summary>
    Public Changement As Boolean = False


    Public Sub New()
        InitializeComponent()
        btnChoisirProduit.Visibility = Windows.Visibility.Visible
        btnEffacerProduit.Visibility = Windows.Visibility.Collapsed
        btnModifierProduit.Visibility = Windows.Visibility.Collapsed

        ' DataContextChanged fires only when the value changes, and it starts as Nothing. The
        ' quantity boxes are therefore locked here directly, not through that handler.
        Me.DataContext = Nothing
        txtQuantiteMS.IsReadOnly = True
        txtQuantiteMB.IsReadOnly = True

        txtQuantiteMS.Text = ""
        txtQuantiteMB.Text = ""

    End Sub

    ''' <summary>
    ''' Bound object whose Quantite_MS and Quantite_MB the boxes edit. Nothing means no product is
    ''' selected.
    ''' </summary>
    Dim produitCumEnCours As ProduitCalcul
    ''' <summary>
    ''' Receives a copy of both quantities after every accepted edit, so the host can read them
    ''' here.
    ''' </summary>
    Public produitEnCours As ProduitCalcul

    Sub Init(produitCum As ProduitCalcul, produit As ProduitCalcul)
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        produitCumEnCours = produitCum
        produitEnCours = produit
        ' Setting the DataContext fires DataContextChanged, which unlocks the quantity boxes. It
        ' is set before the texts so the TextChanged calls those writes trigger already see the
        ' new context.
        Me.DataContext = produitCumEnCours
        If Not IsNothing(produitCumEnCours) Then
            btnModifierProduit.Visibility = Windows.Visibility.Visible
            btnEffacerProduit.Visibility = Windows.Visibility.Visible
            btnChoisirProduit.Visibility = Windows.Visibility.Collapsed

            If Not IsNothing(produitCumEnCours.Quantite_MS) Then
                ' Invariant culture gives a "." decimal separator, which is the only separator the
                ' MS and MB filters keep.
                txtQuantiteMS.Text = Convert.ToString(produitCumEnCours.Quantite_MS, System.Globalization.CultureInfo.InvariantCulture)
            Else
                txtQuantiteMS.Text = ""
            End If

            If Not IsNothing(produitCumEnCours.Quantite_MB) Then
                txtQuantiteMB.Text = Convert.ToString(produitCumEnCours.Quantite_MB.Value, System.Globalization.CultureInfo.InvariantCulture)
            Else
                txtQuantiteMB.Text = ""
            End If

        Else
            txtQuantiteMS.Text = ""
            txtQuantiteMB.Text = ""
            btnModifierProduit.Visibility = Windows.Visibility.Collapsed
            btnEffacerProduit.Visibility = Windows.Visibility.Collapsed
            btnChoisirProduit.Visibility = Windows.Visibility.Visible
        End If


    End Sub

    Private Sub TxtProduitKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtProduit.KeyDown
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Delete or Backspace clears the whole product and resets the buttons to the empty state,
        ' as the clear button does.
        If e.Key = Key.Delete Or e.Key = Key.Back Then
            txtProduit.Text = ""
            produitCumEnCours = Nothing
            Me.DataContext = Nothing
            txtQuantiteMS.Text = ""
            txtQuantiteMB.Text = ""
            btnModifierProduit.Visibility = Windows.Visibility.Collapsed
            btnEffacerProduit.Visibility = Windows.Visibility.Collapsed
            btnChoisirProduit.Visibility = Windows.Visibility.Visible
            RaiseEvent ProduitDeleted(sender, e)
        Else
            ' Any other key locks the product name during the key press, so typing cannot edit it.
            ' KeyUp unlocks it again.
            txtProduit.IsReadOnly = True
        End If


    End Sub

    Private Sub TxtProduitKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtProduit.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)
        txtProduit.IsReadOnly = False

        If e.Key = Key.Delete Or e.Key = Key.Back Then
            txtProduit.Text = ""
            produitCumEnCours = Nothing
            Me.DataContext = Nothing
            txtQuantiteMS.Text = ""
            txtQuantiteMB.Text = ""
            btnModifierProduit.Visibility = Windows.Visibility.Collapsed
            btnEffacerProduit.Visibility = Windows.Visibility.Collapsed
            btnChoisirProduit.Visibility = Windows.Visibility.Visible
            RaiseEvent ProduitDeleted(sender, e)
        Else
            If Not IsNothing(produitCumEnCours) Then

                ' Rewrites the name from the bound product, undoing anything the key may have
                ' changed.
                txtProduit.Text = produitCumEnCours.ProduitX.Nom
            End If


        End If

    End Sub

    Private Sub TxtProduitMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles txtProduit.MouseDoubleClick
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' With no product, a double-click asks the host to pick one. Otherwise it asks the host to
        ' show the current one.
        If IsNothing(produitCumEnCours) Then
            RaiseEvent ChangerProduit(sender, e)
        Else
            RaiseEvent AfficherProduit(sender, e)
        End If
    End Sub


    Private Sub BtnChoisirProduitClick(sender As Object, e As RoutedEventArgs) Handles btnChoisirProduit.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RaiseEvent ChangerProduit(sender, e)
    End Sub

    Private Sub BtnModifierProduitClick(sender As Object, e As RoutedEventArgs) Handles btnModifierProduit.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        RaiseEvent AfficherProduit(sender, e)
    End Sub

    Private Sub BtnEffacerProduitClick(sender As Object, e As RoutedEventArgs) Handles btnEffacerProduit.Click
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        txtProduit.Text = ""
        produitCumEnCours = Nothing
        Me.DataContext = Nothing
        txtQuantiteMS.Text = ""
        txtQuantiteMB.Text = ""
        btnModifierProduit.Visibility = Windows.Visibility.Collapsed
        btnEffacerProduit.Visibility = Windows.Visibility.Collapsed
        btnChoisirProduit.Visibility = Windows.Visibility.Visible
        RaiseEvent ProduitDeleted(sender, e)
    End Sub


    Private Sub TxtQuantiteMSKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtQuantiteMS.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChangerMS()

    End Sub

    Private Sub TxtQuantiteMSTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtQuantiteMS.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChangerMS()

    End Sub

    Private Sub ChangerMS()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Local flag that decides whether QuantiteChanged is raised. The field of the same name,
        ' reached through Me, is the re-entry guard.
        Dim Changement As Boolean = True
        If Me.Changement = True Then Exit Sub
        Me.Changement = True
        Dim SearchList As String() = "1,2,3,4,5,6,7,8,9,0,.".Split(",")
        Dim NewString As String = txtQuantiteMS.Text
        Dim CheckString As String
        Dim Selectionne As Integer = txtQuantiteMS.SelectionStart
        Dim Removed As Integer

        Dim i As Integer
        ' Every character outside digits and "." is stripped, and Replace drops all its copies.
        ' Removed becomes 1 when at least one character is dropped; it then moves the caret back
        ' one place. Example: "12a" with the caret at 3 becomes "12" with the caret at 2.
        For i = 0 To txtQuantiteMS.Text.Length - 1
            CheckString = txtQuantiteMS.Text.Substring(i, 1)
            If SearchList.Contains(CheckString) = False Then
                NewString = NewString.Replace(CheckString, String.Empty)
                Removed = 1
            End If
        Next

        ' Text ending in "." or ".0" is left as typed, so a decimal can still be entered. Reformatting
        ' "12." with "0.##" would drop the point.
        If Right(txtQuantiteMS.Text, 1) <> "." And Not txtQuantiteMS.Text.EndsWith(".0") And txtQuantiteMS.Text <> "" Then
            ' Val reads the leading number and "0.##" keeps at most two decimals. Example: "1.256"
            ' becomes "1.26" and "007" becomes "7".
            txtQuantiteMS.Text = Val(NewString).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
            ' Clamps the caret so it never goes below 0.
            If Selectionne - Removed < 0 Then Removed = Selectionne
            txtQuantiteMS.Select(Selectionne - Removed, 0)
            txtQuantiteMS.UpdateLayout()
        End If

        txtQuantiteMS.Select(Selectionne - Removed, 0)

        If Not IsNothing(Me.DataContext) Then
            ' Only text that parses as a number, or an empty box, reaches the model. Example: "."
            ' alone is neither reformatted nor parsed, so the stored quantity stays as it was.
            If Double.TryParse(txtQuantiteMS.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Nothing) OrElse txtQuantiteMS.Text = "" Then
                If txtQuantiteMS.Text <> "" Then
                    ' If the value already stored equals the box, no change is reported. This
                    ' happens when the reformat writes the same number back.
                    If Me.DataContext.Quantite_MS = Val(txtQuantiteMS.Text) Then
                        Changement = False
                    End If
                    Me.DataContext.Quantite_MS = Val(txtQuantiteMS.Text)
                    produitEnCours.Quantite_MS = Me.DataContext.Quantite_MS
                    ' Quantite_MB is copied as the DataContext now holds it, so produitEnCours
                    ' gets both values, not only the edited one.
                    produitEnCours.Quantite_MB = Me.DataContext.Quantite_Mb
                Else
                    If Me.DataContext.Quantite_MS = Nothing Then
                        Changement = False
                    End If
                    Me.DataContext.Quantite_MS = Nothing
                    produitEnCours.Quantite_MS = Me.DataContext.Quantite_MS
                    produitEnCours.Quantite_MB = Me.DataContext.Quantite_Mb
                End If

                If txtQuantiteMS.Text <> "" Then
                    ' Refreshes the MB box from the context. That box's TextChanged then returns
                    ' early because the guard is still set.
                    txtQuantiteMB.Text = Val(Me.DataContext.Quantite_MB).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    txtQuantiteMB.Text = Nothing
                End If
                ' The MS box is passed as sender, so handlers can tell which quantity was edited.
                If Changement = True Then RaiseEvent QuantiteChanged(txtQuantiteMS, New System.EventArgs)
            End If
        End If

        ' Releases the guard, so the next user edit in either box is processed.
        Me.Changement = False

    End Sub

    Private Sub TxtQuantiteMBKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtQuantiteMB.KeyUp
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChangerMB()

    End Sub

    Private Sub TxtQuantiteMBTextChanged(sender As Object, e As TextChangedEventArgs) Handles txtQuantiteMB.TextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ChangerMB()
    End Sub

    Private Sub ChangerMB()
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        ' Same role as in ChangerMS: stays True unless the stored value already matches the box.
        Dim Changement As Boolean = True
        If Me.Changement = True Then Exit Sub
        Me.Changement = True
        Dim SearchList As String() = "1,2,3,4,5,6,7,8,9,0,.".Split(",")
        Dim NewString As String = txtQuantiteMB.Text
        Dim CheckString As String
        Dim Selectionne As Integer = txtQuantiteMB.SelectionStart
        Dim Removed As Integer

        Dim i As Integer
        ' Same filter as ChangerMS. Example: "3,5" loses the comma and becomes "35".
        For i = 0 To txtQuantiteMB.Text.Length - 1
            CheckString = txtQuantiteMB.Text.Substring(i, 1)
            If SearchList.Contains(CheckString) = False Then
                NewString = NewString.Replace(CheckString, String.Empty)
                Removed = 1
            End If
        Next

        ' Only a trailing "." is exempt here. The "0.0#" format below always shows one decimal, so
        ' 3 becomes "3.0" and 1.256 becomes "1.26", and a typed "3.0" comes back unchanged.
        If Right(txtQuantiteMB.Text, 1) <> "." And txtQuantiteMB.Text <> "" Then
            txtQuantiteMB.Text = Val(NewString).ToString("0.0#", System.Globalization.CultureInfo.InvariantCulture)
            If Selectionne - Removed < 0 Then Removed = Selectionne
            txtQuantiteMB.Select(Selectionne - Removed, 0)
            txtQuantiteMB.UpdateLayout()
        End If

        txtQuantiteMB.Select(Selectionne - Removed, 0)

        If Not IsNothing(Me.DataContext) Then
            ' As in ChangerMS, the model is written only for parseable text or an empty box.
            If Double.TryParse(txtQuantiteMB.Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Nothing) OrElse txtQuantiteMB.Text = "" Then
                If txtQuantiteMB.Text <> "" Then
                    If Me.DataContext.Quantite_MB = Val(txtQuantiteMB.Text) Then
                        Changement = False
                    End If
                    Me.DataContext.Quantite_MB = Val(txtQuantiteMB.Text)
                    produitEnCours.Quantite_MB = Me.DataContext.Quantite_MB
                    ' Quantite_MS is copied back as the DataContext now holds it after the MB
                    ' write.
                    produitEnCours.Quantite_MS = Me.DataContext.Quantite_MS
                Else
                    If Me.DataContext.Quantite_MB = Nothing Then
                        Changement = False
                    End If
                    Me.DataContext.Quantite_MB = Nothing
                    produitEnCours.Quantite_MB = Me.DataContext.Quantite_MB
                    produitEnCours.Quantite_MS = Me.DataContext.Quantite_MS
                End If
                If txtQuantiteMB.Text <> "" Then
                    ' Refreshes the MS box with "0.##". Its TextChanged returns early while the
                    ' guard is set.
                    txtQuantiteMS.Text = Val(Me.DataContext.Quantite_MS).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    txtQuantiteMS.Text = Nothing
                End If
                ' The MB box is passed as sender, so handlers can tell which quantity was edited.
                If Changement = True Then RaiseEvent QuantiteChanged(txtQuantiteMB, New System.EventArgs)
            End If

        End If

        ' Releases the guard, so the next user edit in either box is processed.
        Me.Changement = False

    End Sub
    ''' <summary>
    ''' Quantities can be typed only while a product is bound. Clearing the DataContext in Init or
    ''' the delete paths locks both boxes again.
    ''' </summary>
    Private Sub ProduitEquilibreDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Logger.EcritFunctionName(System.Reflection.MethodBase.GetCurrentMethod)

        If IsNothing(Me.DataContext) Then
            txtQuantiteMB.IsReadOnly = True
            txtQuantiteMS.IsReadOnly = True

        Else
            txtQuantiteMB.IsReadOnly = False
            txtQuantiteMS.IsReadOnly = False

        End If


    End Sub



End Class
