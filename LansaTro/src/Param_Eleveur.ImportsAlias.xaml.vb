Imports SD = System.Data
Imports SG = System.Globalization
Imports SC = System.Collections
Imports SW = System.Windows
Imports SWC = System.Windows.Controls
Imports SWM = System.Windows.Media
Imports SWD = System.Windows.Data
Imports SWD3 = System.Windows.Documents

Partial Public Class Param_Eleveur
    Inherits System.Windows.Controls.Page

End Class
