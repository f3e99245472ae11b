' Exposes a region transfer object to the view as a single binding source, forwarding the
' transfer's source and destination regions and their candidate lists as view-model properties.
' WithEvents on the backing field makes the handlers follow whichever transfer is currently
' assigned. When that transfer reports a source or destination change, MettreAJour re-announces
' every forwarded property so bound controls refresh together.
Imports System.Reflection.MethodBase
Imports LansaTro.Produits.Model

Namespace Produits.ViewModel
    Public Class ChoixRegionsTransfertViewModel
        Inherits MyBaseViewModel


        Private WithEvents _regionTransfert As RegionTransfert

        Property RegionTransfert As RegionTransfert
            Get
                Return _regionTransfert
            End Get
            Set(value As RegionTransfert)
                _regionTransfert = value
                OnPropertyChanged(GetCurrentMethod)
            End Set
        End Property

        ''' <summary>
        ''' Each forwarding property returns Nothing and ignores writes while no transfer is
        ''' assigned, so the view can bind before RegionTransfert is set.
        ''' </summary>
        Property RegionSource As Region
            Get
                If IsNothing(_regionTransfert) Then
                    Return Nothing
                Else
                    Return _regionTransfert.RegionSource
                End If
            End Get
            Set(value As Region)
                If Not IsNothing(_regionTransfert) Then
                    _regionTransfert.RegionSource = value
                End If
            End Set
        End Property

        Property RegionDestination As Region
            Get
                If IsNothing(_regionTransfert) Then
                    Return Nothing
                Else
                    Return _regionTransfert.RegionDestination
                End If
            End Get
            Set(value As Region)
                If Not IsNothing(_regionTransfert) Then
                    _regionTransfert.RegionDestination = value
                End If

            End Set
        End Property

        Property ListeRegionsSource() As List(Of Region)
            Get
                If IsNothing(_regionTransfert) Then
                    Return Nothing
                Else
                    Return _regionTransfert.ListeRegionsSource
                End If
            End Get
            Set(value As List(Of Region))
                If Not IsNothing(_regionTransfert) Then
                    _regionTransfert.ListeRegionsSource = value
                End If
            End Set
        End Property


        Property ListeRegionsDestination As List(Of Region)
            Get
                If IsNothing(_regionTransfert) Then
                    Return Nothing
                Else
                    Return _regionTransfert.ListeRegionsDestination
                End If
            End Get
            Set(value As List(Of Region))
                If Not IsNothing(_regionTransfert) Then
                    _regionTransfert.ListeRegionsDestination = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Raises a change notification for the transfer and for each of the four forwarded
        ''' properties, since any of them may read a different value after one region changes;
        ''' Friend lets other code in the assembly force the same refresh.
        ''' </summary>
        Friend Sub MettreAJour()
            OnPropertyChanged("RegionTransfert")
            OnPropertyChanged("RegionSource")
            OnPropertyChanged("RegionDestination")
            OnPropertyChanged("ListeRegionsSource")
            OnPropertyChanged("ListeRegionsDestination")
        End Sub

        ''' <summary>
        ''' Both change events lead to the same full refresh rather than a notification for the
        ''' single changed property.
        ''' </summary>
        Private Sub _regionTransfert_RegionDestinationChanged() Handles _regionTransfert.RegionDestinationChanged
            MettreAJour()
        End Sub

        Private Sub _regionTransfert_RegionSourceChanged() Handles _regionTransfert.RegionSourceChanged
            MettreAJour()
        End Sub
    End Class


End Namespace
