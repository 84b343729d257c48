' Rebuilds the cotisation's article lines from the cotisation's own fields. Each article in the
' full dictionary gets a discount rate, a selected flag and, for most counting modes, a quantity,
' all chosen by its counting mode code. While it runs, the method blocks re-entry and detaches the
' article-updated handler, so that writing to articles does not feed changes back into the
' cotisation. Afterwards it rebuilds the optional-articles dictionary from detached copies, raises
' change notifications around the whole operation, recalculates, and reloads the related CVO
' balance. Several tag cases also switch off the cotisation's own billing flag when the matching
' count is zero.
Option Strict On
Option Explicit On
Option Infer Off

Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Objets.Produits
Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core

Namespace Objets
    Partial Public Class Cotisation
        Inherits BaseLordarenUpdatableDataEntity
        Implements ITiersInformation, ICopyable(Of Cotisation), IFactureEntity, IElementTransfertDetteAtm, IScinderCvo

        ''' <summary>
        ''' Mettre � jour les articles depuis les valeurs de la cotisation.
        ''' </summary>
        ''' <param name="filtreDecompte">Liste des modes de decompte � mettre a jour (par defaut, n'importe quel mode de decompte)</param>
        Private Sub MajArticleFromCotisation(ParamArray filtreDecompte As String())
            ' Initialisations
            InitUbe()
            ' Nothing happens while updates are locked or one is already running. The in-progress
            ' flag set below is what stops any nested call, made while the loop is running, from
            ' starting a second pass.
            If _Lock_MajArticles OrElse _MajArticlesEnCours Then Return
            ' Verifier que les articles sont "construit"/initialis�s
            CheckBuildArticles()
            ' If CheckBuildArticles leaves the dictionary unset, the method exits with no
            ' notification, no recalculation and no balance reload.
            If _DicArticlesTous Is Nothing Then Return

            ' The flag is set before OnPropertyChanging so that listeners reacting to that
            ' notification cannot start another update. It is cleared only after the loop and the
            ' rebuild of the optional list.
            _MajArticlesEnCours = True
            ' Notifier que la liste existante pourrait disparaitre/etre remplacee
            OnPropertyChanging("ArticlesTous", "ArticlesFacultatifs")
            ' Ne pas declencher de mise a jour de la cotisation lors des mises a jours d'articles (on declenche un calcule plus bas directement)
            RemoveHandler _DicArticlesTous.CotisationArticleUpdated, AddressOf HandleCotisationArticleUpdated
            ' Mettre a jour les articles depuis les valeurs de la cotisation
            ' et filtrer sur le mode de decompte si specifi�
            For Each artTous As CotisationArticle In _DicArticlesTous.Values
                ' With no arguments the filter is empty and every article is processed. Otherwise,
                ' articles whose mode is not listed keep their current values. For example, a call
                ' with "CVOV" touches only the poultry CVO article. The optional list and the
                ' recalculation below still cover all articles.
                If filtreDecompte.Length <> 0 And Not filtreDecompte.Contains(artTous.CodeModeDecompte) Then Continue For
                ' A discount is applied only to articles whose tariff is discountable, and only
                ' when the invoice type is "P". The rate then comes from the Prestation's
                ' auto-debit discount; in every other case it is reset to 0.
                artTous.TauxRemise = If(artTous.TarifArticleRemisable And Me.TypeFacture = "P",
                                    Me.Prestation.TauxRemisePrelAuto, 0)
                ' Each case derives the selection from the matching cotisation flag and, for
                ' per-unit modes, also sets the quantity. Any code without a case reaches Case
                ' Else and throws, so a new counting mode needs its own case here.
                Select Case artTous.CodeModeDecompte
                    Case "LB", "SQ"
                        ' Per-head bovine articles take the bovine count as quantity; their
                        ' selection follows whether bovines are counted at all.
                        artTous.NombreElement = Me._NbBovins
                        artTous.Selectionne = Me._AvecNbBovins
                    Case "LBCL"
                        ' ne facturer article NbVeauxCpl que si l'exploitation est de type CPL
                        artTous.NombreElement = Me._NbBovins
                        ' The category test is an ordinal prefix match on "CPL", and LBHC uses its
                        ' negation. So when _AvecNbBovins is true, exactly one of LBCL and LBHC is
                        ' selected.
                        artTous.Selectionne = Me._Categorie.StartsWith("CPL", StringComparison.Ordinal) And Me._AvecNbBovins
                    Case "LBHC"
                        ' ne facturer article NbVeauxNonCpl que si l'exploitation n'est pas de type CPL
                        artTous.NombreElement = Me._NbBovins
                        artTous.Selectionne = Not Me._Categorie.StartsWith("CPL", StringComparison.Ordinal) And Me._AvecNbBovins
                    Case "LBRE", "SQRE"
                        artTous.Selectionne = Me._AvecRemiseNotifElectronique
                        artTous.NombreElement = Me._NbBovins
                    Case "LBAS", "SQAS"
                        artTous.Selectionne = Me._AvecPartASDA
                        artTous.NombreElement = Me._NbBovins
                    Case "LBGD", "SQGD"
                        artTous.Selectionne = Me._AvecPartGDS
                        artTous.NombreElement = Me._NbBovins
                    Case "LBFD", "SQFD"
                        artTous.Selectionne = Me._AvecPartFDSEA
                        artTous.NombreElement = Me._NbBovins
                    Case "LBCS", "SQCS"
                        artTous.Selectionne = Me._AvecPartCaisseSolidarite
                        artTous.NombreElement = Me._NbBovins
                    Case "LBC2", "SQC2"
                        artTous.Selectionne = Me._AvecPartCaisseSolidarite2
                        artTous.NombreElement = Me._NbBovins
                    Case "SQGA"
                        artTous.Selectionne = Me._AvecPartGdsAsdaRech
                        artTous.NombreElement = Me._NbBovins
                    Case "SQCD"
                        artTous.Selectionne = Me._AvecPartCaisseCoupDur
                        artTous.NombreElement = Me._NbBovins
                    Case "SQFM"
                        artTous.Selectionne = Me._AvecPartFMSE
                        artTous.NombreElement = Me._NbBovins
                    ' The flat-fee FI* cases set only the selection; the article's quantity is
                    ' left as it was.
                    Case "FIAS"
                        artTous.Selectionne = Me._AvecPartASDA
                    Case "FIGD"
                        artTous.Selectionne = Me._AvecPartGDS
                    Case "FIFD"
                        artTous.Selectionne = Me._AvecPartFDSEA
                    Case "FICS"
                        artTous.Selectionne = Me._AvecPartCaisseSolidarite
                    Case "FIC2"
                        artTous.Selectionne = Me._AvecPartCaisseSolidarite2
                    Case "FIED"
                        artTous.Selectionne = Me._AvecPartEDE
                    Case "FIIP"
                        artTous.Selectionne = Me._AvecForfaitBovins
                    Case "REMI"
                        artTous.Selectionne = Me._AvecRemise
                        artTous.NombreElement = Me._QuantiteRemise
                    Case "REBO"
                        artTous.Selectionne = Me._AvecRemboursementN98
                        artTous.NombreElement = Me.NombreRemboursementN98
                    Case "CVOB"
                        ' The per-UBE bovine CVO article needs SansForfaitCvoBovins, while the
                        ' flat-rate FIBF article needs AvecForfaitCvoBovins; both also require
                        ' _AvecCvoBovins.
                        artTous.Selectionne = Me._AvecCvoBovins And Me.SansForfaitCvoBovins
                        artTous.NombreElement = Me.UbeTotalBovins
                    Case "FIBF"
                        artTous.Selectionne = Me._AvecCvoBovins And Me.AvecForfaitCvoBovins
                    Case "FIOC"
                        artTous.Selectionne = Me._AvecForfaitOC
                    Case "FIOF"
                        ' FIOF is selected only when the overall sheep/goat CVO flag is on but
                        ' neither the sheep flag nor the goat flag is on.
                        artTous.Selectionne = Me._AvecCvoOvinsCaprins And
                            Not (Me._AvecCvoOvins Or Me._AvecCvoCaprins)
                    Case "FIRT"
                        artTous.Selectionne = Me._AvecCvoOvinsCaprins And Me._AvecForfaitCvoOC
                    Case "CVOO"
                        ' For campaigns up to 2014, the per-head sheep CVO depends only on the
                        ' flags. For later campaigns, the simulated per-head HT amount must also
                        ' exceed the flat-rate HT amount: a simulation of 120 against a flat rate
                        ' of 100 selects the article, while 100 against 100 does not. The CIOR and
                        ' CIOE detail lines apply the later rule whatever the campaign.
                        artTous.Selectionne = If(Me.Campagne <= 2014,
                                                 Me._AvecCvoOvinsCaprins And Me._AvecCvoOvins,
                                                 Me._AvecCvoOvinsCaprins And Me._AvecCvoOvins And Me.SimulationCvoOvinCaprinHT > Me.MontantCvoForfaitHT)
                        artTous.NombreElement = Me.UbeTotalOvins
                    Case "CIOR"
                        artTous.Selectionne = Me._AvecCvoOvinsCaprins And Me._AvecCvoOvins And Me.SimulationCvoOvinCaprinHT > Me.MontantCvoForfaitHT
                        artTous.NombreElement = Me.UbeOvinsReproducteurs
                    Case "CIOE"
                        artTous.Selectionne = Me._AvecCvoOvinsCaprins And Me._AvecCvoOvins And Me.SimulationCvoOvinCaprinHT > Me.MontantCvoForfaitHT
                        artTous.NombreElement = Me.UbeOvinsEngraissement
                    Case "CVOC"
                        ' Mirrors the CVOO case for goats: the campaign test, then the goat flag
                        ' in place of the sheep flag. CICR and CICE likewise always apply the
                        ' amount comparison.
                        artTous.Selectionne = If(Me.Campagne <= 2014,
                                                 Me._AvecCvoOvinsCaprins And Me._AvecCvoCaprins,
                                                 Me._AvecCvoOvinsCaprins And Me._AvecCvoCaprins And Me.SimulationCvoOvinCaprinHT > Me.MontantCvoForfaitHT)
                        artTous.NombreElement = Me.UbeTotalCaprins
                    Case "CICR"
                        artTous.Selectionne = Me._AvecCvoOvinsCaprins And Me._AvecCvoCaprins And Me.SimulationCvoOvinCaprinHT > Me.MontantCvoForfaitHT
                        artTous.NombreElement = Me.UbeCaprinsReproducteurs
                    Case "CICE"
                        artTous.Selectionne = Me._AvecCvoOvinsCaprins And Me._AvecCvoCaprins And Me.SimulationCvoOvinCaprinHT > Me.MontantCvoForfaitHT
                        artTous.NombreElement = Me.UbeCaprinsEngraissement
                    Case "FIEL"
                        artTous.Selectionne = Me._AvecAboNotifElec
                    Case "FICP"
                        artTous.Selectionne = Me._AvecAboCPB
                    Case "DOOC"
                        artTous.Selectionne = Me._AvecDocCircOC
                        artTous.NombreElement = NombreDocumentCirculationOC
                    Case "FIEB"
                        artTous.Selectionne = Me._AvecForfaitElevageBovin
                    Case "FIBG"
                        artTous.Selectionne = Me._AvecForfaitElevageBovinGDS
                    Case "FIOG"
                        artTous.Selectionne = Me._AvecForfaitElevageOcGds
                    Case "OCFM"
                        ' OCFM and OCGD require at least one breeding animal. With
                        ' TotalReproducteurs at 0, the article is deselected even if the part flag
                        ' is on.
                        artTous.Selectionne = Me._AvecPartFmseOC And Me.TotalReproducteurs > 0
                        artTous.NombreElement = Me.TotalReproducteurs
                    Case "OCGD"
                        artTous.Selectionne = Me._AvecPartGdsOC And Me.TotalReproducteurs > 0
                        artTous.NombreElement = Me.TotalReproducteurs
                    Case "FIVO"
                        artTous.Selectionne = Me._AvecForfaitElevageVolaille
                    Case "CVOV"
                        ' CVOV does not set Selectionne here. Its sub-articles are refreshed from
                        ' DetailVolailles, and then the cotisation is updated from this article,
                        ' the reverse direction of every other case. The call is explicit because
                        ' the article-updated handler is detached at this point.
                        artTous.MajSousArticle(Me.DetailVolailles)
                        Me.MajCotisationFromArticle(artTous)
                    Case "BNAI"
                        ' ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesNaissanceBovins = 0 Then Me._AvecFactBouclesNaisBov = False
                        artTous.Selectionne = Me._AvecFactBouclesNaisBov
                        artTous.NombreElement = NombreBouclesNaissanceBovins

                    Case "BN98"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesN98 = 0 Then
                            Me._AvecFactBouclesN98 = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesN98
                        artTous.NombreElement = NombreBouclesN98

                    Case "BN10"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesN10 = 0 Then
                            Me._AvecFactBouclesN10 = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesN10
                        artTous.NombreElement = NombreBouclesN10
                    ' N10H and N10F share the BN10 flag and test the total N10 count for zero, but
                    ' their quantities come from the HDX and FDX counts. With a non-zero total, a
                    ' sub-count of 0 still leaves its article selected, with quantity 0.
                    Case "N10H"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesN10 = 0 Then
                            Me._AvecFactBouclesN10 = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesN10
                        artTous.NombreElement = NombreBouclesN10Hdx
                    Case "N10F"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesN10 = 0 Then
                            Me._AvecFactBouclesN10 = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesN10
                        artTous.NombreElement = NombreBouclesN10Fdx

                    Case "BREB"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesR2 = 0 Then
                            Me._AvecFactBouclesR2 = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesR2
                        artTous.NombreElement = NombreBouclesR2

                    Case "BR2C"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesR2Conv = 0 Then
                            Me._AvecFactBouclesR2Conv = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesR2Conv
                        artTous.NombreElement = NombreBouclesR2Conv

                    Case "BR2E"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesR2Elec = 0 Then
                            Me._AvecFactBouclesR2Elec = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesR2Elec
                        artTous.NombreElement = NombreBouclesR2Elec
                    ' The same pattern applies to the electronic R2 tags. R2EH and R2EF share the
                    ' BR2E flag and its zero test on NombreBouclesR2Elec, while taking the HDX and
                    ' FDX counts as quantities.
                    Case "R2EH"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesR2Elec = 0 Then
                            Me._AvecFactBouclesR2Elec = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesR2Elec
                        artTous.NombreElement = NombreBouclesR2Hdx
                    Case "R2EF"
                        'ParamArticle d'apres les variables de la cotisation
                        If NombreBouclesR2Elec = 0 Then
                            Me._AvecFactBouclesR2Elec = False
                        End If
                        artTous.Selectionne = Me._AvecFactBouclesR2Elec
                        artTous.NombreElement = NombreBouclesR2Fdx
                    Case "SQAV"
                        artTous.Selectionne = Me._AvecPartAsdaVerte
                        artTous.NombreElement = Me._NbBovins
                    Case "SQAJ"
                        artTous.Selectionne = Me._AvecPartAsdaJaune
                        artTous.NombreElement = Me._NbBovins
                    Case "SQAX"
                        artTous.Selectionne = Me._AvecPartAsdaVerteJaune
                        artTous.NombreElement = Me._NbBovins
                    Case "CDVO"
                        artTous.Selectionne = Me._AvecCaisseCoupDurVolaille
                        artTous.NombreElement = Me._NbCaisseCoupDurVolaille
                    Case "SMVT"
                        ' ParamArticle d'apres les variables de la cotisation ?
                        If Me._NbMvtPapier = 0 Then Me._AvecFactMouvements = False
                        artTous.Selectionne = Me._AvecFactMouvements
                        artTous.NombreElement = Me._NbMvtPapier
                    Case "VXCP"
                        ' ParamArticle d'apres les variables de la cotisation ?
                        If Me._NbVeauxCpb = 0 Then Me._AvecFactVeauxCpb = False
                        artTous.Selectionne = Me._AvecFactVeauxCpb
                        ' CInt rounds a fractional value to the nearest integer, using banker's
                        ' rounding on .5. So 2.5 becomes 2 and 3.5 becomes 4.
                        artTous.NombreElement = CInt(Me._NbVeauxCpb)
                    Case Else
                        ' Throwing stops the loop partway through: articles processed earlier keep
                        ' their new values, and the steps after the loop do not run.
                        Throw New InvalidOperationException("Le mode de d�compte '{0}' n'est pas g�r� dans la proc�dure MajArticleFromCotisation(<args>).".ToFormatInvariant(artTous.CodeModeDecompte))

                End Select
            Next

            ' Repositionner le handler de notification de mise � jour d'article
            AddHandler _DicArticlesTous.CotisationArticleUpdated, AddressOf HandleCotisationArticleUpdated
            ' Reinitialiser la liste Facultatifs
            _DicArticlesFacultatifs = New CotisationArticleDictionary

            ' The optional list is rebuilt from scratch over all articles, whatever the filter.
            ' Selections made in the previous optional list are discarded, and each copy starts
            ' out selected.
            For Each kvpArt As KeyValuePair(Of String, CotisationArticle) In _DicArticlesTous
                If kvpArt.Value.Facultatif Then
                    ' Creer une copie de l'article pour qu'il soit deconnecte de la liste "Tous"
                    ' Sinon, le fait d'etre dans les 2 listes pose un probleme d'instance (memme objet) sur les selections
                    Dim artF As CotisationArticle = kvpArt.Value.Copy
                    ' Selectionne par defaut
                    artF.Selectionne = True
                    ' Ajout dans la liste
                    _DicArticlesFacultatifs.Add(kvpArt.Key, artF)
                End If
            Next

            ' The flag is cleared before OnPropertyChanged and Calculer, so handlers and the
            ' recalculation can trigger a fresh update normally.
            _MajArticlesEnCours = False
            ' Notifier que la liste a pu changer
            OnPropertyChanged("ArticlesTous", "ArticlesFacultatifs")

            ' Lancer le recalcul
            Calculer()

            ' Mettre a jour le bilan
            _Loaded_BilanCvo = False
            ' Clearing the loaded flag first makes LoadRelatedBilanCvo treat the balance as not
            ' yet loaded, so it reflects the amounts just recalculated.
            LoadRelatedBilanCvo(True)
        End Sub

    End Class
End Namespace
