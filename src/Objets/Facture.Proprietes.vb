' Defines the properties of the Facture invoice entity, plus one delete routine tied to a
' cotisation complement. Most properties read private fields directly. Others compute flags and
' labels from those fields, or load related data on demand: articles, the titre de recette and the
' Tiers. Writable properties share one sequence: return early if the value is unchanged, raise
' OnPropertyChanging for the property and the properties derived from it, store the value, then
' raise OnPropertyChanged for the same names. Some setters then refresh dependent state with
' MajLibelleDivers, RecalculTotaux or the status computation. Properties based on the titre call
' LoadRelatedTitreMuse before they read _MuseTitre, and article-based properties call
' LoadRelatedArticles first.
Option Explicit On
Option Strict On

Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Editions
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Lordaren.Core.Dictionaries
Imports GallaTor.Objets.Core.Scripts
Imports Lordaren.InterServices.Distant
Imports Lordaren.InterServices.Objets

Namespace Objets
Partial Public Class Facture
    Inherits BaseLordarenUpdatableDataEntity
    Implements ITiersInformation
    Implements ICopyable(Of Facture)
    Implements IUpdatableAdresse
    Implements IFactureEntity
    Implements IElementBordereauAtm, IOrganismeLordarenData

#Region "PropertyVariables"
#End Region

#Region "PropertyLoadStateVariables"
#End Region

#Region "Relations"
#End Region

#Region "Members"
#Region "VariablesFieldGettersAndGetOnly"

    ''' <summary>
    ''' Deletes the invoice only when it is attached to the given cotisation's complement. A null
    ''' cotisation, an invoice with no complement code (0), or a complement id that differs from the
    ''' invoice's code returns False before anything is changed.
    ''' </summary>
    Friend Function DeleteWithComplementCotisation(cotis As Cotisation) As Boolean
        If cotis Is Nothing Then Return False
        If Me._CdComplementCotisation = 0 Then Return False
        If cotis.IdComplementCotisation <> Me._CdComplementCotisation Then Return False
        ' The complement link is cleared first, and then the payments, articles and diminutions
        ' are deleted through their collections.
        Me._CdComplementCotisation = 0
        Me.Paiements.DeleteAll()
        Me.Articles.DeleteAll()
        Me.Diminutions.DeleteAll()

        ' If the related editions cannot be loaded, this returns False and Delete is not called.
        If LoadRelatedEditionsForDelete() = False Then Return False

        Return Me.Delete()

    End Function

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            ' The business identity is the numeric primary key as an invariant-culture string, so
            ' it has no culture-specific digit grouping.
            Return Me.IdFacture.ToNumberInvariantString()
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Facture"
        End Get
    End Property

    Public ReadOnly Property IdFacture() As Integer
        Get
            ' Narrows the base class's primary-key value to Integer. CInt throws if that value
            ' cannot convert.
            Return CInt(Me.DatabasePrimaryKeyValue)
        End Get
    End Property

    ''' <summary>Numero du tiers concerne par le titre de recette. Ex: "0030491"</summary>
    Public Property NumeroTiers() As IdentifiantTiers Implements IFactureEntity.NumeroTiers
        Get
            Return Me._NumeroTiers
        End Get
        Set(ByVal Value As IdentifiantTiers)
            ' Besides the notifications, the setter clears _Loaded_Tiers so that the Tiers object
            ' is fetched again for the new number. Without that, Tiers and every label taken from
            ' it would still show the previous tiers.
            If Equals(Me._NumeroTiers, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(Tiers), NameOf(Me.NumeroTiers), NameOf(Me.AdresseCompleteFormatted), NameOf(Me.DenominationTiers), NameOf(Me.DenominationCourteTiers), NameOf(Me.CommuneTiers), NameOf(Me.IdentifiantTiers), NameOf(Me.Departement), NameOf(NumeroCheptel))
            Me._NumeroTiers = Value
            Me._Loaded_Tiers = False
            Me.OnPropertyChanged(NameOf(Tiers), NameOf(Me.NumeroTiers), NameOf(Me.AdresseCompleteFormatted), NameOf(Me.DenominationTiers), NameOf(Me.DenominationCourteTiers), NameOf(Me.CommuneTiers), NameOf(Me.IdentifiantTiers), NameOf(Me.Departement), NameOf(NumeroCheptel))
        End Set
    End Property

    ''' <summary>Numéro TIAMO (Numero Complet (n°Tiers + n°Organisme) du tiers concerne par le titre de recette. Ex: "0030491-20")</summary>
    Public ReadOnly Property NumeroTiersComplet() As String
        Get
            ' Relies on IdentifiantTiers.ToString for the combined tiers-plus-organism form.
            Return Me._NumeroTiers.ToString
        End Get
    End Property


    ''' <summary>Annee [YYYY] du budget a laquelle se rapporte le titre de recette. Ex: "2009"</summary>
    ''' <remarks>Cette propriete est utilise pour la creation d'un "poste"</remarks>
    Public Property CodeAnnee() As String
        Get
            ' Returns Nothing when no year is set, because of the null-conditional operator.
            Return Me._Annee?.Notation2Chiffres
        End Get
        Set(ByVal Value As String)
            ' Compares on the two-digit notation, so writing the same code again keeps the
            ' existing Annee object. A different code always replaces it with a new Annee built
            ' from the given string.
            If Equals(Me._Annee?.Notation2Chiffres, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(Annee), NameOf(CodeAnnee), NameOf(LibelleAnnee))
            Me._Annee = New Annee(Value)
            Me.OnPropertyChanged(NameOf(Annee), NameOf(CodeAnnee), NameOf(LibelleAnnee))
        End Set
    End Property

    Public Property Annee() As Annee
        Get
            Return Me._Annee
        End Get
        Set(ByVal Value As Annee)
            ' Setting Annee also changes CodeAnnee and LibelleAnnee, so all three are notified
            ' together, just as the CodeAnnee setter does.
            If Equals(Me._Annee, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(Annee), NameOf(CodeAnnee), NameOf(LibelleAnnee))
            Me._Annee = Value
            Me.OnPropertyChanged(NameOf(Annee), NameOf(CodeAnnee), NameOf(LibelleAnnee))
        End Set
    End Property

    Public ReadOnly Property LibelleAnnee() As String
        Get
            ' An unset year gives an empty label here, whereas CodeAnnee gives Nothing.
            If Me._Annee Is Nothing = True Then Return String.Empty
            ' The label uses the four-digit notation of the year.
            Return Me._Annee.Notation4Chiffres
        End Get
    End Property

    ''' <summary>Numéro d'Ordre</summary>
    Public ReadOnly Property NumeroOrdre() As Short
        Get
            Return Me._NumOrdre
        End Get
    End Property

    Public ReadOnly Property LibelleNumeroOrdre() As String
        Get
            ' A zero order number means the invoice has not been numbered yet, so the label is
            ' "N/A".
            If Me._NumOrdre = 0 Then Return "N/A"
            Return Me._NumOrdre.ToNumberFixedString(4)
        End Get
    End Property

    Public ReadOnly Property LibelleNumeroOrdreComplet() As String
        Get
            ' Every part must be present. A zero order number, a missing organism or a missing
            ' year gives "N/A".
            If Me._NumOrdre = 0 Or Me.Organisme Is Nothing Or Me._Annee Is Nothing Then Return "N/A"
            ' The label joins three parts: the order number formatted to four positions, then a
            ' dash, then the organism's accounting code followed directly by the two-digit year.
            Return Me._NumOrdre.ToNumberFixedString(4) & "-" & Me.Organisme.CodeComptabilite & Me._Annee.Notation2Chiffres
        End Get
    End Property

    ''' <summary>Code Organisme - "Evolution"</summary>
    Public Shadows Property Organisme() As Organisme
        Get
            Return MyBase.Organisme
        End Get
        Set(value As Organisme)
            MyBase.Organisme = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base member so that it can carry the Implements clause for
    ''' IOrganismeLordarenData.CodeOrganisme. Reads and writes still go to the base property.
    ''' </summary>
    Public Shadows Property CodeOrganisme() As String Implements IOrganismeLordarenData.CodeOrganisme
        Get
            Return MyBase.CodeOrganisme
        End Get
        Set(value As String)
            MyBase.CodeOrganisme = value
        End Set
    End Property

    ''' <summary>Code Organisme - "Evolution"</summary>
    Public ReadOnly Property OrganismePrestation() As Organisme
        Get
            ' An invoice with a cotisation complement takes its service organism from that
            ' complement. Otherwise the organism is the invoice's own.
            If Not HasComplementCotisation Then Return Me.Organisme
            Return ComplementCotisation.OrganismePrestation
        End Get
    End Property

    Public ReadOnly Property CodeOrganismePrestation() As String
        Get
            ' Follows the same rule as OrganismePrestation, but returns the code.
            If Not HasComplementCotisation Then Return Me.CodeOrganisme
            Return ComplementCotisation.CodeOrganismePrestation
        End Get
    End Property

    Public ReadOnly Property CodeComptabilitePrestation() As String
        Get
            ' Returns an empty string, not Nothing, when no service organism can be resolved.
            If Me.OrganismePrestation Is Nothing Then Return String.Empty
            Return Me.OrganismePrestation.CodeComptabilite
        End Get
    End Property
    Public ReadOnly Property ComptabilitePrestation() As Comptabilite
        Get
            ' Returns Nothing when there is no service organism.
            Return Me.OrganismePrestation?.Comptabilite
        End Get
    End Property
    ''' <summary>Date de creation. Ex: "06/08/2009"</summary>
    Public ReadOnly Property DateCreation() As DateOnly
        Get
            Return Me._DtCreation
        End Get
    End Property

    Public ReadOnly Property DateCreationWithTime() As Date
        Get
            ' Converts the creation date to a Date at midnight, for callers that need a full
            ' date-time.
            Return Me._DtCreation.ToDateTime(TimeOnly.MinValue)
        End Get
    End Property

    Public ReadOnly Property UserCreation() As String
        Get
            Return Me._UserCreation
        End Get
    End Property

    Public Property OrigineCreation() As String
        Get
            Return Me._OrigineCreation
        End Get
        Set(ByVal value As String)
            If Equals(Me._OrigineCreation, value) Then Exit Property
            Me.OnPropertyChanging(NameOf(OrigineCreation))
            Me._OrigineCreation = value
            Me.OnPropertyChanged(NameOf(OrigineCreation))
            ' The derived labels are rebuilt after the change notification, which keeps
            ' LibelleOrigineCreation in step with the new origin code.
            MajLibelleDivers()
        End Set
    End Property

    Public ReadOnly Property LibelleOrigineCreation() As String
        Get
            Return Me._LibOrigineCreation
        End Get
    End Property


    Public ReadOnly Property DateMiseFacturation() As DateOnly
        Get
            Return Me._DtMiseEnFact
        End Get
    End Property
    Public ReadOnly Property EstMiseFacturation() As Boolean
        Get
            ' An unset DateOnly equals its default value, which VB's Nothing denotes. Any other
            ' date means the invoice has been put into billing.
            Return (Me._DtMiseEnFact <> Nothing)
        End Get
    End Property

    Public ReadOnly Property CodeDemandeFacturation() As Integer
        Get
            Return Me._CdDemFacturation
        End Get
    End Property
    Public ReadOnly Property HasDemandeFacturation() As Boolean
        Get
            ' Only a positive code counts as a billing request. A code of 0 means there is none.
            Return Me._CdDemFacturation > 0
        End Get
    End Property

    Public ReadOnly Property CodeBordereau() As Integer
        Get
            ' Only the last payment in the collection is checked. Its bordereau code is returned
            ' only if that payment is validated. Otherwise the Integer result is 0.
            If Me.Paiements.Count > 0 Then
                Dim paiement = Me.Paiements(Me.Paiements.Count - 1)
                If paiement.HasValidation Then Return paiement.CodeBordereau
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HasBordereau() As Boolean
        Get
            ' Tests whether the Bordereau object resolves to an instance. It does not test
            ' CodeBordereau.
            Return Me.Bordereau IsNot Nothing
        End Get
    End Property

    ''' <summary>Date limite de paiement de la facture. Ex: "13/10/2009"</summary>
    Public ReadOnly Property DateLimitePaiement() As DateOnly
        Get
            Return Me._DtLimitePaiement
        End Get
    End Property

    Public ReadOnly Property EstHorsLimite() As Boolean
        Get
            ' Delegates the overdue decision to EvaluerHorsLimite. Passing DateTitre here causes
            ' the titre to be loaded.
            Return EvaluerHorsLimite(Me.Organisme, Me._TypeFacture, Me.DateLimitePaiement, Me.HasCommandesOctagri, Me.HasTitre, Me.DateTitre)
        End Get
    End Property

    ''' <summary>True si la facture est annulee</summary>
    Public Property Annule() As Boolean
        Get
            Return Me._Annule
        End Get
        Set(ByVal Value As Boolean)
            ' Setting Annule to True records the current date and time, the current user's short
            ' name truncated to 10 characters and upper-cased, and an empty reason. Setting it to
            ' False clears all three. Any MotifAnnulation must therefore be assigned after Annule
            ' is set to True, or it will be wiped.
            If Equals(Me._Annule, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(Annule), NameOf(DateAnnulation), NameOf(UserAnnulation), NameOf(MotifAnnulation))
            If Value = True Then
                Me._DtAnnulation = Date.Now
                Me._UserAnnulation = MyBase.CurrentUser.NomCourt.ToTruncated(10).ToUpperInvariant
                Me._MotifAnnulation = String.Empty
            Else
                Me._DtAnnulation = Nothing
                Me._UserAnnulation = String.Empty
                Me._MotifAnnulation = String.Empty
            End If
            Me._Annule = Value
            Me.OnPropertyChanged(NameOf(Annule), NameOf(DateAnnulation), NameOf(UserAnnulation), NameOf(MotifAnnulation))
            ' The status is recomputed last, after the flag and the cancellation fields hold their
            ' new values.
            Me._stats.DetermineStatut(Me)
        End Set
    End Property

    Public Property DateAnnulation() As DateTime
        Get
            Return Me._DtAnnulation
        End Get
        Set(ByVal Value As DateTime)
            If Equals(Me._DtAnnulation, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(DateAnnulation))
            Me._DtAnnulation = Value
            Me.OnPropertyChanged(NameOf(DateAnnulation))
        End Set
    End Property

    Public Property MotifAnnulation() As String
        Get
            Return Me._MotifAnnulation
        End Get
        Set(ByVal Value As String)
            If Equals(Me._MotifAnnulation, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(MotifAnnulation))
            Me._MotifAnnulation = Value
            Me.OnPropertyChanged(NameOf(MotifAnnulation))
        End Set
    End Property

    Public Property UserAnnulation() As String
        Get
            Return Me._UserAnnulation
        End Get
        Set(ByVal Value As String)
            ' A Nothing value is ignored, so the previous user is kept. An empty string clears the
            ' field.
            If Value Is Nothing Then Exit Property
            ' Values are cut to their first 10 characters and upper-cased. For example,
            ' "administrateur" is stored as "ADMINISTRA".
            Dim st = If(String.IsNullOrEmpty(Value), String.Empty, If(Value.Length <= 10, Value.ToUpperInvariant, Value.Substring(0, 10).ToUpperInvariant))
            If Equals(Me._UserAnnulation, st) Then Exit Property
            Me.OnPropertyChanging(NameOf(UserAnnulation))
            Me._UserAnnulation = st
            Me.OnPropertyChanged(NameOf(UserAnnulation))
        End Set
    End Property

    Public Property SecteurCL() As String
        Get
            Return Me._SectCL
        End Get
        Set(value As String)
            If Equals(Me._SectCL, value) Then Exit Property
            Me.OnPropertyChanging(NameOf(SecteurCL))
            Me._SectCL = value
            Me.OnPropertyChanged(NameOf(SecteurCL))
        End Set
    End Property
    ''' <summary>Type de facture - "Facture", "Reglement", .. </summary>
    ''' <remarks>Cette propriete sert à parametrer la facture : TVA applique, Nature comptable appliquee, ...</remarks>
    Public Property TypeFacture() As String Implements IFactureEntity.TypeFacture
        Get
            Return Me._TypeFacture
        End Get
        Set(ByVal Value As String)
            If Equals(Me._TypeFacture, Value) Then Exit Property
            ' The type code drives the Est* flags and the type label, so all of them are notified
            ' whenever the code changes.
            Me.OnPropertyChanging(NameOf(TypeFacture), NameOf(LibelleTypeFacture), NameOf(EstFacture), NameOf(EstRecu), NameOf(EstPrelevement), NameOf(EstGratuit), NameOf(EstOctagri))
            Me._TypeFacture = Value
            Me.OnPropertyChanged(NameOf(TypeFacture), NameOf(LibelleTypeFacture), NameOf(EstFacture), NameOf(EstRecu), NameOf(EstPrelevement), NameOf(EstGratuit), NameOf(EstOctagri))
            ' The labels are refreshed before the totals are recalculated, so the type change
            ' updates both the label and the amounts.
            Me.MajLibelleDivers()
            Me.RecalculTotaux()
        End Set
    End Property

    ''' <summary>Libellé Type de facture - "Facture", "Reglement", .. </summary>
    ''' <remarks>Cette propriete sert à parametrer la facture : TVA applique, Nature comptable appliquee, ...</remarks>
    Public ReadOnly Property LibelleTypeFacture() As String
        Get
            Return Me._LibTypeFacture
        End Get
    End Property

    Public ReadOnly Property EstFacture() As Boolean Implements IFactureEntity.EstFacture
        Get
            ' Each flag below matches exactly one single-letter type code. A code outside F, R, P,
            ' G and O leaves all five flags False.
            Return (Me._TypeFacture = "F")
        End Get
    End Property

    Public ReadOnly Property EstRecu() As Boolean Implements IFactureEntity.EstRecu
        Get
            Return (Me._TypeFacture = "R")
        End Get
    End Property

    Public ReadOnly Property EstPrelevement() As Boolean Implements IFactureEntity.EstPrelevement
        Get
            Return (Me._TypeFacture = "P")
        End Get
    End Property

    Public ReadOnly Property EstGratuit() As Boolean Implements IFactureEntity.EstGratuit
        Get
            Return (Me._TypeFacture = "G")
        End Get
    End Property

    Public ReadOnly Property EstOctagri() As Boolean Implements IFactureEntity.EstOctagri
        Get
            Return (Me._TypeFacture = "O")
        End Get
    End Property

    ''' <summary>Code de la commande à laquelle se rapporte la facture. Ex: "52"</summary>
    ''' <remarks>La meme commande peut se repeter pour plusieurs factures : les commandes ne sont pas numerotees par annee</remarks>
    Public ReadOnly Property CodeCommande() As Integer
        Get
            Return Me._CdCommande
        End Get
    End Property

    Public ReadOnly Property CodeComplementCotisation() As Integer
        Get
            Return Me._CdComplementCotisation
        End Get
    End Property

    Public ReadOnly Property CodeLotPaiements As Integer
        Get
            Return Me._CdLotPaiements
        End Get
    End Property

    Public ReadOnly Property OrdreLotPaiements As Short
        Get
            Return Me._OrdreLotPaiements
        End Get
    End Property

    ''' <summary>Code n° Prestation</summary>
    Public ReadOnly Property CodePrestation() As Integer
        Get
            Return Me._CdPrestation
        End Get
    End Property


    Public Property Prestation() As Prestation Implements IFactureEntity.Prestation
        Get
            ' Looks the service up by its code on each access instead of holding an instance. The
            ' dependent properties below read it once into a local variable.
            Return Lordaren.Facturation.Objets.Prestation.GetPrestation(Me._CdPrestation)
        End Get
        Set(value As Prestation)
            ' Assigning Nothing stores code 0.
            Dim newCdPrestation = If(value Is Nothing, 0, value.IdPrestation)
            If Equals(Me._CdPrestation, newCdPrestation) Then Exit Property
            Me.OnPropertyChanging(NameOf(CodePrestation), NameOf(Prestation), NameOf(TypePrestation), NameOf(LibelleTypePrestation), NameOf(CodeCategoriePrestation), NameOf(AdhesionPrelevement), NameOf(IsIpg))
            Me._CdPrestation = newCdPrestation
            ' AdhesionPrelevement is notified as changing together with the other names, but its
            ' change is reported separately through OnPropertyChangedWithKeepDatastate.
            Me.OnPropertyChanged(NameOf(CodePrestation), NameOf(Prestation), NameOf(TypePrestation), NameOf(LibelleTypePrestation), NameOf(CodeCategoriePrestation), NameOf(IsIpg))
            Me.OnPropertyChangedWithKeepDatastate(NameOf(AdhesionPrelevement))
        End Set
    End Property

    ''' <summary>Code n° Prestation</summary>
    Public ReadOnly Property TypePrestation() As String
        Get
            Dim prest = Me.Prestation
            Return If(prest Is Nothing, String.Empty, prest.CodePrestation)
        End Get
    End Property

    Public ReadOnly Property LibelleTypePrestation() As String
        Get
            Dim prest = Me.Prestation
            ' For the ATMRU organism, the service label gets an "ATM - " prefix. For example, a
            ' label L becomes "ATM - L".
            Return If(prest Is Nothing, String.Empty, If(Me.CodeOrganisme <> "ATMRU", prest.LibellePrestation, "ATM - {0}".ToFormatInvariant(prest.LibellePrestation)))
        End Get
    End Property

    Public ReadOnly Property CodeCategoriePrestation() As String
        Get
            Dim prest = Me.Prestation
            Return If(prest Is Nothing, String.Empty, prest.CodeCategorie)
        End Get
    End Property

    Public Property AnneeMoisCL() As String
        Get
            Return Me._AnneeMoisCL
        End Get
        Set(ByVal Value As String)
            ' Only a six-character year-month code is kept. Nothing, or any other length, becomes
            ' an empty string. For example, "200903" is stored, while "2009" is stored as empty.
            If Value Is Nothing Then Value = String.Empty
            If Value.Length <> 6 Then Value = String.Empty
            If Equals(Me._AnneeMoisCL, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(AnneeMoisCL), NameOf(LibelleAnneeMoisCL))
            Me._AnneeMoisCL = Value
            Me.OnPropertyChanged(NameOf(AnneeMoisCL), NameOf(LibelleAnneeMoisCL))
        End Set
    End Property

    Public ReadOnly Property LibelleAnneeMoisCL() As String
        Get
            If String.IsNullOrEmpty(Me._AnneeMoisCL) = True Then Return String.Empty
            ' The first four characters are the year and the last two are the month key. For
            ' "200903", the year is "2009" and the key "03" is looked up in the month dictionary
            ' built for all billing periods.
            Dim anneeCle As New Annee(Me._AnneeMoisCL.Substring(0, 4))
            Dim moisCLCle = Me._AnneeMoisCL.Substring(4, 2)
            Dim dicMoisCL = MoisCLDictionary.NewInstance(TypePeriodeFacturation.ToutesPeriodes)
            Dim refMoisCL As RefFacturationDivers = Nothing
            If dicMoisCL.TryGetValue(moisCLCle, refMoisCL) Then
                Return "{0} {1}".ToFormatInvariant(refMoisCL.LibRef, anneeCle.Notation4Chiffres)
            End If
            ' A month key that is not in the dictionary gives an empty label, not a partial one.
            Return String.Empty
        End Get
    End Property

    ''' <summary>Observations diverses utile a la comprehension de la facture (parcelle(s), ...)</summary>
    Public Property Observations() As String
        Get
            Return Me._Observations
        End Get
        Set(ByVal Value As String)
            If Equals(Me._Observations, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(Observations))
            Me._Observations = Value
            Me.OnPropertyChanged(NameOf(Observations))
        End Set
    End Property

    ''' <summary>[Obsolete] date a laquelle les activites sont validees pour l'organisme ASAP.</summary>
    Public Property DateValeur As DateOnly Implements IFactureEntity.DateValeur
        Get
            If Me._DtValeur <> Nothing Then Return Me._DtValeur
            Return Nothing
        End Get
        Set(value As DateOnly)
            ' An unchanged date returns early. Any other value, including the unset date, is
            ' stored through SetDateValeur.
            If Equals(Me._DtValeur, value) Then Exit Property
            If value = Nothing Then
                SetDateValeur(Nothing)
            Else
                SetDateValeur(value)
            End If
        End Set
    End Property

    Public Property DateRealisationPrestation() As Date
        Get
            ' An unset date returns Nothing. Any set date is returned without its time part.
            If _DtRealisationPrestation <> Nothing Then Return Me._DtRealisationPrestation.Date
            Return Nothing
        End Get
        Set(Value As Date)
            ' Only the date part is compared and stored, so a value that differs from the current
            ' one only by its time is ignored.
            If Equals(Me._DtRealisationPrestation.Date, Value.Date) Then Exit Property
            Me.OnPropertyChanging(NameOf(DateRealisationPrestation))
            Me._DtRealisationPrestation = If(Value = Nothing, Nothing, Value.Date)
            Me.OnPropertyChanged(NameOf(DateRealisationPrestation))
        End Set
    End Property

    Public ReadOnly Property DateDerniereRelance() As Date
        Get
            ' The accounting reminder on the titre takes priority. Only when there is none does
            ' the date come from the cotisation call edition's follow-ups.
            If Me.HasRelanceCompta = False Then
                If Me.EditionAppelCotisation IsNot Nothing Then
                    ' One follow-up or none counts as no reminder, and the result is the unset
                    ' Date. With more than one, the date of the last follow-up is returned.
                    If Me.EditionAppelCotisation.Suivis.Count <= 1 Then Return Nothing
                    Return Me.EditionAppelCotisation.DernierSuivi.DateHeureEdition.Date
                Else
                    Return Nothing
                End If

            End If
            Return Me.DateDerniereRelanceCompta
        End Get
    End Property

    Public ReadOnly Property LibelleTypeDerniereRelance() As String
        Get
            ' Branches the same way as DateDerniereRelance, so the label always describes the same
            ' reminder as the date.
            If Me.HasRelanceCompta = False Then
                If Me.EditionAppelCotisation IsNot Nothing Then
                    If Me.EditionAppelCotisation.Suivis.Count <= 1 Then Return String.Empty
                    ' Labels the reminder with the rank of the last follow-up, in the form "Rappel
                    ' cotisation n°" followed by that rank.
                    Return "Rappel cotisation n°{0}".ToFormatInvariant((Me.EditionAppelCotisation.DernierSuivi.Rang))
                Else
                    Return String.Empty
                End If

            End If
            Return Me.LibelleNiveauRelanceCompta
        End Get
    End Property

    Public ReadOnly Property HasRelance As Boolean
        Get
            ' True whenever DateDerniereRelance resolved a date from either source.
            Return Me.DateDerniereRelance <> Nothing
        End Get
    End Property


    Public Shadows Property CodeBordereauAtm As Integer Implements IElementBordereauAtm.CodeBordereauAtm
        Get
            ' Shadows the base member so that it can implement
            ' IElementBordereauAtm.CodeBordereauAtm on this class's own field.
            Return Me._CdBordereauATM
        End Get
        Set(value As Integer)
            If Equals(Me._CdBordereauATM, value) Then Exit Property
            Me.OnPropertyChanging(NameOf(CodeBordereauAtm))
            Me._CdBordereauATM = value
            Me.OnPropertyChanged(NameOf(CodeBordereauAtm))
        End Set
    End Property

    Public ReadOnly Property BordereauAtm As BordereauAtm
        Get
            ' Loads the ATM bordereau from the stored code on every access. Nothing is cached
            ' here.
            Return Lordaren.Facturation.Objets.BordereauAtm.Load(Me._CdBordereauATM)
        End Get
    End Property

    ''' <summary>Code numero de titre de recette - Ex: "1099040"</summary>
    Public ReadOnly Property CodeTitreMuse() As Integer
        Get
            Return Me._CdMuseTitre
        End Get
    End Property

    ''' <summary>Titre de la Facture</summary>
    Public ReadOnly Property TitreMuse() As TitreMuse
        Get
            ' Makes sure the titre is loaded before the field is returned.
            LoadRelatedTitreMuse()
            Return Me._MuseTitre
        End Get
    End Property

    ''' <summary>Date du Titre de la Facture</summary>
    Public ReadOnly Property DateTitre() As DateOnly
        Get
            LoadRelatedTitreMuse()
            ' Without a titre, the DateOnly result is its default, unset value.
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.DateTitre)
        End Get
    End Property

    <SortType(SortType.Date)>
    Public ReadOnly Property LibelleDateTitre() As String
        Get
            LoadRelatedTitreMuse()
            ' Without a titre, the label is empty. Otherwise it is the titre date in the current
            ' culture's short date format.
            Return If(Me._MuseTitre Is Nothing, String.Empty, Me._MuseTitre.DateTitre.ToShortDateString)
        End Get
    End Property

    Public ReadOnly Property HasTitre() As Boolean
        Get
            ' Tests only the stored code and does not load the titre. A positive code means a
            ' titre is assigned.
            Return Me._CdMuseTitre > 0
        End Get
    End Property
    ''' <summary>Numéro de Titre de la Facture</summary>
    Public ReadOnly Property NumeroTitre() As Integer
        Get
            LoadRelatedTitreMuse()
            ' Without a loaded titre, the result is 0.
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.NumeroTitre)
        End Get
    End Property

    Public ReadOnly Property LibelleNumeroTitre() As String
        Get
            ' The label is empty when HasTitre is False. Otherwise the titre number is formatted
            ' to seven positions.
            Return If(Not HasTitre, String.Empty, Me.NumeroTitre.ToNumberFixedString(7))
        End Get
    End Property

    Public ReadOnly Property LibelleNumeroTitreComplet() As String
        Get
            Dim st As String = Me.LibelleNumeroTitre
            ' The four-digit year of the titre is appended after " - " only when the titre has a
            ' budget year.
            Return If(Me.AnneeTitre Is Nothing, st, String.Concat(st, " - ", Me.AnneeTitre.Notation4Chiffres))
        End Get
    End Property

    Public ReadOnly Property LibelleNumeroTitreExhaustif() As String
        Get
            ' Without a titre year, the label is empty. Otherwise it has the form "OR-" +
            ' four-digit year + "-BU-" + the number label.
            Return If(Me.AnneeTitre Is Nothing, String.Empty, "OR-{0}-BU-{1}".ToFormatInvariant(Me.AnneeTitre.Notation4Chiffres, Me.LibelleNumeroTitre))
        End Get
    End Property
    ''' <summary>Annee [YYYY] du budget a laquelle se rapporte le titre de recette. Ex: "2009"</summary>
    Public ReadOnly Property AnneeTitre() As Annee
        Get
            LoadRelatedTitreMuse()
            ' Returns the budget year of the titre, or Nothing when there is no titre.
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.Exercice)
        End Get
    End Property

    Public ReadOnly Property LibelleAnneeTitre() As String
        Get
            Return If(Me.AnneeTitre Is Nothing, String.Empty, Me.AnneeTitre.Notation4Chiffres)
        End Get
    End Property

    Public ReadOnly Property DateDerniereRelanceCompta() As Date
        Get
            LoadRelatedTitreMuse()
            ' The accounting reminder properties below all return Nothing or False when there is
            ' no titre. They feed the reminder date and label above.
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.DateDerniereRelance)
        End Get
    End Property

    Public ReadOnly Property NiveauRelanceCompta() As String
        Get
            LoadRelatedTitreMuse()
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.NiveauRelance)
        End Get
    End Property

    Public ReadOnly Property LibelleNiveauRelanceCompta() As String
        Get
            LoadRelatedTitreMuse()
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.LibelleNiveauRelance)
        End Get
    End Property

    Public ReadOnly Property HasRelanceCompta() As Boolean
        Get
            LoadRelatedTitreMuse()
            Return If(Me._MuseTitre Is Nothing, False, Me._MuseTitre.HasRelanceCompta)
        End Get
    End Property

    Public ReadOnly Property Sepa() As SepaMuse
        Get
            LoadRelatedTitreMuse()
            ' The SEPA details come from the titre, so an invoice without a titre never reports
            ' SEPA.
            Return If(Me._MuseTitre Is Nothing, Nothing, Me._MuseTitre.Sepa)
        End Get
    End Property

    Public ReadOnly Property HasSepa() As Boolean
        Get
            Return Me.Sepa IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsFirstSepa() As Boolean
        Get
            ' AndAlso short-circuits, so Sepa.IsFirst is only read once a SEPA object exists.
            Return Me.HasSepa AndAlso Me.Sepa.IsFirst
        End Get
    End Property

    ''' <summary>Taux de remise appliquee a la facture</summary>
    Public Property TauxRemise() As Decimal
        Get
            Return Me._TauxRemise
        End Get
        Set(ByVal Value As Decimal)
            If Equals(Me._TauxRemise, Value) Then Exit Property
            Me.OnPropertyChanging(NameOf(TauxRemise))
            ' The totals are recalculated before PropertyChanged is raised, so listeners see
            ' totals that match the new rate.
            Me._TauxRemise = Value
            Me.RecalculTotaux()
            Me.OnPropertyChanged(NameOf(TauxRemise))
        End Set
    End Property
    Public ReadOnly Property OctagriUserCreation() As String
        Get
            Return Me._OctagriUserCreation
        End Get
    End Property

    Public ReadOnly Property Articles() As ArticleCollection
        Get
            ' The articles are loaded on first access.
            LoadRelatedArticles()
            Return Me._Articles
        End Get
    End Property
    Public ReadOnly Property ArticlesHaveSameRemise As Boolean
        Get
            LoadRelatedArticles()
            ' With zero or one article, the rates trivially agree.
            If Me._Articles.Count <= 1 Then Return True
            ' Groups only the discountable articles by their rate and counts the distinct rates.
            ' Rates 10, 10 and 5 give two groups, so the result is False. Non-discountable
            ' articles are ignored, so their rates never cause a mismatch.
            Return (From art In Me._Articles Where art.TarifArticle.Remisable Group By tx = art.TauxRemise Into Nb = Count() Select Nb, tx Order By Nb Descending, tx).Count <= 1
        End Get
    End Property

    ''' <summary>
    ''' Taux de remise si tous les articles remisables ont le même taux de remise; zéro s'il n'y a pas d'article ou si les taux diffèrent.
    ''' </summary>
    Public ReadOnly Property TauxRemiseFacture() As Decimal
        Get
            LoadRelatedArticles()
            ' With no articles, the result is 0, since Nothing is the Decimal default.
            If Me._Articles.Count = 0 Then Return Nothing
            ' A single article gives its own rate directly, whether or not that article is
            ' discountable.
            If Me._Articles.Count = 1 Then Return Me._Articles(0).TauxRemise
            ' With several articles, the rate is returned only when every discountable article
            ' shares it. For example, two articles at 10 plus one non-discountable article give
            ' 10. Differing rates, or no discountable article at all, give 0.
            Dim rq = From art In Me._Articles Where art.TarifArticle.Remisable Group By tx = art.TauxRemise Into Nb = Count() Select Nb, tx Order By Nb Descending, tx
            Return If(rq.Count = 1, rq(0).tx, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Groupe des taux de TVA
    ''' </summary>
    ''' <value>
    ''' Dictionnaire des abreviation de taux de TVA vers objet les regroupant.
    ''' Ex: Dictionnaire.Item(key="BASE") : Cle alphabetique. Type: ' Booleen
    ''' </value>
    ''' <returns>
    ''' Dictionnaire contenant les objets suivants:
    ''' <para>  - Libelle du taux </para>
    ''' <para>  - Pourcentage du taux</para>
    ''' <para>  - Montant HT du taux</para>
    ''' <para>  - Montant TVA du taux</para>
    ''' <para>  - Idicateur Base ou Produit ("B, 'P')</para>
    ''' </returns>
    Public ReadOnly Property GroupesTva As GroupeTvaDictionary
        Get
            ' DetermineGroupeTva is called on every access before the VAT groups are returned.
            DetermineGroupeTva()
            Return Me._GroupesTva
        End Get
    End Property


#End Region


#End Region


End Class
End Namespace
