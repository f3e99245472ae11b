''' <summary>
''' Shared read-only properties and functions query the Atelier tables and return either Atelier
''' objects sorted by NomTraduction or lists of Code_atelier values. Every member first passes its
''' own MethodInfo to EcritFunctionName. When a query throws, the exception goes to ErrorMessage and
''' the member returns Nothing, except RenvoieListeAteliersDispo, which returns an empty list. The
''' Evremex list and GetListeElementsUtiliseByInterface call RenvoieListeAteliersDispo first and
''' apply its result as an access filter. They also join AtelierApplicationJALVELIO on the current
''' application's Code_application.
''' </summary>
Public Class AtelierRepository

#Region "Requêtes GET"

   Public Shared ReadOnly Property GetListeAllElements() As IList
      Get
         EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

         Try
            ' The first ToList loads every row, so OrderBy sorts in memory rather than inside the
            ' query.
            Return (From source In db.Atelier
                    Select source).ToList.OrderBy(Function(x) x.NomTraduction).ToList
         Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' On failure callers get Nothing, not an empty list, so they must check for it before
            ' iterating.
            Return Nothing
         End Try

      End Get
   End Property

   Public Shared ReadOnly Property GetListeElementsInterface() As IList
      Get
         EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

         Try
            ' The two sources are filtered on matching Code_atelier. If the link table holds the
            ' same unit and application pair twice, the unit appears twice, because there is no
            ' Distinct here.
            Return (From source In db.Atelier, app In db.AtelierApplicationJALVELIO
                    Where app.Code_atelier = source.Code_atelier And
                       app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application
                    Select source).ToList.OrderBy(Function(x) x.NomTraduction).ToList
         Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
         End Try

      End Get
   End Property

   Public Shared ReadOnly Property GetListeAteliersDispoByPresentations(listePresentations As List(Of Integer)) As List(Of Integer)
      Get
         EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

         Try
            ' Presentation codes are first turned into application codes. A unit qualifies when it
            ' is linked to any of those applications.
            Dim listeAppDispo = ApplicationJalvelioRepository.GetListeElementsByPresentation(listePresentations)

            ' Distinct is needed because a unit linked to several available applications would
            ' otherwise repeat. For example, unit 5 linked to available apps 1 and 2 yields [5],
            ' not [5, 5].
            Return (From source In db.Atelier, app In db.AtelierApplicationJALVELIO
          Where app.Code_atelier = source.Code_atelier And
             listeAppDispo.Contains(app.Code_application_jalvelio)
          Select source.Code_atelier).Distinct().ToList
         Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return Nothing
         End Try

      End Get
   End Property

   ''' <summary>
   ''' There are three outcomes. A restricted user with active technician rows gets those units. A
   ''' restricted user without them gets the active units of CODE_REGION_BASE. Anyone else gets
   ''' every unit code.
   ''' </summary>
   Public Shared Function RenvoieListeAteliersDispo() As List(Of Integer)
      EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)

      Try
         Dim listeAtelierDispo As New List(Of Integer)

         ' Restriction applies only when AppliqueDroitsDAccess is true and AdministrateurAppli is
         ' false. Because the operator is And rather than AndAlso, both sides are always
         ' evaluated.
         If GestionInterfaces.AppliqueDroitsDAccess And Not GestionInterfaces.AdministrateurAppli Then

            'On vérifie d'abord si le technicien a des ateliers de spécifiés dans ses droits d'accès
            Dim listeatelieratechnicien = (From source In db.AtelierTechnicien
                                           Where source.Code_technicien = GestionInterfaces.CodeTechnicienDroitDAccess And
                                           source.Code_region = CODE_REGION_BASE And
                                           source.Inactif = False
                                           Select source).ToList

            'S'il n'y en a pas, en met tous ceux de la region par defaut
            If listeatelieratechnicien.Count = 0 Then
               ' GetValueOrDefault makes a null Inactif count as active, so such region rows are
               ' kept.
               listeAtelierDispo = (From source In db.AtelierRegion
                                    Where source.Code_region = CODE_REGION_BASE _
                            Where source.Inactif.GetValueOrDefault = False
                                    Select source.Code_atelier).ToList
            Else
               ' Only the technician's own active rows are used here. When none of them is active,
               ' the region defaults above apply instead.
               listeAtelierDispo = (From source In listeatelieratechnicien
                                    Where Not source.Inactif
                                    Select source.Code_atelier).ToList
            End If

         Else
            'Pas de droits d'accès, tous ateliers dispos
            listeAtelierDispo = (From source In db.Atelier
                          Select source.Code_atelier).ToList
         End If

         ' The list can legitimately be empty, for instance when the base region has no active
         ' units. The callers below then treat empty as no restriction.
         Return listeAtelierDispo
      Catch ex As Exception
         ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
         ' An empty list on failure reaches the Evremex and by-interface lists, which then apply
         ' no access filter.
         Return New List(Of Integer)
      End Try


   End Function


   Public Shared ReadOnly Property GetListeElementsEvremex() As List(Of Atelier)
      Get
         EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod())

         Try
            ' Access rights are resolved before the query so the list can be captured in the Where
            ' clause.
            Dim listeAtelierDispo = RenvoieListeAteliersDispo()
            ' An empty list of available units means no restriction, so every Evremex unit of
            ' the current application is returned.
            Return (From source In db.Atelier, app In db.AtelierApplicationJALVELIO
                          Where app.Code_atelier = source.Code_atelier And
                             app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                             source.Evremex = True And
                             (listeAtelierDispo.Count = 0 OrElse listeAtelierDispo.Contains(app.Code_atelier))
                          Select source).ToList.OrderBy(Function(x) x.NomTraduction).ToList

         Catch ex As Exception
            ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod())
            Return Nothing
         End Try
      End Get
   End Property

   Public Shared Function GetListeElementsUtilise() As List(Of Atelier)
      EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)


      Try
         ' Only Bilan_economique_manuel is filtered here, with no application join and no access
         ' rights.
         Return (From source In db.Atelier
                        Where source.Bilan_economique_manuel = False
                        Select source).ToList.OrderBy(Function(x) x.NomTraduction).ToList

      Catch ex As Exception
         ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
         Return Nothing
      End Try


   End Function


   Public Shared Function GetListeElementsUtiliseByInterface() As List(Of Atelier)
      EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
      Try
         ' As in the Evremex list, the unit list comes first and is checked against
         ' app.Code_atelier.
         Dim listeAtelierDispo = RenvoieListeAteliersDispo()
         ' As in the Evremex list, an empty list of available units lets every matching unit
         ' through.
         Return (From source In db.Atelier, app In db.AtelierApplicationJALVELIO
                       Where app.Code_atelier = source.Code_atelier And
                          app.Code_application_jalvelio = GestionInterfaces.ApplicationJalveLio.Code_application And
                          source.Bilan_economique_manuel = False And
                          (listeAtelierDispo.Count = 0 OrElse listeAtelierDispo.Contains(app.Code_atelier))
                       Select source).ToList.OrderBy(Function(x) x.NomTraduction).ToList
      Catch ex As Exception
         ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
         Return Nothing
      End Try
   End Function


   Public Shared Function GetElementByCode(codeElement As Integer) As Atelier
      EcritFunctionName(System.Reflection.MethodInfo.GetCurrentMethod)
      Try
         ' SingleOrDefault returns Nothing when no row matches. It throws when more than one row
         ' matches, and the catch then also yields Nothing.
         Return (From source In db.Atelier
                        Where source.Code_atelier = codeElement
                        Select source).SingleOrDefault
      Catch ex As Exception
         ErrorMessage(ex, System.Reflection.MethodInfo.GetCurrentMethod)
         Return Nothing
      End Try
   End Function
#End Region

End Class
