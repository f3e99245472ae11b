Namespace Rations.Parametres.View
Partial Public Class ChoixAffichageComplementation


End Class
End Namespace
