' Prints an A.T.M reversal bordereau as cover pages followed by listing pages, driven by the base
' class's print events. OnDocumentBeginPrint copies the bordereau's yearly details, invoices and
' sub-bordereaux into queues. For the Cheptels model it instead groups all invoices into
' per-tiers-and-year collections. Each printed page dequeues what fits, so the queues carry
' progress from one page to the next. OnDocumentPrintPage prints cover pages while yearly details
' remain, then listing pages whose section is chosen from the first non-empty queue, and
' InternalCalculNombrePages replays the same fitting rules to predict the page count.
Imports System.Drawing.Printing
Imports GallaTor.Extensions
Imports GallaTor.Extensions.StringExtensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets

Namespace Editions.Etats
''' <summary>
''' Etat d'impression des Bordereaux A.T.M.
''' </summary>
Public NotInheritable Class BordereauAtmEtat
	Inherits BaseComptabiliteEtat

	''' <summary>
	''' Source of every printed value; the queues below are filled from it at the start of each
	''' print run and then consumed page by page.
	''' </summary>
	Private ReadOnly _Bordereau As BordereauAtm
	''' <summary>
	''' When True, only cover pages are produced: the page count leaves out the listing sections and
	''' OnDocumentPrintPage never reaches PrintPageDetail.
	''' </summary>
	Private ReadOnly _OnlyPageDeGarde As Boolean
	''' <summary>
	''' Becomes True once the cover pages have consumed every yearly detail;
	''' OnDocumentQueryPageSettings reads it to tell cover pages from listing pages.
	''' </summary>
	Private _IsPrintingElements As Boolean

	''' <summary>
	''' Invoices still waiting to be listed in BordereauxTitres mode; each listing page dequeues as
	''' many as fit, so the queue also records how far printing has gone.
	''' </summary>
	Private ReadOnly _Factures As New Queue(Of BilanCvoFacture)
	''' <summary>
	''' Sub-bordereaux still waiting to be listed in BordereauxTitres mode; they are printed before
	''' the invoices because OnDocumentPrintPage tests this queue first.
	''' </summary>
	Private ReadOnly _Bordereaux As New Queue(Of BilanCvoBordereau)
	''' <summary>
	''' Invoice groups keyed by tiers number and year, filled only in Cheptels mode and queued in
	''' key order, one table row per group.
	''' </summary>
	Private ReadOnly _Cheptels As New Queue(Of FactureCollection)
	''' <summary>
	''' Yearly CVO details for the cover pages; PrintDetails dequeues them, and another cover page
	''' is printed as long as any remain.
	''' </summary>
	Private ReadOnly _Details As New Queue(Of BordereauAtmDetail)
	''' <summary>
	''' Number of distinct CodeOctagri values over direct invoices and invoices of sub-bordereaux,
	''' computed once at print start for the summary block.
	''' </summary>
	Private _NbTiers As Integer
	''' <summary>
	''' Section printed on the current listing page; OnDocumentPrintPage sets it again from the
	''' queue contents before each listing page.
	''' </summary>
	Private _Mode As ModeElements

	''' <summary>
	''' Print model chosen at construction; it decides which queues are filled, which count line the
	''' summary shows and which columns the listing rows have.
	''' </summary>
	Private ReadOnly _ModeleDoc As ModeleBordereauAtm = ModeleBordereauAtm.NonDefini

#Region "Constantes et structures locales"

	''' <summary>
	''' Kinds of listing page; one value is chosen per page and selects both the subtitle and the
	''' queue that PrintPageDetail reads.
	''' </summary>
	Private Enum ModeElements As Integer
		NonDefini = 0
		Bordereaux = 1
		Factures = 2
		ListeCheptels = 3
	End Enum

#End Region

#Region "Constructeur(s)"

	''' <summary>
	''' Instancie un objet permettant l'impression de l'état.
	''' </summary>
	''' <param name="modele">Modèle utilisé pour l'impression du bordereau.</param>
	Public Sub New(bordereauAtm As BordereauAtm, imprimante As String, nbCopies As Int32, modele As ModeleBordereauAtm)
		' Delegates with bOnlyPageGarde set to False, so the full document with listing pages is
		' printed.
		Me.New(bordereauAtm, imprimante, nbCopies, modele, False)
	End Sub

	''' <summary>
	''' Instancie un objet permettant l'impression de l'état.
	''' </summary>
	Public Sub New(bordereauAtm As BordereauAtm, imprimante As String, nbCopies As Int32, modele As ModeleBordereauAtm, bOnlyPageGarde As Boolean)
		' The base class receives the title, layout values and margins of 40 on all four sides
		' before the model is checked, so a rejected model throws only after base construction has
		' run.
		MyBase.New("Bordereau Reversement ATM", False, 20.0F, New Margins(40, 40, 40, 40), imprimante, nbCopies)
		' NonDefini is refused at once because the layout branches in this class only handle
		' BordereauxTitres and Cheptels.
		If modele = ModeleBordereauAtm.NonDefini Then
			Throw New InvalidOperationException("Le modèle utilisé pour l'impression de ce bordereau A.T.M doit être défini !")
		End If
		' The bordereau is stored as given; the check for Nothing happens later, in
		' CheckDataIsValid.
		_Bordereau = bordereauAtm
		_ModeleDoc = modele
		_OnlyPageDeGarde = bOnlyPageGarde
	End Sub

#End Region

#Region "Impression"

	Protected Overrides Function CheckDataIsValid() As Boolean
		' A missing bordereau and one with zero elements are both treated as nothing to print.
		If _Bordereau Is Nothing OrElse _Bordereau.NombreElements = 0 Then
			' Shows the base class's no-element prompt before reporting failure.
			Me.PromptInfoNoElement()
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Predicts the page count: cover pages from the number of yearly details, plus, unless only
	''' cover pages are wanted, listing pages from a replay of the fit test PrintPageDetail applies.
	''' The figures match the printed result only when OnDocumentBeginPrint has filled the queues
	''' and no page has dequeued from them yet.
	''' </summary>
	Protected Overrides Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Int32
		Dim hTotalPage1, hTotalPagesSuivantes As Single

		Dim resultat As Int32
		Dim nbPagesBordereaux As Int32 = 0
		Dim nbPagesFactures As Int32 = 0
		Dim nbPagesCheptels As Int32 = 0

		' The margin bounds are read from e for every height below, so a missing argument is
		' refused before any arithmetic.
		ArgumentNullException.ThrowIfNull(e, "e")

		' Fixed height used on the first cover page: header, 30 separator, 50 band, 140 summary
		' rows, a 200-high summary table (six rows of 30 plus 20), then 10 and 30 of spacing and
		' the footer.
		hTotalPage1 = HauteurEntetePageGarde + 30.0F + _HEntetePagePaysage + _HCaractGeneralSansTableau + GetHauteurBilanCVO(30.0F, 20.0F) + 10.0F + 30.0F + HauteurPiedPage
		' Yearly tables that fit on page one, each counted at 130 (six rows of 20 plus 10); Floor
		' drops any partial table, since a table is never split.
		Dim nbLignesPage1 As Int32 = CInt(Math.Floor((e.MarginBounds.Height - hTotalPage1) / GetHauteurBilanCVO(20.0F, 10.0F)))
		' Later cover pages carry no summary block, only the header, the 30 separator and the
		' footer, so more tables fit on them.
		hTotalPagesSuivantes = BaseComptabiliteEtat.HauteurEntetePageGarde + 30.0F + Me.HauteurPiedPage
		Dim nbLignesPagesSuivantes As Int32 = CInt(Math.Floor((e.MarginBounds.Height - hTotalPagesSuivantes) / GetHauteurBilanCVO(20.0F, 10.0F)))

		' When every detail fits on page one there is a single cover page, including when there
		' are no details at all.
		If _Details.Count <= nbLignesPage1 Then
			resultat = 1
		Else
			' Soustraction le nombre de lignes de la première page au nombre de lignes total
			Dim nbLignesTotal As Int32 = _Details.Count - nbLignesPage1
			' Calcul du nombre de pages restantes nécessaires
			If nbLignesTotal Mod nbLignesPagesSuivantes = 0 Then
				' Remaining tables fill whole pages exactly, e.g. 10 remaining at 5 per page gives
				' 1 + 2 = 3 cover pages.
				resultat = 1 + nbLignesTotal \ nbLignesPagesSuivantes
			Else
				' A partial last page adds one more: with 3 tables on page one, 5 per later page
				' and 14 details, 11 remain, 11 \ 5 = 2, so 1 + 2 + 1 = 4 cover pages.
				resultat = 1 + nbLignesTotal \ nbLignesPagesSuivantes + 1
			End If
		End If

		Dim nbPagesTotal As Int32 = 0
		If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then
			' Usable height on a listing page: margin height minus the 50 title band, the 27-high
			' header row and the footer, which is the same limit PrintPageDetail applies.
			Dim hPage As Single = e.MarginBounds.Height - _HEntetePagePaysage - _HLigne - HauteurPiedPage
			Dim hRestante As Single

			'Impression des bordereaux du bilan de fin de campagne :
			If _Bordereaux.Count > 0 Then
				'Il y a au moins une page pour les bordereaux
				nbPagesBordereaux = 1
				' Greedy fill: each element takes its whole height on the current page or starts a
				' new one; an element is never split across pages.
				hRestante = hPage
				Dim iNbElementsThisPage As Int32 = 0
				For Each bord As BilanCvoBordereau In _Bordereaux
					' Element height is its line count times 27; an element with 5 species needs 3
					' lines, so 81.
					Dim hBord As Single = CalculateNbLignesForElement(bord) * _HLigne
					If hBord <= hRestante Then
						hRestante -= hBord
						iNbElementsThisPage += 1
					Else
						'Aller à la page suivante
						iNbElementsThisPage = 1
						' The element that did not fit opens the next page and already uses part
						' of it, so the new page starts with less than hPage left.
						hRestante = hPage - hBord
						nbPagesBordereaux += 1
					End If
				Next
			End If

			'Impression des factures du bilan de fin de campagne :
			If _Factures.Count > 0 Then
				'Il y a au moins une page pour les factures
				nbPagesFactures = 1
				' Invoices start on a fresh page because PrintPageDetail prints one section per
				' page and only moves on once the bordereau queue is empty.
				hRestante = hPage
				For Each fact As BilanCvoFacture In _Factures
					Dim hFact As Single = CalculateNbLignesForElement(fact) * _HLigne
					If hFact <= hRestante Then
						hRestante -= hFact
					Else
						'Aller à la page suivante
						hRestante = hPage - hFact
						' As for bordereaux, the overflowing invoice becomes the first one on the
						' new page.
						nbPagesFactures += 1
					End If
				Next
			End If
		ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then
			' Same usable height as in BordereauxTitres, since listing pages of both models draw
			' the same title band and header row.
			Dim hPage As Single = e.MarginBounds.Height - _HEntetePagePaysage - _HLigne - HauteurPiedPage
			Dim hRestante As Single
			If _Cheptels.Count > 0 Then
				'Il y a au moins une page pour les cheptels
				nbPagesCheptels = 1
				hRestante = hPage
				For Each chep As FactureCollection In _Cheptels
					' A group's height comes from the combined CVO totals of its invoices, exactly
					' as PrintPageDetail measures it before dequeuing.
					Dim hChep As Single = CalculateNbLignesForElement(chep.BilanCvo) * _HLigne
					If hChep <= hRestante Then
						hRestante -= hChep
					Else
						'Aller à la page suivante
						hRestante = hPage - hChep
						' The overflowing group opens the next page, counted the same way as
						' bordereaux and invoices.
						nbPagesCheptels += 1
					End If
				Next
			End If
		End If

		' Calcul final
		nbPagesTotal = resultat + If(_OnlyPageDeGarde, 0, nbPagesBordereaux + nbPagesFactures + nbPagesCheptels)

		' The total is the cover count plus, unless only cover pages are wanted, the three section
		' counts, of which only those for the current model can be non-zero.
		Return nbPagesTotal
	End Function

	''' <summary>
	''' Returns how many 27-high lines an element needs: two species share a line, so the species
	''' count is halved and rounded up, e.g. 5 species give 5 \ 2 = 2, then 4 &lt; 5 adds one for 3.
	''' Nothing or zero species gives 0.
	''' </summary>
	Private Shared Function CalculateNbLignesForElement(elem As ITotauxCvo) As Int32
		Dim nbCvoLignes As Int32 = 0
		If elem IsNot Nothing Then
			Dim nbEspeces As Int32 = elem.CvoNombreEspeces
			nbCvoLignes = nbEspeces \ 2
			If nbCvoLignes * 2 < nbEspeces Then
				nbCvoLignes += 1
			End If
		End If
		Return nbCvoLignes
	End Function


	''' <summary>
	''' Runs before the first page: fills the queues according to the model, counts distinct tiers
	''' and queues the yearly details, so every later page and the page count read from this state.
	''' </summary>
	Protected Overrides Sub OnDocumentBeginPrint(e As Drawing.Printing.PrintEventArgs)
		' Starts in cover mode so the page settings query treats the first page as a cover page.
		_IsPrintingElements = False
		' Shows the no-element prompt for a missing or empty bordereau.
		CheckDataIsValid()

		If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then
			' Invoices and sub-bordereaux are queued in the order the bordereau returns them,
			' which is the listing order.
			For Each fact As BilanCvoFacture In _Bordereau.Factures
				_Factures.Enqueue(fact)
			Next
			For Each bord As BilanCvoBordereau In _Bordereau.Bordereaux
				_Bordereaux.Enqueue(bord)
			Next
		ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then
			' Groups every invoice, whether attached directly or through a sub-bordereau, by a
			' text key joining tiers number and year with a dash, so one tiers over two years
			' forms two groups.
			Dim dic As New Dictionary(Of String, FactureCollection)
			For Each fact As BilanCvoFacture In _Bordereau.Factures
				'Recherche du cheptel correspondant
				Dim cleCheptel As String = ToFormatInvariant("{0}-{1}", fact.Facture.NumeroTiers, fact.Facture.Annee)
				' The first invoice for a key creates the group; later ones are appended to it.
				If Not dic.ContainsKey(cleCheptel) Then dic.Add(cleCheptel, FactureCollection.NewInstance())
				dic(cleCheptel).Add(fact.Facture)
			Next
			For Each bord As BilanCvoBordereau In _Bordereau.Bordereaux
				' Invoices reached through sub-bordereaux join the same groups as direct ones, so
				' a tiers present in both is listed once per year.
				For Each fact As Facture In bord.Bordereau.Factures
					'Recherche du cheptel correspondant
					Dim cleCheptel As String = ToFormatInvariant("{0}-{1}", fact.NumeroTiers, fact.Annee)
					If Not dic.ContainsKey(cleCheptel) Then dic.Add(cleCheptel, FactureCollection.NewInstance())
					dic(cleCheptel).Add(fact)
				Next
			Next
			'Enqueuing of sorted elements.
			For Each kvp As KeyValuePair(Of String, FactureCollection) In From elt In dic Order By elt.Key
				' Only the group is queued; its key is no longer needed once the order is set.
				_Cheptels.Enqueue(kvp.Value)
			Next
		End If


		'Calcul du nombre de tiers
		Dim tiers As New HashSet(Of String)
		' Distinct tiers are counted by CodeOctagri, not by the tiers number used for the groups,
		' over both direct invoices and those of sub-bordereaux.
		For Each bilfact As BilanCvoFacture In _Bordereau.Factures
			Dim codeOctagri As String = bilfact.Facture.CodeOctagri
			If Not tiers.Contains(codeOctagri) Then tiers.Add(codeOctagri)
		Next
		For Each bilord As BilanCvoBordereau In _Bordereau.Bordereaux
			For Each fact As Facture In bilord.Bordereau.Factures
				Dim codeOctagri As String = fact.CodeOctagri
				If Not tiers.Contains(codeOctagri) Then tiers.Add(codeOctagri)
			Next
		Next
		' Stored for the Nb. Tiers field of the page 1 summary block.
		_NbTiers = tiers.Count

		' Yearly details are queued last, in the bordereau's order; both the cover page count and
		' the cover page loop depend on this queue.
		For Each detail As BordereauAtmDetail In _Bordereau.Details
			_Details.Enqueue(detail)
		Next
	End Sub

	''' <summary>
	''' Every branch sets portrait orientation, for cover pages and for listing pages of either
	''' model.
	''' </summary>
	Protected Overrides Sub OnDocumentQueryPageSettings(e As Drawing.Printing.QueryPageSettingsEventArgs)
		ArgumentNullException.ThrowIfNull(e, "e")
		If _IsPrintingElements Then
			If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then

				e.PageSettings.Landscape = False
				Return

			ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then

				e.PageSettings.Landscape = False
				Return

			End If
		Else
			e.PageSettings.Landscape = False
		End If
	End Sub


	Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
		If (e Is Nothing) Then Throw New NullReferenceException("e")

		' Cover-only run: cover pages are printed while yearly details remain, and the run then
		' stops.
		If (_OnlyPageDeGarde) Then
			PrintPageDeGarde(e)
			' PrintPageDeGarde always requests another page, so this is where a cover-only run
			' ends once the details are exhausted.
			If (_Details.Count = 0) Then e.HasMorePages = False
		Else
			' Full run: cover pages come first, as long as any yearly detail is still queued.
			If (_Details.Count > 0) Then
				PrintPageDeGarde(e)
			Else
				' Sections follow a fixed order, bordereaux, then invoices, then cheptel groups,
				' and each page prints a single section; the next page moves on only after the
				' current queue is empty.
				If _Bordereaux.Count > 0 Then
					_Mode = ModeElements.Bordereaux
				ElseIf _Factures.Count > 0 Then
					_Mode = ModeElements.Factures
				ElseIf _Cheptels.Count > 0 Then
					_Mode = ModeElements.ListeCheptels
				End If
				' PrintPageDetail decides whether another page follows.
				PrintPageDetail(e)
			End If
		End If
	End Sub

	''' <summary>
	''' Nothing to release here; fonts are disposed by their Using blocks where they are created.
	''' </summary>
	Protected Overrides Sub OnDocumentEndPrint(e As PrintEventArgs)
		' Rien.
	End Sub

#Region "Impression de la page de garde"

	''' <summary>
	''' Prints one cover page: header, the summary block on page 1 only, then as many yearly tables
	''' as fit, then the footer.
	''' </summary>
	Private Sub PrintPageDeGarde(e As EtatPrintPageEventArgs)
		Dim yPos As Single = 0
		' The header routine returns the Y position below it, from which the rest of the page
		' continues.
		yPos = PrintEntetePageGarde(yPos, ToFormatInvariant("Bordereau A.T.M n° {0}", _Bordereau.LibelleNumeroBordereauAtmComplet), _Bordereau.Description, _Bordereau.AnneeComptable, Nothing, _Bordereau.Organisme, e)

		'Separator
		yPos += 30.0F
		' Later cover pages skip the summary block, matching the smaller fixed height
		' InternalCalculNombrePages assumes for them.
		If MyBase.CurrentPageNumber = 1 Then
			'Print caracteristiques générales :
			yPos = PrintPageDeGarde_CaractGenerale(yPos, e)

			' Gap of 20 between the summary frame and the yearly details title.
			yPos += 20.0F
		End If

		'Détail de chaque ligne
		PrintDetails(yPos, _Details, e)

		' Impression du bas de page
		PrintBasDePage(e)

		' Once the last detail is printed the following pages are listing pages, which
		' OnDocumentQueryPageSettings learns through this flag.
		If (_Details.Count = 0) Then _IsPrintingElements = True
		' Pour le moment, avec n'importe ce modèle, il faudra imprimer 
		' en plus le détail des bordereaux / pièces / factures...
		e.HasMorePages = True
	End Sub

	''' <summary>
	''' Height of the title band on listing pages and above the summary frame; PrintDetails also
	''' uses it as the left indent of yearly tables.
	''' </summary>
	Private Const _HEntetePagePaysage As Single = 50.0F
	''' <summary>
	''' Height taken by the summary text rows before the CVO table: the rows end 130 below the
	''' section title, plus a 10 gap.
	''' </summary>
	Private Const _HCaractGeneralSansTableau As Single = 140.0F
	''' <summary>
	''' Height of one table line on listing pages; an element of n lines is n times 27 high, and the
	''' header row is one line.
	''' </summary>
	Private Const _HLigne As Single = 27.0F

	''' <summary>
	''' Impression d'une page de garde pour l'état.
	''' </summary>
	Private Function PrintPageDeGarde_CaractGenerale(yPos As Single, e As EtatPrintPageEventArgs) As Single
		' Draws the general-characteristics block of page 1 and its CVO summary table, returning
		' the Y below the surrounding frame.
		Dim w As Single = e.MarginBounds.Width
		' Kept so the frame drawn at the end can be placed relative to where the block began.
		Dim yStart As Single = yPos

		Using fTitre As New Drawing.Font("Arial", 20, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
			Using fTitreTexte As New Drawing.Font("Arial", 12, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
				Using fText As New Drawing.Font("Arial", 12, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
					' The section title occupies 20 to 50 below the start; the frame drawn at the
					' end begins just under it, at 50.
					yPos += 20.0F
					MyBase.DrawString("Caractéristiques générales :", fTitre, Drawing.Brushes.Black, New RectangleF(0, yPos, w, 30.0F), Me.TxtAlignMiddleLeft)
					yPos += 30.0F

					' The count line depends on the model: element counts for BordereauxTitres,
					' the number of cheptel groups for Cheptels.
					If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then
						'Nombre d'éléments :
						MyBase.DrawString("Nombre d'éléments :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(10, yPos + 10.0F, 190, 30.0F), Me.TxtAlignMiddleLeft)
						MyBase.DrawString(ToFormat("{0} (Bordereaux : {1} - Titres : {2})", _Bordereau.NombreElements, _Bordereau.NombreBordereaux, _Bordereau.NombreFactures), fText, Drawing.Brushes.Black, New RectangleF(200, yPos + 10.0F, w - 200, 30.0F), Me.TxtAlignMiddleLeft)
					ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then
						MyBase.DrawString("Nombre de cheptels :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(10, yPos + 10.0F, 190, 30.0F), Me.TxtAlignMiddleLeft)
						' The group count is read from the queue, so it is only right while no
						' listing page has dequeued a group, which holds on page 1.
						MyBase.DrawString(_Cheptels.Count.ToNumberString() & " (regroupement cheptel/campagne)", fText, Drawing.Brushes.Black, New RectangleF(200, yPos + 10.0F, w - 200, 30.0F), Me.TxtAlignMiddleLeft)
					End If

					'Date de clôture :
					MyBase.DrawString("Date de clôture :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(10, yPos + 40.0F, 190, 30.0F), Me.TxtAlignMiddleLeft)
					' Text rows are 30 apart at offsets 10, 40, 70 and 100; labels start at X 10
					' and values at fixed positions to their right.
					MyBase.DrawString(_Bordereau.DateClotureCompte.ToShortDateString(), fText, Drawing.Brushes.Black, New RectangleF(200, yPos + 40.0F, 200, 30.0F), Me.TxtAlignMiddleLeft)

					'Date de validation :
					MyBase.DrawString("Date de validation :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(400, yPos + 40.0F, 200, 30.0F), Me.TxtAlignMiddleLeft)
					If _Bordereau.HasValidation Then
						' The validation date is printed only when the bordereau has one.
						MyBase.DrawString(_Bordereau.DateValidation.ToShortDateString(), fText, Drawing.Brushes.Black, New RectangleF(600, yPos + 40.0F, w - 600, 30.0F), Me.TxtAlignMiddleLeft)
					Else
						' Without validation the field shows NON VALIDE instead of a date.
						MyBase.DrawString("NON VALIDE", fText, Drawing.Brushes.Black, New RectangleF(600, yPos + 40.0F, w - 600, 30.0F), Me.TxtAlignMiddleLeft)
					End If

					'Nombre de cotisations :
					MyBase.DrawString("Nb. cotisations :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(10, yPos + 70.0F, 150, 30.0F), Me.TxtAlignMiddleLeft)
					' Label and value pairs sit at X 10/160, 230/340 and 460/570 on this row; the
					' last value takes the remaining width of the page.
					MyBase.DrawString(_Bordereau.CvoTotal.NombrePieces.ToNumberString(), fText, Drawing.Brushes.Black, New RectangleF(160, yPos + 70.0F, 70, 30.0F), Me.TxtAlignMiddleLeft)

					'Total UBE :
					MyBase.DrawString("Total UBE :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(230, yPos + 70.0F, 110, 30.0F), Me.TxtAlignMiddleLeft)
					' UBE is shown with two decimals.
					MyBase.DrawString(_Bordereau.CvoTotal.TotalUbe.ToNumberString(2), fText, Drawing.Brushes.Black, New RectangleF(340, yPos + 70.0F, 120, 30.0F), Me.TxtAlignMiddleLeft)

					'Nb. Tiers
					MyBase.DrawString("Nb. Tiers :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(460, yPos + 70.0F, 110, 30.0F), Me.TxtAlignMiddleLeft)
					' Tiers count computed in OnDocumentBeginPrint.
					MyBase.DrawString(_NbTiers.ToNumberString(), fText, Drawing.Brushes.Black, New RectangleF(570, yPos + 70.0F, w - 570, 30.0F), Me.TxtAlignMiddleLeft)

					'HT - TVA - TTC
					MyBase.DrawString("Total H.T :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(10, yPos + 100.0F, 100, 30.0F), Me.TxtAlignMiddleLeft)
					' Amounts come from the bordereau's overall CVO totals, with two decimals.
					MyBase.DrawString(_Bordereau.CvoTotal.HT.ToCurrencyString(2), fText, Drawing.Brushes.Black, New RectangleF(110, yPos + 100.0F, 120, 30.0F), Me.TxtAlignMiddleLeft)

					MyBase.DrawString("Total T.V.A :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(230, yPos + 100.0F, 110, 30.0F), Me.TxtAlignMiddleLeft)
					MyBase.DrawString(_Bordereau.CvoTotal.Tva.ToCurrencyString(2), fText, Drawing.Brushes.Black, New RectangleF(340, yPos + 100.0F, 120, 30.0F), Me.TxtAlignMiddleLeft)

					MyBase.DrawString("Total T.T.C :", fTitreTexte, Drawing.Brushes.Black, New RectangleF(460, yPos + 100.0F, 110, 30.0F), Me.TxtAlignMiddleLeft)
					MyBase.DrawString(_Bordereau.CvoTotal.Ttc.ToCurrencyString(2), fText, Drawing.Brushes.Black, New RectangleF(570, yPos + 100.0F, w - 570, 30.0F), Me.TxtAlignMiddleLeft)
				End Using
			End Using
		End Using

		' Skips past the text rows, so the CVO table starts 190 below the start position.
		yPos += _HCaractGeneralSansTableau

		Dim pointPrint As New Drawing.PointF(20, yPos)
		' Table layout is chosen by accounting year: up to 2009 five columns, up to 2014 six,
		' later seven; the yearly details use the same split.
		If (_Bordereau.AnneeComptable <= 2009) Then
			' Drawn 20 in from each side with rows of 30 and font size 10.
			yPos = PrintBilanCVO_Mode1(pointPrint, w - 40, 30, 10, "BILAN C.V.O", _Bordereau)
		ElseIf (_Bordereau.AnneeComptable <= 2014) Then
			yPos = PrintBilanCVO_Mode2(pointPrint, w - 40, 30, 10, "BILAN C.V.O", _Bordereau)
		Else
			yPos = PrintBilanCVO_Mode3(pointPrint, w - 40, 30, 10, "BILAN C.V.O", _Bordereau)
		End If
		' Leaves 10 below the table inside the frame.
		yPos += 10.0F
		' Rounded frame around the text rows and the table, from just below the section title down
		' to 10 under the table.
		MyBase.DrawCurvedRectangle(Pens.Black, New RectangleF(0, yStart + _HEntetePagePaysage, w, yPos - yStart - _HEntetePagePaysage), 20)

		Return yPos
	End Function

	''' <summary>
	''' Prints the yearly CVO tables of a cover page inside a frame that runs to the footer,
	''' dequeuing each printed detail.
	''' </summary>
	Private Sub PrintDetails(yPos As Single, details As Queue(Of BordereauAtmDetail), e As EtatPrintPageEventArgs)
		Dim w As Single = e.MarginBounds.Width
		Dim h As Single = e.MarginBounds.Height


		Using fTitre As New Drawing.Font("Arial", 20, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
			MyBase.DrawString("Détail des campagnes de cotisation :", fTitre, Drawing.Brushes.Black, New RectangleF(0, yPos, w, 30.0F), Me.TxtAlignMiddleLeft)
			' The section title takes 30, and the frame starts right under it.
			yPos += 30.0F
		End Using

		' The frame is drawn before the tables and always reaches the footer, whatever number of
		' tables follow.
		MyBase.DrawCurvedRectangle(Pens.Black, New RectangleF(0, yPos, w, h - yPos - HauteurPiedPage), 20)

		' First table starts 10 inside the frame.
		yPos += 10.0F

		'Un bilan n'est pas tronqué lors de l'impression, donc il faut prendre en compte sa hauteur:
		Dim hauteurBilan As Single = GetHauteurBilanCVO(20.0F, 10.0F)
		' Runs until the queue is empty or the space check below fails; the first table on a page
		' is always printed.
		While _Details.Count > 0
			Dim detail As BordereauAtmDetail = details.Dequeue()

			' Tables are indented 50 from the left and made 100 narrower than the page, which
			' centres them.
			Dim pointPrint As New Drawing.PointF(_HEntetePagePaysage, yPos)
			' Each year gets the table layout of its period, titled with its four-digit year.
			If (detail.Annee <= 2009) Then
				' Rows of 20 and font size 10, the same row height the page count and the space
				' check assume.
				yPos = PrintBilanCVO_Mode1(pointPrint, w - 100, 20, 10, detail.Annee.Notation4Chiffres(), detail)
			ElseIf (detail.Annee <= 2014) Then
				yPos = PrintBilanCVO_Mode2(pointPrint, w - 100, 20, 10, detail.Annee.Notation4Chiffres(), detail)
			Else
				yPos = PrintBilanCVO_Mode3(pointPrint, w - 100, 20, 10, detail.Annee.Notation4Chiffres(), detail)
			End If
			yPos += 10.0F
			' Stops as soon as one more 130-high table (six rows of 20 plus 10) would pass the
			' top of the footer. The remaining years go to the next cover page.
			If (yPos + hauteurBilan > h - HauteurPiedPage) Then Exit While
		End While
	End Sub

	''' <summary>
	''' Height reserved for one CVO table: six rows plus a margin, e.g. rows of 20 with margin 10
	''' give 130.
	''' </summary>
	Private Shared Function GetHauteurBilanCVO(hLigne As Single, marge As Single) As Single
		Return (6 * hLigne) + marge
	End Function

#Region "Impression CVO Mode 1"

	''' <summary>
	''' Impression du tableau de bilan de CVO, et retour de la position en Y du bas du tableau.
	''' </summary>
	''' <param name="topLeftCorner">Point d'impression du coin haut gauche du tableau.</param>
	''' <param name="width">Largeur du tableau.</param>
	''' <param name="hLigne">Taille de hauteur par défaut pour une ligne du tableau.</param>
	''' <param name="fontSize">Taille de police (élégé de 2 points pour le corps du tableau).</param>
	Private Function PrintBilanCVO_Mode1(topLeftCorner As Drawing.PointF, width As Single, hLigne As Int32, fontSize As Int32, titreTableau As String, bil As ITotauxCvo) As Single
		' Body text is 80 percent of the header size, rounded by CInt: 10 gives 8.
		Dim fontSizeText As Int32 = CInt(fontSize * 0.8)
		Dim margesCases As New Margins(5, 5, 0, 0)

		Const nbColonnes As Int32 = 5
		Const nbLignes As Int32 = 6

		' Columns share the width equally: the label column plus one per species group, four here.
		Dim largeurColonne As Single = width / nbColonnes
		Dim PointStart As Drawing.PointF = topLeftCorner

		' PrintTableau draws the 6-by-5 grid first; its return value, the bottom Y of the table,
		' is what this function returns, and the texts are then placed in its cells.
		Dim result As Single = MyBase.PrintTableau(PointStart, nbLignes, nbColonnes, hLigne, largeurColonne)

		Using fontText As New Drawing.Font("Arial", fontSize, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
			Using fontTextCorpus As New Drawing.Font("Arial", fontSizeText, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
				'1ère ligne :
				'===========
				' => [0/0-1/0-2/0-3/0-4/0]
				MyBase.DrawString(titreTableau, fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)

				' => [0/1-0/2-0/3-0/4]
				MyBase.DrawString("Bovins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Ovins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Caprins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				' The Mixte column is filled from CvoForfaitOC in the rows below.
				MyBase.DrawString("Mixte", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)

				'2ème ligne :
				'===========
				MyBase.DrawString("Nb. Cotis.", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				' Figures are right-aligned in their cells, while the row labels in column 0 are
				' centred.
				MyBase.DrawString(ToFormat("{0}", bil.CvoBovin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoOvin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoCaprin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoForfaitOC.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'3ème ligne :
				'===========
				MyBase.DrawString("Total UBE", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				' UBE shows two decimals through the N2 format.
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoBovin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoOvin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoCaprin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoForfaitOC.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'4ème ligne :
				'===========
				MyBase.DrawString("Total HT", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				' Currency amounts use two decimals.
				MyBase.DrawString(bil.CvoBovin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoCaprin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'5ème ligne :
				'===========
				MyBase.DrawString("Total TVA", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoCaprin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'6ème ligne :
				'===========
				MyBase.DrawString("Total TTC", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoCaprin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

			End Using
		End Using

		Return result
	End Function

#End Region

#Region "Impression CVO Mode 2"

	''' <summary>
	''' Impression du tableau de bilan de CVO, et retour de la position en Y du bas du tableau.
	''' </summary>
	''' <param name="topLeftCorner">Point d'impression du coin haut gauche du tableau.</param>
	''' <param name="width">Largeur du tableau.</param>
	''' <param name="hLigne">Taille de hauteur par défaut pour une ligne du tableau.</param>
	''' <param name="fontSize">Taille de police (élégé de 2 points pour le corps du tableau).</param>
	Private Function PrintBilanCVO_Mode2(topLeftCorner As Drawing.PointF, width As Single, hLigne As Int32, fontSize As Int32, titreTableau As String, bil As ITotauxCvo) As Single
		Dim fontSizeText As Int32 = CInt(fontSize * 0.8)
		Dim margesCases As New Margins(5, 5, 0, 0)

		' Six columns: label, then Bovins, Ovi./Cap., Forf. O/C, Equins and Volailles.
		Const nbColonnes As Int32 = 6
		Const nbLignes As Int32 = 6

		Dim largeurColonne As Single = width / nbColonnes
		Dim PointStart As Drawing.PointF = topLeftCorner

		' Grid first, then texts; the returned bottom Y is what callers continue from.
		Dim result As Single = MyBase.PrintTableau(PointStart, nbLignes, nbColonnes, hLigne, largeurColonne)

		Using fontText As New Drawing.Font("Arial", fontSize, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
			Using fontTextCorpus As New Drawing.Font("Arial", fontSizeText, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
				'1ère ligne :
				'===========
				' => [0/0-1/0-2/0-3/0-4/0-5/0]
				MyBase.DrawString(titreTableau, fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)

				' => [0/1-0/2-0/3-0/4-0/5]
				MyBase.DrawString("Bovins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Ovi./Cap.", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Forf. O/C", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Equins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Volailles", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)

				'2ème ligne :
				'===========
				MyBase.DrawString("Nb. Cotis.", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(ToFormat("{0}", bil.CvoBovin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoOvinCaprin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoForfaitOC.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoEquin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoVolaille.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'3ème ligne :
				'===========
				MyBase.DrawString("Total UBE", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoBovin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoOvinCaprin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				' The Forf. O/C UBE cell is greyed instead of holding a figure; its inset of 1
				' keeps the grid lines visible.
				MyBase.FillRectangle(Drawing.Brushes.LightGray, BaseEtat.GetCaseTableau(PointStart, 2, 3, hLigne, largeurColonne, New Margins(1, 1, 1, 1)))
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoEquin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoVolaille.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'4ème ligne :
				'===========
				MyBase.DrawString("Total HT", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvinCaprin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoEquin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoVolaille.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'5ème ligne :
				'===========
				MyBase.DrawString("Total TVA", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvinCaprin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoEquin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoVolaille.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'6ème ligne :
				'===========
				MyBase.DrawString("Total TTC", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvinCaprin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoEquin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoVolaille.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

			End Using
		End Using

		Return result
	End Function

#End Region

#Region "Impression CVO Mode 3"

	''' <summary>
	''' Impression du tableau de bilan de CVO, et retour de la position en Y du bas du tableau.
	''' </summary>
	''' <param name="topLeftCorner">Point d'impression du coin haut gauche du tableau.</param>
	''' <param name="width">Largeur du tableau.</param>
	''' <param name="hLigne">Taille de hauteur par défaut pour une ligne du tableau.</param>
	''' <param name="fontSize">Taille de police (élégé de 2 points pour le corps du tableau).</param>
	Private Function PrintBilanCVO_Mode3(topLeftCorner As Drawing.PointF, width As Single, hLigne As Int32, fontSize As Int32, titreTableau As String, bil As ITotauxCvo) As Single
		Dim fontSizeText As Int32 = CInt(fontSize * 0.8)
		Dim margesCases As New Margins(5, 5, 0, 0)

		' Seven columns: the six-column layout with a Forf. Bov. column after Bovins.
		Const nbColonnes As Int32 = 7
		Const nbLignes As Int32 = 6

		Dim largeurColonne As Single = width / nbColonnes
		Dim PointStart As Drawing.PointF = topLeftCorner

		Dim result As Single = MyBase.PrintTableau(PointStart, nbLignes, nbColonnes, hLigne, largeurColonne)

		Using fontText As New Drawing.Font("Arial", fontSize, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
			Using fontTextCorpus As New Drawing.Font("Arial", fontSizeText, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
				'1ère ligne :
				'===========
				' => [0/0-1/0-2/0-3/0-4/0-5/0-6/0]
				MyBase.DrawString(titreTableau, fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)

				' => [0/1-0/2-0/3-0/4-0/5-0/6]
				MyBase.DrawString("Bovins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Forf. Bov.", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Ovi./Cap.", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Forf. O/C", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Equins", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString("Volailles", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 0, 6, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)

				'2ème ligne :
				'===========
				MyBase.DrawString("Nb. Cotis.", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(ToFormat("{0}", bil.CvoBovin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoForfaitBovin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoOvinCaprin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoForfaitOC.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoEquin.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0}", bil.CvoVolaille.NombrePieces), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 1, 6, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'3ème ligne :
				'===========
				MyBase.DrawString("Total UBE", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoBovin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				' Both flat-rate columns get a grey UBE cell, at columns 2 and 4.
				MyBase.FillRectangle(Drawing.Brushes.LightGray, BaseEtat.GetCaseTableau(PointStart, 2, 2, hLigne, largeurColonne, New Margins(1, 1, 1, 1)))
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoOvinCaprin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.FillRectangle(Drawing.Brushes.LightGray, BaseEtat.GetCaseTableau(PointStart, 2, 4, hLigne, largeurColonne, New Margins(1, 1, 1, 1)))
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoEquin.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(ToFormat("{0:N2}", bil.CvoVolaille.TotalUbe), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 2, 6, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'4ème ligne :
				'===========
				MyBase.DrawString("Total HT", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitBovin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvinCaprin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoEquin.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoVolaille.HT.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 3, 6, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'5ème ligne :
				'===========
				MyBase.DrawString("Total TVA", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitBovin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvinCaprin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoEquin.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoVolaille.Tva.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 4, 6, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

				'6ème ligne :
				'===========
				MyBase.DrawString("Total TTC", fontText, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 0, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleCenter)
				MyBase.DrawString(bil.CvoBovin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 1, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitBovin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 2, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoOvinCaprin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 3, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoForfaitOC.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 4, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoEquin.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 5, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bil.CvoVolaille.Ttc.ToCurrencyString(2), fontTextCorpus, Drawing.Brushes.Black, BaseEtat.GetCaseTableau(PointStart, 5, 6, hLigne, largeurColonne, margesCases), Me.TxtAlignMiddleRight)

			End Using
		End Using

		Return result
	End Function

#End Region

#End Region

#Region "Impression page courante"

	''' <summary>
	''' Prints one listing page for the current _Mode: title band, grey header row, then whole
	''' element rows dequeued from the matching queue until the next one would pass the footer.
	''' </summary>
	Private Sub PrintPageDetail(e As EtatPrintPageEventArgs)
		Dim yPos As Single = 0

		Dim w As Single = e.MarginBounds.Width
		' Bottom limit for rows is the margin height minus the footer, the same space
		' InternalCalculNombrePages works with.
		Dim h As Single = e.MarginBounds.Height - HauteurPiedPage

		Using fSousTitre As New Drawing.Font("Arial", 12, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)
			Using fTitre As New Drawing.Font("Arial", 16, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point)

				' Title and subtitle share one 45-high rectangle, one aligned to its top and the
				' other to its bottom.
				MyBase.DrawString(ToFormatInvariant("Bordereau de reversement A.T.M n° {0}", _Bordereau.LibelleNumeroBordereauAtmComplet), fTitre, Drawing.Brushes.Black, New RectangleF(0, yPos, w, 45.0F), Me.TxtAlignTopCenter)
				If _Mode = ModeElements.Bordereaux Then
					MyBase.DrawString("- Bordereaux -", fSousTitre, Drawing.Brushes.Black, New RectangleF(0, yPos, w, 45.0F), Me.TxtAlignBottomCenter)
				ElseIf _Mode = ModeElements.Factures Then
					MyBase.DrawString("- Titres -", fSousTitre, Drawing.Brushes.Black, New RectangleF(0, yPos, w, 45.0F), Me.TxtAlignBottomCenter)
				ElseIf _Mode = ModeElements.ListeCheptels Then
					MyBase.DrawString("- Cheptels -", fSousTitre, Drawing.Brushes.Black, New RectangleF(0, yPos, w, 45.0F), Me.TxtAlignBottomCenter)
				End If

			End Using
		End Using
		' Rows start below the 50-high title band.
		yPos += _HEntetePagePaysage

		' Passing Nothing as the element makes PrintElement draw the 27-high grey header row
		' instead of data.
		yPos = PrintElement(e, Nothing, String.Empty, String.Empty, Nothing, yPos)

		' Impression du détail
		If _Mode = ModeElements.Bordereaux Then
			While _Bordereaux.Count > 0
				' The head element is read without removing it and dequeued only once its full
				' height is known to fit, so an element is never split across pages.
				If yPos + _HLigne * CalculateNbLignesForElement(_Bordereaux(0)) > h Then Exit While
				Dim b As BilanCvoBordereau = _Bordereaux.Dequeue()
				' Column 1 holds the piece label and column 2 the piece date.
				yPos = PrintElement(e, b.Campagne, b.LibellePiece, b.DatePiece.ToShortDateString(), b, yPos)
			End While
		ElseIf _Mode = ModeElements.Factures Then
			While _Factures.Count > 0
				If yPos + _HLigne * CalculateNbLignesForElement(_Factures(0)) > h Then Exit While
				Dim f As BilanCvoFacture = _Factures.Dequeue()
				yPos = PrintElement(e, f.Campagne, f.LibellePiece, f.DatePiece.ToShortDateString(), f, yPos)
			End While
		ElseIf _Mode = ModeElements.ListeCheptels Then
			While _Cheptels.Count > 0
				' A group's height comes from its combined CVO totals, the same measure used for
				' the page count.
				If yPos + _HLigne * CalculateNbLignesForElement(_Cheptels(0).BilanCvo) > h Then Exit While
				Dim chep As FactureCollection = _Cheptels.Dequeue()
				' Name and address come from the group's first invoice; the totals cover the whole
				' group.
				Dim f As Facture = chep(0)
				' Column 2 receives the recipient and the postal line on two lines; the Cheptels
				' model gives that column a width of 270 and a 7-point font.
				yPos = PrintElement(e, f.Annee, f.NumeroTiersComplet, String.Concat(f.Destinataire1, System.Environment.NewLine, f.CodePostalCommune), chep.BilanCvo, yPos)
			End While
		End If

		' Impression du bas de page
		PrintBasDePage(e)

		' Another page is requested while any section queue still holds elements; otherwise
		' HasMorePages is not set here.
		If _Bordereaux.Count + _Factures.Count + _Cheptels.Count > 0 Then e.HasMorePages = True
	End Sub

	''' <summary>
	''' Imprime un élément client : ligne de tableau structuré.
	''' </summary>
	''' <param name="campagne">Année.</param>
	''' <param name="col1">Descriptif de l'élément 1ere colone.</param>
	''' <param name="col2">Descriptif de l'élément colonne 2.</param>
	Private Function PrintElement(e As EtatPrintPageEventArgs, campagne As Annee, col1 As String, col2 As String, elem As ITotauxCvo, yPos As Single) As Single
		' Draws either the header row, when elem is Nothing, or one element row whose height is
		' its line count times 27, and returns the Y below it.
		Dim wColElement As Single
		' Campaign column is 80 in both models; the two label columns and the number of value
		' columns depend on the model below.
		Dim wColCampagne As Single = 80.0F
		Dim wColLibelle1 As Single = 0.0F
		Dim wColLibelle2 As Single = 0.0F

		Dim itemHeader1 As String = String.Empty
		Dim itemHeader2 As String = String.Empty

		Dim nextHeader As Int32
		Dim nextFont As Int32

		' BordereauxTitres: piece number 100, date 80, six value columns and an 8-point font for
		' column 2.
		If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then
			wColLibelle1 = 100.0F
			wColLibelle2 = 80.0F

			itemHeader1 = "N° Pièce"
			itemHeader2 = "Date"
			nextHeader = 6
			nextFont = 8
		ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then
			wColLibelle1 = 80.0F

			' Haut
			wColLibelle2 = 270.0F

			itemHeader1 = "N° Cheptel"
			itemHeader2 = "Nom Eleveur"
			nextHeader = 5
			nextFont = 7
		End If
		' Value columns share the rest equally, e.g. a 1000-wide page gives (1000 - 80 - 100 - 80)
		' / 6 ≈ 123.3 for BordereauxTitres and (1000 - 80 - 80 - 270) / 5 = 114 for Cheptels.
		wColElement = (e.MarginBounds.Width - wColCampagne - wColLibelle1 - wColLibelle2) / nextHeader

		' Left edges of column 3 and of the first value column.
		Dim xPosColLib1 As Single = wColCampagne + wColLibelle1
		Dim xPosColLib2 As Single = xPosColLib1 + wColLibelle2
		Dim h As Single

		'Template with more than 3 items for the "element" :
		Using fBold8 As New Drawing.Font("Arial", 8, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point),
				fReg8 As New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point),
				fCorpus As New Drawing.Font("Arial", nextFont, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)

			' Nothing selects the header row.
			If elem Is Nothing Then
				' Impression du tableau
				Dim y1 As Single = yPos
				' The header is always exactly one line high.
				h = _HLigne
				Dim y2 As Single = y1 + h

				' Rempli de gris.
				Me.FillRectangle(Drawing.Brushes.LightGray, New RectangleF(0, y1, e.MarginBounds.Width, h))

				' Traitement des lignes horizontales (bord supérieur et inférieur)
				Me.DrawLine(Drawing.Pens.Black, 0, y1, e.MarginBounds.Width, y1)
				Me.DrawLine(Drawing.Pens.Black, 0, y2, e.MarginBounds.Width, y2)

				Me.DrawLine(Drawing.Pens.Black, 0, y1, 0, y2)
				Me.DrawLine(Drawing.Pens.Black, wColCampagne, y1, wColCampagne, y2)
				Me.DrawLine(Drawing.Pens.Black, xPosColLib1, y1, xPosColLib1, y2)
				' One separator at the left edge of each value column; the right border is drawn
				' after the loop.
				For nextHeaderPos As Int32 = 0 To (nextHeader - 1)
					Me.DrawLine(Drawing.Pens.Black, xPosColLib2 + (wColElement * nextHeaderPos), y1, xPosColLib2 + (wColElement * nextHeaderPos), y2)
				Next
				Me.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width, y1, CSng(e.MarginBounds.Width), y2)

				' Impression du texte 
				' ===================
				' Colonne 1 : Campagne
				Me.DrawString("Campagne", fBold8, Drawing.Brushes.Black, New RectangleF(0, y1, wColCampagne, h), Me.TxtAlignMiddleCenter)

				' Colonne 2 : Numéro de Pièce
				Me.DrawString(itemHeader1, fBold8, Drawing.Brushes.Black, New RectangleF(wColCampagne, y1, wColLibelle1, h), Me.TxtAlignMiddleCenter)

				' Colonne 3 : Date de Pièce
				Me.DrawString(itemHeader2, fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib1, y1, wColLibelle2, h), Me.TxtAlignMiddleCenter)

				' BordereauxTitres has a Nb. Cotis. column that Cheptels lacks, so in Cheptels the
				' later headers sit one column further left.
				If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then

					' Colonne 4 : Type Espèce
					Me.DrawString("Espèces", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 0), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 5 : Nombre de cotis
					Me.DrawString("Nb. Cotis.", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 1), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 6 : Total UBE
					Me.DrawString("Total UBE", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 2), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 7 : Total H.T.
					Me.DrawString("Total HT", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 3), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 8 : Total TVA
					Me.DrawString("Total TVA", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 4), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 9 : Total TTC
					Me.DrawString("Total TTC", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 5), y1, wColElement, h), Me.TxtAlignMiddleCenter)

				ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then

					' Colonne 5 : Type Espèce
					Me.DrawString("Espèces", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 0), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 6 : Total UBE
					Me.DrawString("Total UBE", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 1), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 7 : Total H.T.
					Me.DrawString("Total HT", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 2), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 8 : Total TVA
					Me.DrawString("Total TVA", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 3), y1, wColElement, h), Me.TxtAlignMiddleCenter)

					' Colonne 9 : Total TTC
					Me.DrawString("Total TTC", fBold8, Drawing.Brushes.Black, New RectangleF(xPosColLib2 + (wColElement * 4), y1, wColElement, h), Me.TxtAlignMiddleCenter)
				End If
			Else
				' Impression du tableau
				Dim nbCvoLignes As Int32 = CalculateNbLignesForElement(elem)
				Dim y1 As Single = yPos
				' Zero species gives zero height, so such a row takes no vertical space.
				h = nbCvoLignes * _HLigne
				Dim y2 As Single = y1 + h

				' No background for the cheptel/campagne

				Me.DrawLine(Drawing.Pens.Black, 0, y1, 0, y2)
				Me.DrawLine(Drawing.Pens.Black, wColCampagne, y1, wColCampagne, y2)
				Me.DrawLine(Drawing.Pens.Black, xPosColLib1, y1, xPosColLib1, y2)

				Dim iColPos As Int32
				For iColPos = 0 To nextHeader - 1
					Me.DrawLine(Drawing.Pens.Black, xPosColLib2 + (wColElement * iColPos), y1, xPosColLib2 + (wColElement * iColPos), y2)
				Next
				Me.DrawLine(Drawing.Pens.Black, e.MarginBounds.Width, y1, CSng(e.MarginBounds.Width), y2)
				' Only the bottom border is drawn; the top edge is the previous row's bottom or
				' the header's lower line.
				Me.DrawLine(Drawing.Pens.Black, 0, y2, CSng(e.MarginBounds.Width), y2)

				' Impression du texte 
				' ===================
				' Colonne 1 : Campagne
				Me.DrawString(campagne.Notation4Chiffres, fBold8, Drawing.Brushes.Black, New RectangleF(0, y1 + 1.0F, wColCampagne, h - 1), Me.TxtAlignMiddleCenter)

				' Colonne 2 : Numéro de Pièce
				Me.DrawString(col1, fReg8, Drawing.Brushes.Black, New RectangleF(wColCampagne, y1 + 1.0F, wColLibelle1, h - 1), Me.TxtAlignMiddleCenter)

				' Colonne 3 : Date de Pièce
				Me.DrawString(col2, fCorpus, Drawing.Brushes.Black, New RectangleF(xPosColLib1, y1 + 1.0F, wColLibelle2, h - 2), Me.TxtAlignMiddleCenter)

				' Imprime les différentes espèces :
				Dim rangElem As Int32 = 1
				' Species are printed in a fixed order, skipping those with no pieces, and
				' rangElem counts only printed ones, so their number must not exceed
				' CvoNombreEspeces or PrintLigneCVO throws.
				If elem.CvoBovin.NombrePieces > 0 Then
					PrintLigneCVO(e, rangElem, y1, xPosColLib2, wColElement, elem.CvoNombreEspeces, "Bovins", elem.CvoBovin, False)
					rangElem += 1
				End If
				If elem.CvoForfaitBovin.NombrePieces > 0 Then
					' Flat-rate groups pass True, which in Cheptels mode prints 1 forfait instead
					' of a UBE figure.
					PrintLigneCVO(e, rangElem, y1, xPosColLib2, wColElement, elem.CvoNombreEspeces, "Forf. Bov.", elem.CvoForfaitBovin, True)
					rangElem += 1
				End If
				If elem.CvoOvinCaprin.NombrePieces > 0 Then
					PrintLigneCVO(e, rangElem, y1, xPosColLib2, wColElement, elem.CvoNombreEspeces, "Ovi./Cap.", elem.CvoOvinCaprin, False)
					rangElem += 1
				End If
				If elem.CvoForfaitOC.NombrePieces > 0 Then
					PrintLigneCVO(e, rangElem, y1, xPosColLib2, wColElement, elem.CvoNombreEspeces, "Forf. O/C", elem.CvoForfaitOC, True)
					rangElem += 1
				End If
				If elem.CvoEquin.NombrePieces > 0 Then
					PrintLigneCVO(e, rangElem, y1, xPosColLib2, wColElement, elem.CvoNombreEspeces, "Equins", elem.CvoEquin, False)
					rangElem += 1
				End If
				If elem.CvoVolaille.NombrePieces > 0 Then
					PrintLigneCVO(e, rangElem, y1, xPosColLib2, wColElement, elem.CvoNombreEspeces, "Volailles", elem.CvoVolaille, False)
				End If

			End If
		End Using

		' Returns the Y below the row: 27 below for the header, lines times 27 for an element.
		Return yPos + h
	End Function

	''' <summary>
	''' Places one species line inside an element row and draws its name and figures across the
	''' value columns.
	''' </summary>
	Private Sub PrintLigneCVO(e As EtatPrintPageEventArgs, rangEspece As Int32, yPos As Single, xPos As Single, lCol As Single, nbEspeces As Int32, espece As String, bilCvo As MontantCvo, isForfait As Boolean)
		ArgumentNullException.ThrowIfNull(e, "e")

		Dim yPosEspece As Single = 0
		' A rank above the species count is refused, since the layout below has no slot for it.
		If rangEspece > nbEspeces Then Throw New InvalidOperationException("Le rang de traitement d'une espèce est plus élevé que le nombre d'espèces de cet élément.")

		Dim hLigneEspeces As Single
		' Each line is 12.5 high ((27 - 2) / 2) and ranks step down by 13.5; a single species gets
		' 25. With 3 species the block is pushed down by 6.25 so it sits near the middle of the
		' 54-high row.
		Select Case nbEspeces
			Case 1
				' One species fills the single 27-high line, leaving 1 above and below.
				yPosEspece = yPos + 1
				hLigneEspeces = _HLigne - 1 - 1
			Case 2
				If rangEspece = 1 Then yPosEspece = yPos + 1
				' Rank 2 of 2 starts at 1 + 12.5 + 1 = 14.5 below the row top, ending at 27.
				If rangEspece = 2 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1
				hLigneEspeces = (_HLigne - 2) / 2
			Case 3
				If rangEspece = 1 Then yPosEspece = yPos + ((_HLigne - 2) / 4) + 1
				If rangEspece = 2 Then yPosEspece = yPos + ((_HLigne - 2) / 4) + 1 + ((_HLigne - 2) / 2) + 1
				' Ranks 1 to 3 start at 7.25, 20.75 and 34.25, the last ending at 46.75 in a
				' 54-high row.
				If rangEspece = 3 Then yPosEspece = yPos + ((_HLigne - 2) / 4) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				hLigneEspeces = (_HLigne - 2) / 2
			Case 4
				If rangEspece = 1 Then yPosEspece = yPos + 1
				If rangEspece = 2 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1
				If rangEspece = 3 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				' Rank 4 starts at 41.5 and ends at 54, the full two-line height.
				If rangEspece = 4 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				hLigneEspeces = (_HLigne - 2) / 2
			Case 5
				If rangEspece = 1 Then yPosEspece = yPos + 1
				If rangEspece = 2 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1
				If rangEspece = 3 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				If rangEspece = 4 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				' Rank 5 starts at 55 and ends at 67.5 inside an 81-high row of three lines.
				If rangEspece = 5 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				hLigneEspeces = (_HLigne - 2) / 2
			Case 6
				If rangEspece = 1 Then yPosEspece = yPos + 1
				If rangEspece = 2 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1
				If rangEspece = 3 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				If rangEspece = 4 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				If rangEspece = 5 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				' Rank 6 starts at 68.5 and ends at 81, filling three lines.
				If rangEspece = 6 Then yPosEspece = yPos + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1 + ((_HLigne - 2) / 2) + 1
				hLigneEspeces = (_HLigne - 2) / 2
			Case Else
				' A species count above six has no layout and throws.
				Throw New InvalidOperationException("Il y a plus de 6 espèces pour cet élément.")
		End Select


		Using fCorpus As New Drawing.Font("Arial", 8, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
			' In BordereauxTitres the six value columns are species, count, UBE, HT, TVA and TTC;
			' each text is inset 5 on both sides.
			If _ModeleDoc = ModeleBordereauAtm.BordereauxTitres Then

				'Espèce
				MyBase.DrawString(espece, fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleCenter)

				'Nombres et montants
				MyBase.DrawString(bilCvo.NombrePieces.ToNumberString(), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + lCol + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bilCvo.TotalUbe.ToNumberString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 2) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bilCvo.HT.ToCurrencyString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 3) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bilCvo.Tva.ToCurrencyString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 4) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bilCvo.Ttc.ToCurrencyString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 5) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)

			ElseIf _ModeleDoc = ModeleBordereauAtm.Cheptels Then

				'Espèce
				MyBase.DrawString(espece, fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleCenter)

				'Nombres et montants
				If isForfait Then
					' Flat-rate lines show a fixed 1 forfait in the UBE column.
					MyBase.DrawString("1 forfait", fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 1) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				Else
					MyBase.DrawString(bilCvo.TotalUbe.ToNumberString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 1) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				End If
				' Amounts sit one column further left than in BordereauxTitres because Cheptels
				' has no count column.
				MyBase.DrawString(bilCvo.HT.ToCurrencyString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 2) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bilCvo.Tva.ToCurrencyString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 3) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)
				MyBase.DrawString(bilCvo.Ttc.ToCurrencyString(2), fCorpus, Drawing.Brushes.Black, New RectangleF(xPos + (lCol * 4) + 5, yPosEspece, lCol - 10, hLigneEspeces), Me.TxtAlignMiddleRight)

			End If

		End Using
	End Sub

#End Region

#End Region

End Class
End Namespace
