' The objects that Param_Unite_Mesure declares among its page resources. Neither the page nor its
' code uses one of them by its key, so each holds no member.

Public Class ContextMenuPosition
End Class

Public Class Spline_KeyFrame_Animations
End Class

Public Class TooltipsParametrage
End Class

Public Class Conversion_Valeur_Longeur_Dimension
End Class

Public Class Largeur_Commande_Transport_Dimension
End Class

Public Class Principal
End Class
