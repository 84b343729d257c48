' Prints a billing request in two phases: cover pages first, then detail pages. The cover pages
' carry the general characteristics, the accounting allocation table and the tariff recap, and
' each detail page holds framed, unsplit invoice blocks. _Factures, _Imputations and
' _Tarifications, which every later step reads, are assigned only by CheckDataIsValid.
' InternalCalculNombrePages repeats the heights used by the drawing routines to predict the page
' total, so a height changed in one place must be changed in the other. While printing,
' _TarifsOffset and _FactureOffset carry progress from page to page; OnDocumentBeginPrint resets
' both, and OnDocumentPrintPage picks the cover or detail layout from how many tariffs are already
' printed.
Imports System.Drawing
Imports System.Drawing.Printing
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Lordaren.Octagri.Objets
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions

Namespace Editions.Etats

    ''' <summary>
    ''' Report built on BaseComptabiliteEtat by overriding its print events; drawing goes through
    ''' helpers such as DrawString, DrawLine, PrintEntetePageGarde, PrintTarifications and
    ''' PrintBasDePage.
    ''' </summary>
    Public NotInheritable Class ListeDemandeFacturation
        Inherits BaseComptabiliteEtat

#Region "Private Fields"

        ''' <summary>
        ''' The billing request being printed; CheckDataIsValid rejects a Nothing value before any
        ''' other method reads it.
        ''' </summary>
        Private ReadOnly _DemFact As DemandeFacturation
        ''' <summary>
        ''' Invoices in printing order, rebuilt by CheckDataIsValid on each validation;
        ''' PrintPageDetail walks it by index from _FactureOffset.
        ''' </summary>
        Private _Factures As FactureCollection
        ''' <summary>
        ''' Accounting allocations of the request, drawn in the general block and measured by
        ''' GetHauteurTableauImputationComptables when space is reserved on the first cover page.
        ''' </summary>
        Private _Imputations As BilanImputationComptaDictionary

        ''' <summary>
        ''' Tariff values copied into a list so cover pages can resume printing at an index held in
        ''' _TarifsOffset.
        ''' </summary>
        Private _Tarifications As List(Of TarifArticleForStats)

        ''' <summary>
        ''' Chooses the invoice order: M or O sort by the tiers' Octagri code, P by net TTC amount
        ''' then tiers number; any other value makes CheckDataIsValid throw.
        ''' </summary>
        Private ReadOnly _ModeTransmission As String

        ''' <summary>
        ''' Index of the next invoice to print; it advances only after an invoice is drawn, so one
        ''' that does not fit is retried on the next page.
        ''' </summary>
        Private _FactureOffset As Integer
        ''' <summary>
        ''' Number of tariffs already printed on cover pages; while it is below the tariff count,
        ''' each new page is a cover page.
        ''' </summary>
        Private _TarifsOffset As Integer

        ''' <summary>
        ''' When set, the page count is 1 and the cover page reports no further pages, so later
        ''' cover pages and all detail pages are skipped.
        ''' </summary>
        Private ReadOnly _OnlyPageDeGarde As Boolean

        ''' <summary>
        ''' Height of the detail page header band; the same 50 is also reused below as a plain x
        ''' coordinate or column width.
        ''' </summary>
        Private Const _HEntetePage As Single = 50
        ''' <summary>
        ''' Height of one row; every invoice height computed by CalculateNbLignesForFacture is a
        ''' whole number of these.
        ''' </summary>
        Private Const _HLigne As Single = 30

        ''' <summary>
        ''' Height of the general block above the allocation table: its last row starts 160 below
        ''' the line under the title and is 30 high, ending at 190. Also reused as an x position and
        ''' width of 190.
        ''' </summary>
        Private Const _HCaractGeneralSansTableau As Single = 190

#End Region

        ''' <summary>
        ''' Defaults to postal mode P, so invoices are sorted by net TTC amount then tiers number.
        ''' Both constructors pass the same title, 20 and 40-unit margins to the base.
        ''' </summary>
        Public Sub New(demFact As DemandeFacturation, imprimante As String, nbCopies As Integer, bOnlyPageGarde As Boolean)
            MyBase.New("Demande de facturation",
                       False, 20,
                       New Margins(40, 40, 40, 40), imprimante, nbCopies)
            _DemFact = demFact
            _ModeTransmission = "P"
            _OnlyPageDeGarde = bOnlyPageGarde
        End Sub

        ''' <summary>
        ''' Same as the other constructor but with an explicit transmission mode, which is checked
        ''' only when CheckDataIsValid runs.
        ''' </summary>
        Public Sub New(demFact As DemandeFacturation, imprimante As String, nbCopies As Integer, modeTransmission As String, bOnlyPageGarde As Boolean)
            MyBase.New("Demande de facturation",
                       False, 20,
                       New Margins(40, 40, 40, 40), imprimante, nbCopies)
            _DemFact = demFact
            _ModeTransmission = modeTransmission
            _OnlyPageDeGarde = bOnlyPageGarde
        End Sub

#Region "Overrides"

        ''' <summary>
        ''' Returns False after prompting when there is no request or the request holds no invoice.
        ''' Otherwise it builds the invoice collection, allocations and tariff list that page
        ''' counting and printing read, rebuilding them from the request on each call.
        ''' </summary>
        Protected Overrides Function CheckDataIsValid() As Boolean
            If _DemFact Is Nothing OrElse _DemFact.Factures.Count = 0 Then
                PromptInfoNoElement()
                Return False
            End If

            ' A new collection on each call, so repeated validations do not accumulate invoices.
            _Factures = FactureCollection.NewInstance()
            Select Case _ModeTransmission
                Case "M", "O" ' Mail, OCTAGRI
                    ' Mail and Octagri modes order the invoices by the tiers' Octagri code.
                    _Factures.Fill(True, False, _DemFact.Factures.OrderBy(Function(f) f.Tiers.CodeOctagri))
                Case "P" ' Poste
                    ' Postal order: ascending net TTC amount, with ties broken by tiers number.
                    _Factures.Fill(True, False,
                                   From fact In _DemFact.Factures
                                   Order By fact.Net.Ttc, fact.NumeroTiers)
                Case Else
                    Throw New NotSupportedException($"Le mode de transmission '{_ModeTransmission}' n'est pas pris en charge.")
            End Select

            _Imputations = _DemFact.ImputationsComptables
            ' A list rather than the dictionary itself, so pages can resume at an index.
            _Tarifications = New List(Of TarifArticleForStats)(_DemFact.Tarifications.Values)

            ' Every tariff is initialised against the whole request before PrintTarifications
            ' draws it on the cover pages.
            For Each tarif In _Tarifications
                tarif.InitializePieceComptable(_DemFact)
            Next


            Return True
        End Function

        ''' <summary>
        ''' Predicts the page total from the heights the print routines use. Cover pages come from
        ''' how many tariff rows fit, and detail pages from placing whole invoices one after
        ''' another. A height changed in the layout code must also change here, or the announced
        ''' total will differ from the pages printed.
        ''' </summary>
        Protected Overrides Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Integer
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            Dim nbPagesPageGarde As Integer
            ' Starts at 1 because the first invoice always opens a detail page; each overflow adds
            ' one more.
            Dim nbPagesDetail As Integer = 1

            ' Fixed heights on the first cover page: header plus one row, the page header, the
            ' general block, the allocation table, a 20 spacing, the Muse settings row and the
            ' footer. What remains is shared by the tariff rows.
            Dim hauteurTarifPageGarde As Single = HauteurEntetePageGarde + _HLigne ' Entete
            hauteurTarifPageGarde += _HEntetePage ' Entete du bordereau
            hauteurTarifPageGarde += _HCaractGeneralSansTableau ' Caractéristiques générales
            hauteurTarifPageGarde += GetHauteurTableauImputationComptables(_Imputations)
            hauteurTarifPageGarde += 20 ' Petit espace
            hauteurTarifPageGarde += _HLigne ' Espace réglage Muse
            hauteurTarifPageGarde += HauteurPiedPage

            ' Tariff rows that fit on the first cover page, rounded down; for example, a 1000-high
            ' area with 640 reserved and 40 per tariff row gives 9.
            Dim nbTarifsPremierePage As Integer = CInt(Math.Floor((e.MarginBounds.Height - hauteurTarifPageGarde) /
                                                       GetHauteurTarification(TarificationPrintMode.Facturation)))
            ' Following cover pages skip the general block, so only the cover header, one row, the
            ' footer and the 20 the tariff table's title and frame add to its rows are reserved.
            Dim nbTarifsPageSuivante As Integer = CInt(Math.Floor((e.MarginBounds.Height - HauteurEntetePageGarde - _HLigne - HauteurPiedPage - 20) /
                                                       GetHauteurTarification(TarificationPrintMode.Facturation)))


            If _Tarifications.Count <= nbTarifsPremierePage Then
                nbPagesPageGarde = 1
            Else
                ' Tariffs left over for the following cover pages.
                Dim resteTarifAFairePassee As Integer = _Tarifications.Count - nbTarifsPremierePage

                ' Ceiling division. With 9 rows on the first page, 8 on each following page and 25
                ' tariffs, 16 remain: 16 Mod 8 = 0, so 1 + 2 = 3 pages. With 26 tariffs, 17
                ' remain, giving 1 + 2 + 1 = 4.
                If resteTarifAFairePassee Mod nbTarifsPageSuivante = 0 Then
                    nbPagesPageGarde = 1 + CInt(resteTarifAFairePassee / nbTarifsPageSuivante)
                Else
                    nbPagesPageGarde = 1 + (resteTarifAFairePassee \ nbTarifsPageSuivante) + 1
                End If

            End If


            ' Height left for invoices on a detail page between the header band and the footer;
            ' PrintPageDetail starts from the same value.
            Dim yAvailableOriginal As Single = e.MarginBounds.Height - _HEntetePage - HauteurPiedPage
            Dim yAvailable As Single = yAvailableOriginal

            For Each fact In _Factures
                ' Totals are recalculated before measuring, so GroupesTva is filled when
                ' CalculateNbLignesForFacture counts the VAT rows.
                fact.RecalculTotaux()
                Dim hauteurFact As Single = CalculateNbLignesForFacture(fact) * _HLigne

                ' Invoices are never split across pages: one that does not fit starts a new page,
                ' unless it is the first on its page, and its height is taken from the fresh page. For example, with 900 available and
                ' invoices of 300, 300 and 400, the third finds only 300 left. It opens a second
                ' detail page, leaving 500 there.
                If hauteurFact <= yAvailable OrElse yAvailable = yAvailableOriginal Then
                    yAvailable -= hauteurFact
                Else
                    yAvailable = yAvailableOriginal - hauteurFact
                    nbPagesDetail += 1
                End If
            Next

            ' Only-cover mode counts one page, which matches PrintPageDeGarde reporting no more
            ' pages in that mode.
            Return If(_OnlyPageDeGarde, 1, nbPagesPageGarde + nbPagesDetail)
        End Function

        ''' <summary>
        ''' Resets both paging cursors so each print or preview run starts again at the first tariff
        ''' and the first invoice.
        ''' </summary>
        Protected Overrides Sub OnDocumentBeginPrint(e As PrintEventArgs)
            _FactureOffset = 0
            _TarifsOffset = 0
        End Sub

        Protected Overrides Sub OnDocumentQueryPageSettings(e As QueryPageSettingsEventArgs)

        End Sub

        ''' <summary>
        ''' Cover pages come first until all tariffs are printed, then detail pages follow; with an
        ''' empty tariff list the first page printed is already a detail page.
        ''' </summary>
        Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
            If e Is Nothing Then Throw New NullReferenceException(NameOf(e))

            If _TarifsOffset < _Tarifications.Count Then
                PrintPageDeGarde(e)
            Else
                PrintPageDetail(e)
            End If

        End Sub

        Protected Overrides Sub OnDocumentEndPrint(e As PrintEventArgs)

        End Sub

#End Region


        ''' <summary>
        ''' Height of an invoice block in rows, matching PrintFacture: 3 rows for the identity area,
        ''' 1 header row plus one per article, 1 row for two 15 spacings, and the larger of the
        ''' 3-row totals block and the VAT table. For 4 articles and 2 VAT groups: 3 + 5 + 1 + 3 =
        ''' 12 rows, 360 units; with 3 groups, 13 rows. A Nothing invoice counts 0.
        ''' </summary>
        Private Shared Function CalculateNbLignesForFacture(fact As Facture) As Integer
            Dim nbLignes As Integer = 0

            If fact IsNot Nothing Then
                ' GroupesTva is read below, so totals are recalculated when it is still unset.
                If fact.GroupesTva Is Nothing Then fact.RecalculTotaux()

                nbLignes += 3 ' Key Values entre la présentation de la facture et le détail des articles eux-mêmes
                nbLignes += fact.NombreArticles + 1 ' Articles
                nbLignes += 1 ' Total HT de la facture
                ' The VAT table is a header plus one row per group and sits beside the 3-row HT,
                ' TVA and TTC block, so up to 2 groups the totals block sets the height, and
                ' beyond that the table does.
                nbLignes += If(fact.GroupesTva.Count <= 2,
                               3,
                               1 + fact.GroupesTva.Count)  ' Total TVA de la facture
            End If

            Return nbLignes
        End Function

        ''' <summary>
        ''' Draws one cover page: the header for the invoice type, the test banner for partial
        ''' requests, the general block on the first cover page only, then as many tariff rows as
        ''' fit from _TarifsOffset, which PrintTarifications returns advanced.
        ''' </summary>
        Private Sub PrintPageDeGarde(e As EtatPrintPageEventArgs)
            Dim yPos As Single

            Dim totalPageWidth As Single = e.MarginBounds.Width
            ' F, P and O differ only in the subtitle; any other type throws before the header is
            ' drawn.
            Select Case _DemFact.TypeFacture
                Case "F" ' Facturation classique
                    yPos = PrintEntetePageGarde(0,
                                                ($"Demande de facturation n° {_DemFact.LibelleNumeroDemandeComplet}"),
                                                "- Edition de titres -",
                                                _DemFact.Annee,
                                                _Tarifications,
                                                _DemFact.Organisme, e)
                Case "P" ' Prélèvement automatique
                    yPos = PrintEntetePageGarde(0,
                                                ($"Demande de facturation n° {_DemFact.LibelleNumeroDemandeComplet}"),
                                                "- Prélèvement automatique -",
                                                _DemFact.Annee,
                                                _Tarifications,
                                                _DemFact.Organisme, e)
                Case "O" ' Facturation N°1 : Edition depuis une Commande OCTAGRI 
                    yPos = PrintEntetePageGarde(0,
                                                ($"Demande de facturation n° {_DemFact.LibelleNumeroDemandeComplet}"),
                                                "- Commande OCTAGRI -",
                                                _DemFact.Annee,
                                                _Tarifications,
                                                _DemFact.Organisme, e)

                Case Else
                    Throw New NotSupportedException($"Le type de facture '{_DemFact.TypeFacture}' n'est pas pris en charge.")
            End Select

            Using fontDetail28 As New Font("Arial", 28, FontStyle.Bold, GraphicsUnit.Point)
                ' Partial requests get a large warning at a fixed 150 from the top, independent of
                ' yPos.
                If _DemFact.TypeDemandeFacturation = ModeDemandeFacturation.Partielle Then DrawString("!!! ECHANTILLON DE TEST !!!",
                                                                                                       fontDetail28, Brushes.Black,
                                                                                                       New RectangleF(0, 150, totalPageWidth, _HEntetePage),
                                                                                                       TxtAlignMiddleCenter)
            End Using

            ' One empty row below the cover header, the _HLigne that the page count reserves after
            ' HauteurEntetePageGarde.
            yPos += _HLigne

            ' Only the first cover page carries the general block; later cover pages go straight
            ' to the tariff rows, as the page count assumes.
            If _TarifsOffset = 0 Then
                yPos = PrintPageDeGarde_CaractGenerale(yPos, e)
                yPos += 20
            End If

            ' Recap des tarifs
            _TarifsOffset = PrintTarifications(TarificationPrintMode.Facturation, yPos, _TarifsOffset,
                                               _Tarifications, _DemFact.Annee, e)

            PrintBasDePage(e)

            ' Always requests another page unless only the cover is wanted; OnDocumentPrintPage
            ' then decides whether that page is another cover page or the first detail page.
            e.HasMorePages = Not _OnlyPageDeGarde
        End Sub


        ''' <summary>
        ''' Draws the general block and the allocation table under a title, frames them, and returns
        ''' the y below the frame. Rows sit at fixed offsets from the line under the title: object
        ''' at +10, presentation +40, billing type +70, counts and debit dates +100, Muse settings
        ''' +130, totals +160.
        ''' </summary>
        Private Function PrintPageDeGarde_CaractGenerale(yPos As Single, e As EtatPrintPageEventArgs) As Single
            Dim totalPageWidth As Single = e.MarginBounds.Width
            Dim yOrigin As Single = yPos

            Using fontNormal As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Point),
                  fontBold As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point),
                  fontPrelAuto As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point),
                  fontCharge As New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Point),
                  fontChargeBold As New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Point),
                  fontTitle As New Font("Arial", 20, FontStyle.Bold, GraphicsUnit.Point)

                ' The title row spans yOrigin + 20 to yOrigin + 50; the frame drawn at the end
                ' starts at yOrigin + _HEntetePage, just under it.
                yPos += 20
                DrawString("Caractéristiques générales :",
                           fontTitle, Brushes.Black,
                           New RectangleF(0, yPos, totalPageWidth, _HLigne),
                           TxtAlignMiddleLeft)


                ' The validation date shares the title row, at its right end.
                DrawString("Dt. valid. :",
                           fontBold, Brushes.Black,
                           New RectangleF(totalPageWidth - 220, yPos, 100, _HLigne),
                           TxtAlignMiddleLeft)

                ' The printed date is capped at Annee.DernierJour: a validation date later than
                ' that day prints the last day instead.
                If _DemFact.DateValidation > DateOnly.FromDateTime(_DemFact.Annee.DernierJour) Then
                    DrawString(_DemFact.Annee.DernierJour.ToShortDateString(),
                               fontNormal, Brushes.Black,
                               New RectangleF(totalPageWidth - 120, yPos, 120, _HLigne),
                               TxtAlignMiddleLeft)
                Else
                    DrawString(_DemFact.DateValidation.ToShortDateString(),
                               fontNormal, Brushes.Black,
                               New RectangleF(totalPageWidth - 120, yPos, 120, _HLigne),
                               TxtAlignMiddleLeft)
                End If


                ' From here yPos is the line under the title, yOrigin + 50, and every row below is
                ' placed relative to it.
                yPos += _HLigne
                DrawString("Objet de la pièce type :", fontBold, Brushes.Black,
                           New RectangleF(10, yPos + 10, 200, _HLigne),
                           TxtAlignMiddleLeft)

                DrawString(_DemFact.LibelleObjet, fontCharge, Brushes.Black,
                           New RectangleF(210, yPos + 10, totalPageWidth - 210, _HLigne),
                           TxtAlignMiddleLeft)

                DrawString("Présentation de la pièce type :", fontBold, Brushes.Black,
                           New RectangleF(10, yPos + 40, 260, _HLigne),
                           TxtAlignMiddleLeft)

                ' With HasCvo the presentation line is drawn in bold orange-red.
                If _DemFact.HasCvo Then
                    DrawString("Avec mentions spéciales CVO et ATM", fontChargeBold, Brushes.OrangeRed,
                               New RectangleF(270, yPos + 40, totalPageWidth - 270, _HLigne),
                               TxtAlignMiddleLeft)
                Else
                    DrawString("Sans mentions particulières", fontCharge, Brushes.Black,
                               New RectangleF(270, yPos + 40, totalPageWidth - 270, _HLigne),
                               TxtAlignMiddleLeft)
                End If

                DrawString("Type de facturation :", fontBold, Brushes.Black,
                           New RectangleF(10, yPos + 70, _HCaractGeneralSansTableau, _HLigne),
                           TxtAlignMiddleLeft)


                ' The billing type decides the right-hand content at +70 and +100: P adds the due
                ' and settlement dates. F and P draw the Muse settings row at +130, while O leaves
                ' that row empty. Any other type throws.
                Select Case _DemFact.TypeFacture
                    Case "F" ' Facturation classique
                        DrawString("Edition de titres", fontNormal, Brushes.Black,
                                   New RectangleF(200, yPos + 70, 230, _HLigne),
                                   TxtAlignMiddleLeft)
                        PrintReglagesMuse(yPos)
                    Case "P" ' Prélèvement automatique -> Condition vis à vis de la date d'échéance
                        DrawString("Prélèvement automatique", fontNormal, Brushes.Black,
                                   New RectangleF(200, yPos + 70, 230, _HLigne),
                                   TxtAlignMiddleLeft)
                        DrawString("Date d'échange :", fontBold, Brushes.Black,
                                   New RectangleF(430, yPos + 70, 170, _HLigne),
                                   TxtAlignMiddleLeft)
                        DrawString(_DemFact.DateEcheance.ToShortDateString(), fontPrelAuto, Brushes.Black,
                                   New RectangleF(600, yPos + 70, totalPageWidth - 600, _HLigne),
                                   TxtAlignMiddleLeft)
                        DrawString("Date de réglement :", fontBold, Brushes.Black,
                                   New RectangleF(430, yPos + 100, 170, _HLigne),
                                   TxtAlignMiddleLeft)
                        DrawString(_DemFact.DateReglement.ToShortDateString(), fontPrelAuto, Brushes.Black,
                                   New RectangleF(600, yPos + 100, totalPageWidth - 600, _HLigne),
                                   TxtAlignMiddleLeft)
                        PrintReglagesMuse(yPos)
                    Case "O" ' Facturation N°1 : Edition depuis une Commande OCTAGRI 
                        DrawString("Edition de titres", fontNormal, Brushes.Black,
                                   New RectangleF(200, yPos + 70, 230, _HLigne),
                                   TxtAlignMiddleLeft)
                    Case Else
                        Throw New NotSupportedException($"Le type de facture '{_DemFact.TypeFacture}' n'est pas pris en charge.")
                End Select

                ' Invoice and tiers counts come from the request's own properties, not from
                ' _Factures.
                DrawString("Nb. factures :", fontBold, Brushes.Black,
                           New RectangleF(10, yPos + 100, 120, _HLigne),
                           TxtAlignMiddleLeft)
                DrawString(_DemFact.NombreFactures.ToNumberString, fontNormal, Brushes.Black,
                           New RectangleF(130, yPos + 100, 60, _HLigne),
                           TxtAlignMiddleLeft)

                DrawString("Nb. tiers :", fontBold, Brushes.Black,
                           New RectangleF(_HCaractGeneralSansTableau, yPos + 100, 90, _HLigne),
                           TxtAlignMiddleLeft)
                DrawString(_DemFact.NombreTiers.ToNumberString, fontNormal, Brushes.Black,
                           New RectangleF(280, yPos + 100, 60, _HLigne),
                           TxtAlignMiddleLeft)

                ' Totals of the whole request, on the last row at +160.
                DrawString("Total H.T :", fontBold, Brushes.Black,
                        New RectangleF(10, yPos + 160, 100, _HLigne),
                        TxtAlignMiddleLeft)
                DrawString(_DemFact.TotalHT.ToCurrencyString(2), fontNormal, Brushes.Black,
                           New RectangleF(110, yPos + 160, 120, _HLigne),
                           TxtAlignMiddleLeft)
                DrawString("Total T.V.A :", fontBold, Brushes.Black,
                        New RectangleF(230, yPos + 160, 110, _HLigne),
                        TxtAlignMiddleLeft)
                DrawString(_DemFact.TotalTva.ToCurrencyString(2), fontNormal, Brushes.Black,
                           New RectangleF(340, yPos + 160, 120, _HLigne),
                           TxtAlignMiddleLeft)
                DrawString("Total T.T.C :", fontBold, Brushes.Black,
                        New RectangleF(460, yPos + 160, 110, _HLigne),
                        TxtAlignMiddleLeft)
                DrawString(_DemFact.TotalTtc.ToCurrencyString(2), fontNormal, Brushes.Black,
                           New RectangleF(570, yPos + 160, totalPageWidth - 570, _HLigne),
                           TxtAlignMiddleLeft)
            End Using

            ' The +160 totals row ends 190 below the line under the title; from yOrigin + 50, this
            ' moves yPos to yOrigin + 240.
            yPos += _HCaractGeneralSansTableau

            ' The allocation table starts right below the totals and returns the y under itself.
            yPos = PrintTableauImputationComptables(yPos, _Imputations, e)

            yPos += 10

            ' Rounded frame from the line under the title down to 10 below the allocation table;
            ' it is drawn last because its height is known only now.
            DrawCurvedRectangle(Pens.Black,
                                New RectangleF(0, yOrigin + _HEntetePage, totalPageWidth, yPos - yOrigin - _HEntetePage),
                                20)

            Return yPos
        End Function

        ''' <summary>
        ''' Draws the Muse settings row at yPos + 130 as gray boxes with white text: exceptional
        ''' pricing, invoice presentation and farm-number break.
        ''' </summary>
        Private Sub PrintReglagesMuse(yPos As Single)
            Using fontBold12 As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point),
                  fontBold14 As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)
                DrawString("Tarification exceptionnelle :", fontBold12, Brushes.Black,
                           New RectangleF(10, yPos + 130, 240, _HLigne),
                           TxtAlignMiddleLeft)
                FillRectangle(Brushes.Gray, 250, yPos + 130, 55, _HLigne)
                DrawRectangle(Pens.Black, 250, yPos + 130, 55, _HLigne)
                ' Shows NON only when TauxRemiseMaximumFactures is exactly 0; any other value
                ' shows OUI.
                If _DemFact.TauxRemiseMaximumFactures = 0 Then
                    DrawString("NON", fontBold14, Brushes.White,
                               New RectangleF(250, yPos + 130, 55, _HLigne),
                               TxtAlignMiddleCenter)
                Else
                    DrawString("OUI", fontBold14, Brushes.White,
                               New RectangleF(250, yPos + 130, 55, _HLigne),
                               TxtAlignMiddleCenter)
                End If

                ' CHEP grouping shows presentation 4 with break OUI; every other mode, including
                ' Nothing, falls to the else branch and shows 2 with NON.
                Select Case _DemFact.ModeRegroupementFactures
                    Case "CHEP"
                        DrawString("Présentation fact. :", fontBold12, Brushes.Black,
                                    New RectangleF(310, yPos + 130, 170, _HLigne),
                                    TxtAlignMiddleLeft)

                        FillRectangle(Brushes.Gray, 480, yPos + 130, _HLigne, _HLigne)
                        DrawRectangle(Pens.Black, 480, yPos + 130, _HLigne, _HLigne)
                        DrawString("4", fontBold14, Brushes.White,
                                   New RectangleF(480, yPos + 130, _HLigne, _HLigne),
                                   TxtAlignMiddleCenter)

                        DrawString("Rupture n° exploit. :", fontBold12, Brushes.Black,
                                   New RectangleF(520, yPos + 130, 170, _HLigne),
                                   TxtAlignMiddleLeft)
                        FillRectangle(Brushes.Gray, 690, yPos + 130, 55, _HLigne)
                        DrawRectangle(Pens.Black, 690, yPos + 130, 55, _HLigne)
                        DrawString("OUI", fontBold14, Brushes.White,
                                   New RectangleF(690, yPos + 130, 55, _HLigne),
                                   TxtAlignMiddleCenter)
                    Case Else
                        DrawString("Présentation fact. :", fontBold12, Brushes.Black,
                                    New RectangleF(310, yPos + 130, 170, _HLigne),
                                    TxtAlignMiddleLeft)

                        FillRectangle(Brushes.Gray, 480, yPos + 130, _HLigne, _HLigne)
                        DrawRectangle(Pens.Black, 480, yPos + 130, _HLigne, _HLigne)
                        DrawString("2", fontBold14, Brushes.White,
                                   New RectangleF(480, yPos + 130, _HLigne, _HLigne),
                                   TxtAlignMiddleCenter)

                        DrawString("Rupture n° exploit. :", fontBold12, Brushes.Black,
                                   New RectangleF(520, yPos + 130, 170, _HLigne),
                                   TxtAlignMiddleLeft)
                        FillRectangle(Brushes.Gray, 690, yPos + 130, 55, _HLigne)
                        DrawRectangle(Pens.Black, 690, yPos + 130, 55, _HLigne)
                        DrawString("NON", fontBold14, Brushes.White,
                                   New RectangleF(690, yPos + 130, 55, _HLigne),
                                   TxtAlignMiddleCenter)
                End Select
            End Using
        End Sub


        ''' <summary>
        ''' Prints invoices from _FactureOffset for as long as they fit, each as one unsplit block,
        ''' then draws the footer.
        ''' </summary>
        Private Sub PrintPageDetail(e As EtatPrintPageEventArgs)
            Dim yPos As Single = 0

            PrintEntete(e)
            yPos += _HEntetePage

            ' Factures
            Dim yAvailable As Single = e.MarginBounds.Height - _HEntetePage - HauteurPiedPage

            For i As Integer = _FactureOffset To _Factures.Count - 1
                Dim fact As Facture = _Factures(i)
                Dim hauteurFact As Single = CalculateNbLignesForFacture(fact) * _HLigne

                ' The height is subtracted before the check. An invoice that does not fit is
                ' therefore left unprinted, unless it is the first on the page, and _FactureOffset
                ' still points at it for the next page.
                yAvailable -= hauteurFact

                ' yPos still equals _HEntetePage only before the first invoice of the page, so
                ' that invoice always prints even when taller than the space, and every page makes
                ' progress.
                If yAvailable < 0 AndAlso yPos > _HEntetePage Then Exit For

                ' The address is loaded per invoice at print time from the tiers' Octagri code;
                ' for a Nothing result, PrintFacture prints an error text in place of the address.
                Dim ent As EntrepriseOctagri = EntrepriseOctagri.LoadCodeOctagri(fact.Tiers.CodeOctagri)
                PrintFacture(e, fact, ent, yPos)
                yPos += hauteurFact
                ' Advanced only once the invoice is drawn, so the next page resumes at the first
                ' invoice not yet printed.
                _FactureOffset += 1
            Next

            ' Total Général
            PrintBasDePage(e)

            ' Another page is requested only while invoices remain; otherwise the flag is not set
            ' here.
            If _Factures.Count > _FactureOffset Then e.HasMorePages = True
        End Sub

        ''' <summary>
        ''' Header band of a detail page, 44 high within the 50 reserved by _HEntetePage.
        ''' </summary>
        Private Sub PrintEntete(ByRef e As EtatPrintPageEventArgs)
            Dim totalPageWidth As Single = e.MarginBounds.Width

            Using fontEntete As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point),
                  fontTitle As New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Point),
                  fontBigTitle As New Font("Arial", 28, FontStyle.Bold, GraphicsUnit.Point)
                Dim rct As New RectangleF(0, 0, totalPageWidth, 44)

                FillRectangle(Brushes.LightGray, rct)
                DrawRectangle(Pens.Black, rct.Left, rct.Top, rct.Width, rct.Height)

                ' Only Complete requests get the numbered title with the four-digit year and a
                ' type subtitle, placed at the top and bottom of one 45-high rectangle; any other
                ' mode prints the test banner instead.
                If _DemFact.TypeDemandeFacturation = ModeDemandeFacturation.Complete Then
                    Dim title As String

                    title = ($"Demande de facturation n° {_DemFact.LibelleNumeroDemandeComplet} - Exercice {_DemFact.Annee.Notation4Chiffres}")
                    DrawString(title, fontTitle, Brushes.Black,
                               New RectangleF(0, 0, totalPageWidth, 45),
                               TxtAlignTopCenter)

                    ' The O subtitle is longer here than on the cover page; any type other than F,
                    ' P or O throws.
                    Select Case _DemFact.TypeFacture
                        Case "F" ' Facturation classique
                            title = "- Edition de titres -"
                        Case "P" ' Prélèvement automatique
                            title = "- Prélèvement automatique -"
                        Case "O" ' Facturation N°1 : Edition depuis une Commande OCTAGRI 
                            title = "- Edition de titres depuis une commande OCTAGRI -"
                        Case Else
                            Throw New NotSupportedException($"Le type de facture '{_DemFact.TypeFacture}' n'est pas pris en charge.")
                    End Select

                    DrawString(title, fontEntete, Brushes.Black,
                               New RectangleF(0, 0, totalPageWidth, 45),
                               TxtAlignBottomCenter)
                Else
                    DrawString("!!! ECHANTILLON DE TEST !!!", fontBigTitle, Brushes.Black,
                               New RectangleF(0, 0, totalPageWidth, 45),
                               TxtAlignMiddleCenter)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Draws one invoice block starting at yPos. It has the identity and address area (90
        ''' high), the articles table, then the totals and VAT tables side by side, and a closing
        ''' double frame. Its steps add up to the rows from CalculateNbLignesForFacture: 90, plus 30
        ''' for the header and for each article, plus 15, the totals height and 15, so
        ''' PrintPageDetail can reserve the block before drawing it.
        ''' </summary>
        Private Sub PrintFacture(ByRef e As EtatPrintPageEventArgs, fact As Facture, ent As EntrepriseOctagri, yPos As Single)
            Dim yOrigin As Single = yPos

            Using fontNormal10 As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point),
                  fontBoldLibel10 As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point),
                  fontBoldItalic10 As New Font("Arial", 10, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point),
                  fontBoldItalic9 As New Font("Arial", 9, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point),
                  fontBold13 As New Font("Arial", 13, FontStyle.Bold, GraphicsUnit.Point),
                  fontBold7 As New Font("Arial", 7, FontStyle.Bold, GraphicsUnit.Point)
                ' Two adjacent lines at +6 and +7 form a thicker top edge; the frame's sides and
                ' bottom are drawn at the same 6 offset.
                DrawLine(Pens.Black, 0, yPos + 6, e.MarginBounds.Width, yPos + 6) ' Ligne de Separation
                DrawLine(Pens.Black, 0, yPos + 7, e.MarginBounds.Width, yPos + 7) ' Ligne de Separation

                ' 1ère colonne
                If fact.Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Tiers Then
                    ' N° E.D.E.
                    DrawString("N° E.D.E : ", fontNormal10, Brushes.Black,
                               New RectangleF(10, yPos + 4, 85, _HLigne),
                               TxtAlignMiddleRight)
                    ' The E.D.E number appears only for tiers whose TypeTiers is Tiers; the
                    ' Octagri code line below is always drawn.
                    DrawString(fact.Tiers.FormattedNumeroTiers, fontBoldLibel10, Brushes.Black,
                               New RectangleF(95, yPos + 4, 125, _HLigne),
                               TxtAlignMiddleLeft)
                End If

                ' N° Octagri
                DrawString("N° Octagri : ", fontNormal10, Brushes.Black,
                           New RectangleF(10, yPos + _HLigne, 85, _HLigne),
                           TxtAlignMiddleRight)
                DrawString(fact.Tiers.CodeOctagri, fontBold13, Brushes.Black,
                           New RectangleF(95, yPos + _HLigne, 125, _HLigne),
                           TxtAlignMiddleLeft)

                ' Without a loaded company, the address area holds a three-line error message in
                ' the same 320-wide space.
                If ent IsNot Nothing Then
                    ' Adresse du TIERS
                    DrawString(ent.AdresseCompleteAvecPaysFormatted, fontBoldItalic9, Brushes.Black,
                               New RectangleF(210, yPos + 12, 320, 80),
                               TxtAlignTopLeft)
                Else
                    DrawString("ERREUR !", fontBoldItalic10, Brushes.Black,
                               New RectangleF(210, yPos + 12, 320, 20),
                               TxtAlignTopCenter)
                    DrawString("Impossible de charger l'adresse", fontBoldItalic10, Brushes.Black,
                               New RectangleF(210, yPos + 20 + 12, 320, 20),
                               TxtAlignTopCenter)
                    DrawString("à partir de la Base OCTAGRI", fontBoldItalic10, Brushes.Black,
                               New RectangleF(210, yPos + 40 + 12, 320, 20),
                               TxtAlignTopCenter)
                End If

                DrawString("N° ordre :", fontNormal10, Brushes.Black,
                           New RectangleF(530, yPos + 4, 70, _HLigne),
                           TxtAlignMiddleLeft)
                DrawString(fact.LibelleNumeroOrdre, fontBoldLibel10, Brushes.Black,
                           New RectangleF(600, yPos + 4, 40, _HLigne),
                           TxtAlignMiddleCenter)

                DrawString("du", fontNormal10, Brushes.Black,
                           New RectangleF(640, yPos + 4, 25, _HLigne),
                           TxtAlignMiddleCenter)
                DrawString(fact.DateValeur.ToShortDateString(), fontBoldLibel10, Brushes.Black,
                           New RectangleF(665, yPos + 4, 100, _HLigne),
                           TxtAlignMiddleLeft)

                ' The order number line appears only when the invoice has an order.
                If fact.HasCommande Then
                    DrawString("N° commande :", fontNormal10, Brushes.Black,
                               New RectangleF(530, yPos + _HLigne, 105, _HLigne),
                               TxtAlignMiddleLeft)
                    DrawString(fact.LibelleNumCommandeComplet, fontBoldLibel10, Brushes.Black,
                               New RectangleF(635, yPos + _HLigne, 130, _HLigne),
                               TxtAlignMiddleLeft)
                End If

                ' Detail des articles
                yPos += 90

                ' Articles start 90 below the block top, the 3 rows counted for the identity area.
                PrintDetailArticlesFacture(fact, yPos)
                yPos += _HLigne ' Hauteur de la ligne de titre
                ' Skips the header row and one row per article, as PrintDetailArticlesFacture drew
                ' them.
                yPos += _HLigne * fact.NombreArticles

                ' Post Articles
                yPos += 15

                ' Totaux tout simples
                PrintTotalFacture(e, fact, yPos)

                ' Detail des TVAs
                PrintTotalTva(fact, yPos)

                ' Adhesion prelevement automatique
                If fact.TypeFacture = "P" AndAlso fact.AdhesionPrelevement IsNot Nothing Then
                    ' Direct-debit details for P invoices with an adhesion go between the VAT
                    ' table and the totals block, from x 275 to MarginBounds.Width - 195, just
                    ' left of the totals labels at Width - 190.
                    With fact.AdhesionPrelevement
                        DrawString($"Prélèvement sur le compte {.NomBanque}{vbLf}n° {.RibComplet}{vbLf}IBAN : {.IbanFormatted}{vbLf}BIC : {.Bic}",
                                   fontBold7, Brushes.Black,
                               New RectangleF(275, yPos, e.MarginBounds.Width - 195 - 275, 60),
                               TxtAlignTopLeft)
                    End With
                End If


                ' On positionne yPos tout en bas de l'espace occupé par la facture : pour le box
                yPos += If(fact.GroupesTva.Count <= 2,
                           90,
                           _HLigne + _HLigne * fact.GroupesTva.Count)

                ' Post Articles
                yPos += 15

                ' Le Box -> il est possible de le faire pour l'instant là car il ne peut y avoir de saut de page dans la facture
                DrawLine(Pens.Black, 1, yOrigin + 6, 1, yPos - 6) ' 				Ligne Gauche    1px
                ' By now yPos has passed the totals height (90 for up to 2 VAT groups, else 30 +
                ' 30 per group) and another 15, so the bottom lines at yPos - 6 and - 7 close the
                ' block within its reserved height.
                DrawLine(Pens.Black, e.MarginBounds.Width - 1, yOrigin + 6,
                         e.MarginBounds.Width - 1, yPos - 6)                      '				Ligne Droite    1px

                ' Each side gets a second line one unit away to thicken the frame, matching the
                ' doubled top and bottom edges.
                DrawLine(Pens.Black, 0, yOrigin + 6, 0, yPos - 6) '					Ligne Gauche    2px
                DrawLine(Pens.Black, e.MarginBounds.Width, yOrigin + 6,
                         e.MarginBounds.Width, yPos - 6)                          '				Ligne Droite    2px

                DrawLine(Pens.Black, 0, yPos - 7, e.MarginBounds.Width, yPos - 7) 'Ligne Bas      4px
                DrawLine(Pens.Black, 0, yPos - 6, e.MarginBounds.Width, yPos - 6) 'Ligne Bas      4px
            End Using
        End Sub

        ''' <summary>
        ''' Draws the articles table at yPos: a header row, then one 30-high row per article. A
        ''' positive TauxRemiseFacture adds a column so that both the gross and the net unit prices
        ''' appear, and narrows the description.
        ''' </summary>
        Private Sub PrintDetailArticlesFacture(fact As Facture, yPos As Single)
            Dim remiseFacturee As Boolean = fact.TauxRemiseFacture > 0
            ' Description width: 447 from x 60 to 507 with a discount, 507 from 60 to 567 without
            ' one.
            Dim libelleArticleW As Single = If(remiseFacturee, 507 - 60, (567 - 60))


            Using fontNormal10 As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point),
                  fontBoldLibel10 As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point),
                  fontBold8 As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point),
                  fontCellBold8 As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
                '###############################################################################################
                '			1    2                 3          4 & 5           6          7         8 

                ' 3 lignes amputées :
                '1ère colonne = le Nb
                '2nde = la désignation de l'article
                '8eme = code de la TVA
                ' Si facture Fil simple:
                ' 3eme colonne = le PUnHT
                ' sinon :
                ' 3ème colonne = le brut
                ' 4ème col = Le rabais
                ' 5ème col = le PUNHT
                ' Puis :
                ' 6ème col = le Total HT
                ' 7ème col = TVA

                ' Header du tableau
                '###############################################################################################
                FillRectangle(Brushes.LightGray, New RectangleF(10, yPos, 727, _HLigne))

                ' Bord supérieur du tableau
                DrawLine(Pens.Black, 10, yPos, 737, yPos)
                ' Bord inférieur du tableau
                DrawLine(Pens.Black, 10, yPos + _HLigne, 737, yPos + _HLigne)

                'NbArticles Droite
                DrawLine(Pens.Black, 10, yPos, 10, yPos + _HLigne)

                'Article Gauche
                DrawLine(Pens.Black, 60, yPos, 60, yPos + _HLigne)

                If remiseFacturee Then
                    'PUNHT Droite
                    DrawLine(Pens.Black, 507, yPos, 507, yPos + _HLigne)
                End If

                'PUNHT Gauche
                DrawLine(Pens.Black, 567, yPos, 567, yPos + _HLigne)

                'BrutHT Gauche    
                DrawLine(Pens.Black, 627, yPos, 627, yPos + _HLigne)

                'TVA Gauche
                DrawLine(Pens.Black, 707, yPos, 707, yPos + _HLigne)

                'TVA Droite
                DrawLine(Pens.Black, 737, yPos, 737, yPos + _HLigne)

                ' _HEntetePage here is the 50 width of the Nb. column, from x 10 to 60.
                DrawString("Nb.", fontBold8, Brushes.Black,
                                New RectangleF(10, yPos, _HEntetePage, _HLigne),
                                TxtAlignMiddleCenter)

                ' With a discount, x 507 to 567 holds the gross unit price and 567 to 627 the net
                ' one; each header is split into two 15-high lines, and the lower one on the net
                ' side shows the discount rate.
                If remiseFacturee Then
                    DrawString("Désignation article", fontBold8, Brushes.Black,
                               New RectangleF(60, yPos, libelleArticleW, _HLigne),
                               TxtAlignMiddleCenter)
                    DrawString("P.U HT", fontBold8, Brushes.Black,
                               New RectangleF(507, yPos, 60, 15),
                               TxtAlignMiddleCenter)
                    DrawString("Brut", fontBold8, Brushes.Black,
                               New RectangleF(507, yPos + 15, 60, 15),
                               TxtAlignMiddleCenter)

                    DrawString("P.U Net", fontBold8, Brushes.Black,
                               New RectangleF(567, yPos, 60, 15),
                               TxtAlignMiddleCenter)
                    ' The P2 format shows the rate as a percentage with two decimals.
                    DrawString(($"({fact.TauxRemiseFacture:P2})"), fontBold8, Brushes.Black,
                               New RectangleF(567, yPos + 15, 60, 15),
                               TxtAlignMiddleCenter)

                Else
                    DrawString("Désignation article", fontBold8, Brushes.Black,
                               New RectangleF(60, yPos, libelleArticleW, _HLigne),
                               TxtAlignMiddleCenter)
                    DrawString("P.U HT", fontBold8, Brushes.Black,
                               New RectangleF(567, yPos, 60, _HLigne),
                               TxtAlignMiddleCenter)
                End If

                DrawString("Total HT", fontBold8, Brushes.Black,
                            New RectangleF(627, yPos, 80, _HLigne),
                            TxtAlignMiddleCenter)
                DrawString("TVA", fontBold8, Brushes.Black,
                           New RectangleF(707, yPos, _HLigne, _HLigne),
                           TxtAlignMiddleCenter)

                ' Row numbers start at 1 because row 0 is the header, so article row k is drawn at
                ' yPos + 30 × k.
                Dim cpt As Integer = 1
                For Each article As Article In fact.Articles
                    '###############################################################################################
                    '			1    2                 3          4 & 5           6          7         8 

                    '1ère colonne = le Nb
                    ' 2nde = la désignation de l'article
                    ' 8eme = code de la TVA
                    ' Si facture Fil simple:
                    ' 3eme colonne = le PUnHT
                    ' sinon :
                    ' 3ème colonne = le brut
                    ' 4ème col = Le rabais
                    ' 5ème col = le PUNHT
                    ' Puis :
                    ' 6ème col = le Total HT
                    ' 7ème col = TVA


                    '---------------------------------------------
                    ' Separateur Gauche Colonne 1 : Ligne bas
                    DrawLine(Pens.Black, 10, yPos + (_HLigne * cpt), 10, yPos + (_HLigne * cpt) + _HLigne)
                    DrawLine(Pens.Black, 10, yPos + (_HLigne * cpt), 10, yPos + (_HLigne * cpt) + _HLigne)

                    ' Separateur Droite Colonne 1 - Gauche Colonne 2 : Ligne bas
                    DrawLine(Pens.Black, 60, yPos + (_HLigne * cpt), 60, yPos + (_HLigne * cpt) + _HLigne)

                    If remiseFacturee Then
                        ' Separateur Droite Colonne 2 - Gauche Colonne 3 : Ligne bas
                        DrawLine(Pens.Black, 507, yPos + (_HLigne * cpt), 507, yPos + (_HLigne * cpt) + _HLigne)
                    End If

                    ' Separateur Droite Colonne 3 - Gauche Colonne 4-5 : Ligne bas
                    DrawLine(Pens.Black, 567, yPos + (_HLigne * cpt), 567, yPos + (_HLigne * cpt) + _HLigne)

                    ' Separateur Droite Colonne 4-5 - Gauche Colonne 6 : Ligne bas
                    DrawLine(Pens.Black, 627, yPos + (_HLigne * cpt), 627, yPos + (_HLigne * cpt) + _HLigne)

                    ' Separateur Droite Colonne 6 - Gauche Colonne 7 : Ligne bas
                    DrawLine(Pens.Black, 707, yPos + (_HLigne * cpt), 707, yPos + (_HLigne * cpt) + _HLigne)

                    ' Separateur Droite Colonne 7 : Ligne bas
                    DrawLine(Pens.Black, 737, yPos + (_HLigne * cpt), 737, yPos + (_HLigne * cpt) + _HLigne)

                    ' Separateur bas article : Ligne bas
                    DrawLine(Pens.Black, 10, yPos + (_HLigne * cpt) + _HLigne, 737, yPos + (_HLigne * cpt) + _HLigne)

                    '###############################################################################################

                    ' CellData --> Colonne Nb.
                    DrawString(article.NombreElement.ToNumberString(2), fontCellBold8, Brushes.Black,
                               New RectangleF(10, yPos + (_HLigne * cpt), _HEntetePage, _HLigne),
                               TxtAlignMiddleCenter)

                    ' With observations, the label takes the top 19 of the row and the
                    ' observations the remaining 11, keeping one row per article as the height
                    ' count expects.
                    If String.IsNullOrEmpty(article.Observations) Then
                        DrawString(article.TarifArticleLibelle, fontNormal10, Brushes.Black,
                                   New RectangleF(63, yPos + (_HLigne * cpt), libelleArticleW - 3, _HLigne),
                                   TxtAlignMiddleLeft)
                    Else
                        DrawString(article.TarifArticleLibelle, fontNormal10, Brushes.Black,
                                   New RectangleF(63, yPos + (_HLigne * cpt), libelleArticleW - 3, 19),
                                   TxtAlignMiddleLeft)
                        DrawString(" (" & article.Observations & ")", fontCellBold8, Brushes.Black,
                                   New RectangleF(63, yPos + (_HLigne * cpt) + 19, libelleArticleW - 3, 11),
                                   TxtAlignMiddleLeft)
                    End If

                    ' CellData --> Colonne 3
                    If remiseFacturee Then
                        ' When discounted, the gross unit price shows 2 decimals and the net 3;
                        ' without a discount only the unit price appears, with 2 decimals.
                        DrawString(article.MontantUnitBrutHT.ToCurrencyString(2), fontCellBold8, Brushes.Black,
                                   New RectangleF(507, yPos + (_HLigne * cpt), 57, _HLigne),
                                   TxtAlignMiddleRight)
                        DrawString(article.MontantUnitTotalHT.ToCurrencyString(3), fontCellBold8, Brushes.Black,
                                   New RectangleF(567, yPos + (_HLigne * cpt), 57, _HLigne),
                                   TxtAlignMiddleRight)
                    Else
                        DrawString(article.MontantUnitTotalHT.ToCurrencyString(2), fontCellBold8, Brushes.Black,
                                   New RectangleF(567, yPos + (_HLigne * cpt), 57, _HLigne),
                                   TxtAlignMiddleRight)
                    End If


                    ' CellData --> Colonne 6
                    DrawString(article.Net.HT.ToCurrencyString(2), fontCellBold8, Brushes.Black,
                               New RectangleF(627, yPos + (_HLigne * cpt), 77, _HLigne),
                               TxtAlignMiddleRight)

                    ' CellData --> Colonne Code TVA
                    DrawString(article.TarifArticleCodeTva, fontCellBold8, Brushes.Black,
                               New RectangleF(707, yPos + (_HLigne * cpt), _HLigne, _HLigne),
                               TxtAlignMiddleCenter)

                    cpt += 1
                Next
            End Using
        End Sub

        ' Totaux de la Facture
        Private Sub PrintTotalFacture(ByRef e As EtatPrintPageEventArgs, fact As Facture, yPos As Single)
            ' Draws the 90-high HT, TVA and TTC block at the right edge: values from Width - 110
            ' to Width - 10, and labels in a gray 80-wide column from Width - 190.
            Dim totalRight As Single = e.MarginBounds.Width - 10
            Dim totalLeft As Single = totalRight - 100
            Dim libeLeft As Single = totalLeft - 80

            Using fontBold10 As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point),
                  fontNormal10 As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point),
                  fontBold8 As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
                '------------------------------------------------------------
                'Header
                FillRectangle(Brushes.LightGray, New RectangleF(libeLeft, yPos, 80, 90)) 'L, T, W, H

                ' Bord supérieur du tableau
                DrawLine(Pens.Black, libeLeft, yPos, totalRight, yPos)
                ' Bord inférieur du tableau
                DrawLine(Pens.Black, libeLeft, yPos + _HLigne, totalRight, yPos + _HLigne)
                ' Bord inférieur du tableau
                DrawLine(Pens.Black, libeLeft, yPos + 60, totalRight, yPos + 60)
                ' Bord inférieur du tableau
                DrawLine(Pens.Black, libeLeft, yPos + 60 + _HLigne, totalRight, yPos + 60 + _HLigne)

                'Libelle Droite
                DrawLine(Pens.Black, libeLeft, yPos, libeLeft, yPos + 90)
                ' Separateur Droite Colonne 1 - Gauche Colonne 2 : Ligne bas
                DrawLine(Pens.Black, totalLeft, yPos, totalLeft, yPos + 90)
                ' Separateur Droite Colonne 2 - Gauche Colonne 3 : Ligne bas
                DrawLine(Pens.Black, totalRight, yPos, totalRight, yPos + 90)

                DrawString("Total HT", fontBold8, Brushes.Black,
                    New RectangleF(libeLeft, yPos, 80, _HLigne),
                    TxtAlignMiddleCenter)

                DrawString("Total TVA", fontBold8, Brushes.Black,
                    New RectangleF(libeLeft, yPos + _HLigne, 80, _HLigne),
                    TxtAlignMiddleCenter)

                DrawString("Total TTC", fontBold8, Brushes.Black,
                    New RectangleF(libeLeft, yPos + 60, 80, _HLigne),
                    TxtAlignMiddleCenter)


                ' Values come from the invoice's Net totals, with TTC in bold.
                DrawString(fact.Net.HT.ToCurrencyString(2), fontNormal10, Brushes.Black,
                        New RectangleF(totalLeft, yPos, 97, _HLigne),
                        TxtAlignMiddleRight)

                DrawString(fact.Net.Tva.ToCurrencyString(2), fontNormal10, Brushes.Black,
                        New RectangleF(totalLeft, yPos + _HLigne, 97, _HLigne),
                        TxtAlignMiddleRight)

                DrawString(fact.Net.Ttc.ToCurrencyString(2), fontBold10, Brushes.Black,
                        New RectangleF(totalLeft, yPos + 60, 97, _HLigne),
                        TxtAlignMiddleRight)
            End Using
        End Sub

        ' Totaux de la Facture
        Private Sub PrintTotalTva(fact As Facture, yPos As Single)
            ' Draws the VAT table from x 10 to 270: a header row and one row per VAT group.
            Dim lGpTva As New List(Of GroupeTva)

            For Each kvp As KeyValuePair(Of Integer, GroupeTva) In fact.GroupesTva
                lGpTva.Add(kvp.Value)
            Next kvp
            ' Sorting uses GroupeTva's default comparison, so the row order does not depend on
            ' dictionary order; List.Sort throws InvalidOperationException if GroupeTva does not
            ' implement IComparable.
            lGpTva.Sort()

            Using fontBold8 As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
                'Header
                FillRectangle(Brushes.LightGray, New RectangleF(10, yPos, 260, _HLigne)) 'L, T, W, H

                ' Bord supérieur du tableau
                DrawLine(Pens.Black, 10, yPos, 270, yPos)
                ' Bord inférieur du tableau
                DrawLine(Pens.Black, 10, yPos + _HLigne, 270, yPos + _HLigne)

                'CodeAbreg
                DrawLine(Pens.Black, 10, yPos, 10, yPos + _HLigne)
                'Libelle Droite
                DrawLine(Pens.Black, _HEntetePage, yPos, _HEntetePage, yPos + _HLigne)
                'Libelle Droite
                DrawLine(Pens.Black, 130, yPos, 130, yPos + _HLigne)
                'PourC Droite
                DrawLine(Pens.Black, 190, yPos, 190, yPos + _HLigne)
                'PUnHT Droite
                DrawLine(Pens.Black, 270, yPos, 270, yPos + _HLigne)

                DrawString("Code", fontBold8, Brushes.Black,
                            New RectangleF(10, yPos, 40, _HLigne),
                            TxtAlignMiddleCenter)


                ' _HEntetePage is used here as the x 50 boundary between the code and base
                ' columns.
                DrawString("Base HT", fontBold8, Brushes.Black,
                           New RectangleF(_HEntetePage, yPos, 80, _HLigne),
                           TxtAlignMiddleCenter)
                DrawString("Taux TVA", fontBold8, Brushes.Black,
                           New RectangleF(130, yPos, 60, _HLigne),
                           TxtAlignMiddleCenter)
                DrawString("TVA", fontBold8, Brushes.Black,
                           New RectangleF(190, yPos, 80, _HLigne),
                           TxtAlignMiddleCenter)

                For i As Integer = 0 To lGpTva.Count - 1
                    Dim uneTva As GroupeTva = lGpTva(i)
                    ' Group i sits one row below the header, at yPos + 30 × (i + 1); with 3 groups
                    ' the table ends at yPos + 120, the height that PrintFacture and
                    ' CalculateNbLignesForFacture reserve.
                    Dim yLPos As Single = (yPos + _HLigne + (_HLigne * i))

                    ' Bord supérieur du tableau
                    DrawLine(Pens.Black, 10, yLPos, 270, yLPos)
                    ' Bord inférieur du tableau
                    DrawLine(Pens.Black, 10, yLPos + _HLigne, 270, yLPos + _HLigne)

                    'CodeAbrev Droite
                    DrawLine(Pens.Black, 10, yLPos, 10, yLPos + _HLigne)
                    'Libelle Droite
                    DrawLine(Pens.Black, _HEntetePage, yLPos, _HEntetePage, yLPos + _HLigne)
                    'Libelle Droite
                    DrawLine(Pens.Black, 130, yLPos, 130, yLPos + _HLigne)
                    'PourC Droite
                    DrawLine(Pens.Black, 190, yLPos, 190, yLPos + _HLigne)
                    'TVA Droite
                    DrawLine(Pens.Black, 270, yLPos, 270, yLPos + _HLigne)

                    ' CellData --> Colonne 0 - code TVA
                    DrawString(uneTva.CodeTva, fontBold8, Brushes.Black,
                               New RectangleF(10, yLPos, 40, _HLigne),
                               TxtAlignMiddleCenter)
                    ' CellData --> Colonne 1 - Net HT
                    DrawString(uneTva.TotalHT.ToCurrencyString(2), fontBold8, Brushes.Black,
                               New RectangleF(_HEntetePage, yLPos, 77, _HLigne),
                               TxtAlignMiddleRight)
                    ' CellData --> Colonne 2 - TauxTVA
                    DrawString(uneTva.TauxTva.ToPourcentString(2), fontBold8, Brushes.Black,
                               New RectangleF(130, yLPos, 60, _HLigne),
                               TxtAlignMiddleCenter)
                    ' CellData --> Colonne 3 - TotalTVA
                    DrawString(uneTva.TotalTva.ToCurrencyString(2), fontBold8, Brushes.Black,
                               New RectangleF(190, yLPos, 77, _HLigne),
                               TxtAlignMiddleRight)
                Next
            End Using
        End Sub


    End Class

End Namespace
