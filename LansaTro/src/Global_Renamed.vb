' Holds application-wide state in Shared fields (the current clsUserObject, a
' SynchronizationContext and the IsInGestionFichier flag), each exposed through a plain get/set
' property.
Imports System.Threading
Imports System.Xml.Serialization


Public Class Global_Renamed

    Private Shared m_Context As SynchronizationContext
    Private Shared m_user As clsUserObject

    Private Shared m_isInGestionFichier As Boolean
    Public Shared Property IsInGestionFichier() As Boolean
        Get
            Return Global_Renamed.m_isInGestionFichier
        End Get
        Set(ByVal value As Boolean)
            Global_Renamed.m_isInGestionFichier = value
        End Set
    End Property

    Public Shared Property User() As clsUserObject
        Get
            Return Global_Renamed.m_user
        End Get
        Set(ByVal value As clsUserObject)
            Global_Renamed.m_user = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the reference that a caller assigns; it does not capture
    ''' SynchronizationContext.Current itself, so it stays Nothing until something sets it.
    ''' </summary>
    Public Shared Property Context() As SynchronizationContext
        Get
            Return Global_Renamed.m_Context
        End Get
        Set(ByVal value As SynchronizationContext)
            Global_Renamed.m_Context = value
        End Set
    End Property


End Class
