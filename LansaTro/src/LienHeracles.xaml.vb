' Shows breeders read from the HERACLES dBase files Eleveur.dbf and Contacts.dbf next to the
' breeders of the local database, and links the two. On Loaded, Init parses both DBF files into
' listeEleveurs and listeEleveursContacts and binds dgHeracles, then binds dgCaltalin from
' EleveurViewModel. Dragging a HERACLES row onto a local row writes its client code into that
' breeder's Code_client_heracles and takes the code away from any other breeder holding it.
' Selecting HERACLES rows and clicking btnDown creates or updates local breeders, taking names and
' email from the contact list loaded earlier, so Init must have run first.
Imports Declarations
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class LienHeracles

    ' Déclaration des tables
    Dim TRANSFERT_EFFECTUE As Boolean

    ''' <summary>
    ''' Name of the breeder being transferred, overwritten for each selected row and used both in
    ''' messages and in the new record.
    ''' </summary>
    Dim Nom, Prenom As String
    ''' <summary>
    ''' SYS_ID value of the HERACLES row being transferred, matched against the contacts' SYS_PID
    ''' value.
    ''' </summary>
    Dim ID As String

    ''' <summary>
    ''' Layout of Eleveur.dbf as left by LectureEnteteDbf: header size, record size, field count,
    ''' titles, start positions and lengths per field index, and the raw file bytes that the loader
    ''' walks afterwards.
    ''' </summary>
    Dim Nb_champsE As Integer
    Dim TitreE() As String
    Dim LChampE(), PosE() As Integer
    Dim NbRecE As Long
    Dim TailleEnteteE, TailleEnregE As Integer
    Dim NbIE As Long
    Dim BytesE() As Byte

    ''' <summary>
    ''' Same layout values for Contacts.dbf, filled by the same routine.
    ''' </summary>
    Dim Nb_champsC As Integer
    Dim TitreC() As String
    Dim LChampC(), PosC() As Integer
    Dim NbRecC As Long
    Dim TailleEnteteC, TailleEnregC As Integer
    Dim NbIC As Long
    Dim BytesC() As Byte

    ''' <summary>
    ''' listeEleveurs becomes the dgHeracles source, sorted by Nom_exploitation;
    ''' listeEleveursContacts is searched by Code_eleveur during transfers.
    ''' </summary>
    Dim listeEleveurs As New List(Of TableauHeracles)
    Dim listeEleveursContacts As New List(Of TableauHeraclesContacts)

    ''' <summary>
    ''' Translates the interface and sets up the banner with a close button.
    ''' </summary>
    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Traduit l'interface
        TraduireForm(Me)
        ' Paramétrage du bouton droitPAram
        ucBandeauButtons.InitFermer()

        ' Showing the breeder button is what makes BtnEleveurClick reachable from the banner.
        ucBandeauButtons.btnEleveur.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub BtnFermerClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnFermerClick
        EcritFunctionName(MethodBase.GetCurrentMethod())

        ' When hosted in a window, the parent is taken to be that Window and closed; otherwise the
        ' page navigates to the empty page.
        If Not IsNothing(Me.Parent) Then
            Dim MyWindow As Window = Me.Parent
            MyWindow.Close()
        Else
            NavigationService.Navigate(GestionInterfaces.ApplicationJalveLio.RenvoiePageVide())
        End If


    End Sub

    ''' <summary>
    ''' Loads the HERACLES grid, then the local grid, under a wait cursor; the HERACLES result is
    ''' not acted on, so the local grid loads even when the DBF files are missing.
    ''' </summary>
    Sub Init()

        EcritFunctionName(MethodBase.GetCurrentMethod())
        ' Affiche le sablier
        Mouse.OverrideCursor = Cursors.Wait

        'Charge la table HERACLES
        If Not (ChargerListeEleveursHeracles()) Then
        End If

        'Charge la table aux normes JalveLio
        ChargerListeEleveur()

        ' Rétablit la souris
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Parses both DBF files byte by byte, builds the HERACLES breeder and contact lists and binds
    ''' dgHeracles; returns False if a file is missing, the header read fails, Eleveur.dbf is empty
    ''' or any exception occurs.
    ''' </summary>
    Private Function ChargerListeEleveursHeracles() As Boolean

        Dim NumL, NumC, NumC1 As Long
        Dim Ligne As String
        Dim IAD, ICP, ITEL, IFAX, INOM, NoEl, IPrenom, IEmail, IVille As Integer
        Dim PosID As Integer

        EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Gestion des erreur
        Try
            EcritLog("Lecture des tables HERAKLES...")

            ' Vérifie l'existence des fichiers HERACLES
            If Dir(CHEMIN_HERACLES & "Eleveur.dbf") = "" Or Dir(CHEMIN_HERACLES & "Contacts.dbf") = "" Then
                ' Affiche le message d'erreur
                EcritLog("les tables HERAKLES ne sont pas trouvées dans " & Declarations.CHEMIN_HERACLES)
                ' Both files must exist; if either is missing nothing is read and the grid keeps
                ' its previous source.
                Return False
            End If

            ' A count of -1 is how a failed header read is recognised here.
            NbRecE = LectureEnteteDbf(CHEMIN_HERACLES & "Eleveur.dbf", TailleEnteteE, TailleEnregE, Nb_champsE, TitreE, PosE, LChampE, BytesE, False)
            EcritLog("Eleveur.dbf contient " & NbRecE & " enregistrements")

            If NbRecE = -1 Then
                Return False
            End If

            NbRecC = LectureEnteteDbf(CHEMIN_HERACLES & "Contacts.dbf", TailleEnteteC, TailleEnregC, Nb_champsC, TitreC, PosC, LChampC, BytesC, False)
            EcritLog("Contacts.dbf contient " & NbRecC & " enregistrements")

            'Recherche la position des champs
            NumC = 1
            IPrenom = 0
            PosID = 0
            IVille = 0
            ' Fields are indexed from 1; the scan covers indexes 1 to Nb_champsE - 1 and stops as
            ' soon as SYS_ID is matched, so a field placed after SYS_ID is not located and its
            ' index stays 0.
            Do While PosID = 0 And NumC < Nb_champsE
                Select Case TitreE(NumC)
                    Case "A00006"
                        'Récupération de la position de Ville
                        IVille = NumC
                    Case "A00023"
                        ' The A00023 column is later stored as Type_eleveur, and A00003 (INOM) as
                        ' Prenom, while field 1 becomes Nom.
                        IPrenom = NumC
                    Case "SYS_ID"
                        'Récupération de la position d'identification de l'eleveur
                        PosID = NumC
                    Case "A00022"
                        'Récupération de la position du NoEleveur
                        NoEl = NumC
                    Case "A00002"
                        'Récupération de la position de l'adresse
                        IAD = NumC
                    Case "A00003"
                        'Récupération de la position du prénom
                        INOM = NumC
                    Case "A00005"
                        'Récupération de la position du CP
                        ICP = NumC
                    Case "A00010"
                        'Récupération de la position du téléphone
                        ITEL = NumC
                    Case "A00011"
                        'Récupération de la position du fax
                        IFAX = NumC
                End Select
                NumC += 1
            Loop

            Dim PosPID_Contact As Integer
            Dim INOM_Contact, IPrenom_Contact As Integer
            ' If no A00002 column is found before SYS_PID, the first field is used as the contact
            ' name.
            INOM_Contact = 1
            IPrenom_Contact = 0
            PosPID_Contact = 0
            NumC = 1
            ' Same rule as for breeders: the scan stops at SYS_PID, so only columns before it are
            ' located.
            Do While PosPID_Contact = 0 And NumC < Nb_champsC

                Select Case TitreC(NumC)
                    Case "SYS_PID"
                        'Récupération de la position d'identification de l'eleveur
                        PosPID_Contact = NumC
                    Case "A00002"
                        'Récupération de la position du nom
                        INOM_Contact = NumC
                    Case "A00003"
                        'Récupération de la position du prénom
                        IPrenom_Contact = NumC
                    Case "A00023"
                        'Récupération de la position de l'email
                        IEmail = NumC
                End Select
                NumC += 1
            Loop

            'On positionne le pointeur sur le premier enregistrement
            NumC = TailleEnteteE - 1
            NbIE = 0
            Dim TL As New List(Of TableauHeracles)
            Dim EleveurTampon As TableauHeracles
            ' Each record starts with its one-byte flag at TailleEnteteE + k * TailleEnregE
            ' (0-based); with a header of 97 bytes and records of 50, record 1 has its flag at
            ' byte 97 and data at 98 to 146, and record 2 has its flag at 147.
            For NumL = 1 To NbRecE
                NumC += 1
                ' In DBF files a leading '*' marks a deleted record.
                If Not (Chr(BytesE(NumC)) = "*") Then
                    Ligne = ""
                    ' Ligne holds the record without its flag byte, and Mid$ reads it with 1-based
                    ' starts taken from PosE.
                    For NumC1 = 2 To TailleEnregE
                        NumC += 1
                        Ligne = Ligne + Chr(BytesE(NumC))
                    Next NumC1

                    If Ligne <> "" Then
                        ' Only records with a non-blank A00022 value are kept, and NbIE counts
                        ' them.
                        If Trim(Mid$(Ligne, PosE(NoEl), LChampE(NoEl))) <> "" Then
                            NbIE = NbIE + 1
                            ' SupprimerEspace removes only trailing spaces, and the Mid$ start
                            ' values come from the positions found in the scan above.
                            EleveurTampon = New TableauHeracles() With {.Code_eleveur = SupprimerEspace(Mid$(Ligne, PosE(PosID), LChampE(PosID))), _
                                                                   .Nom = SupprimerEspace(Mid$(Ligne, PosE(1), LChampE(1))), _
                                                                   .Type_eleveur = SupprimerEspace(Mid$(Ligne, PosE(IPrenom), LChampE(IPrenom))), _
                                                                   .Ville = SupprimerEspace(Mid$(Ligne, PosE(IVille), LChampE(IVille))), _
                                                                   .Code_client = SupprimerEspace(Mid$(Ligne, PosE(NoEl), LChampE(NoEl))), _
                                                                   .Adresse = SupprimerEspace(Mid$(Ligne, PosE(IAD), LChampE(IAD))), _
                                                                   .No_tel = SupprimerEspace(Mid$(Ligne, PosE(ITEL), LChampE(ITEL))), _
                                                                   .No_fax = SupprimerEspace(Mid$(Ligne, PosE(IFAX), LChampE(IFAX))), _
                                                                   .Prenom = SupprimerEspace(Mid$(Ligne, PosE(INOM), LChampE(INOM))), _
                                                                   .CP = SupprimerEspace(Mid$(Ligne, PosE(ICP), LChampE(ICP)))}
                            ' Nom_exploitation is Nom followed by Type_eleveur in brackets when
                            ' there is one: Nom "NORD" with type "GAEC" gives "NORD (GAEC)", and
                            ' with an empty type just "NORD".
                            EleveurTampon.Nom_exploitation = Trim(EleveurTampon.Type_eleveur)
                            If EleveurTampon.Nom_exploitation <> "" Then
                                EleveurTampon.Nom_exploitation = " (" + EleveurTampon.Nom_exploitation + ")"
                            End If
                            EleveurTampon.Nom_exploitation = Trim(EleveurTampon.Nom) & EleveurTampon.Nom_exploitation
                            TL.Add(EleveurTampon)
                        End If

                    End If


                Else
                    ' Skips the remaining TailleEnregE - 1 bytes of a deleted record, so the next
                    ' increment lands on the next flag byte.
                    NumC += TailleEnregE - 1

                End If


            Next

            ' The grid shows breeders in Nom_exploitation order.
            listeEleveurs = (From x In TL Order By x.Nom_exploitation).ToList

            'Charge la table des contacts
            NumC = TailleEnteteC
            ' Clearing the list keeps a second Loaded from appending the same contacts again.
            NbIC = 0
            listeEleveursContacts.Clear()

            For NumL = 1 To NbRecC

                'Constitution de l'enregistrement
                Ligne = ""

                ' The pointer starts at TailleEnteteC, so each pass reads TailleEnregC bytes
                ' beginning just after the record's flag: with a header of 97 and records of 40,
                ' record 1 is read from bytes 98 to 137.
                For NumC1 = 1 To TailleEnregC
                    NumC += 1
                    Ligne = Ligne + Chr(BytesC(NumC))
                Next

                ' NumC - TailleEnregC points back to the byte just before the characters read,
                ' which is the record's flag (byte 97 in the example above).
                If Ligne <> "" AndAlso Not (Chr(BytesC(NumC - TailleEnregC)) = "*") Then

                    'On incrémente le compteur des enregistrements importés
                    NbIC = NbIC + 1

                    'Mémorise l'enregistrement
                    Dim MyContact As New TableauHeraclesContacts() With {.Code_eleveur = SupprimerEspace(Mid$(Ligne, PosC(PosPID_Contact), LChampC(PosPID_Contact))), _
                                                                              .Nom = SupprimerEspace(Mid$(Ligne, PosC(INOM_Contact), LChampC(INOM_Contact))), _
                                                                              .Prenom = SupprimerEspace(Mid$(Ligne, PosC(IPrenom_Contact), LChampC(IPrenom_Contact))), _
                                                                              .Email = SupprimerEspace(Mid$(Ligne, PosC(IEmail), LChampC(IEmail)))}

                    ' Sépare le nom et le prénom
                    NumC1 = InStr(MyContact.Nom, " ")
                    ' A contact name holding a space is split at the first space and overrides the
                    ' A00003 value: "ALPHA BETA" gives Nom "ALPHA" and Prenom "BETA".
                    If NumC1 <> 0 Then
                        MyContact.Prenom = Mid$(MyContact.Nom, NumC1 + 1)
                        MyContact.Nom = Left$(MyContact.Nom, NumC1 - 1)
                    End If

                    listeEleveursContacts.Add(MyContact)

                End If

            Next

            ' The grid is bound only when Eleveur.dbf has records, even if none of them passed the
            ' A00022 filter.
            If NbRecE <> 0 Then
                dgHeracles.ItemsSource = listeEleveurs
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Any parsing error is handed to ErrorWithoutMessage and reported to Init as False.
            ErrorWithoutMessage(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes trailing spaces from strings of three or more characters; Nothing and shorter
    ''' strings come back unchanged, so "AB " becomes "AB" but "A " stays as it is.
    ''' </summary>
    Private Function SupprimerEspace(ByVal origin As String) As String

        EcritFunctionName(MethodBase.GetCurrentMethod())

        If IsNothing(origin) Then
            Return origin
        End If

        If origin.Length < 3 Then
            Return origin
        End If

        ' An all-space string shrinks down to an empty string, where Right returns "" and the loop
        ' ends.
        If Right(origin, 1) = " " Then
            Do
                origin = Left(origin, origin.Length - 1)
            Loop While Right(origin, 1) = " "
        End If
        Return origin

    End Function

    ''' <summary>
    ''' Binds dgCaltalin to the local breeders sorted by Nom, then Prenom; it runs at load time and
    ''' again after a transfer so new or updated breeders appear.
    ''' </summary>
    Sub ChargerListeEleveur()

        EcritFunctionName(MethodBase.GetCurrentMethod())

        ' Créer un collection view et trie les éléments
        Dim liste As List(Of Eleveur) = EleveurViewModel.GetListeElements(True)

        ' Trie la collection
        Dim OrderedList As IOrderedEnumerable(Of Eleveur) = liste.OrderBy(Function(x) x.Nom).ThenBy(Function(x) x.Prenom)

        ' Remplie la datagrid
        dgCaltalin.ItemsSource = OrderedList.ToList()

    End Sub

    ''' <summary>
    ''' Dragged HERACLES row and local breeder it was dropped on; the drop handler sets both and
    ''' reads them for its checks and updates.
    ''' </summary>
    Dim _selectedItem As TableauHeracles
    Dim _targetItem As Eleveur

    ''' <summary>
    ''' Starts a drag of the selected HERACLES row while the left button is held over it; the row
    ''' object itself is the drag data.
    ''' </summary>
    Private Sub DgHeraclesMouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles dgHeracles.MouseMove

        If e.LeftButton = MouseButtonState.Pressed Then
            Dim point As Point = e.GetPosition(dgHeracles)
            Dim test = VisualTreeHelper.GetParent(e.OriginalSource)
            ' A drag starts only when the element under the mouse has a ContentPresenter as visual
            ' parent, as cell content does.
            If TypeOf test Is ContentPresenter Then

                Dim z = dgHeracles.SelectedItem

                _selectedItem = CType(z, TableauHeracles)
                If Not (z Is Nothing) Then
                    ' The container can be Nothing when the row is not generated on screen, and
                    ' then no drag starts.
                    Dim row = CType(dgHeracles.ItemContainerGenerator.ContainerFromItem(z), DataGridRow)

                    If Not (row Is Nothing) Then
                        ' DoDragDrop blocks until the drop ends. The drop handler takes the
                        ' dragged record from the drag data.
                        Dim MyRes As DragDropEffects = DragDrop.DoDragDrop(CType(row, DependencyObject), z, DragDropEffects.Move)
                        If (MyRes = DragDropEffects.Move) AndAlso Not (_targetItem Is Nothing) Then
                            _selectedItem = CType(z, TableauHeracles)
                        End If
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' While dragging over dgCaltalin, refuses the drop unless the pointer is inside a row; marking
    ''' the event handled keeps the grid from applying its own drag handling.
    ''' </summary>
    Private Sub DgCaltalinCheckDropTarget(ByVal sender As Object, ByVal e As DragEventArgs) Handles dgCaltalin.DragEnter, dgCaltalin.DragLeave, dgCaltalin.DragOver

        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement))
        If row Is Nothing Then
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Links the dragged HERACLES breeder to the local breeder of the row it was dropped on, after
    ''' up to two confirmations.
    ''' </summary>
    Private Sub DgHeraclesDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles dgCaltalin.Drop
        EcritFunctionName(MethodBase.GetCurrentMethod())

        e.Effects = DragDropEffects.None
        e.Handled = True

        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, UIElement))

        ' DoDragDrop was given the TableauHeracles itself, so asking for that type returns the
        ' same object, or Nothing for data from elsewhere.
        Dim dragged = TryCast(e.Data.GetData(GetType(TableauHeracles)), TableauHeracles)

        If row IsNot Nothing AndAlso dragged IsNot Nothing Then
            _selectedItem = dragged
            _targetItem = CType(row.DataContext, Eleveur)
            e.Effects = DragDropEffects.Move

            Dim EleveurASupprimer As Eleveur

            ' A HERACLES row without a client code cannot be linked.
            If _selectedItem.Code_client = "" Then
                MsgBox(Traduire("Impossible d'attribuer ce client HERACLES, il n'a pas lui même de code client !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Return
            End If

            ' Replacing an existing, different code needs a Yes from the user; the same code goes
            ' on to the final message instead.
            If _targetItem.Code_client_heracles <> "" And _targetItem.Code_client_heracles <> _selectedItem.Code_client Then
                MsgBox(Traduire("Ce client est déjà associé avec un client HERACLES dont le code est ", False, False, "") & _targetItem.Code_client_heracles, MsgBoxStyle.OkOnly, Nothing)
                If MsgBox(Traduire("Voulez-vous lui changer ce code ?", False, False, ""), MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If

            ' Looks for another local breeder that already holds this HERACLES code, since a code
            ' is moved rather than shared.
            EleveurASupprimer = EleveurViewModel.GetElementByCodeHeracles(_selectedItem.Code_client, -1, -1)
            If Not IsNothing(EleveurASupprimer) AndAlso EleveurASupprimer.Code_eleveur <> _targetItem.Code_eleveur Then
                Dim MyMessage As String
                MyMessage = Traduire("Un autre éleveur est déjà associé avec ce client HERACLES (", False, False, "") & EleveurASupprimer.Nom_exploitation & ")"
                MyMessage = MyMessage & vbCr & Traduire("Cet éleveur ne sera plus associé à ce code client HERACLES, voulez-vous continuer ?", False, False, "")
                If MsgBox(MyMessage, MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If

            ' Met à jour l'éleveur qui porte la target comme code client s'il n'est pas déjà associé
            If _targetItem.Code_client_heracles <> _selectedItem.Code_client Then
                ' The target is saved first with Statut 2, the same value the transfer sets on
                ' updated breeders.
                _targetItem.Code_client_heracles = _selectedItem.Code_client
                _targetItem.Statut = 2
                db.SubmitChanges()
                ' Vide l'élément à supprimer
                If Not IsNothing(EleveurASupprimer) AndAlso EleveurASupprimer.Code_eleveur <> _targetItem.Code_eleveur Then
                    ' The former holder loses the code and is also marked with Statut 2, so both
                    ' changed breeders carry that status.
                    EleveurASupprimer.Code_client_heracles = ""
                    EleveurASupprimer.Statut = 2
                    db.SubmitChanges()
                End If
                MsgBox(Traduire("Le client HERACLES a été associé avec le client CALTALIN !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            Else
                ' Reached when the target already carries exactly this code, so nothing is
                ' written.
                MsgBox(Traduire("Ce client CALTALIN a déjà été identifié comme étant ce client dans HERACLES !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
            End If

        End If


    End Sub

    ''' <summary>
    ''' Walks up the visual tree from element, element included, and returns the first node of type
    ''' T; returns Nothing if element is Nothing or the walk reaches a parent that is not a
    ''' UIElement.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As UIElement)(ByVal element As UIElement) As T
        Dim parent = element
        While parent IsNot Nothing
            Dim correctlyTyped = TryCast(parent, T)
            If correctlyTyped IsNot Nothing Then
                Return correctlyTyped
            End If

            parent = TryCast(VisualTreeHelper.GetParent(parent), UIElement)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Creates or updates a local breeder for each selected HERACLES row, asking before each
    ''' update, then reloads the local grid and reports the result.
    ''' </summary>
    Private Sub BtnDownClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDown.Click
        EcritFunctionName(MethodBase.GetCurrentMethod())

        Dim I As Long
        Dim PID As Long

        Dim ok As Boolean

        ' Affiche le sablier
        Mouse.OverrideCursor = Cursors.Wait
        EcritLog("Transfert d'éleveurs depuis HERACLES")

        ' Récupère le nombre d'éleveurs
        If dgHeracles.Items.Count < 0 Then
            I = 65536 + dgHeracles.Items.Count
        Else
            I = dgHeracles.Items.Count
        End If
        EcritLog("...parmi " & I & " éleveurs")

        ' Reset so the closing message reflects only this click.
        TRANSFERT_EFFECTUE = False
        Dim newRec As Boolean

        EcritLog("Nb sélectionnés = " & dgHeracles.SelectedItems.Count)

        For Each SelectedItemEleveur As TableauHeracles In dgHeracles.SelectedItems

            ' Charge les enregistrements correspondant à l'éleveur sélectionné
            ID = SelectedItemEleveur.Code_eleveur

            ' The contact whose SYS_PID equals the breeder's SYS_ID supplies the names and the
            ' email; only the first match is used.
            Dim leCont As TableauHeraclesContacts = Aggregate con In listeEleveursContacts
                                                        Where con.Code_eleveur = ID
                                                        Into FirstOrDefault()
            If IsNothing(leCont) Then
                ' On récupère le Nom et le Prénom dans le contact
                PID = InStr(SelectedItemEleveur.Nom, " ")
                ' Without a contact, the HERACLES Nom is split at its first space: "NORD SUD"
                ' gives Nom "NORD" and Prenom "SUD", and a name without a space leaves Prenom
                ' empty.
                If PID <> 0 Then
                    Prenom = Mid$(SelectedItemEleveur.Nom, PID + 1)
                    Nom = Left$(SelectedItemEleveur.Nom, PID - 1)
                Else
                    Nom = SelectedItemEleveur.Nom
                    Prenom = ""
                End If
            Else
                Nom = leCont.Nom
                Prenom = leCont.Prenom
            End If

            ok = True
            newRec = True

            ' A row without a client code is reported and skipped, and the wait cursor is cleared
            ' so the message box gets a normal pointer.
            If SelectedItemEleveur.Code_client = "" Then
                ' Pas de traitement possible sans code client HERACLES
                Mouse.OverrideCursor = Cursors.Arrow
                MsgBox(Nom & " " & Prenom & Traduire(" : Ce client n'est pas correctement renseigné dans HERACLES, impossible de le récupérer !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)

            Else

                ' Recherche l'éleveur déjà associé à ce code client HERACLES
                Dim CodeClient As String = SelectedItemEleveur.Code_client
                Dim leEleveur As Eleveur = EleveurViewModel.GetElementByCodeHeracles(CodeClient, -1, -1)
                ' A match whose Code_eleveur is 0 is refused just like a missing client code.
                If Not IsNothing(leEleveur) AndAlso leEleveur.Code_eleveur = 0 Then
                    Mouse.OverrideCursor = Cursors.Arrow
                    MsgBox(Nom & " " & Prenom & Traduire(" : Ce client n'est pas correctement renseigné dans HERACLES, impossible de le récupérer !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                Else

                    ' Si l'éleveur existe dans la database, sa mise à jour est confirmée par l'utilisateur
                    If Not IsNothing(leEleveur) Then
                        ' An existing breeder is only updated after a Yes; No leaves ok False and
                        ' skips the row.
                        If MsgBox(Traduire("Voulez-vous mettre à jour l'éleveur", False, False, "") & " " & leEleveur.Nom_exploitation & " ?", MsgBoxStyle.YesNo, NOM_APPLI_AFFICHAGE) = MsgBoxResult.No Then
                            ok = False
                        Else
                            newRec = False
                        End If
                    End If

                    If ok Then
                        ' Mise à jour de la base 
                        Dim MyEleveurViewModel = New EleveurViewModel()

                        ' A new breeder takes the base technician, region and country codes,
                        ' today's date, all HERACLES fields and Statut 1 before AjouterElement
                        ' stores it.
                        If newRec Then
                            ' Création d'un éleveur
                            MyEleveurViewModel.CreateNewEleveur()
                            MyEleveurViewModel.EleveurEnCours.SetCodeEleveur()
                            MyEleveurViewModel.EleveurEnCours.Code_user = CODE_TECHNICIEN_BASE
                            MyEleveurViewModel.EleveurEnCours.Code_region_user = CODE_REGION_BASE
                            MyEleveurViewModel.EleveurEnCours.Code_region = CODE_REGION_BASE
                            MyEleveurViewModel.EleveurEnCours.Code_technicien = CODE_TECHNICIEN_BASE
                            MyEleveurViewModel.EleveurEnCours.Date_creation = Date.Now
                            MyEleveurViewModel.EleveurEnCours.Nom = Nom
                            MyEleveurViewModel.EleveurEnCours.Prenom = Prenom
                            MyEleveurViewModel.EleveurEnCours.Nom_exploitation = SelectedItemEleveur.Nom_exploitation
                            MyEleveurViewModel.EleveurEnCours.Adresse1 = SelectedItemEleveur.Adresse
                            MyEleveurViewModel.EleveurEnCours.Code_postal = SelectedItemEleveur.CP
                            MyEleveurViewModel.EleveurEnCours.Ville = SelectedItemEleveur.Ville
                            MyEleveurViewModel.EleveurEnCours.No_telephone = SelectedItemEleveur.No_tel
                            MyEleveurViewModel.EleveurEnCours.No_fax = SelectedItemEleveur.No_fax
                            MyEleveurViewModel.EleveurEnCours.Code_client_heracles = SelectedItemEleveur.Code_client
                            MyEleveurViewModel.EleveurEnCours.Code_pays = CODE_PAYS_BASE
                            If Not IsNothing(leCont) Then MyEleveurViewModel.EleveurEnCours.email = leCont.Email
                            MyEleveurViewModel.EleveurEnCours.Statut = 1
                            MyEleveurViewModel.AjouterElement()
                        Else
                            ' Ouverture de l'éleveur
                            MyEleveurViewModel.OpenEleveur(leEleveur)
                            ' An update rewrites only address, postcode, town, phone, fax, code
                            ' and email; names and Nom_exploitation keep their local values.
                            MyEleveurViewModel.EleveurEnCours.Adresse1 = SelectedItemEleveur.Adresse
                            MyEleveurViewModel.EleveurEnCours.Code_postal = SelectedItemEleveur.CP
                            MyEleveurViewModel.EleveurEnCours.Ville = SelectedItemEleveur.Ville
                            MyEleveurViewModel.EleveurEnCours.No_telephone = SelectedItemEleveur.No_tel
                            MyEleveurViewModel.EleveurEnCours.No_fax = SelectedItemEleveur.No_fax
                            MyEleveurViewModel.EleveurEnCours.Code_client_heracles = SelectedItemEleveur.Code_client
                            If Not IsNothing(leCont) Then leEleveur.email = leCont.Email
                            MyEleveurViewModel.EleveurEnCours.Statut = 2 ' on met le tag à updatè
                            MyEleveurViewModel.ModifierElement()
                        End If

                        ' Any single creation or update is enough for the grid reload and closing
                        ' message.
                        TRANSFERT_EFFECTUE = True
                    End If

                End If

            End If

        Next

        'Renvoi d'un Message Box pour indiquer que le transfert est bien terminé
        If dgHeracles.SelectedItems.Count = 0 Then
            ' With nothing selected the loop above did nothing, so the user is asked to select
            ' rows first.
            MsgBox(Traduire("Sélectionnez d'abord des éleveurs HERACLES !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
        Else
            If TRANSFERT_EFFECTUE = True Then
                ChargerListeEleveur()
                Mouse.OverrideCursor = Cursors.Arrow
                ' With one row, newRec tells whether it was updated (False) or created (True),
                ' which decides the wording.
                If dgHeracles.SelectedItems.Count = 1 Then
                    If (newRec) = False Then
                        MsgBox(Traduire("Fiche éleveur complétée !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    Else
                        MsgBox(Traduire("N'oubliez pas d'aller compléter la fiche de cet éleveur !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                    End If
                Else
                    MsgBox(Traduire("N'oubliez pas d'aller compléter la fiche de ces éleveurs !", False, False, ""), MsgBoxStyle.OkOnly, Nothing)
                End If
            End If
        End If

        ' Restores the normal pointer whatever path was taken, including rows refused or declined.
        Mouse.OverrideCursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Shows the given text in the alarm label.
    ''' </summary>
    Public Sub SetAlarm(ByVal alarm As String)
        EcritFunctionName(MethodBase.GetCurrentMethod())

        lblAlarme.Text = alarm
        lblAlarme.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Hides the alarm label; its text is left in place.
    ''' </summary>
    Public Sub CacherAlarm()
        EcritFunctionName(MethodBase.GetCurrentMethod())

        lblAlarme.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Loaded can fire each time the page enters the visual tree, and each time both grids are
    ''' reloaded from scratch.
    ''' </summary>
    Private Sub LienHeraclesLoaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Init()

        EcritFunctionName(MethodBase.GetCurrentMethod())
    End Sub

    ''' <summary>
    ''' A double click on a local breeder opens its detail sheet, just as the banner's breeder
    ''' button does.
    ''' </summary>
    Private Sub DgCaltalinMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgCaltalin.MouseDoubleClick

        EcritFunctionName(MethodBase.GetCurrentMethod())

        BtnEleveurClick(ucBandeauButtons.btnEleveur, New Windows.RoutedEventArgs)

    End Sub

    ''' <summary>
    ''' Opens the selected local breeder in a Param_Eleveur sheet inside a modal window owned by the
    ''' main window; with no selection nothing happens, and ShowDialog blocks until the window is
    ''' closed.
    ''' </summary>
    Private Sub BtnEleveurClick(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ucBandeauButtons.BtnEleveurClick

        EcritFunctionName(MethodBase.GetCurrentMethod())

        If Not IsNothing(dgCaltalin.SelectedItem) Then

            'Crée une fiche détaillée
            Dim FicheDetaillee = New Param_Eleveur()

            'Initialise la fiche détaillée
            FicheDetaillee.Init(Me, CType(dgCaltalin.SelectedItem, Eleveur))

            'Crée une fenêtre vide
            Dim WindowFicheDetaillee = New WindowVide

            'Paramétre la fenêtre pour laquelle cette page sera à l'intérieur
            WindowFicheDetaillee.Owner = MyMainWindow

            'Insére
            WindowFicheDetaillee.Content = FicheDetaillee

            'Affiche la fenêtre
            WindowFicheDetaillee.ShowDialog()

        End If

    End Sub

End Class
