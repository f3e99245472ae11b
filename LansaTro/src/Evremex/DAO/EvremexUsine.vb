Imports System.Data.Linq.Mapping

Namespace Evremex.DAO

    ''' <summary>
    ''' Production plant record, keyed by Code_evremex_usine together with
    ''' Code_application_jalvelio.
    ''' </summary>
    <Table(Name:="EVREMEX_USINE")> _
    Public Class EvremexUsine
        Implements System.ComponentModel.INotifyPropertyChanged
        Implements ICloneable

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Each notification passes Me as sender and the property name as a literal string, so a
        ''' renamed property must have its string changed too or bindings will not hear it.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' First half of the key. LINQ to SQL fills it through this storage field, which bypasses
        ''' the setter, so loading a row raises no PropertyChanged.
        ''' </summary>
        Private _Code_evremex_usine As Integer
        <Column(Storage:="_Code_evremex_usine", IsPrimaryKey:=True)> _
        Public Property Code_evremex_usine() As Integer
            Get
                Return _Code_evremex_usine
            End Get
            Set(ByVal value As Integer)

                ' Reassigning the same plant code neither writes nor notifies; only a different
                ' value does both.
                If (Not (FunctionsApplication.IsEquals(_Code_evremex_usine, value))) Then
                    _Code_evremex_usine = value
                    Me.OnPropertyChanged("Code_evremex_usine")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Second half of the key, so the same plant code can exist once under each application
        ''' code.
        ''' </summary>
        Private _Code_application_jalvelio As Integer
        <Column(Storage:="_Code_application_jalvelio", IsPrimaryKey:=True)> _
        Public Property Code_application_jalvelio() As Integer
            Get
                Return _Code_application_jalvelio
            End Get
            Set(ByVal value As Integer)

                If (Not (FunctionsApplication.IsEquals(_Code_application_jalvelio, value))) Then
                    _Code_application_jalvelio = value
                    Me.OnPropertyChanged("Code_application_jalvelio")
                End If
            End Set
        End Property

        Private _Nom As String
        <Column(Storage:="_Nom")> _
        Public Property Nom() As String
            Get
                Return _Nom
            End Get
            Set(ByVal value As String)

                ' PropertyChanged fires only when FunctionsApplication.IsEquals sees a different
                ' name.
                If (Not (FunctionsApplication.IsEquals(_Nom, value))) Then
                    ' The new string is stored as given, including Nothing, once IsEquals reports
                    ' it differs from the current one.
                    _Nom = value
                    Me.OnPropertyChanged("Nom")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike Nom, Statut is assigned with no equality check and no PropertyChanged.
        ''' </summary>
        Private _Statut As Nullable(Of Byte)
        <Column(Storage:="_Statut")> _
        Public Property Statut() As Nullable(Of Byte)
            Get
                Return _Statut
            End Get
            Set(ByVal value As Nullable(Of Byte))
                ' Nothing is accepted and means no status.
                _Statut = value

            End Set
        End Property

        ''' <summary>
        ''' Shallow copy: the clone keeps the original's PropertyChanged handlers and shares its Nom
        ''' string.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            ' The two key integers are copied by value, so changing the clone's key leaves the
            ' original's key as it was.
            Return Me.MemberwiseClone()
        End Function

    End Class

End Namespace
