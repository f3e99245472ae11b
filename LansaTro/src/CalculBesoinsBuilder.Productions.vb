''' <summary>
''' Provides one concrete builder per calculation variant. Each subclass of CalculBesoinsBuilder
''' only constructs a specific CalculeBesoins calculator and stores it in the inherited
''' calculBesoins member. All other behaviour comes from the base class, which works on whichever
''' calculator the chosen subclass placed there. A caller therefore selects the variant solely by
''' which builder it instantiates. Adding a variant means adding a matching subclass with the same
''' one-line constructor.
''' </summary>
Public Class CalculBesoinsVLMLBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsVLML
    End Sub
End Class

Public Class CalculBesoinsVLFLBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        ' Visual Basic runs the implicit parameterless base constructor before this assignment.
        ' Code inside CalculBesoinsBuilder's constructor therefore sees whatever value the base
        ' class left in calculBesoins, not this calculator.
        Me.calculBesoins = New CalculeBesoinsVLFL
    End Sub
End Class
Public Class CalculBesoinsRobotsBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsRobots
    End Sub
End Class
Public Class CalculBesoinsCLTarieBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsCLTarie
    End Sub
End Class
Public Class CalculBesoinsCLDLBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsCLDL
    End Sub
End Class
Public Class CalculBesoinsCLMLBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsCLML
    End Sub
End Class

Public Class CalculBesoinsCLFLLLBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        ' The pattern is the same as every other builder here: the constructor takes no arguments,
        ' so the calculator is always created with its own parameterless constructor and cannot be
        ' configured through the builder.
        Me.calculBesoins = New CalculeBesoinsCLFLLL
    End Sub
End Class
Public Class CalculBesoinsBLpreparationMBBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBLpreparationMB
    End Sub
End Class
Public Class CalculBesoinsBL1Builder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBL1
    End Sub
End Class
Public Class CalculBesoinsBL2Builder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBL2
    End Sub
End Class
Public Class CalculBesoinsBL3Builder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBL3
    End Sub
End Class
Public Class CalculBesoinsBLFLBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBLFL
    End Sub
End Class
Public Class CalculBesoinsPreparationMBBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        ' This builds the same calculator type as CalculBesoinsBLpreparationMBBuilder, so both
        ' builders hand the base class an identical kind of calculator.
        Me.calculBesoins = New CalculeBesoinsBLpreparationMB
    End Sub
End Class
Public Class CalculBesoinsJBBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsJB
    End Sub
End Class
Public Class CalculBesoinsBRBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBR
    End Sub
End Class
Public Class CalculBesoinsGPBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsGP
    End Sub
End Class
Public Class CalculBesoinsGEViandeBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsGEViande
    End Sub
End Class
Public Class CalculBesoinsGELaitBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsGELait
    End Sub
End Class
Public Class CalculBesoinsGenVBBBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        ' The subclass is fixed at compile time; nothing here chooses a calculator at run time.
        Me.calculBesoins = New CalculeBesoinsGenVBB
    End Sub
End Class
Public Class CalculBesoinsVAGestBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsVAGest
    End Sub
End Class
Public Class CalculBesoinsVALactBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsVALact
    End Sub
End Class
Public Class CalculBesoinsBAGestBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBAGest
    End Sub
End Class
Public Class CalculBesoinsBALactBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsBALact
    End Sub
End Class
Public Class CalculBesoinsAEBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        Me.calculBesoins = New CalculeBesoinsAE
    End Sub
End Class
Public Class CalculBesoinsChBuilder : Inherits CalculBesoinsBuilder
    Sub New()
        ' Each builder instance creates its own calculator object, so two builders of the same
        ' kind start with distinct calculator instances.
        Me.calculBesoins = New CalculeBesoinsCh
    End Sub
End Class
