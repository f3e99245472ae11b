' Builds the rows of two display tables that set a ration's current-step supplies (Apport) against
' its requirements (Besoin), each row holding a label, the two values already formatted as text,
' and a unit. GetTableauApportsBesoins reads the Apports and Besoins of
' ration.EtapeEnCours.Donnees and emits energy, protein, P, Ca and MSTI rows in a fixed order that
' depends on application and correction flags. GetTableauRationnementAcides derives amino-acid
' rows from the step's nutrient list and its cumulated dry matter. Both functions are shared and
' only read the ration.
Imports System.Collections.Generic
Imports System.Linq


Public Class TableauApportsBesoins

    Private _Nom As String
    Private _Besoin As Single
    Private _Apport As String
    Private _Unite As String


    Public Property Nom() As String
        Get
            Return _Nom
        End Get
        Set(ByVal value As String)
            ' Each setter assigns only when FunctionsApplication.IsEquals reports the incoming
            ' value as different from the stored one.
            If FunctionsApplication.IsEquals(_Nom, value) = False Then
                _Nom = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The property is typed String but backed by a Single, so the text passed in is converted to a
    ''' number on set and converted back on get. The formatted text is therefore not kept: the
    ''' getter re-renders the number with the default conversion.
    ''' </summary>
    Public Property Besoin() As String
        Get
            Return _Besoin
        End Get
        Set(ByVal value As String)
            If (FunctionsApplication.IsEquals(_Besoin, value) = False) Then
                _Besoin = value
            End If
        End Set
    End Property
    Public Property Apport() As String
        Get
            Return _Apport
        End Get
        Set(ByVal value As String)
            If FunctionsApplication.IsEquals(_Apport, value) = False Then
                _Apport = value
            End If
        End Set
    End Property
    Public Property Unite() As String
        Get
            Return _Unite
        End Get
        Set(ByVal value As String)
            If FunctionsApplication.IsEquals(_Unite, value) = False Then
                _Unite = value
            End If
        End Set
    End Property


    Public Shared Function GetTableauApportsBesoins(ByVal ration As Ration) As List(Of TableauApportsBesoins)

        Dim items As New List(Of TableauApportsBesoins)
        Dim item As TableauApportsBesoins
        Dim cle As String

        ' The Icownic flag decides whether the MSTI row opens the table here or closes it in the
        ' matching block near the end, so exactly one MSTI row is produced either way.
        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic Then
            item = New TableauApportsBesoins
            item.Nom = Traduire("MSTI", False, False, "")
            item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.MSTI, "##0.#")
            item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.MSTI, "##0.#")
            cle = ""
            item.Unite = RenvoieNom(3, "UNITE_MESURE", cle, "", "", False, True, False, "")
            items.Add(item)
        End If

        item = New TableauApportsBesoins
        cle = ""
        ' The UFL row has an empty unit. Its label comes from the code that the correction
        ' settings give for UFL.
        item.Nom = RenvoieNom(ration.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeUFL, "NUTRIMENT", cle, "", "", False, True, False, "ABBREVIATION")
        item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.UFL, "##0.#")
        item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.UFL, "##0.#")
        item.Unite = ""
        items.Add(item)

        ' Index 0 is always emitted. Index 1 is emitted only when more than one protein system is
        ' in use. Or evaluates both operands, which is harmless here since neither has side
        ' effects visible in this code.
        For i As Integer = 0 To 1
            If (i = 0 Or ration.CorrectionViewModel.CorrectionsCalcul.SystemeProteiqueUnique = False) Then
                item = New TableauApportsBesoins
                cle = ""
                item.Nom = RenvoieNom(ration.CorrectionViewModel.CorrectionsCalcul.RenvoieCodeMAT(i), "NUTRIMENT", cle, "", "", False, True, False, "ABBREVIATION")
                ' Supplies use the calculation figure and requirements use the display figure of
                ' the protein system at the same index. Both are rounded to whole numbers.
                item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.SystemeProteique.GetSystemeProteiqueCalcul(i), "##0")
                item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.SystemeProteique.GetSystemeProteiqueAffichage(i), "##0")
                cle = ""
                item.Unite = RenvoieNom(8, "UNITE_MESURE", cle, "", "", False, True, False, "")
                items.Add(item)
            End If
        Next

        ' Both branches show the same P and Ca values with unit code 8. Only the labels differ:
        ' translated "opti" text when the optimisation flag is set, nutrient abbreviations 31 and
        ' 33 otherwise.
        If ration.CorrectionViewModel.CorrectionsCalcul.PCaOpti Then
            item = New TableauApportsBesoins
            item.Nom = Traduire("P opti", False, False, "")
            item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.P, "##0")
            item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.P, "##0")
            cle = ""
            item.Unite = RenvoieNom(8, "UNITE_MESURE", cle, "", "", False, True, False, "")
            items.Add(item)

            item = New TableauApportsBesoins
            item.Nom = Traduire("Ca opti", False, False, "")
            item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.Ca, "##0")
            item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.Ca, "##0")
            cle = ""
            item.Unite = RenvoieNom(8, "UNITE_MESURE", cle, "", "", False, True, False, "")
            items.Add(item)

        Else
            item = New TableauApportsBesoins
            cle = ""
            item.Nom = RenvoieNom(31, "NUTRIMENT", cle, "", "", False, True, False, "ABBREVIATION")
            item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.P, "##0")
            item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.P, "##0")
            cle = ""
            item.Unite = RenvoieNom(8, "UNITE_MESURE", cle, "", "", False, True, False, "")
            items.Add(item)

            item = New TableauApportsBesoins
            cle = ""
            item.Nom = RenvoieNom(33, "NUTRIMENT", cle, "", "", False, True, False, "ABBREVIATION")
            item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.Ca, "##0")
            item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.Ca, "##0")
            cle = ""
            item.Unite = RenvoieNom(8, "UNITE_MESURE", cle, "", "", False, True, False, "")
            items.Add(item)
        End If

        If Declarations.GestionInterfaces.ApplicationJalveLio.Icownic = False Then
            item = New TableauApportsBesoins
            item.Nom = Traduire("MSTI", False, False, "")
            item.Apport = Format(ration.EtapeEnCours.Donnees.Apports.MSTI, "##0.#")
            item.Besoin = Format(ration.EtapeEnCours.Donnees.Besoins.MSTI, "##0.#")
            cle = ""
            item.Unite = RenvoieNom(3, "UNITE_MESURE", cle, "", "", False, True, False, "")
            items.Add(item)
        End If

        Return items
    End Function


    Public Shared Function GetTableauRationnementAcides(ByVal ration As Ration) As List(Of TableauApportsBesoins)

        Dim items As New List(Of TableauApportsBesoins)
        Dim item As TableauApportsBesoins
        Dim Msti As Single


        ' Total dry matter is summed from the cumulated product list through Val, so a quantity
        ' with no leading number adds 0.
        For i As Integer = 0 To ration.EtapeEnCours.Donnees.ListeProduitCumulee.Count - 1
            Msti += Val(ration.EtapeEnCours.Donnees.ListeProduitCumulee(i).Quantite_MS)
        Next

        ' Nutrient codes 20 and 21 are used for both the value lookups and the row labels below.
        ' SingleOrDefault yields Nothing when a code is absent and throws if it appears more than
        ' once.
        Dim NutrimentLys As NutrimentCalcul = (From source In ration.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours Where source.Code_nutriment = 20 Select source).SingleOrDefault
        Dim NutrimentMet As NutrimentCalcul = (From source In ration.EtapeEnCours.Donnees.ListeNutrimentsEtapeEnCours Where source.Code_nutriment = 21 Select source).SingleOrDefault
        Dim apportUFL As Single = ration.EtapeEnCours.Donnees.Apports.UFL
        Dim LysEpm As String = ""
        Dim MetEpm As String = ""
        Dim LysMet As String = ""
        Dim LysUF As String = ""
        If Not IsNothing(NutrimentLys) Then
            ' The daily amount is the per-unit value times total dry matter, e.g. Valeur 6.5 ×
            ' Msti 20 = 130, formatted "130".
            LysEpm = Format(NutrimentLys.Valeur * Msti, "##0.#")
        End If
        If Not IsNothing(NutrimentMet) Then
            MetEpm = Format(NutrimentMet.Valeur * Msti, "##0.#")
            ' The ratio is computed only when the methionine amount is non-zero and lysine exists,
            ' e.g. 6.5 / 2.1 ≈ 3.095, shown "3.1". Otherwise LysMet stays empty.
            If Val(NutrimentMet.Valeur * Msti) <> 0 Then
                If Not IsNothing(NutrimentLys) Then
                    LysMet = Format(NutrimentLys.Valeur / NutrimentMet.Valeur, "##0.#")
                End If
            End If
            ' Divides the methionine value by the UFL supply, e.g. 2.1 / 7 = 0.3. A zero UFL
            ' leaves the cell empty.
            If apportUFL <> 0 Then LysUF = Format(NutrimentMet.Valeur / apportUFL, "##0.#")
        End If

        ' Besoin is never set on these four rows, so it stays 0 and reads back as "0". A missing
        ' nutrient leaves its Apport empty.
        item = New TableauApportsBesoins
        item.Nom = RenvoieNom(20, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
        item.Apport = LysEpm
        item.Unite = Traduire("g/j", False, False, "")
        items.Add(item)

        item = New TableauApportsBesoins
        item.Nom = RenvoieNom(21, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
        item.Apport = MetEpm
        item.Unite = Traduire("g/j", False, False, "")
        items.Add(item)

        item = New TableauApportsBesoins
        item.Nom = RenvoieNom(20, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & "/" & RenvoieNom(21, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION")
        item.Apport = LysMet
        item.Unite = ""
        items.Add(item)

        item = New TableauApportsBesoins
        item.Nom = RenvoieNom(21, "NUTRIMENT", "", "", "", False, True, False, "ABBREVIATION") & "/" & Traduire("UF", False, False, "")
        item.Apport = LysUF
        item.Unite = ""
        items.Add(item)

        Return items
    End Function


End Class
