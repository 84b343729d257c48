' Exports a billing lot to the OCTAGRI import format and packs the result into a zip archive in
' the destination folder. The public entry point first checks every article tariff against the
' OCTAGRI product prices, then checks each invoice and its third party. It stops with Nothing at
' the first check that fails, after showing the user one message per problem. When both checks
' pass, it writes a semicolon-separated CSV of article lines, plus optional CVO "ATM" comment
' lines, into a temp folder. It also writes an Excel list and a PDF report of the lot there, zips
' the three files and deletes the temp folder. Errors are reported through UserMessage and
' returned as False or Nothing rather than rethrown to the caller.
Imports GallaTor.Extensions
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Lordaren.Incidents.Objets
Imports Lordaren.InterServices.Objets
Imports Lordaren.Octagri.Objets
Imports Lordaren.Octagri.Process
Imports GallaTor.Objets.References

Namespace Process.Export

    ''' <summary>
    ''' Holds only Shared members and keeps no state between calls. The only state shared inside one
    ''' export is the Tag of TarifArticle and Facture objects, which the methods set and read back.
    ''' </summary>
    Public NotInheritable Class ExportOctagri
        Inherits BaseExportFacture

        ''' <summary>
        ''' Méthode d'export des factures au format attendu par OCTAGRI
        ''' </summary>
        ''' <param name="demFact">Demande de facturation concernée</param>
        ''' <param name="sDestinationPath">Path de l'endroit de sauvegarde du fichier</param>
        Public Shared Function ExporterOctagri(demFact As DemandeFacturation, sDestinationPath As String, ignoredAnomalies As AnomalieTiersSet) As ExportFactureResult

            ' Stays Nothing unless InternalExporterOctagri returns. That method itself returns
            ' Nothing when the CSV could not be written.
            Dim exp As ExportFactureResult

            Try
                ' Because this runs inside the Try, a Nothing demFact ends as a critical message
                ' and a Nothing result instead of an exception for the caller.
                ArgumentNullException.ThrowIfNull(demFact, NameOf(demFact))

                ' The tariff check runs first and short-circuits. When it fails, third parties are
                ' never checked, so the user only sees tariff warnings on that run.
                If Not ValiderProduits(demFact.FacturesLot, demFact.AnneeComptable) Then Return Nothing
                If Not ValiderTiers(demFact.FacturesLot, ignoredAnomalies) Then Return Nothing

                ' The request is passed on as an IExportableFacturation. The callee uses
                ' TypeBaseLot to decide whether to treat it as a DemandeFacturation or a
                ' Bordereau.
                exp = InternalExporterOctagri(demFact, sDestinationPath)
            Catch ex As Exception
                ' Catches everything that escapes the export, such as a missing OCTAGRI prefix
                ' raised while building the order title, or file-system errors. The caller gets
                ' the same Nothing it gets for a failed validation, so the two cases can't be told
                ' apart from the return value.
                UserMessage.MessageCritical("ERREUR !", ex.Message)
                Return Nothing
            End Try
            ' Returns Nothing both when a check fails and when an error occurs.
            Return exp
        End Function

#Region "Validations"

        ''' <summary>
        ''' Returns True only when no tariff used by the lot's articles is inconsistent. Otherwise
        ''' it shows one warning per failing tariff code, then a critical summary, and returns
        ''' False.
        ''' </summary>
        Private Shared Function ValiderProduits(factures As FactureCollection, exercice As Annee) As Boolean

            ' An Annee compared with an integer literal: accounting years before 2014 skip the
            ' tariff check entirely.
            If exercice < 2014 Then
                Return True
            End If

            ' Holds only tariffs that failed, keyed by tariff code. A tariff that passes is never
            ' added, so it is re-checked, including the OCTAGRI lookups, for every article that
            ' uses it. For example, three articles on a valid code load the product three times,
            ' while three articles on a failing code load it once and then skip.
            Dim dicArticlesAValider As New Dictionary(Of Integer, TarifArticle)
            For Each fact In factures
                For Each art In fact.Articles
                    ' Skips codes already recorded as failing, so each bad tariff is reported once
                    ' even when many invoices use it.
                    If dicArticlesAValider.ContainsKey(art.CodeTarifArticle) Then Continue For

                    Dim tarifAVerifier = art.TarifArticle
                    ' A missing tariff is stored with a Nothing value, which the report loop
                    ' prints by key. A tariff without a Reference is stored without setting its
                    ' Tag. A Nothing Tag converts to NonDefini and prints as "Autre anomalie".
                    If tarifAVerifier Is Nothing OrElse tarifAVerifier.Reference Is Nothing Then
                        dicArticlesAValider.Add(art.CodeTarifArticle, art.TarifArticle)
                        Continue For
                    End If

                    If String.IsNullOrWhiteSpace(tarifAVerifier.Reference.CodeExterne) Then
                        tarifAVerifier.Tag = TarifError.NoCodeExterne
                        dicArticlesAValider.Add(tarifAVerifier.IdTarifArticle, tarifAVerifier)
                        Continue For
                    End If

                    ' The OCTAGRI product is found through the tariff's IdentifiantTechnique, not
                    ' through the external code tested just above.
                    Dim produitOctagri = Produit.LoadIdentifiantTechnique(tarifAVerifier.IdentifiantTechnique)
                    If produitOctagri Is Nothing Then
                        tarifAVerifier.Tag = TarifError.OctagriNotFound
                        dicArticlesAValider.Add(tarifAVerifier.IdTarifArticle, tarifAVerifier)
                        Continue For
                    End If

                    ' Takes the OCTAGRI price in force at the invoice's value date, so the same
                    ' tariff can pass on one invoice and fail on another.
                    Dim tarifOctagri = TarifProduit.Load(fact.DateValeur, produitOctagri)
                    If tarifOctagri Is Nothing Then
                        tarifAVerifier.Tag = TarifError.OctagriNotFound
                        dicArticlesAValider.Add(tarifAVerifier.IdTarifArticle, tarifAVerifier)
                        Continue For
                    End If

                    ' Both prices go through Arrondi(2) before the comparison, so differences that
                    ' disappear at two decimals do not count as an anomaly.
                    If (tarifAVerifier.MontantUnitHT.Arrondi(2) <> tarifOctagri.PrixUnitaireHT.Arrondi(2)) Then
                        tarifAVerifier.Tag = TarifError.OctagriDiff
                        dicArticlesAValider.Add(tarifAVerifier.IdTarifArticle, tarifAVerifier)
                        Continue For
                    End If
                Next
            Next

            ' Aucun article "incohérent" ---> export possible
            If dicArticlesAValider.Count = 0 Then Return True

            ' gestion du message utilisateur pour chaque tarif en erreur
            For Each entree In dicArticlesAValider
                ' A Nothing value can only come from an article without a tariff. The key is then
                ' that article's tariff code.
                Dim article = entree.Value
                If article Is Nothing Then
                    UserMessage.MessageWarning(
                        "Incohérence dans un tarif !",
                        "Aucun tarif n'est rattaché à l'article (code tarif '{0}').",
                        entree.Key)
                    Continue For
                End If
                ' Reads back the TarifError that the loop above stored in Tag. NonDefini and any
                ' unknown value produce the same label.
                Dim typeErreur As TarifError = CType(article.Tag, TarifError)  ' casting à partir de la valeur enum numérique
                Dim libelleErreur As String
                Select Case typeErreur
                    Case TarifError.NoCodeExterne
                        libelleErreur = "La référence du tarif ne dispose pas de code externe."
                    Case TarifError.OctagriNotFound
                        libelleErreur = "Pas de correspondance dans la base OCTAGRI."
                    Case TarifError.OctagriDiff
                        libelleErreur = "Tarif différent dans la base OCTAGRI."
                    Case TarifError.NonDefini
                        libelleErreur = "Autre anomalie détectée."
                    Case Else
                        libelleErreur = "Autre anomalie détectée."
                End Select
                ' The doubled braces survive the interpolation as literal {0} and {1}. UserMessage
                ' then fills them with the tariff label and identifier, while the error label is
                ' inserted directly.
                UserMessage.MessageWarning(
                    "Incohérence dans un tarif !",
                    $"Le contrôle du tarif '{{0}}' (code '{{1}}') a généré l'anomalie suivante : {Environment.NewLine}{libelleErreur}",
                    article.Libelle,
                    article.IdentifiantTechnique)
            Next

            ' Shown once, after all the per-tariff warnings. The False result makes the entry
            ' point return Nothing.
            UserMessage.MessageCritical("Export OCTAGRI impossible", "L'export OCTAGRI ne peut se faire correctement car un certain nombre d'incohérences ont été détectées sur les tarifs.")
            Return False
        End Function

        ''' <summary>
        ''' Counts invoices that are invalid or whose third party fails TiersBelterexOctagriChecker.
        ''' The anomalies listed in ignoredAnomalies are passed through to the checker. Each invoice
        ''' adds at most one to the count.
        ''' </summary>
        Private Shared Function ValiderTiers(factures As FactureCollection, ignoredAnomalies As AnomalieTiersSet) As Boolean

            ' An empty lot fails here. The tariff check would have passed it, since it finds no
            ' articles to reject.
            If factures.Count = 0 Then
                UserMessage.MessageCritical("Erreur de validation des tiers", "Aucune facture n'est rattachée à cette demande.")
                Return False
            End If

            Dim nombreErreursTiers As Integer
            For Each facture In factures
                ' An invalid invoice is counted without checking its third party. A third party
                ' shared by several invoices is checked and counted once per invoice.
                If Not facture.Validate Then
                    Dim msgErreur As String = $"La facture n°{facture.IdFacture} n'est pas valide."
                    UserMessage.MessageWarning($"Validation des tiers - Facture {facture.IdFacture}", msgErreur)
                    nombreErreursTiers += 1
                Else
                    Dim checkResult = TiersBelterexOctagriChecker.CheckTiers(facture.Tiers, ignoredAnomalies)
                    If Not checkResult.Passed Then
                        UserMessage.MessageWarning($"Validation des tiers - {checkResult.FormattedNumeroTiers}", checkResult.UserMessage)
                        nombreErreursTiers += 1
                    End If
                End If
            Next

            If nombreErreursTiers = 0 Then Return True

            ' The figure counts invoices, not distinct third parties.
            Dim msg As String = $"La validation des tiers des factures de cette demande a échoué car, pour {nombreErreursTiers} facture(s), le tiers présente des anomalies empêchant l'intégration correcte des factures dans OCTAGRI."
            UserMessage.MessageCritical("Erreur de validation des tiers", msg)
            Return False
        End Function

        ''' <summary>
        ''' Stored in TarifArticle.Tag during the tariff check and read back with CType when the
        ''' warnings are shown. NonDefini has the value 0, which is what a Nothing Tag converts to.
        ''' </summary>
        Private Enum TarifError
            NonDefini
            NoCodeExterne
            OctagriNotFound
            OctagriDiff
        End Enum

#End Region

        ''' <summary>
        ''' Builds the three export files in a temp_zip subfolder, zips whichever of them exist into
        ''' sDestinationPath, then removes the temp files and folder. Returns a result holding the
        ''' zip path, or Nothing when the CSV step failed.
        ''' </summary>
        Private Shared Function InternalExporterOctagri(lotExport As IExportableFacturation, sDestinationPath As String) As ExportFactureResult

            ' Paths are built with backslashes. CreateDirectory does nothing if the folder already
            ' exists, and the whole folder, including anything already in it, is deleted
            ' recursively at the end.
            Dim tempFolderPath = $"{sDestinationPath}\temp_zip"
            IO.Directory.CreateDirectory(tempFolderPath)
            ' Read once, so the CSV name carries a single timestamp of 14 digits from year down to
            ' second.
            Dim dateHeure = DateTime.Now

            'Créer le fichier "FACTEXT" avec les articles uniquement
            Dim factureFileInfo As New IO.FileInfo(tempFolderPath & $"\FACTEXT_{dateHeure.ToString("yyyyMMddHHmmss")}.csv")

            'Alimenter le fichier Facture avec les différents articles
            Dim sFichierListeFacture As New IO.FileInfo(tempFolderPath & $"\Liste factures {lotExport.LibelleCompletLot}.xls")

            'Créer la liste des factures avec toutes les données
            Dim sFichierListeFacturePdf As New IO.FileInfo(tempFolderPath & $"\{lotExport.LibelleCompletLot}.pdf")

            Dim printerSettings As Drawing.Printing.PrinterSettings

            ' The Excel and PDF files are produced only when the CSV step succeeds. A False result
            ' skips them and leads to the error message and cleanup below.
            Dim bRes = ExporterFichierFacture(lotExport, factureFileInfo.FullName)
            Dim zipFile As String

            If bRes Then

                'récupération de l'imprimante par défaut 
                printerSettings = New Drawing.Printing.PrinterSettings

                ' Any lot that is not a DemandeFacturation is cast to Bordereau. A different
                ' implementation would throw InvalidCastException here, which reaches the entry
                ' point's handler.
                If lotExport.TypeBaseLot = TypeLotExportFacturation.DemandeFacturation Then

                    Dim dem = DirectCast(lotExport, Lordaren.Facturation.Objets.DemandeFacturation)
                    Dim listeDemFactExcel As New DemFactListeComptaVersXls(sFichierListeFacture.FullName, dem)
                    listeDemFactExcel.CreateFile()

                    Using listeDemFactPdf As New Lordaren.Facturation.Editions.Etats.ListeDemandeFacturation(dem, printerSettings.PrinterName, 1, "O", False)
                        listeDemFactPdf.ImprimerPdf(sFichierListeFacturePdf.FullName)
                    End Using

                Else

                    Dim bord = DirectCast(lotExport, Lordaren.Facturation.Objets.Bordereau)
                    Dim listeBordereauExcel As New BordereauListeComptaVersXls(sFichierListeFacture.FullName, bord)
                    listeBordereauExcel.CreateFile()

                    Using bordEtat As New Lordaren.Facturation.Editions.Etats.BordereauEtat(bord, printerSettings.PrinterName, 1, "O", False)
                        bordEtat.ImprimerPdf(sFichierListeFacturePdf.FullName)
                    End Using

                End If

                'création du zip
                If lotExport.TypeBaseLot = TypeLotExportFacturation.DemandeFacturation Then
                    ' Invoice requests and bordereaux get different zip names. A bordereau's name
                    ' also includes its type label.
                    zipFile = $"{sDestinationPath}\Edition de titres - {lotExport.LibelleCompletLot}.zip"
                Else
                    zipFile = $"{sDestinationPath}\Bordereau {lotExport.LibelleTypeLot} - {lotExport.LibelleCompletLot}.zip"
                End If

                ' The old archive must be removed first, because opening in Create mode does not
                ' overwrite an existing file.
                If IO.File.Exists(zipFile) Then IO.File.Delete(zipFile)
                Using archive = IO.Compression.ZipFile.Open(zipFile, IO.Compression.ZipArchiveMode.Create)
                    ' Only files that really exist are added. For example, the CSV is missing when
                    ' the lot had no invoices.
                    If factureFileInfo.Exists Then IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, factureFileInfo.FullName, factureFileInfo.Name)
                    If sFichierListeFacture.Exists Then IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, sFichierListeFacture.FullName, sFichierListeFacture.Name)
                    If sFichierListeFacturePdf.Exists Then IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, sFichierListeFacturePdf.FullName, sFichierListeFacturePdf.Name)
                End Using

                ' The {0} placeholder is filled with the full zip path.
                UserMessage.MessageInformation("Fin d'extraction de fichier OCTAGRI", "L'extraction du fichier OCTAGRI s'est terminée avec succès." & Environment.NewLine &
                                               "Le fichier '{0}' a été créé.", zipFile)

            Else
                ' The empty path is what makes the function return Nothing below.
                zipFile = String.Empty
                UserMessage.MessageCritical("Erreur dans l'extraction du fichier OCTAGRI", "L'export vers OCTAGRI va s'arrêter car une erreur s'est produite dans le traitement.")
            End If

            ' Cleanup runs after both success and failure, but not when an exception escaped
            ' above, in which case temp_zip is left on disk.
            If factureFileInfo.Exists Then factureFileInfo.Delete()
            If sFichierListeFacture.Exists Then sFichierListeFacture.Delete()
            If sFichierListeFacturePdf.Exists Then sFichierListeFacturePdf.Delete()

            If IO.Directory.Exists(tempFolderPath) Then IO.Directory.Delete(tempFolderPath, True)

            If Not String.IsNullOrEmpty(zipFile) Then
                ' Only the zip file is reported. The second value of the result is always Nothing
                ' here.
                Return New ExportFactureResult(New IO.FileInfo(zipFile), Nothing)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes the CSV for all articles of the lot and returns False after informing the user of
        ''' any problem. Returns True without creating a file when the lot has no invoices.
        ''' </summary>
        Private Shared Function ExporterFichierFacture(lotExport As IExportableFacturation, factureFileName As String) As Boolean

            ' Stays Nothing for lots without CVO. The line builders throw when a CVO invoice or
            ' article arrives with a Nothing pCvo.
            Dim pCvo As ParamCvo = Nothing

            If lotExport.HasCvo Then
                Try
                    pCvo = ParamCvo.NewInstance()
                Catch ex As Exception
                    UserMessage.MessageCritical("Erreur dans l'extraction du fichier OCTAGRI", "L'export des factures n'a pas pu se faire suite à une erreur dans la récupération des paramètres généraux pour la C.I.E. Cette erreur est :\n\n{0}", ex.Message)
                    Return False
                End Try
            End If

            Dim listeFacture = lotExport.FacturesLot

            'Titre de commande unique pour tout ce lot
            Dim titreCmd As String = GetTitreCommande(lotExport)
            ' OCTAGRI accepts 50 characters for the title. For example, a 62-character title is
            ' cut to its first 50 only if the user answers Yes, and answering No abandons the
            ' export.
            If titreCmd.Length > 50 Then
                Dim titreTrunque = titreCmd.Left(50)
                Dim messResp = UserMessage.MessageQuestion(MessageQuestionType.YesNo, "Titre de commande trop long",
                         "Le titre généré pour les commandes de ce lot est supérieur à 50 caractères et va être tronqué dans Octagri en :" & Environment.NewLine &
                         Environment.NewLine &
                         "'{0}'" & Environment.NewLine &
                         Environment.NewLine &
                         "Pour remédier à ça, il faudrait réduire la taille du titre de ce lot." & Environment.NewLine &
                         Environment.NewLine &
                         "Voulez-vous continuer quand même l'export avec ce titre tronqué ?", titreTrunque)
                If messResp = UserMessageResponse.Yes Then
                    titreCmd = titreTrunque
                Else
                    Return False
                End If
            End If

            Try
                ' Written without a byte-order mark. Because invalid characters make the encoder
                ' throw, an unencodable character surfaces as an ArgumentException, which the
                ' handler below catches.
                Dim utf8noBOM As New System.Text.UTF8Encoding(False, True)

                If listeFacture.Count > 0 Then

                    ' Articles from all invoices are gathered into one list so that they can be
                    ' sorted together.
                    Dim articles As New List(Of Article)
                    For Each f In listeFacture
                        For Each art In f.Articles
                            articles.Add(art)
                        Next
                    Next

                    Using sw As New IO.StreamWriter(factureFileName, False, utf8noBOM)
                        Dim bFirst As Boolean = True

                        Dim idFact As Integer = 0
                        Dim currentFacture As Facture = Nothing
                        Dim facturesChargees As New Dictionary(Of Integer, Facture)

                        Dim currentValue As String
                        ' Lines are sorted by RDO key, then by article id. The invoice is looked up
                        ' only when an article's invoice code differs from the previous article's,
                        ' and each invoice is loaded once, so its Tag is kept when articles from
                        ' different invoices alternate in this order.
                        For Each art In articles.OrderBy(Function(a1) a1.OctagriCleRdo).ThenBy(Function(a2) a2.IdArticle)

                            ' idFact starts at 0, so the first article with a nonzero invoice code
                            ' always loads its invoice.
                            If Not art.CodeFacture.Equals(idFact) Then
                                If Not facturesChargees.TryGetValue(art.CodeFacture, currentFacture) Then
                                    currentFacture = Facture.Load(art.CodeFacture)
                                    facturesChargees.Add(art.CodeFacture, currentFacture)
                                End If
                                idFact = art.CodeFacture
                            End If

                            ' The Tag string marks an invoice whose ATM lines were already
                            ' written, so they appear once per invoice. With a header placement
                            ' they come just before that invoice's first CVO article in sort
                            ' order. With a footer placement they come just after it, not at the
                            ' end of the invoice. For example, articles A and B of one CVO invoice
                            ' with a footer placement give the lines A, ATM, B.
                            If art.HasCvo And currentFacture.Tag Is Nothing Then
                                ' Gestion de la mention ATM pour la CVO : Entête
                                If pCvo.HasMentionAtm And pCvo.MentionAtmPlace = TypeLigneExportOctagri.Entete Then
                                    Try
                                        currentValue = GetLignes_MentionsATM(art, currentFacture, titreCmd, pCvo)

                                        ' WriteToStream returns the updated first-line flag, which
                                        ' must be kept. An empty text leaves the flag unchanged.
                                        bFirst = WriteToStream(sw, bFirst, currentValue)

                                    Catch ex As Exception
                                        ' Any failure aborts the whole export. The partly written
                                        ' CSV is deleted by the caller's cleanup.
                                        UserMessage.MessageCritical("Erreur dans l'extraction du fichier OCTAGRI", "L'export des factures pour le tiers <{0}> n'a pas pu se faire suite à une erreur dans la génération de la ligne d'article. Cette erreur est :\n\n{1}", currentFacture.Tiers.NumeroTiers, ex.Message)
                                        Return False
                                    End Try

                                    currentFacture.Tag = "Commentaire CIE OK"
                                End If
                            End If

                            Try
                                ' GetLigneArticle throws InvalidOperationException for missing
                                ' configuration. That error is turned into a message naming the
                                ' third party.
                                currentValue = GetLigneArticle(lotExport, currentFacture, art, titreCmd, pCvo)

                                bFirst = WriteToStream(sw, bFirst, currentValue)
                            Catch ex As Exception
                                UserMessage.MessageCritical("Erreur dans l'extraction du fichier OCTAGRI", "L'export des factures pour le tiers <{0}> n'a pas pu se faire suite à une erreur dans la génération de la ligne d'article. Cette erreur est :\n\n{1}", currentFacture.Tiers.NumeroTiers, ex.Message)
                                Return False
                            End Try

                            If art.HasCvo And currentFacture.Tag Is Nothing Then
                                ' Gestion de la mention ATM pour la CVO : Pied
                                If pCvo.HasMentionAtm And pCvo.MentionAtmPlace = TypeLigneExportOctagri.Pied Then
                                    Try
                                        currentValue = GetLignes_MentionsATM(art, currentFacture, titreCmd, pCvo)

                                        bFirst = WriteToStream(sw, bFirst, currentValue)

                                    Catch ex As Exception
                                        UserMessage.MessageCritical("Erreur dans l'extraction du fichier OCTAGRI", "L'export des factures pour le tiers <{0}> n'a pas pu se faire suite à une erreur dans la génération de la ligne d'article. Cette erreur est :\n\n{1}", currentFacture.Tiers.NumeroTiers, ex.Message)
                                        Return False
                                    End Try

                                    currentFacture.Tag = "Commentaire CIE OK"
                                End If
                            End If

                        Next
                        ' The Using block also flushes on dispose. The explicit call only forces
                        ' the write to happen before it.
                        sw.Flush()
                    End Using
                End If

            Catch ioex As IO.IOException
                UserMessage.MessageException(ioex)
                Return False
            Catch aex As ArgumentException
                UserMessage.MessageException(aex)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Builds one "AR" record. Every field is followed by a semicolon, so the line ends with
        ''' ";". Columns are positional, so adding or removing a single Append(";") shifts every
        ''' later column, and the comment-line builder below has to keep the same layout.
        ''' </summary>
        Private Shared Function GetLigneArticle(lotExport As IExportableFacturation, fact As Facture, art As Article, titreCommande As String, pCvo As ParamCvo) As String

            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            ArgumentNullException.ThrowIfNull(art, NameOf(art))
            ' An empty title is rejected even though the callers always pass the generated title.
            If String.IsNullOrEmpty(titreCommande) Then Throw New ArgumentNullException(NameOf(titreCommande))
            ' Only CVO invoices need the CVO parameters, which supply the generic user further
            ' down.
            If fact.HasCvo And pCvo Is Nothing Then Throw New ArgumentNullException(NameOf(pCvo))

            Dim devMsgHeader = $"Facture n°{fact.IdFacture} - Article n°{art.IdArticle} : "
            Dim sb As New Text.StringBuilder()

            ' Fourniture des données nécessaires à l'export octagri pour cette ligne d'article
            Dim tarifArt = art.TarifArticle
            ' The observations become a queue of comment chunks. The three comment fields below
            ' dequeue them in order, and a field whose chunk is missing is left empty.
            Dim lstCommentaires = BaseExportFacture.SplitComment(art.Observations, 50, 3, " "c)
            Dim tiers = fact.Tiers
            Dim org = fact.Organisme
            Dim compta = org.Comptabilite

            'Identifiant du poste BELTEREX
            If String.IsNullOrEmpty(art.OctagriCleRdo) Then Throw New InvalidOperationException($"{devMsgHeader}Pour cette facture, aucune clé RDO pour Octagri n'a été initialisée préalablement.")
            sb.Append(art.OctagriCleRdo)
            sb.Append(";"c)

            'Identifiant de la chambre d'agriculture (A préciser dans la fiche Organisme si besoin
            If String.IsNullOrEmpty(org.IdentifiantChambreOctagri) Then Throw New InvalidOperationException($"{devMsgHeader}Pour l'organisme '{org.IdOrganisme}', aucun identifiant chambre OCTAGRI n'est paramétré.")
            sb.Append(org.IdentifiantChambreOctagri)
            sb.Append(";"c)

            'Pour avoir un avoir dans Octagri (option pour le moment)
            sb.Append("AR")
            sb.Append(";"c)

            'Numéro de tiers
            If tiers.NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.tiersEts Then sb.Append(tiers.NumeroTiers.IdentifiantTiersFormatted)
            sb.Append(";"c)

            'Numéro de tiers associé
            If tiers.NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.tiersPerso Then sb.Append(tiers.NumeroTiers.IdentifiantTiersFormatted.Replace(" ", String.Empty))
            sb.Append(";"c)

            'Libellé du tiers
            sb.Append(";"c)

            'Câble Analytique
            sb.Append(";"c)

            'Type par défaut
            sb.Append(";"c)

            'Titre de la commande
            sb.Append(titreCommande)
            sb.Append(";"c)

            'Date de la création de la facture
            sb.Append(fact.DateCreation.ToShortDateString())
            sb.Append(";"c)

            'Date de livraison souhaitée (par défaut à celle de la facture)
            sb.Append(fact.DateCreation.ToShortDateString())
            sb.Append(";"c)

            'recherche du produit pour l'article
            If String.IsNullOrEmpty(tarifArt.Reference.CodeExterne) Then Throw New InvalidOperationException($"{devMsgHeader}Pour le tarif '{tarifArt.IdTarifArticle} - {tarifArt.Libelle}', aucun code produit externe n'est paramétré.")
            sb.Append(tarifArt.Reference.CodeExterne)
            sb.Append(";"c)

            'Valeur du produit 
            sb.Append(art.NombreElement.ToNumberInvariantStringWithoutThousandSeparator(2).Replace(",", "."))
            sb.Append(";"c)

            'Prix unitaire HT (pour les anciens tarif par le service ou si prolongation de l'export du prix unitaire HT)
            Dim prolongationPrixHt As Boolean = RefParamDivers.GetBooleanParam("EXP_OCT_FILL_PX_HT")
            If tarifArt.EstAncienTarif(lotExport.DateLotMuse, lotExport.AnneeComptable) Or prolongationPrixHt Then
                sb.Append(tarifArt.MontantUnitHT.ToNumberInvariantStringWithoutThousandSeparator(4))
            End If
            sb.Append(";"c)

            'Label
            sb.Append(";"c)

            ' Lines of CVO invoices are attributed to the generic CIE user from the parameters,
            ' never to the invoice's creator.
            If fact.HasCvo Then
                If String.IsNullOrEmpty(pCvo.UserFactCie) Then Throw New InvalidOperationException($"{devMsgHeader}Pour cette facture avec CIE, l'utilisateur générique pour la CIE n'a été défini dans les paramètres généraux.")
                sb.Append(pCvo.UserFactCie)
            Else
                'Identifiant de l'utilisateur Créateur
                If String.IsNullOrEmpty(fact.OctagriUserCreation) Then Throw New InvalidOperationException($"{devMsgHeader}Pour cette facture, aucun utilisateur Octagri n'a été initialisé préalablement en tant que créateur et valideur du devis.")
                sb.Append(fact.OctagriUserCreation)
            End If
            sb.Append(";"c)

            'Identifiant de l'utilisateur Valideur

            sb.Append(";"c)

            'Code Service OCTAGRI
            If String.IsNullOrEmpty(org.ServiceOctagri) Then Throw New InvalidOperationException($"{devMsgHeader}Pour l'organisme '{org.IdOrganisme}', aucun code service OCTAGRI n'est paramétré.")
            sb.Append(org.ServiceOctagri)
            sb.Append(";"c)

            'Identifiant du responsable
            sb.Append(";"c)

            'Identifiant du patrimoine
            sb.Append(";"c)

            'Commentaire : ligne 1
            If lstCommentaires.Count > 0 Then sb.Append(lstCommentaires.Dequeue)
            sb.Append(";"c)

            'Commentaire : ligne 2
            If lstCommentaires.Count > 0 Then sb.Append(lstCommentaires.Dequeue)
            sb.Append(";"c)

            'Commentaire : ligne 3
            If lstCommentaires.Count > 0 Then sb.Append(lstCommentaires.Dequeue)
            sb.Append(";"c)

            'Numéro de contrat
            sb.Append(";"c)

            'Période + Adresse de livraison
            sb.Append(";"c)

            'Adresse de livraison suite
            sb.Append(";"c)

            'Village de livraision
            sb.Append(";"c)

            'Personne pour la livraison 1
            sb.Append(";"c)

            'Personne pour la livraison 2
            sb.Append(";"c)

            'Téléphone personne livraison 1
            sb.Append(";"c)

            'Téléphone personne livraison 2
            sb.Append(";"c)

            'Numéro de poste
            sb.Append(";"c)

            'ADR_NOMPOSTE
            sb.Append(";"c)

            'ADR_POSEPOSTE
            sb.Append(";"c)

            'ADR_MEIRIE
            sb.Append(";"c)

            'ADR_LIEUDIT
            sb.Append(";"c)

            'ADR_CODEPOSTAL
            sb.Append(";"c)

            'ADR_VILLE
            sb.Append(";"c)

            'ADR_TYPEVOIE
            sb.Append(";"c)

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Builds a CE or CP comment record that reuses the article record's layout. It has the
        ''' same leading fields, then six blanks where the dates, product, quantity, price and label
        ''' go. The user and service follow, then two blanks, and the comment lands in the article
        ''' record's first comment column, followed by 18 blanks so the column count matches.
        ''' </summary>
        Private Shared Function GetLigneCommentaireFacture(art As Article, fact As Facture, titreCommande As String, type As TypeLigneExportOctagri, commentaire As String, pCvo As ParamCvo) As String
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            ' An empty mention line throws, which aborts the export through the caller's handler.
            If String.IsNullOrEmpty(commentaire) Then Throw New ArgumentNullException(NameOf(commentaire))
            ' Unlike the article record, this check depends on the article's CVO flag rather than
            ' the invoice's.
            If art.HasCvo And pCvo Is Nothing Then Throw New ArgumentNullException(NameOf(pCvo))

            Dim msgHeader = $"Facture n°{fact.IdFacture} : "
            ' Unlike the order title, an over-long comment is never truncated. The export fails
            ' and asks for the parameter to be corrected.
            If commentaire.Length > 50 Then
                Throw New InvalidOperationException($"{msgHeader}Le commentaire [ '{commentaire}' ] a une longeur de {commentaire.Length} caractères, ce qui dépasse la limite fixée à 50 caratères maximum. Veuillez corriger ce commentaire.")
            End If

            Dim tiers = fact.Tiers
            Dim org = fact.Organisme
            Dim compta = org.Comptabilite

            Dim sb As New Text.StringBuilder

            'Identifiant du poste BELTEREX
            If String.IsNullOrEmpty(art.OctagriCleRdo) Then Throw New InvalidOperationException($"{msgHeader}Pour cette facture, aucune clé RDO pour Octagri n'a été initialisée préalablement.")
            sb.Append(art.OctagriCleRdo)
            sb.Append(";"c)

            'Identifiant de la chambre d'agriculture (A préciser dans la fiche Organisme si besoin
            If String.IsNullOrEmpty(org.IdentifiantChambreOctagri) Then Throw New InvalidOperationException($"{msgHeader}Pour l'organisme '{org.IdOrganisme}', aucun identifiant chambre OCTAGRI n'est paramétré.")
            sb.Append(org.IdentifiantChambreOctagri)
            sb.Append(";"c)

            'Identifiant du type de ligne
            Select Case type
                Case TypeLigneExportOctagri.Entete
                    sb.Append("CE")
                Case TypeLigneExportOctagri.Pied
                    sb.Append("CP")
                Case TypeLigneExportOctagri.Article
                    Throw New InvalidOperationException("Un type de ligne d'export 'Article' n'est pas valide pour la fonction GetLigneCommentaireFacture()")
                Case Else
                    Throw New InvalidOperationException($"Un type de ligne d'export '{[Enum].GetName(GetType(TypeLigneExportOctagri), type)}' n'est pas valide pour la fonction GetLigneCommentaireFacture()")
            End Select
            sb.Append(";"c)

            'Numéro de tiers
            If tiers.NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.tiersEts Then sb.Append(tiers.NumeroTiers.IdentifiantTiersFormatted)
            sb.Append(";"c)

            'Numéro de tiers associé
            If tiers.NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.tiersPerso Then sb.Append(tiers.NumeroTiers.IdentifiantTiersFormatted.Replace(" ", String.Empty))
            sb.Append(";"c)

            'Libellé du tiers
            sb.Append(";"c)

            'Câble Analytique
            sb.Append(";"c)

            'Type par défaut
            sb.Append(";"c)

            'Titre de la commande
            sb.Append(titreCommande)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)
            sb.Append(";"c)
            sb.Append(";"c)
            sb.Append(";"c)
            sb.Append(";"c)

            ' Chooses the user from the article's CVO flag, while the article record chooses it
            ' from the invoice's flag.
            If art.HasCvo Then
                If String.IsNullOrEmpty(pCvo.UserFactCie) Then Throw New InvalidOperationException($"{msgHeader}Pour cette facture avec CIE, l'utilisateur générique pour la CIE n'a été défini dans les paramètres généraux.")
                sb.Append(pCvo.UserFactCie)
            Else
                'Identifiant de l'utilisateur Créateur
                If String.IsNullOrEmpty(fact.OctagriUserCreation) Then Throw New InvalidOperationException($"{msgHeader}Pour cette facture, aucun utilisateur Octagri n'a été initialisé préalablement en tant que créateur et valideur du devis.")
                sb.Append(fact.OctagriUserCreation)
            End If
            sb.Append(";"c)

            'Identifiant de l'utilisateur Valideur

            sb.Append(";"c)

            'Code Service OCTAGRI
            If String.IsNullOrEmpty(org.ServiceOctagri) Then Throw New InvalidOperationException($"{msgHeader}Pour l'organisme '{org.IdOrganisme}', aucun code service OCTAGRI n'est paramétré.")
            sb.Append(org.ServiceOctagri)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            'Commentaire 
            sb.Append(commentaire)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            sb.Append(";"c)
            sb.Append(";"c)

            Return sb.ToString
        End Function

        'Afin de d'affichier les mentions ATM concernant les factures HT concernées par la CVO
        Private Shared Function GetLignes_MentionsATM(art As Article, fact As Facture, titreCommande As String, pCvo As ParamCvo) As String
            ArgumentNullException.ThrowIfNull(art, NameOf(art))
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            ArgumentNullException.ThrowIfNull(pCvo, NameOf(pCvo))

            If Not pCvo.HasMentionAtm Then Return String.Empty
            Dim msgHeader = $"Facture n°{fact.IdFacture} : "

            Dim sb As New Text.StringBuilder()
            Dim firstComment As Boolean = True
            For i = 1 To pCvo.MentionAtmNbLigne
                If firstComment = False Then sb.Append(Environment.NewLine)
                ' MentionAtmPlace is passed as the line type, so a header placement produces CE
                ' records and a footer placement produces CP records.
                sb.Append(GetLigneCommentaireFacture(art, fact, titreCommande, pCvo.MentionAtmPlace, pCvo.MentionAtm(i), pCvo))
                firstComment = False
            Next

            Return sb.ToString
        End Function


        ''' <summary>
        ''' Builds "&lt;service prefix&gt;_&lt;lot prefix&gt;_&lt;lot title&gt;". For example, the
        ''' prefixes "SRV" and "PX" with the title "Lot 3" give "SRV_PX_Lot 3". The 50-character
        ''' limit is enforced by the caller, not here.
        ''' </summary>
        Private Shared Function GetTitreCommande(lotExport As IExportableFacturation) As String

            Dim sb As New Text.StringBuilder()
            Dim org = lotExport.OrganismeLot
            Dim prefOctLot = lotExport.GivePrefixeOctagriLot()

            ' Both prefixes are required. Their absence throws rather than producing a title with
            ' empty parts.
            If String.IsNullOrEmpty(org.PrefixeServiceOctagri) Then Throw New InvalidOperationException($"{lotExport.LibelleCompletLot} : Pour l'organisme '{org.IdOrganisme}', aucun prefixe de service OCTAGRI n'est paramétré.")
            If String.IsNullOrEmpty(prefOctLot) Then Throw New InvalidOperationException($"{lotExport.LibelleCompletLot} : Pour les factures de ce lot, aucun prefixe OCTAGRI n'a été trouvé au niveau de la catégorie de prestation.")

            sb.Append(org.PrefixeServiceOctagri)
            sb.Append("_"c)
            sb.Append(prefOctLot)
            sb.Append("_"c)
            sb.Append(lotExport.Titre)

            Return sb.ToString
        End Function

        ''' <summary>
        ''' Writes text with a line break before it unless it is the first line, so the file has no
        ''' trailing newline. Returns the new first-line flag, which the caller must store because
        ''' the parameter is passed by value. For example, "A" then "B" are written as "A", a
        ''' newline and "B". Empty text writes nothing and returns the flag unchanged.
        ''' </summary>
        Private Shared Function WriteToStream(strW As IO.StreamWriter, isFirstLine As Boolean, text As String) As Boolean
            ArgumentNullException.ThrowIfNull(strW, NameOf(strW))

            If Not String.IsNullOrEmpty(text) Then
                If Not isFirstLine Then
                    ' Écrire un retour à la ligne avant la ligne suivante sauf si c'est la première du traitement
                    strW.Write(Environment.NewLine)
                Else
                    ' La prochaine ligne ne sera plus une "première ligne"
                    isFirstLine = False
                End If

                strW.Write(text)
            End If

            Return isFirstLine
        End Function

    End Class

End Namespace
