' Declares an empty class with no members, so it adds no behaviour of its own.
Imports System.Windows
Imports System.Windows.Controls

Public Class ConflitMAJ

End Class
