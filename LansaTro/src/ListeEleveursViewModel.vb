' Declares a public class that has no members.
Imports System.Data.Linq
Imports System.Deployment.Application

Public Class ListeEleveursViewModel

End Class
