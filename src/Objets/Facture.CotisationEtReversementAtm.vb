' Keeps an invoice in step with a Cotisation, with an ATM reversal bordereau, with a MUSE title
' and with its edition history. LoadFactureFromCotisation copies header, address and cancellation
' data from the cotisation. Before a title exists it reconciles the article lines by tariff code.
' Once a title exists it instead reconciles CVO diminutions and their offsetting payments. Every
' change to Articles, Paiements or Diminutions goes through HandleSubCollectionsListChanged, which
' recalculates totals unless a save is running. Notifications from _stats are relayed as this
' entity's own, and its save requests are answered by saving only the statistics.
Imports System.ComponentModel
Imports Lordaren.Core
Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Editions
Imports Lordaren.InterServices.Objets
Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Objets.EnumsTypes

Namespace Objets
Partial Public Class Facture
    Inherits BaseLordarenUpdatableDataEntity

#Region "PROPRIETES INTRINSEQUES - INTERFACE ITiersInformation"

#End Region

#Region "PROPRIETES ISSUES DES ENTITES LIEES"
#End Region

#Region "PROPRIETES CALCULEES"

#Region "COLLECTION ARTICLES"

#End Region

#Region "COLLECTION DIMINUTION"

#End Region

#Region "COLLECTION DE PAIEMENTS"

#End Region

#End Region

#Region "PROPRIETES DE REGROUPEMENT"

    ''' <summary>
    ''' Receives ListChanged from the three child lists. Totals are not recalculated while
    ''' IsDataSaving is set. When the event is flagged as part of a sync update, the keep-datastate
    ''' notification variant is used instead of the plain one.
    ''' </summary>
    Private Sub HandleSubCollectionsListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        Dim isUpdatingData = UpdatableDataEntity.GetElementIsProcessingMajSync(e)
        If sender Is _Articles Then
            If Not IsDataSaving Then
                ' Clearing both the loaded flag and the cached value means the VAT groups are not
                ' reused from before the article change.
                _Loaded_GroupesTva = False
                _GroupesTva = Nothing
                RecalculTotaux()
            End If
            If isUpdatingData Then
                OnPropertyChangedWithKeepDatastate(NameOf(Articles))
            Else
                OnPropertyChanged(NameOf(Articles))
            End If

        End If

        If sender Is _Paiements OrElse sender Is _Diminutions Then
            ' The notification is raised under the name of the list that actually changed.
            Dim nomListe = If(sender Is _Paiements, NameOf(Paiements), NameOf(Diminutions))

            If Not IsDataSaving Then
                RecalculTotaux()
            End If

            If isUpdatingData Then
                OnPropertyChangedWithKeepDatastate(nomListe)
            Else
                OnPropertyChanged(nomListe)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Any Return Nothing here yields False because the function returns Boolean. It fails when the
    ''' cotisation or any required link is missing, when its type is "R", or when valid payments
    ''' exist without a title outside special mode.
    ''' </summary>
    Friend Function LoadFactureFromCotisation(ByVal cotis As Cotisation, ByVal bModeSpecial As Boolean) As Boolean
        If cotis Is Nothing Then Return Nothing
        If cotis.Annee Is Nothing Then Return Nothing
        If cotis.Tiers Is Nothing Then Return Nothing
        If cotis.Organisme Is Nothing Then Return Nothing
        If cotis.TypeCotisation Is Nothing Then Return Nothing
        If cotis.Prestation Is Nothing Then Return Nothing
        If cotis.TypeFacture = "R" Then Return Nothing
        If HasPaiementsValide And Not HasTitre And Not bModeSpecial Then Return Nothing 'une cotisation normale (marqu�e comme facturable et non facturable)

        ' Header fields are overwritten only while no title exists, or always in special mode.
        ' Otherwise the invoiced header is left untouched.
        If Not HasTitre Or bModeSpecial Then
            NumeroTiers = cotis.NumeroTiers
            Prestation = cotis.Prestation
            Annee = cotis.Annee
            ' A new invoice takes its address from the tiers, or from the tiers' mailing address
            ' when the cotisation type asks for Courrier. An existing invoice takes the invoice
            ' address stored on the cotisation.
            If DataState = DataState.[New] Then
                With If(cotis.TypeCotisation.TypeAdresseFacturation = CotisTypeAdresseFact.Courrier, cotis.Tiers.AdresseCourrier, cotis.Tiers)
                    Destinataire1 = .Destinataire1
                    Destinataire2 = .Destinataire2
                    ComplementAdresse = .ComplementAdresse
                    AdresseVoie = .AdresseVoie
                    DistributionSpeciale = .DistributionSpeciale
                    CodePostal = .CodePostal
                    Commune = .Commune
                    Pays = .Pays
                End With
                SetDateValeur(cotis.DateValeur)
            Else
                With cotis
                    Destinataire1 = .FactureDestinataire1
                    Destinataire2 = .FactureDestinataire2
                    ComplementAdresse = .FactureComplementAdresse
                    AdresseVoie = .FactureAdresseVoie
                    DistributionSpeciale = .FactureDistributionSpeciale
                    CodePostal = .FactureCodePostal
                    Commune = .FactureCommune
                    Pays = .FacturePays
                End With
            End If
            Organisme = cotis.Organisme
            OrigineCreation = "T"
            TypeFacture = cotis.TypeFacture
            SecteurCL = cotis.SecteurCL
            Observations = cotis.Commentaire
        End If


        ' Cancellation data is copied on every successful call, whatever the title or mode.
        Annule = cotis.FactureAnnule
        DateAnnulation = cotis.FactureDateAnnulation
        UserAnnulation = cotis.FactureUserAnnulation
        MotifAnnulation = cotis.FactureMotifAnnulation

        ' Clearing the loaded flag stops a previously loaded complement from being reused for the
        ' new id.
        _CdComplementCotisation = cotis.IdComplementCotisation
        _Loaded_ComplementCotisation = False

        If Not Annule Then
            If Not HasTitre Then

                ' New lines get -1 as invoice code while the invoice has no id yet; otherwise they
                ' get the current id.
                Dim nId = -1
                If IdFacture <> 0 Then nId = IdFacture
                For Each art In Articles
                    art.Tag = "TODO"
                Next
                For Each artAC In cotis.ArticlesTous.Articles
                    Dim ct = artAC.CodeTarifArticle
                    Dim artCollection = (From art In Articles Where art.CodeTarifArticle = ct Select art)
                    If Not artCollection.Any And artAC.Selectionne And artAC.NombreElement <> 0 Then
                        Dim artIt = New Article With {.CodeFacture = nId, .NombreElement = artAC.NombreElement, .TarifArticle = artAC.TarifArticle, .Observations = artAC.Observations, .TauxRemise = artAC.TauxRemise, .Tag = String.Empty}
                        Articles.Add(artIt)

                    ElseIf artCollection.Count = 1 And artAC.Selectionne And artAC.NombreElement <> 0 Then
                        Dim artIt = artCollection(0)
                        artIt.CodeFacture = nId
                        artIt.NombreElement = artAC.NombreElement
                        artIt.TarifArticle = artAC.TarifArticle
                        artIt.TauxRemise = artAC.TauxRemise
                        artIt.Tag = String.Empty

                    ElseIf artCollection.Count = 1 And Not artAC.Selectionne Then
                        ' The index is looked up by ObjectId because the query result is not a
                        ' position in Articles. Clearing the tag keeps the line out of the sweep
                        ' below.
                        Dim idx = Articles.FindObjectIndexByGuid(artCollection(0).ObjectId)
                        artCollection(0).Tag = String.Empty
                        artCollection(0).Delete()
                        Articles.RemoveAt(idx)
                    End If
                Next

                ' Ids are materialised first so Articles is not changed while the query enumerates
                ' it. Each index is then looked up again because every RemoveAt shifts later
                ' positions.
                Dim l = (From art In Articles Where art.Tag.ToString = "TODO" Select art.ObjectId).ToList
                For i = l.Count - 1 To 0 Step -1
                    Dim objectId = l(i)
                    Dim idx = Articles.FindObjectIndexByGuid(objectId)
                    With Articles(idx)
                        .Tag = String.Empty
                        .Delete()
                    End With
                    Articles.RemoveAt(idx)
                Next

            ElseIf cotis.HasCvoRetiree Then
                Dim dicCvo = cotis.Facture.Articles.BilanCvo.EspeceDictionary
                dicCvo.Remove("Z")   'Z est le code pour r�cup�rer le CVO 2013 et ant�rieur
                For Each diminE In Diminutions
                    OnPropertyChanging(NameOf(Diminutions))
                    If Not String.IsNullOrEmpty(diminE.EspeceCvo) Then
                        diminE.MajDiminution(dicCvo(diminE.EspeceCvo))
                        diminE.Commentaire = "Transfert CVO � l'ATM"
                        dicCvo.Remove(diminE.EspeceCvo)
                        OnPropertyChanged(NameOf(Diminutions))
                    End If


                Next

                For Each kvp In dicCvo
                    OnPropertyChanging(NameOf(Diminutions))

                    Dim diminE = New Diminution
                    diminE.CodeFacture = Me.IdFacture
                    diminE.MajDiminution(kvp.Value)
                    diminE.EspeceCvo = kvp.Key
                    diminE.Commentaire = "Transfert CVO � l'ATM"

                    Diminutions.Add(diminE)
                    OnPropertyChanged(NameOf(Diminutions))

                    OnPropertyChanging(NameOf(Paiements))
                    Dim paimtE = New Paiement
                    paimtE.CodeFacture = Me.IdFacture
                    paimtE.DatePaiement = DateOnlyHelper.Now
                    paimtE.CodeTypePaiement = "Z"
                    paimtE.MontantPaye = kvp.Value.Ttc * (-1)
                    paimtE.EstAutomatique = True
                    paimtE.Origine = "MUSE"
                    Paiements.Add(paimtE)
                    OnPropertyChanged(NameOf(Paiements))
                Next
            Else
                ' With a title but no withdrawn CVO, diminutions carrying a CVO species and
                ' diminution payments are deleted. Unlike the article lines above, they are not
                ' removed from their lists.
                For Each diminE In Diminutions
                    If String.IsNullOrEmpty(diminE.EspeceCvo) Then
                    Else
                        OnPropertyChanging(NameOf(Diminutions))
                        diminE.Delete()
                        OnPropertyChanged(NameOf(Diminutions))
                    End If
                Next

                For Each p In Paiements
                    If p.IsPaiementDiminution Then
                        OnPropertyChanging(NameOf(Paiements))
                        p.Delete()
                        OnPropertyChanged(NameOf(Paiements))
                    End If
                Next
            End If
        End If

        ' Runs on every path that passes the guards, cancelled invoices included.
        RecalculTotaux()

        Return True
    End Function

#Region "GESTION REVERSEMENT ATM"

    ''' <summary>
    ''' Passing a bordereau links the invoice to it, and Nothing clears the link. A link needs a
    ''' DemandeFacturation and no existing bordereau. Without a title, the request year must also
    ''' not be earlier than the QUALIAC start year. On failure a critical message is shown and False
    ''' is returned.
    ''' </summary>
    Private Function MajReversementATM(ByVal bord As BordereauAtm) As Boolean
        Dim msgBase = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(Me.IdFacture)

        'R�cup�re la date de d�marrage de QUALIAC (= faire vers 2012-2013)
        Dim dtQA = Lordaren.InterServices.Objets.RefParamDivers.GetDateParam("DT_QUALIAC_DEMARRAGE")
        If Not dtQA.HasValue Then
            UserMessage.MessageCritical("Erreur de chargement d'un param�tre",
                "Le param�tre 'DT_QUALIAC_DEMARRAGE' n'a pas pu �tre charg� correctement.")
            Return False
        End If

        ' Only the year of the parameter date is compared with the request year.
        Dim dtefQA As Annee = New Annee(dtQA.Value)
        If bord IsNot Nothing Then

            If Me.DemandeFacturation Is Nothing Then
                UserMessage.MessageCritical(msgBase, "Cette facture ne peut �tre revers� car elle n'est pas rattach�e � une demande de facturation.")
                Return False
            ElseIf Not HasTitre And Me.DemandeFacturation.Annee < dtefQA Then
                UserMessage.MessageCritical(msgBase, "Cette facture ne peut �tre revers� car elle n'est pas rattach�e � un titre.")
                Return False
            ElseIf CodeBordereauAtm <> 0 Then
                UserMessage.MessageCritical(msgBase, "Cette facture ne peut �tre revers� car elle appartient d�j� � un autre bordereau de reversement ATM.")
                Return False
            End If

        End If
        If bord Is Nothing Then

            ' Notifications are raised only when the stored code actually changes.
            If Not Object.Equals(_CdBordereauATM, 0) Then
                OnPropertyChanging(NameOf(BordereauAtm), NameOf(CodeBordereauAtm))
                _CdBordereauATM = Nothing
                OnPropertyChanged(NameOf(BordereauAtm), NameOf(CodeBordereauAtm))
            End If

        Else
            If Not Object.Equals(_CdBordereauATM, bord.IdBordereauAtm) Then
                OnPropertyChanging(NameOf(BordereauAtm), NameOf(CodeBordereauAtm))
                _CdBordereauATM = bord.IdBordereauAtm
                OnPropertyChanged(NameOf(BordereauAtm), NameOf(CodeBordereauAtm))
            End If
        End If
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Clearing the loaded flag stops MUSE recette diminutions from being reused for a different
    ''' title. The status is re-determined on every call, even when the title is unchanged.
    ''' </summary>
    Protected Friend Sub SetTitreMuse(cdMuseTitre As Integer)
        If Object.Equals(_CdMuseTitre, cdMuseTitre) = False Then
            OnPropertyChanging(NameOf(CodeTitreMuse))
            _CdMuseTitre = cdMuseTitre
            _Loaded_MuseDiminutionsRecette = False
            OnPropertyChanged(NameOf(CodeTitreMuse))
        End If
        _stats.DetermineStatut(Me)
    End Sub

    ''' <summary>
    ''' With bCheckPaiements, the first payment that plus the adjustment equals the total is raised
    ''' to the total. Example: total 100, adjustment 5, payment 95 becomes 100. Evaluation runs
    ''' whenever bEvaluate is set, even if the adjustment did not change.
    ''' </summary>
    Protected Friend Sub SetAjustementTitreMuse(ajustement As Decimal, bCheckPaiements As Boolean, bEvaluate As Boolean)
        If Not Object.Equals(_stats.AjustementSuiteTitre, ajustement) Then

            OnPropertyChanging(NameOf(AjustementSuiteTitre))
            _stats.AjustementSuiteTitre = ajustement

            If bCheckPaiements Then
                For Each p In Paiements
                    If p.MontantPaye + ajustement = MontantTotal Then
                        p.MontantPaye = MontantTotal
                        Exit For
                    End If
                Next
            End If
            OnPropertyChanged(NameOf(AjustementSuiteTitre))
        End If

        If bEvaluate Then
            _stats.Evaluate(Me)
        End If
    End Sub

    ''' <summary>
    ''' Labels are read from fresh reference dictionary instances; an empty code gives an empty
    ''' label. The keep-datastate notifications are used for both labels.
    ''' </summary>
    Private Sub MajLibelleDivers()
        OnPropertyChanging(NameOf(LibelleTypeFacture))
        If Not String.IsNullOrEmpty(_TypeFacture) Then
            Dim dicTF = DictionarySpecialized.TypeFactureDictionary.NewInstance()
            _LibTypeFacture = dicTF(_TypeFacture).LibRef
        Else
            _LibTypeFacture = String.Empty
        End If
        OnPropertyChangedWithKeepDatastate(NameOf(LibelleTypeFacture))

        OnPropertyChanging(NameOf(LibelleOrigineCreation))
        If Not String.IsNullOrEmpty(_OrigineCreation) Then
            Dim dicOF = DictionarySpecialized.OrigineFactureDictionary.NewInstance()
            _LibOrigineCreation = dicOF(_OrigineCreation).LibRef
        Else
            _LibOrigineCreation = String.Empty
        End If
        OnPropertyChangedWithKeepDatastate(NameOf(LibelleOrigineCreation))
    End Sub

    ''' <summary>
    ''' Guards the ParamArray before delegating, so calling with no model id throws.
    ''' </summary>
    Public Function GetDateFirstEdition(ParamArray idEdit As IdPublipostage()) As Date
        If idEdit Is Nothing OrElse idEdit.Length = 0 Then
            Throw New ArgumentException("Le tableau <idEdit> doit comporter au moins un �l�ment.")
        End If
        Return GetDateEdition(TypeDateFind.First, idEdit)
    End Function

    Public Function GetDateLastEdition(ParamArray idEdit As IdPublipostage()) As Date
        If idEdit Is Nothing OrElse idEdit.Length = 0 Then
            Throw New ArgumentException("Le tableau <idEdit> doit comporter au moins un �l�ment.")
        End If
        Return GetDateEdition(TypeDateFind.Last, idEdit)
    End Function

    ''' <summary>
    ''' Joins the edition views to the requested model codes and orders them by edition date-time.
    ''' First takes the earliest and Last the latest. Example: editions at 10:00 and 12:00 give
    ''' 10:00 for First and 12:00 for Last. With no match, Return Nothing yields the default Date
    ''' value.
    ''' </summary>
    Protected Friend Function GetDateEdition(eTypeDate As TypeDateFind, ParamArray idEdit As IdPublipostage()) As Date

        If idEdit Is Nothing OrElse idEdit.Length = 0 Then
            Throw New ArgumentException("Le tableau <idEdit> doit comporter au moins un �l�ment.")
        End If

        If eTypeDate = TypeDateFind.First Then
            Dim lEdit = From ed In EditViews Join id In idEdit On ed.Modele.CodeModele Equals id Select ed
            Dim lEditOrdered = From ed In lEdit Order By ed.DateHeureEdition
            If Not lEditOrdered.Any Then
                Return Nothing
            End If
            Return lEditOrdered(0).DateHeureEdition
        Else
            Dim lEdit = From ed In EditViews Join id In idEdit On ed.Modele.CodeModele Equals id Select ed
            Dim lEditOrdered = From ed In lEdit Order By ed.DateHeureEdition Descending
            If Not lEditOrdered.Any Then
                Return Nothing
            End If
            Return lEditOrdered(0).DateHeureEdition
        End If
    End Function

    ''' <summary>
    ''' When _stats asks for persistence, the answer is the result of saving only the statistics.
    ''' </summary>
    Private Sub _stats_NeedSaveToDatabase(ByVal sender As Object, ByVal e As Facture.NeedSaveToDatabaseEventArgs) Handles _stats.NeedSaveToDatabase
        e.SaveResult = Me.SaveOnlyStatistiqueToDatabase
    End Sub

    ''' <summary>
    ''' Statistic changes are relayed with the keep-datastate variant.
    ''' </summary>
    Private Sub _stats_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _stats.PropertyChanged
        OnPropertyChangedWithKeepDatastate(e.PropertyName)
    End Sub

    ''' <summary>
    ''' The changing notice uses the variant without a datastate check.
    ''' </summary>
    Private Sub _stats_PropertyChanging(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangingEventArgs) Handles _stats.PropertyChanging
        OnPropertyChangingWithoutDatastateCheck(e.PropertyName)
    End Sub
End Class

End Namespace
