' Stand-in for the product's Lordaren.Octagri module (Lordaren.Octagri.Process): only the members Lordaren.Facturation calls.
' Checks a tiers of the shared tiers base (Belterex) against its Octagri company before invoices are sent to Octagri.
Imports System.Text
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets
Imports Lordaren.Octagri.Objets

Namespace Lordaren.Octagri.Process

    ''' <summary>What can be wrong with a tiers with regard to Octagri.</summary>
    Public Enum AnomalieTiers
        ''' <summary>The tiers has no Octagri code (cannot be ignored).</summary>
        SansCodeOctagri = 1
        ''' <summary>No Octagri company has the tiers' code (cannot be ignored).</summary>
        EntrepriseInconnue = 2
        ''' <summary>The Octagri company is "Inactif".</summary>
        EntrepriseInactive = 3
        ''' <summary>The company is a holder whose holder number no Octagri company carries.</summary>
        DetenteurAbsent = 4
        ''' <summary>The company is a holder whose holder number several Octagri companies carry.</summary>
        DetenteurMultiple = 5
        ''' <summary>The company stands for another tiers number (or type).</summary>
        NumeroTiersDifferent = 6
        ''' <summary>The company's name is not the tiers' name.</summary>
        DenominationDifferente = 7
        ''' <summary>The company's address is not the tiers' billing address.</summary>
        AdresseDifferente = 8
    End Enum

    ''' <summary>A set of tiers anomalies (those the user chose to ignore, or those found).</summary>
    <Serializable>
    Public Class AnomalieTiersSet
        Inherits HashSet(Of AnomalieTiers)

        Public Sub New()
        End Sub

        Public Sub New(anomalies As IEnumerable(Of AnomalieTiers))
            MyBase.New(anomalies)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>An empty set: no anomaly is ignored.</summary>
        Public Shared ReadOnly Property Aucune As AnomalieTiersSet
            Get
                Return New AnomalieTiersSet()
            End Get
        End Property

        ''' <summary>Every anomaly that may be ignored (all but the missing code and the unknown company).</summary>
        Public Shared ReadOnly Property ToutesIgnorables As AnomalieTiersSet
            Get
                Return New AnomalieTiersSet([Enum].GetValues(Of AnomalieTiers)().Where(Function(a) TiersBelterexOctagriChecker.EstIgnorable(a)))
            End Get
        End Property

    End Class

    ''' <summary>Outcome of the check of one tiers.</summary>
    Public NotInheritable Class TiersCheckResult

        Friend Sub New(tiers As Tiers, entreprise As EntrepriseOctagri, found As AnomalieTiersSet, ignored As AnomalieTiersSet)
            Me.Tiers = tiers
            Me.Entreprise = entreprise
            Anomalies = found
            AnomaliesIgnorees = ignored
        End Sub

        Public ReadOnly Property Tiers As Tiers
        ''' <summary>The Octagri company of the tiers (Nothing when it has no code or the code is unknown).</summary>
        Public ReadOnly Property Entreprise As EntrepriseOctagri
        ''' <summary>Anomalies found and not ignored.</summary>
        Public ReadOnly Property Anomalies As AnomalieTiersSet
        ''' <summary>Anomalies found but ignored as asked.</summary>
        Public ReadOnly Property AnomaliesIgnorees As AnomalieTiersSet

        Public ReadOnly Property Passed As Boolean
            Get
                Return Anomalies.Count = 0
            End Get
        End Property

        Public ReadOnly Property FormattedNumeroTiers As String
            Get
                Return Tiers.FormattedNumeroTiers
            End Get
        End Property

        ''' <summary>The message for the user: the tiers, then one line per anomaly not ignored (empty when the check passed).</summary>
        Public ReadOnly Property UserMessage As String
            Get
                If Passed Then Return String.Empty
                Dim sb As New StringBuilder()
                sb.Append("Le tiers <").Append(Tiers.FormattedNumeroTiers).Append(" - ").Append(Tiers.Denomination).Append("> présente des anomalies au regard d'OCTAGRI :")
                For Each a As AnomalieTiers In Anomalies.OrderBy(Function(x) x)
                    sb.AppendLine().Append("- ").Append(TiersBelterexOctagriChecker.Libelle(a, Tiers, Entreprise))
                Next
                Return sb.ToString()
            End Get
        End Property

    End Class

    ''' <summary>Checks a tiers of the shared tiers base against its Octagri company.</summary>
    Public NotInheritable Class TiersBelterexOctagriChecker

        Private Sub New()
        End Sub

        ''' <summary>Whether an anomaly may be ignored (the missing Octagri code and the unknown company never are).</summary>
        Public Shared Function EstIgnorable(anomalie As AnomalieTiers) As Boolean
            Return anomalie <> AnomalieTiers.SansCodeOctagri AndAlso anomalie <> AnomalieTiers.EntrepriseInconnue
        End Function

        ''' <summary>
        ''' Checks the tiers: it has an Octagri code, the company exists, is active, is (for a holder) the only company of
        ''' its holder number, stands for the same tiers number, has the same name and the same billing address. Anomalies
        ''' in <paramref name="ignoredAnomalies"/> that may be ignored are set apart and do not fail the check.
        ''' </summary>
        Public Shared Function CheckTiers(tiers As Tiers, ignoredAnomalies As AnomalieTiersSet) As TiersCheckResult
            ArgumentNullException.ThrowIfNull(tiers, NameOf(tiers))
            Dim found As New List(Of AnomalieTiers)
            Dim ent As EntrepriseOctagri = Nothing
            If String.IsNullOrWhiteSpace(tiers.CodeOctagri) Then
                found.Add(AnomalieTiers.SansCodeOctagri)
            Else
                ent = EntrepriseOctagri.LoadCodeOctagri(tiers.CodeOctagri)
                If ent Is Nothing Then
                    found.Add(AnomalieTiers.EntrepriseInconnue)
                Else
                    If Not ent.EstActif Then found.Add(AnomalieTiers.EntrepriseInactive)
                    If ent.NumeroTiers IsNot Nothing AndAlso ent.NumeroTiers.TypeTiers = TypeTiersEnum.Detenteur Then
                        If ent.NombreOccurencesDetenteur = 0 Then found.Add(AnomalieTiers.DetenteurAbsent)
                        If ent.NombreOccurencesDetenteur > 1 Then found.Add(AnomalieTiers.DetenteurMultiple)
                    End If
                    If tiers.NumeroTiers Is Nothing OrElse ent.NumeroTiers Is Nothing OrElse
                       Not String.Equals(Normalise(tiers.NumeroTiers.Numero), Normalise(ent.NumeroTiers.Numero), StringComparison.Ordinal) OrElse
                       tiers.NumeroTiers.TypeTiers <> ent.NumeroTiers.TypeTiers Then
                        found.Add(AnomalieTiers.NumeroTiersDifferent)
                    End If
                    If Not String.Equals(Normalise(tiers.Denomination), Normalise(ent.Denomination), StringComparison.Ordinal) Then
                        found.Add(AnomalieTiers.DenominationDifferente)
                    End If
                    Dim adrTiers As GallaTor.Domain.Entities.IAdresse = If(TryCast(CObj(tiers.AdresseFacturation), GallaTor.Domain.Entities.IAdresse), tiers)
                    If Not MemeAdresse(adrTiers, ent) Then found.Add(AnomalieTiers.AdresseDifferente)
                End If
            End If
            Dim ignored As New AnomalieTiersSet()
            Dim kept As New AnomalieTiersSet()
            For Each a As AnomalieTiers In found
                If ignoredAnomalies IsNot Nothing AndAlso ignoredAnomalies.Contains(a) AndAlso EstIgnorable(a) Then ignored.Add(a) Else kept.Add(a)
            Next
            Return New TiersCheckResult(tiers, ent, kept, ignored)
        End Function

        ''' <summary>Same postal lines (voie, complement, special distribution, postal code, town), case, accents and spacing aside.</summary>
        Private Shared Function MemeAdresse(a As GallaTor.Domain.Entities.IAdresse, b As GallaTor.Domain.Entities.IAdresse) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return False
            Return Normalise(a.AdresseVoie) = Normalise(b.AdresseVoie) AndAlso
                   Normalise(a.ComplementAdresse) = Normalise(b.ComplementAdresse) AndAlso
                   Normalise(a.DistributionSpeciale) = Normalise(b.DistributionSpeciale) AndAlso
                   Normalise(a.CodePostal) = Normalise(b.CodePostal) AndAlso
                   Normalise(a.Commune) = Normalise(b.Commune)
        End Function

        ''' <summary>Upper case, without accents, single spaces, trimmed.</summary>
        Private Shared Function Normalise(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty
            Dim decomposed As String = value.Trim().ToUpperInvariant().Normalize(NormalizationForm.FormD)
            Dim sb As New StringBuilder()
            Dim lastSpace As Boolean = False
            For Each c As Char In decomposed
                If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) = Globalization.UnicodeCategory.NonSpacingMark Then Continue For
                If Char.IsWhiteSpace(c) Then
                    If Not lastSpace Then sb.Append(" "c)
                    lastSpace = True
                Else
                    sb.Append(c)
                    lastSpace = False
                End If
            Next
            Return sb.ToString()
        End Function

        Friend Shared Function Libelle(a As AnomalieTiers, tiers As Tiers, ent As EntrepriseOctagri) As String
            Select Case a
                Case AnomalieTiers.SansCodeOctagri
                    Return "le tiers n'est pas rattaché à la base OCTAGRI (pas de code OCTAGRI)."
                Case AnomalieTiers.EntrepriseInconnue
                    Return "aucune entreprise OCTAGRI ne porte le code <" & tiers.CodeOctagri & ">."
                Case AnomalieTiers.EntrepriseInactive
                    Return "l'entreprise OCTAGRI <" & ent.CodeOctagri & "> possède un statut ""Inactif""."
                Case AnomalieTiers.DetenteurAbsent
                    Return "aucune fiche OCTAGRI ne porte le numéro de détenteur <" & ent.NumeroDetenteur & ">."
                Case AnomalieTiers.DetenteurMultiple
                    Return "le détenteur <" & ent.NumeroDetenteur & "> est rattaché à " & ent.NombreOccurencesDetenteur.ToString(Globalization.CultureInfo.InvariantCulture) & " fiches OCTAGRI."
                Case AnomalieTiers.NumeroTiersDifferent
                    Return "l'entreprise OCTAGRI <" & ent.CodeOctagri & "> correspond au tiers <" & ent.FormattedNumeroTiers & ">."
                Case AnomalieTiers.DenominationDifferente
                    Return "la raison sociale OCTAGRI <" & ent.Denomination & "> diffère de la dénomination du tiers."
                Case AnomalieTiers.AdresseDifferente
                    Return "l'adresse OCTAGRI diffère de l'adresse de facturation du tiers."
                Case Else
                    Return a.ToString()
            End Select
        End Function

    End Class

End Namespace
