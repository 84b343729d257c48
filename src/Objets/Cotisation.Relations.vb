' Exposes values derived from the contribution type, the related invoice and the holder, and loads
' related objects on first use. Each loader checks a _Loaded_ flag, so the first read of a
' property does the work and later reads reuse the backing field. Most loads are wrapped in
' OnPropertyChanging and then either OnPropertyChanged or OnPropertyChangedWithKeepDatastate. The
' second is used where the load only fetches stored data. Totals are cached objects filled by
' Calculer when they are Nothing, and the CVO unit prices come from article tariffs at the
' contribution's value date.
Imports Lordaren.Core.Entities
Imports Lordaren.Core.Objets
Imports Lordaren.Legacy.Core.VB.Objets
Imports Lordaren.Facturation.Objets.ModeleCotisation
Imports Lordaren.Facturation.Services
Imports Lordaren.InterServices.Objets
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Microsoft.Extensions.DependencyInjection

Namespace Objets

Partial Public Class Cotisation
    Inherits BaseLordarenUpdatableDataEntity
    Implements ITiersInformation
    Implements ICopyable(Of Cotisation)
    Implements IFactureEntity
    Implements IElementTransfertDetteAtm, IScinderCvo

#Region " Propri�t�s "

#Region " .Prestation "

    ''' <summary>
    ''' The service always comes from the contribution type, and is Nothing when no type is set. The
    ''' setter always throws, so the only way to get a different value is a different
    ''' TypeCotisation.
    ''' </summary>
    Public Overloads Property Prestation() As Prestation Implements IFactureEntity.Prestation
        Get
            Return Me.TypeCotisation?.Prestation
        End Get
        Set(value As Prestation)

            Throw New InvalidOperationException("Il n'est pas possible de d�finir la prestation pour une cotisation par l'affectation d'une valeur � la propri�t� 'Prestation'.")

        End Set
    End Property

#End Region

#Region " Suivi CVO APCA "

    ''' <summary>
    ''' Gives a date only when the type has a campaign and its selection mode is "SQ". It then
    ''' returns the first day of the campaign before it, computed by Campagne - 1. Otherwise
    ''' Date.MinValue stands for "no follow-up period", and callers must test for it rather than for
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property DateDebutSuiviApca() As Date
        Get
            Dim typeCotis As TypeCotisation = TypeCotisation
            If typeCotis IsNot Nothing Then
                With typeCotis
                    If (Not .Campagne Is Nothing) AndAlso (.CodeModeSelection = "SQ") Then
                        Return (.Campagne - 1).PremierJour
                    End If
                End With
            End If
            Return Date.MinValue
        End Get
    End Property

    ''' <summary>
    ''' Same gate as DateDebutSuiviApca, but gives the last day of the previous campaign. Together
    ''' the two bound the whole prior campaign.
    ''' </summary>
    Public ReadOnly Property DateFinSuiviApca() As Date
        Get
            Dim typeCotis As TypeCotisation = TypeCotisation
            If typeCotis IsNot Nothing Then
                With typeCotis
                    If (Not .Campagne Is Nothing) AndAlso (.CodeModeSelection = "SQ") Then
                        Return (.Campagne - 1).DernierJour
                    End If
                End With
            End If
            Return Date.MinValue
        End Get
    End Property

    ''' <summary>
    ''' Uses the same previous-campaign window as the APCA dates. It is gated by
    ''' AvecDocumentCirculationOC instead of the "SQ" mode, so the two ranges can exist
    ''' independently.
    ''' </summary>
    Public ReadOnly Property DateDebutDocCirculationOC() As Date
        Get

            Dim typeCotis As TypeCotisation = Me.TypeCotisation
            If typeCotis IsNot Nothing Then
                With typeCotis
                    If (Not .Campagne Is Nothing) AndAlso (.AvecDocumentCirculationOC) Then
                        Return (.Campagne - 1).PremierJour
                    End If
                End With
            End If
            Return Date.MinValue

        End Get
    End Property

    ''' <summary>
    ''' Closes the window opened by DateDebutDocCirculationOC. It uses the same gate and falls back
    ''' to Date.MinValue.
    ''' </summary>
    Public ReadOnly Property DateFinDocCirculationOC() As Date
        Get

            Dim typeCotis As TypeCotisation = Me.TypeCotisation
            If typeCotis IsNot Nothing Then
                With typeCotis
                    If (Not .Campagne Is Nothing) AndAlso (.AvecDocumentCirculationOC) Then
                        Return (.Campagne - 1).DernierJour
                    End If
                End With
            End If
            Return Date.MinValue

        End Get
    End Property

    ''' <summary>
    ''' Builds a period code from the previous campaign's four-digit notation followed by "12",
    ''' formatted with invariant culture. For a notation of "2023" it gives "202312". Returns an
    ''' empty string under the same conditions in which the APCA dates fall back to Date.MinValue.
    ''' </summary>
    Public ReadOnly Property PeriodeSuiviApca() As String
        Get
            Dim typeCotis As TypeCotisation = TypeCotisation
            If typeCotis IsNot Nothing Then
                With typeCotis
                    If (Not .Campagne Is Nothing) AndAlso (.CodeModeSelection = "SQ") Then
                        Return "{0}12".ToFormatInvariant((.Campagne - 1).Notation4Chiffres)
                    End If
                End With
            End If
            Return String.Empty
        End Get
    End Property

#End Region

#Region " .Articles "

    ''' <summary>
    ''' Returns the backing dictionary itself, so changes made by a caller act directly on this
    ''' contribution's articles.
    ''' </summary>
    Public ReadOnly Property ArticlesTous() As CotisationArticleDictionary
        Get
            Return _DicArticlesTous
        End Get
    End Property

    Public ReadOnly Property ArticlesFacultatifs() As CotisationArticleDictionary
        Get
            Return _DicArticlesFacultatifs
        End Get
    End Property

#End Region

#Region " Totaux "

    ''' <summary>
    ''' Each "sans facultatif" getter calls Calculer only when _TotalSansFacultatif is Nothing, then
    ''' reads from that cached object. The read depends on Calculer leaving the field set; otherwise
    ''' it fails on Nothing.
    ''' </summary>
    Public ReadOnly Property TotalHTSansFacultatif() As Decimal
        Get
            If (_TotalSansFacultatif Is Nothing) Then
                Calculer()
            End If
            Return _TotalSansFacultatif.HT
        End Get
    End Property

    Public ReadOnly Property TotalTvaSansFacultatif() As Decimal
        Get
            If (_TotalSansFacultatif Is Nothing) Then
                Calculer()
            End If
            Return _TotalSansFacultatif.Tva()
        End Get
    End Property

    Public ReadOnly Property TotalTtcSansFacultatif() As Decimal
        Get
            If (_TotalSansFacultatif Is Nothing) Then
                Calculer()
            End If
            Return _TotalSansFacultatif.Ttc()
        End Get
    End Property

    ''' <summary>
    ''' Article count of the non-optional total, taken from the same lazily computed object as the
    ''' amounts above.
    ''' </summary>
    Public ReadOnly Property NombreArticlesSansFacultatif() As Integer
        Get
            If (_TotalSansFacultatif Is Nothing) Then
                Calculer()
            End If
            Return _TotalSansFacultatif.NombreArticles()
        End Get
    End Property

    ''' <summary>
    ''' The optional-only totals follow the same lazy pattern on _TotalFacultatifSeul, which is
    ''' checked separately from _TotalSansFacultatif.
    ''' </summary>
    Public ReadOnly Property TotalHTFacultatifSeul() As Decimal
        Get
            If (_TotalFacultatifSeul Is Nothing) Then
                Calculer()
            End If
            Return _TotalFacultatifSeul.HT
        End Get
    End Property

    Public ReadOnly Property TotalTvaFacultatifSeul() As Decimal
        Get
            If (_TotalFacultatifSeul Is Nothing) Then
                Calculer()
            End If
            Return _TotalFacultatifSeul.Tva()
        End Get
    End Property

    Public ReadOnly Property TotalTtcFacultatifSeul() As Decimal
        Get
            If (_TotalFacultatifSeul Is Nothing) Then
                Calculer()
            End If
            Return _TotalFacultatifSeul.Ttc()
        End Get
    End Property

    Public ReadOnly Property NombreArticlesFacultatifSeul() As Integer
        Get
            If (_TotalFacultatifSeul Is Nothing) Then
                Calculer()
            End If
            Return _TotalFacultatifSeul.NombreArticles()
        End Get
    End Property

#End Region

#Region " IFactureEntity "

    ''' <summary>
    ''' Every invoice-related member below starts with LoadRelatedFacture. That call fills _Facture,
    ''' _CdFacture, _FactureAdresse and the cancellation fields before any of them is read or
    ''' written.
    ''' </summary>
    Public ReadOnly Property Facture() As Facture
        Get
            LoadRelatedFacture()
            Return _Facture
        End Get
    End Property

    ''' <summary>
    ''' Nothing when there is no invoice, thanks to the null-conditional access.
    ''' </summary>
    Public ReadOnly Property Editions() As Editions.EditHistoViewFactCollection
        Get
            LoadRelatedFacture()
            Return _Facture?.EditViews
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored invoice code after the load, even when _Facture itself is Nothing.
    ''' </summary>
    Public ReadOnly Property CodeFacture() As Integer
        Get
            LoadRelatedFacture()
            Return _CdFacture
        End Get
    End Property

    ''' <summary>
    ''' False when there is no invoice, so callers need not test for Nothing first.
    ''' </summary>
    Public ReadOnly Property HasEditions() As Boolean
        Get
            LoadRelatedFacture()
            Return (_Facture IsNot Nothing) AndAlso (_Facture.HasEditions)
        End Get
    End Property

    ''' <summary>
    ''' Zero when no invoice is linked.
    ''' </summary>
    Public ReadOnly Property FactureNombreArticles() As Integer
        Get
            LoadRelatedFacture()
            Return If(_Facture Is Nothing, 0, _Facture.NombreArticles)
        End Get
    End Property

    Public ReadOnly Property HasEditionAvisPrelevement() As Boolean
        Get
            LoadRelatedFacture()
            Return (_Facture IsNot Nothing) AndAlso (_Facture.EditionAvisPrelevement IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The getter reads _FactureAdresse without a null test, so it relies on LoadRelatedFacture
    ''' having set an address object. The setter compares first and raises events only on a real
    ''' change. It also notifies FactureAdresseCompleteFormatted, because the formatted address is
    ''' built from this field.
    ''' </summary>
    Public Property FactureDestinataire1() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.Destinataire1
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.Destinataire1, value) Then
                OnPropertyChanging("FactureDestinataire1", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetDestinataire1(value)
                OnPropertyChanged("FactureDestinataire1", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    Public Property FactureDestinataire2() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.Destinataire2
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.Destinataire2, value) Then
                OnPropertyChanging("FactureDestinataire2", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetDestinataire2(value)
                OnPropertyChanged("FactureDestinataire2", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same compare-then-notify pattern as the recipient lines. Only the formatted address depends
    ''' on this field.
    ''' </summary>
    Public Property FactureComplementAdresse() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.ComplementAdresse
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.ComplementAdresse, value) Then
                OnPropertyChanging("FactureComplementAdresse", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetComplementAdresse(value)
                OnPropertyChanged("FactureComplementAdresse", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    Public Property FactureAdresseVoie() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.AdresseVoie
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.AdresseVoie, value) Then
                OnPropertyChanging("FactureAdresseVoie", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetAdresseVoie(value)
                OnPropertyChanged("FactureAdresseVoie", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    Public Property FactureDistributionSpeciale() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.DistributionSpeciale
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.DistributionSpeciale, value) Then
                OnPropertyChanging("FactureDistributionSpeciale", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetDistributionSpeciale(value)
                OnPropertyChanged("FactureDistributionSpeciale", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Besides the formatted address, FactureCodePostalCommune is also notified, because it
    ''' combines postal code and town.
    ''' </summary>
    Public Property FactureCodePostal() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.CodePostal
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.CodePostal, value) Then
                OnPropertyChanging("FactureCodePostal", "FactureCodePostalCommune", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetCodePostal(value)
                OnPropertyChanged("FactureCodePostal", "FactureCodePostalCommune", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies the same dependents as the postal code, since the town is the other half of
    ''' FactureCodePostalCommune.
    ''' </summary>
    Public Property FactureCommune() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.Commune
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.Commune, value) Then
                OnPropertyChanging("FactureCommune", "FactureCodePostalCommune", "FactureAdresseCompleteFormatted")
                _FactureAdresse.SetCommune(value)
                OnPropertyChanged("FactureCommune", "FactureCodePostalCommune", "FactureAdresseCompleteFormatted")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only combination of postal code and town; it changes through FactureCodePostal and
    ''' FactureCommune.
    ''' </summary>
    Public ReadOnly Property FactureCodePostalCommune() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.CodePostalCommune
        End Get
    End Property

    ''' <summary>
    ''' Only the "with country" formatted address is notified, because the country is not part of
    ''' FactureAdresseCompleteFormatted.
    ''' </summary>
    Public Property FacturePays() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.Pays
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_FactureAdresse.Pays, value) Then
                OnPropertyChanging("FacturePays", "FactureAdresseCompleteAvecPaysFormatted")
                _FactureAdresse.SetPays(value)
                OnPropertyChanged("FacturePays", "FactureAdresseCompleteAvecPaysFormatted")
            End If
        End Set
    End Property

    Public ReadOnly Property FactureAdresseCompleteFormatted() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.AdresseCompleteFormatted
        End Get
    End Property

    Public ReadOnly Property FactureAdresseCompleteAvecPaysFormatted() As String
        Get
            LoadRelatedFacture()
            Return _FactureAdresse.AdresseCompleteAvecPaysFormatted
        End Get
    End Property

    ''' <summary>
    ''' The setter keeps the cancellation fields consistent. On True it stamps the current time and
    ''' the current user's short name, cut to 10 characters and upper-cased (for example
    ''' "abcdefghijkl" becomes "ABCDEFGHIJ"). On False it resets the date to Date.MinValue and the
    ''' user to empty. The reason is cleared in both cases, so set FactureMotifAnnulation after
    ''' FactureAnnule, not before.
    ''' </summary>
    Public Property FactureAnnule() As Boolean
        Get
            LoadRelatedFacture()
            Return _Annule
        End Get
        Set(value As Boolean)
            LoadRelatedFacture()
            If Not Object.Equals(_Annule, value) Then
                OnPropertyChanging("FactureAnnule", "FactureDateAnnulation", "FactureUserAnnulation", "FactureMotifAnnulation")
                If value Then
                    _DtAnnulation = Date.Now
                    _UserAnnulation = CurrentUser.NomCourt.ToTruncated(10).ToUpperInvariant
                    _MotifAnnulation = String.Empty
                Else
                    _DtAnnulation = Date.MinValue
                    _UserAnnulation = String.Empty
                    _MotifAnnulation = String.Empty
                End If
                _Annule = value
                OnPropertyChanged("FactureAnnule", "FactureDateAnnulation", "FactureUserAnnulation", "FactureMotifAnnulation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes only the date; the cancelled flag and the other cancellation fields are left as they
    ''' are.
    ''' </summary>
    Public Property FactureDateAnnulation() As Date
        Get
            LoadRelatedFacture()
            Return _DtAnnulation
        End Get
        Set(value As Date)
            LoadRelatedFacture()
            If Not Object.Equals(_DtAnnulation, value) Then
                OnPropertyChanging("FactureDateAnnulation")
                _DtAnnulation = value
                OnPropertyChanged("FactureDateAnnulation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Free reason text. Setting FactureAnnule afterwards clears it again.
    ''' </summary>
    Public Property FactureMotifAnnulation() As String
        Get
            LoadRelatedFacture()
            Return _MotifAnnulation
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_MotifAnnulation, value) Then
                OnPropertyChanging("FactureMotifAnnulation")
                _MotifAnnulation = value
                OnPropertyChanged("FactureMotifAnnulation")
            End If
        End Set
    End Property

    Public Property FactureUserAnnulation() As String
        Get
            LoadRelatedFacture()
            Return _UserAnnulation
        End Get
        Set(value As String)
            LoadRelatedFacture()
            If Not Object.Equals(_UserAnnulation, value) Then
                OnPropertyChanging("FactureUserAnnulation")
                _UserAnnulation = value
                OnPropertyChanged("FactureUserAnnulation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tests _Facture but returns through the Facture property, which calls LoadRelatedFacture once
    ''' more. Returns 0 when no invoice exists.
    ''' </summary>
    Public ReadOnly Property FactureNumeroOrdre() As Short
        Get
            LoadRelatedFacture()
            If _Facture IsNot Nothing Then
                Return Facture.NumeroOrdre
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property FactureLibelleNumeroOrdre() As String
        Get
            LoadRelatedFacture()
            If _Facture IsNot Nothing Then
                Return Facture.LibelleNumeroOrdre
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns Decimal.Zero when there is no invoice, so "nothing to pay" and "no invoice" read the
    ''' same.
    ''' </summary>
    Public ReadOnly Property FactureRestePayer() As Decimal
        Get
            LoadRelatedFacture()
            If (_Facture IsNot Nothing) Then
                Return Facture.RestePayer
            End If
            Return Decimal.Zero
        End Get
    End Property

    ''' <summary>
    ''' Each status and label getter returns an empty string when no invoice is linked.
    ''' </summary>
    Public ReadOnly Property FactureLibelleStatutCourt() As String
        Get
            LoadRelatedFacture()
            If _Facture IsNot Nothing Then
                Return Facture.LibelleStatutCourt
            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property FactureLibelleNumeroOrdreComplet() As String
        Get
            LoadRelatedFacture()
            If _Facture IsNot Nothing Then
                Return Facture.LibelleNumeroOrdreComplet
            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property FactureLibelleStatutLong() As String
        Get
            LoadRelatedFacture()
            If _Facture IsNot Nothing Then
                Return Facture.LibelleStatutLong
            End If
            Return String.Empty
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loaded on first read. After the load it yields a collection rather than Nothing, because
    ''' LoadRelatedDetailVolailles creates an empty one when none is stored.
    ''' </summary>
    Public ReadOnly Property DetailVolailles() As DetailCotisationVolailleCollection
        Get
            LoadRelatedDetailVolailles()
            Return _DetailVolailles
        End Get
    End Property

#Region " Internal Properties "

    ''' <summary>
    ''' Reading this property triggers LoadRelatedTiers. That load can also rewrite NumeroTiers.
    ''' </summary>
    Public ReadOnly Property Tiers As Tiers Implements IFactureEntity.Tiers
        Get
            LoadRelatedTiers()
            Return _Tiers
        End Get
    End Property

    ''' <summary>
    ''' Reading Tiers here may trigger the holder load. Returns an empty string when there is no
    ''' holder or no mailing address.
    ''' </summary>
    Public ReadOnly Property AdresseCourrierFormatted As String
        Get
            Return If(
                Tiers?.AdresseCourrier IsNot Nothing,
                Tiers.AdresseCourrier.AdresseCompleteFormatted,
                String.Empty)
        End Get
    End Property


    ''' <summary>
    ''' Same fallback as the mailing address, applied to the billing address.
    ''' </summary>
    Public ReadOnly Property AdresseFacturationFormatted As String
        Get
            Return If(
                Tiers?.AdresseFacturation IsNot Nothing,
                Tiers.AdresseFacturation.AdresseCompleteFormatted,
                String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Calls EvaluateCotisationValidee on every read before returning the backing field.
    ''' </summary>
    Public ReadOnly Property CotisationValidee() As Boolean
        Get
            EvaluateCotisationValidee()
            Return _CotisationValidee
        End Get
    End Property

#End Region


#End Region

#Region " Montants CVO HT "

    ''' <summary>
    ''' Fills the four CVO unit prices once per successful load. When the service organism or the
    ''' type is missing, the amounts are zeroed and the flag stays False, so a later read tries
    ''' again. For years before 2015 the amounts are also zeroed and the flag is never set, so each
    ''' read repeats the reset.
    ''' </summary>
    Private Sub LoadMontantsCvoHT()

        If Not _Loaded_MontantsCvoHT Then
            ' Or (not OrElse) evaluates both properties; either one being Nothing ends the load
            ' with zero amounts.
            If OrganismePrestation Is Nothing Or TypeCotisation Is Nothing Then
                _MontantCvoForfaitHT = 0
                _MontantCvoBovinHT = 0
                _MontantCvoOvinHT = 0
                _MontantCvoCaprinHT = 0
                _Loaded_MontantsCvoHT = False
                Exit Sub
            End If

            ' Reset before the year test, so a contribution before 2015 reports zero rather than
            ' values left from an earlier state.
            _MontantCvoForfaitHT = 0
            _MontantCvoBovinHT = 0
            _MontantCvoOvinHT = 0
            _MontantCvoCaprinHT = 0

            If _Annee >= 2015 Then

                Dim refArtsForfaits As ReferenceArticleCollection = ReferenceArticleCollection.NewInstance()
                Dim refArtsBovin As ReferenceArticleCollection = ReferenceArticleCollection.NewInstance()
                Dim refArtsOvin As ReferenceArticleCollection = ReferenceArticleCollection.NewInstance()
                Dim refArtsCaprin As ReferenceArticleCollection = ReferenceArticleCollection.NewInstance()
                Dim typeCotis As TypeCotisation = TypeCotisation

                ' Sorts the organism's reference articles by their special type: CVOB bovine, CVOO
                ' ovine, CVOC caprine. CVBF and CVOF both go to the flat-rate list. Any other type
                ' is ignored.
                For Each refArt As ReferenceArticle In ReferenceArticleCollection.Load(OrganismePrestation)
                    With refArt
                        Select Case .TypeSpecial
                            Case "CVOB"
                                refArtsBovin.Add(refArt)
                            Case "CVOO"
                                refArtsOvin.Add(refArt)
                            Case "CVOC"
                                refArtsCaprin.Add(refArt)
                            Case "CVBF", "CVOF"

                                ' Flat-rate articles are kept only when the type's species
                                ' reference is "BO" or "OC". Both codes land in the same list, so
                                ' when both exist the first one with a tariff wins.
                                If (typeCotis.Espece.ValRef = "BO") Then
                                    refArtsForfaits.Add(refArt)
                                ElseIf (typeCotis.Espece.ValRef = "OC") Then
                                    refArtsForfaits.Add(refArt)
                                End If

                        End Select
                    End With
                Next

                ' For each group, the first article in load order that has a tariff at DateValeur
                ' sets the unit HT amount. If none has a tariff, the amount stays 0.
                If refArtsForfaits.Count > 0 Then
                    For Each refArt As ReferenceArticle In refArtsForfaits
                        Dim tarArt As TarifArticle = TarifArticle.Load(DateValeur, refArt)
                        If tarArt IsNot Nothing Then
                            _MontantCvoForfaitHT = tarArt.MontantUnitHT
                            Exit For
                        End If
                    Next
                End If


                If refArtsBovin.Count > 0 Then
                    For Each refArt As ReferenceArticle In refArtsBovin
                        Dim tarArt As TarifArticle = TarifArticle.Load(DateValeur, refArt)
                        If tarArt IsNot Nothing Then
                            _MontantCvoBovinHT = tarArt.MontantUnitHT
                            Exit For
                        End If
                    Next
                End If

                If refArtsOvin.Count > 0 Then
                    For Each refArt As ReferenceArticle In refArtsOvin
                        Dim tarArt As TarifArticle = TarifArticle.Load(DateValeur, refArt)
                        If tarArt IsNot Nothing Then
                            _MontantCvoOvinHT = tarArt.MontantUnitHT
                            Exit For
                        End If
                    Next
                End If

                If refArtsCaprin.Count > 0 Then
                    For Each refArt As ReferenceArticle In refArtsCaprin
                        Dim tarArt As TarifArticle = TarifArticle.Load(DateValeur, refArt)
                        If tarArt IsNot Nothing Then
                            _MontantCvoCaprinHT = tarArt.MontantUnitHT
                            Exit For
                        End If
                    Next
                End If

                ' Set only on this path, so prices loaded once stay cached even if the value date
                ' changes later, unless the flag is cleared.
                _Loaded_MontantsCvoHT = True

            End If

        End If

    End Sub

    ''' <summary>
    ''' Each amount property triggers the lazy load above before returning its field.
    ''' </summary>
    Public ReadOnly Property MontantCvoForfaitHT() As Decimal
        Get
            LoadMontantsCvoHT()
            Return _MontantCvoForfaitHT
        End Get
    End Property

    Public ReadOnly Property MontantCvoBovinHT() As Decimal
        Get
            LoadMontantsCvoHT()
            Return _MontantCvoBovinHT
        End Get
    End Property

    Public ReadOnly Property MontantCvoOvinHT() As Decimal
        Get
            LoadMontantsCvoHT()
            Return _MontantCvoOvinHT
        End Get
    End Property

    Public ReadOnly Property MontantCvoCaprinHT() As Decimal
        Get
            LoadMontantsCvoHT()
            Return _MontantCvoCaprinHT
        End Get
    End Property

    ''' <summary>
    ''' Ovine and caprine reproduction and fattening UBE counts are each multiplied by their species
    ''' unit price and summed; the flat rate is not included. For example, 10 ovine breeding plus 5
    ''' fattening at 2.00, and 4 caprine breeding at 1.50, gives 15 × 2.00 + 4 × 1.50 = 36.00.
    ''' </summary>
    Public ReadOnly Property SimulationCvoOvinCaprinHT() As Decimal
        Get

            Dim retour As Decimal = 0
            retour += UbeOvinsReproducteurs * MontantCvoOvinHT
            retour += UbeOvinsEngraissement * MontantCvoOvinHT
            retour += UbeCaprinsReproducteurs * MontantCvoCaprinHT
            retour += UbeCaprinsEngraissement * MontantCvoCaprinHT

            Return retour

        End Get
    End Property

    ''' <summary>
    ''' "C2" formats with the current culture's currency symbol and two decimals.
    ''' </summary>
    Public ReadOnly Property LibelleSimulationCvoOvinCaprinHT() As String
        Get
            Return Me.SimulationCvoOvinCaprinHT.ToString("C2")
        End Get
    End Property

#End Region


#Region " .ModeleBonCotisation "

    ''' <summary>
    ''' Not cached: each read creates a new catalogue and looks up the form by organism, year,
    ''' species code and subtype code.
    ''' </summary>
    Public ReadOnly Property ModeleBonCotisation() As Lordaren.Facturation.Objets.ModeleCotisation.BonCotisation
        Get

            Return CatalogueBonCotisation.NewInstance.GetBon(Organisme, Annee, CodeEspece, CodeSousTypeCotisation)

        End Get
    End Property

#End Region


#Region " .FillIfEmptyTypeCotisation "

    ''' <summary>
    ''' Acts only when no type is set yet, so it never overwrites an existing type. The null check
    ''' runs only in that case, so a Nothing argument is silently ignored when a type is already
    ''' present. Only the type code is stored, and both the type and its code are notified.
    ''' </summary>
    Public Sub FillIfEmptyTypeCotisation(typeCotis As TypeCotisation)
        If Me.TypeCotisation Is Nothing Then
            ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))
            OnPropertyChanging("TypeCotisation", "CodeTypeCotisation")
            _CdTypeCotisation = typeCotis.IdTypeCotisation
            OnPropertyChanged("TypeCotisation", "CodeTypeCotisation")
        End If
    End Sub

#End Region


#Region " .LoadAllRelated() "

    ''' <summary>
    ''' Forces the lazy loads in one pass. The invoice is loaded before its editions, which need
    ''' _Facture. The CVO balance and the ATM transfer links are not loaded here.
    ''' </summary>
    Public Sub LoadAllRelated()

        LoadRelatedDetailVolailles()
        LoadRelatedFacture()
        If _Facture IsNot Nothing Then
            _Facture.LoadRelatedEditions()
        End If
        LoadRelatedTiers()
        EvaluateCotisationValidee()

    End Sub

#End Region


#Region " .LoadRelated... "


    ''' <summary>
    ''' Loads the stored balance for this contribution, or builds a new one from it when none
    ''' exists. An existing balance gets this contribution's changes applied only when bRefreshBilan
    ''' is True. Because the flag guards everything, a refresh request after the first load does
    ''' nothing.
    ''' </summary>
    Protected Sub LoadRelatedBilanCvo(bRefreshBilan As Boolean)

        If Not _Loaded_BilanCvo Then

            ' Every property derived from the balance is listed, so bindings refresh them all
            ' together.
            Dim lProps As String() = {"BilanCvo",
                                    "HasCvo",
                                    "CvoTotal",
                                    "CvoNombreEspeces",
                                    "EspeceDictionary",
                                    "CvoBovin",
                                    "LibelleCvoBovinUbe",
                                    "LibelleCvoBovinHT",
                                    "LibelleCvoBovinTva",
                                    "LibelleCvoBovinTtc",
                                    "LibelleCvoBovinNombrePieces",
                                    "CvoForfaitBovin",
                                    "LibelleCvoForfaitBovinUbe",
                                    "LibelleCvoForfaitBovinHT",
                                    "LibelleCvoForfaitBovinTva",
                                    "LibelleCvoForfaitBovinTtc",
                                    "LibelleCvoForfaitBovinNombrePieces",
                                    "CvoOvin",
                                    "LibelleCvoOvinUbe",
                                    "LibelleCvoOvinHT",
                                    "LibelleCvoOvinTva",
                                    "LibelleCvoOvinTtc",
                                    "LibelleCvoOvinNombrePieces",
                                    "CvoCaprin",
                                    "LibelleCvoCaprinUbe",
                                    "LibelleCvoCaprinHT",
                                    "LibelleCvoCaprinTva",
                                    "LibelleCvoCaprinTtc",
                                    "LibelleCvoCaprinNombrePieces",
                                    "CvoForfaitOC",
                                    "LibelleCvoForfaitOCUbe",
                                    "LibelleCvoForfaitOCHT",
                                    "LibelleCvoForfaitOCTva",
                                    "LibelleCvoForfaitOCTtc",
                                    "LibelleCvoForfaitOCNombrePieces",
                                    "CvoOvinCaprin",
                                    "LibelleCvoOvinCaprinUbe",
                                    "LibelleCvoOvinCaprinHT",
                                    "LibelleCvoOvinCaprinTva",
                                    "LibelleCvoOvinCaprinTtc",
                                    "LibelleCvoOvinCaprinNombrePieces",
                                    "CvoEquin",
                                    "LibelleCvoEquinUbe",
                                    "LibelleCvoEquinHT",
                                    "LibelleCvoEquinTva",
                                    "LibelleCvoEquinTtc",
                                    "LibelleCvoEquinNombrePieces",
                                    "CvoVolaille",
                                    "LibelleCvoVolailleUbe",
                                    "LibelleCvoVolailleHT",
                                    "LibelleCvoVolailleTva",
                                    "LibelleCvoVolailleTtc",
                                    "LibelleCvoVolailleNombrePieces"
                                   }

            OnPropertyChanging(lProps)

            _BilanCvo = BilanCvoCotisation.Load(IdComplementCotisation)
            If _BilanCvo Is Nothing Then
                _BilanCvo = New BilanCvoCotisation(Me)
            ElseIf bRefreshBilan Then
                _BilanCvo.IntegerModificationCotisation(Me)
            End If

            ' Set before the changed events, so handlers that read these properties do not start a
            ' second load.
            _Loaded_BilanCvo = True

            ' A new or refreshed balance that is dirty raises ordinary change events. A balance
            ' loaded unchanged uses the KeepDatastate variant.
            If _BilanCvo.IsDirty Then
                OnPropertyChanged(lProps)
            Else
                OnPropertyChangedWithKeepDatastate(lProps)
            End If

        End If

    End Sub

    ''' <summary>
    ''' A code of 0 means no transfer slip. The flag is set even when nothing is found, so a missing
    ''' slip is not looked up again.
    ''' </summary>
    Private Sub LoadRelatedBordereauTransDetteATM()

        If Not _Loaded_BordereauTransDetteATM Then

            _BordereauTransDetteATM = If(CodeBordereauTransDetteAtm = 0,
                                       Nothing,
                                       BordereauTransDetteAtm.Load(CodeBordereauTransDetteAtm))

            _Loaded_BordereauTransDetteATM = True

        End If

    End Sub

    ''' <summary>
    ''' Same pattern for the linked transfer contribution, loaded through Load with its code; 0
    ''' means none.
    ''' </summary>
    Private Sub LoadRelatedCotisationTrfATM()

        If Not _Loaded_CotisationTrfATM Then

            _CotisationTrfATM = If(CodeCotisationTransfertAtm = 0,
                                 Nothing,
                                 Load(CodeCotisationTransfertAtm))

            _Loaded_CotisationTrfATM = True

        End If

    End Sub


    ''' <summary>
    ''' The list-changed handler is removed from any previous collection before replacing it. This
    ''' way, changes to the old collection no longer reach HandleSubCollectionsListChanged, and the
    ''' handler is not attached twice.
    ''' </summary>
    Private Sub LoadRelatedDetailVolailles()

        If Not _Loaded_DetailVolailles Then
            OnPropertyChanging("DetailVolailles")

            If _DetailVolailles IsNot Nothing Then
                RemoveHandler _DetailVolailles.ListChanged, AddressOf HandleSubCollectionsListChanged
            End If

            _DetailVolailles = DetailCotisationVolailleCollection.Load(IdComplementCotisation)
            ' When nothing is stored, an empty collection replaces Nothing, so the handler can
            ' always be attached.
            If _DetailVolailles Is Nothing Then
                _DetailVolailles = DetailCotisationVolailleCollection.NewInstance
            End If

            AddHandler _DetailVolailles.ListChanged, AddressOf HandleSubCollectionsListChanged
            _Loaded_DetailVolailles = True
            OnPropertyChangedWithKeepDatastate("DetailVolailles")
        End If

    End Sub

    ''' <summary>
    ''' Resolves the holder from _NumeroTiers, then keeps _NumeroTiers in line with whatever was
    ''' found. With no number there is no holder. A herd number gets a date-aware lookup with
    ''' fallbacks; other holder types are loaded by number and type only.
    ''' </summary>
    Private Sub LoadRelatedTiers()

        If Not _Loaded_Tiers Then

            OnPropertyChanging("Tiers",
                               "AdresseCourrierFormatted",
                               "AdresseFacturationFormatted",
                  "CiviliteTiers",
                  "NomTiers",
                  "NomCompletTiers",
                  "CommuneTiers",
                  "IdentifiantTiers")

            ' The loader service is resolved before branching, even on the paths that do not use
            ' it.
            Dim tl As ITiersLoader = Services.GetRequiredService(Of ITiersLoader)
            If _NumeroTiers Is Nothing Then
                _Tiers = Nothing
            Else
                ' An invalid number gives no holder. The number is kept as it is, and the flag is
                ' set before the change events fire, as on the normal path.
                If _NumeroTiers.IsValid = False Then
                    _Tiers = Nothing
                    _Loaded_Tiers = True
                    OnPropertyChangedWithKeepDatastate("Tiers",
                             "AdresseCourrierFormatted",
                             "AdresseFacturationFormatted",
                  "CiviliteTiers",
                  "NomTiers",
                  "NomCompletTiers",
                  "CommuneTiers",
                  "IdentifiantTiers")
                    Exit Sub
                ElseIf _NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then

                    ' For a herd, the holder active at the contribution's value date is tried
                    ' first.
                    Dim tie As Tiers = tl.LoadTiers(_NumeroTiers, _DtValeur)

                    ' If no holder is found at that date, or the one found has a different holder
                    ' number, the lookup is repeated by number, type and holder number without a
                    ' date.
                    If tie Is Nothing OrElse tie.NumeroTiers.NumeroDetenteur <> _NumeroTiers.NumeroDetenteur Then
                        _Tiers = tl.LoadTiers(New IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers, _NumeroTiers.NumeroDetenteur))
                    Else
                        _Tiers = tie
                    End If

                    ' As a last resort the user is warned and the last known holder for the number
                    ' and type is loaded. This can bring a different holder number, which the
                    ' synchronisation below then copies into NumeroTiers.
                    If _Tiers Is Nothing Then

                        UserMessage.MessageWarning("Cheptel non actif � la date de cotisation !", "Le cheptel {0} n'est plus actif � la date de la cotisation n�{1}, � savoir le {2}. C'est le dernier tiers connu qui va �tre charg� !", _NumeroTiers.ToString, IdComplementCotisation, _DtValeur.ToShortDateString)
                        _Tiers = tl.LoadTiers(New IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))

                    End If
                Else
                    _Tiers = tl.LoadTiers(New IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))
                End If
            End If

            ' When no holder was found, the number is cleared with its own change events. When one
            ' was found, NumeroTiers takes the holder's own number if it differs.
            If _Tiers Is Nothing Then
                If Not Object.Equals(_NumeroTiers, Nothing) Then
                    OnPropertyChanging("NumeroTiers")
                    _NumeroTiers = Nothing
                    OnPropertyChanged("NumeroTiers")
                End If
            Else
                If Not Object.Equals(_NumeroTiers, _Tiers.NumeroTiers) Then
                    OnPropertyChanging("NumeroTiers")
                    _NumeroTiers = _Tiers.NumeroTiers
                    OnPropertyChanged("NumeroTiers")
                End If
            End If

            ' The flag is set before the final events, as in the invalid-number branch, so
            ' handlers reading Tiers do not reload it.
            _Loaded_Tiers = True
            OnPropertyChangedWithKeepDatastate("Tiers",
                             "AdresseCourrierFormatted",
                             "AdresseFacturationFormatted",
                  "CiviliteTiers",
                  "NomTiers",
                  "NomCompletTiers",
                  "CommuneTiers",
                  "IdentifiantTiers")

        End If

    End Sub


#End Region


End Class

End Namespace
