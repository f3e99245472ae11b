' Declares the SimpexMSSolver class, with no members, and imports the SimplexMethod namespace.
Imports LansaTro.SimplexMethod

Public Class SimpexMSSolver


End Class
