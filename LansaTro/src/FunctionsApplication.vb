' Gathers shared helpers for the program: rounding, reflection-based copying and comparison of
' objects and lists, WPF validation, tab-separated exports of criteria and product tables, dial
' needle angles, opening of help documents, axis step selection, a message box wrapper and a
' technician mail. The comparison helpers build on each other: the list comparers call
' EstClassEgal for each item, and EstClassEgal calls IsEquals for each public property. The angle
' functions share one pattern: a value is placed in coloured sectors of a dial, and the sector
' widths shrink by (180 - 2 * ajuste) / 180 when a margin is given. Several functions also switch
' widths on the flag read from GestionInterfaces.ApplicationJalveLio. The state they share is
' module globals such as APPUI_AFFICHE, SOCIETE, REP_TRADUCTION and Mouse.OverrideCursor, which is
' set to Wait around long work and back to Arrow before messages.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Module FunctionsApplication

#Region "Conversion"
    ''' <summary>
    ''' Uses fewer decimals as the magnitude grows: above 100 it rounds to an integer, from 10 up to
    ''' 100 to one decimal, from 1 to under 10 to two, and below 1, every negative value included,
    ''' to three. For example 123.456 gives 123, 12.345 gives 12.3, 1.2345 gives 1.23 and 0.12345
    ''' gives 0.123. Exactly 100 takes the one-decimal branch. Math.Round without a mode rounds
    ''' midpoints to the even digit.
    ''' </summary>
    Public Function Arrondi(ByVal value As Single) As Single
        value = CSng(Val(value))
        If value > 100 Then
            Arrondi = Math.Round(value, 0)
        Else
            If value >= 10 Then
                Arrondi = Math.Round(value, 1)
            Else
                If value >= 1 Then
                    Arrondi = Math.Round(value, 2)
                Else
                    Arrondi = Math.Round(value, 3)
                End If
            End If
        End If
    End Function
#End Region

#Region "Copie"
    ''' <summary>
    ''' Nothing equals only Nothing. Otherwise the result comes from obj1's own Equals, so boxed
    ''' values of different types, such as Integer 1 and Long 1, are unequal, and a class without an
    ''' Equals override compares by identity.
    ''' </summary>
    Public Function IsEquals(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        If IsNothing(obj1) And Not IsNothing(obj2) Then
            Return False
        ElseIf IsNothing(obj2) And Not IsNothing(obj1) Then
            Return False
        ElseIf IsNothing(obj1) And IsNothing(obj2) Then
            Return True
        Else
            Return obj1.Equals(obj2)
        End If
    End Function

    ''' <summary>
    ''' Makes a shallow copy by reflection: a new instance of the runtime type is created, and each
    ''' public property with a setter is set from the original's getter. Referenced objects and
    ''' lists are shared by the copy and the original, not duplicated. Activator.CreateInstance
    ''' needs a public parameterless constructor and runs outside the Try, so a type without one
    ''' makes the whole call throw.
    ''' </summary>
    Public Function Copier(ByVal origin As Object) As Object
        If IsNothing(origin) Then
            Return Nothing
        End If
        Dim proprietes As PropertyInfo() = origin.GetType().GetProperties()
        Dim monObjetType As Type = origin.GetType()
        Dim newObject As Object
        ' String has no parameterless constructor, so it gets its own case, and the new instance
        ' starts as an empty string.
        If monObjetType Is GetType(String) Then
            newObject = New String("")
        Else
            newObject = Activator.CreateInstance(monObjetType)
        End If
        For Each prop As PropertyInfo In proprietes
            ' A property whose getter or setter throws, including an indexed property read without
            ' an index, is skipped and keeps the new instance's default value.
            Try
                If prop.CanWrite Then
                    prop.SetValue(newObject, prop.GetValue(origin, Nothing), Nothing)
                End If
            Catch ex As Exception

            End Try
        Next
        Return newObject

    End Function

    ''' <summary>
    ''' Procédure de remplissage d'une liste avec copy
    ''' </summary>
    ''' <typeparam name="T">Type liste</typeparam>
    ''' <param name="source">Liste à dupliquer</param>
    ''' <param name="controle">Liste duppliqué</param>
    ''' <remarks>Pas de retour </remarks>
    Public Sub RemplirListeContorle(Of T)(ByVal source As List(Of T), ByRef controle As List(Of T))
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' controle is ByRef, so the caller's variable is replaced by a fresh list rather than
        ' filled in place. A Nothing source leaves the caller's variable at Nothing.
        controle = New List(Of T)
        If Not IsNothing(source) Then
            ' Each item goes through Copier, so the new list holds shallow copies that can be
            ' edited apart from the source and later compared with it through EstControleEgal.
            controle.AddRange(source.[Select](Function(item) Copier(item)).Cast(Of T)())
        Else
            controle = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Two Nothing lists are equal and one Nothing list is not. Otherwise the lists need the same
    ''' count and EstClassEgal must hold at each index, so the same items in another order give
    ''' False. controle is ByRef but only read.
    ''' </summary>
    Public Function EstControleEgal(Of T)(ByVal source As List(Of T), ByRef controle As List(Of T)) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If IsNothing(source) And Not IsNothing(controle) Then
            Return False
        ElseIf IsNothing(controle) And Not IsNothing(source) Then
            Return False
        ElseIf IsNothing(source) And IsNothing(controle) Then
            Return True
        Else
            If source.Count <> controle.Count Then
                Return False
            End If
            Dim i As Integer = 0
            While i <= source.Count - 1
                If Not EstClassEgal(source.Item(i), controle.Item(i)) Then
                    Return False
                End If
                i = i + 1
            End While
            Return True
        End If

    End Function

    ''' <summary>
    '''  Clone une liste
    ''' </summary>
    ''' <param name="source">liste à dupliquer</param>
    ''' <returns>retoune une liste dupliqué clonée</returns>
    ''' <remarks>Ne marche que pour les classes cloneable</remarks>
    Public Function CloneListe(Of T)(ByVal source As List(Of T)) As List(Of T)
        If (IsNothing(source)) Then
            Return Nothing
        End If
        Dim result As List(Of T) = New List(Of T)()
        ' Each item is cloned through a late-bound call, so the item type must expose a Clone
        ' method or the call fails at run time. A Nothing item fails with a null reference. Each
        ' clone is converted to T when it is added.
        For Each item As Object In source
            result.Add(item.Clone())
        Next
        Return result
    End Function
    ''' <summary>
    '''  Clone une liste
    ''' </summary>
    ''' <param name="source">liste à dupliquer</param>
    ''' <returns>retoune une liste dupliqué clonée</returns>
    ''' <remarks>Ne marche que pour les classes cloneable</remarks>
    Public Function CloneEnumerable(Of T)(ByVal source As IEnumerable(Of T)) As IEnumerable(Of T)
        If (IsNothing(source)) Then
            Return Nothing
        End If
        ' The result is a chain of one Concat per item. Clone runs once per item inside this loop,
        ' so enumerating the returned sequence several times yields the same clones each time, not
        ' fresh ones.
        Dim result As IEnumerable(Of T) = Enumerable.Empty(Of T)()
        For Each item As Object In source
            result = result.Concat(New T() {CType(item.Clone(), T)})
        Next
        Return result
    End Function

    ''' <summary>
    '''  Clone un objet
    ''' </summary>
    ''' <param name="source">objet à cloner</param>
    ''' <returns>retoune un objet dupliqué clonée</returns>
    ''' <remarks>Ne marche que pour des objets clonables</remarks>
    Public Function CloneObjet(ByVal source As Object) As Object
        If (IsNothing(source)) Then
            Return Nothing
        End If
        ' The late-bound Clone call lets any exception from it, including a missing Clone member,
        ' reach the caller.
        Return source.Clone()
    End Function

    ''' <summary>
    ''' Returns True when, at each index, both items report the same EstSelectionne and, unless
    ''' visible is False, the same Visible. A count difference, a mismatch or only one list being
    ''' Nothing gives False. Items are read late-bound through Etat(), so each must expose it and
    ''' return an Etat. Example: lists whose second items differ only in Visible give False by
    ''' default and True when visible is False.
    ''' </summary>
    Public Function EstStatutChange(ByVal liste1 As IList, ByVal liste2 As IList, Optional visible As Boolean = True) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If IsNothing(liste1) And Not IsNothing(liste2) Then
            Return False
        ElseIf IsNothing(liste2) And Not IsNothing(liste1) Then
            Return False
        ElseIf IsNothing(liste1) And IsNothing(liste2) Then
            Return True
        Else
            If liste1.Count <> liste2.Count Then
                Return False
            End If
            For i As Integer = 0 To liste1.Count - 1
                Dim Etat1 As Etat = liste1(i).Etat()
                Dim Etat2 As Etat = liste2(i).Etat()
                If visible Then
                    If Etat1.Visible <> Etat2.Visible Then
                        Return False
                    End If
                End If
                If Etat1.EstSelectionne <> Etat2.EstSelectionne Then
                    Return False
                End If

            Next
        End If
        Return True

    End Function


    ''' <summary>
    ''' Same walk as EstStatutChange, but only EstSelectionne is compared, so differences in Visible
    ''' never make it return False.
    ''' </summary>
    Public Function EstStatutActiveChange(ByVal liste1 As IList, ByVal liste2 As IList) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If IsNothing(liste1) And Not IsNothing(liste2) Then
            Return False
        ElseIf IsNothing(liste2) And Not IsNothing(liste1) Then
            Return False
        ElseIf IsNothing(liste1) And IsNothing(liste2) Then
            Return True
        Else
            If liste1.Count <> liste2.Count Then
                Return False
            End If
            For i As Integer = 0 To liste1.Count - 1
                Dim Etat1 As Etat = liste1(i).Etat()
                Dim Etat2 As Etat = liste2(i).Etat()

                If Etat1.EstSelectionne <> Etat2.EstSelectionne Then
                    Return False
                End If

            Next
        End If
        Return True

    End Function


    ''' <summary>
    ''' Iterate over each element of both lists at the same time and check wether each equals another
    ''' </summary>
    Public Function EstListesEgales(Of T)(ByVal liste1 As IEnumerable(Of T), _
     ByVal liste2 As IEnumerable(Of T)) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        If IsNothing(liste1) And Not IsNothing(liste2) Then
            Return False
        ElseIf IsNothing(liste2) And Not IsNothing(liste1) Then
            Return False
        ElseIf IsNothing(liste1) And IsNothing(liste2) Then
            Return True
        Else
            ' For sources that are not lists, Count and each ElementAtOrDefault enumerate from the
            ' start. A lazily built sequence, such as the result of AddNewItem or CloneEnumerable,
            ' is therefore evaluated again for every lookup during one comparison.
            If Enumerable.Count(liste1) <> Enumerable.Count(liste2) Then
                Return False
            End If
            For i As Integer = 0 To Enumerable.Count(liste1) - 1
                If Not EstClassEgal(Enumerable.ElementAtOrDefault(liste1, i), Enumerable.ElementAtOrDefault(liste2, i)) Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    Public Function AddNewItem(Of T)(ByVal source As IEnumerable(Of T), item As T) As IEnumerable(Of T)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' Union drops duplicates by default equality. If an item equal to item is already in
        ' source, nothing is added, and repeated elements inside source also collapse to one. The
        ' result is deferred, so changes made to source before enumeration still show. A Nothing
        ' source throws ArgumentNullException.
        Return source.Union(New T() {item})
    End Function

    ''' <summary>
    ''' Two objects are equal when every public property of elem1's runtime type, apart from the
    ''' excluded names, has values that IsEquals accepts on both. Nested objects compare by their
    ''' own Equals, which is identity unless overridden. Two Nothing values are equal and one
    ''' Nothing value is not. An exception outside the per-property handler is logged and gives
    ''' False.
    ''' </summary>
    Public Function EstClassEgal(ByVal elem1 As Object, ByVal elem2 As Object) As Boolean
        Dim retour As Boolean

        Try
            If IsNothing(elem1) And IsNothing(elem2) Then
                retour = True
                Return retour
            End If
            If (IsNothing(elem2) And Not IsNothing(elem1)) Or (IsNothing(elem1) And Not IsNothing(elem2)) Then
                retour = False
                Return retour
            End If
            Dim listeProprietes() As PropertyInfo = elem1.GetType().GetProperties()
            For Each propriete As PropertyInfo In listeProprietes

                Try
                    ' Properties with these names are left out. A new property added to a compared
                    ' class counts unless its name is added here. A property read that throws on
                    ' either object is skipped, so it never counts as a difference.
                    If propriete.Name <> "Statut" And propriete.Name <> "Etat.Visible" And propriete.Name <> "EstActive" And propriete.Name <> "EstReadOnly" And propriete.Name <> "Couleur" And propriete.Name <> "CouleurDestination" And propriete.Name <> "CouleurValeur" And propriete.Name <> "Etat" Then
                        If Not IsEquals(propriete.GetValue(elem1, Nothing), propriete.GetValue(elem2, Nothing)) Then
                            retour = False
                            Return retour
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            retour = True
        Catch ex As Exception
            Logger.ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
            retour = False
        End Try
        EstClassEgal = retour
    End Function

    Public Function CreateListFromSingle(Of T)(ByVal p1 As T) As List(Of T)
        Dim lst As New List(Of T)
        lst.Add(p1)
        Return lst
    End Function

    ''' <summary>
    ''' Same rules as EstClassEgal with its own exclusions: the three price properties, Statut,
    ''' Disabled and EstReadOnly are ignored, so two products that differ only in price are equal.
    ''' Couleur, Etat and EstActive are compared here. There is no outer handler, so exceptions
    ''' outside the property loop reach the caller.
    ''' </summary>
    Public Function EstClassProduitSansPrixEgal(ByVal elem1 As Object, ByVal elem2 As Object) As Boolean

        EcritFunctionName(MethodBase.GetCurrentMethod)
        If IsNothing(elem1) And IsNothing(elem2) Then
            Return True
        End If
        If (IsNothing(elem2) And Not IsNothing(elem1)) Or (IsNothing(elem1) And Not IsNothing(elem2)) Then
            Return False
        End If
        Dim listeProprietes() As PropertyInfo = elem1.GetType().GetProperties()
        For Each propriete As PropertyInfo In listeProprietes

            Try
                If (propriete.Name <> "Statut" And propriete.Name <> "Etat.Visible" And propriete.Name <> "Disabled" And propriete.Name <> "EstReadOnly" And propriete.Name <> "Prix_kg" And propriete.Name <> "Prix_ms" And propriete.Name <> "Prix_affichage") Then
                    If Not IsEquals(propriete.GetValue(elem1, Nothing), propriete.GetValue(elem2, Nothing)) Then
                        Return False
                    End If
                End If
            Catch ex As Exception
            End Try
        Next
        Return True
    End Function

    ''' <summary>
    ''' GetProperty matches public properties by exact, case-sensitive name. obj must not be
    ''' Nothing. Several public properties with the same name, as with hiding or overloaded
    ''' indexers, make GetProperty throw AmbiguousMatchException.
    ''' </summary>
    Public Function IsPropertyExist(obj As Object, nomPropriete As String) As Boolean
        Dim myPropertyInfo As System.Reflection.PropertyInfo

        myPropertyInfo = obj.GetType().GetProperty(nomPropriete)
        If IsNothing(myPropertyInfo) Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Returns Nothing when the property is absent, when its value is Nothing and when its getter
    ''' throws, so a caller cannot tell these cases apart.
    ''' </summary>
    Public Function GetPropertyValue(obj As Object, nomPropriete As String) As Object
        If (IsPropertyExist(obj, nomPropriete)) Then
            Dim proprietes As PropertyInfo() = obj.GetType().GetProperties()
            For Each prop As PropertyInfo In proprietes
                Try
                    If prop.Name = nomPropriete Then
                        Return prop.GetValue(obj, Nothing)
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Walks the visual tree depth first and returns False at the first element whose
    ''' Validation.GetHasError is set. Only elements currently in the visual tree are visited, so
    ''' content that is not generated, such as an unselected tab's content, is not checked.
    ''' </summary>
    Public Function IsValid(ByVal parent As DependencyObject) As Boolean
        ' Validation.GetHasError works for controls that have validation rules attached 
        If Validation.GetHasError(parent) Then
            Return False
        End If

        ' Validate all the bindings on the children
        Dim childrenCount As Integer = VisualTreeHelper.GetChildrenCount(parent)
        For i As Integer = 0 To (childrenCount) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)
            If Not IsValid(child) Then
                Return False
            End If
        Next

        Return True
    End Function

#End Region

#Region "Application"
    ''' <summary>
    ''' Proécdure d'extraction du contenu du fichier de critères de production
    ''' </summary>
    Public Sub ExtractionCritere(quoi As Declarations.TypeCritere)
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim NomFich As String = ""
        Dim mess As String = ""
        ' The prompt and the file name come from two matching Select blocks. A new TypeCritere
        ' value needs a case in both and in ExtractionCritereRequete, which otherwise exports
        ' CRITERE_PRODUCTION. Any other value leaves both strings empty.
        Select Case quoi
            Case Declarations.TypeCritere.Critere
                mess = Traduire("Voulez-vous extraire les critères de production ?", False, False, "")
            Case Declarations.TypeCritere.CritereEconomique
                mess = Traduire("Voulez-vous extraire les critères économiques de production ?", False, False, "")
            Case Declarations.TypeCritere.CritereElevage
                mess = Traduire("Voulez-vous extraire les critères d'élevage de production ?", False, False, "")
        End Select
        ' Answering No returns before the cursor changes, so nothing has to be reset.
        If MsgBox(mess, vbYesNo) = vbNo Then Exit Sub

        Mouse.OverrideCursor = Cursors.Wait

        Select Case quoi
            Case Declarations.TypeCritere.Critere
                NomFich = Declarations.REP_TEMP + "Criteres_production.txt"
            Case Declarations.TypeCritere.CritereEconomique
                NomFich = Declarations.REP_TEMP + "Criteres_economiques_production.txt"
            Case Declarations.TypeCritere.CritereElevage
                NomFich = Declarations.REP_TEMP + "Criteres_elevage_production.txt"
        End Select

        ' Dir returns an empty string when the file is absent. If a previous export cannot be
        ' deleted, for example because it is open elsewhere, the cursor is reset and the exception
        ' goes to the caller rather than to a message.
        Try
            If Dir(NomFich) <> "" Then
                File.Delete(NomFich)
            End If
        Catch
            Mouse.OverrideCursor = Cursors.Arrow
            Throw
        End Try

        ' Both outcomes reset the cursor before the message box appears.
        If ExtractionCritereRequete(quoi, NomFich) Then
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(Traduire("Extraction terminée", False, False, "") & " : " & NomFich)
            Exit Sub
        Else
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(Traduire("Impossible de supprimer ou générer le fichier, il doit être occupé", False, False, "") & " : (" & NomFich & ")")
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' Writes the production criteria table of the given kind to nomFichier, header first, as
    ''' the update export does; False when the file cannot be written.
    ''' </summary>
    Private Function ExtractionCritereRequete(quoi As Declarations.TypeCritere, nomFichier As String) As Boolean
        ' CRITERE_PRODUCTION is the default, used for Critere and for any value not tested below.
        Dim table As String = "CRITERE_PRODUCTION"
        If quoi = Declarations.TypeCritere.CritereEconomique Then table = "CRITERE_ECONOMIQUE_PRODUCTION"
        If quoi = Declarations.TypeCritere.CritereElevage Then table = "CRITERE_ELEVAGE_PRODUCTION"
        Try
            ' Header and rows are written with Encoding.Default, unlike the product export's fixed
            ' Windows-1251. Any exception from either write is logged without a message and
            ' returned as False.
            GenerationFichier.EcritEnteteTableDansFichier(table, nomFichier, Encoding.Default)
            GenerationFichier.EcritTableDansFichier(table, nomFichier, Encoding.Default)
            Return True
        Catch ex As Exception
            ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Procédure générique permettant de copier la description d'un objet dans un autre
    ''' </summary>
    Public Sub CopierRation(orig As ComboBox, dest As ComboBox)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim estUneNouvelleRation As Boolean = False
        Dim rationTrouve As Boolean = False
        Dim prev_Ration As New Calcul

        If IsNothing(orig.SelectedItem) Then
            Exit Sub
        End If

        ' A leading "*" is removed from the source item's Nom during the search so that it can be
        ' compared with destination items, and estUneNouvelleRation records that it must be put
        ' back. The Calcul object itself is changed, so anything that reads its Nom meanwhile sees
        ' the shorter name.
        If Left(CType(orig.SelectedItem, Calcul).Nom, 1) = "*" Then
            CType(orig.SelectedItem, Calcul).Nom = Right(CType(orig.SelectedItem, Calcul).Nom, CType(orig.SelectedItem, Calcul).Nom.Length - 1)
            estUneNouvelleRation = True

        End If

        ' Destination items whose name starts with "*" match on the name alone, and the loop goes
        ' on, so the last such match wins. Other items match when EstClassEgal finds every
        ' compared property equal, and the first match ends the loop. Example: source "*Ration A"
        ' is stripped to "Ration A" and matches destination "*Ration A" even if its values differ.
        If Not IsNothing(dest.ItemsSource) Then
        For Each ration As Calcul In dest.ItemsSource
            If Left(ration.Nom, 1) = "*" Then
                If Right(ration.Nom, ration.Nom.Length - 1) = CType(orig.SelectedItem, Calcul).Nom Then
                    rationTrouve = True
                    prev_Ration = ration
                End If
            Else
                If EstClassEgal(ration, CType(orig.SelectedItem, Calcul)) Then
                    rationTrouve = True
                    prev_Ration = ration
                    Exit For
                End If
            End If

        Next
        End If

        ' A match is only selected. Without one, a copy is added and selected.
        If rationTrouve Then
            dest.SelectedItem = prev_Ration
        Else
            Dim Calc As New Calcul()

            ' The copy is filled through Calcul.CopyFrom and given a "*" prefix, which the name
            ' test at the top of the search loop uses to find it on a later call.
            Calc.CopyFrom(orig.SelectedItem)
            If Left(Calc.Nom, 1) <> "*" Then
                Calc.Nom = "*" + Calc.Nom
            End If
            ' ItemsSource must hold a List(Of Calcul) or Nothing. Another collection type fails
            ' this conversion.
            Dim lstCalcUpdated As List(Of Calcul) = dest.ItemsSource
            If IsNothing(lstCalcUpdated) Then
                lstCalcUpdated = New List(Of Calcul)
            End If
            lstCalcUpdated.Add(Calc)
            ' Setting ItemsSource to Nothing and back makes the ComboBox rebuild its items,
            ' because a List raises no change notification for the Add.
            dest.ItemsSource = Nothing
            dest.ItemsSource = lstCalcUpdated
            dest.SelectedItem = Calc

        End If
        ' Puts the "*" back so the source item's name is the same after the copy as before it.
        If estUneNouvelleRation Then
            CType(orig.SelectedItem, Calcul).Nom = "*" + CType(orig.SelectedItem, Calcul).Nom
        End If



    End Sub


    ''' <summary>
    ''' Returns Nothing when path exists neither as given nor under APP_PATH. It also returns
    ''' Nothing when loading throws, after the message is written and the log is sent.
    ''' </summary>
    Public Function LoadImageFromFile(path As String) As System.Windows.Media.Imaging.BitmapImage
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Try
            Dim local As Boolean = False
            If Not System.IO.File.Exists(path) Then
                local = True
                If Not System.IO.File.Exists(APP_PATH + "/" + path) Then
                    Return Nothing
                End If
            End If
            Dim userImage As New Image
            Dim biSource As New System.Windows.Media.Imaging.BitmapImage
            biSource.BeginInit()
            ' When the file exists as given, OnLoad makes the bitmap read the whole file during
            ' EndInit, so the file is not held open afterwards. The APP_PATH case keeps the
            ' default cache option.
            If Not local Then
                biSource.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            End If
            ' The Uri is built from path as passed, in the APP_PATH case as well, not from the
            ' combined name tested above.
            biSource.UriSource = New Uri(path, UriKind.RelativeOrAbsolute)
            biSource.EndInit()
            userImage.Stretch = System.Windows.Media.Stretch.Fill
            Return biSource
        Catch ex As Exception
            EcritLog(ex.Message)
            EnvoieLog(True, False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calcul la position sur le cadran
    ''' Déterm automatique OK 
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do2">fin orange</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngle3Secteurs(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurOrange As Integer
        Dim restant As Integer
        Dim valeurMoyenne As Single
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        ' ajuste sets a margin at each end of the dial by shrinking every width. Example: ajuste 9
        ' gives (180 - 18) / 180 = 0.9, so without the flag secteurVert = CInt(29.7) = 30,
        ' secteurOrange = CInt(14.4) = 14 and restant = CInt((180 - 88) * 0.9) = CInt(82.8) = 83.
        ' CInt rounds halves to even.
        If ajuste > 0 Then
            ratio_ajust = (180 - 2 * ajuste) / 180
        Else
            ratio_ajust = 1
        End If

        ' At ajuste 0 without the ApplicationJalveLio.Lornenia flag, the dial is laid out as
        ' follows. dr1..do1 covers 0 to 33, do1..dv1 covers 33 to 49, and dv1..dv2 covers 49 to
        ' 131, centred on 90. dv2..do2 covers 131 to 147 and do2..dr2 covers 147 to 180. With the
        ' flag set, the outer sectors are 38 and 20 wide and the middle is 64.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            secteurVert = CInt(38 * ratio_ajust)
            secteurOrange = CInt(20 * ratio_ajust)
            restant = CInt((180 - 2 * (secteurVert + secteurOrange)) * ratio_ajust)
        Else
            secteurVert = CInt(33 * ratio_ajust)
            secteurOrange = CInt(16 * ratio_ajust)
            restant = CInt((180 - 2 * (secteurVert + secteurOrange)) * ratio_ajust)
        End If

        ' Worked example at ajuste 0 without the flag, with dr1 0, do1 10, dv1 20, dv2 40, do2 50
        ' and dr2 60. valeur 30 is the green midpoint and gives 90, and valeur 35 gives 90 + 5 *
        ' 82 / 20 = 110.5. Green is measured from its midpoint, so ajuste is not added there.
        valeurMoyenne = (dv1 + dv2) / 2

        If valeur > dv1 And valeur < dv2 Then

            amp = dv2 - dv1
            indicteur_global = restant / amp
            Angle = 90 + ((valeur - valeurMoyenne) * indicteur_global)

        ElseIf valeur > do1 And valeur <= dv1 Then
            amp = Val(dv1) - Val(do1)
            indicteur_global = secteurOrange / amp
            Angle = secteurVert + indicteur_global * (valeur - do1) + ajuste
        ElseIf valeur >= dv2 And valeur < do2 Then
            amp = do2 - dv2
            indicteur_global = secteurOrange / amp
            Angle = (180 - secteurVert) - indicteur_global * (do2 - valeur) - ajuste

        ElseIf valeur >= dr1 And valeur <= do1 Then
            amp = do1 - dr1
            indicteur_global = secteurVert / amp
            Angle = ((valeur - dr1) * indicteur_global) + ajuste

        ElseIf valeur >= do2 And valeur <= dr2 Then
            amp = dr2 - do2
            indicteur_global = secteurVert / amp
            Angle = 180 - ((dr2 - valeur) * indicteur_global) - ajuste
        End If

        ' A value below dr1 or above dr2 matches no branch and returns 0. If dr1 equals do1, a
        ' value on that bound divides 0 by 0 in Single arithmetic and yields NaN rather than an
        ' exception.
        CalculeAngle3Secteurs = Angle

    End Function

    ''' <summary>
    ''' Calcul de la position de l'aiguille pour le risque NDT acidogene OK 
    ''' Déterm auto 
    ''' </summary>
    ''' <param name="valeur">valeur de la position de l'aiguille</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="dn1">debut noir</param>
    ''' <returns>retourne la position</returns>
    Public Function CalculeAngleRisqueAcidogene(ByVal valeur As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do1 As Single, ByVal dr1 As Single, ByVal dn1 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert As Single
        Dim secteurOrange As Single
        Dim secteurRose As Single
        Dim secteurNoir As Single
        Dim ratio_ajuste As Single
        Dim amplitude As Single
        Dim indicteur_global As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajuste = (180 - 2 * ajuste) / 180
        Else
            ratio_ajuste = 1
        End If

        ' At ajuste 0 the four sectors are 95, 31.5, 31.5 and 190 - 158 = 32 wide, 190 in all.
        ' Every branch after green subtracts 5.
        secteurVert = 95 * ratio_ajuste
        secteurOrange = 31.5 * ratio_ajuste
        secteurRose = 31.5 * ratio_ajuste
        secteurNoir = (190 - (secteurVert + secteurOrange + secteurRose)) * ratio_ajuste


        ' Example with dv1 0, dv2 10, do1 15, dr1 20 and dn1 30: valeur 5 gives 47.5. A green
        ' result under 5 becomes 355 + Angle, so valeur 0 gives 355 and a result of 2 gives 357.
        If valeur >= dv1 And valeur < dv2 Then
            amplitude = dv2 - dv1
            indicteur_global = secteurVert / amplitude
            Angle = ((valeur - dv1) * indicteur_global) + ajuste
            If Angle < 5 Then
                Angle = 355 + Angle
            End If

        ElseIf valeur < do1 And valeur >= dv2 Then
            amplitude = Val(do1) - Val(dv2)
            indicteur_global = secteurOrange / amplitude
            Angle = secteurVert + indicteur_global * (valeur - dv2) + ajuste - 5
        ElseIf valeur < dr1 And valeur >= do1 Then
            amplitude = Val(dr1) - Val(do1)
            indicteur_global = secteurRose / amplitude
            Angle = (secteurVert + secteurOrange) + indicteur_global * (valeur - do1) + ajuste - 5
        ElseIf valeur >= dr1 And valeur <= dn1 Then
            amplitude = dn1 - dr1
            indicteur_global = secteurNoir / amplitude
            Angle = (secteurVert + secteurOrange + secteurRose) + (indicteur_global * (valeur - dr1)) + ajuste - 5
        Else
            ' A value outside dv1 to dn1 returns -1. No in-range branch produces that value,
            ' because green starts at 0 plus ajuste and the wrap raises small angles to 355 or
            ' more.
            Angle = -1
        End If

        CalculeAngleRisqueAcidogene = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran zone verte au milieu OK
    ''' Ajout du secteur max sur la droite
    ''' Par de secteur min automatique
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do2">fin orange</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleSynchroRuminale(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurOrange As Integer
        Dim restant As Integer
        Dim valeurMoyenne As Single
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajust = (180 - 2 * ajuste) / 180
        Else
            ratio_ajust = 1
        End If

        ' At ajuste 0 the sectors are 23 outer and 26 orange, and the middle is 180 - 2 * 49 = 82
        ' wide, centred on 90. The left pink covers 0 to 23, the left orange 23 to 49, the right
        ' orange 131 to 157 and the right pink 157 to 180.
        secteurVert = CInt(23 * ratio_ajust)
        secteurOrange = CInt(26 * ratio_ajust)
        restant = CInt((180 - 2 * (secteurVert + secteurOrange)) * ratio_ajust)

        valeurMoyenne = (dv1 + dv2) / 2

        ' The branches work as in CalculeAngle3Secteurs with this function's widths. With dr1 0,
        ' do1 10, dv1 20, dv2 40, do2 50, dr2 60 and ajuste 0, valeur 35 gives 90 + 5 * 82 / 20 =
        ' 110.5 and valeur 15 gives 23 + 2.6 * 5 = 36.
        If valeur > dv1 And valeur < dv2 Then

            amp = dv2 - dv1
            indicteur_global = restant / amp
            Angle = 90 + ((valeur - valeurMoyenne) * indicteur_global)

        ElseIf valeur > do1 And valeur <= dv1 Then
            amp = Val(dv1) - Val(do1)
            indicteur_global = secteurOrange / amp
            Angle = secteurVert + indicteur_global * (valeur - do1) + ajuste

        ElseIf valeur >= dv2 And valeur < do2 Then
            amp = do2 - dv2
            indicteur_global = secteurOrange / amp
            Angle = (180 - secteurVert) - indicteur_global * (do2 - valeur) - ajuste

        ElseIf valeur >= dr1 And valeur <= do1 Then
            amp = do1 - dr1
            indicteur_global = secteurVert / amp
            Angle = ((valeur - dr1) * indicteur_global) + ajuste
            ' The left pink sector can give less than 5. With the bounds above, valeur 1 gives
            ' 2.3, which becomes 357.3.
            If Angle < 5 Then
                Angle = 355 + Angle
            End If

        ElseIf valeur >= do2 And valeur <= dr2 Then
            amp = dr2 - do2
            indicteur_global = secteurVert / amp
            Angle = 180 - ((dr2 - valeur) * indicteur_global) - ajuste
        Else
            ' Unlike CalculeAngle3Secteurs, a value outside dr1 to dr2 returns -1 here instead of
            ' 0.
            Angle = -1
        End If

        CalculeAngleSynchroRuminale = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran zone verte schema BACA BACSidlait OK
    ''' max sur la droite , Min sur la droite aussi
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleBACA(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert As Single
        Dim secteurOrange As Single
        Dim secteurRose As Single
        Dim ratio_ajuste As Single
        Dim amplitude As Single
        Dim indicteur_global As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajuste = (180 - 2 * ajuste) / 180
        Else
            ratio_ajuste = 1
        End If
        ' At ajuste 0 the widths are 63.3, 63.3 and 190 - 126.6 = 63.4. The branches expect dv1 <=
        ' dv2 <= do1 <= dr1, so dr1 is the upper end of this dial.
        secteurVert = 63.3 * ratio_ajuste
        secteurOrange = 63.3 * ratio_ajuste
        secteurRose = (190 - (secteurVert + secteurOrange)) * ratio_ajuste
        ' Example with dv1 0, dv2 10, do1 20 and dr1 30: valeur 5 gives 31.65, and a green result
        ' under 5 becomes 355 + Angle.
        If valeur >= dv1 And valeur < dv2 Then
            amplitude = dv2 - dv1
            indicteur_global = secteurVert / amplitude
            Angle = ((valeur - dv1) * indicteur_global) + ajuste
            If Angle < 5 Then
                Angle = 355 + Angle
            End If

        ElseIf valeur < do1 And valeur >= dv2 Then
            amplitude = Val(do1) - Val(dv2)
            indicteur_global = secteurOrange / amplitude
            Angle = secteurVert + indicteur_global * (valeur - dv2) + ajuste - 5
        ElseIf valeur < dr1 And valeur >= do1 Then
            amplitude = Val(dr1) - Val(do1)
            indicteur_global = secteurRose / amplitude
            Angle = (secteurVert + secteurOrange) + indicteur_global * (valeur - do1) + ajuste - 5
        Else
            Angle = -1
        End If

        CalculeAngleBACA = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran zone verte debut de lactation OK a appeler sur la liste debut de lactation
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do2">fin orange</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleBACADebut(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert1 As Single
        Dim secteurOrange1 As Single
        Dim secteurVert2 As Single
        Dim secteurOrange2 As Single

        Dim ratio_ajuste As Single
        Dim amplitude As Single
        Dim indicteur_global As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajuste = (180 - 2 * ajuste) / 180
        Else
            ratio_ajuste = 1
        End If

        ' At ajuste 0 the widths are 27, 35, 30 and 190 - 92 = 98.
        secteurVert1 = 27 * ratio_ajuste
        secteurOrange1 = 35 * ratio_ajuste
        secteurVert2 = 30 * ratio_ajuste
        secteurOrange2 = (190 - (secteurVert1 + secteurOrange1 + secteurVert2)) * ratio_ajuste

        ' Tested first, the whole range from dv1 to do2 is one linear sector that starts at 62 and
        ' is 98 wide, and dv2 is not used. With do1 10, dv1 20 and do2 40, valeur 30 gives 62 + 10
        ' * 4.9 = 111.
        If valeur >= dv1 And valeur <= do2 Then
            amplitude = do2 - dv1
            indicteur_global = secteurOrange2 / amplitude
            Angle = secteurVert1 + secteurOrange1 + ((valeur - dv1) * indicteur_global)

        ElseIf valeur > do2 And valeur <= dr2 Then
            ' Above do2 and up to dr2 the needle stays fixed at 62 + 98 + 15 = 175 plus ajuste,
            ' whatever the value.
            Angle = secteurVert1 + secteurOrange1 + secteurOrange2 + (secteurVert2 / 2) + ajuste

        ElseIf valeur >= do1 And valeur < dv1 Then
            amplitude = dv1 - do1
            indicteur_global = secteurOrange1 / amplitude
            Angle = secteurVert1 + (indicteur_global * (valeur - do1)) - ajuste


        ElseIf valeur >= dr1 And valeur <= do1 Then
            amplitude = do1 - dr1
            Angle = (secteurVert1 / 2) + ajuste
        End If

        CalculeAngleBACADebut = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran zone verte periode du vele OK , a appeler sur la liste periode de velage + 75 ou 80 en ovin
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do2">fin orange</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleBACAVelage(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert1 As Single
        Dim secteurOrange1 As Single
        Dim secteurVert2 As Single


        Dim ratio_ajuste As Single
        Dim amplitude As Single
        Dim indicteur_global As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajuste = (180 - 2 * ajuste) / 180
        Else
            ratio_ajuste = 1
        End If

        ' At ajuste 0 the widths are 23, 27 and 188 - 100 = 88, and the right orange sector reuses
        ' secteurOrange1.
        secteurVert1 = 23 * ratio_ajuste
        secteurOrange1 = 27 * ratio_ajuste
        secteurVert2 = (188 - (secteurVert1 + secteurOrange1) * 2) * ratio_ajuste


        ' With dv1 20 and dv2 40, valeur 30 gives 50 + 10 * 4.4 = 94.
        If valeur >= dv1 And valeur <= dv2 Then
            amplitude = dv2 - dv1
            indicteur_global = secteurVert2 / amplitude
            Angle = secteurVert1 + secteurOrange1 + ((valeur - dv1) * indicteur_global)

        ElseIf valeur > dv2 And valeur <= do2 Then
            amplitude = do2 - dv2
            indicteur_global = secteurOrange1 / amplitude
            Angle = secteurVert1 + secteurOrange1 + secteurVert2 + ((valeur - dv2) * indicteur_global)

        ElseIf valeur > do2 And valeur <= dr2 Then
            ' Above do2 and up to dr2 the needle stays fixed at 23 + 27 + 88 + 27 + 11.5 = 176.5
            ' plus ajuste.
            Angle = secteurVert1 + secteurOrange1 + secteurVert2 + secteurOrange1 + (secteurVert1 / 2) + ajuste

        ElseIf valeur >= do1 And valeur < dv1 Then
            amplitude = dv1 - do1
            indicteur_global = secteurOrange1 / amplitude
            Angle = secteurVert1 + (indicteur_global * (valeur - do1)) - ajuste

        ElseIf valeur >= dr1 And valeur <= do1 Then
            amplitude = do1 - dr1
            Angle = (secteurVert1 / 2) + ajuste
        End If

        CalculeAngleBACAVelage = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran zone verte au milieu OK
    ''' Ajout du secteur max sur la droite
    ''' Par de secteur min automatique
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do2">fin orange</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleBACACaltalin(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurOrange As Integer
        Dim secteurVert1 As Integer
        Dim restant As Integer
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajust = (180 - 2 * ajuste) / 180
        Else
            ratio_ajust = 1
        End If

        ' At ajuste 0 with the flag, the widths are 38 and 20 and restant is 180 - 116 = 64.
        ' Without it they are 33 and 33 with restant 180 - 99 = 81.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then

            secteurVert = CInt(38 * ratio_ajust)
            secteurOrange = CInt(20 * ratio_ajust)
            restant = CInt((180 - 2 * (secteurVert + secteurOrange)) * ratio_ajust)
            secteurVert1 = CInt(38 * ratio_ajust)


        Else
            secteurVert = CInt(33 * ratio_ajust)
            secteurOrange = CInt(33 * ratio_ajust)
            restant = CInt((180 - ((secteurVert * 2) + secteurOrange)) * ratio_ajust)
            secteurVert1 = CInt(33 * ratio_ajust)

        End If

        ' dv2 is not used, and dv1 to do2 forms one sector starting at secteurVert +
        ' secteurOrange. Without the flag, with dv1 20 and do2 47, valeur 29 gives 66 + 9 * 3 =
        ' 93.
        If valeur >= dv1 And valeur <= do2 Then
            amp = do2 - dv1
            indicteur_global = restant / amp
            Angle = secteurVert + secteurOrange + ((valeur - dv1) * indicteur_global)


        ElseIf valeur > do2 And valeur <= dr2 Then
            ' Above do2 and up to dr2 the needle stays fixed: 66 + 81 + 16.5 = 163.5 without the
            ' flag and 58 + 64 + 19 = 141 with it, plus ajuste.
            Angle = secteurVert + secteurOrange + restant + (secteurVert1 / 2) + ajuste

        ElseIf valeur >= do1 And valeur < dv1 Then
            amp = dv1 - do1
            indicteur_global = secteurOrange / amp
            Angle = secteurVert + (indicteur_global * (valeur - do1)) - ajuste

        ElseIf valeur >= dr1 And valeur <= do1 Then
            amp = do1 - dr1
            Angle = (secteurVert / 2) + ajuste
        End If

        CalculeAngleBACACaltalin = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran (2 secteurs) OK
    ''' Tjrs définnir les 4 valeurs pour spécifier le secteur vert
    ''' Déterm automatique faile vert qui varie si le secteur vert varie
    ''' Déterm totale
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngle2Secteurs(ByVal valeur As Single, ByVal dr1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single

        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurRoseEst As Integer
        Dim secteurRoseOuest As Integer

        Dim valeurMoyenne As Single
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajust = (180 - 2 * ajuste) / 180
        Else
            ratio_ajust = 1
        End If

        ' At ajuste 0 without the flag, each pink sector is 42 wide and green is 96. With the
        ' flag, left pink is 45, right pink is 40 and green is 95.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            secteurRoseOuest = CInt(45 * ratio_ajust)
            secteurRoseEst = CInt(40 * ratio_ajust)
            secteurVert = CInt((180 - secteurRoseOuest - secteurRoseEst) * ratio_ajust)
        Else
            secteurRoseOuest = CInt(42 * ratio_ajust)
            secteurRoseEst = CInt(42 * ratio_ajust)
            secteurVert = CInt((180 - (secteurRoseOuest * 2)) * ratio_ajust)
        End If


        valeurMoyenne = (dv1 + dv2) / 2
        ' Example without the flag, with dr1 0, dv1 10, dv2 30 and dr2 40: valeur 20 gives 90 and
        ' valeur 25 gives 90 + 5 * 4.8 = 114.
        If valeur > dv1 And valeur < dv2 Then
            amp = dv2 - dv1
            ' A zero span returns 0 at once instead of dividing by zero, and ajuste is not
            ' applied.
            If amp = 0 Then Return 0
            indicteur_global = secteurVert / amp
            Angle = 90 + ((valeur - valeurMoyenne) * indicteur_global)

        ElseIf valeur >= dr1 And valeur <= dv1 Then
            amp = dv1 - dr1
            If amp = 0 Then Return 0
            indicteur_global = secteurRoseOuest / amp
            Angle = ((valeur - dr1) * indicteur_global) + ajuste
        ElseIf valeur >= dv2 And valeur <= dr2 Then
            amp = dr2 - dv2
            If amp = 0 Then Return 0
            indicteur_global = secteurRoseEst / amp
            Angle = 180 - ((dr2 - valeur) * indicteur_global) - ajuste

        End If

        CalculeAngle2Secteurs = Angle

    End Function

    Public Function CalculeAngleGR(ByVal valeur As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single

        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurRose As Integer
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajust = (180 - 2 * ajuste) / 180
        Else
            ratio_ajust = 1
        End If

        ' The pink width is whatever remains of 180 after the scaled green. Example: ajuste 9
        ' without the flag gives green CInt(121.5) = 122, because halves round to even, and pink
        ' 58.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            secteurVert = CInt(131 * ratio_ajust)

        Else
            secteurVert = CInt(135 * ratio_ajust)

        End If
        secteurRose = 180 - secteurVert

        ' Without the flag, at ajuste 0, with dv1 0 and dv2 27, valeur 9 gives 9 * 5 = 45. A value
        ' exactly equal to dv1 matches no branch and returns 0.
        If valeur > dv1 And valeur < dv2 Then
            amp = dv2 - dv1
            indicteur_global = secteurVert / amp
            Angle = ((valeur - dv1) * indicteur_global) + ajuste

        ElseIf valeur >= dv2 And valeur <= dr2 Then
            amp = dr2 - dv2
            ' A zero span leaves the slope at 0, so the needle sits at secteurVert plus ajuste.
            If Not amp = 0 Then
                indicteur_global = secteurRose / amp
            End If
            ' With dr2 36, valeur 30 gives 135 + 3 * 5 = 150.
            Angle = secteurVert + ((valeur - dv2) * indicteur_global) + ajuste


        End If

        CalculeAngleGR = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran zone verte NDT OK 
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="dr1">debut rose</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleIP(ByVal valeur As Single, ByVal dr1 As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, Optional ByVal ajuste As Single = 0) As Single
        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurOrange As Integer
        Dim Restant As Integer
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single
        EcritFunctionName(MethodBase.GetCurrentMethod)

        If ajuste > 0 Then
            ratio_ajust = (180 - 2 * ajuste) / 180
        Else
            ratio_ajust = 1
        End If

        ' At ajuste 0 without the flag the widths are 33 and 33 with 114 left for green. With the
        ' flag they are 39 and 42 with 99 left.
        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            secteurVert = CInt(39 * ratio_ajust)
            secteurOrange = CInt(42 * ratio_ajust)

        Else
            secteurVert = CInt(33 * ratio_ajust)
            secteurOrange = CInt(33 * ratio_ajust)
        End If

        Restant = CInt((180 - (secteurVert + secteurOrange)) * ratio_ajust)

        ' Each lower bound is exclusive and each upper bound inclusive. Without the flag, with dr1
        ' 0, do1 10, dv1 20 and dv2 40, valeur 30 gives 66 + 10 * 5.7 = 123, valeur 15 gives 33 +
        ' 3.3 * 5 = 49.5 and valeur 5 gives 16.5.
        If valeur > dv1 And valeur <= dv2 Then
            amp = dv2 - dv1
            indicteur_global = Restant / amp
            Angle = (secteurVert + secteurOrange) + ((valeur - dv1) * indicteur_global) + ajuste
        ElseIf valeur > do1 And valeur <= dv1 Then
            amp = dv1 - do1
            indicteur_global = secteurOrange / amp
            Angle = secteurVert + (indicteur_global * (valeur - do1)) + ajuste

        ElseIf valeur > dr1 And valeur <= do1 Then
            amp = do1 - dr1
            indicteur_global = secteurVert / amp
            Angle = ((valeur - dr1) * indicteur_global) + ajuste
        End If

        ' A value at or below dr1, or above dv2, matches no branch and returns 0.
        CalculeAngleIP = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran (2 secteurs ) StatutMagnesmiue Agir OK 
    ''' </summary>
    ''' <param name="valeur">valeur à vérifier</param>
    ''' <param name="do2">debut rose</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="dr2">fin orange</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleMgrAgir(ByVal valeur As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single

        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurOrange As Integer
        Dim secteurRose As Integer
        Dim indicteur_global As Single
        Dim amp As Single
        ' The ratio is computed even when ajuste is 0, where it is 1. The widths are stored in
        ' Integers, so products are rounded with halves to even: ajuste 9 without the flag gives
        ' 99, 32 and 32.
        Dim ratio_ajust As Single = ((180 - 2 * ajuste) / 180)
        EcritFunctionName(MethodBase.GetCurrentMethod)


        If GestionInterfaces.ApplicationJalveLio.Lornenia Then
            secteurVert = ratio_ajust * 98

            secteurOrange = ratio_ajust * 42
            secteurRose = ratio_ajust * 40

        Else
            secteurVert = ratio_ajust * 110

            secteurOrange = ratio_ajust * 35
            secteurRose = ratio_ajust * 35

        End If


        ' Without the flag, at ajuste 0, with dv1 0, dv2 11, do2 18 and dr2 25: valeur 5 gives 50,
        ' valeur 15 gives 110 + 4 * 5 = 130 and valeur 20 gives 145 + 2 * 5 = 155. Both bounds are
        ' inclusive, and on a shared bound the earlier branch wins with the same angle.
        If valeur >= dv1 And valeur <= dv2 Then
            ' A span of 0 leaves the slope at 0 and the needle at the start of the sector.
            amp = dv2 - dv1
            If Not amp = 0 Then
                indicteur_global = secteurVert / amp
            End If
            Angle = ((valeur - dv1) * indicteur_global) + ajuste

        ElseIf valeur >= dv2 And valeur <= do2 Then

            amp = do2 - dv2
            If Not amp = 0 Then
                indicteur_global = secteurOrange / amp
            End If

            Angle = secteurVert + ((valeur - dv2) * indicteur_global) + ajuste

        ElseIf valeur >= do2 And valeur <= dr2 Then
            amp = dr2 - do2
            If Not amp = 0 Then
                indicteur_global = secteurRose / amp
            End If
            Angle = secteurVert + secteurOrange + ((valeur - do2) * indicteur_global) + ajuste

        End If

        ' Values below dv1 or above dr2 return 0.
        CalculeAngleMgrAgir = Angle

    End Function

    ''' <summary>
    ''' Calcul la position du cadran ( 4 secteurs ) StatutMagnesiue Chevres OK
    ''' </summary>
    ''' <param name="Valeur">valeur à vérifier</param>
    ''' <param name="do1">debut orange</param>
    ''' <param name="dv1">debut vert</param>
    ''' <param name="dv2">fin vert</param>
    ''' <param name="do2">fin orange</param>
    ''' <param name="dr2">fin rose</param>
    ''' <returns>Retourne la position de la valeur</returns>
    Public Function CalculeAngleMgrAgirChevres(ByVal Valeur As Single, ByVal do1 As Single, ByVal dv1 As Single, ByVal dv2 As Single, ByVal do2 As Single, ByVal dr2 As Single, Optional ByVal ajuste As Single = 0) As Single

        Dim Angle As Single
        Dim secteurVert As Integer
        Dim secteurOrange As Integer
        Dim indicteur_global As Single
        Dim amp As Single
        Dim ratio_ajust As Single = ((180 - 2 * ajuste) / 180)
        EcritFunctionName(MethodBase.GetCurrentMethod)


        'Secteur orange - vert - orange - rose
        secteurVert = ratio_ajust * 75
        ' The widths, 35 + 75 + 35 + 35, fill 180, and the last sector reuses the orange width.
        secteurOrange = ratio_ajust * 35


        ' Example with do1 0, dv1 7, dv2 22, do2 29 and dr2 36: valeur 3.5 gives 17.5, valeur 12
        ' gives 35 + 5 * 5 = 60, valeur 25 gives 110 + 3 * 5 = 125 and valeur 32 gives 145 + 3 * 5
        ' = 160.
        If Valeur >= do1 And Valeur < dv1 Then

            amp = dv1 - do1
            ' A span of 0 leaves Angle at 0 in this branch, whereas the later branches fall
            ' back to the start of their sector.
            If Not amp = 0 Then
                indicteur_global = secteurOrange / amp
                Angle = ((Valeur - do1) * indicteur_global) + ajuste
            End If

        ElseIf Valeur >= dv1 And Valeur <= dv2 Then

            amp = dv2 - dv1
            If Not amp = 0 Then
                indicteur_global = secteurVert / amp
            End If
            Angle = secteurOrange + ((Valeur - dv1) * indicteur_global) + ajuste

        ElseIf Valeur >= dv2 And Valeur <= do2 Then
            amp = do2 - dv2
            If Not amp = 0 Then
                indicteur_global = secteurOrange / amp
            End If
            Angle = (secteurOrange + secteurVert) + ((Valeur - dv2) * indicteur_global) + ajuste

        ElseIf Valeur >= do2 And Valeur <= dr2 Then
            amp = dr2 - do2
            If Not amp = 0 Then
                indicteur_global = secteurOrange / amp
            End If
            Angle = (secteurOrange + secteurOrange + secteurVert) + ((Valeur - do2) * indicteur_global) + ajuste

        End If

        ' Values below do1 or above dr2 match no branch and return 0.
        CalculeAngleMgrAgirChevres = Angle

    End Function

#End Region

#Region "Programme"
    ''' <summary>
    ''' Procédure d'affichage du dorrst corresponsdand à un appuis
    ''' </summary>
    ''' <param name="nomElement">Fichier HTML </param>
    ''' <remarks>Pas de retour</remarks>
    Public Sub AfficheAppui(ByVal nomElement As Declarations.Appuis, ByVal page As Object, Optional ByVal production As Production = Nothing, Optional ByVal atelier As Atelier = Nothing, Optional ByVal etape As Integer = 0, Optional phase As Phase = Nothing)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim lien As String
        Dim link_trad As String = ""
        Try
            ' APPUI_AFFICHE makes the method non-reentrant: a call made while it is set returns
            ' without doing anything. Both the normal path and the Catch clear it.
            If Not APPUI_AFFICHE Then
                APPUI_AFFICHE = True
                lien = ""
                ' The flag chooses between two tables of names. An Appuis value with no case in
                ' the active table leaves lien empty and ends with the "not available" message.
                If GestionInterfaces.ApplicationJalveLio.Lornenia Then
                    Select Case nomElement
                        Case Declarations.Appuis.GLUF4
                            lien = "GLFlash.TXT"
                        Case Declarations.Appuis.GLRum
                            lien = "GLRum.TXT"
                        Case Declarations.Appuis.GR
                            lien = "GLPass.TXT"
                        Case Declarations.Appuis.MAF4
                            lien = "MAFlash.TXT"
                        Case Declarations.Appuis.MPR
                            lien = "MARum.TXT"
                        Case Declarations.Appuis.MPI
                            lien = "MAPass.TXT"
                        Case Declarations.Appuis.MGR
                            lien = "MGRum.TXT"
                        Case Declarations.Appuis.MGP
                            lien = "MGPass.TXT"
                        Case Declarations.Appuis.EffiMat
                            lien = "SynchroRuminale.TXT"
                        Case Declarations.Appuis.GpH
                            lien = "RisqueAcidogene.TXT"
                        Case Declarations.Appuis.Baca
                            lien = "BACA.TXT"
                        Case Declarations.Appuis.BesoinEnEau
                            lien = "BESOIN_EAU.TXT"
                        Case Declarations.Appuis.Efficacite
                            lien = "PL7KgMs.TXT"
                        Case Declarations.Appuis.CO2
                            lien = "ImpactClimatique.TXT"
                        Case Declarations.Appuis.CristalSystem
                            lien = "BilanOligo.TXT"
                        Case Declarations.Appuis.ActionCalcul
                            ' Under ApplicationJalveLio.Lornenia, ActionCalcul has a document only
                            ' at step 3. Other steps leave lien empty and show the "not available"
                            ' message.
                            If etape = 3 Then
                                lien = "BPromilk.TXT"
                            End If
                    End Select

                Else
                    Select Case nomElement
                        Case Declarations.Appuis.NEC
                            lien = "NEC.TXT"
                        Case Declarations.Appuis.AGIR
                            lien = "AGIR.TXT"
                        Case Declarations.Appuis.BIO
                            lien = "BIO.TXT"
                        Case Declarations.Appuis.AGIP
                            lien = "AGIP.TXT"
                        Case Declarations.Appuis.IdealSystem
                            lien = "IDEALSYSTEM.TXT"
                        Case Declarations.Appuis.ActionCalcul
                            ' In this table the ActionCalcul name comes from RenvoieNom for the
                            ' current etape, with ".TXT" added.
                            lien = RenvoieNom(etape, "ACTION_CALCUL", "", "", "", False, True, True, "") + ".TXT"
                        Case Declarations.Appuis.BesoinEnEau
                            lien = "BESOIN_EAU.TXT"
                        Case Declarations.Appuis.ECMMSI
                            lien = "ECMMSI.TXT"
                        Case Declarations.Appuis.GLUF4
                            lien = "GLUF4.TXT"
                        Case Declarations.Appuis.MAF4
                            lien = "MAF4.TXT"
                        Case Declarations.Appuis.EFFI4
                            lien = "EFFI4.TXT"
                        Case Declarations.Appuis.GR
                            lien = "GR.TXT"
                        Case Declarations.Appuis.MGR
                            lien = "MGR.TXT"
                        Case Declarations.Appuis.MGP
                            lien = "MGP.TXT"
                        Case Declarations.Appuis.MPR
                            lien = "MPR.TXT"
                        Case Declarations.Appuis.MPI
                            lien = "MPI.TXT"
                        Case Declarations.Appuis.IdealPro
                            lien = "IPI.TXT"
                        Case Declarations.Appuis.CO2
                            lien = "CO2.TXT"
                        Case Declarations.Appuis.Verilait
                            lien = "VERILAIT.TXT"
                        Case Declarations.Appuis.GpH
                            lien = "GPH.TXT"
                        Case Declarations.Appuis.CristalSystem
                            lien = "CRISTALSYSTEM.TXT"
                        Case Declarations.Appuis.CIMSTI
                            lien = "COMPLEMENTMSTI.TXT"
                        Case Declarations.Appuis.CIUFL
                            lien = "COMPLEMENTUFL.TXT"
                        Case Declarations.Appuis.CIMAT
                            lien = "COMPLEMENTMAT.TXT"
                        Case Declarations.Appuis.PotentielColostral
                            lien = "POTENTIEL.TXT"
                        Case Declarations.Appuis.TailleParticules
                            lien = "AAJOUTER.TXT"
                        Case Declarations.Appuis.OptipHibre
                            lien = "AAJOUTER.TXT"
                        Case Declarations.Appuis.EffiMat
                            lien = "EFFI'MAT.TXT"
                        Case Declarations.Appuis.NDFDig
                            lien = "NDFdig.TXT"
                        Case Declarations.Appuis.Baca
                            lien = "BACA.TXT"
                    End Select
                End If
                If Not lien = "" Then
                    ' The name is looked up first in SOCIETE's folders. If nothing exists there
                    ' and SOCIETE is not the fixed fallback company folder of the active table,
                    ' the lookup is repeated with that folder.
                    link_trad = GetNomComplet(lien, production, atelier, phase, SOCIETE)
                    If GestionInterfaces.ApplicationJalveLio.Lornenia Then
                        If (link_trad = "" OrElse Not System.IO.File.Exists(link_trad)) And SOCIETE <> "LORNENIA" Then
                            link_trad = GetNomComplet(lien, production, atelier, phase, "LORNENIA")
                        End If
                    Else
                        If (link_trad = "" OrElse Not System.IO.File.Exists(link_trad)) And SOCIETE <> "CYNOBEX" Then
                            link_trad = GetNomComplet(lien, production, atelier, phase, "CYNOBEX")
                        End If
                    End If

                    ' The .TXT file found holds a reference: its whole text is taken as a document
                    ' name and looked for directly under REP_TRADUCTION\APPUIS\LANGUE_TXT.
                    If link_trad <> "" AndAlso System.IO.File.Exists(link_trad) Then
                        lien = System.IO.File.ReadAllText(link_trad, Encoding.Default)
                        lien = REP_TRADUCTION + "\APPUIS\" + LANGUE_TXT + "\" + lien
                    Else
                        lien = ""
                    End If

                    If lien <> "" Then


                        If File.Exists(lien) Then
                            Mouse.OverrideCursor = Cursors.Wait
                            Try
                                ' The document is handed to Process.Start. A failure is logged
                                ' with a message and reported to the user as unavailable.
                                Dim proc As Process = System.Diagnostics.Process.Start(lien)
                            Catch ex As Exception
                                ErrorMessage(ex, MethodBase.GetCurrentMethod)
                                Mouse.OverrideCursor = Cursors.Arrow
                                MsgBox(Traduire("Désolé, appui technique non disponible pour le moment !", False, False, ""))
                            End Try
                            ' The wait cursor is reset after either outcome of the start.
                            Mouse.OverrideCursor = Cursors.Arrow
                        Else
                            Mouse.OverrideCursor = Cursors.Arrow
                            MsgBox(Traduire("Désolé, appui technique non disponible pour le moment !", False, False, ""))
                        End If
                    Else
                        Mouse.OverrideCursor = Cursors.Arrow
                        MsgBox(Traduire("Désolé, appui technique non disponible pour le moment !", False, False, ""))
                    End If
                Else
                    Mouse.OverrideCursor = Cursors.Arrow
                    MsgBox(Traduire("Désolé, appui technique non disponible pour le moment !", False, False, ""))
                End If
                APPUI_AFFICHE = False
            End If
        Catch ex As Exception
            APPUI_AFFICHE = False
            ErrorMessage(ex, MethodBase.GetCurrentMethod)
            Mouse.OverrideCursor = Cursors.Arrow
            MsgBox(Traduire("Désolé, appui technique non disponible pour le moment !", False, False, ""))
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Tries paths from most to least specific and keeps the first that exists:
    ''' nomSociete\atelier\production\phase, then without phase, then without production, then
    ''' nomSociete alone, then the language folder, each followed by the file name. A level whose
    ''' object is Nothing is skipped. The last candidate is returned unchecked, so callers test
    ''' File.Exists again.
    ''' </summary>
    Private Function GetNomComplet(nomFichier As String, production As Production, atelier As Atelier, phase As Phase, nomSociete As String) As String
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim result As String = ""
        Try
            If Not IsNothing(production) And Not IsNothing(atelier) And Not IsNothing(phase) Then
                result = REP_TRADUCTION & "\APPUIS\" & LANGUE_TXT & "\" & nomSociete & "\" & atelier.Nom & "\" & production.Nom & "\" & phase.Nom & "\" & nomFichier
            End If
            If result = "" Or Not System.IO.File.Exists(result) Then
                If Not IsNothing(production) And Not IsNothing(atelier) Then
                    result = REP_TRADUCTION & "\APPUIS\" & LANGUE_TXT & "\" & nomSociete & "\" & atelier.Nom & "\" & production.Nom & "\" & nomFichier
                End If
                If result = "" Or Not System.IO.File.Exists(result) Then
                    If Not IsNothing(atelier) Then
                        result = REP_TRADUCTION & "\APPUIS\" & LANGUE_TXT & "\" & nomSociete & "\" & atelier.Nom & "\" & nomFichier
                    End If
                    If result = "" Or Not System.IO.File.Exists(result) Then
                        result = REP_TRADUCTION & "\APPUIS\" & LANGUE_TXT & "\" & nomSociete & "\" & nomFichier
                        If Not System.IO.File.Exists(result) Then
                            result = REP_TRADUCTION & "\APPUIS\" & LANGUE_TXT & "\" & nomFichier
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' On an exception the path built so far is returned, possibly empty.
            ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Picks an axis step from the series 500000, 300000, 100000, 50000 and so on down to 0.5, 0.3
    ''' and 0.1, the values (2s + 1) * 10 ^ (pas - 1). The result is returned as a boxed Single.
    ''' </summary>
    Public Function RenvoiePas(ByVal amplitude As Single, ByVal qtePas As Integer, Optional ByVal onForce As Boolean = False) As Object

        Dim pas As Integer
        Dim valpas As Single
        Dim TailleInterval As Single
        Dim resultat As Single
        Dim ValeurMini As Integer = 0
        EcritFunctionName(MethodBase.GetCurrentMethod)

        valpas = 500000

        If Not onForce Then

            ' Candidates run from largest to smallest, and each one giving fewer than qtePas
            ' intervals overwrites valpas, so the smallest such step wins. Example: amplitude 47
            ' and qtePas 10 give 5, since 47 / 5 = 9.4 while 47 / 3 = 15.7. If nothing fits, as
            ' with 5000000, the initial 500000 stays.
            For pas = 6 To ValeurMini Step -1
                For s As Integer = 2 To 0 Step -1
                    TailleInterval = (2 * s + 1) * 10 ^ (pas - 1)
                    resultat = amplitude / (TailleInterval)
                    If resultat < qtePas Then
                        valpas = TailleInterval
                    End If
                Next s
            Next pas
        Else

            ' onForce keeps only steps that split amplitude into exactly qtePas intervals, again
            ' the smallest. Single equality means only exact quotients, such as 50 / 5 = 10,
            ' match.
            For pas = 6 To ValeurMini Step -1
                For s As Integer = 2 To 0 Step -1
                    TailleInterval = (2 * s + 1) * 10 ^ (pas - 1)
                    resultat = amplitude / (TailleInterval)
                    If resultat = qtePas Then
                        valpas = TailleInterval
                    End If
                Next s
            Next pas
            ' Without an exact match the step becomes amplitude / (qtePas - 1). Amplitude 47 with
            ' qtePas 10 gives Ceiling(47 / 9) = 6, and amplitude 3.5 with qtePas 4 gives
            ' Round(1.1667, 1) = 1.2. A qtePas of 1 divides by zero.
            qtePas = qtePas - 1

            If valpas = 500000 Then
                If amplitude > 4 Then
                    valpas = Math.Ceiling(amplitude / qtePas)
                Else
                    valpas = Math.Round(amplitude / qtePas, 1)
                End If
            End If
        End If
        Return valpas
    End Function

    ''' <summary>
    ''' Stands in for the standard MsgBox for calls that resolve to this module. It sets the arrow
    ''' cursor while the dialog is open, then restores the previous override, Nothing included, so
    ''' callers that had Wait set get it back. A Nothing Buttons is 0, which shows OK only.
    ''' </summary>
    Public Function MsgBox(Prompt As Object, Optional Buttons As MsgBoxStyle = Nothing, Optional Title As Object = Nothing) As MsgBoxResult

        'Reprendre le curseur precedemment saisi avant l'affichage du message

        Dim ActualCursor As Cursor = Cursors.Arrow
        Try
            ActualCursor = Mouse.OverrideCursor
            System.Windows.Input.Mouse.OverrideCursor = Cursors.Arrow
        Catch ex As Exception
        End Try

        ' With no title given, the application's display name is used.
        If IsNothing(Title) Then
            Title = NOM_APPLI_AFFICHAGE
        End If

        MsgBox = Microsoft.VisualBasic.MsgBox(Prompt, Buttons, Title)

        Try
            System.Windows.Input.Mouse.OverrideCursor = ActualCursor
        Catch ex As Exception
        End Try

    End Function

    Public Sub ChangerValeurs(Of T)(ByRef valeur1 As T, ByRef valeur2 As T)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        ' T is generic, so the swap works for value and reference types, and both arguments must
        ' be variables passed ByRef.
        Dim valeur3 As T = valeur1
        valeur1 = valeur2
        valeur2 = valeur3
    End Sub
    ''' <summary>
    ''' Proécdure d'extraction du contenu des produits
    ''' </summary>
    ''' <param name="typeProduit">Type de produit a extraire (eleveur, régional, national, mondial)</param>
    Public Sub ExtractionProduits(typeProduit As Declarations.Location)
        EcritFunctionName(MethodBase.GetCurrentMethod)

        Dim NomFich As String

        ' REGIONAL, NATIONAL and MONDIAL get the enum name in the file name, for example
        ' Extract_produit_NATIONAL.txt. ELEVEUR and any other value share Extract_produit.txt.
        Select Case typeProduit
            Case Declarations.Location.REGIONAL, Declarations.Location.NATIONAL, Declarations.Location.MONDIAL
                NomFich = Declarations.REP_TEMP + "Extract_produit_" + typeProduit.ToString() + ".txt"
            Case Else
                NomFich = Declarations.REP_TEMP + "Extract_produit.txt"
        End Select

        ' Unlike ExtractionCritere there is no confirmation, and a failed delete is caught here
        ' and reported with the same "file busy" message as a failed write.
        ' ExtractionListeProduits manages the cursor.
        Try
            If Dir(NomFich) <> "" Then
                File.Delete(NomFich)
            End If
            If ExtractionListeProduits(typeProduit, NomFich) Then
                MsgBox(Traduire("Extraction terminée", False, False, "") & " : " & NomFich)

            Else
                MsgBox(Traduire("Impossible de supprimer ou générer le fichier, il doit être occupé", False, False, "") & " : (" & NomFich & ")")
            End If
        Catch ex As Exception
            MsgBox(Traduire("Impossible de supprimer ou générer le fichier, il doit être occupé", False, False, "") & " : (" & NomFich & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a tab-separated table: a header of "Nom produit" and each nutrient name in display
    ''' order, then one row per product with its value for each nutrient or an empty cell. Header
    ''' and rows walk the same nutrient list, which keeps the columns aligned, and each line ends
    ''' with a tab. Returns True on success. Any exception is logged, the cursor reset and False
    ''' returned.
    ''' </summary>
    Public Function ExtractionListeProduits(typeProduit As Declarations.Location, NomFich As String)
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            Dim nom As String
            Dim nb_elem As Integer
            Dim listeProduit As Object
            Dim listeProduitActive As Object
            Dim Code_Produit As String
            Dim listeElementsOrdreAffichage As List(Of Nutriment) = NutrimentRepository.GetListeElementsOrdreAffichage(False)

            ' The file is overwritten, not appended, and encoded in Windows-1251.
            Using sr As New StreamWriter(NomFich, False, Encoding.GetEncoding("Windows-1251"))
                nom = Traduire("Nom produit", False, False, "") & vbTab
                For nb_elem = 0 To listeElementsOrdreAffichage.Count - 1
                    nom = nom & RenvoieNom(listeElementsOrdreAffichage(nb_elem).Code_nutriment, "NUTRIMENT", "", "", "", False, True, False, "") & vbTab
                Next
                sr.WriteLine(nom)

                Dim listeProduits As Object

                ' National products are filtered by CODE_PAYS_BASE and sorted by name. Case Else
                ' leaves Nothing, and the For Each below then throws, which ends in False.
                Select Case typeProduit
                    Case Declarations.Location.ELEVEUR
                        listeProduits = ProduitRepository.GetListeElements(False, True, False, False)
                    Case Declarations.Location.REGIONAL
                        listeProduits = ProduitRegionalRepository.GetListeProduitsRegionaux(-1)
                    Case Declarations.Location.NATIONAL
                        listeProduits = (From prod In db.ProduitNational
                                        Where prod.Code_pays = CODE_PAYS_BASE
                                        Select prod).OrderBy(Function(prod) prod.Nom).ToList()
                    Case Declarations.Location.MONDIAL
                        listeProduits = LansaTro.BaseRepository.ProduitMondialRepository.GetListeElements(False, False)
                    Case Else
                        listeProduits = Nothing
                End Select

                ' All nutrient values for the location are loaded once here and filtered per
                ' product in memory below, rather than queried for each product.
                Select Case typeProduit
                    Case Declarations.Location.ELEVEUR
                        listeProduit = NutrimentProduitRepository.GetListeElementsTechnicienEnCours()
                    Case Declarations.Location.REGIONAL
                        listeProduit = (From nut In db.NutrimentProduitRegional
                        Where nut.Code_region = CODE_REGION_BASE
                        Select nut).ToList
                    Case Declarations.Location.NATIONAL
                        listeProduit = (From nut In db.NutrimentProduitNational
                        Where nut.Code_pays = CODE_PAYS_BASE
                        Select nut).ToList
                    Case Declarations.Location.MONDIAL
                        listeProduit = (From nut In db.NutrimentProduitMondial).ToList
                    Case Else
                        listeProduit = Nothing
                End Select


                For Each Produit As Object In listeProduits
                    nom = ""
                    nom = Produit.Nom & vbTab

                    ' The product code is read late-bound from a property that depends on the
                    ' location, so the product type must expose the matching one. Farmer values
                    ' are filtered again on technician and region.
                    Select Case typeProduit
                        Case Declarations.Location.ELEVEUR
                            Code_Produit = Produit.Code_produit
                            listeProduitActive = (From nut As NutrimentProduit In CType(listeProduit, List(Of NutrimentProduit))
                                                  Where nut.Code_produit = Code_Produit And nut.Code_user = CODE_TECHNICIEN_BASE And nut.Code_region_user = CODE_REGION_BASE
                                                  Select nut).ToList()

                        Case Declarations.Location.REGIONAL
                            Code_Produit = Produit.Code_produit_regional
                            listeProduitActive = (From nut As NutrimentProduitRegional In CType(listeProduit, List(Of NutrimentProduitRegional))
                                                  Where nut.Code_produit_regional = Code_Produit And nut.Code_region = CODE_REGION_BASE
                                                  Select nut).ToList()

                        Case Declarations.Location.NATIONAL
                            Code_Produit = Produit.Code_produit_national
                            listeProduitActive = (From nut As NutrimentProduitNational In CType(listeProduit, List(Of NutrimentProduitNational))
                                                  Where nut.Code_produit_national = Code_Produit And nut.Code_pays = CODE_PAYS_BASE
                                                  Select nut).ToList()

                        Case Declarations.Location.MONDIAL
                            Code_Produit = Produit.Code_produit_mondial
                            listeProduitActive = (From nut As NutrimentProduitMondial In CType(listeProduit, List(Of NutrimentProduitMondial))
                                                  Where nut.Code_produit_mondial = Code_Produit
                                                  Select nut).ToList()

                        Case Else
                            listeProduitActive = Nothing
                    End Select

                    For Each Impact As Nutriment In listeElementsOrdreAffichage
                        Dim codeNutriment As Integer = Impact.Code_nutriment
                        Dim Element_extraction As Object
                        ' SingleOrDefault throws when a product has two values for one nutrient,
                        ' which aborts the whole export with False.
                        Select Case typeProduit
                            Case Declarations.Location.ELEVEUR
                                Element_extraction = (From nut As NutrimentProduit In CType(listeProduitActive, List(Of NutrimentProduit))
                                                      Where nut.Code_nutriment = codeNutriment).Select(Function(nut) nut).SingleOrDefault
                            Case Declarations.Location.REGIONAL
                                Element_extraction = (From nut As NutrimentProduitRegional In CType(listeProduitActive, List(Of NutrimentProduitRegional))
                                                      Where nut.Code_nutriment = codeNutriment).Select(Function(nut) nut).SingleOrDefault
                            Case Declarations.Location.NATIONAL
                                Element_extraction = (From nut As NutrimentProduitNational In CType(listeProduitActive, List(Of NutrimentProduitNational))
                                                      Where nut.Code_nutriment = codeNutriment).Select(Function(nut) nut).SingleOrDefault
                            Case Declarations.Location.MONDIAL
                                Element_extraction = (From nut As NutrimentProduitMondial In CType(listeProduitActive, List(Of NutrimentProduitMondial))
                                                      Where nut.Code_nutriment = codeNutriment).Select(Function(nut) nut).SingleOrDefault
                            Case Else
                                Element_extraction = Nothing
                        End Select


                        ' A missing value or a Nothing Valeur leaves the cell empty, but the tab
                        ' is still written, so later columns stay in place.
                        If Not IsNothing(Element_extraction) AndAlso Not IsNothing(Element_extraction.Valeur) Then
                            nom = nom & Element_extraction.Valeur & vbTab
                        Else
                            nom = nom & vbTab
                        End If
                    Next
                    sr.WriteLine(nom)

                Next
            End Using
            Mouse.OverrideCursor = Cursors.Arrow
            Return True
        Catch ex As Exception
            ErrorWithoutMessage(ex, MethodBase.GetCurrentMethod)
            Mouse.OverrideCursor = Cursors.Arrow
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fonction de libération des objets
    ''' </summary>
    Public Sub ReleaseObject(ByVal obj As Object)
        ' ReleaseComObject returns the wrapper's remaining reference count, and looping until it
        ' reaches 0 drops every reference held through it. A non-COM object throws
        ' ArgumentException, which is caught. Finally forces a full garbage collection on every
        ' call.
        Try
            Dim intRel As Integer = 0
            Do
                intRel = System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            Loop While intRel > 0
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub
#End Region

#Region "Mail"

    ''' <summary>
    ''' Sends a French notice to the administrator address when a technician leaves or returns. The
    ''' body holds the technician's name and first name and the name RenvoieNom gives for
    ''' CODE_REGION_BASE. For an inactive technician the end date is read through .Value, so it must
    ''' be set whenever Inactif is. Returns EnvoieMessageParMail's result.
    ''' </summary>
    Public Function EnvoieMailTechnicien(ByVal technicienChange As Technicien) As Boolean
        EcritFunctionName(MethodBase.GetCurrentMethod)
        Dim adr As String = TechnicienModel.RenvoieEmailTechnicienAdministrateur()
        Dim objet As String = "Suivi des techniciens de CALTALIN"
        Dim contenu As String = "Le technicien " & technicienChange.Nom & " " & technicienChange.Prenom & " du client " & RenvoieNom(CODE_REGION_BASE, "REGION", "", "", "", False, True, False, "") & " "
        If technicienChange.Inactif Then
            contenu = contenu & "a été retiré du CALTALIN le " & technicienChange.Date_fin_activite.Value.ToShortDateString
        Else
            contenu = contenu & "a été réintégré dans CALTALIN"
        End If
        Return EnvoieMessageParMail(adr, objet, contenu, "", False, True)
    End Function

#End Region

    ''' <summary>
    ''' Shows the wait cursor over the whole application until it is set back.
    ''' </summary>
    Public Sub DisplayWaitCursor()
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

    ''' <summary>A value type or a string, the property types the program copies and compares field by field.</summary>
    Public Function IsPrimitiveType(ByVal t As Type) As Boolean
        ' Not t.IsClass is also True for structures, enums and interfaces. String is matched by
        ' its simple name only.
        Return Not t.IsClass Or t.Name = "String"
    End Function

    ''' <summary>
    ''' Nothing equals only Nothing. Otherwise both lists hold the same number of items, equal by
    ''' IsEquals in the same order.
    ''' </summary>
    Public Function IsListesEquals(Of T)(ByVal liste1 As List(Of T), ByVal liste2 As List(Of T)) As Boolean
        If IsNothing(liste1) OrElse IsNothing(liste2) Then Return IsNothing(liste1) AndAlso IsNothing(liste2)
        If liste1.Count <> liste2.Count Then Return False
        For i As Integer = 0 To liste1.Count - 1
            ' Unlike EstListesEgales, items are compared by their own Equals through IsEquals, not
            ' property by property.
            If Not IsEquals(liste1(i), liste2(i)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' True for the keys that move through a grid or open a cell without typing (arrows, Tab, F2,
    ''' Ctrl and Ctrl combinations): the grids' KeyDown handlers let them through without starting
    ''' an edit that empties the cell.
    ''' </summary>
    Function EstToucheSansSaisie(ByVal e As KeyEventArgs) As Boolean
        Select Case e.Key
            Case Key.Left, Key.Right, Key.Up, Key.Down, Key.Tab, Key.F2, Key.LeftCtrl, Key.RightCtrl
                Return True
        End Select
        ' Keyboard.Modifiers reads the current keyboard state rather than the event, so any key
        ' pressed while Ctrl is held, such as Ctrl+V, returns True.
        Return (Keyboard.Modifiers And ModifierKeys.Control) <> 0
    End Function

End Module
