' Imports the Json.NET namespaces and declares a class with no members.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class PublicationCDC

End Class
