Imports GallaTor.Extensions
Imports GallaTor.UI.Core
Imports Microsoft.Data.SqlClient

Namespace Objets
    Partial Public Class Cotisation
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity

#Region "Private Variable"

#End Region

#Region "Methods"

        ''' <summary>
        ''' Permet de créer une cotisation ATM avec les mêmes (ou presque) données que celle de la cotisation de la chambre d'agriculture pour le transfert ATM.
        ''' </summary>
        Public Function CreateCotisationPourTransfertAtm() As Boolean

            ' The method refuses a second transfer for the same cotisation, shows a message and
            ' returns False.
            If HasDetteCvoTransfereAtm Then
                ' Lancer une exception et/ou un MessageBox
                UserMessage.MessageCritical("Erreur Transfert ATM", "La création d'une cotisation ATM associée à la cotisation n°{0} pour le transfert ATM ne peut se faire car cette cotisation a déjà un transfert associé.", IdComplementCotisation)
                Return False
            End If

            ' Without a transfer cotisation type nothing can be created, so the method returns
            ' False.
            Dim tyCotAtm As TypeCotisation = TypeCotisation.GetTypeCotisation(TypeCotisation.CodeTypeCotisationTransfertAtm)
            If tyCotAtm Is Nothing Then
                ' Lancer une exception et/ou un MessageBox
                UserMessage.MessageCritical("Erreur Transfert ATM", "La création d'une cotisation ATM associée à la cotisation n°{0} pour le transfert ATM ne peut se faire car le type de cotisation parent n'a pas d'équivalent transféré à l'ATM.", IdComplementCotisation)
                Return False
            End If

            Dim cotAtm As New Cotisation(tyCotAtm)
            cotAtm.DateValeur = DateValeur
            cotAtm.NumeroTiers = NumeroTiers

            cotAtm.CodeAnnee = CodeAnnee
            ' The organisme code "ATMRU" is also written literally in the SQL of
            ' UpdateCotisationPourTransfertAtm. Both places must use the same code.
            cotAtm.Organisme = InterServices.Objets.Organisme.GetOrganisme("ATMRU")
            cotAtm.CodeOrganismePrestation = CodeOrganisme
            cotAtm.TypeFacture = "F"
            cotAtm.Commentaire = Commentaire
            cotAtm.Categorie = Categorie
            cotAtm.AdherantNotificationElectronique = AdherantNotificationElectronique
            cotAtm.SecteurCL = SecteurCL
            cotAtm.DateEditionLivreBovin = DateEditionLivreBovin
            cotAtm.NombreBovins = NombreBovins
            cotAtm.NombrePagesLivreBovins = NombrePagesLivreBovins
            ' Counts, discounts, shares and subscriptions are reset, so the ATM cotisation bills
            ' only the copied livestock levy. The CVO flags and herd figures are copied so the
            ' levy is computed the same way.
            cotAtm.NombreMouvementPapier = 0
            cotAtm.NombreMouvementElectronique = 0
            cotAtm.NombreMouvementIgnore = 0
            cotAtm.AvecRemise = False
            cotAtm.QuantiteRemise = 0D
            cotAtm.AvecRemiseNotifElectronique = False
            cotAtm.AvecPartAsda = False
            cotAtm.AvecPartGds = False
            cotAtm.AvecPartFdsea = False
            cotAtm.AvecPartEde = False
            cotAtm.AvecPartCaisseSolidarite = False
            cotAtm.AvecRemboursementN98 = False
            cotAtm.NombreTotalN98 = 0D
            cotAtm.AvecCvoBovins = AvecCvoBovins
            cotAtm.AvecForfaitCvoBovins = AvecForfaitCvoBovins
            cotAtm.UbeVache = UbeVache
            cotAtm.UbeAutreBovins = UbeAutreBovins
            cotAtm.AvecForfaitBovins = False
            cotAtm.AvecNombreBovins = False
            cotAtm.AvecForfaitOC = False
            cotAtm.AvecForfaitCvoOC = AvecForfaitCvoOC
            cotAtm.AvecCvoOvins = AvecCvoOvins
            cotAtm.AvecCvoCaprins = AvecCvoCaprins
            cotAtm.AvecCvoOvinsCaprins = AvecCvoOvinsCaprins
            cotAtm.AvecNewForfaitCvoOC = AvecNewForfaitCvoOC
            cotAtm.AnneeRecensementOC = AnneeRecensementOC
            cotAtm.OvinsLaitReproducteurs = OvinsLaitReproducteurs
            cotAtm.OvinsViandeReproducteurs = OvinsViandeReproducteurs
            cotAtm.CaprinsLaitReproducteurs = CaprinsLaitReproducteurs
            cotAtm.CaprinsViandeReproducteurs = CaprinsViandeReproducteurs
            cotAtm.OvinsEngraissesAnneePassee = OvinsEngraissesAnneePassee
            cotAtm.CaprinsEngraissesAnneePassee = CaprinsEngraissesAnneePassee
            cotAtm.ModeNombreBovins = ModeNombreBovins
            cotAtm.AvecAbonnementNotifElectronique = False
            cotAtm.EstAbonneEstElevageBovin = False
            cotAtm.EstAbonneEstElevageOvin = False
            cotAtm.EstAbonneSiteNeutreBovin = False
            cotAtm.EstAbonneSiteNeutreOvin = False
            cotAtm.EstAbonneFtp = False
            cotAtm.AvecAbonnementCpb = False
            cotAtm.AvecDocumentCirculationOC = False
            cotAtm.AvecForfaitElevageBovin = False
            cotAtm.AvecForfaitElevageBovinGds = False
            cotAtm.AvecForfaitElevageVolaille = False
            cotAtm.AvecCvoVolaille = AvecCvoVolaille
            cotAtm.AvecPartCaisseSolidarite2 = False
            cotAtm.AvecFactBouclesN10 = False
            cotAtm.NombreBouclesN10Hdx = 0
            cotAtm.NombreBouclesN10Fdx = 0
            cotAtm.AvecFactBouclesR2Elec = False
            cotAtm.NombreBouclesR2Hdx = 0
            cotAtm.NombreBouclesR2Fdx = 0
            ' The new cotisation has no transfer of its own.
            cotAtm.CodeCotisationTransfertAtm = 0

            ' The new cotisation must be saved before the UPDATE below, because that UPDATE writes
            ' its IdComplementCotisation into this record.
            If Not cotAtm.SaveToDatabase() Then Return False

            Dim workerIs As Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance

            If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET CdComplCotisTrfAtm={0} WHERE IdComplCotisation={1};".ToFormatInvariant(cotAtm.IdComplementCotisation, IdComplementCotisation)).Success Then Return False
            ' All CVO flags on this cotisation are cleared, because they were copied onto the ATM
            ' cotisation above. Without this, the levy would be billed on both invoices.
            If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET AvecCvoBovins=0, AvecForfaitCvoBovins=0, AvecCvoOvinsCaprins=0, AvecForfaitCvoOC=0, AvecNewForfaitCvoOC=0, AvecCvoOvins=0, AvecCvoCaprins=0, AvecCvoVolaille=0 WHERE IdComplCotisation={1};".ToFormatInvariant(IdComplementCotisation, IdComplementCotisation)).Success Then Return False

            ' Correction de la DateCreation de la facture de la CT transférée à l'ATM et recalcul de la facturation.
            Dim factAtm As Facture = cotAtm.Facture
            ' The invoice is captured here. Its payment list is read below, before the deletions
            ' change the database.
            Dim fact As Facture = Me.Facture

            Dim bord As BordereauTransDetteAtm = Me.BordereauTransDetteAtm
            If bord IsNot Nothing Then
                If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET DtCreation='{0}' WHERE IdComplCotisation={1};".ToFormatInvariant(bord.DateCreation, cotAtm.IdComplementCotisation)).Success Then Return False
                If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_FACTURE SET DtCreation='{1}' WHERE IdFacture={0};".ToFormatInvariant(factAtm.IdFacture, bord.DateCreation)).Success Then Return False
                ' The invoice is reloaded so that its DateCreation holds the bordereau date before
                ' MettreFacturation reads it below.
                If Not factAtm.Reload() Then Return False
            End If

            Dim cvo As ParamCvo = ParamCvo.NewInstance()
            ' The creation date is passed as both dates. When a bordereau exists, this is the
            ' bordereau date written just above.
            If Not factAtm.MettreFacturation(factAtm.DateCreation, factAtm.DateCreation, cvo) Then Return False

            ' Suppression des paiements sur les titres sur la version CT Voiture, car si créé depuis le module CaisseTransfert, les paiements sont déjà créés.
            Dim hasPaiementsSupprimes As Boolean = False
            For Each p As Paiement In fact.Paiements
                If p.CodeTypePaiement = "Z" Or p.CodeTypePaiement = "T" Or p.CodeTypePaiement = "P" And p.DateConstatIncidentPaiement <> Nothing Then
                    If Not workerIs.ExecuteNonQuery(CommandType.Text, "DELETE FROM dbo.FAC_PAIEMENT WHERE IdPaiement={0};".ToFormatInvariant(p.IdPaiement)).Success Then Return False
                    hasPaiementsSupprimes = True
                End If
            Next

            ' Order numbers are regenerated only when at least one payment was removed.
            If hasPaiementsSupprimes Then
                ' Suppression de l'historique des échanges muse car comme les paiements on été ajoutés puis changés, les données de la base ne correspondent plus aux données en mémoire et donc elles ont changés... 
                If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_MUSE_TITRE SET IndicateurSynchroMuse=0 WHERE IdMuseTitre={0};".ToFormatInvariant(fact.CodeTitreMuse)).Success Then Return False

                ' On supprime le numéro d'ordre et la cotisation de transfert ATM pour qu'ils soient réinitialisés.
                CodeCotisationTransfertAtm = -1

                ' The cancellation state is saved because the regeneration below runs with
                ' FactureAnnule set to False. It is restored afterwards, and a second regeneration
                ' keeps a cancelled invoice cancelled.
                Dim hasFactureAnnule As Boolean = FactureAnnule
                Dim userAnnulation As String = FactureUserAnnulation
                Dim dateAnnulation As Date = FactureDateAnnulation
                Dim motifAnnulation As String = FactureMotifAnnulation

                ' The regeneration must run on an invoice that is not cancelled.
                FactureAnnule = False
                'Recalcul des numéros d'ordre pour tenir compte de la cotisation n'obtenant plus de paiement CAP et donc plus de N° d'ordre)
                If Not InternalRegenererFacture(True, False) Then Return False

                If hasFactureAnnule Then
                    FactureAnnule = hasFactureAnnule
                    FactureDateAnnulation = dateAnnulation
                    FactureUserAnnulation = userAnnulation
                    FactureMotifAnnulation = motifAnnulation
                    If Not RegenererFacture() Then Return False
                End If
            End If

            ' The invoice is reloaded because fact.Paiements in memory still holds the rows
            ' deleted above, and the totals must leave them out.
            If Not fact.Reload Then Return False
            fact.RecalculTotaux()
            If Not fact.SaveToDatabase Then Return False

            ' The ATM invoice is reloaded after MettreFacturation before its totals are
            ' recalculated.
            If Not factAtm.Reload Then Return False
            factAtm.RecalculTotaux()
            If Not factAtm.SaveToDatabase Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Permet de mettre à jour une cotisation ATM avec les mêmes (ou presque) données que celle de la cotisation de la chambre d'agriculture pour le transfert ATM.
        ''' </summary>
        ''' <param name="cotAtm">La cotisation ATM à mettre à jour.</param>
        Public Function UpdateCotisationPourTransfertAtm(cotAtm As Cotisation) As Boolean

            ' A null cotisation throws ArgumentNullException before any check or database change.
            ArgumentNullException.ThrowIfNull(cotAtm, NameOf(cotAtm))

            ' The method refuses a second transfer for the same cotisation, shows a message and
            ' returns False.
            If HasDetteCvoTransfereAtm Then
                ' Lancer une exception et/ou un MessageBox
                UserMessage.MessageCritical("Erreur Transfert ATM", "Le rattachement d'une cotisation ATM associée à la cotisation n°{0} pour le transfert ATM ne peut se faire car cette cotisation a déjà un transfert associé.", IdComplementCotisation)
                Return False
            End If

            ' Without a transfer cotisation type the attachment cannot be made, so the method
            ' returns False.
            Dim tyCotAtm As TypeCotisation = TypeCotisation.GetTypeCotisation(TypeCotisation.CodeTypeCotisationTransfertAtm)
            If tyCotAtm Is Nothing Then
                ' Lancer une exception et/ou un MessageBox
                UserMessage.MessageCritical("Erreur Transfert ATM", "La rattachement d'une cotisation ATM associée à la cotisation n°{0} pour le transfert ATM ne peut se faire car le type de cotisation parent n'a pas d'équivalent transféré à l'ATM.", IdComplementCotisation)
                Return False
            End If

            Dim workerIs As Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance
            'Modification du record correspondant du FAC_COMPL_COTISATION Voiture pour le mettre au format du FAC_COTISATION de la CT
            Dim factAtm As Facture = cotAtm.Facture

            ' A null CodeOrganisme is stored as an empty string, because the parameter cannot take
            ' Nothing.
            If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET CdOrganisme='ATMRU', TypeFacture='F', CdOrganismePrest=@CdOrganismePrest, CdTypeCotisation={1}, DtValeur='{2}' WHERE IdComplCotisation={0};".ToFormatInvariant(cotAtm.IdComplementCotisation, tyCotAtm.IdTypeCotisation, DateValeur), New SqlParameter("@CdOrganismePrest", If(CodeOrganisme, String.Empty))).Success Then Return False

            'Modification du record correspondant du FAC_FACTURE Voiture pour le mettre au format de la CT
            Dim numOrdre As Object = workerIs.ExecuteScalar(CommandType.Text, "SELECT Max(NumOrdre) FROM dbo.FAC_FACTURE WHERE CdOrganisme='ATMRU' AND Annee=@Annee", New SqlParameter("@Annee", If(cotAtm.Campagne.Notation2Chiffres, String.Empty)))
            ' The order number is one more than the highest NumOrdre already issued for ATMRU in
            ' the campaign year. MAX over no rows gives DBNull, which counts as 0, so the first
            ' invoice of a year gets 1. For example, a highest value of 41 gives 42.
            If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_FACTURE SET CdOrganisme='ATMRU', TypeFacture='F', NumOrdre={1}, DtValeur='{2}', CdPrestation={3} WHERE IdFacture={0};".ToFormatInvariant(factAtm.IdFacture, CInt(If(IsDBNull(numOrdre), 0, numOrdre)) + 1, DateValeur, tyCotAtm.CodePrestation)).Success Then Return False
            ' The cotisation is reloaded so that cotAtm.Facture reflects the rows updated above.
            ' factAtm is fetched again from it afterwards.
            If Not cotAtm.Reload Then Return False

            ' Correction de la DateCreation de la facture de la CT transférée à l'ATM et recalcul de la facturation.
            factAtm = cotAtm.Facture
            'Suppression du paiement CAP et de l'incitation à la semence bovine, ovine ou caprine et de la CVO pour ne pas payer les cotisations CAP et SPB
            If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET CdComplCotisTrfAtm={0} WHERE IdComplCotisation={1};".ToFormatInvariant(cotAtm.IdComplementCotisation, IdComplementCotisation)).Success Then Return False
            ' All CVO flags on this cotisation are cleared so the levy stays only on the attached
            ' ATM cotisation.
            If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET AvecCvoBovins=0, AvecForfaitCvoBovins=0, AvecCvoOvinsCaprins=0, AvecForfaitCvoOC=0, AvecNewForfaitCvoOC=0, AvecCvoOvins=0, AvecCvoCaprins=0, AvecCvoVolaille=0 WHERE IdComplCotisation={1};".ToFormatInvariant(IdComplementCotisation, IdComplementCotisation)).Success Then Return False

            Dim fact As Facture = Me.Facture

            Dim bord As BordereauTransDetteAtm = Me.BordereauTransDetteAtm
            If bord IsNot Nothing Then
                If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_COMPL_COTISATION SET DtCreation='{0}' WHERE IdComplCotisation={1};".ToFormatInvariant(bord.DateCreation, cotAtm.IdComplementCotisation)).Success Then Return False
                ' The creation, billing and payment-limit dates are all set to the bordereau date.
                ' This path does not call MettreFacturation.
                If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_FACTURE SET DtCreation='{1}', DtMiseEnFact='{1}', DtLimitePaiement='{1}' WHERE IdFacture={0};".ToFormatInvariant(factAtm.IdFacture, bord.DateCreation)).Success Then Return False
                If Not factAtm.Reload() Then Return False
            End If

            ' Suppression des paiements sur les titres sur la version CT Voiture, car si créé depuis le module CaisseTransfert, les paiements sont déjà créés.
            Dim hasPaiementsSupprimes As Boolean = False
            For Each p As Paiement In fact.Paiements
                ' And binds tighter than Or here. A "Z" payment is always deleted, and a "T"
                ' payment is deleted only when the invoice's TypeFacture is "P".
                If p.CodeTypePaiement = "Z" Or fact.TypeFacture = "P" And p.CodeTypePaiement = "T" Then
                    If Not workerIs.ExecuteNonQuery(CommandType.Text, "DELETE FROM dbo.FAC_PAIEMENT WHERE IdPaiement={0};".ToFormatInvariant(p.IdPaiement)).Success Then Return False
                    hasPaiementsSupprimes = True
                End If
            Next

            If hasPaiementsSupprimes Then
                ' Suppression de l'historique des échanges muse car comme les paiements on été ajoutés puis changés, les données de la base ne correspondent plus aux données en mémoire et donc elles ont changés... 
                If Not workerIs.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_MUSE_TITRE SET IndicateurSynchroMuse=0 WHERE IdMuseTitre={0};".ToFormatInvariant(fact.CodeTitreMuse)).Success Then Return False

                ' On supprime le numéro d'ordre et la cotisation de transfert ATM pour qu'ils soient réinitialisés.
                CodeCotisationTransfertAtm = -1

                ' The cancellation state is saved because the regeneration below runs with
                ' FactureAnnule set to False. It is restored afterwards, and a second regeneration
                ' keeps a cancelled invoice cancelled.
                Dim hasFactureAnnule As Boolean = FactureAnnule
                Dim userAnnulation As String = FactureUserAnnulation
                Dim dateAnnulation As Date = FactureDateAnnulation
                Dim motifAnnulation As String = FactureMotifAnnulation

                ' The regeneration must run on an invoice that is not cancelled.
                FactureAnnule = False
                'Recalcul des numéros d'ordre pour tenir compte de la cotisation n'obtenant plus de paiement CAP et donc plus de N° d'ordre)
                If Not InternalRegenererFacture(True, False) Then Return False

                If hasFactureAnnule Then
                    FactureAnnule = hasFactureAnnule
                    FactureDateAnnulation = dateAnnulation
                    FactureUserAnnulation = userAnnulation
                    FactureMotifAnnulation = motifAnnulation
                    If Not RegenererFacture() Then Return False
                End If
            End If

            'Modifier les totaux des factures
            If Not fact.Reload Then Return False
            fact.RecalculTotaux()
            If Not fact.SaveToDatabase Then Return False
            If Not factAtm.SaveToDatabase Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Initialisation des Ube en fonction de l'année.
        ''' </summary>
        ''' <remarks>
        ''' Les variables utilisées dans cette méthode doivent être initialisée avant l'utilisation de cette méthode.
        ''' </remarks>
        Private Sub InitUbe()

            ' The coefficients depend on the campaign year, so it must be set first.
            If Campagne Is Nothing Then Throw New InvalidOperationException("La campagne n'est pas initialisée. Détermination des valeurs d'UBE impossible.")

            ' Years after 2024, and years before 2009, take the Case Else values. For example,
            ' 2025 gives 0.57 per breeding ewe, and 2020 gives 0.51.
            Select Case Campagne.AnneeNumber
                Case 2009 To 2013
                    _ValeurUbeVache = 1D
                    _ValeurUbeAutreBovin = 0.25D
                    _ValeurUbeOvinRepro = 0.28D
                    _ValeurUbeOvinEngrais = 0.03D
                    _ValeurUbeCaprinRepro = 0.28D
                    _ValeurUbeCaprinEngrais = 0.03D

                Case 2014 To 2015
                    _ValeurUbeVache = 1D
                    _ValeurUbeAutreBovin = 0.25D
                    _ValeurUbeOvinRepro = 0.28D
                    _ValeurUbeOvinEngrais = 0.03D
                    _ValeurUbeCaprinRepro = 0.16D
                    _ValeurUbeCaprinEngrais = 0.02D

                Case 2016 To 2024
                    _ValeurUbeVache = 1.17D
                    _ValeurUbeAutreBovin = 0.3D
                    _ValeurUbeOvinRepro = 0.51D
                    _ValeurUbeOvinEngrais = 0.06D
                    _ValeurUbeCaprinRepro = 1.74D
                    _ValeurUbeCaprinEngrais = 0.02D

                Case Else
                    _ValeurUbeVache = 1.17D
                    _ValeurUbeAutreBovin = 0.3D
                    _ValeurUbeOvinRepro = 0.57D
                    _ValeurUbeOvinEngrais = 0.07D
                    _ValeurUbeCaprinRepro = 1.74D
                    _ValeurUbeCaprinEngrais = 0.02D
            End Select

        End Sub

#End Region

        ''' <summary>
        ''' A change in the poultry detail list recalculates the totals. During a sync update it
        ''' notifies without changing the data state.
        ''' </summary>
        Private Sub HandleSubCollectionsListChanged(sender As System.Object, e As System.ComponentModel.ListChangedEventArgs)
            Dim processingMajSync As Boolean = GetElementIsProcessingMajSync(e)

            ' Only the poultry detail collection is handled. Other senders are ignored.
            If sender Is Me._DetailVolailles Then
                RecalculTotaux()
                If processingMajSync Then
                    MyBase.OnPropertyChangedWithKeepDatastate("DetailVolailles")
                Else
                    MyBase.OnPropertyChanged("DetailVolailles")
                End If
            End If
        End Sub

        Private Shared Function ReadData(idCotis As Integer) As DataRow
            Return Data.NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPL_COTISATION", New SqlParameter("@IdComplCotisation", idCotis))
        End Function

        Public Overloads Shared Function Load(idCotis As Integer) As Cotisation
            ' An id of zero or less returns Nothing without querying the database.
            If idCotis <= 0 Then Return Nothing
            Dim dr As DataRow = ReadData(idCotis)
            ' If no row is found, the method returns Nothing.
            Return If(dr Is Nothing, Nothing, New Cotisation(dr, 1))
        End Function

        Public Overloads Shared Function Load(numTiers As Lordaren.InterServices.Objets.IdentifiantTiers, tyCot As TypeCotisation) As Cotisation
            ' A missing tiers or cotisation type returns Nothing without querying the database.
            If numTiers Is Nothing Then Return Nothing
            If tyCot Is Nothing Then Return Nothing
            Dim dr As DataRow = Data.NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPL_COTISATION_TiersTyCot",
                                                                                  New SqlParameter("@NumeroTiers", numTiers.Numero),
                                                                                  New SqlParameter("@CdTypeCotisation", tyCot.IdTypeCotisation))
            Return If(dr Is Nothing, Nothing, New Cotisation(dr, 1))
        End Function

        ''' <summary>
        ''' Rang 0 throws. Rang 1 gives 30 days, rang 2 gives 21, and every rang from 3 to 255 gives
        ''' 14.
        ''' </summary>
        Public Shared Function DonneDelaiPaiementRappel(rang As Byte) As Integer
            Select Case rang
                Case 0
                    Throw New InvalidOperationException("La recherche du nombre de jour pour paiement suite à un rappel n'est valide que dans le cas d'un rappel (rang >=1).")
                Case 1
                    Return 30
                Case 2
                    Return 21
                Case Else
                    Return 14
            End Select
        End Function
    End Class
End Namespace
