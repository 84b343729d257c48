' Keeps a cotisation's option flags in step with its article dictionary. CheckBuildArticles builds
' that dictionary once from the TypeCotisation's articles and subscribes to its update event. When
' an article is added, HandleCotisationArticleUpdated passes it to MajCotisationFromArticle. That
' method maps the article's decompte mode code onto one option flag, raises change notifications
' around the update, recalculates and forces the CVO balance to reload. Both
' DeterminerPrelevementAuto overloads hand the cotisation to Facture.MettrePrelevementAuto; the
' interface overload always passes True for saving.
Option Explicit On
Option Infer On
Option Strict On


Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core

Imports Lordaren.Core.Objets

Namespace Objets
Partial Public Class Cotisation
    Inherits BaseLordarenUpdatableDataEntity
    Implements ITiersInformation
    Implements ICopyable(Of Cotisation)
    Implements IFactureEntity
    Implements IElementTransfertDetteAtm
    Implements IScinderCvo

    ''' <summary>
    ''' A Nothing article does nothing at all. Otherwise InitUbe runs first, then the changing
    ''' notification, the flag update, the changed notification, Calculer and the CVO balance
    ''' reload, in that order.
    ''' </summary>
    Private Sub MajCotisationFromArticle(cotisArt As CotisationArticle)
        If cotisArt IsNot Nothing Then
            InitUbe()
            MyBase.OnPropertyChanging("ArticlesTous", "ArticlesFacultatifs")
            ' Each code sets one flag, and several codes can share a flag: LB, LBCL, LBHC and SQ
            ' all drive AvecNombreBovins.
            Select Case cotisArt.CodeModeDecompte
                Case "LB", "LBCL", "LBHC", "SQ"
                    Me.AvecNombreBovins = cotisArt.Selectionne
                Case "LBAS", "FIAS", "SQAS"
                    Me.AvecPartAsda = cotisArt.Selectionne
                Case "LBGD", "FIGD", "SQGD"
                    Me.AvecPartGds = cotisArt.Selectionne
                Case "LBFD", "FIFD", "SQFD"
                    Me.AvecPartFdsea = cotisArt.Selectionne
                Case "LBCS", "FICS", "SQCS"
                    Me.AvecPartCaisseSolidarite = cotisArt.Selectionne
                Case "LBC2", "FIC2", "SQC2"
                    Me.AvecPartCaisseSolidarite2 = cotisArt.Selectionne
                Case "SQGA"
                    Me.AvecPartGdsAsdaRech = cotisArt.Selectionne
                Case "SQCD"
                    ' Unlike the other cases, this one assigns the underscored field directly
                    ' instead of a member without an underscore.
                    Me._AvecPartCaisseCoupDur = cotisArt.Selectionne
                Case "SQFM"
                    Me.AvecPartFmse = cotisArt.Selectionne
                Case "FIED"
                    Me.AvecPartEde = cotisArt.Selectionne
                Case "LBRE", "SQRE"
                    Me.AvecRemiseNotifElectronique = cotisArt.Selectionne
                Case "REMI"
                    Me.AvecRemise = cotisArt.Selectionne
                    ' REMI is the only case that also copies a quantity, taking the article's
                    ' NombreElement into QuantiteRemise.
                    Me.QuantiteRemise = cotisArt.NombreElement
                Case "REBO"
                    Me.AvecRemboursementN98 = cotisArt.Selectionne
                Case "CVOB"
                    ' CVOB ignores the article's selection and always clears AvecForfaitCvoBovins.
                    Me.AvecForfaitCvoBovins = False
                Case "FIBF"
                    ' FIBF also ignores the article's selection and copies AvecCvoBovins.
                    ' Selecting or clearing the article gives the same result.
                    Me.AvecForfaitCvoBovins = Me.AvecCvoBovins
                Case "FIIP"
                    Me.AvecForfaitBovins = cotisArt.Selectionne
                Case "FIOC"
                    Me.AvecForfaitOC = cotisArt.Selectionne
                Case "FIRT"
                    ' FIRT and FIOF need both the article to be selected and AvecCvoOvinsCaprins
                    ' to be True. A selected article with AvecCvoOvinsCaprins False gives False.
                    Me.AvecForfaitCvoOC = (cotisArt.Selectionne And Me.AvecCvoOvinsCaprins)
                Case "FIOF"
                    Me.AvecNewForfaitCvoOC = (cotisArt.Selectionne And Me.AvecCvoOvinsCaprins)
                Case "CVOO", "CIOR", "CIOE"
                    ' The ovine flag is rebuilt from the three sibling entries in ArticlesTous,
                    ' not from cotisArt alone, and a missing key counts as not selected. For
                    ' example, CVOO unselected and CIOR selected gives True. That result is then
                    ' ANDed with AvecCvoOvinsCaprins.
                    Dim bCircuitOvin As Boolean = False
                    If Me.ArticlesTous.ContainsKey("CVOO") AndAlso Me.ArticlesTous("CVOO").Selectionne Then
                        bCircuitOvin = True
                    End If
                    If Me.ArticlesTous.ContainsKey("CIOR") AndAlso Me.ArticlesTous("CIOR").Selectionne Then
                        bCircuitOvin = True
                    End If
                    If Me.ArticlesTous.ContainsKey("CIOE") AndAlso Me.ArticlesTous("CIOE").Selectionne Then
                        bCircuitOvin = True
                    End If
                    Me.AvecCvoOvins = (bCircuitOvin And Me.AvecCvoOvinsCaprins)
                Case "CVOC", "CICR", "CICE"
                    ' The caprine flag is rebuilt the same way from CVOC, CICR and CICE, and it is
                    ' also gated by AvecCvoOvinsCaprins.
                    Dim bCircuitCaprin As Boolean = False
                    If Me.ArticlesTous.ContainsKey("CVOC") AndAlso Me.ArticlesTous("CVOC").Selectionne Then
                        bCircuitCaprin = True
                    End If
                    If Me.ArticlesTous.ContainsKey("CICR") AndAlso Me.ArticlesTous("CICR").Selectionne Then
                        bCircuitCaprin = True
                    End If
                    If Me.ArticlesTous.ContainsKey("CICE") AndAlso Me.ArticlesTous("CICE").Selectionne Then
                        bCircuitCaprin = True
                    End If
                    Me.AvecCvoCaprins = (bCircuitCaprin And Me.AvecCvoOvinsCaprins)
                Case "FIEL"
                    Me.AvecAbonnementNotifElectronique = cotisArt.Selectionne
                Case "FICP"
                    Me.AvecAbonnementCpb = cotisArt.Selectionne
                Case "DOOC"
                    Me.AvecDocumentCirculationOC = cotisArt.Selectionne
                Case "FIEB"
                    Me.AvecForfaitElevageBovin = cotisArt.Selectionne
                Case "FIBG"
                    Me.AvecForfaitElevageBovinGds = cotisArt.Selectionne
                Case "FIOG"
                    Me.AvecForfaitElevageGdsOC = cotisArt.Selectionne
                Case "OCFM"
                    Me.AvecPartFmseOC = cotisArt.Selectionne
                Case "OCGD"
                    Me.AvecPartGdsOC = cotisArt.Selectionne
                Case "FIVO"
                    Me.AvecForfaitElevageVolaille = cotisArt.Selectionne
                Case "CVOV"
                    Me.AvecCvoVolaille = cotisArt.Selectionne
                Case "BNAI"
                    Me.AvecFactBouclesNaissanceBovins = cotisArt.Selectionne
                Case "BN98"
                    Me.AvecFactBouclesN98 = cotisArt.Selectionne
                Case "BN10", "N10H", "N10F"
                    ' Any one of BN10, N10H or N10F selected turns AvecFactBouclesN10 on. Unlike
                    ' the ovine and caprine cases, no other flag gates it.
                    Dim bCircuitFact As Boolean = False
                    If Me.ArticlesTous.ContainsKey("BN10") AndAlso Me.ArticlesTous("BN10").Selectionne Then
                        bCircuitFact = True
                    End If
                    If Me.ArticlesTous.ContainsKey("N10H") AndAlso Me.ArticlesTous("N10H").Selectionne Then
                        bCircuitFact = True
                    End If
                    If Me.ArticlesTous.ContainsKey("N10F") AndAlso Me.ArticlesTous("N10F").Selectionne Then
                        bCircuitFact = True
                    End If
                    Me.AvecFactBouclesN10 = bCircuitFact
                Case "BREB"
                    Me.AvecFactBouclesR2 = cotisArt.Selectionne
                Case "BR2C"
                    Me.AvecFactBouclesR2Conv = cotisArt.Selectionne
                Case "BR2E", "R2EH", "R2EF"
                    ' Any one of BR2E, R2EH or R2EF selected turns AvecFactBouclesR2Elec on, and
                    ' no other flag gates it.
                    Dim bCircuitFact As Boolean = False
                    If Me.ArticlesTous.ContainsKey("BR2E") AndAlso Me.ArticlesTous("BR2E").Selectionne Then
                        bCircuitFact = True
                    End If
                    If Me.ArticlesTous.ContainsKey("R2EH") AndAlso Me.ArticlesTous("R2EH").Selectionne Then
                        bCircuitFact = True
                    End If
                    If Me.ArticlesTous.ContainsKey("R2EF") AndAlso Me.ArticlesTous("R2EF").Selectionne Then
                        bCircuitFact = True
                    End If
                    Me.AvecFactBouclesR2Elec = bCircuitFact
                Case "SQAV"
                    Me.AvecPartAsdaVerte = cotisArt.Selectionne
                Case "SQAJ"
                    Me.AvecPartAsdaJaune = cotisArt.Selectionne
                Case "SQAX"
                    Me.AvecPartAsdaVerteJaune = cotisArt.Selectionne
                Case "CDVO"
                    Me.AvecCaisseCoupDurVolaille = cotisArt.Selectionne
                Case "SMVT"
                    Me.AvecFactMouvements = cotisArt.Selectionne
                Case "VXCP"
                    Me.AvecFactVeauxCPB = cotisArt.Selectionne
                Case Else
                    ' An unhandled code throws after the changing notification but before the
                    ' changed notification, Calculer and the CVO reload. A new decompte mode
                    ' therefore needs its own case here.
                    Throw New InvalidOperationException("Le mode de décompte '{0}' n'est pas géré dans la procédure MajCotisationFromArticle(<args>).".ToFormatInvariant(cotisArt.CodeModeDecompte))
            End Select
            MyBase.OnPropertyChanged("ArticlesTous", "ArticlesFacultatifs")

            ' Calculer runs only after the flag has been set, so the totals reflect the new
            ' selection.
            Calculer()

            ' The loaded marker is cleared before the reload call, so the CVO balance is fetched
            ' again instead of being kept from an earlier load.
            _Loaded_BilanCvo = False
            LoadRelatedBilanCvo(True)
        End If
    End Sub

    ''' <summary>
    ''' The dictionary is built only while it is Nothing. If TypeCotisation or its Articles is
    ''' Nothing, it stays Nothing and a later call tries again.
    ''' </summary>
    Private Sub CheckBuildArticles()
        If _DicArticlesTous Is Nothing Then
            Dim cotisType = TypeCotisation
            If (cotisType IsNot Nothing) AndAlso (cotisType.Articles IsNot Nothing) Then
                _DicArticlesTous = New CotisationArticleDictionary
                For Each cotisArt In cotisType.Articles
#Disable Warning BC42016 ' Conversion implicite de "Lordaren.Core.Objets.TypeCotisationArticle" en "Lordaren.Facturation.Objets.TypeCotisationArticle".
                    ' Only CVOV articles are built with DetailVolailles. Every other code takes
                    ' the type article's fixed quantity and tariff.
                    Select Case cotisArt.CodeModeDecompte
                        Case "CVOV"
                            ' Every article is created with False as its fourth argument, and its
                            ' Facultatif value is copied from the type article.
                            Dim tmpArt As New CotisationArticle(_TypeFacture, _DtValeur, cotisArt.CodeModeDecompte, False, cotisArt.Facultatif, Me.DetailVolailles)
                            _DicArticlesTous.Add(cotisArt.CodeModeDecompte, tmpArt)
                        Case Else
                            Dim tmpArt As New CotisationArticle(_TypeFacture,
                                                                _DtValeur,
                                                                cotisArt.CodeModeDecompte,
                                                                False,
                                                                cotisArt.Facultatif,
                                                                cotisArt.QuantiteFixe,
                                                                cotisArt.TarifArticle)
                            _DicArticlesTous.Add(cotisArt.CodeModeDecompte, tmpArt)
                    End Select
#Enable Warning BC42016 ' Conversion implicite de "Lordaren.Core.Objets.TypeCotisationArticle" en "Lordaren.Facturation.Objets.TypeCotisationArticle".
                Next
                ' The handler is attached only after every Add above, so building the dictionary
                ' never reaches MajCotisationFromArticle.
                AddHandler _DicArticlesTous.CotisationArticleUpdated, AddressOf HandleCotisationArticleUpdated
            End If
        End If
    End Sub

    Private Sub HandleCotisationArticleUpdated(sender As Object, e As CotisationArticleUpdatedEventArgs)
        ' Only Ajout actions update the cotisation, and every other action on an article is
        ' ignored here.
        If e.Action = ActionRealiseSurObjet.Ajout Then
            MajCotisationFromArticle(e.CurrentCotisationArticle)
        End If
    End Sub

    Public Function DeterminerPrelevementAuto() As Boolean Implements IFactureEntity.DeterminerPrelevementAuto
        ' The interface version always asks MettrePrelevementAuto to save.
        Return Facture.MettrePrelevementAuto(Me, True)
    End Function

    Public Function DeterminerPrelevementAuto(bSave As Boolean) As Boolean
        ' This overload lets the caller choose whether MettrePrelevementAuto saves the result.
        Return Facture.MettrePrelevementAuto(Me, bSave)
    End Function

End Class
End Namespace
