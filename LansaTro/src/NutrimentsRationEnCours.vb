''' <summary>
''' Value of one nutrient of one product of the ration being worked on. Valeur is the value as
''' entered, on dry matter when Ms is set and on fresh matter otherwise; RafraichitQuantiteMSMB
''' derives both bases from it with the product's dry matter (ValeurMSProduit, in %).
''' </summary>
Public Class NutrimentsRationEnCours
    Implements ICloneable

    Public Property Code_calcul As Integer
    Public Property Code_produit As Integer
    Public Property Code_nutriment As Integer
    Public Property Code_user As Integer
    Public Property Code_region_user As Integer
    Public Property Gere_par As String
    Public Property Ms As Boolean
    Public Property Valeur As Nullable(Of Single)
    Public Property ValeurMS As Single
    Public Property ValeurMB As Single
    Public Property ValeurMSProduit As Single
    Public Property NutrimentX As Nutriment
    Public Property ProduitX As Produit
    ''' <summary>The ration line of the product, when the nutrient was read from one.</summary>
    Public Property Produit As ProduitCalcul
    Public Property Etat As New Etat

    Public ReadOnly Property CodeProduit As Integer
        Get
            Return Code_produit
        End Get
    End Property

    Public ReadOnly Property CodeNutriment As Integer
        Get
            Return Code_nutriment
        End Get
    End Property

    ''' <summary>
    ''' Sets ValeurMS and ValeurMB from Valeur. With no value or no dry matter known, the base the
    ''' value was not entered on is left as it is.
    ''' </summary>
    Public Sub RafraichitQuantiteMSMB()
        If Not Valeur.HasValue Then
            Exit Sub
        End If
        If Ms Then
            ValeurMS = Valeur.Value
            If ValeurMSProduit <> 0 Then ValeurMB = Valeur.Value * ValeurMSProduit / 100
        Else
            ValeurMB = Valeur.Value
            If ValeurMSProduit <> 0 Then ValeurMS = Valeur.Value * 100 / ValeurMSProduit
        End If
    End Sub

    ''' <summary>
    ''' Copies each property of the origin (a NutrimentsRationEnCours or a product's nutrient row)
    ''' that this class has under the same name and type; the others stay as they are.
    ''' </summary>
    Public Sub CopyFrom(ByVal origin As Object)
        If IsNothing(origin) Then
            Exit Sub
        End If
        For Each pr As Reflection.PropertyInfo In GetType(NutrimentsRationEnCours).GetProperties()
            If pr.CanWrite Then
                Dim prOrigin As Reflection.PropertyInfo = origin.GetType().GetProperty(pr.Name)
                If Not IsNothing(prOrigin) AndAlso prOrigin.CanRead AndAlso pr.PropertyType.IsAssignableFrom(prOrigin.PropertyType) Then
                    pr.SetValue(Me, prOrigin.GetValue(origin, Nothing), Nothing)
                End If
            End If
        Next
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copie As NutrimentsRationEnCours = CType(MemberwiseClone(), NutrimentsRationEnCours)
        copie.Etat = CType(Etat.Clone(), Etat)
        Return copie
    End Function
End Class
