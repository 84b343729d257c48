' Lazily loads and caches the objects an invoice refers to (payer, payment batch, order,
' contribution complement, slip, billing request, editions, accounting title, revenue reductions
' and Octagri orders), and holds the setters that change the codes and dates those loads depend
' on. Each loader runs only while its _Loaded_ flag is False. It raises PropertyChanging for the
' object and the properties derived from it, loads from the stored code, resets that code when
' nothing is found, sets the flag and then raises the matching changed events. Setters and
' InvalidateRelatedEditions clear a flag so the next load call reads again, and RecalculTotaux
' forces the CVO balance to reload after the statistics are evaluated.
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Core
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Objets
Imports Lordaren.Local

Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.Validation
Imports GallaTor.UI.Core
Imports GallaTor.Validations

Imports Microsoft.Extensions.DependencyInjection

Namespace Objets
Partial Public Class Facture
   Inherits Core.Objets.BaseLordarenUpdatableDataEntity
   Implements GallaTor.UI.Core.ITiersInformation
   Implements ICopyable(Of Facture)
   Implements IUpdatableAdresse
   Implements IFactureEntity
   Implements IElementBordereauAtm


#Region " Les LoadRelatedXxx pour charger les objets li�s et d�pendants du propri�taire "

#Region " Les objets li�s au propri�taire "

   ''' <summary>
   ''' Resolves the payer from _NumeroTiers and then makes _NumeroTiers agree with the payer
   ''' actually loaded, so the stored number can change as a side effect of loading.
   ''' </summary>
   Private Sub LoadRelatedTiers()
      If Not _Loaded_Tiers Then
         OnPropertyChanging(NameOf(Tiers),
                            NameOf(AdresseCompleteFormatted),
                            NameOf(DenominationTiers),
                            NameOf(DenominationCourteTiers),
                            NameOf(CommuneTiers),
                            NameOf(IdentifiantTiers),
                            NameOf(Departement))

         ' Resolved on every load; GetRequiredService throws when no ITiersLoader is registered,
         ' so the container must be set up before any invoice loads its payer.
         Dim currentTiersLoader = Services.GetRequiredService(Of InterServices.Objets.ITiersLoader)()
         ' With no number there is no payer; the sync block below then leaves _NumeroTiers
         ' unchanged because it is already Nothing.
         If _NumeroTiers Is Nothing Then
            _Tiers = Nothing
         ElseIf Not _NumeroTiers.IsValid Then
            ' An invalid number gives no payer. The number is kept as it is, and the flag is set
            ' before the change events fire, as on the normal path.
            _Tiers = Nothing
            _Loaded_Tiers = True
            OnPropertyChangedWithKeepDatastate(NameOf(Tiers), NameOf(AdresseCompleteFormatted), NameOf(DenominationTiers),
                                               NameOf(DenominationCourteTiers), NameOf(CommuneTiers), NameOf(IdentifiantTiers),
                                               NameOf(Departement))
            ' Returning here skips the sync block below, which would otherwise set the invalid
            ' number to Nothing because no payer was found.
            Return
         Else
            If _NumeroTiers.TypeTiers = TypeTiersEnum.Adherent Then
               ' Reset only on the adherent path, and set to True below only when the lookups that
               ' include the holder number found nothing.
               _TiersNotActif = False
               ' First lookup uses the value date. If it finds a payer under a different holder
               ' number (the number carries holder X but the loader returns one with holder Y), it
               ' is rejected and the next line retries with holder X given explicitly and no date.
               Dim tempTiers As InterServices.Objets.Tiers = currentTiersLoader.LoadTiers(_NumeroTiers, _DtValeur)
               If tempTiers Is Nothing OrElse tempTiers.NumeroTiers.NumeroDetenteur <> _NumeroTiers.NumeroDetenteur Then
                  _Tiers = currentTiersLoader.LoadTiers(New InterServices.Objets.IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers, _NumeroTiers.NumeroDetenteur))
               Else
                  _Tiers = tempTiers
               End If

               ' si malgr� tout l'adh�rent n'a pas pu �tre charg�, c'est qu'il n'est pas actif (en tout cas � cet �l�ment), � cause du changement de num�ro de d�tenteur.
               If _Tiers Is Nothing Then
                  _TiersNotActif = True
                  ' Last fallback drops the holder number, so the payer found may carry a
                  ' different holder number, which the sync block then copies into _NumeroTiers
                  ' and announces as a NumeroTiers change.
                  _Tiers = currentTiersLoader.LoadTiers(New InterServices.Objets.IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))
               End If

            Else
               ' Non-adherent payers are looked up by number and type only, without the value date
               ' or the holder number.
               _Tiers = currentTiersLoader.LoadTiers(New InterServices.Objets.IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))
            End If

         End If

         ' Keeps the stored number consistent with the load result: Nothing when no payer was
         ' found, otherwise the payer's own number. Each actual change raises its own NumeroTiers
         ' events, separate from the batch raised at the end.
         If _Tiers Is Nothing Then
            If Not Equals(_NumeroTiers, Nothing) Then
               OnPropertyChanging(NameOf(NumeroTiers))
               _NumeroTiers = Nothing
               OnPropertyChanged(NameOf(NumeroTiers))
            End If
         Else
            If Not Equals(_NumeroTiers, _Tiers.NumeroTiers) Then
               OnPropertyChanging(NameOf(NumeroTiers))
               _NumeroTiers = _Tiers.NumeroTiers
               OnPropertyChanged(NameOf(NumeroTiers))
            End If
         End If

         ' The flag is set before the changed events, so the load is already recorded when
         ' listeners react to them.
         _Loaded_Tiers = True

         OnPropertyChangedWithKeepDatastate(NameOf(Tiers),
                                            NameOf(AdresseCompleteFormatted),
                                            NameOf(DenominationTiers),
                                            NameOf(DenominationCourteTiers),
                                            NameOf(CommuneTiers),
                                            NameOf(IdentifiantTiers),
                                            NameOf(Departement))
      End If
   End Sub

   ''' <summary>
   ''' A code of zero or less means no batch. When the load finds nothing, both the code and the
   ''' order within the batch are reset to 0, so a code of 57 with no matching batch ends with
   ''' CodeLotPaiements 0 and OrdreLotPaiements 0.
   ''' </summary>
   Private Sub LoadRelatedLotPaiements()
      If Not _Loaded_LotPaiements Then
         OnPropertyChanging(NameOf(LotPaiements),
                            NameOf(LibelleLotPaiementsComplet),
                            NameOf(HasLotPaiements))
         If _CdLotPaiements <= 0 Then
            _LotPaiements = Nothing
         Else
            _LotPaiements = Facturation.Objets.LotPaiements.Load(_CdLotPaiements)
         End If

         If _LotPaiements Is Nothing Then
            ' The comparison with 0 also catches negative codes: a code of -3 skips the load above
            ' and is rewritten to 0 here.
            If Not Equals(_CdLotPaiements, 0) Then
               OnPropertyChanging(NameOf(CodeLotPaiements))
               _CdLotPaiements = 0
               OnPropertyChanged(NameOf(CodeLotPaiements))
            End If
            If Not Equals(_OrdreLotPaiements, 0) Then
               OnPropertyChanging(NameOf(OrdreLotPaiements))
               _OrdreLotPaiements = 0
               OnPropertyChanged(NameOf(OrdreLotPaiements))
            End If
         End If
         _Loaded_LotPaiements = True

         OnPropertyChangedWithKeepDatastate(NameOf(LotPaiements),
                                            NameOf(LibelleLotPaiementsComplet),
                                            NameOf(HasLotPaiements))
      End If
   End Sub

   ''' <summary>
   ''' Same pattern as the payment batch: a code of zero or less or an unknown code leaves no order,
   ''' and the code is reset to 0. No order position needs clearing here.
   ''' </summary>
   Private Sub LoadRelatedCommande()
      If Not _Loaded_Commande Then
         OnPropertyChanging(NameOf(Commande),
                            NameOf(LibelleNumCommandeComplet),
                            NameOf(HasCommande),
                            NameOf(LotCdeReferenceExterne))
         If _CdCommande <= 0 Then
            _Commande = Nothing
         Else
            _Commande = Facturation.Objets.Commande.Load(_CdCommande)
         End If

         If _Commande Is Nothing Then
            If Not Equals(_CdCommande, 0) Then
               OnPropertyChanging(NameOf(CodeCommande))
               _CdCommande = 0
               OnPropertyChanged(NameOf(CodeCommande))
            End If
         End If
         _Loaded_Commande = True
         OnPropertyChangedWithKeepDatastate(NameOf(Commande),
                                            NameOf(LibelleNumCommandeComplet),
                                            NameOf(HasCommande),
                                            NameOf(LotCdeReferenceExterne))
      End If
   End Sub

   ''' <summary>
   ''' The complement is read with Cotisation.Load, and an unknown or non-positive code is reset to
   ''' 0 in the same way as the other links.
   ''' </summary>
   Private Sub LoadRelatedComplementCotisation()
      If Not _Loaded_ComplementCotisation Then
         OnPropertyChanging(NameOf(ComplementCotisation),
                            NameOf(HasComplementCotisation),
                            NameOf(HasDetteCvoTransfereAtm),
                            NameOf(HasCvoRetiree))
         If _CdComplementCotisation <= 0 Then
            _ComplementCotisation = Nothing
         Else
            _ComplementCotisation = Cotisation.Load(_CdComplementCotisation)
         End If

         If _ComplementCotisation Is Nothing Then
            If Not Equals(_CdComplementCotisation, 0) Then
               OnPropertyChanging(NameOf(CodeComplementCotisation))
               _CdComplementCotisation = 0
               OnPropertyChanged(NameOf(CodeComplementCotisation))
            End If
         End If
         _Loaded_ComplementCotisation = True

         OnPropertyChangedWithKeepDatastate(NameOf(ComplementCotisation),
                                            NameOf(HasComplementCotisation),
                                            NameOf(HasDetteCvoTransfereAtm),
                                            NameOf(HasCvoRetiree))
      End If
   End Sub

   ''' <summary>
   ''' Reads the code through the CodeBordereau property rather than a field, and, unlike the other
   ''' loaders, never resets the code when no slip is found.
   ''' </summary>
   Private Sub LoadRelatedBordereau()
      If Not _Loaded_Bordereau Then
         OnPropertyChanging(NameOf(Bordereau),
                            NameOf(HasBordereau))
         If CodeBordereau <= 0 Then
            _Bordereau = Nothing
         Else
            _Bordereau = Facturation.Objets.Bordereau.Load(CodeBordereau)
         End If
         _Loaded_Bordereau = True
         OnPropertyChangedWithKeepDatastate(NameOf(Bordereau),
                                            NameOf(HasBordereau))
      End If
   End Sub

   ''' <summary>
   ''' A code of zero or less, or one that matches no billing request, leaves DemandeFacturation
   ''' empty and puts the code back to 0.
   ''' </summary>
   Private Sub LoadRelatedDemandeFacturation()
      If Not _Loaded_DemandeFacturation Then
         OnPropertyChanging(NameOf(DemandeFacturation),
                            NameOf(LibelleNumeroDemandeComplet),
                            NameOf(DemandeFacturationEstPrelevement),
                            NameOf(DemandeFacturationEstTitres),
                            NameOf(DemandeFacturationDateReglement))
         If _CdDemFacturation <= 0 Then
            _DemandeFacturation = Nothing
         Else
            _DemandeFacturation = Facturation.Objets.DemandeFacturation.Load(_CdDemFacturation)
         End If

         If _DemandeFacturation Is Nothing Then
            If Not Equals(_CdDemFacturation, 0) Then
               OnPropertyChanging(NameOf(CodeDemandeFacturation))
               _CdDemFacturation = 0
               OnPropertyChanged(NameOf(CodeDemandeFacturation))
            End If
         End If
         _Loaded_DemandeFacturation = True
         OnPropertyChangedWithKeepDatastate(NameOf(DemandeFacturation),
                                            NameOf(LibelleNumeroDemandeComplet),
                                            NameOf(DemandeFacturationEstPrelevement),
                                            NameOf(DemandeFacturationEstTitres),
                                            NameOf(DemandeFacturationDateReglement))
      End If
   End Sub

#End Region

#Region " Les objets dont l'instanciation est d�pendante du propri�taire "

   ''' <summary>
   ''' Annule ou isole les diff�rents �l�ments sp�cifiques aux �ditions d'une facture, en vue de leur rechargement.
   ''' Par exemple � la suite d'une annulation de Mise en Facturation.
   ''' </summary>
   ''' <remarks>
   ''' Evite un affichage d'�l�ment d'�dition (Re�u, Ren�chancement, Lettre d'Anomalie, ...) alors que la facture n'est pas mise en Facturation.
   ''' </remarks>
   Public Sub InvalidateRelatedEditions()
      ' Only drops the cached editions and clears the flag so the next LoadRelatedEditions reads
      ' them again; nothing is deleted from storage here.
      OnPropertyChanging(NameOf(EditHistos),
                         NameOf(HasEditions),
                         NameOf(EditViews),
                         NameOf(EditionRecu), NameOf(HasEditionRecu), NameOf(DateEditionRecu), NameOf(LibelleDateEditionRecu),
                         NameOf(EditionLettreAnomalie), NameOf(HasEditionLettreAnomalie), NameOf(DateEditionLettreAnomalie), NameOf(LibelleDateEditionLettreAnomalie),
                         NameOf(EditionCopieTitre), NameOf(HasEditionCopieTitre), NameOf(DateEditionCopieTitre), NameOf(LibelleDateEditionCopieTitre),
                         NameOf(EditionAppelCotisation), NameOf(HasEditionAppelCotisation),
                         NameOf(EditionAvisPrelevement), NameOf(HasEditionAvisPrelevement), NameOf(DateEditionAvisPrelevement), NameOf(LibelleDateEditionAvisPrelevement),
                         NameOf(EditionLettreAbandonCvo), NameOf(HasEditionLettreAbandonCvo), NameOf(DateEditionLettreAbandonCvo), NameOf(LibelleDateEditionLettreAbandonCvo))
      _Loaded_Editions = False
      _EditHistos = Nothing
      _EditViews = Nothing
      _EditionAppelCotisation = Nothing
      _EditionRecu = Nothing
      _EditionLettreAnomalie = Nothing
      _EditionCopieTitre = Nothing
      _EditionAvisPrelevement = Nothing
      _EditionLettreAbandonCvo = Nothing
      OnPropertyChangedWithKeepDatastate(NameOf(EditHistos),
                                         NameOf(HasEditions),
                                         NameOf(EditViews),
                                         NameOf(EditionRecu), NameOf(HasEditionRecu), NameOf(DateEditionRecu), NameOf(LibelleDateEditionRecu),
                                         NameOf(EditionLettreAnomalie), NameOf(HasEditionLettreAnomalie), NameOf(DateEditionLettreAnomalie), NameOf(LibelleDateEditionLettreAnomalie),
                                         NameOf(EditionCopieTitre), NameOf(HasEditionCopieTitre), NameOf(DateEditionCopieTitre), NameOf(LibelleDateEditionCopieTitre),
                                         NameOf(EditionAppelCotisation), NameOf(HasEditionAppelCotisation),
                                         NameOf(EditionAvisPrelevement), NameOf(HasEditionAvisPrelevement), NameOf(DateEditionAvisPrelevement), NameOf(LibelleDateEditionAvisPrelevement),
                                         NameOf(EditionLettreAbandonCvo), NameOf(HasEditionLettreAbandonCvo), NameOf(DateEditionLettreAbandonCvo), NameOf(LibelleDateEditionLettreAbandonCvo))
   End Sub

   ''' <summary>
   ''' Loads the invoice's edition histories and deletes them all. It returns False only when a
   ''' collection was loaded and DeleteAll failed, and True when there was nothing to delete. It
   ''' clears the typed slots but leaves _Loaded_Editions and _EditViews as they were and raises no
   ''' property events.
   ''' </summary>
   Private Function LoadRelatedEditionsForDelete() As Boolean
      Dim editInfo As New Editions.EditLinkedObjectFact(IdFacture, Editions.LinkedObject.Facture)
      ' Les �ditions en cours de la facture.
      _EditionAppelCotisation = Nothing
      _EditionRecu = Nothing
      _EditionLettreAnomalie = Nothing
      _EditionCopieTitre = Nothing
      _EditionAvisPrelevement = Nothing
      _EditionLettreAbandonCvo = Nothing
      _EditHistos = Editions.EditHistoFactCollection.Load(editInfo)
      If _EditHistos IsNot Nothing AndAlso Not _EditHistos.DeleteAll() Then
         Return False
      End If

      Return True
   End Function

   Friend Sub LoadRelatedEditions()
      If Not _Loaded_Editions Then
         OnPropertyChanging(NameOf(EditHistos),
                            NameOf(HasEditions),
                            NameOf(EditViews),
                            NameOf(EditionRecu), NameOf(HasEditionRecu), NameOf(DateEditionRecu), NameOf(LibelleDateEditionRecu),
                            NameOf(EditionLettreAnomalie), NameOf(HasEditionLettreAnomalie), NameOf(DateEditionLettreAnomalie), NameOf(LibelleDateEditionLettreAnomalie),
                            NameOf(EditionCopieTitre), NameOf(HasEditionCopieTitre), NameOf(DateEditionCopieTitre), NameOf(LibelleDateEditionCopieTitre),
                            NameOf(EditionAppelCotisation), NameOf(HasEditionAppelCotisation),
                            NameOf(EditionAvisPrelevement), NameOf(HasEditionAvisPrelevement), NameOf(DateEditionAvisPrelevement), NameOf(LibelleDateEditionAvisPrelevement),
                            NameOf(EditionLettreAbandonCvo), NameOf(HasEditionLettreAbandonCvo), NameOf(DateEditionLettreAbandonCvo), NameOf(LibelleDateEditionLettreAbandonCvo))
         ' Histories and views are both keyed by the invoice id and the Facture linked-object
         ' kind, so the two loads below read the same set of editions.
         Dim editInfo As New Editions.EditLinkedObjectFact(IdFacture, Editions.LinkedObject.Facture)

         ' Les �ditions en cours de la facture.
         _EditionAppelCotisation = Nothing
         _EditionRecu = Nothing
         _EditionLettreAnomalie = Nothing
         _EditionCopieTitre = Nothing
         _EditionAvisPrelevement = Nothing
         _EditionLettreAbandonCvo = Nothing
         _EditHistos = Editions.EditHistoFactCollection.Load(editInfo)
         If _EditHistos Is Nothing Then
            ' With no histories loaded, the view list is an empty collection and every typed slot
            ' stays Nothing.
            _EditViews = Editions.EditHistoViewFactCollection.NewInstance()
         Else
            ' Views are loaded separately with the same key and rebuilt in ascending
            ' DateHeureEdition order, so the oldest edition comes first.
            Dim editViews_NotOrdered As Editions.EditHistoViewFactCollection = Editions.EditHistoViewFactCollection.Load(editInfo)
            _EditViews = Editions.EditHistoViewFactCollection.NewInstance(editViews_NotOrdered.OrderBy(Function(ed) ed.DateHeureEdition))
            ' Each history goes to the slot for its template's document type. When two histories
            ' share a type, the later one in the collection overwrites the earlier, so with two
            ' receipts the second one is kept.
            For Each editHisto As Editions.EditHistoFact In _EditHistos
               Select Case editHisto.Modele.TypeDocument
                  Case Editions.TypeDocEdit.Recu : _EditionRecu = editHisto
                  Case Editions.TypeDocEdit.AvisPrelevement : _EditionAvisPrelevement = editHisto
                  Case Editions.TypeDocEdit.RenvoiCheque : _EditionLettreAnomalie = editHisto
                  Case Editions.TypeDocEdit.DetailTitre : _EditionCopieTitre = editHisto
                  ' The three contribution-call document types share one slot, so only one
                  ' contribution call is held per invoice.
                  Case Editions.TypeDocEdit.AppelCotisationBovin, Editions.TypeDocEdit.AppelCotisationOC, Editions.TypeDocEdit.AppelCotisationVolaille : _EditionAppelCotisation = editHisto
                  Case Editions.TypeDocEdit.LettreAbandonCvo : _EditionLettreAbandonCvo = editHisto
                  ' These types, and any type not listed, throw before _Loaded_Editions is set, so
                  ' after the exception the flag is still False and a later call tries the whole
                  ' load again.
                  Case Editions.TypeDocEdit.NonDefini, Editions.TypeDocEdit.BonCommandeFabricant, Editions.TypeDocEdit.GestionPrelAuto
                     Throw New InvalidOperationException("Une �dition de type '{0}' n'est pas prise en charge dans les �ditions normales d'une facture.".ToFormatInvariant(editHisto.Modele.TypeDocument))
                  Case Else
                     Throw New InvalidOperationException("Une �dition de type '{0}' n'est pas prise en charge dans les �ditions normales d'une facture.".ToFormatInvariant(editHisto.Modele.TypeDocument))
               End Select
            Next
         End If
         _Loaded_Editions = True
         OnPropertyChangedWithKeepDatastate(NameOf(EditHistos),
                                            NameOf(HasEditions),
                                            NameOf(EditViews),
                                            NameOf(EditionRecu), NameOf(HasEditionRecu), NameOf(DateEditionRecu), NameOf(LibelleDateEditionRecu),
                                            NameOf(EditionLettreAnomalie), NameOf(HasEditionLettreAnomalie), NameOf(DateEditionLettreAnomalie), NameOf(LibelleDateEditionLettreAnomalie),
                                            NameOf(EditionCopieTitre), NameOf(HasEditionCopieTitre), NameOf(DateEditionCopieTitre), NameOf(LibelleDateEditionCopieTitre),
                                            NameOf(EditionAppelCotisation), NameOf(HasEditionAppelCotisation),
                                            NameOf(EditionAvisPrelevement), NameOf(HasEditionAvisPrelevement), NameOf(DateEditionAvisPrelevement), NameOf(LibelleDateEditionAvisPrelevement),
                                            NameOf(EditionLettreAbandonCvo), NameOf(HasEditionLettreAbandonCvo), NameOf(DateEditionLettreAbandonCvo), NameOf(LibelleDateEditionLettreAbandonCvo))
      End If
   End Sub

   ''' <summary>
   ''' Calls TitreMuse.Load with the stored code whatever its value; if that returns nothing, a
   ''' non-zero code is reset to 0. The long list of derived names lets bindings on dates, numbers,
   ''' years, reminders and SEPA data refresh from the one load.
   ''' </summary>
   Private Sub LoadRelatedTitreMuse()
      If Not _Loaded_MuseTitre Then
         OnPropertyChanging(NameOf(TitreMuse),
                            NameOf(EstHorsLimite),
                            NameOf(DateTitre),
                            NameOf(LibelleDateTitre),
                            NameOf(HasTitre),
                            NameOf(NumeroTitre),
                            NameOf(LibelleNumeroTitre),
                            NameOf(LibelleNumeroTitreComplet),
                            NameOf(LibelleNumeroTitreExhaustif),
                            NameOf(AnneeTitre),
                            NameOf(LibelleAnneeTitre),
                            NameOf(DateDerniereRelance),
                            NameOf(HasRelanceCompta),
                            NameOf(Sepa),
                            NameOf(HasSepa),
                            NameOf(IsFirstSepa))
         _MuseTitre = Facturation.Objets.TitreMuse.Load(_CdMuseTitre)
         If _MuseTitre Is Nothing Then
            If Not Equals(_CdMuseTitre, 0) Then
               OnPropertyChanging(NameOf(CodeTitreMuse))
               _CdMuseTitre = 0
               OnPropertyChanged(NameOf(CodeTitreMuse))
            End If
         End If
         _Loaded_MuseTitre = True
         OnPropertyChangedWithKeepDatastate(NameOf(TitreMuse),
                                            NameOf(EstHorsLimite),
                                            NameOf(DateTitre),
                                            NameOf(LibelleDateTitre),
                                            NameOf(HasTitre),
                                            NameOf(NumeroTitre),
                                            NameOf(LibelleNumeroTitre),
                                            NameOf(LibelleNumeroTitreComplet),
                                            NameOf(LibelleNumeroTitreExhaustif),
                                            NameOf(AnneeTitre),
                                            NameOf(LibelleAnneeTitre),
                                            NameOf(DateDerniereRelance),
                                            NameOf(HasRelanceCompta),
                                            NameOf(Sepa),
                                            NameOf(HasSepa),
                                            NameOf(IsFirstSepa))
      End If
   End Sub

   ''' <summary>
   ''' Works only from the accounting title. Without one it marks the data loaded with empty values
   ''' and returns without raising any property events.
   ''' </summary>
   Protected Sub LoadRelatedMuseDiminutionsRecette()
      If Not _Loaded_MuseDiminutionsRecette Then
         If Not HasTitre Then
            _Loaded_MuseDiminutionsRecette = True
            _MuseDiminutionsRecette = Nothing
            _LettrageMuseDiminutionsRecette = String.Empty
            _MuseDiminutionRecetteCVO = Nothing
            _LettrageMuseDiminutionRecetteCVO = String.Empty
            Return
         End If
         OnPropertyChanging(NameOf(MuseDiminutionsRecette),
                            NameOf(HasMuseDiminutionsRecette),
                            NameOf(LettrageMuseDiminutionsRecette),
                            NameOf(MuseDiminutionRecetteCVO),
                            NameOf(HasMuseDiminutionRecetteCVO),
                            NameOf(LettrageMuseDiminutionRecetteCVO))
         ' Reductions are loaded from the title object itself, not from a stored code.
         _MuseDiminutionsRecette = LiquidationCollection.LoadDiminutionsRecette(TitreMuse)
         If _MuseDiminutionsRecette Is Nothing Then
            _LettrageMuseDiminutionsRecette = String.Empty
            _MuseDiminutionRecetteCVO = Nothing
            _LettrageMuseDiminutionRecetteCVO = String.Empty
         Else
            ' Joins the lettering of every reduction with ", ", so two reductions lettered A1 and
            ' B2 give "A1, B2".
            Dim sbLettrages As New Text.StringBuilder()
            For Each liquid In _MuseDiminutionsRecette
               If sbLettrages.Length > 0 Then
                  sbLettrages.Append(", ")
               End If
               sbLettrages.Append(liquid.IdentifiantTitre.Lettrage)
            Next
            _LettrageMuseDiminutionsRecette = sbLettrages.ToString()

            ' The CVO reduction is the first one, in collection order, whose budget account begins
            ' with 758; later matches are ignored.
            For Each liquid In _MuseDiminutionsRecette
               If liquid.CompteBudgetaire.StartsWith("758") Then
                  _MuseDiminutionRecetteCVO = liquid
                  Exit For
               End If
            Next
            ' When no account matches, the CVO lettering is an empty string rather than Nothing.
            If _MuseDiminutionRecetteCVO Is Nothing Then
               _LettrageMuseDiminutionRecetteCVO = String.Empty
            Else
               _LettrageMuseDiminutionRecetteCVO = _MuseDiminutionRecetteCVO.IdentifiantTitre.Lettrage
            End If
         End If

         _Loaded_MuseDiminutionsRecette = True
         OnPropertyChangedWithKeepDatastate(NameOf(MuseDiminutionsRecette),
                                            NameOf(HasMuseDiminutionsRecette),
                                            NameOf(LettrageMuseDiminutionsRecette),
                                            NameOf(MuseDiminutionRecetteCVO),
                                            NameOf(HasMuseDiminutionRecetteCVO),
                                            NameOf(LettrageMuseDiminutionRecetteCVO))
      End If
   End Sub

   ''' <summary>
   ''' An unsaved invoice (IdFacture 0) is marked loaded with no orders and no events. In that case
   ''' the stored total is left untouched.
   ''' </summary>
   Private Sub LoadRelatedCommandesOctagri()
      If Not _Loaded_CommandesOctagri Then
         If IdFacture = 0 Then
            _Loaded_CommandesOctagri = True
            _CommandesOctagri = Nothing
            Return
         End If

         OnPropertyChanging(NameOf(CommandesOctagri),
                            NameOf(HasCommandesOctagri),
                            NameOf(CommandesOctagriTotalTtc),
                            NameOf(LibelleCommandesOctagriTotalTtc),
                            NameOf(CommandesOctagriMontantIncoherent))
         _CommandesOctagri = Octagri.Objets.CommandeOctagriCollection.LoadFacture(IdFacture)
         ' A new Montant on every load keeps totals from adding up across reloads. It stays at
         ' zero when the collection is Nothing or empty.
         _MontantCommandesOctagri = New Montant()
         If _CommandesOctagri IsNot Nothing AndAlso _CommandesOctagri.Count > 0 Then
            ' HT, VAT and TTC are summed separately from each order, so two orders with HT 100 and
            ' 50 give an HT total of 150.
            For Each cmd In _CommandesOctagri
               _MontantCommandesOctagri.HT += cmd.MontantHT
               _MontantCommandesOctagri.Tva += cmd.MontantTVA
               _MontantCommandesOctagri.Ttc += cmd.MontantTtc
            Next
         End If
         _Loaded_CommandesOctagri = True
         OnPropertyChangedWithKeepDatastate(NameOf(CommandesOctagri),
                                            NameOf(HasCommandesOctagri),
                                            NameOf(CommandesOctagriTotalTtc),
                                            NameOf(LibelleCommandesOctagriTotalTtc),
                                            NameOf(CommandesOctagriMontantIncoherent))
      End If
   End Sub

#End Region

#End Region


   ''' <summary>
   ''' Evaluates the invoice statistics first, then clears the CVO balance flag and reloads it, so
   ''' the balance is always rebuilt from the freshly evaluated totals.
   ''' </summary>
   Public Sub RecalculTotaux() Implements IFactureEntity.RecalculTotaux
      _stats.Evaluate(Me)
      ' On oblige le recalcul du Bilan ATM
      _Loaded_BilanCvo = False
      LoadRelatedBilanCvo(True)
   End Sub

   ''' <summary>
   ''' Thin wrapper over SetReadOnly(True).
   ''' </summary>
   Public Sub SetFactureReadOnly()
      SetReadOnly(True)
   End Sub

   ''' <summary>
   ''' Thin wrapper over SetReadOnly(False).
   ''' </summary>
   Public Sub UnsetFactureReadOnly()
      SetReadOnly(False)
   End Sub

   ''' <summary>
   ''' The value date drives the adherent payer lookup, so the cached payer is dropped and reloaded
   ''' on next use, and the totals are recalculated. It always returns True.
   ''' </summary>
   Public Function SetDateValeur(dt As DateOnly) As Boolean
      OnPropertyChanging(NameOf(DateValeur))
      _DtValeur = dt
      OnPropertyChanged(NameOf(DateValeur))

      ' On r�initialise les �l�ments d�pendant de cette valeur
      _Loaded_Tiers = False
      _Tiers = Nothing

      RecalculTotaux()

      Return True
   End Function

   ''' <summary>
   ''' The previous billing request object stays cached, but clearing the flag makes the next
   ''' LoadRelatedDemandeFacturation replace it from the new code.
   ''' </summary>
   Friend Sub SetCodeDemandeFacturation(codeDemFact As Integer)
      OnPropertyChanging(NameOf(CodeDemandeFacturation))
      _CdDemFacturation = codeDemFact
      _Loaded_DemandeFacturation = False
      OnPropertyChanged(NameOf(CodeDemandeFacturation))
   End Sub

   ''' <remarks>
   ''' Appel� par DemandeFacturation.ReaffecterFacturation
   ''' </remarks>
   Friend Sub SetCodeLotPaiements(cdLotPaiements As Integer)
      ' Clears the batch flag so the next load reads the new code. The order within the batch is
      ' set separately through SetOrdreLotPaiements.
      OnPropertyChanging(NameOf(CodeLotPaiements))
      _CdLotPaiements = cdLotPaiements
      _Loaded_LotPaiements = False
      OnPropertyChanged(NameOf(CodeLotPaiements))
   End Sub

   ''' <remarks>
   ''' Appel� par DemandeFacturation.ReaffecterFacturation.
   ''' </remarks>
   Friend Sub SetOrdreLotPaiements(ordre As Short)
      ' Only stores the position; the batch flag is left as it is.
      OnPropertyChanging(NameOf(OrdreLotPaiements))
      _OrdreLotPaiements = ordre
      OnPropertyChanged(NameOf(OrdreLotPaiements))
   End Sub

   ''' <summary>
   ''' For an invoice put into billing, the limit must be set and must not come before the billing
   ''' date, so a limit one day before that date throws. For any other invoice only an empty date is
   ''' accepted. Any breach throws before anything changes.
   ''' </summary>
   Public Sub SetDateLimitePaiement(dtLimitePaiement As DateOnly)
      If EstMiseFacturation Then
         ' Comparing a DateOnly with Nothing in VB tests it against the type's default value,
         ' which stands for an empty date here.
         If dtLimitePaiement = Nothing Then
            Throw New InvalidOperationException("La nouvelle date limite de paiement ne peut pas �tre nul car la facture est mise en facturation.")
         End If
         If dtLimitePaiement < DateMiseFacturation Then
            Throw New InvalidOperationException("La nouvelle date limite de paiement ne peut pas �tre inf�rieure � la date de mise en facturation.")
         End If
      Else
         If dtLimitePaiement <> Nothing Then
            Throw New InvalidOperationException("Seule une nouvelle date limite de paiement de valeur nulle est accept�e pour une facture qui n'est pas mise en facturation.")
         End If
      End If
      OnPropertyChanging(NameOf(DateLimitePaiement))
      _DtLimitePaiement = dtLimitePaiement
      OnPropertyChanged(NameOf(DateLimitePaiement))
   End Sub

   ''' <summary>
   ''' A missing billing date shows a critical message and returns False without changing anything.
   ''' Octagri invoices get their key and creating user from the two Determine calls, other invoices
   ''' get empty strings, and the actual update is left to MajMiseFacturation.
   ''' </summary>
   Public Function MettreFacturation(dtMiseFact As DateOnly, dtLimite As DateOnly, pCvo As ParamCvo) As Boolean
      If dtMiseFact = Nothing Then
         UserMessage.MessageCritical("Donn�e manquante [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString()),
                                     "La date de mise en facturation est obligatoire dans l'utilisation de la proc�dure < MettreEnFacturation(DtMiseEnFact,DtLimite) >.")
         Return False
      End If

      Dim cleRdo As String
      Dim userCreRdo As String
      If EstOctagri Then
         cleRdo = DetermineOctagriCleRdo()
         userCreRdo = DetermineOctagriUserCreation()
      Else
         cleRdo = String.Empty
         userCreRdo = String.Empty
      End If

      Return MajMiseFacturation(dtMiseFact, dtLimite, cleRdo, userCreRdo, pCvo)
   End Function

   Public Function OterMiseFacturation() As Boolean
      ' Removing billing goes through the same update with empty dates, empty strings and no CVO
      ' parameters.
      Return MajMiseFacturation(Nothing, Nothing, String.Empty, String.Empty, Nothing)
   End Function

End Class
End Namespace
