''' <summary>
''' The signed-in user as the process shares it (Global_Renamed.User).
''' </summary>
Public Class clsUserObject
End Class
