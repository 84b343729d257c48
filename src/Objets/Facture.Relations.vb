' Exposes an invoice's related records as read-only properties that load on first access and then
' stay cached: articles, payments, reductions, the CVO report, the third party, orders, editions
' and accounting links. Each collection loader checks its _Loaded_ flag and raises changing
' notifications. It then fetches the data, substitutes an empty instance when nothing is found and
' re-attaches the shared ListChanged handler before raising changed notifications. Reading a
' property can therefore raise notifications and run database loads. The status and amount
' properties read the _stats field directly and never load anything, while loading the articles
' also runs RecalculTotaux.
Imports Lordaren.Facturation.Editions
Imports Lordaren.InterServices.Objets
Imports Lordaren.Objets
Imports Lordaren.Core.Entities
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports GallaTor.Web.Core
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports GallaTor.Objets.Exceptions
Imports GallaTor.Objets.References
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Octagri.Objets

Namespace Objets
Partial Public Class Facture
    Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
    Implements ITiersInformation
    Implements ICopyable(Of Facture)
    Implements IUpdatableAdresse
    Implements IFactureEntity
    Implements IElementBordereauAtm


#Region "RdoOctagri"

    ''' <summary>
    ''' True only when the invoice has at least one article and every article carries a non-empty
    ''' OctagriCleRdo. For example, three articles whose second key is "" give False, and so does an
    ''' invoice with no article at all.
    ''' </summary>
    Public ReadOnly Property ArticlesHasCleRdoOctagri As Boolean
        Get
            ' Reading this flag can trigger the first article load, and with it RecalculTotaux and
            ' the Articles change notifications.
            LoadRelatedArticles()

            If _Articles.Count = 0 Then Return False

            For Each oArticle In _Articles
                If String.IsNullOrEmpty(oArticle.OctagriCleRdo) Then Return False
            Next

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Yields the first article's key only when all articles have one, so a partially keyed invoice
    ''' returns String.Empty even if its first article has a key.
    ''' </summary>
    Public ReadOnly Property OctagriCleRdoFirstArticle As String
        Get
            If Not ArticlesHasCleRdoOctagri Then Return String.Empty

            Return _Articles(0).OctagriCleRdo
        End Get
    End Property

#End Region

#Region "Diminutions"

    ''' <summary>
    ''' Runs once per instance: the _Loaded_Diminutions flag stops any later call, so a reload needs
    ''' that flag reset first.
    ''' </summary>
    Protected Sub LoadRelatedDiminutions()
        If Not _Loaded_Diminutions Then
            OnPropertyChanging("Diminutions", "HasDiminutions")

            ' The old handler is detached before the field is replaced; otherwise a reload would
            ' leave HandleSubCollectionsListChanged subscribed to a collection the invoice no
            ' longer holds.
            If _Diminutions IsNot Nothing Then RemoveHandler CType(_Diminutions, BindingList(Of Diminution)).ListChanged, AddressOf HandleSubCollectionsListChanged
            _Diminutions = DiminutionCollection.Load(Me)
            ' When Load finds nothing, an empty collection is used instead, so callers get an
            ' instance they can enumerate and add to rather than Nothing.
            If _Diminutions Is Nothing Then _Diminutions = DiminutionCollection.NewInstance()
            AddHandler CType(_Diminutions, BindingList(Of Diminution)).ListChanged, AddressOf HandleSubCollectionsListChanged

            ' The flag is set before the changed notification, so a listener that reads
            ' Diminutions during that event does not start a second load.
            _Loaded_Diminutions = True
            OnPropertyChangedWithKeepDatastate("Diminutions", "HasDiminutions")
        End If
    End Sub

    Public ReadOnly Property Diminutions As DiminutionCollection
        Get
            LoadRelatedDiminutions()
            Return _Diminutions
        End Get
    End Property

    ''' <summary>
    ''' Goes through the Diminutions property, so asking the question is enough to load the
    ''' collection.
    ''' </summary>
    Public ReadOnly Property HasDiminutions() As Boolean
        Get
            Return Diminutions IsNot Nothing AndAlso Diminutions.Count <> 0
        End Get
    End Property

#End Region

#Region "ImputationsComptables"

    ''' <summary>
    ''' Delegates to the Articles collection, so the dictionary reflects whatever articles are
    ''' currently loaded.
    ''' </summary>
    Public ReadOnly Property ImputationsComptables() As BilanImputationComptaDictionary
        Get
            Return Articles.ImputationsComptables
        End Get
    End Property

#End Region

#Region "BilanCvo"

    ''' <summary>
    ''' Loads the CVO report once; bRefreshBilan only has an effect on that first call and only when
    ''' a stored report exists, in which case IntegerModificationFacture is applied to it with this
    ''' invoice.
    ''' </summary>
    Protected Sub LoadRelatedBilanCvo(ByVal bRefreshBilan As Boolean)
        If Not _Loaded_BilanCvo Then
            ' Every property whose value depends on the report is announced, so bound views
            ' refresh all CVO columns together.
            Dim strProperties As String() = {"BilanCvo", "HasCvo", "TypePiece", "LibelleTypePiece", "DatePiece", "LibellePiece", "CvoBovin", "CvoForfaitBovin", "CvoOvin", "CvoCaprin", "CvoOvinCaprin", "CvoForfaitOC", "CvoVolaille", "CvoEquin", "CvoNombreEspeces", "EspeceDictionary"}

            OnPropertyChanging(strProperties)

            _BilanCvo = BilanCvoFacture.Load(IdFacture)
            If _BilanCvo Is Nothing Then
                ' With no stored report, a new one is built from this invoice, and the refresh
                ' step is skipped because the ElseIf branch is not reached.
                _BilanCvo = New BilanCvoFacture(Me)
            ElseIf bRefreshBilan Then
                _BilanCvo.IntegerModificationFacture(Me)
            End If

            _Loaded_BilanCvo = True

            ' The plain OnPropertyChanged is used only when the report came out dirty; an
            ' unchanged report uses the keep-datastate variant, like the other loaders.
            If _BilanCvo.IsDirty Then
                OnPropertyChanged(strProperties)
            Else
                OnPropertyChangedWithKeepDatastate(strProperties)
            End If
        End If
    End Sub

    Public ReadOnly Property BilanCvo As BilanCvoFacture
        Get
            ' The getter never asks for a refresh, so a report first loaded through it is never
            ' passed to IntegerModificationFacture.
            LoadRelatedBilanCvo(False)
            Return _BilanCvo
        End Get
    End Property

#End Region

#Region "Paiements"

    ''' <summary>
    ''' Same pattern as the reductions loader: announce, detach, load, fall back to an empty
    ''' collection, re-attach, mark as loaded, then announce again. The derived payment flags and
    ''' LibelleModePaiement are included in both notifications.
    ''' </summary>
    Protected Sub LoadRelatedPaiements()
        If Not _Loaded_Paiements Then
            OnPropertyChanging("Paiements", "HasPaiements", "HasPaiementsValide", "HasPaiementsWithoutDiminutions", "HasIncidentPaiement", "LibelleModePaiement")

            ' Detaching before replacing keeps exactly one ListChanged subscription on the
            ' collection currently held.
            If _Paiements IsNot Nothing Then RemoveHandler CType(_Paiements, BindingList(Of Paiement)).ListChanged, AddressOf HandleSubCollectionsListChanged
            _Paiements = PaiementCollection.Load(Me)
            ' Guarantees an empty collection rather than Nothing after the first load.
            If _Paiements Is Nothing Then _Paiements = PaiementCollection.NewInstance()
            AddHandler CType(_Paiements, BindingList(Of Paiement)).ListChanged, AddressOf HandleSubCollectionsListChanged

            _Loaded_Paiements = True
            OnPropertyChangedWithKeepDatastate("Paiements", "HasPaiements", "HasPaiementsValide", "HasPaiementsWithoutDiminutions", "HasIncidentPaiement", "LibelleModePaiement")
        End If
    End Sub

    Public ReadOnly Property Paiements As PaiementCollection
        Get
            LoadRelatedPaiements()
            Return _Paiements
        End Get
    End Property

    Public ReadOnly Property HasPaiements() As Boolean
        Get
            Return Paiements IsNot Nothing AndAlso Paiements.Count <> 0
        End Get
    End Property

    ''' <summary>
    ''' True as soon as one payment is not a reduction payment; an invoice paid only through
    ''' reductions gives False.
    ''' </summary>
    Public ReadOnly Property HasPaiementsWithoutDiminutions() As Boolean
        Get
            If Paiements Is Nothing Then Return False

            Return Paiements.Where(Function(p) Not p.IsPaiementDiminution).Any()
        End Get
    End Property

    ''' <summary>
    ''' True if at least one payment has no incident; with payments A (incident) and B (no incident)
    ''' it is True, even though HasIncidentPaiement is also True.
    ''' </summary>
    Public ReadOnly Property HasPaiementsValide() As Boolean
        Get
            If (Paiements Is Nothing) Then
                Return False
            Else
                For Each oPaiement As Paiement In Paiements
                    If Not oPaiement.HasIncidentPaiement Then Return True
                Next

                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' True if any single payment has an incident, scanning in collection order and stopping at the
    ''' first hit.
    ''' </summary>
    Public ReadOnly Property HasIncidentPaiement() As Boolean
        Get
            If (Paiements Is Nothing) Then
                Return False
            Else
                For Each oPaiement As Paiement In Paiements
                    If oPaiement.HasIncidentPaiement Then Return True
                Next

                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the incident date of the first payment in collection order that has an incident;
    ''' with none, Nothing yields the default DateOnly.
    ''' </summary>
    Public ReadOnly Property DateIncidentPaiement() As DateOnly
        Get
            If Paiements Is Nothing Then
                Return Nothing
            Else
                For Each oPaiement In Paiements
                    If oPaiement.HasIncidentPaiement Then
                        Return oPaiement.DateConstatIncidentPaiement
                    End If
                Next

                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Describes the last payment in the collection (index Count - 1): with three payments it reads
    ''' item 2.
    ''' </summary>
    Public ReadOnly Property LibelleModePaiement As String
        Get
            If (Me.Paiements.Count > 0) Then
                Dim premierPaiement As Paiement = Me.Paiements(Me.Paiements.Count - 1)
                ' A bordereau takes priority over a plain validation, which takes priority over
                ' the payment type label.
                If premierPaiement.HasBordereau Then
                    ' Gives "Bord. " followed by the bordereau number and the validation type in
                    ' parentheses, formatted with the invariant culture.
                    Return "Bord. {0} ({1})".ToFormatInvariant(premierPaiement.LibelleNumeroBordereauSeul, premierPaiement.LibelleTypeValidation)
                ElseIf premierPaiement.HasValidation Then
                    Return premierPaiement.LibelleTypeValidation
                Else
                    Return premierPaiement.LibelleTypePaiement
                End If
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the validation date of the same last payment used by LibelleModePaiement;
    ''' Date.MinValue means there is no payment or that payment is not validated.
    ''' </summary>
    Public ReadOnly Property DateValidationBordereau As Date
        Get
            If (Me.Paiements.Count > 0) Then
                Dim premierPaiement As Paiement = Me.Paiements(Me.Paiements.Count - 1)
                If premierPaiement.HasValidation Then
                    Return premierPaiement.DateValidation
                End If
            End If

            Return Date.MinValue
        End Get
    End Property

#End Region

#Region "Tiers"

    ''' <summary>
    ''' Loads the third party on first access through LoadRelatedTiers, which also feeds
    ''' CodeOctagri, NumeroCheptel and Departement.
    ''' </summary>
    <SortType(False)>
    Public ReadOnly Property Tiers() As Tiers Implements IFactureEntity.Tiers
        Get
            LoadRelatedTiers()

            Return _Tiers
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached field without calling LoadRelatedTiers, so its value is whatever was
    ''' stored before this read.
    ''' </summary>
    Public ReadOnly Property TiersNotActif() As Boolean
        Get
            Return _TiersNotActif
        End Get
    End Property

    Public ReadOnly Property CodeOctagri() As String
        Get
            LoadRelatedTiers()

            If _Tiers IsNot Nothing Then
                Return _Tiers.CodeOctagri
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gives a number only when the third party's number is of Cheptel type; any other type, a
    ''' missing number or a missing third party gives String.Empty.
    ''' </summary>
    Public ReadOnly Property NumeroCheptel() As String
        Get
            LoadRelatedTiers()

            If _Tiers IsNot Nothing AndAlso _Tiers.NumeroTiers IsNot Nothing AndAlso _Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
                Return _Tiers.NumeroTiers.ToString()
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the same Cheptel-only test as NumeroCheptel, deriving the department from that number,
    ''' and returns Nothing in every other case.
    ''' </summary>
    Public ReadOnly Property Departement As Departement
        Get
            LoadRelatedTiers()

            If _Tiers IsNot Nothing AndAlso _Tiers.NumeroTiers IsNot Nothing AndAlso _Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
                Return _Tiers.NumeroTiers.ToDepartement()
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Stats"

    ''' <summary>
    ''' The status and amount properties below read the _stats field as it stands and trigger no
    ''' loading, so they show figures as of the last time _stats was set.
    ''' </summary>
    Public ReadOnly Property Statut() As String
        Get
            Return _stats.Statut
        End Get
    End Property

    Public ReadOnly Property Etat() As EtatFacture
        Get
            Return _stats.Etat
        End Get
    End Property

    Public ReadOnly Property LibelleStatutCourt() As String
        Get
            Return _stats.LibelleStatutCourt
        End Get
    End Property

    Public ReadOnly Property LibelleStatutLong() As String
        Get
            Return _stats.LibelleStatutLong
        End Get
    End Property

    Public ReadOnly Property EstImpaye() As Boolean
        Get
            Return _stats.EstImpaye
        End Get
    End Property

    Public ReadOnly Property Brut() As Montant
        Get
            Return _stats.Brut
        End Get
    End Property

    ''' <summary>
    ''' The label is text but carries SortType.Decimal, like every currency label in this region.
    ''' </summary>
    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleBrutHT() As String
        Get
            ' Formats the pre-tax part of the gross amount with ToCurrencyString; the Tva and Ttc
            ' labels below follow the same pattern.
            Return _stats.Brut.HT.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleBrutTva() As String
        Get
            Return _stats.Brut.Tva.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleBrutTtc() As String
        Get
            Return _stats.Brut.Ttc.ToCurrencyString()
        End Get
    End Property

    Public ReadOnly Property Remise() As Montant
        Get
            Return _stats.Remise
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleRemiseHT() As String
        Get
            Return _stats.Remise.HT.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleRemiseTva() As String
        Get
            Return _stats.Remise.Tva.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleRemiseTtc() As String
        Get
            Return _stats.Remise.Ttc.ToCurrencyString()
        End Get
    End Property

    Public ReadOnly Property Net() As Montant
        Get
            Return _stats.Net
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleNetHT() As String
        Get
            Return _stats.Net.HT.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleNetTva() As String
        Get
            Return _stats.Net.Tva.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleNetTtc() As String
        Get
            Return _stats.Net.Ttc.ToCurrencyString()
        End Get
    End Property

    ''' <summary>
    ''' Plain decimal figures from _stats, exposed unformatted for calculations and comparisons.
    ''' </summary>
    Public ReadOnly Property MontantTotal() As Decimal
        Get
            Return _stats.MontantTotal
        End Get
    End Property

    Public ReadOnly Property AjustementSuiteTitre() As Decimal
        Get
            Return _stats.AjustementSuiteTitre
        End Get
    End Property

    Public ReadOnly Property TotalPaye() As Decimal
        Get
            Return _stats.TotalPaye
        End Get
    End Property

    Public ReadOnly Property RestePayer() As Decimal
        Get
            Return _stats.RestePayer
        End Get
    End Property

    Public ReadOnly Property NombreArticles As Integer
        Get
            Return _stats.NombreArticles
        End Get
    End Property

    Public ReadOnly Property NombrePaiements As Integer
        Get
            Return _stats.NombrePaiements
        End Get
    End Property

    Public ReadOnly Property DerniereDatePaiement As DateOnly
        Get
            Return _stats.DerniereDatePaiement
        End Get
    End Property

#Region "Diminutions et Total"

    ''' <summary>
    ''' Reduction amounts and the overall total come from _stats as well; the labels are the same
    ''' HT, Tva and Ttc parts formatted with ToCurrencyString.
    ''' </summary>
    Public ReadOnly Property Diminution() As Montant
        Get
            Return _stats.Diminution
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleDiminutionHT() As String
        Get
            Return _stats.Diminution.HT.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleDiminutionTva() As String
        Get
            Return _stats.Diminution.Tva.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleDiminutionTtc() As String
        Get
            Return _stats.Diminution.Ttc.ToCurrencyString()
        End Get
    End Property

    ''' <summary>
    ''' Total.Ttc is the figure CommandesOctagriMontantIncoherent compares against the Octagri
    ''' orders.
    ''' </summary>
    Public ReadOnly Property Total() As Montant
        Get
            Return _stats.Total
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleTotalHT() As String
        Get
            Return _stats.Total.HT.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleTotalTva() As String
        Get
            Return _stats.Total.Tva.ToCurrencyString()
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleTotalTtc() As String
        Get
            Return _stats.Total.Ttc.ToCurrencyString()
        End Get
    End Property

#End Region

#End Region

#Region "LotPaiements"

    Public ReadOnly Property LotPaiements As LotPaiements
        Get
            LoadRelatedLotPaiements()
            Return _LotPaiements
        End Get
    End Property

    ''' <summary>
    ''' String.Empty when the invoice has no payment batch, so the label is safe to bind even then.
    ''' </summary>
    Public ReadOnly Property LibelleLotPaiementsComplet As String
        Get
            LoadRelatedLotPaiements()
            If _LotPaiements Is Nothing Then Return String.Empty
            Return _LotPaiements.LibelleNumeroLotComplet
        End Get
    End Property

    ''' <summary>
    ''' Loads the batch on first access; the result reflects only whether a batch was found.
    ''' </summary>
    Public ReadOnly Property HasLotPaiements As Boolean
        Get
            LoadRelatedLotPaiements()
            Return _LotPaiements IsNot Nothing
        End Get
    End Property

#End Region

#Region "Commande(s)"

    Public ReadOnly Property Commande As Commande
        Get
            LoadRelatedCommande()
            Return _Commande
        End Get
    End Property

    ''' <summary>
    ''' String.Empty when no order is linked, otherwise the order's full number label.
    ''' </summary>
    Public ReadOnly Property LibelleNumCommandeComplet() As String
        Get
            LoadRelatedCommande()

            If _Commande IsNot Nothing Then
                Return _Commande.LibelleNumeroCommandeComplet
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property HasCommande As Boolean
        Get
            LoadRelatedCommande()
            Return _Commande IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Requires both an order and its order batch; if either is missing the external reference is
    ''' String.Empty.
    ''' </summary>
    Public ReadOnly Property LotCdeReferenceExterne As String
        Get
            LoadRelatedCommande()

            If _Commande IsNot Nothing AndAlso _Commande.LotCommandes IsNot Nothing Then
                Return _Commande.LotCommandes.ReferenceExterne
            End If

            Return String.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The complementary contribution is loaded lazily like the order, and the flags below are
    ''' False whenever it is missing.
    ''' </summary>
    Public ReadOnly Property ComplementCotisation As Cotisation
        Get
            LoadRelatedComplementCotisation()
            Return _ComplementCotisation
        End Get
    End Property

    Public ReadOnly Property HasComplementCotisation As Boolean
        Get
            LoadRelatedComplementCotisation()
            Return _ComplementCotisation IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Combines presence of the contribution with its own flag, so an invoice without a
    ''' contribution reads False instead of failing.
    ''' </summary>
    Public ReadOnly Property HasDetteCvoTransfereAtm() As Boolean
        Get
            LoadRelatedComplementCotisation()
            Return _ComplementCotisation IsNot Nothing AndAlso _ComplementCotisation.HasDetteCvoTransfereAtm
        End Get
    End Property

    Public ReadOnly Property HasCvoRetiree() As Boolean
        Get
            LoadRelatedComplementCotisation()
            Return _ComplementCotisation IsNot Nothing AndAlso _ComplementCotisation.HasCvoRetiree
        End Get
    End Property

    ''' <summary>
    ''' The billing request is loaded once; the derived properties below return neutral values
    ''' (String.Empty, False, Nothing) when there is none.
    ''' </summary>
    Public ReadOnly Property DemandeFacturation As DemandeFacturation
        Get
            LoadRelatedDemandeFacturation()
            Return _DemandeFacturation
        End Get
    End Property

    Public ReadOnly Property LibelleNumeroDemandeComplet() As String
        Get
            LoadRelatedDemandeFacturation()

            If _DemandeFacturation IsNot Nothing Then
                Return _DemandeFacturation.LibelleNumeroDemandeComplet
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property DemandeFacturationEstPrelevement As Boolean
        Get
            LoadRelatedDemandeFacturation()
            Return _DemandeFacturation IsNot Nothing AndAlso _DemandeFacturation.EstDemandePrelevement
        End Get
    End Property

    Public ReadOnly Property DemandeFacturationEstTitres As Boolean
        Get
            LoadRelatedDemandeFacturation()
            Return _DemandeFacturation IsNot Nothing AndAlso _DemandeFacturation.EstDemandeTitres
        End Get
    End Property

    ''' <summary>
    ''' Nothing on a DateOnly yields its default value, so callers should treat that value as
    ''' meaning no request.
    ''' </summary>
    Public ReadOnly Property DemandeFacturationDateReglement As DateOnly
        Get
            LoadRelatedDemandeFacturation()

            If _DemandeFacturation IsNot Nothing Then
                Return _DemandeFacturation.DateReglement
            End If

            Return Nothing
        End Get
    End Property

#Region "Bordereau"

    ''' <summary>
    ''' Loaded on first read through LoadRelatedBordereau and returned as cached.
    ''' </summary>
    Public ReadOnly Property Bordereau() As Bordereau
        Get
            LoadRelatedBordereau()
            Return _Bordereau
        End Get
    End Property

#End Region

#Region "Editions/Dates"

    ''' <summary>
    ''' LoadRelatedEditions fills this history together with the views and every specific edition
    ''' below in one load.
    ''' </summary>
    Public ReadOnly Property EditHistos As EditHistoFactCollection
        Get
            LoadRelatedEditions()
            Return _EditHistos
        End Get
    End Property

    ''' <summary>
    ''' True only for a non-empty history; an empty collection gives False just like a missing one.
    ''' </summary>
    Public ReadOnly Property HasEditions As Boolean
        Get
            Return EditHistos IsNot Nothing AndAlso EditHistos.Count > 0
        End Get
    End Property

    Public ReadOnly Property EditViews As EditHistoViewFactCollection
        Get
            LoadRelatedEditions()
            Return _EditViews
        End Get
    End Property

#Region "Recu"

    ''' <summary>
    ''' The receipt edition comes from the same edition load; Nothing when the invoice never had
    ''' one.
    ''' </summary>
    Public ReadOnly Property EditionRecu() As EditHistoFact
        Get
            LoadRelatedEditions()
            Return _EditionRecu
        End Get
    End Property

    Public ReadOnly Property HasEditionRecu As Boolean
        Get
            Return EditionRecu IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Both flags are evaluated, since And does not short-circuit, and both must be True; otherwise
    ''' Nothing gives Date.MinValue.
    ''' </summary>
    Public ReadOnly Property DateEditionRecu() As Date
        Get
            If Not (HasEditions And HasEditionRecu) Then Return Nothing

            ' Takes the last date found in the receipt edition's view collection.
            Return Me.GetDateEdition(TypeDateFind.Last, Me.EditionRecu.EditHistoViewCollection)
        End Get
    End Property

    ''' <summary>
    ''' Turns the default date into String.Empty and otherwise formats with ToShortDateString, which
    ''' follows the current culture.
    ''' </summary>
    <SortType(SortType.Date)>
    Public ReadOnly Property LibelleDateEditionRecu() As String
        Get
            Dim dt As DateTime = DateEditionRecu
            ' Comparing with Nothing tests for the default DateTime, which is exactly what
            ' DateEditionRecu returns when there is no receipt.
            If dt = Nothing Then
                Return String.Empty
            Else
                Return dt.ToShortDateString
            End If
        End Get
    End Property

#End Region

#Region "LettreAnomalie"

    Public ReadOnly Property EditionLettreAnomalie() As EditHistoFact
        Get
            LoadRelatedEditions()
            Return _EditionLettreAnomalie
        End Get
    End Property

    Public ReadOnly Property HasEditionLettreAnomalie As Boolean
        Get
            Return EditionLettreAnomalie IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same rule as the receipt date: the last date of this edition's views, or Date.MinValue when
    ''' there are no editions or no anomaly letter.
    ''' </summary>
    Public ReadOnly Property DateEditionLettreAnomalie() As Date
        Get
            If Not (HasEditions And HasEditionLettreAnomalie) Then Return Nothing

            Return Me.GetDateEdition(TypeDateFind.Last, Me.EditionLettreAnomalie.EditHistoViewCollection)
        End Get
    End Property
    ''' <summary>
    ''' Empty text for the default date, otherwise the short date in the current culture.
    ''' </summary>
    <SortType(SortType.Date)>
    Public ReadOnly Property LibelleDateEditionLettreAnomalie() As String
        Get
            Dim dt As DateTime = DateEditionLettreAnomalie
            If dt = Nothing Then
                Return String.Empty
            Else
                Return dt.ToShortDateString
            End If
        End Get
    End Property

#End Region

#Region "CopieTitre"

    Public ReadOnly Property EditionCopieTitre() As EditHistoFact
        Get
            LoadRelatedEditions()
            Return _EditionCopieTitre
        End Get
    End Property

    Public ReadOnly Property HasEditionCopieTitre As Boolean
        Get
            Return EditionCopieTitre IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Last date of the title copy's views, or Date.MinValue when either the history or this
    ''' edition is missing.
    ''' </summary>
    Public ReadOnly Property DateEditionCopieTitre() As Date
        Get
            If Not (HasEditions And HasEditionCopieTitre) Then Return Nothing

            Return Me.GetDateEdition(TypeDateFind.Last, Me.EditionCopieTitre.EditHistoViewCollection)
        End Get
    End Property

    <SortType(SortType.Date)>
    Public ReadOnly Property LibelleDateEditionCopieTitre() As String
        Get
            Dim dt As DateTime = DateEditionCopieTitre

            If dt = Nothing Then
                Return String.Empty
            Else
                Return dt.ToShortDateString
            End If
        End Get
    End Property

#End Region

#Region "AppelCotisation"

    ''' <summary>
    ''' Unlike the other editions, the contribution call gets no date or label property in this
    ''' file, only its presence flag.
    ''' </summary>
    Public ReadOnly Property EditionAppelCotisation() As EditHistoFact
        Get
            LoadRelatedEditions()
            Return _EditionAppelCotisation
        End Get
    End Property

    Public ReadOnly Property HasEditionAppelCotisation As Boolean
        Get
            Return EditionAppelCotisation IsNot Nothing
        End Get
    End Property

#End Region

#Region "AvisPrelevement"

    Public ReadOnly Property EditionAvisPrelevement() As EditHistoFact
        Get
            LoadRelatedEditions()
            Return _EditionAvisPrelevement
        End Get
    End Property

    Public ReadOnly Property HasEditionAvisPrelevement As Boolean
        Get
            Return EditionAvisPrelevement IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Last date of the direct-debit notice's views, or Date.MinValue when either the history or
    ''' this notice is missing.
    ''' </summary>
    Public ReadOnly Property DateEditionAvisPrelevement() As Date
        Get
            If Not (HasEditions And HasEditionAvisPrelevement) Then Return Nothing

            Return Me.GetDateEdition(TypeDateFind.Last, Me.EditionAvisPrelevement.EditHistoViewCollection)
        End Get
    End Property

    <SortType(SortType.Date)>
    Public ReadOnly Property LibelleDateEditionAvisPrelevement() As String
        Get
            Dim dt As DateTime = DateEditionAvisPrelevement

            If dt = Nothing Then
                Return String.Empty
            Else
                Return dt.ToShortDateString
            End If
        End Get
    End Property

#End Region

#Region "LettreAbandonCvo"

    Public ReadOnly Property EditionLettreAbandonCvo() As EditHistoFact
        Get
            LoadRelatedEditions()
            Return _EditionLettreAbandonCvo
        End Get
    End Property

    Public ReadOnly Property HasEditionLettreAbandonCvo As Boolean
        Get
            Return EditionLettreAbandonCvo IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Last date of the CVO waiver letter's views, or Date.MinValue when either the history or this
    ''' letter is missing.
    ''' </summary>
    Public ReadOnly Property DateEditionLettreAbandonCvo() As Date
        Get
            If Not (HasEditions And HasEditionLettreAbandonCvo) Then Return Nothing

            Return Me.GetDateEdition(TypeDateFind.Last, Me.EditionLettreAbandonCvo.EditHistoViewCollection)
        End Get
    End Property

    <SortType(SortType.Date)>
    Public ReadOnly Property LibelleDateEditionLettreAbandonCvo() As String
        Get
            Dim dt As DateTime = DateEditionLettreAbandonCvo

            If dt = Nothing Then
                Return String.Empty
            Else
                Return dt.ToShortDateString
            End If
        End Get
    End Property

#End Region

#End Region

    ''' <summary>
    ''' Caches the automatic direct-debit subscription. The lookup runs only while the cache is
    ''' Nothing and the third-party number, the service and its category are all present; the value
    ''' date comes from _DtValeur.
    ''' </summary>
    Public ReadOnly Property AdhesionPrelevement() As AdhesionPrelAuto
        Get
            ' The service is read once into p, so all the checks below apply to the same instance.
            Dim p As Prestation = Me.Prestation

            If _AdhesionPrelAuto Is Nothing AndAlso NumeroTiers IsNot Nothing AndAlso p IsNot Nothing AndAlso p.Categorie IsNot Nothing Then
                _AdhesionPrelAuto = AdhesionPrelAuto.Load(NumeroTiers, p.Categorie, _DtValeur)

                ' When the service's own category has no subscription, a second lookup uses the
                ' all-services category of the same organisation.
                If _AdhesionPrelAuto Is Nothing Then
                    Dim oCategoriePrestationToutes = CategoriePrestation.GetCategorieToutesPrestations(p.Organisme)
                    If oCategoriePrestationToutes IsNot Nothing Then
                        _AdhesionPrelAuto = AdhesionPrelAuto.Load(NumeroTiers, oCategoriePrestationToutes, _DtValeur)
                    End If
                End If
            End If

            ' If both lookups fail the field stays Nothing, so every later read repeats the
            ' lookups.
            Return _AdhesionPrelAuto
        End Get
    End Property

    ''' <summary>
    ''' False when the invoice has no service, otherwise the service's own IsIpg value.
    ''' </summary>
    Public ReadOnly Property IsIpg() As Boolean
        Get
            If Me.Prestation Is Nothing Then
                Return False
            Else
                Return Me.Prestation.IsIpg
            End If
        End Get
    End Property

    Public ReadOnly Property MuseDiminutionsRecette As LiquidationCollection
        Get
            LoadRelatedMuseDiminutionsRecette()
            Return _MuseDiminutionsRecette
        End Get
    End Property

    ''' <summary>
    ''' Tests only for Nothing, so an empty liquidation collection still reads True.
    ''' </summary>
    Public ReadOnly Property HasMuseDiminutionsRecette As Boolean
        Get
            Return MuseDiminutionsRecette IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Filled by the same loader as MuseDiminutionsRecette, so both are read from one load.
    ''' </summary>
    Public ReadOnly Property LettrageMuseDiminutionsRecette As String
        Get
            LoadRelatedMuseDiminutionsRecette()
            Return _LettrageMuseDiminutionsRecette
        End Get
    End Property

    ''' <summary>
    ''' The CVO-specific liquidation and its lettering come from that same load;
    ''' HasMuseDiminutionRecetteCVO is True only when the liquidation exists.
    ''' </summary>
    Public ReadOnly Property MuseDiminutionRecetteCVO As Liquidation
        Get
            LoadRelatedMuseDiminutionsRecette()
            Return _MuseDiminutionRecetteCVO
        End Get
    End Property

    Public ReadOnly Property HasMuseDiminutionRecetteCVO As Boolean
        Get
            Return MuseDiminutionRecetteCVO IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property LettrageMuseDiminutionRecetteCVO As String
        Get
            LoadRelatedMuseDiminutionsRecette()
            Return _LettrageMuseDiminutionRecetteCVO
        End Get
    End Property

    Public ReadOnly Property CommandesOctagri() As CommandeOctagriCollection
        Get
            LoadRelatedCommandesOctagri()
            Return _CommandesOctagri
        End Get
    End Property

    ''' <summary>
    ''' Loads the Octagri orders and is True only when the collection exists and holds at least one
    ''' order.
    ''' </summary>
    Public ReadOnly Property HasCommandesOctagri() As Boolean
        Get
            LoadRelatedCommandesOctagri()

            Return _CommandesOctagri IsNot Nothing AndAlso _CommandesOctagri.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Without orders, Nothing gives 0 for a Decimal, which cannot be told apart from an order
    ''' total of exactly zero.
    ''' </summary>
    Public ReadOnly Property CommandesOctagriTotalTtc() As Decimal
        Get
            If Not HasCommandesOctagri Then Return Nothing

            LoadRelatedCommandesOctagri()
            ' Reads the cached Ttc total of the orders rather than summing the collection here.
            Return _MontantCommandesOctagri.Ttc
        End Get
    End Property

    <SortType(SortType.Decimal)>
    Public ReadOnly Property LibelleCommandesOctagriTotalTtc() As String
        Get
            ' Empty text when there are no Octagri orders, otherwise the orders' Ttc total as
            ' currency.
            If Not HasCommandesOctagri Then Return String.Empty

            LoadRelatedCommandesOctagri()
            Return _MontantCommandesOctagri.Ttc.ToCurrencyString()
        End Get
    End Property

    ''' <summary>
    ''' False without Octagri orders. Otherwise it is True only when the orders' Ttc and the invoice
    ''' Total.Ttc differ by strictly more than TitreMuse.DifferenceMontantMuseAcceptable.
    ''' </summary>
    Public ReadOnly Property CommandesOctagriMontantIncoherent() As Boolean
        Get
            If Not HasCommandesOctagri Then Return False

            ' On vérifie si les Total TTC des commandes Octagri en base est différent des total TTC des facture
            Dim bIsMontantIncoherentForTtc As Boolean = (Me.CommandesOctagriTotalTtc <> _stats.Total.Ttc)

            ' A gap equal to the tolerance counts as consistent. For example, orders at 100.00 and
            ' an invoice at 100.02 are flagged only if 0.02 exceeds the tolerance.
            If Not bIsMontantIncoherentForTtc Then Return False

            ' Si les facture sont différente, on vérifie si l'écart est dans la tolérance des écarts entre Muse et Octagri
            Return Math.Abs(Me.CommandesOctagriTotalTtc - _stats.Total.Ttc) > TitreMuse.DifferenceMontantMuseAcceptable
        End Get
    End Property

    ''' <summary>
    ''' An order's template takes priority over a contribution's; with neither, the result is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ModeleBon As IBonPublipostage
        Get
            If Me.Commande IsNot Nothing Then
                Return Me.Commande.ModeleBonCommande
            ElseIf Me.ComplementCotisation IsNot Nothing Then
                Return Me.ComplementCotisation.ModeleBonCotisation
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Uses the same priority as ModeleBon (order, then contribution), but falls back to the
    ''' invoice itself, so the result is never Nothing.
    ''' </summary>
    Public ReadOnly Property SpecializedEntity As IFactureEntity
        Get
            If HasCommande Then
                Return Me.Commande
            ElseIf HasComplementCotisation Then
                Return Me.ComplementCotisation
            Else
                Return Me
            End If
        End Get
    End Property

    ''' <summary>
    ''' The rounding mode depends only on the creation date and the invoice type, both read from the
    ''' private fields.
    ''' </summary>
    Private ReadOnly Property ModeArrondiArticle() As ModeArrondiArticle
        Get
            Return BaseArticle.GetModeArrondi(_DtCreation, _TypeFacture)
        End Get
    End Property

    ''' <summary>
    ''' Builds the VAT groups from the active articles, after first making sure the articles are
    ''' loaded.
    ''' </summary>
    Private Sub DetermineGroupeTva()
        LoadRelatedArticles() ' <== On force le chargement au cas ou.

        ' Each pass that gets past this test starts from a fresh, empty dictionary. The flag is
        ' set only when articles exist, so an invoice without articles repeats this step on every
        ' call.
        If Not _Loaded_GroupesTva Then
            _GroupesTva = New GroupeTvaDictionary

            If _Articles IsNot Nothing AndAlso _Articles.Count <> 0 Then
                ' The token from LockListChangedEvent is handed back to UnlockListChangedEvent
                ' after the loop; the pair brackets the SetParentElements calls made on every
                ' active article.
                Dim lockID As Guid = _Articles.LockListChangedEvent()

                For Each oArticle As Article In _Articles.ActiveItems
                    ' Each article gets the invoice's creation date and type before being added,
                    ' so its grouping uses this invoice's context.
                    oArticle.SetParentElements(DateCreation, Me.TypeFacture)

                    _GroupesTva.AddArticle(oArticle)
                Next

                _Articles.UnlockListChangedEvent(lockID)

                _Loaded_GroupesTva = True
            End If

        End If
    End Sub

#Region "Articles"

    ''' <summary>
    ''' Loads the articles once, following the same handler swap and empty-instance fallback as the
    ''' other collections.
    ''' </summary>
    Private Sub LoadRelatedArticles()
        If Not _Loaded_Articles Then
            OnPropertyChanging("Articles")

            ' Detaching first keeps a single ListChanged subscription when the collection is
            ' replaced.
            If _Articles IsNot Nothing Then RemoveHandler CType(_Articles, BindingList(Of Article)).ListChanged, AddressOf HandleSubCollectionsListChanged
            _Articles = ArticleCollection.Load(Me)
            If _Articles Is Nothing Then _Articles = ArticleCollection.NewInstance()
            AddHandler CType(_Articles, BindingList(Of Article)).ListChanged, AddressOf HandleSubCollectionsListChanged

            ' Marked as loaded before the notification, so a listener that reads the articles does
            ' not reload them.
            _Loaded_Articles = True
            OnPropertyChangedWithKeepDatastate("Articles")

            ' Totals are recalculated only on this first load, after the collection is attached
            ' and announced.
            RecalculTotaux()
        End If
    End Sub

#End Region

End Class
End Namespace
