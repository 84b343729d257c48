Option Explicit On
Option Infer On
Option Strict On
Option Compare Binary

Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.IO.Compression
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Net.Mime

Imports Microsoft.Extensions.DependencyInjection

Imports GallaTor.Config
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core

Imports Lordaren.Core.Entities
Imports Lordaren.Hosting
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Lordaren.Octagri.Objets
Imports Lordaren.Facturation.Editions.Etats

Imports Lordaren.Authentication.Entities
Imports Lordaren.Apps.GestIpg

Namespace Process.Export

    ''' <summary>
    ''' Représente les exports vers le logiciel comptable MUSE.
    ''' </summary>
    Public NotInheritable Class ExportMuse
        Inherits BaseExportFacture

#Region "Fields"

        ''' <summary>
        ''' This is fixed by the constructor and decides which exports are allowed. The invoice
        ''' export needs DemandeFacturation or Bordereau, the payments export needs Bordereau, and
        ''' the tiers export needs NettoyageTiersMuse. No constructor here sets NonDefini.
        ''' </summary>
        Private ReadOnly _Mode As ModeExportMuse

        ''' <summary>
        ''' Représente la collection des factures portées par la demande ou le bordereau en cours de traitement.
        ''' </summary>
        Private ReadOnly _Factures As FactureCollection

        ''' <summary>
        ''' Représente la demande de facturation en cours de traitement.
        ''' </summary>
        Private ReadOnly _DemFact As DemandeFacturation

        ''' <summary>
        ''' Représente le bordereau en cours de traitement.
        ''' </summary>
        Private ReadOnly _Bord As Bordereau

        ''' <summary>
        ''' Représente la comptabilité en cours de traitement.
        ''' </summary>
        Private ReadOnly _Compta As Comptabilite

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe ExportMuse avec une <see cref="DemandeFacturation">demande de facturation</see>.
        ''' Cette instance est utilisable pour exporter les factures d'une demande de facturation vers les logiciels de compta MUSE.
        ''' </summary>
        ''' <param name="demFact">Définit la <see cref="DemandeFacturation">demande de facturation</see> dont on veut exporter les factures vers les logiciels de compta MUSE.</param>
        Public Sub New(demFact As DemandeFacturation)
            ArgumentNullException.ThrowIfNull(demFact, NameOf(demFact))

            ' Initialisation du lot d'export.
            _Factures = demFact.Factures

            ' Initialisation de la demande de facturation.
            _DemFact = demFact

            ' Initialisation du bordereau.
            _Bord = Nothing

            ' Initialisation de la comptabilité.
            _Compta = Nothing

            _Mode = ModeExportMuse.DemandeFacturation
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe ExportMuse avec une <see cref="Bordereau">bordereau</see>.
        ''' Cette instance est utilisable pour exporter les factures d'un bordereau vers les logiciels de compta MUSE.
        ''' </summary>
        ''' <param name="bord">Définit le <see cref="DemandeFacturation">bordereau</see> dont on veut exporter les factures vers les logiciels de compta MUSE.</param>
        Public Sub New(bord As Bordereau)
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))

            ' Initialisation du lot d'export.
            _Factures = bord.Factures

            ' Initialisation de la demande de facturation.
            _DemFact = Nothing

            ' Initialisation du bordereau.
            _Bord = bord

            ' Initialisation de la comptabilité.
            _Compta = Nothing

            _Mode = ModeExportMuse.Bordereau
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe ExportMuse avec une <see cref="Comptabilite">comptabilité</see>.
        ''' Cette instance est utilisable pour exporter les clients d'une comptabilité vers les logiciels de compta MUSE afin de supprimer la remise sur chaque client.
        ''' </summary>
        ''' <param name="compta">Définit la <see cref="DemandeFacturation">comptabilité</see> pour laquelle on veut exporter les clients vers les logiciels de compta MUSE.</param>
        Public Sub New(compta As Comptabilite)
            ' In this mode _Factures is Nothing, so only ExporterInterfaceTiers can be used.
            ArgumentNullException.ThrowIfNull(compta, NameOf(compta))

            ' Initialisation du lot d'export.
            _Factures = Nothing

            ' Initialisation de la demande de facturation.
            _DemFact = Nothing

            ' Initialisation du bordereau.
            _Bord = Nothing

            ' Initialisation de la comptabilité.
            _Compta = compta

            _Mode = ModeExportMuse.NettoyageTiersMuse
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
		''' Valide que les tiers pour lesquels des factures doivent être exportées vers MUSE sont dans un état correct (informations correctement renseignés, statut actif, ...).
		''' </summary>
		''' <returns><c>True</c> en cas de réussite, <c>False</c> dans le cas contraire.</returns>
		Public Function ValiderTiers() As Boolean

            ' An empty lot is refused outright rather than validated as having no errors.
            If _Factures.Count = 0 Then
                UserMessage.MessageCritical("Erreur de validation des tiers", "Aucune facture n'est rattachée à cette demande.")
                Return False
            End If

            Dim message As String
            Dim intErrorCount As Integer
            Dim RibLabel As String
            ' Each failing invoice adds one warning and one to the count, then moves to the next
            ' invoice. The final count is therefore the number of invoices with an anomaly, not
            ' the number of anomalies.
            For Each fact As Facture In _Factures
                ' Etape 0 : vérification de l'état de la facture.
                If Not fact.Validate Then
                    message = "La facture n°{0} n'est pas valide.".ToFormatInvariant(fact.IdFacture)
                    UserMessage.MessageWarning("Validation des tiers", message)
                    intErrorCount += 1
                    Continue For
                End If

                Dim ent As EntrepriseOctagri = fact.Tiers.EntrepriseOctagri
                If (String.IsNullOrEmpty(fact.Tiers.CodeOctagri) = True) Or (ent Is Nothing) Then
                    message = "Le tiers <{0} - {1}> n'est pas rattaché à la Base OCTAGRI.".ToFormatInvariant(fact.Tiers.FormattedNumeroTiers, fact.Tiers.Denomination)
                    UserMessage.MessageWarning("Validation des tiers", message)
                    intErrorCount += 1
                    Continue For
                End If
                If ent.EstActif = False Then
                    message = "L'entreprise OCTAGRI <{2}> rattachée au tiers <{0} - {1}> possède un statut ""Inactif"" dans OCTAGRI.".ToFormatInvariant(fact.Tiers.FormattedNumeroTiers, fact.Tiers.Denomination, ent.CodeOctagri)
                    UserMessage.MessageWarning("Validation des tiers", message)
                    intErrorCount += 1
                    Continue For
                End If
                ' A holder must appear exactly once in Octagri. Zero and several occurrences are
                ' both rejected.
                If ent.NumeroTiers.TypeTiers = TypeTiersEnum.Detenteur Then
                    Select Case ent.NombreOccurencesDetenteur
                        Case 0
                            message = "Un comptage incohérent a été détecté dans la base OCTAGRI pour le détenteur <{2}> rattaché au tiers <{0} - {1}>.".ToFormatInvariant(fact.Tiers.FormattedNumeroTiers, fact.Tiers.Denomination, ent.NumeroDetenteur)
                            UserMessage.MessageWarning("Validation des tiers", message)
                            intErrorCount += 1
                            Continue For
                        Case Is > 1
                            message = "Le détenteur <{2}> lié au tiers <{0} - {1}> est rattaché à plusieurs fiches de la base OCTAGRI.".ToFormatInvariant(fact.Tiers.FormattedNumeroTiers, fact.Tiers.Denomination, ent.NumeroDetenteur)
                            UserMessage.MessageWarning("Validation des tiers", message)
                            intErrorCount += 1
                            Continue For
                    End Select
                End If
                ' The RIB checks below apply only to direct-debit ("P") invoices after 2013. Other
                ' invoices pass once the Octagri checks above succeed.
                If (fact.TypeFacture <> "P"c) Or (fact.Annee <= 2013) Then Continue For

                ' Etape 1 : vérification de la présence d'un RIB.
                Dim rib As RibMuse = Nothing
                RibLabel = "N/A"
                If fact.AdhesionPrelevement IsNot Nothing Then
                    rib = fact.AdhesionPrelevement.RibSepaMuse
                    RibLabel = fact.AdhesionPrelevement.Iban
                End If

                If rib Is Nothing Then
                    message = "Aucun RIB actif de type ""PR"" n'a été trouvé dans la base MUSE pour le tiers <{0} - {1}> avec le code Tiers MUSE <M/{2}> et avec l'IBAN <{3}>.".ToFormatInvariant(fact.Tiers.FormattedNumeroTiers, fact.Tiers.Denomination, ent.CodeOctagri, RibLabel)
                    UserMessage.MessageWarning("Validation des tiers", message)
                    intErrorCount += 1
                    Continue For
                End If

                ' Etape 2 : vérification que le RIb est bien sous forme SEPA.
                If String.IsNullOrEmpty(rib.NumeroMandatSepa) Then
                    message = "Le RIB n°{4} de type ""PR"" trouvé dans la base MUSE pour le tiers <{0} - {1}> avec le code Tiers MUSE <M/{2}> et avec l'IBAN <{3}> n'est pas correctement initialisé pour le mode SEPA.".ToFormatInvariant(fact.Tiers.FormattedNumeroTiers, fact.Tiers.Denomination, ent.CodeOctagri, RibLabel, rib.NumeroRib)
                    UserMessage.MessageWarning("Validation des tiers", message)
                    intErrorCount += 1
                    Continue For
                End If
            Next

            If intErrorCount = 0 Then
                Return True
            Else
                message = "La validation des tiers des factures de cette demande a échoué car, pour {0} facture(s), le tiers présente des anomalies empêchant l'intégration correcte des facture dans MUSE.".ToFormatInvariant(intErrorCount)
                UserMessage.MessageCritical("Erreur de validation des tiers", message)
                Return False
            End If
        End Function

        ''' <summary>
        ''' Vérifie les adresses de facturation des tiers des factures traitées (validation par rapport à la base OCTAGRI).
        ''' </summary>
        Public Function VerifierAdressesAvecOctagri() As FactureEntrepriseOctagriDictionary

            ' The dictionary maps an invoice to its Octagri enterprise when the billing address
            ' differs, and to Nothing when no enterprise is found. Invalid invoices are reported
            ' by message only and are not in the result.
            Dim recFact As New FactureEntrepriseOctagriDictionary
            Dim message As String
            Dim intErrorCount As Integer

            If _Factures.Count = 0 Then
                UserMessage.MessageCritical("Erreur de vérification des adresses des tiers facturés", "Aucune facture n'est rattachée à cette demande.")
                ' An empty lot returns Nothing, not an empty dictionary.
                Return Nothing
            End If

            Dim Ent As EntrepriseOctagri

            For Each fact As Facture In _Factures
                ' Etape 0 : vérification de l'état de la facture.
                If Not fact.Validate Then
                    message = "La facture n°{0} n'est pas valide.".ToFormatInvariant(fact.IdFacture)
                    UserMessage.MessageWarning("Validation des adresses des tiers facturés", message)
                    intErrorCount += 1
                    Continue For
                End If

                ' Etape 1 : chargement de l'entreprise Octagri.
                Ent = EntrepriseOctagri.LoadCodeOctagri(fact.Tiers.CodeOctagri)
                If Ent Is Nothing Then
                    recFact.Add(fact, Nothing)
                    Continue For
                End If

                ' Etape 2 : vérification de l'adresse du tiers.
                If fact.CompareAdresse(Ent.AdresseFacturation) = False Then
                    recFact.Add(fact, Ent)
                End If
            Next

            Return recFact
        End Function

        ''' <summary>
        ''' Before 2014 no product check is made. From 2014, each tariff is checked in this order:
        ''' it must exist in Octagri, have an Octagri price at the invoice date, match that price,
        ''' and exist in Muse. The first failing check tags the tariff.
        ''' </summary>
        Private Shared Function ValiderProduits(factures As FactureCollection, exercice As Annee) As Boolean

            If exercice < 2014 Then Return True

            Dim col As New Dictionary(Of Integer, TarifArticle)
            Dim produitOctagri As Lordaren.Octagri.Objets.Produit
            Dim tarifOctagri As TarifProduit
            For Each fact As Facture In factures
                For Each art As Article In fact.Articles
                    ' Only tariffs not yet recorded in col are checked.
                    If col.ContainsKey(art.CodeTarifArticle) = False Then

                        If art.TarifArticle Is Nothing OrElse String.IsNullOrEmpty(art.TarifArticle.IdentifiantTechnique) Then
                            col.Add(art.CodeTarifArticle, art.TarifArticle)
                            Continue For
                        End If

                        Dim tarifArt As TarifArticle = art.TarifArticle
                        produitOctagri = Lordaren.Octagri.Objets.Produit.LoadIdentifiantTechnique(tarifArt.IdentifiantTechnique)

                        If produitOctagri Is Nothing Then
                            tarifArt.Tag = TarifError.OctagriNotFound
                            col.Add(tarifArt.IdTarifArticle, tarifArt)
                            Continue For
                        End If

                        ' The Octagri price is the one in force on the invoice's value date, not
                        ' on the date of the export.
                        tarifOctagri = TarifProduit.Load(fact.DateValeur, produitOctagri)
                        If tarifOctagri Is Nothing Then
                            tarifArt.Tag = TarifError.OctagriNotFound
                            col.Add(tarifArt.IdTarifArticle, tarifArt)
                            Continue For
                        End If

                        ' Both prices are rounded to 2 decimals before comparison. For example,
                        ' 10.001 and 10.004 both give 10.00 and are considered equal.
                        If tarifArt.MontantUnitHT.Arrondi(2) <> tarifOctagri.PrixUnitaireHT.Arrondi(2) Then
                            tarifArt.Tag = TarifError.OctagriDiff
                            col.Add(tarifArt.IdTarifArticle, tarifArt)
                            Continue For
                        End If

                        If ProduitMuse.Load(fact.ComptabilitePrestation, tarifArt.IdentifiantTechnique) Is Nothing Then
                            tarifArt.Tag = TarifError.MuseNotFound
                            col.Add(tarifArt.IdTarifArticle, tarifArt)
                        End If

                    End If
                Next
            Next

            ' Every entry recorded in col produces one warning below and then a refusal of the
            ' whole export.
            If col.Count = 0 Then Return True

            For Each art As TarifArticle In col.Values
                If art Is Nothing Then
                    UserMessage.MessageWarning("Incohérence dans un tarif !", "Un article ne possède aucun tarif rattaché.")
                    Continue For
                End If
                Dim tarifMessage As String
                Select Case CType(art.Tag, TarifError)
                    Case TarifError.OctagriNotFound : tarifMessage = "Pas de correspondance dans la base Octagri."
                    Case TarifError.MuseNotFound : tarifMessage = "Pas de correspondance dans la base Muse."
                    Case TarifError.OctagriDiff : tarifMessage = "Tarif différent dans la base Octagri."
                    Case TarifError.MuseDiff : tarifMessage = "Tarif différent dans la base Muse."
                    Case TarifError.NonDefini : tarifMessage = "Autre anomalie détectée."
                    Case TarifError.NoCodeExterne : tarifMessage = "Autre anomalie détectée."
                    Case Else : tarifMessage = "Autre anomalie détectée."
                End Select
                UserMessage.MessageWarning("Incohérence dans un tarif !", "Le contrôle du tarif '{0}' (code '{1}') a généré l'anomalie suivante : " & Environment.NewLine & tarifMessage, art.Libelle, art.IdentifiantTechnique)
            Next

            UserMessage.MessageCritical("Export Muse impossible", "L'export Muse ne peut se faire correctement car un certain nombre d'incohérences ont été détectées sur les tarifs.")
            Return False

        End Function

        ''' <summary>
        ''' Exporte l'intégralité des factures présentes dans la <see cref="DemandeFacturation">demande</see> ou le <see cref="Bordereau">bordereau</see>, dans un fichier au format "Interface Facture" utilisable par MUSE.
        ''' </summary>
        ''' <param name="sDestinationPath">Fichier de destination du fichier d'export. Attention, il faut que le fichier n'ait pas été précédemment créé !</param>
        ''' <param name="nbEchantillon">Nombre de fichiers à isoler dans un échantillon</param>
        Public Function ExporterInterfaceFacture(sDestinationPath As String, nbEchantillon As Integer) As ExportFactureResult

            If _Mode = ModeExportMuse.NonDefini Then
                Throw New InvalidOperationException("L'export 'Interface Facture' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> n'est pas défini !")
            End If

            If (_Mode = ModeExportMuse.DemandeFacturation) And _DemFact Is Nothing Then
                Throw New InvalidOperationException("L'export 'Interface Facture' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> est défini sur <DemandeFacturation> et l'objet à traiter n'est pas initialisé !")
            End If

            If (_Mode = ModeExportMuse.Bordereau) And _Bord Is Nothing Then
                Throw New InvalidOperationException("L'export 'Interface Facture' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> est défini sur <Bordereau> et l'objet à traiter n'est pas initialisé !")
            End If

            ' Products are checked before anything is written. InternalExporterInterfaceFacture
            ' then checks the tiers. Either refusal returns Nothing, and no file is created.
            Select Case _Mode
                Case ModeExportMuse.DemandeFacturation
                    If Not ValiderProduits(_DemFact.Factures, _DemFact.Annee) Then Return Nothing
                    Return InternalExporterInterfaceFacture(_DemFact, sDestinationPath, True, nbEchantillon)
                Case ModeExportMuse.Bordereau
                    If Not ValiderProduits(_Bord.Factures, _Bord.AnneeCampagne) Then Return Nothing
                    Return InternalExporterInterfaceFacture(_Bord, sDestinationPath, True, nbEchantillon)
                Case ModeExportMuse.NonDefini
                    Throw New InvalidOperationException("L'export 'Interface Facture' ne peut se faire car le mode d'initialisation <{0}> de la classe <ExportMuse> n'est pas géré !".ToFormatInvariant([Enum].GetName(GetType(ModeExportMuse), _Mode)))
                Case ModeExportMuse.NettoyageTiersMuse
                    Throw New InvalidOperationException("L'export 'Interface Facture' ne peut se faire car le mode d'initialisation <{0}> de la classe <ExportMuse> n'est pas géré !".ToFormatInvariant([Enum].GetName(GetType(ModeExportMuse), _Mode)))
                Case Else
                    Throw New InvalidOperationException("L'export 'Interface Facture' ne peut se faire car le mode d'initialisation <{0}> de la classe <ExportMuse> n'est pas géré !".ToFormatInvariant([Enum].GetName(GetType(ModeExportMuse), _Mode)))
            End Select

        End Function

        ''' <summary>
        ''' All files are built in a temp_zip folder under the destination, zipped, and then
        ''' deleted. Two exports into the same destination at the same time would share this folder.
        ''' </summary>
        Private Function InternalExporterInterfaceFacture(lotExport As IExportableFacturation, sDestinationPath As String, bAvecFichierTiers As Boolean, nbEchantillon As Integer) As ExportFactureResult

            If Not ValiderTiers() Then Return Nothing

            ' Création des fichiers d'exports.
            Dim res As New TiersResult
            ' Etape 1 : initialisation des fichiers contenu dans le zip final.
            Dim sTemp As String = sDestinationPath & "\temp_zip"
            Directory.CreateDirectory(sTemp)
            Directory.CreateDirectory(sTemp & "\{0} premiers".ToFormatInvariant(nbEchantillon))
            Directory.CreateDirectory(sTemp & "\reste")
            Directory.CreateDirectory(sTemp & "\Nettoyage des tiers")

            Dim fi_Factu_Tiers As New FileInfo(sTemp & "\MS_TIERS.TXT") ' Fichier contenant l'ensemble des tiers.
            Dim fi_Factu As New FileInfo(sTemp & "\FACTU.TXT") ' Fichier contenant l'ensemble des factures à exporter.

            Dim fi_Factu_Tiers_Echant As New FileInfo(sTemp & "\{0} premiers\MS_TIERS.TXT".ToFormatInvariant(nbEchantillon)) ' Fichier contenant les tiers à intégrer en premier pour vérification.
            Dim fi_Factu_Echant As New FileInfo(sTemp & "\{0} premiers\FACTU.TXT".ToFormatInvariant(nbEchantillon)) ' Fichier contenant les articles de facture à intégrer en premier pour vérification.
            Dim fi_Factu_Pdf_Echant As New FileInfo(sTemp & "\{0} premiers\Liste de vérification - Echantillon.pdf".ToFormatInvariant(nbEchantillon)) ' Fichier contenant le Pdf de vérification de la facture pour les échantillons

            Dim fi_Factu_Tiers_Reste As New FileInfo(sTemp & "\reste\MS_TIERS.TXT") ' Fichier contenant les tiers à intégrer en seconde phase après vérification.
            Dim fi_Factu_Reste As New FileInfo(sTemp & "\reste\FACTU.TXT") ' Fichier contenant les articles de facture à intégrer en seconde phase après vérification.

            Dim fi_Factu_Xls As New FileInfo(sTemp & "\Liste factures {0}.xls".ToFormatInvariant(lotExport.LibelleCompletLot)) ' Fichier Excel contenant les infos de base sur les factures traitées
            Dim fi_Factu_Pdf As New FileInfo(sTemp & "\{0}.pdf".ToFormatInvariant(lotExport.LibelleCompletLot)) ' Fichier PDF contenant l'état à joindre à la compta.

            Dim sNomFichierAExporter As String

            ' Etape 2 : constitution de l'échantillon.
            lotExport.BuildEchantillon(nbEchantillon)

            ' Etape 3 : génération des fichiers de tiers.
            If bAvecFichierTiers Then
                ' When there is a sample, the tiers are written as two files, for the first
                ' invoices and for the rest. Both must pass, and the external tiers of both are
                ' kept for the warning in the e-mail.
                If lotExport.HasEchantillon Then
                    Dim resEchant As TiersResult = ExporterFichierTiers(ModeFichierTiersMuse.MajCreation, lotExport.ComptabiliteLot, lotExport.Echantillon.FacturesLot, fi_Factu_Tiers_Echant.FullName, False)
                    Dim resReste As TiersResult = ExporterFichierTiers(ModeFichierTiersMuse.MajCreation, lotExport.ComptabiliteLot, lotExport.ResteEchantillon.FacturesLot, fi_Factu_Tiers_Reste.FullName, False)
                    If resEchant.Passed = False Or resReste.Passed = False Then GoTo ErreurExport
                    res.AddTiersExterne(resEchant)
                    res.AddTiersExterne(resReste)
                    res.SetResultOK()
                Else
                    Dim resTiers As TiersResult = ExporterFichierTiers(ModeFichierTiersMuse.MajCreation, lotExport.ComptabiliteLot, lotExport.FacturesLot, fi_Factu_Tiers.FullName, False)
                    If resTiers.Passed = False Then GoTo ErreurExport
                    res.AddTiersExterne(resTiers)
                    res.SetResultOK()
                End If

            End If

            ' Etape 4 : génération des fichiers de facture.
            If lotExport.HasEchantillon Then
                If ExporterFichierFacture(lotExport.Echantillon.FacturesLot, lotExport.Echantillon.DateLotMuse, lotExport.Echantillon.AnneeComptable, fi_Factu_Echant.FullName) = False Then GoTo ErreurExport
                If ExporterFichierFacture(lotExport.ResteEchantillon.FacturesLot, lotExport.ResteEchantillon.DateLotMuse, lotExport.ResteEchantillon.AnneeComptable, fi_Factu_Reste.FullName) = False Then GoTo ErreurExport
            Else
                If ExporterFichierFacture(lotExport.FacturesLot, lotExport.DateLotMuse, lotExport.AnneeComptable, fi_Factu.FullName) = False Then GoTo ErreurExport
            End If

            ' Etape 5 : Génération de l'état spécifique de la liste et du fichier de synthèse Excel pour la comptabilité.
            Dim prit_default As New PrinterSettings

            If lotExport.TypeBaseLot = TypeLotExportFacturation.DemandeFacturation Then
                Dim demFact As DemandeFacturation = DirectCast(lotExport, DemandeFacturation)
                Dim export As New DemFactListeComptaVersXls(fi_Factu_Xls.FullName, demFact)
                export.CreateFile()

                ' The default printer's name is passed to the report even though its output here
                ' is a PDF file.
                Using listeEtat As New Lordaren.Facturation.Editions.Etats.ListeDemandeFacturation(demFact, prit_default.PrinterName, 1, "M", False)
                    listeEtat.ImprimerPdf(fi_Factu_Pdf.FullName)
                End Using

                Dim demFactEchant As DemandeFacturation = DirectCast(demFact.Echantillon, DemandeFacturation)
                If lotExport.HasEchantillon Then
                    Using listeEtatEchant As New Lordaren.Facturation.Editions.Etats.ListeDemandeFacturation(demFactEchant, prit_default.PrinterName, 1, "M", False)
                        listeEtatEchant.ImprimerPdf(fi_Factu_Pdf_Echant.FullName)
                    End Using
                End If

            Else
                Dim bord As Bordereau = DirectCast(lotExport, Bordereau)

                Dim export As New BordereauListeComptaVersXls(fi_Factu_Xls.FullName, bord)
                export.CreateFile()

                Using listeEtat As New Lordaren.Facturation.Editions.Etats.BordereauEtat(bord, prit_default.PrinterName, 1, "O", False)
                    listeEtat.ImprimerPdf(fi_Factu_Pdf.FullName)
                End Using

                Dim bordEchant As Bordereau = DirectCast(bord.Echantillon, Bordereau)
                If lotExport.HasEchantillon Then
                    Using listeEtatEchant As New Lordaren.Facturation.Editions.Etats.BordereauEtat(bordEchant, prit_default.PrinterName, 1, "O", False)
                        listeEtatEchant.ImprimerPdf(fi_Factu_Pdf_Echant.FullName)
                    End Using
                End If
            End If

            ' Etape 6 : création du fichier ZIP final.

            sNomFichierAExporter = If(lotExport.TypeBaseLot = TypeLotExportFacturation.DemandeFacturation,
                If(lotExport.TypeFactureLot = "F"c, sDestinationPath & "\Edition de titres - " & lotExport.LibelleCompletLot & ".zip", sDestinationPath & "\Prelevement automatique - " & lotExport.LibelleCompletLot & ".zip"),
                sDestinationPath & "\Bordereau {0} - {1}.zip".ToFormatInvariant(lotExport.LibelleTypeLot, lotExport.LibelleCompletLot))
            ' ZipArchiveMode.Create does not open an existing file, so an archive left by a
            ' previous run with the same name is removed first.
            If File.Exists(sNomFichierAExporter) Then File.Delete(sNomFichierAExporter)
            Using baseZip As ZipArchive = ZipFile.Open(sNomFichierAExporter, ZipArchiveMode.Create)
                ' Inclusion dans l'archive zip des fichiers Tiers s'ils existent.
                If fi_Factu_Tiers_Echant.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Tiers_Echant.FullName, "{0} premiers\{1}".ToFormatInvariant(nbEchantillon, fi_Factu_Tiers_Echant.Name))
                If fi_Factu_Tiers_Reste.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Tiers_Reste.FullName, "reste\{0}".ToFormatInvariant(fi_Factu_Tiers_Reste.Name))
                If fi_Factu_Tiers.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Tiers.FullName, fi_Factu_Tiers.Name)

                ' Inclusion dans l'archive zip des fichiers Factures s'ils existent.
                If fi_Factu_Echant.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Echant.FullName, "{0} premiers\{1}".ToFormatInvariant(nbEchantillon, fi_Factu_Echant.Name))
                If fi_Factu_Reste.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Reste.FullName, "reste\{0}".ToFormatInvariant(fi_Factu_Reste.Name))
                If fi_Factu_Pdf_Echant.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Pdf_Echant.FullName, "{0} premiers\{1}".ToFormatInvariant(nbEchantillon, fi_Factu_Pdf_Echant.Name))
                If fi_Factu.Exists Then baseZip.CreateEntryFromFile(fi_Factu.FullName, fi_Factu.Name)

                ' Inclusion dans l'archive zip des fichiers XLS et PDF
                If fi_Factu_Xls.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Xls.FullName, fi_Factu_Xls.Name)
                If fi_Factu_Pdf.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Pdf.FullName, fi_Factu_Pdf.Name)
            End Using

            UserMessage.MessageInformation("Fin d'extraction de fichier MUSE", "L'extraction des fichiers MUSE s'est terminée avec succès." & Environment.NewLine & "Le fichier '{0}' a été créé.", sNomFichierAExporter)
            GoTo Nettoyage

' This is reached by GoTo from any failed step. The archive is skipped, and the empty name makes
' the method return Nothing after cleanup.
ErreurExport:
            sNomFichierAExporter = String.Empty
            UserMessage.MessageCritical("Erreur dans l'extraction du fichier MUSE", "L'export vers Muse va s'arrêter car une erreur s'est produite dans le traitement.")

' Cleanup runs after both success and failure. The recursive delete also removes the subfolders
' created at the start.
Nettoyage:
            ' Nettoyage des fichiers temporaires.
            If fi_Factu_Tiers.Exists Then fi_Factu_Tiers.Delete()
            If fi_Factu_Tiers_Echant.Exists Then fi_Factu_Tiers_Echant.Delete()
            If fi_Factu_Tiers_Reste.Exists Then fi_Factu_Tiers_Reste.Delete()

            If fi_Factu.Exists Then fi_Factu.Delete()
            If fi_Factu_Echant.Exists Then fi_Factu_Echant.Delete()
            If fi_Factu_Reste.Exists Then fi_Factu_Reste.Delete()
            If fi_Factu_Xls.Exists Then fi_Factu_Xls.Delete()
            If fi_Factu_Pdf.Exists Then fi_Factu_Pdf.Delete()

            If fi_Factu_Pdf_Echant.Exists Then fi_Factu_Pdf_Echant.Delete()

            If Directory.Exists(sTemp) Then Directory.Delete(sTemp, True)

            If String.IsNullOrEmpty(sNomFichierAExporter) Then Return Nothing
            ' The returned list holds the tiers found only as external Muse tiers.
            ' EnvoyerMailFichierExport lists them in the mail as tiers to recover in Muse before
            ' import.
            Return If(res Is Nothing, New ExportFactureResult(New FileInfo(sNomFichierAExporter), Nothing), New ExportFactureResult(New FileInfo(sNomFichierAExporter), res.TiersExternes))

        End Function

        ''' <summary>
        ''' Exporte les articles des <see cref="Facture">factures</see> d'une <see cref="DemandeFacturation">demande de facturation</see> ou d'un <see cref="Bordereau">bordereau</see> dans un fichier au
        ''' format "Interface Facture" utilisable par MUSE.
        ''' </summary>
        ''' <param name="factures">Représente la liste des <see cref="Facture">factures</see> dont on veut exporter les articles dans le fichier spécifié.</param>
        ''' <param name="dtCreation">Détermine la <see cref="Date">date de création de la demande de facturation ou du bordereau</see> rattaché aux factures à exporter.</param>
        ''' <param name="exercice">Définit l'<see cref="Annee">exercice</see> des factures à exporter.</param>
        ''' <param name="factureFileName">Fichier de destination du fichier d'export. Attention, il faut que le fichier n'ait pas été précédemment créé !</param>
        Private Shared Function ExporterFichierFacture(factures As FactureCollection, dtCreation As DateOnly, exercice As Annee, factureFileName As String) As Boolean
            Try
                ' Exporter les données selon le besoin.
                If factures.Count <= 0 Then Return True
                Dim sLigneArticle As String

                ' On .NET 8, Encoding.Default is UTF-8. Widths are counted in characters, so an
                ' accented character takes two bytes in the file.
                Using swFacture As New StreamWriter(factureFileName, False, Encoding.Default)
                    For Each fact As Facture In factures
                        For Each article As Article In fact.Articles
                            sLigneArticle = GetLigneArticle(fact, article, dtCreation, exercice)

                            ' One article without a line stops this file. The file already written
                            ' is left for the caller's cleanup to delete.
                            If String.IsNullOrEmpty(sLigneArticle) Then
                                UserMessage.MessageCritical("Erreur dans l'extraction du fichier MUSE", "L'export des factures pour le tiers <{0}> n'a pas pu se faire suite à une anomalie détectée dans la génération de la ligne d'article.", fact.Tiers.NumeroTiers)
                                Return False
                            End If

                            ' Ajout de la ligne article dans le fichier de facture d'export si possible.
                            If (String.IsNullOrEmpty(sLigneArticle) = False) Then swFacture.WriteLine(sLigneArticle)
                        Next
                    Next

                    swFacture.Flush()
                End Using

            Catch ex As IOException
                UserMessage.MessageException(ex)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Passed stays False until SetResultOK is called, so every early Return in the exporters
        ''' reports a failure. External tiers are gathered here across several calls; Nothing
        ''' entries are dropped and duplicates are kept.
        ''' </summary>
        Private NotInheritable Class TiersResult

            Private _Result As Boolean
            Private _File As FileInfo
            Private _TiersExternes As TiersExterneMuseCollection

            Public Sub New()
                _Result = False
                _TiersExternes = TiersExterneMuseCollection.NewInstance
            End Sub

            Public ReadOnly Property Passed As Boolean
                Get
                    Return _Result
                End Get
            End Property

            Public ReadOnly Property TiersExternes As TiersExterneMuseCollection
                Get
                    Return _TiersExternes
                End Get
            End Property

            Public ReadOnly Property File As FileInfo
                Get
                    Return _File
                End Get
            End Property

            Public Sub SetResultOK()
                _Result = True
            End Sub

            Public Sub SetFile(fichier As FileInfo)
                _File = fichier
            End Sub

            Public Sub AddTiersExterne(res As TiersResult)
                If res IsNot Nothing Then
                    For Each tiersExt As TiersExterneMuse In res.TiersExternes
                        AddTiersExterne(tiersExt)
                    Next
                End If
            End Sub

            Public Sub AddTiersExterne(ti As TiersExterneMuse)
                ' Exclusion de tiers non définis.
                If ti Is Nothing Then Return
                ' Ajout du tiers.
                TiersExternes.Add(ti)
            End Sub
        End Class

        ''' <summary>
        ''' This writes one line per distinct Octagri code, ordered by that code. It returns a
        ''' failing result if an enterprise cannot be loaded, if one code has invoices with
        ''' different discount rates, or if a tiers exists neither as a Muse tiers nor as an
        ''' external tiers.
        ''' </summary>
        Private Shared Function ExporterFichierTiers(mode As ModeFichierTiersMuse, compta As Comptabilite, factures As FactureCollection, tiersFileName As String, eraseRemiseClient As Boolean) As TiersResult

            Dim res As New TiersResult

            ' Validation des paramètres d'entrée.
            If compta Is Nothing Then
                UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "La comptabilité sur laquelle est faite l'extration n'est pas définie.")
                Return res
            End If
            If factures Is Nothing Then
                UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "La listes des factures sur laquelle est faite l'extration n'est pas définie.")
                Return res
            End If
            If String.IsNullOrEmpty(tiersFileName) Then
                UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "Le nom de fichier pour l'extraction n'est pas défini.")
                Return res
            End If

            ' 1. Liste des tiers des factures du bordereau avec leur taux de remise et contrôle de l'unicité de chaque tiers.
            Dim tiersOctagri As New Dictionary(Of String, EntrepriseOctagri)
            Dim taux As New Dictionary(Of String, Decimal)
            Dim entreprise As EntrepriseOctagri
            For Each fact As Facture In factures
                ' 1.1 : chargement du tiers depuis Octagri.
                Dim code As String = fact.Tiers.CodeOctagri
                If Not tiersOctagri.ContainsKey(code) Then
                    entreprise = EntrepriseOctagri.LoadCodeOctagri(code)
                    If entreprise Is Nothing Then
                        UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "L'export vers Muse va s'arrêter car un tiers n'a pas pû être chargé correctement.")
                        Return res
                    End If
                    tiersOctagri.Add(code, entreprise)
                End If

                ' 1.2 : contrôle de l'unicité du taux de remise du tiers.
                If Not taux.ContainsKey(code) Then
                    taux.Add(code, fact.TauxRemiseFacture)
                Else
                    ' All invoices of one tiers in a lot must share the same discount rate,
                    ' because the tiers line carries a single rate.
                    If taux(code) <> fact.TauxRemiseFacture Then
                        UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "L'export vers Muse va s'arrêter car le tiers '{0}' a plusieures factures dans ce lot dont le taux de remise n'est pas identique.", code)
                        Return res
                    End If
                End If
            Next

            ' 2. Chargement des références Muse pour les tiers collectés
            Dim colTiersOctagri As IEnumerable(Of EntrepriseOctagri) = From ent In tiersOctagri.Values Select ent
            Dim colTiersMuse As EntrepriseOctagriCollection = EntrepriseOctagriCollection.NewInstance(colTiersOctagri.OrderBy(Function(ent) ent.CodeOctagri))

            ' 3. Génération du fichier à fournir à Muse.
            Try
                Dim compteurTiers As Integer = 0
                Dim result As Boolean = False
                If (colTiersMuse.Count > 0) Then
                    Using swTiers As New StreamWriter(tiersFileName, False, Encoding.Default)
                        Dim ligneTiers As String
                        For Each ent As EntrepriseOctagri In colTiersMuse

                            ' Récupération et Validation du tiers Muse.
                            Dim tiersMuseEnt As TiersMuse = ent.GetTiersMuse(compta)
                            If tiersMuseEnt Is Nothing Then
                                Dim TiersExterne As TiersExterneMuse = ent.GetTiersExterneMuse(compta)
                                If TiersExterne Is Nothing Then
                                    UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "L'export vers Muse va s'arrêter car un tiers ({0}) n'a pas pû être chargé correctement depuis la base Muse.", ent.CodeOctagri)
                                    ' Here result set to True means failure. The loop goes on so
                                    ' that every missing tiers is reported, then the finished file
                                    ' is followed by a return without SetResultOK.
                                    result = True
                                Else
                                    res.AddTiersExterne(TiersExterne)
                                End If
                            Else
                                ' Constitution de la ligne à exporter vers MUSE.
                                ligneTiers = String.Empty
                                ' Only tiers with a non-zero rate get a line. With
                                ' eraseRemiseClient set, those same tiers are written with a rate
                                ' of 0 instead of their own.
                                If taux(ent.CodeOctagri) <> 0 Then
                                    ligneTiers = If(eraseRemiseClient, tiersMuseEnt.GetLigneTiers(mode, 0), tiersMuseEnt.GetLigneTiers(mode, taux(ent.CodeOctagri)))
                                End If

                                ' Ajout de la ligne tiers dans le fichier d'export.
                                If (String.IsNullOrEmpty(ligneTiers) = False) Then
                                    swTiers.WriteLine(ligneTiers)
                                    compteurTiers += 1
                                End If
                            End If
                        Next

                        swTiers.Flush()
                    End Using
                    ' A file with no line is deleted so that no empty MS_TIERS.TXT reaches the
                    ' archive.
                    If compteurTiers = 0 Then File.Delete(tiersFileName)

                    If result Then Return res
                End If
            Catch ioE As IOException
                UserMessage.MessageException(ioE)
                Return res
            End Try

            res.SetResultOK()
            Return res
        End Function

        ''' <summary>
        ''' Every tiers in the collection is written with the same discount. A Nothing entry stops
        ''' the file partway and returns a failing result. An empty collection writes no file but
        ''' passes.
        ''' </summary>
        Private Shared Function ExporterFichierTiers(mode As ModeFichierTiersMuse, colTiers As TiersMuseCollection, tiersFileName As String, remiseClient As Decimal) As TiersResult

            Dim res As New TiersResult

            ' Validation des paramètres d'entrée.
            If colTiers Is Nothing Then
                UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "La listes des tiers Muse sur laquelle est faite l'extration n'est pas définie.")
                Return res
            End If
            If String.IsNullOrEmpty(tiersFileName) Then
                UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "Le nom de fichier pour l'extraction n'est pas défini.")
                Return res
            End If

            ' Génération du fichier à fournir à Muse.
            Try
                If (colTiers.Count > 0) Then

                    Using swTiers As New StreamWriter(tiersFileName, False, Encoding.Default)
                        Dim ligneTiers As String
                        For Each tiersMuseEnt As TiersMuse In colTiers

                            ' Validation du tiers Muse.
                            If tiersMuseEnt Is Nothing Then
                                UserMessage.MessageCritical("Erreur dans l'extraction des tiers", "L'export vers Muse va s'arrêter car un tiers n'a pas pû être chargé correctement depuis la base Muse.")
                                Return res
                            End If

                            ' Constitution de la ligne à exporter vers MUSE.
                            ligneTiers = tiersMuseEnt.GetLigneTiers(mode, remiseClient)

                            ' Ajout de la ligne tiers dans le fichier d'export.
                            If (String.IsNullOrEmpty(ligneTiers) = False) Then swTiers.WriteLine(ligneTiers)
                        Next

                        swTiers.Flush()
                    End Using
                End If

            Catch ioE As IOException
                UserMessage.MessageException(ioE)
                Return res

            End Try

            res.SetResultOK()
            Return res
        End Function

        ''' <summary>
        ''' Exporte l'intégralité des encaissements présents dans le <see cref="Bordereau">bordereau</see> sélectionné, dans un fichier au format "Interface Encaissement" utilisable par MUSE.
        ''' </summary>
        ''' <param name="sDestinationPath">Fichier de destination du fichier d'export. Attention, il faut que le fichier n'ait pas été précédemment créé !</param>
        Public Function ExporterInterfaceEncaissements(sDestinationPath As String) As FileInfo

            If _Mode = ModeExportMuse.NonDefini Then
                Throw New InvalidOperationException("L'export 'Interface Encaissement' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> n'est pas défini !")
            End If

            ' The payments export is available only for a bordereau, because only a bordereau
            ' carries payments here.
            If _Mode <> ModeExportMuse.Bordereau Then
                Throw New InvalidOperationException("L'export 'Interface Encaissement' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> est défini sur un autre mode que <Bordereau> !")
            End If

            If (_Mode = ModeExportMuse.Bordereau) And _Bord Is Nothing Then
                Throw New InvalidOperationException("L'export 'Interface Encaissement' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> est défini sur <Bordereau> et l'objet à traiter n'est pas initialisé !")
            End If

            Dim sFichierEncaissements As String = sDestinationPath & "\MS_ENCAI.TXT"

            If Not InternalExporterInterfaceEncaissements(sFichierEncaissements) Then Return Nothing

            Return New FileInfo(sFichierEncaissements)
        End Function

        Private Function InternalExporterInterfaceEncaissements(encaissementFileName As String) As Boolean

            ' Collection numbers start at 1 and grow only when a line is written, so the numbers
            ' in the file stay consecutive.
            Dim numRecouvrement As Integer = 1

            ' Supression du fichier d'encaissement s'il existe.
            If File.Exists(encaissementFileName) Then File.Delete(encaissementFileName)

            Dim ligneFacture As String
            Try
                ' The guard tests the invoices, not the payments. With no invoice, no file is
                ' written and False is returned, so the caller returns Nothing.
                If _Bord.Factures.Count > 0 Then
                    Using swFacture As New StreamWriter(encaissementFileName, False, Encoding.Default)
                        ' Payments are written in validation-date order, which fixes the
                        ' collection number each one receives.
                        For Each pai As Paiement In _Bord.Paiements.OrderBy(Function(p) p.DateValidation)

                            ' récupération de la ligne d'encaissement de la facture.
                            ligneFacture = GetLigneEncaissement(pai.Facture, numRecouvrement)

                            If (String.IsNullOrEmpty(ligneFacture) = False) Then
                                swFacture.WriteLine(ligneFacture)
                                numRecouvrement += 1
                            End If
                        Next

                        swFacture.Flush()
                    End Using
                Else
                    Return False
                End If

            Catch ex As IOException
                UserMessage.MessageException(ex)
                UserMessage.MessageCritical("Erreur dans l'extraction du fichier MUSE", "L'export vers Muse va s'arrêter car une erreur s'est produite dans le traitement.")
                Return False
            End Try

            UserMessage.MessageInformation("Fin d'extraction de fichier MUSE", "L'extraction des fichiers MUSE s'est terminée avec succès." & Environment.NewLine & "Le fichier '{0}' a été créé.", encaissementFileName)
            Return True
        End Function

        Public Shared Function EnvoyerMailFichierExport(services As IServiceProvider, util As User, objetMail As String, corpsMail As String, pieceJointe As FileInfo, tiersAlerte As TiersExterneMuseCollection) As Boolean

            ' Vérification des paramètres de la fonction.
            ArgumentNullException.ThrowIfNull(services, NameOf(services))
            If util Is Nothing Then
                UserMessage.MessageCritical("Impossible de générer le mail !", "L'utilisateur courant du programme n'est' pas défini.")
                Return False
            End If
            If pieceJointe Is Nothing OrElse pieceJointe.Exists = False Then
                UserMessage.MessageCritical("Impossible de générer le mail !", "La pièce jointe à transmettre par mail n'est pas définie ou n'est plus accessible.")
                Return False
            End If

            Dim msgTiers As New StringBuilder
            If tiersAlerte IsNot Nothing AndAlso tiersAlerte.Count > 0 Then
                msgTiers.Append("<BR/><BR/><H2>Avertissement !</H2><BR/>Les tiers listés dans le tableau ci-dessous sont à récuperer dans Muse avant de faire l'import des factures dans MUSE :<BR/><BR/>")
                msgTiers.Append("<TABLE>")
                For Each ter As TiersExterneMuse In tiersAlerte
                    msgTiers.Append("<TR><TD>{0}</TD><TD>{1}</TD><TD>{2}</TD></TR>".ToFormatInvariant(ter.IdTiers, ter.RaisonSociale, ter.Commune))
                Next
                msgTiers.Append("</TABLE>")
            End If

            ' Chargement des paramètres systèmes.
            Dim appSettings As GestIpgRuntimeSettings = services.GetRequiredService(Of GestIpgRuntimeSettings)

            ' Définition de la liste des destinataires par défaut ainsi que d'éventuels destinataires à copier.
            Dim listeDest() As String = Nothing
            Dim mailDest As String
            ' In test mode only the designer's address receives the mail. The accounting list is
            ' not read at all.
            If (ApplicationContext.ModeTest Or appSettings.SiteExecution = SiteExecProg.Test) Then
                mailDest = appSettings.MailConcepteur
            Else
                ' COMPTA_DEST_MAIL is a ";"-separated list whose first address is the main
                ' recipient. An empty entry, such as one left by a trailing ";", makes MailAddress
                ' throw an exception that is not caught here.
                listeDest = RefParamDivers.GetTexteParam("COMPTA_DEST_MAIL").Split(";"c)
                mailDest = listeDest(0)
            End If

            ' Génération du mail.
            ' L'envoi se fait par SMTP, pas par EXCHANGE
            Try
                Using mailMsg As New MailMessage("robot@facturation.example", mailDest, objetMail,
                        "<HTML><STYLE type=""text/css""><!--BODY {font-family:Verdana} H1 {color:red; font-weight:bold; font-size:120%} TD {border: 1px solid black; padding: 5px} --></STYLE><BODY><H1>------ CECI EST UN MESSAGE GENERE AUTOMATIQUEMENT -------</H1><BR/></BR>" & corpsMail & msgTiers.ToString() & "<BR/><BR/>Cordialement,</BODY></HTML>")

                    ' The first address is already in To, so the Contains test keeps it from being
                    ' added twice.
                    If listeDest IsNot Nothing AndAlso listeDest.Length > 1 Then
                        For Each adr As String In listeDest
                            Dim tmp As New MailAddress(adr)
                            If mailMsg.To.Contains(tmp) = False Then mailMsg.To.Add(tmp)
                        Next
                    End If
                    Using pieceZip As New Attachment(pieceJointe.FullName, New ContentType("application/zip"))
                        With mailMsg
                            ' The current user is always copied, so an empty Courriel would fail
                            ' here.
                            .CC.Add(util.Courriel)
                            .IsBodyHtml = True
                            .Attachments.Add(pieceZip)

                            'Envoi du mail
                            Using smtp As SmtpClient = appSettings.ClientSmtp
                                smtp.Send(mailMsg)
                            End Using
                        End With
                    End Using
                End Using

                ' Afficher un MessageInformation pour informer que l'envoi de ce message à bien été effectué.
                UserMessage.MessageInformation("Mail envoyé !", "L'envoi du fichier d'export MUSE a bien été envoyé au service comptable." & Environment.NewLine & "Par ailleurs, une copie de ce message vous a été transmis pour information.")
                Return True

            Catch ex As SmtpException
                UserMessage.MessageException(ex)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Exporte la liste des tiers dans un fichier de mise à zero de la remise client au format "Interface Tiers" utilisable par MUSE.
        ''' </summary>
        ''' <param name="sDestinationPath">Fichier de destination du fichier d'export. Attention, il faut que le fichier n'ait pas été précédemment créé !</param>
        Public Function ExporterInterfaceTiers(sDestinationPath As String, nbEchantillon As Integer) As FileInfo

            If _Mode = ModeExportMuse.NonDefini Then
                Throw New InvalidOperationException("L'export 'Interface Tiers' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> n'est pas défini !")
            End If

            If _Mode <> ModeExportMuse.NettoyageTiersMuse Then
                Throw New InvalidOperationException("L'export 'Interface Tiers' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> n'est pas défini sur <NettoyageTiersMuse> !")
            End If

            If _Compta Is Nothing Then
                Throw New InvalidOperationException("L'export 'Interface Tiers' ne peut se faire car le mode d'initialisation de la classe <ExportMuse> est défini sur <NettoyageTiersMuse> et l'objet à traiter n'est pas initialisé !")
            End If

            Select Case _Mode
                Case ModeExportMuse.NettoyageTiersMuse
                    Dim res As TiersResult = InternalExporterInterfaceTiers(_Compta, sDestinationPath, nbEchantillon)
                    ' Nothing is returned unless the archive was created.
                    Return If(res IsNot Nothing AndAlso res.Passed, res.File, Nothing)
                Case Else
                    Throw New InvalidOperationException("L'export 'Interface Tiers' ne peut se faire car le mode d'initialisation <{0}> de la classe <ExportMuse> n'est pas géré !".ToFormatInvariant([Enum].GetName(GetType(ModeExportMuse), _Mode)))
            End Select

        End Function

        ''' <summary>
        ''' Every tiers that has a discount in this accounting is written with a discount of 0. No
        ''' such tiers means no file, and Nothing is returned.
        ''' </summary>
        Private Function InternalExporterInterfaceTiers(compta As Comptabilite, sDestinationPath As String, nbEchantillon As Integer) As TiersResult

            ' Création des fichiers d'exports.
            ' Etape 1 : initialisation des fichiers contenu dans le zip final.
            Dim sTemp As String = sDestinationPath & "\temp_zip"
            Dim res As New TiersResult

            ' Chargement des tiers Muse devant traiter la remise.
            Dim colTiers As TiersMuseCollection = TiersMuseCollection.LoadAvecRemise(compta)
            If colTiers Is Nothing OrElse colTiers.Count = 0 Then
                UserMessage.MessageCritical("Pas de tiers à mettre à jour", "L'extration d'un fichier de mise à zero de la remise sur les tiers n'a pas abouti car aucun tiers ne comporte de remise pour la comptabilité '{0}'.", _Compta.IdComptabilite)
                Return Nothing
            End If

            Directory.CreateDirectory(sTemp)
            Directory.CreateDirectory(sTemp & "\{0} premiers".ToFormatInvariant(nbEchantillon))
            Directory.CreateDirectory(sTemp & "\reste")

            Dim fi_Factu_Tiers As New FileInfo(sTemp & "\MS_TIERS.TXT")
            Dim fi_Factu_Tiers_Echant As New FileInfo(sTemp & "\{0} premiers\MS_TIERS.TXT".ToFormatInvariant(nbEchantillon))
            Dim fi_Factu_Tiers_Reste As New FileInfo(sTemp & "\reste\MS_TIERS.TXT")

            ' Etape 2 : constitution de l'échantillon.
            Dim colEchant As TiersMuseCollection = TiersMuseCollection.NewInstance
            Dim colReste As TiersMuseCollection = TiersMuseCollection.NewInstance
            Dim sNomFichierAExporter As String
            ' A sample is made only when n is positive and there are at least n tiers. For
            ' example, with n = 10 and 25 tiers, the first 10 go to the sample and 15 to the rest;
            ' with 8 tiers, all go to a single file.
            If colTiers.Count >= nbEchantillon And nbEchantillon > 0 Then
                For Each tiersMuse As TiersMuse In colTiers
                    If colEchant.Count < nbEchantillon Then
                        colEchant.Add(tiersMuse)
                    Else
                        colReste.Add(tiersMuse)
                    End If
                Next
            End If

            ' Etape 3 : génération des fichiers.
            If colEchant.Count > 0 Then
                Dim resEchant As TiersResult = ExporterFichierTiers(ModeFichierTiersMuse.MajCreation, colEchant, fi_Factu_Tiers_Echant.FullName, 0)
                ' When the tiers exactly fill the sample, the rest collection is empty. It then
                ' writes no file and still passes.
                Dim resReste As TiersResult = ExporterFichierTiers(ModeFichierTiersMuse.MajCreation, colReste, fi_Factu_Tiers_Reste.FullName, 0)
                If resEchant.Passed = False Or resReste.Passed = False Then GoTo ErreurExport
                res.AddTiersExterne(resEchant)
                res.AddTiersExterne(resReste)
            Else
                Dim resTiers As TiersResult = ExporterFichierTiers(ModeFichierTiersMuse.MajCreation, colTiers, fi_Factu_Tiers.FullName, 0)
                If resTiers.Passed = False Then GoTo ErreurExport
                res.AddTiersExterne(resTiers)
            End If

            ' Etape 4 : création du fichier ZIP final.
            sNomFichierAExporter = sDestinationPath & "\Nettoyage remise tiers - {0} - {1}.zip".ToFormatInvariant(_Compta.Libelle, Date.Now.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture))
            If File.Exists(sNomFichierAExporter) Then File.Delete(sNomFichierAExporter)

            Using baseZip As ZipArchive = ZipFile.Open(sNomFichierAExporter, ZipArchiveMode.Create)
                ' Inclusion dans l'archive zip des fichiers Tiers s'ils existent.
                If fi_Factu_Tiers_Echant.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Tiers_Echant.FullName, "{0} premiers\{1}".ToFormatInvariant(nbEchantillon, fi_Factu_Tiers_Echant.Name))
                If fi_Factu_Tiers_Reste.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Tiers_Reste.FullName, "reste\{0}".ToFormatInvariant(fi_Factu_Tiers_Reste.Name))
                If fi_Factu_Tiers.Exists Then baseZip.CreateEntryFromFile(fi_Factu_Tiers.FullName, fi_Factu_Tiers.Name)
            End Using

            UserMessage.MessageInformation("Fin d'extraction de fichier MUSE", "L'extraction des fichiers MUSE s'est terminée avec succès." & Environment.NewLine & "Le fichier '{0}' a été créé.", sNomFichierAExporter)
            GoTo Nettoyage

ErreurExport:
            sNomFichierAExporter = String.Empty
            UserMessage.MessageCritical("Erreur dans l'extraction du fichier MUSE", "L'export vers Muse va s'arrêter car une erreur s'est produite dans le traitement.")

Nettoyage:
            ' Nettoyage des fichiers temporaires.
            If fi_Factu_Tiers.Exists Then fi_Factu_Tiers.Delete()
            If fi_Factu_Tiers_Echant.Exists Then fi_Factu_Tiers_Echant.Delete()
            If fi_Factu_Tiers_Reste.Exists Then fi_Factu_Tiers_Reste.Delete()

            If Directory.Exists(sTemp) Then Directory.Delete(sTemp, True)

            ' The result passes only once the archive exists. Every failure path leaves the name
            ' empty and Passed False.
            If Not String.IsNullOrEmpty(sNomFichierAExporter) Then
                res.SetFile(New FileInfo(sNomFichierAExporter))
                res.SetResultOK()
            End If

            Return res
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Génère la ligne de l'article d'une facture au format "Interface Facture" utilisable par MUSE.
        ''' </summary>
        ''' <param name="fact">La <see cref="Facture">facture</see> concernée par l'article à exporter.</param>
        ''' <param name="art">L'<see cref="Article">article</see> de la facture à exporter.</param>
        Private Shared Function GetLigneArticle(fact As Facture, art As Article, dtCreaDemFact As DateOnly, exerciceDemFact As Annee) As String

            ' This builds one fixed-width line: every field has a set width and is followed by one
            ' space. An empty string is returned when a direct-debit invoice has no adhesion, or
            ' has no SEPA RIB from 2014 on. ExporterFichierFacture treats that empty string as a
            ' fatal error for the whole file.
            Dim sBuilder As New StringBuilder

            ' Recherche de l'adhésion au prélèvement automatique.
            Dim adhPrel As AdhesionPrelAuto = Nothing
            Dim tarif As TarifArticle = art.TarifArticle
            If (fact.TypeFacture = "P"c) Then adhPrel = fact.AdhesionPrelevement

            ' RG-INT-FACT-25 : en cas d'absence d'adhésion pour une facture de type PRELEVEMENT, on ne génère pas de ligne dans le fichier.
            If (adhPrel Is Nothing) And (fact.TypeFacture = "P"c) Then Return String.Empty
            Dim ribPrl As RibMuse = Nothing
            If adhPrel IsNot Nothing Then ribPrl = adhPrel.RibSepaMuse

            ' Spécificité des Rib pour les exercices 2014 et suivants : un Rib doit être présent.
            If (ribPrl Is Nothing) And (fact.TypeFacture = "P"c) And (exerciceDemFact >= 2014) Then Return String.Empty

            ' Décomposition des Observations de l'article sur 3 lignes de 50 caractères maximum.
            Dim observResult As Queue(Of String) = BaseExportFacture.SplitComment(art.Observations, 50, 3, " "c)

            'Etape 1 : définition de la ligne du tiers dans le fichier pour l'article.
            Dim tiersFact As Tiers = fact.Tiers
            ' Only a holder-type tiers puts its number in this first 9-character zone. Every other
            ' tiers leaves the zone blank but keeps its width.
            If tiersFact.NumeroTiers.TypeTiers = TypeTiersEnum.Detenteur Then
                sBuilder.Append(tiersFact.NumeroTiers.Numero.ToLimitedString(9, " "c))
                sBuilder.Append(" "c)
            Else
                sBuilder.Append(" "c, 9)
                sBuilder.Append(" "c)

            End If

            sBuilder.Append(tiersFact.CodeOctagri.ToLimitedString(15, " "c))
            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 9)
            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 5)
            sBuilder.Append(" "c)
            sBuilder.Append(tiersFact.NumeroTiers.Numero.ToLimitedString(8, " "c))
            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 1)
            sBuilder.Append(" "c)

            'Etape 2 : définition de la ligne de l'article dans le fichier.
            sBuilder.Append(fact.DateValeur.ToCustomString("ddMMyyyy").ToLimitedString(8, " "c))
            sBuilder.Append(" "c)

            ' Up to exercise 2013 the article is identified by its catalogue reference. From 2014
            ' it is identified by the technical identifier, which ValiderProduits checks against
            ' Octagri and Muse.
            If exerciceDemFact < 2014 Then
                sBuilder.Append(art.TarifArticle.CodeCatRefComplet.ToLimitedString(15, " "c))
            Else
                sBuilder.Append(art.TarifArticle.IdentifiantTechnique.ToLimitedString(15, " "c))
            End If
            sBuilder.Append(" "c)

            Dim ligneNombre As String = art.NombreElement.ToNumberInvariantStringWithoutThousandSeparator(3)
            ' Suppression des zéros après la virgule, et des virgules inutiles.
            While ligneNombre.Contains("."c) And (ligneNombre.EndsWith("0", StringComparison.Ordinal) Or ligneNombre.EndsWith(".", StringComparison.Ordinal))
                ligneNombre = ligneNombre.Substring(0, ligneNombre.Length - 1)
            End While

            ' The quantity field is 6 characters wide. A longer value throws rather than being
            ' cut, because a truncated quantity would shift every later field on the line.
            If ligneNombre.Length > 6 Then Throw New OverflowException("La quantité '{0}' convertie en texte de l'article n°{1} dépasse la zone de 6 caractères disponible dans le fichier d'export MUSE.".ToFormatInvariant(ligneNombre, art.IdArticle))
            sBuilder.Append(ligneNombre.PadLeft(6, "0"c))
            sBuilder.Append(" "c)

            Dim ligneMontant As String
            ' RG-INT-FACT-41-1 : en exercice 2014 et antérieur, intégration du prix unitaire HT de l'article si codification non exceptionnelle.
            ' RG-INT-FACT-41-2 : en exerciceDemFact 2015, intégration du prix unitaire HT de l'article si paramétré (flexibilité).
            Dim fillPxHT As Boolean = RefParamDivers.GetBooleanParam("EXP_MUSE_FILL_PX_HT")

            ' The unit price is written only for a tariff that EstAncienTarif reports as old for
            ' this creation date and exercise, or when the EXP_MUSE_FILL_PX_HT parameter is set.
            ' Otherwise the 13-character zone is left blank.
            If tarif.EstAncienTarif(dtCreaDemFact, exerciceDemFact) Or fillPxHT Then
                ' The unit price is written with 3 decimals and padded with spaces on the left,
                ' not with zeros. For example, 15.5 becomes "15.500", right-aligned in 13
                ' characters.
                ligneMontant = tarif.MontantUnitHT.ToNumberInvariantStringWithoutThousandSeparator(3)
                If ligneMontant.Length > 13 Then Throw New OverflowException("Le montant HT '{0}' converti en texte de l'article n°{1} dépasse la zone de 13 caractères disponible dans le fichier d'export MUSE.".ToFormatInvariant(ligneMontant, art.IdArticle))
                sBuilder.Append(ligneMontant.PadLeft(13, " "c))
            Else
                sBuilder.Append(" "c, 13)
            End If

            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 13)
            sBuilder.Append(" "c)

            ' For the CONT_LAIT service, all three observation zones are blank, whatever the
            ' article's observations contain.
            If fact.Prestation IsNot Nothing AndAlso fact.Prestation.CodePrestation = "CONT_LAIT" Then
                sBuilder.Append(" "c, 50)
            Else
                If observResult.Count > 0 Then
                    sBuilder.Append(observResult.Dequeue.ToLimitedString(50, " "c))
                Else
                    sBuilder.Append(" "c, 50)
                End If
            End If

            sBuilder.Append(" "c)

            If fact.Prestation IsNot Nothing AndAlso fact.Prestation.CodePrestation = "CONT_LAIT" Then
                sBuilder.Append(" "c, 50)
            Else
                If observResult.Count > 0 Then
                    sBuilder.Append(observResult.Dequeue.ToLimitedString(50, " "c))
                Else
                    sBuilder.Append(" "c, 50)
                End If
            End If

            sBuilder.Append(" "c)

            If fact.Prestation IsNot Nothing AndAlso fact.Prestation.CodePrestation = "CONT_LAIT" Then
                sBuilder.Append(" "c, 50)
            Else
                If observResult.Count > 0 Then
                    sBuilder.Append(observResult.Dequeue.ToLimitedString(50, " "c))
                Else
                    sBuilder.Append(" "c, 50)
                End If
            End If


            sBuilder.Append(" "c)
            sBuilder.Append(art.TarifArticleTypeSecteurTva.ToLimitedString(4, " "c))
            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 1)
            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 1)
            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 1)
            sBuilder.Append(" "c)

            'Etape 3 : définition du Rib en mode PRELEVEMENT AUTOMATIQUE en sortie dans le fichier TEXTE d'export.
            ' RG-INT-FACT-28-1 : en présence d'une facture de type PRELEVEMENT AUTOMATIQUE en exerciceDemFact 2013 et inférieur, intégration des éléments du RIB dans le fichier d'export texte.
            If ((fact.TypeFacture = "P"c) And (exerciceDemFact <= 2013)) Then
                sBuilder.Append(adhPrel.CodeBanque.ToLimitedString(5, " "c))
            Else
                sBuilder.Append(" "c, 5)
            End If

            sBuilder.Append(" "c)

            If ((fact.TypeFacture = "P"c) And (exerciceDemFact <= 2013)) Then
                sBuilder.Append(adhPrel.CodeGuichet.ToLimitedString(5, " "c))
            Else
                sBuilder.Append(" "c, 5)
            End If

            sBuilder.Append(" "c)

            If ((fact.TypeFacture = "P"c) And (exerciceDemFact <= 2013)) Then
                sBuilder.Append(adhPrel.NumCompte.ToLimitedString(11, " "c))
            Else
                sBuilder.Append(" "c, 11)
            End If

            sBuilder.Append(" "c)

            If ((fact.TypeFacture = "P"c) And (exerciceDemFact <= 2013)) Then
                sBuilder.Append(adhPrel.CleRib.ToLimitedString(2, " "c))
            Else
                sBuilder.Append(" "c, 2)
            End If

            sBuilder.Append(" "c)

            ' Nouveaux champs dans l'interface depuis 2014.
            If ((fact.TypeFacture = "P"c) And (exerciceDemFact >= 2014)) Then
                sBuilder.Append(ribPrl.NumeroRib.ToNumberFixedString(4))
            Else
                sBuilder.Append(" "c, 4)
            End If

            sBuilder.Append(" "c)

            If ((fact.TypeFacture = "P"c) And (exerciceDemFact <= 2013)) Then
                sBuilder.Append(adhPrel.Iban.ToLimitedString(34, " "c))
            Else
                sBuilder.Append(" "c, 2)
            End If

            sBuilder.Append(" "c)

            If ((fact.TypeFacture = "P"c) And (exerciceDemFact <= 2013)) Then
                sBuilder.Append(adhPrel.Bic.ToLimitedString(11, " "c))
            Else
                sBuilder.Append(" "c, 2)
            End If

            sBuilder.Append(" "c)
            sBuilder.Append(" "c, 5)

            Return sBuilder.ToString
        End Function

        ''' <summary>
        ''' Génère la ligne d'encaissement d'une facture au format "Interface Encaissement" utilisable par MUSE.
        ''' </summary>
        ''' <param name="fact">La <see cref="Facture">facture</see> concernée par l'encaissement à exporter.</param>
        ''' <param name="numRecouvrement">Le numéro de recouvrement du paiement.</param>
        Private Shared Function GetLigneEncaissement(fact As Facture, numRecouvrement As Integer) As String

            Dim sBuilder As New StringBuilder
            ' Each paid invoice must already carry a Muse title with an invoice number. This
            ' exception is not caught by the IOException handler, so it ends the export.
            If fact.HasTitre = False Then Throw New InvalidOperationException("La facture n°{0} doit avoir un numéro de titre rattaché.".ToFormatInvariant(fact.IdFacture))
            If String.IsNullOrEmpty(fact.TitreMuse.NumeroFacture) = True Then Throw New InvalidOperationException("La facture n°{0} doit avoir un titre rattaché qui comporte un numéro de facture.".ToFormatInvariant(fact.IdFacture))

            'Etape 1 :  Numéro de guichet - constante "00001".
            sBuilder.Append("00001")
            sBuilder.Append(" "c)

            ' Code du bareme - constante "01".
            sBuilder.Append("01")
            sBuilder.Append(" "c)

            ' Année comptable - on prend l'année actuelle.
            Dim x As New Annee(Date.Now)
            sBuilder.Append(x.Notation4Chiffres)
            sBuilder.Append(" "c)

            ' Catégorie d'opération - constante TI/RE.
            sBuilder.Append("RE")
            sBuilder.Append(" "c)

            'Etape 2 : Numéro de recouvrement sur 7 caractères.
            sBuilder.Append(numRecouvrement.ToNumberInvariantString.ToLimitedString(7, " "c))
            sBuilder.Append(" "c)

            ' Catégorie d'opération - constante RC TI/RE.
            sBuilder.Append("RC")
            sBuilder.Append(" "c)

            ' Date d'encaissement sur 8 caractères - on laisse vide
            sBuilder.Append(" "c, 8)
            sBuilder.Append(" "c)

            ' Mois courant sur 2 caractères.
            sBuilder.Append(Date.Now.Month.ToNumberInvariantString.ToLimitedString(2, " "c))
            sBuilder.Append(" "c)

            ' Date d'échéance sur 15 caractères - on laisse vide
            sBuilder.Append(" "c, 15)
            sBuilder.Append(" "c)

            'Etape 3 : Constante RT pour le rattachement de l'encaissement à un titre dans Muse.
            sBuilder.Append("RT")
            sBuilder.Append(" "c)

            'Etape 4 : Constante BU pour le rattachement de l'encaissement à un titre dans Muse.
            sBuilder.Append("BU")
            sBuilder.Append(" "c)

            'Etape 5 : Déclaration de l'année du titre indiquée dans Muse.
            sBuilder.Append(fact.AnneeTitre.Notation4Chiffres)
            sBuilder.Append(" "c)


            'Etape 6 : Constante OR pour préparer l'intégration des données de lettrage pour le rattachement de l'encaissement à un tiers/année.
            sBuilder.Append("OR")
            sBuilder.Append(" "c)

            'Etape 7 : Nature du rattachement de l'encaissement à un tiers/année - 1 caractère.
            sBuilder.Append(fact.TitreMuse.NatureTiers.ToLimitedString(1, " "c))
            sBuilder.Append(" "c)

            'Etape 8 : Déclaration du code tiers dans Muse auquel est rattaché l'encaissement sur 15 caractères.
            sBuilder.Append(fact.TitreMuse.CodeTiers.ToLimitedString(15, " "c))
            sBuilder.Append(" "c)

            'Etape 9 : Déclaration du numéro de facture dans Muse sur 20 caractères auquel est rattaché l'encaissement.
            sBuilder.Append(fact.TitreMuse.NumeroFacture.ToLimitedString(20, " "c))
            sBuilder.Append(" "c)

            'Etape 10 : Déclaration d'une éventuelle référence sur 20 caractères auquel est rattaché l'encaissement - on laisse vide
            sBuilder.Append(" "c, 20)
            sBuilder.Append(" "c)

            'Etape 11 : Déclaration d'un libellé se rapportant à l'encaissement sur 30 caractères - on laisse vide
            sBuilder.Append(" "c, 30)
            sBuilder.Append(" "c)

            'Etape 12 : Déclaration d'un libellé complémentaire se rapportant à l'encaissement sur 30 caractères - on laisse vide
            sBuilder.Append(" "c, 30)
            sBuilder.Append(" "c)

            'Etape 13 : Déclaration du montant dû TTC sur 17 caractères.
            Dim ligneMontant As String = fact.MontantTotal.ToNumberInvariantStringWithoutThousandSeparator(3)

            ' Suppression des zéros après la virgule, et des virgules inutiles.
            While ligneMontant.Contains("."c) And (ligneMontant.EndsWith("0", StringComparison.Ordinal) Or ligneMontant.EndsWith(".", StringComparison.Ordinal))
                ligneMontant = ligneMontant.Substring(0, ligneMontant.Length - 1)
            End While

            If ligneMontant.Length > 17 Then Throw New OverflowException("Le montant '{0}' converti en texte de la facture n°{1} dépasse la zone de 17 caractères disponible dans le fichier d'export MUSE.".ToFormatInvariant(ligneMontant, fact.IdFacture))
            sBuilder.Append(ligneMontant.PadLeft(17, "0"c))
            sBuilder.Append(" "c)

            'Etape 14 : Déclaration de la devise de l'encaissement - constante "EUR".
            sBuilder.Append("EUR")
            sBuilder.Append(" "c)

            'Etape 15 : Déclaration du montant dû HT - on laisse vide
            sBuilder.Append(" "c, 10)
            sBuilder.Append(" "c)

            'Etape 16 : Déclaration du montant dû TVA - on laisse vide
            sBuilder.Append(" "c, 10)
            sBuilder.Append(" "c)

            Return sBuilder.ToString
        End Function

#End Region

        ''' <summary>
        ''' This value decides which public exports an instance accepts; see _Mode.
        ''' </summary>
        Private Enum ModeExportMuse As Integer
            NonDefini = 0
            DemandeFacturation = 1
            Bordereau = 2
            NettoyageTiersMuse = 3
        End Enum

    End Class

End Namespace
