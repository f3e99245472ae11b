' Declares the ModelesImpression page's controls as Friend WithEvents fields in one part of the
' partial class, so the class's other members can reach them and handle their events through
' Handles clauses.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Windows.Resources
Imports System.Data.Linq.SqlClient
Imports System.Windows.Automation.Peers

Partial Public Class ModelesImpression
    Inherits System.Windows.Controls.Page

    Friend WithEvents chkModeleObsolete As System.Windows.Controls.CheckBox
    Friend WithEvents lbButtons As System.Windows.Controls.ListBox
    Friend WithEvents lblTips As System.Windows.Controls.TextBlock
    Friend WithEvents grdListe As System.Windows.Controls.Grid
    Friend WithEvents txtbTitre As System.Windows.Controls.TextBlock
    Friend WithEvents LigneHaut As System.Windows.Shapes.Rectangle
    Friend WithEvents LigneBas As System.Windows.Shapes.Rectangle
    Friend WithEvents chkObsolete As System.Windows.Controls.CheckBox
    Friend WithEvents UnenabledBorder1 As System.Windows.Controls.Border
    ''' <summary>
    ''' Typed as the CopieModeleExistant class rather than a standard WPF control, so its members
    ''' and events are those that class declares.
    ''' </summary>
    Friend WithEvents optCopieModeleExistant As CopieModeleExistant

End Class
