' Prints, for one tiers or for each selected unpaid follow-up, a list of unpaid invoices with one
' section per organism. CheckDataIsValid filters the invoices into per-organism queues.
' OnDocumentPrintPage then drains those queues page by page and prints the header, the table, the
' total and the optional blocks. Shared cursor fields carry the printing position from one page to
' the next. In group mode, each multi-print element dequeues one follow-up and loads its invoices
' before the validity check runs again.
Option Strict On


Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports Lordaren.VB
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions

Namespace Editions.Etats

	Public NotInheritable Class ListeFactureImpayeTiers
		Inherits BaseEtatMulti

		''' <summary>
		''' Invoices of the tiers being printed: set by the first two constructors, or replaced for
		''' each element in group mode.
		''' </summary>
		Dim _Factures As FactureCollection
		''' <summary>
		''' Unpaid invoices grouped by organism, each queue in creation-date order; printing
		''' dequeues from these queues, so they are consumed as pages are drawn.
		''' </summary>
		Dim _DicFactures As Dictionary(Of Organisme, Queue(Of Facture))
		Dim ReadOnly _AvecBlocReponse As Boolean
		''' <summary>
		''' Selected follow-ups still to print; Nothing in single-tiers mode, which makes the
		''' multi-print stop after one element.
		''' </summary>
		Dim ReadOnly _Suivis As Queue(Of SuiviImpaye)
		Dim ReadOnly _ColOrganisme As OrganismeCollection
		Dim ReadOnly _Mode As ModeleListeFactureImpaye
		''' <summary>
		''' Tiers whose address and numbers head each section; in group mode it is taken from the
		''' current follow-up.
		''' </summary>
		Dim _Tiers As Tiers
		''' <summary>
		''' Organism of the section being printed, found by position among the dictionary keys.
		''' </summary>
		Dim _CurrentOrganisme As Organisme
		''' <summary>
		''' Index of the current organism among _DicFactures keys; it advances by one when that
		''' organism's queue is empty.
		''' </summary>
		Dim _OrganismeOffset As Integer
		''' <summary>
		''' Page number inside the current organism's section; 1 means the address header must be
		''' drawn and the section state reset.
		''' </summary>
		Dim _OrganismeCurrentPage As Integer
		''' <summary>
		''' Invoices of the current organism not yet printed; the same queue object as the one in
		''' _DicFactures.
		''' </summary>
		Dim _OrganismeFactures As Queue(Of Facture)
		''' <summary>
		''' Running sum of RestePayer for the rows printed so far in the current section, across its
		''' pages.
		''' </summary>
		Dim _OrganismeTotalAPayer As Decimal

#Region " Constantes "

		''' <summary>
		''' Height kept for the address header on a section's first page; PrintEnteteAdresse always
		''' returns its start plus this value.
		''' </summary>
		Const _HEntetePage1 As Single = 300
		Const _HLigne As Single = 40.0F

		''' <summary>
		''' Column widths in drawing units; the X positions below are their running sums.
		''' </summary>
		Const _LColReference As Single = 90.0F
		Const _LColAnnee As Single = 47.0F
		Const _LColLibelle As Single = 240.0F
		Const _LColTotalTTC As Single = 80.0F
		Const _LColTitre As Single = 80.0F
		Const _LColRelance As Single = 130.0F
		Const _LColResteAPayer As Single = 80.0F

		''' <summary>
		''' With these widths the columns start at 0, 90, 137, 377, 457, 537 and 667, and the last
		''' one ends at 747.
		''' </summary>
		Const _XColReference As Single = 0
		Const _XColAnnee As Single = _LColReference
		Const _XColLibelle As Single = _XColAnnee + _LColAnnee
		Const _XColTotalTTC As Single = _XColLibelle + _LColLibelle
		Const _XColTitre As Single = _XColTotalTTC + _LColTotalTTC
		Const _XColRelance As Single = _XColTitre + _LColTitre
		Const _XColResteAPayer As Single = _XColRelance + _LColRelance

#End Region

#Region " Constructeurs "

		''' <summary>
		''' Single-tiers constructor taking display invoices; they are converted to a
		''' FactureCollection straight away, so the rest of the class only deals with Facture
		''' objects.
		''' </summary>
		Public Sub New(
		  ByVal factures As VisuFactureCollection,
		  ByVal ti As Tiers, ByVal orga As OrganismeCollection,
		  ByVal mode As ModeleListeFactureImpaye,
		  ByVal imprimante As String, ByVal nbCopies As Integer,
		  ByVal avecBlocReponse As Boolean)
			MyBase.New(
			  "Liste des impayés d'un tiers", _
			  False, 20, _
			  New Printing.Margins(40, 40, 40, 40), _
			  imprimante, nbCopies _
			)
			ArgumentNullException.ThrowIfNull(factures, NameOf(factures))
			' The False argument is passed unchanged to ToFactures.
			Me._Factures = factures.ToFactures(False)
			Me._ColOrganisme = orga
			Me._Tiers = ti
			Me._AvecBlocReponse = avecBlocReponse
			Me._Mode = mode
			Me._Suivis = Nothing

		End Sub

		''' <summary>
		''' Single-tiers constructor using an existing FactureCollection as it is; unlike the other
		''' two constructors, it does not check its collection for Nothing.
		''' </summary>
		Public Sub New(
		  ByVal factures As FactureCollection,
		  ByVal ti As Tiers, ByVal orga As OrganismeCollection,
		  ByVal mode As ModeleListeFactureImpaye,
		  ByVal imprimante As String, ByVal nbCopies As Integer,
		  ByVal avecBlocReponse As Boolean)
			MyBase.New(
			  "Liste des impayés d'un tiers", _
			  False, 20, _
			  New Printing.Margins(40, 40, 40, 40), _
			  imprimante, nbCopies _
			)
			Me._Factures = factures
			Me._ColOrganisme = orga
			Me._Tiers = ti
			Me._AvecBlocReponse = avecBlocReponse
			Me._Mode = mode
			Me._Suivis = Nothing

		End Sub

		''' <summary>
		''' Group constructor: no tiers or invoices are set yet; both are filled in for each
		''' follow-up by OnMultiPrintBeginElement.
		''' </summary>
		Public Sub New(
		  ByVal suivis As SuiviImpayeCollection, _
		  ByVal orga As OrganismeCollection, _
		  ByVal mode As ModeleListeFactureImpaye,
		  ByVal imprimante As String, ByVal nbCopies As Integer, _
		  ByVal avecBlocReponse As Boolean)
			MyBase.New(
			  "Liste des impayés d'un groupe de tiers", _
			  False, 20, _
			  New Printing.Margins(40, 40, 40, 40), _
			  imprimante, nbCopies _
			)
			' Only follow-ups with Selected set are queued, in their collection order; with none
			' selected, OnMultiPrintInitialize stops the run.
			ArgumentNullException.ThrowIfNull(suivis, NameOf(suivis))
			Me._Factures = Nothing
			Me._ColOrganisme = orga
			Me._Tiers = Nothing
			Me._AvecBlocReponse = avecBlocReponse
			Me._Mode = mode

			Me._Suivis = New Queue(Of SuiviImpaye)
			For Each suiv As SuiviImpaye In suivis
				If suiv.Selected Then
					Me._Suivis.Enqueue(suiv)
				End If
			Next

		End Sub

#End Region

#Region " OnMulitPrintRefreshDataSource "

		''' <summary>
		''' Stops the multi-print loop at once when there is no follow-up queue, which is the
		''' single-tiers case, or when the queue is empty.
		''' </summary>
		Protected Overrides Sub OnMultiPrintInitialize(ByVal e As EtatMultiPrintEventArgs)
			ArgumentNullException.ThrowIfNull(e, NameOf(e))
			If (Me._Suivis Is Nothing) OrElse (Me._Suivis.Count <= 0) Then
				e.HasMoreElements = False
			End If
		End Sub

		''' <summary>
		''' Loads the next follow-up's invoices and uses its Cheptel as the tiers, so
		''' CheckDataIsValid and printing work on that element.
		''' </summary>
		Protected Overrides Sub OnMultiPrintBeginElement(ByVal e As EtatMultiPrintEventArgs)
			Dim suiv As SuiviImpaye = Me._Suivis.Dequeue()
			Me._Factures = FactureCollection.Load(suiv.Cheptel)
			Me._Tiers = suiv.Cheptel
		End Sub

		''' <summary>
		''' Ends the loop after the element whose follow-up emptied the queue.
		''' </summary>
		Protected Overrides Sub OnMultiPrintEndElement(ByVal e As EtatMultiPrintEventArgs)
			ArgumentNullException.ThrowIfNull(e, NameOf(e))
			If (Me._Suivis.Count <= 0) Then
				e.HasMoreElements = False
			End If
		End Sub

		Protected Overrides Sub OnMultiPrintTerminate(ByVal e As EtatMultiPrintEventArgs)
		End Sub

#End Region

#Region " CheckDataIsValid "

		''' <summary>
		''' Rejects the data when there are no invoices or no tiers, prompting the user, then builds
		''' the per-organism queues and rejects when no invoice survives the filter.
		''' </summary>
		Protected Overrides Function CheckDataIsValid() As Boolean
			If (Me._Factures Is Nothing) OrElse (Me._Factures.Count = 0) Then
				Me.PromptInfoNoElement()
				Return False
			End If
			If (Me._Tiers Is Nothing) Then
				Me.PromptParamNotInitialized("Tiers")
				Return False
			End If
			' The dictionary has to be built before its Count is tested; printing reads it
			' afterwards.
			Me.CreateDictionnaryFactures()
			If (Me._DicFactures.Count = 0) Then
				Me.PromptInfoNoElement()
				Return False
			Else
				Return True
			End If
		End Function

		''' <summary>
		''' Rebuilds _DicFactures from scratch, so calling it again refills queues that earlier
		''' printing has emptied.
		''' </summary>
		Private Sub CreateDictionnaryFactures()
			Dim dicOrga As New Dictionary(Of String, Organisme)
			' An organism filter is built only from a non-empty collection; when it is empty or
			' Nothing, every organism is accepted. For duplicate IdOrganisme values, the first one
			' is kept.
			If (Me._ColOrganisme IsNot Nothing) AndAlso (Me._ColOrganisme.Count > 0) Then
				For Each orga As Organisme In Me._ColOrganisme
					If Not dicOrga.ContainsKey(orga.IdOrganisme) Then
						dicOrga.Add(orga.IdOrganisme, orga)
					End If
				Next
			End If

			' Keeps unpaid invoices whose organism code is in the filter, or all unpaid invoices
			' when there is no filter, sorted by creation date so each queue prints oldest first.
			Dim newFactures = From  _
			 f In Me._Factures _
			Where (f.Etat = EtatFacture.Impaye) _
			  And ((dicOrga.Count = 0) Or dicOrga.ContainsKey(f.CodeOrganisme)) _
			Order By f.DateCreation _
			Select f

			Me._DicFactures = New Dictionary(Of Organisme, Queue(Of Facture))
			If newFactures.Any Then
				For Each f As Facture In newFactures
					' In passport-block mode, only invoices with IsIpg set are listed; other modes
					' take all filtered invoices.
					If (Me._Mode <> ModeleListeFactureImpaye.BloquePasseportIpg) OrElse (f.IsIpg) Then
						Dim orga As Organisme = f.Organisme
						' Invoices of these four organism codes are listed under the organism
						' returned for "CAIAE", so they share one section, header and total.
						Select Case orga.IdOrganisme
							Case "EDE67", "EDE68", "CRAEL", "CARAE"
								orga = Organisme.GetOrganisme("CAIAE")
						End Select
						' Grouping uses the dictionary's comparison of Organisme keys, so two
						' invoices fall in one section only when their Organisme values compare
						' equal.
						If Not Me._DicFactures.ContainsKey(orga) Then
							Me._DicFactures.Add(orga, New Queue(Of Facture))
						End If
						' Totals are recalculated before the invoice is queued, ahead of
						' MontantTotal and RestePayer being read while printing.
						f.RecalculTotaux()
						Me._DicFactures(orga).Enqueue(f)
					End If
				Next
			End If
		End Sub

#End Region

#Region " InternalCalculNombrePages "

		''' <summary>
		''' Estimates how many pages the current organism's section needs by running the same
		''' row-fitting rule as PrintTableauFactures over the queued invoices. Before any organism
		''' is current, it rebuilds the queues and reports a single page.
		''' </summary>
		Protected Overrides Function InternalCalculNombrePages(ByVal e As EtatPrintPageEventArgs) As Integer
			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			Dim hPageDispo As Single = e.MarginBounds.Height
			' Rebuilding here restores queues that an earlier pass, for example a preview, has
			' already drained.
			If (Me._CurrentOrganisme Is Nothing) Then
				Me.CreateDictionnaryFactures()
				Return 1
			Else
				Dim lignePage As Integer = 0
				Dim nbPages As Integer = 1
				Dim lFacture As Single
				' Only the number of queued invoices matters here; the loop walks a count and
				' never touches the queue.
				For i As Integer = Me._OrganismeFactures.Count To 1 Step -1
					If (lignePage = 0) Then
						' Every page reserves three rows and the footer. The reply slip and the
						' passport notice are reserved on every page when requested, and the
						' address header on the first page only.
						lFacture = hPageDispo - _HLigne - _HLigne - _HLigne - Me.HauteurPiedPage
						If (Me._AvecBlocReponse) Then
							lFacture -= _LColLibelle
						End If
						If (Me._Mode = ModeleListeFactureImpaye.BloquePasseportIpg) Then
							lFacture -= _HLigne * 3.0F
						End If
						' Example with a margin height of 1000, a footer of 40 and no optional
						' block: the first page starts at 1000-120-40-300 = 540, and the break
						' fires on the 13th row because 540-13*40-40 < 0. PrintTableauFactures
						' also fits 13 rows there.
						If (nbPages = 1) Then
							lFacture -= _HEntetePage1
						End If
					End If
					lignePage += 1
					lFacture -= _HLigne
					' A page is counted as full once the next row would no longer leave one more
					' row of room; the following iteration then resets lFacture for a new page.
					If ((lFacture - _HLigne) < 0) Then
						lignePage = 0
						nbPages += 1
					End If
				Next

				Return nbPages
			End If
		End Function

#End Region

#Region " OnPrintDocument "

		''' <summary>
		''' Resets the section cursor so each print run starts with the first organism on its first
		''' page.
		''' </summary>
		Protected Overrides Sub OnDocumentBeginPrint(ByVal e As Printing.PrintEventArgs)
			Me._OrganismeOffset = 0
			Me._OrganismeCurrentPage = 1
			Me._CurrentOrganisme = Nothing
		End Sub

		Protected Overrides Sub OnDocumentQueryPageSettings(ByVal e As Printing.QueryPageSettingsEventArgs)
		End Sub

		''' <summary>
		''' Prints one page of the current organism's section. When the queue runs out on this page,
		''' it adds the total, the optional blocks and the final footer, then moves to the next
		''' organism.
		''' </summary>
		Protected Overrides Sub OnDocumentPrintPage(ByVal e As EtatPrintPageEventArgs)
			ArgumentNullException.ThrowIfNull(e, NameOf(e))
			Dim top As Single = 0

			'Entete

			Me._CurrentOrganisme = Me._DicFactures.Keys.ElementAtOrDefault(Me._OrganismeOffset)

			' On a section's first page, the organism's queue is taken and the total restarted.
			' Position 0 of the dictionary keys is the first organism, so _OrganismeOffset must
			' stay below the key count.
			If (Me._OrganismeCurrentPage = 1) Then
				top = Me.PrintEnteteAdresse(top, Me._Tiers, Me._Tiers.AdresseCourrier, Me._CurrentOrganisme, e)
				Me._OrganismeFactures = Me._DicFactures(Me._CurrentOrganisme)
				Me._OrganismeTotalAPayer = 0

				' The fields set just above are what InternalCalculNombrePages reads, so they must
				' be in place before the page count is taken.
				Me.CalculerNombrePages(e)
			End If

			'Tableau des factures

			top = Me.PrintTableauFactures(top, e)

			'Total

			If (Me._OrganismeFactures.Count = 0) Then
				' Reached only when every invoice of the section has been printed, so the total
				' covers the whole section.
				top = Me.PrintTotal(top, e)

				'Bloc réponse

				If (Me._AvecBlocReponse) Then
					top = Me.PrintBlocReponse(top, e)
				End If

				If (Me._Mode = ModeleListeFactureImpaye.BloquePasseportIpg) Then
					Me.PrintInfoBlocagePasseport(top, e)
				End If

				'Bas de page final

				Me.PrintBasDePage(e, Me._CurrentOrganisme.LibelleLong, Me._OrganismeCurrentPage)

				' The next page starts a new section: next organism, page 1, total reset.
				Me._OrganismeOffset += 1
				Me._OrganismeCurrentPage = 1
				Me._OrganismeTotalAPayer = 0

			Else

				'Bas de page

				Me.PrintBasDePage(e, Me._CurrentOrganisme.LibelleLong, Me._OrganismeCurrentPage)

				' Invoices remain for this organism, so the next page continues the same section
				' without the address header.
				Me._OrganismeCurrentPage += 1
			End If

			' Example with two organisms: after the first one's last page, the offset is 1 and 1 <
			' 2, so printing continues; after the second, the offset is 2 and printing stops.
			e.HasMorePages = (Me._OrganismeFactures.Count <> 0) Or (Me._OrganismeOffset < Me._DicFactures.Count)

		End Sub

		Protected Overrides Sub OnDocumentEndPrint(ByVal e As Printing.PrintEventArgs)
		End Sub

#Region " Print... "

		''' <summary>
		''' Draws the logo selected by the organism's accounting code, then the tiers' address,
		''' numbers and the place and date line. It returns initPosY plus _HEntetePage1, whatever
		''' was drawn, so the table always starts at the same height.
		''' </summary>
		Private Function PrintEnteteAdresse(ByVal initPosY As Single, ByVal ti As Tiers, ByVal adresse As GallaTor.Domain.Entities.IAdresse, ByVal orga As Organisme, ByVal e As EtatPrintPageEventArgs) As Single
			Const _hEnteteLigne As Single = 30.0F
			Dim top As Single = initPosY
			Dim lPage As Single = e.MarginBounds.Width

			Select Case orga.CodeComptabilite
				Case "CAB"
					Me.DrawImage(My.Resources.LogoCA67_New, 30, 0, 120, 135)
				Case "GDB"
					Me.DrawImage(My.Resources.GDS67, 0, 0, 180, 72)
				Case "CRA"
					Me.DrawImage(My.Resources.LogoCRA_New, 30, 0, 120, 135)
				Case "CAR"
					Me.DrawImage(My.Resources.LogoCARA, 30, 0, 120, 136)
				Case "CAI"
					Me.DrawImage(My.Resources.LogoCAIA, 30, 0, 120, 136)
				Case "ALV"
					Me.DrawImage(My.Resources.LogoCAIA, 30, 0, 120, 136)
					Me.DrawImage(My.Resources.AlsaceVolaille, lPage - 85.0F, 0.0F, 80.0F, 64.0F)
				' This code draws no logo and does not fall to the error below.
				Case "ATM"
				Case "GDS"
					Me.DrawImage(My.Resources.LogoGdsAlsace, 0, 0, 180, 60)
				Case Else

					' Any other accounting code stops the page with an exception, so each new code
					' needs a case here.
					Throw New InvalidOperationException(
   "Aucun logo n'est défini pour la comptabilité de type '{0}'.".ToFormatInvariant(orga.CodeComptabilite)
					  )
			End Select
			Using fCourrier As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point)
				Using fOrga As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
					Using fNumClient As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
						Using fetiquette As New Font("Arial", 10, FontStyle.Underline, GraphicsUnit.Point)
							Using fDestinataire As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)

								Me.DrawString(orga.NomService, fOrga, Brushes.Black, New RectangleF(0, 135, 180, 15), Me.TxtAlignMiddleCenter)
								Me.DrawString(adresse.AdresseCompleteFormatted, fDestinataire, Brushes.Black, New RectangleF(365.0F, top + _hEnteteLigne, lPage - 60.0F, _hEnteteLigne * 5.0F), Me.TxtAlignTopLeft)
								Me.DrawString("N° de tiers :", fetiquette, Brushes.Black, New RectangleF(0.0F, top + _hEnteteLigne, 90.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString(ti.FormattedNumeroTiers, fNumClient, Brushes.Black, New RectangleF(90.0F, top + _hEnteteLigne, 200.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString("Téléphone 1 :", fetiquette, Brushes.Black, New RectangleF(0.0F, top + (_hEnteteLigne * 2.0F), 100.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString(ti.Telephone1Formatted, fNumClient, Brushes.Black, New RectangleF(100.0F, top + (_hEnteteLigne * 2.0F), 200.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString("Téléphone 2 :", fetiquette, Brushes.Black, New RectangleF(0.0F, top + (_hEnteteLigne * 3.0F), 100.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString(ti.Telephone2Formatted, fNumClient, Brushes.Black, New RectangleF(100.0F, top + (_hEnteteLigne * 3.0F), 200.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString("N° de fax :", fetiquette, Brushes.Black, New RectangleF(0.0F, top + (_hEnteteLigne * 4.0F), 100.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								Me.DrawString(ti.FaxFormatted, fNumClient, Brushes.Black, New RectangleF(100.0F, top + (_hEnteteLigne * 4.0F), 200.0F, _hEnteteLigne), Me.TxtAlignTopLeft)
								' The controller line is printed only for an organism with EstEde
								' set, when the tiers has an agent name and the mode is not the
								' passport block.
								If (orga.EstEde) AndAlso Not String.IsNullOrEmpty(ti.NomAgentCL) _
								   And Me._Mode <> ModeleListeFactureImpaye.BloquePasseportIpg Then
									Me.DrawString("N° contrôleur :", fetiquette, Brushes.Black, New RectangleF(0.0F, top + (_hEnteteLigne * 6.0F), 110.0F, _hEnteteLigne * 1.5F), Me.TxtAlignTopLeft)
									Me.DrawString(ti.NomAgentCL, fNumClient, Brushes.Black, New RectangleF(110.0F, top + (_hEnteteLigne * 6.0F), 400.0F, _hEnteteLigne * 1.5F), Me.TxtAlignTopLeft)
								End If
								' The date line is right-aligned in a box as wide as the header
								' height constant, against the right margin.
								Me.DrawString("Villebourg, le {0}".ToFormatInvariant(Date.Now.ToShortDateString()), fCourrier, Brushes.Black, New RectangleF(lPage - _HEntetePage1, top + (_hEnteteLigne * 6.0F), _HEntetePage1, _hEnteteLigne * 1.5F), Me.TxtAlignTopRight)
							End Using
						End Using
					End Using
				End Using
			End Using
			Return initPosY + _HEntetePage1
		End Function

		''' <summary>
		''' Draws the title box and the column header row, then dequeues and draws as many invoice
		''' rows as fit on the page, adding each row's RestePayer to the section total. When
		''' invoices remain, it writes the next page number and returns the y position of the last
		''' line drawn.
		''' </summary>
		Private Function PrintTableauFactures(ByVal initPosY As Single, ByVal e As EtatPrintPageEventArgs) As Single
			Dim top As Single = initPosY
			Dim lPage As Single = e.MarginBounds.Width
			Dim hPageDispo As Single = e.MarginBounds.Height


			Using fEE As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
				Using fTitre As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
					Using fTotal As New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Point)
						Using fSuite As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
							Using fEditionTitle As New Font("Arial", 16, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline)

								' The date in the title is the print date, not a date taken from
								' the invoices.
								Dim editionTitle As String = If(Me._Mode = ModeleListeFactureImpaye.BloquePasseportIpg,
								 "Liste des factures IPG/CPB impayées au {0}".ToFormatInvariant(Date.Now.ToShortDateString),
								 "Liste des factures impayées au {0}".ToFormatInvariant(Date.Now.ToShortDateString))

								' The title box takes the first line; the header row follows one
								' line lower.
								Me.DrawCurvedRectangle(Pens.Black, New RectangleF(50.0F, top, lPage - 100.0F, _HLigne), 10)
								Me.DrawString(editionTitle, fEditionTitle, Brushes.Black, New RectangleF(50.0F, top, lPage - 100.0F, _HLigne), Me.TxtAlignMiddleCenter)

								'Entetes tableau
								top += _HLigne
								Me.FillRectangle(Brushes.LightGray, New RectangleF(0.0F, top, e.MarginBounds.Width, _HLigne))
								Me.DrawLine(Pens.Black, 0.0F, top, e.MarginBounds.Width, top)
								Me.DrawLine(Pens.Black, 0.0F, top + _HLigne, e.MarginBounds.Width, top + _HLigne)

								Me.DrawLine(Pens.Black, 0.0F, top, 0.0F, top + _HLigne)
								Me.DrawLine(Pens.Black, 90.0F, top, 90.0F, top + _HLigne)
								Me.DrawLine(Pens.Black, _XColLibelle, top, _XColLibelle, top + _HLigne)
								Me.DrawLine(Pens.Black, _XColTotalTTC, top, _XColTotalTTC, top + _HLigne)
								Me.DrawLine(Pens.Black, _XColTitre, top, _XColTitre, top + _HLigne)
								Me.DrawLine(Pens.Black, _XColRelance, top, _XColRelance, top + _HLigne)
								Me.DrawLine(Pens.Black, _XColResteAPayer, top, _XColResteAPayer, top + _HLigne)
								Me.DrawLine(Pens.Black, e.MarginBounds.Width, top, e.MarginBounds.Width, top + _HLigne)

								Me.DrawString("Type" & Environment.NewLine & "Référence", fTitre, Brushes.Black, New RectangleF(0.0F, top, 90.0F, _HLigne), Me.TxtAlignMiddleCenter)
								Me.DrawString("Année", fTitre, Brushes.Black, New RectangleF(90.0F, top, _LColAnnee, _HLigne), Me.TxtAlignMiddleCenter)
								Me.DrawString("Détail de la prestation", fTitre, Brushes.Black, New RectangleF(_XColLibelle, top, _LColLibelle, _HLigne), Me.TxtAlignMiddleCenter)
								Me.DrawString("Total TTC", fTitre, Brushes.Black, New RectangleF(_XColTotalTTC, top, 80.0F, _HLigne), Me.TxtAlignMiddleCenter)
								Me.DrawString("N° titre CA" & Environment.NewLine & "Date titre", fTitre, Brushes.Black, New RectangleF(_XColTitre, top, 80.0F, _HLigne), Me.TxtAlignMiddleCenter)
								Me.DrawString("Date dernière relance" & Environment.NewLine & "Type relance", fTitre, Brushes.Black, New RectangleF(_XColRelance, top, _LColRelance, _HLigne), Me.TxtAlignMiddleCenter)
								Me.DrawString("Reste à payer", fTitre, Brushes.Black, New RectangleF(_XColResteAPayer, top, 80.0F, _HLigne), Me.TxtAlignMiddleCenter)

								' Space kept for the optional end blocks, using the same amounts
								' as InternalCalculNombrePages so both agree on rows per page.
								Dim hBlocs As Single = If(Me._AvecBlocReponse, _LColLibelle, 0.0F) + If(Me._Mode = ModeleListeFactureImpaye.BloquePasseportIpg, _HLigne * 3.0F, 0.0F)
								While (Me._OrganismeFactures.Count > 0)

									' A row is drawn only if it, the continuation line, one
									' more row and the space kept for the reply slip and the
									' passport notice still fit above the footer. Rows not drawn
									' stay queued for the next page.
									If (top + _HLigne + _HLigne + _HLigne + Me.HauteurPiedPage + hBlocs) > hPageDispo Then
										Exit While
									End If

									' Example with a margin height of 1000, a footer of 40 and no
									' block, on the first page: top is 340 before the first row
									' and rows are drawn while top ≤ 840, which gives 13 rows.
									' Later pages start at 40 and give 21.
									top += _HLigne
									'lignes
									Dim fact As Facture = Me._OrganismeFactures.Dequeue()
									Me.DrawLine(Pens.Black, 0.0F, top + _HLigne, e.MarginBounds.Width, top + _HLigne)

									Me.DrawLine(Pens.Black, 0.0F, top, 0.0F, top + _HLigne)
									Me.DrawLine(Pens.Black, 90.0F, top, 90.0F, top + _HLigne)
									Me.DrawLine(Pens.Black, _XColLibelle, top, _XColLibelle, top + _HLigne)
									Me.DrawLine(Pens.Black, _XColTotalTTC, top, _XColTotalTTC, top + _HLigne)
									Me.DrawLine(Pens.Black, _XColResteAPayer, top, _XColResteAPayer, top + _HLigne)
									Me.DrawLine(Pens.Black, _XColTitre, top, _XColTitre, top + _HLigne)
									Me.DrawLine(Pens.Black, _XColRelance, top, _XColRelance, top + _HLigne)
									Me.DrawLine(Pens.Black, e.MarginBounds.Width, top, e.MarginBounds.Width, top + _HLigne)

									' With a titre, the order number is left out of the first
									' column; the titre number and date go in their own column
									' instead.
									If fact.HasTitre Then
										Me.DrawString(fact.LibelleTypeFacture, fEE, Brushes.Black, New RectangleF(0.0F, top, 90.0F, _HLigne), Me.TxtAlignMiddleCenter)
									Else
										Me.DrawString("{0}\n{1}".ToFormatInvariant(fact.LibelleTypeFacture, fact.LibelleNumeroOrdreComplet), fEE, Brushes.Black, New RectangleF(0.0F, top, 90.0F, _HLigne), Me.TxtAlignMiddleCenter)
									End If
									Me.DrawString(fact.LibelleAnnee, fEE, Brushes.Black, New RectangleF(90.0F, top, _LColAnnee, _HLigne), Me.TxtAlignMiddleCenter)
									If String.IsNullOrEmpty(fact.LibelleAnneeMoisCL) Then
										Me.DrawString(fact.LibelleTypePrestation, fEE, Brushes.Black, New RectangleF(_XColLibelle, top, _LColLibelle, _HLigne), Me.TxtAlignMiddleCenter)
									Else
										Me.DrawString("{0}\n{1}".ToFormatInvariant(fact.LibelleTypePrestation, fact.LibelleAnneeMoisCL), fEE, Brushes.Black, New RectangleF(_XColLibelle, top, _LColLibelle, _HLigne), Me.TxtAlignMiddleCenter)
									End If
									Me.DrawString(fact.MontantTotal.ToCurrencyString, fEE, Brushes.Black, New RectangleF(_XColTotalTTC, top, 80.0F, _HLigne), Me.TxtAlignMiddleRight)
									If fact.HasTitre Then
										Me.DrawString("n° {0}\n{1}".ToFormatInvariant(fact.LibelleNumeroTitre, fact.DateTitre.ToShortDateString), fEE, Brushes.Black, New RectangleF(_XColTitre, top, 80.0F, _HLigne), Me.TxtAlignMiddleCenter)
									End If
									If fact.HasRelance Then
										Me.DrawString("{0}\n{1}".ToFormatInvariant(fact.DateDerniereRelance.ToShortDateString, fact.LibelleTypeDerniereRelance), fEE, Brushes.Black, New RectangleF(_XColRelance, top, _LColRelance, _HLigne), Me.TxtAlignMiddleCenter)

									End If
									Me.DrawString(fact.RestePayer.ToCurrencyString, fTotal, Brushes.Black, New RectangleF(_XColResteAPayer, top, 80.0F, _HLigne), Me.TxtAlignMiddleRight)
									' The total grows as rows are drawn, so it is only complete
									' once the queue is empty.
									Me._OrganismeTotalAPayer += fact.RestePayer
								End While

								' The continuation line uses the row the fitting test kept free.
								If Me._OrganismeFactures.Count > 0 Then
									top += _HLigne
									Me.DrawString("Suite à la page {0}".ToFormatInvariant(Me._OrganismeCurrentPage + 1), fSuite, Brushes.Black, New RectangleF(0.0F, top, lPage, _HLigne), Me.TxtAlignMiddleRight)
								End If

							End Using
						End Using
					End Using
				End Using
			End Using
			Return top
		End Function

		''' <summary>
		''' Draws the section total under the remaining-to-pay column and, to its left, the payment
		''' instructions taken from the organism's accounting options in force on the print date. It
		''' returns the top of that total row.
		''' </summary>
		Private Function PrintTotal(ByVal initPosY As Single, ByVal e As EtatPrintPageEventArgs) As Single
			Dim top As Single = initPosY
			Dim lPage As Single = e.MarginBounds.Width

			top += _HLigne

			Using fBloc As New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
				Using fTotal As New Font("Arial", 9, FontStyle.Bold, GraphicsUnit.Point)

					Me.DrawLine(Pens.Black, _XColResteAPayer, top, _XColResteAPayer, top + _HLigne)
					Me.DrawLine(Pens.Black, lPage, top, lPage, top + _HLigne)
					Me.DrawLine(Pens.Black, _XColResteAPayer, top + _HLigne, lPage, top + _HLigne)
					Me.DrawString(Me._OrganismeTotalAPayer.ToCurrencyString, fTotal, Brushes.Black, New RectangleF(_XColResteAPayer, top, lPage - _XColResteAPayer, _HLigne), Me.TxtAlignMiddleRight)

					' An empty IBAN gives the two-line wording; otherwise a third line adds the
					' IBAN and BIC.
					Dim fopt As OptionsComptabilite = Me._CurrentOrganisme.Comptabilite.GetOptions(Date.Now)
					'Bandeau

					Dim phrase As String
					If String.IsNullOrEmpty(fopt.Iban) Then
						phrase = "Somme à régler par chèque à l'ordre de : {0}\n" & _
						 "Ou par virement sur le compte {1} n°{2}"
						Me.DrawString(phrase.ToFormatInvariant(fopt.OrdreCheque, fopt.DomiciliationRib, fopt.ReleveIdentiteBancaire), fTotal, Brushes.Black, New RectangleF(0.0F, top, _XColResteAPayer, _HLigne * 1.5F), Me.TxtAlignMiddleLeft)

					Else
						phrase = "Somme à régler par chèque à l'ordre de : {0}\n" & _
						 "Ou par virement sur le compte {1} n°{2}\n" & _
						 "IBAN : {3}    -    BIC : {4}"
						Me.DrawString(phrase.ToFormatInvariant(fopt.OrdreCheque, fopt.DomiciliationRib, fopt.ReleveIdentiteBancaire, fopt.Iban, fopt.Bic), fTotal, Brushes.Black, New RectangleF(0.0F, top, _XColResteAPayer, _HLigne * 1.5F), Me.TxtAlignMiddleLeft)
					End If
				End Using
			End Using
			' The returned position is the top of the total row, not its bottom, so the following
			' blocks measure their gap from there.
			Return top
		End Function

		''' <summary>
		''' Draws a framed reply slip with four tick-box lines and the date and signature fields. It
		''' starts two lines below the given position and returns a position four lines below that
		''' start.
		''' </summary>
		Private Function PrintBlocReponse(ByVal initPosY As Single, ByVal e As EtatPrintPageEventArgs) As Single
			Dim top As Single = initPosY
			Dim lPage As Single = e.MarginBounds.Width
			top += _HLigne * 2
			Using fBloc As New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
				' The frame starts half a line above the first text line and is four lines tall,
				' enclosing the tick-box lines and the signature row.
				Me.DrawCurvedRectangle(Pens.Black, New RectangleF(20.0F, top - (_HLigne / 2.0F), lPage - _HLigne, _HLigne * 4), 25)
				Me.DrawString(Char.ConvertFromUtf32(9633) & " Paiement ce jour avec un chèque d'un montant de _________ € (2 factures au moins, cotisation bovine en priorité).", fBloc, Brushes.Black, New RectangleF(50.0F, top, lPage - 50.0F, _HLigne / 2), Me.TxtAlignMiddleLeft)
				Me.DrawString(Char.ConvertFromUtf32(9633) & " Demande d'échéancier avec courrier de demande qui est adressé à M. l'agent comptable.", fBloc, Brushes.Black, New RectangleF(50.0F, top + (_HLigne / 2), lPage - 50.0F, _HLigne / 2), Me.TxtAlignMiddleLeft)
				Me.DrawString(Char.ConvertFromUtf32(9633) & " Echéancier en cours.", fBloc, Brushes.Black, New RectangleF(50.0F, top + _HLigne, lPage - 50.0F, _HLigne / 2), Me.TxtAlignMiddleLeft)
				Me.DrawString(Char.ConvertFromUtf32(9633) & " Pas de paiement, ni de demande d'échéancier.", fBloc, Brushes.Black, New RectangleF(50.0F, top + (_HLigne * 1.5F), lPage - 50.0F, 20.0F), Me.TxtAlignMiddleLeft)
				Me.DrawString("Date :", fBloc, Brushes.Black, New RectangleF(50.0F, top + (_HLigne * 2), (lPage - 50.0F) / 3, 20.0F), Me.TxtAlignMiddleLeft)
				Me.DrawString("Signature agent :", fBloc, Brushes.Black, New RectangleF((lPage - 50.0F) / 3, top + (_HLigne * 2), (lPage - 50.0F) / 3, 20.0F), Me.TxtAlignMiddleLeft)
				Me.DrawString("Signature éleveur :", fBloc, Brushes.Black, New RectangleF((lPage - 50.0F) / 3 * 2, top + (_HLigne * 2), (lPage - 50.0F) / 3, 20.0F), Me.TxtAlignMiddleLeft)
				' The return value is initPosY plus six lines in all.
				top += _HLigne * 4

			End Using
			Return top
		End Function

		''' <summary>
		''' Draws a red framed notice, two lines tall, starting two lines below the given position;
		''' OnDocumentPrintPage does not use the returned position.
		''' </summary>
		Private Function PrintInfoBlocagePasseport(ByVal initPosY As Single, ByVal e As EtatPrintPageEventArgs) As Single
			Dim top As Single = initPosY
			Dim lPage As Single = e.MarginBounds.Width
			top += _HLigne * 2
			' The box is 20 units narrower than the page because it starts at x = 20, unlike the
			' reply slip, which also leaves a line's width free on the right.
			Me.DrawCurvedRectangle(Pens.Red, New RectangleF(20.0F, top, lPage - 20.0F, _HLigne * 2), 25)

			Using fBloc As New Font("Arial", 9, FontStyle.Regular, GraphicsUnit.Point)
				Using fInfo As New Font("Arial", 9, FontStyle.Underline Or FontStyle.Bold, GraphicsUnit.Point)
					Me.DrawString("Information :", fInfo, Brushes.Red, New RectangleF(50.0F, top, lPage - 50.0F, _HLigne / 2), Me.TxtAlignMiddleLeft)

					Me.DrawString("Cette liste ne comporte que les impayés IPG/CPB de la Chambre d'Agriculture. Il est possible que d'autres factures restent impayées au niveau de la Chambre d'Agriculture ou du GDS. Pour recevoir à nouveau vos passeports/ASDA, il faudra d'abord régler les factures ci-dessus, ainsi que les éventuels impayés du GDS.", fBloc, Brushes.Red, New RectangleF(50.0F, top + (_HLigne / 2), lPage - 50.0F, _HLigne), Me.TxtAlignMiddleLeft)
				End Using
			End Using
			top += _HLigne * 2
			Return top
		End Function

#End Region

#End Region

	End Class

End Namespace
