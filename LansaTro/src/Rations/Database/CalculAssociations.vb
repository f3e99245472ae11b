Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Xml.Serialization

Namespace Rations.Database

    Partial Public Class Calcul
        Private _EleveurX As EntityRef(Of Eleveur)
        <Association(Storage:="_EleveurX", ThisKey:="Code_eleveur,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property EleveurX() As Eleveur
            Get
                Return _EleveurX.Entity
            End Get
            Set(ByVal value As Eleveur)
                ' Writing the entity does not change the key columns by itself, so the setter
                ' copies the breeder code into the backing field. Code_user and Code_region_user
                ' are part of ThisKey but are left as they are.
                _EleveurX.Entity = value
                ' Assigning Nothing clears the reference but keeps the previous Code_eleveur, so
                ' the key still points at the old breeder.
                If Not IsNothing(value) Then
                    _Code_eleveur = value.Code_eleveur
                End If
            End Set
        End Property

        Private _ProductionX As EntityRef(Of Production)
        <Association(Storage:="_ProductionX", ThisKey:="Code_production"), XmlIgnore()> _
        Public Property ProductionX() As Production
            Get
                Return _ProductionX.Entity
            End Get
            Set(ByVal value As Production)
                ' The same pattern applies here. A Production whose Code_production is 7 sets
                ' _Code_production to 7, and assigning Nothing leaves the old code in place.
                _ProductionX.Entity = value
                If Not IsNothing(value) Then
                    _Code_production = value.Code_production
                End If
            End Set
        End Property

        Private _RaceX As EntityRef(Of Race)
        <Association(Storage:="_RaceX", ThisKey:="Code_race"), XmlIgnore()> _
        Public Property RaceX() As Race
            Get
                Return _RaceX.Entity
            End Get
            Set(ByVal value As Race)
                _RaceX.Entity = value
                If Not IsNothing(value) Then
                    _Code_race = value.Code_race
                End If
            End Set
        End Property

        Private _NiveauX As EntityRef(Of Niveau)
        <Association(Storage:="_NiveauX", ThisKey:="Code_niveau"), XmlIgnore()> _
        Public Property NiveauX() As Niveau
            Get
                Return _NiveauX.Entity
            End Get
            Set(ByVal value As Niveau)
                _NiveauX.Entity = value
                If Not IsNothing(value) Then
                    _Code_niveau = value.Code_niveau
                End If
            End Set
        End Property

        Private _PhaseX As EntityRef(Of Phase)
        <Association(Storage:="_PhaseX", ThisKey:="Code_phase"), XmlIgnore()> _
        Public Property PhaseX() As Phase
            Get
                Return _PhaseX.Entity
            End Get
            Set(ByVal value As Phase)
                _PhaseX.Entity = value
                If Not IsNothing(value) Then
                    _Code_phase = value.Code_phase
                End If
            End Set
        End Property

        Private _OptionCalculX As EntityRef(Of OptionCalcul)
        <Association(Storage:="_OptionCalculX", ThisKey:="Code_option_calcul"), XmlIgnore()> _
        Public Property OptionCalculX() As OptionCalcul
            Get
                Return _OptionCalculX.Entity
            End Get
            Set(ByVal value As OptionCalcul)
                _OptionCalculX.Entity = value
                If Not IsNothing(value) Then
                    _Code_option_calcul = value.Code_option_calcul
                End If
            End Set
        End Property

        Private _ModeleX As EntityRef(Of Modele)
        ''' <summary>
        ''' The association is keyed on the model code plus the user and region codes, but only
        ''' Code_modele is copied from the assigned model.
        ''' </summary>
        <Association(Storage:="_ModeleX", ThisKey:="Code_modele,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property ModeleX() As Modele
            Get
                Return _ModeleX.Entity
            End Get
            Set(ByVal value As Modele)
                _ModeleX.Entity = value
                If Not IsNothing(value) Then
                    _Code_modele = value.Code_modele
                End If
            End Set
        End Property

        ''' <summary>
        ''' Copies every writable public property of origin onto this row by reflection. Association
        ''' properties such as EleveurX are copied too, and their setters rewrite the matching key
        ''' fields when the entity is not Nothing. Values are assigned as they are, so
        ''' reference-type values end up shared between the two rows. A Nothing origin changes
        ''' nothing.
        ''' </summary>
        Public Sub CopyFrom(ByVal origin As Calcul)
            If Not IsNothing(origin) Then
                For Each prp As Reflection.PropertyInfo In origin.GetType.GetProperties
                    ' A property that fails to read or write is skipped and the loop carries on,
                    ' so a partial copy raises no error to the caller.
                    Try
                        If prp.CanWrite Then prp.SetValue(Me, prp.GetValue(origin, Nothing), Nothing)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Sub

        Private _TypeRationX As EntityRef(Of TypeRation)
        <Association(Storage:="_TypeRationX", ThisKey:="Code_type_ration"), XmlIgnore()> _
        Public Property TypeRationX() As TypeRation
            Get
                Return _TypeRationX.Entity
            End Get
            Set(ByVal value As TypeRation)
                _TypeRationX.Entity = value
                If Not IsNothing(value) Then
                    _Code_type_ration = value.Code_type_ration
                End If
            End Set
        End Property

    End Class

    Partial Public Class CalculActionCalcul
        Private _ActionCalculX As EntityRef(Of ActionCalcul)
        <Association(Storage:="_ActionCalculX", ThisKey:="Code_action_calcul"), XmlIgnore()> _
        Public Property ActionCalculX() As ActionCalcul
            Get
                Return _ActionCalculX.Entity
            End Get
            Set(ByVal value As ActionCalcul)
                ' When the action is not Nothing, its Code_action_calcul is copied into the key
                ' field. That field is the same key the saved-action query joins on.
                _ActionCalculX.Entity = value
                If Not IsNothing(value) Then
                    _Code_action_calcul = value.Code_action_calcul
                End If
            End Set
        End Property
    End Class

    Partial Public Class CalculLigneIndicateurEconomique
        ''' <summary>
        ''' The setter here stores only the entity and never changes Code_calcul, Code_user or
        ''' Code_region_user. The same holds for QuantiteCalcul.ProduitX.
        ''' </summary>
        Private _CalculX As EntityRef(Of Calcul)
        <Association(Storage:="_CalculX", ThisKey:="Code_calcul,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property CalculX() As Calcul
            Get
                Return _CalculX.Entity
            End Get
            Set(ByVal value As Calcul)
                _CalculX.Entity = value
            End Set
        End Property
    End Class

    Partial Public Class QuantiteCalcul
        Private _ProduitX As EntityRef(Of Produit)
        <Association(Storage:="_ProduitX", ThisKey:="Code_produit,Code_user,Code_region_user"), XmlIgnore()> _
        Public Property ProduitX() As Produit
            Get
                Return _ProduitX.Entity
            End Get
            Set(ByVal value As Produit)
                _ProduitX.Entity = value
            End Set
        End Property
    End Class

End Namespace
