' Prints a payment slip and its invoices. Portrait cover pages come first: a header, then on the
' first one only the general block and the accounting allocations table, then as many tariff lines
' as fit. Landscape pages follow, listing each invoice with its articles. CheckDataIsValid builds
' the sorted invoices, allocations and tariff list that the page count and all drawing read, so it
' must have run before them. OnDocumentBeginPrint resets the offsets. Each page event continues
' the tariff lines while some remain, then flips _IsPrintingDetail so the next page is landscape,
' and detail pages advance _FactureOffset.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports Lordaren.InterServices.Objets
Imports Lordaren.Facturation.Objets


Namespace Editions.Etats

   ''' <summary>
   ''' Etat des �critures automatiques
   ''' </summary>
   Public NotInheritable Class BordereauEtat
      Inherits BaseComptabiliteEtat

      ''' <summary>
      ''' Bordereau � imprimer
      ''' </summary>
      Private ReadOnly _Bordereau As Bordereau

      ''' <summary>
      ''' Les options de comptabilit� associ�es.
      ''' </summary>
      Private ReadOnly _OptionsCompta As OptionsComptabilite

      ''' <summary>
      ''' Le tri force.
      ''' </summary>
      Private ReadOnly _TriForce As String

      ''' <summary>
      ''' Imprimer uniquement la page de garde ?
      ''' </summary>
      Private ReadOnly _OnlyPageDeGarde As Boolean

      ''' <summary>
      ''' Set by PrintPageDeGarde once the last tariff line is printed and read by
      ''' OnDocumentQueryPageSettings to turn the following pages landscape. Only
      ''' OnDocumentBeginPrint sets it back to False, so after the switch every remaining page stays
      ''' landscape.
      ''' </summary>
      Private _IsPrintingDetail As Boolean

      ''' <summary>
      ''' Index in _Factures of the next invoice for a landscape page. It carries across pages so
      ''' each detail page resumes where the previous one stopped.
      ''' </summary>
      Private _FactureOffset As Integer
      ''' <summary>
      ''' Index in _Tarifications of the next tariff line to print. PrintTarifications returns the
      ''' advanced value. Zero means the first cover page is being drawn, which is the only page
      ''' that gets the general block.
      ''' </summary>
      Private _TarifsOffset As Integer

      ''' <summary>
      ''' Factures
      ''' </summary>
      Private _Factures As FactureCollection

      ''' <summary>
      ''' Dictionnaire des imputations comptables
      ''' </summary>
      Private _Imputations As BilanImputationComptaDictionary

      ''' <summary>
      ''' Liste des tarifications
      ''' </summary>
      Private _Tarifications As List(Of TarifArticleForStats)

#Region " Param�trage mise en page paysage "

      ''' <summary>
      ''' Nombre maximum de lignes par page
      ''' </summary>
      Private Const _MaxLigneParPagePaysage As Integer = 25

      ''' <summary>
      ''' Height of the title band on landscape pages. It is also the fixed top of the table header
      ''' row in PrintFacture, and on the cover page the gap between the start of the general block
      ''' and the top of its rounded frame.
      ''' </summary>
      Private Const _HEntetePagePaysage As Single = 50.0F
      ''' <summary>
      ''' Height reserved for the general block's rows below its 50-point title. Rows start 10 below
      ''' it and are 30 each: 4 rows give 10 + 120 + 10 = 140. The Muse layout adds 3 rows, giving
      ''' 10 + 210 + 10 = 230. Adding or removing a row in PrintPageDeGarde_CaractGenerale means
      ''' changing these values.
      ''' </summary>
      Private ReadOnly _HCaractGeneralSansTableau As Single
      ''' <summary>
      ''' Height of one landscape table row. An invoice takes CalculateNbLignesForCotisation of
      ''' these, and the header row takes one.
      ''' </summary>
      Private Const _HLigne As Single = 27.0F

#End Region


#Region " Constructeurs "

      ''' <summary>
      ''' Constructeur par d�faut
      ''' </summary>
      ''' <param name="bordereau">Bordereau � imprimer.</param>
      ''' <param name="imprimante">Imprimante</param>
      ''' <param name="nbCopies">Nombre de copies</param>
      Public Sub New(bordereau As Bordereau, imprimante As String, nbCopies As Integer)
         ' An empty sort override lets the slip's own ModeTri apply, and all pages are printed,
         ' not only the cover.
         Me.New(bordereau, imprimante, nbCopies, String.Empty, False)
      End Sub

      ''' <summary>
      ''' Constructeur par d�faut
      ''' </summary>
      ''' <param name="bordereau">Bordereau � imprimer.</param>
      ''' <param name="imprimante">Imprimante</param>
      ''' <param name="nbCopies">Nombre de copies</param>
      ''' <param name="triForce">Tri force</param>
      Public Sub New(bordereau As Bordereau, imprimante As String, nbCopies As Integer, triForce As String)
         Me.New(bordereau, imprimante, nbCopies, triForce, False)
      End Sub

      ''' <summary>
      ''' Constructeur avec possibilit� de ne sortir que la page de garde
      ''' </summary>
      ''' <param name="bordereau">Bordereau � imprimer.</param>
      ''' <param name="imprimante">Imprimante</param>
      ''' <param name="nbCopies">Nombre de copies</param>
      ''' <param name="triForce">Tri force</param>
      ''' <param name="bOnlyPageGarde">Seule la page de garde ?</param>
      Public Sub New(bordereau As Bordereau, imprimante As String, nbCopies As Integer, triForce As String, bOnlyPageGarde As Boolean)
         ' Margins of 40 on every side. MarginBounds, used for all widths and heights below,
         ' derives from them.
         MyBase.New("Bordereau", False, 20, New Printing.Margins(40, 40, 40, 40), imprimante, nbCopies)
         ' VB requires the base constructor call first, so the null check follows it. It still
         ' comes before the first dereference of bordereau.
         ArgumentNullException.ThrowIfNull(bordereau, "bordereau")
         _Bordereau = bordereau

         Dim compta As Comptabilite = bordereau.Comptabilite
         ' Options are taken as of the slip's emission date. Their EstComptabiliteMuse flag
         ' selects the layout variant in the block height, the cover rows and the landscape
         ' columns.
         _OptionsCompta = compta.GetOptions(_Bordereau.DateEmission)

         _TriForce = triForce

         _OnlyPageDeGarde = bOnlyPageGarde

         _HCaractGeneralSansTableau = If(_OptionsCompta.EstComptabiliteMuse, 230, 140)
      End Sub

#End Region


#Region " Implantation m�thodes d'�tat "

      ''' <summary>
      ''' Returns False after the no-element prompt when there is no slip or it has no invoices.
      ''' Otherwise it fills the fields read by the page count and the print methods.
      ''' </summary>
      Protected Overrides Function CheckDataIsValid() As Boolean
         If _Bordereau Is Nothing OrElse _Bordereau.Factures.Count = 0 Then
            MyBase.PromptInfoNoElement()
            Return False
         End If

         _Factures = FactureCollection.NewInstance()

         ' A non-empty forced sort overrides the slip's ModeTri. A null or empty one leaves
         ' ModeTri in force.
         Dim tri As String = _Bordereau.ModeTri
         If (Not String.IsNullOrEmpty(_TriForce)) Then
            tri = _TriForce
         End If

         ' "C" sorts by tiers number, "O" by Octagri code and "V" by slip validation date. Any
         ' other value, including an empty one, sorts by order number.
         Select Case tri
            Case "C"
               _Factures.Fill(True, False, From f As Facture In _Bordereau.Factures Order By f.NumeroTiers)
            Case "O"
               _Factures.Fill(True, False, From f As Facture In _Bordereau.Factures Order By f.CodeOctagri)
            Case "V"
               _Factures.Fill(True, False, From f As Facture In _Bordereau.Factures Order By f.DateValidationBordereau)
            Case Else
               _Factures.Fill(True, False, From f As Facture In _Bordereau.Factures Order By f.NumeroOrdre)
         End Select

         ' Allocations and tariffs are taken from the sorted collection, not from the slip
         ' directly.
         _Imputations = _Factures.ImputationsComptables

         ' Copied into a list so the tariff offset can index it across pages. Each tariff is tied
         ' to the slip before any drawing uses it.
         _Tarifications = New List(Of TarifArticleForStats)(_Factures.Tarifications.Values)
         For Each tarif As TarifArticleForStats In _Tarifications
            tarif.InitializePieceComptable(_Bordereau)
         Next

         Return True
      End Function

      Protected Overrides Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Integer
         ArgumentNullException.ThrowIfNull(e, "e")

         ' commence par la page de garde
         Dim nbPages As Integer = 1

         ' pages paysage pour le detail
         Dim nbPagesDetails As Integer

         ' This sum mirrors the vertical steps of the first cover page: the header, a 30 gap, the
         ' 50-point title band, the general block, the allocations table, a 10 gap before the
         ' frame, a spacing allowance with the tariff table's title, and the footer. Keep it in
         ' step with PrintPageDeGarde and PrintPageDeGarde_CaractGenerale.
         Dim espacePageGardeRequis As Single = HauteurEntetePageGarde + 30 + _HEntetePagePaysage + _HCaractGeneralSansTableau + GetHauteurTableauImputationComptables(_Imputations) + 10 + 50 + HauteurPiedPage
         ' Space left for tariff lines on the first cover page, divided by one line height and
         ' floored. For example, a margin height of 1000, a required height of 700 and a line
         ' height of 20 give 15 lines.
         Dim maxLignesPageGarde As Integer = CInt(Math.Floor((e.MarginBounds.Height - espacePageGardeRequis) / GetHauteurTarification(TarificationPrintMode.Bordereau)))
         ' Continuation cover pages skip the general block and the allocations table, so they hold
         ' more tariff lines than the first one. They keep the 30 gap and the 30 the tariff table's
         ' title and frame add to its lines.
         Dim maxLignesPageDetails As Integer = CInt(Math.Floor((e.MarginBounds.Height - HauteurEntetePageGarde - 30.0F - 30.0F - HauteurPiedPage) / GetHauteurTarification(TarificationPrintMode.Bordereau)))

         ' One cover page holds everything when the tariffs fit. Otherwise continuation pages are
         ' added, rounded up. For example, 40 tariffs, 15 on the first page and 30 per
         ' continuation leave 25, so ceil(25/30) = 1 and 2 cover pages in all.
         If _Tarifications.Count <= maxLignesPageGarde Then
            nbPagesDetails = 1
         Else
            Dim nbToutesLignes As Integer = _Tarifications.Count - maxLignesPageGarde
            nbPagesDetails = 1 + CInt(Math.Ceiling(nbToutesLignes / maxLignesPageDetails))
         End If

         ' ajout des pages paysages avec d�tail des factures (moins la premi�re qui est sur la page de garde)
         Dim hPossiblePerPaysage As Single = e.MarginBounds.Width - _HEntetePagePaysage - _HLigne
         ' The portrait margin width serves as the usable height of a landscape page, less its
         ' title band and header row. hRestantePaysage is the room left on the landscape page
         ' being filled.
         Dim hRestantePaysage As Single = hPossiblePerPaysage

         ' The loop simulates packing invoices onto landscape pages by height. nbPages starts at
         ' 1, which, with the cover pages counted in nbPagesDetails, stands for the first
         ' landscape page. Each overflow adds one more page.
         For Each fact As Facture In _Factures
            ' on s'assure que l'on sait mettre les factures � rallonge
            Dim hRequise As Single = CalculateNbLignesForCotisation(fact) * _HLigne
            ' An invoice is placed when it fits in the remaining room, or when the page is still
            ' empty. An oversized invoice therefore still occupies a page of its own rather than
            ' looping.
            If hRequise <= hRestantePaysage OrElse hRestantePaysage = hPossiblePerPaysage Then
               hRestantePaysage -= hRequise
            Else
               ' The invoice opens a new page, so the room left is the full capacity less its own
               ' height. This can go negative for an oversized invoice, which forces the next
               ' invoice onto another page.
               hRestantePaysage = hPossiblePerPaysage - hRequise
               nbPages = nbPages + 1
            End If
         Next
         ' ajoute les pages du d�tail (page avec la facture + toutes lignes articles)

         Return If(_OnlyPageDeGarde, nbPagesDetails, nbPages + nbPagesDetails)
      End Function

      ''' <summary>
      ''' Renvoie le nombre de ligne n�cessaire pour imprimer la cotisation en page paysage
      ''' </summary>
      ''' <param name="fact">Facture.</param>
      ''' <returns>Nombre de lignes</returns>
      Private Shared Function CalculateNbLignesForCotisation(fact As Facture) As Integer
         ' Two articles share a table row, rounded up, with at least 2 rows. For example, 5
         ' articles give 5 \ 2 = 2, and 2 * 2 < 5 raises it to 3. 1 article gives 0, then 1, then
         ' the minimum of 2. A null invoice gives 0.
         Dim nbLignes As Integer = 0
         If fact IsNot Nothing Then
            ' calcule le nombre de lignes
            ' 2 articles permis par ligne de cat�gorie
            nbLignes = fact.Articles.Count \ 2
            If nbLignes * 2 < fact.Articles.Count Then
               nbLignes += 1
            End If
            ' Two rows is also the height of the 52-point address cell drawn in PrintFacture.
            If nbLignes < 2 Then
               nbLignes = 2
            End If
         End If

         Return nbLignes
      End Function

      ''' <summary>
      ''' Resetting the state here makes each print run start from the first cover page in portrait.
      ''' </summary>
      Protected Overrides Sub OnDocumentBeginPrint(e As System.Drawing.Printing.PrintEventArgs)
         _IsPrintingDetail = False
         _FactureOffset = 0
         _TarifsOffset = 0
      End Sub

      Protected Overrides Sub OnDocumentQueryPageSettings(ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs)
         ArgumentNullException.ThrowIfNull(e, "e")
         ' Page settings are queried before each page, so the flag set while printing the last
         ' cover page makes the next page landscape.
         e.PageSettings.Landscape = _IsPrintingDetail
      End Sub

      Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
         If e Is Nothing Then
            Throw New NullReferenceException("e")
         End If

         ' Cover-only mode. PrintPageDeGarde always asks for another page, so that request is
         ' withdrawn here once every tariff line has been printed.
         If _OnlyPageDeGarde Then
            PrintPageDeGarde(e)
            If _TarifsOffset >= _Tarifications.Count Then
               e.HasMorePages = False
            End If
            Return
         End If

         ' Cover pages continue while tariff lines remain. Only after that do invoice detail pages
         ' begin.
         If _TarifsOffset < _Tarifications.Count Then
            ' imprime une autre page de garde suite toujours en mode portrait
            PrintPageDeGarde(e)
            Return
         End If

         ' on imprime le d�tail des factures sur la page suivante
         PrintPageDetail(e)
      End Sub

      Protected Overrides Sub OnDocumentEndPrint(e As System.Drawing.Printing.PrintEventArgs)
      End Sub


#End Region


      ''' <summary>
      ''' Imprime l'entete de la page de garde (mode portrait).
      ''' </summary>
      ''' <param name="e">Evenement .</param>
      Private Sub PrintPageDeGarde(e As EtatPrintPageEventArgs)

         ' Starts at the top of the margin area. PrintEntetePageGarde returns the y just below the
         ' header.
         Dim yPos As Single = 0.0F
         Dim w As Single = e.MarginBounds.Width

         ' imprime le titre et le pied
         Using tFont As New Font("Arial", 28, FontStyle.Bold, GraphicsUnit.Point)
            yPos = PrintEntetePageGarde(0.0F, $"Bordereau n� {_Bordereau.LibelleNumeroBordereauComplet}", $"- {_Bordereau.LibelleTypeCotisation} -", _Bordereau.AnneeComptable, _Tarifications, _Bordereau.Organisme, e)

            ' Partial slips get a test-sample banner in a 50-high band at y 150, drawn on every
            ' cover page.
            If _Bordereau.ModeCreationBordereau = ModeBordereau.Partiel Then
               MyBase.DrawString("!!! ECHANTILLON DE TEST !!!", tFont, Brushes.Black, New RectangleF(0.0F, 150.0F, w, _HEntetePagePaysage), MyBase.TxtAlignMiddleCenter)
            End If
         End Using

         ' petit espace avant les carat�ristiques g�n�rales
         yPos += 30.0F
         ' Only the first cover page, with offset still 0, carries the general block and the
         ' allocations table. This matches the page count, which gives continuation pages more
         ' tariff lines.
         If _TarifsOffset = 0 Then
            ' imprime les caract�ristiques du bordereau
            yPos = PrintPageDeGarde_CaractGenerale(yPos, e)
            yPos += 20.0F
         End If

         ' imprime les tarifications
         _TarifsOffset = PrintTarifications(TarificationPrintMode.Bordereau, yPos, _TarifsOffset, _Tarifications, _Bordereau.AnneeComptable, e)

         ' imprime le bas de page
         MyBase.PrintBasDePage(e)

         ' After the last tariff line, the next page is switched to landscape through the
         ' orientation query.
         If _TarifsOffset >= _Tarifications.Count Then
            ' imprime le d�tail des factures sur la suite
            _IsPrintingDetail = True
         End If

         ' More pages always follow a cover page: more tariffs or the invoice detail. Cover-only
         ' mode withdraws this in OnDocumentPrintPage.
         e.HasMorePages = True
      End Sub

      ''' <summary>
      ''' Imprime les informations sur le bordereau (page en mode portrait)
      ''' </summary>
      ''' <param name="yPos">Y courant.</param>
      ''' <param name="e">Arguments d'evenement.</param>
      ''' <returns>Nouveau Y Courant.</returns>
      Private Function PrintPageDeGarde_CaractGenerale(yPos As Single, e As EtatPrintPageEventArgs) As Single
         Dim w As Single = e.MarginBounds.Width
         ' Kept so the rounded frame can start just below the 50-point block title, whatever y the
         ' block starts at.
         Dim yPos_Init As Single = yPos

         Using cGenFont As New Font("Arial", 20, FontStyle.Bold, GraphicsUnit.Point)
            Using charFont As New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)
               Using caractFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
                  Using valuesFont As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Point)
                     Using red_CaractFont As New Font("Arial", 11, FontStyle.Bold, GraphicsUnit.Point)
                        Using red_ValuesFont As New Font("Arial", 11, FontStyle.Regular, GraphicsUnit.Point)
                           ' The 20 gap and the 30-high title advance yPos itself. The rows below
                           ' use their own y, and yPos then jumps by the fixed block height.
                           yPos += 20
                           MyBase.DrawString("Caract�ristiques g�n�rales :", cGenFont, Brushes.Black, New RectangleF(0.0F, yPos, w, 30.0F), MyBase.TxtAlignMiddleLeft)
                           yPos += 30

                           ' Rows are 30 high from 10 below the title. Only yPos_Caract moves
                           ' here, so the block height constant must cover every row drawn.
                           Dim yPos_Caract As Single = yPos + 10
                           ' The Muse layout adds two rows before the common ones: the piece
                           ' object and its presentation.
                           If _OptionsCompta.EstComptabiliteMuse Then
                              MyBase.DrawString("Objet de la pi�ce type :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 200.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              MyBase.DrawString(_Bordereau.LibelleTypeCotisation, valuesFont, Brushes.Black, New RectangleF(210.0F, yPos_Caract, w - 210.0F - 220.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              yPos_Caract += 30.0F

                              MyBase.DrawString("Pr�sentation de la pi�ce type :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 260.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              ' With CVO the presentation is shown in orange-red bold. Otherwise a
                              ' plain black mention is shown.
                              If _Bordereau.HasCvo Then
                                 MyBase.DrawString("Avec mentions sp�ciales CVO et ATM", red_CaractFont, Brushes.OrangeRed, New RectangleF(270.0F, yPos_Caract, w - 270.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              Else
                                 MyBase.DrawString("Sans mentions particuli�res", red_ValuesFont, Brushes.Black, New RectangleF(270.0F, yPos_Caract, w - 270.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              End If
                              yPos_Caract += 30.0F
                           End If

                           MyBase.DrawString("Type de paiement :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 190.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.LibelleTypeBordereau, valuesFont, Brushes.Black, New RectangleF(200.0F, yPos_Caract, 200.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           yPos_Caract += 30.0F

                           ' Emission and validation dates share one row, split at x 400 and x
                           ' 600.
                           MyBase.DrawString("Date de constitution :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 190.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.DateEmission.ToShortDateString(), valuesFont, Brushes.Black, New RectangleF(200.0F, yPos_Caract, 200.0F, 30.0F), MyBase.TxtAlignMiddleLeft)

                           MyBase.DrawString("Date de validation :", caractFont, Brushes.Black, New RectangleF(400.0F, yPos_Caract, 200.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           ' Without a validation, an orange-red "not validated" mark replaces the
                           ' date.
                           If _Bordereau.HasValidation Then
                              MyBase.DrawString(_Bordereau.DateValidation.ToShortDateString(), valuesFont, Brushes.Black, New RectangleF(600.0F, yPos_Caract, w - 600.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           Else
                              MyBase.DrawString("NON VALIDE", valuesFont, Brushes.OrangeRed, New RectangleF(600.0F, yPos_Caract, w - 600.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           End If
                           yPos_Caract += 30.0F

                           ' The third Muse row draws three grey boxes whose contents are fixed
                           ' text, not values read from the slip.
                           If _OptionsCompta.EstComptabiliteMuse Then
                              MyBase.DrawString("Tarification exceptionnelle :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 240.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              MyBase.FillRectangle(Brushes.Gray, 250.0F, yPos_Caract, 55.0F, 30.0F)
                              MyBase.DrawRectangle(Pens.Black, 250.0F, yPos_Caract, 55.0F, 30.0F)
                              MyBase.DrawString("NON", charFont, Brushes.White, New RectangleF(250.0F, yPos_Caract, 55.0F, 30.0F), MyBase.TxtAlignMiddleCenter)

                              MyBase.DrawString("Pr�sentation fact. :", caractFont, Brushes.Black, New RectangleF(310.0F, yPos_Caract, 170.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              MyBase.FillRectangle(Brushes.Gray, 480.0F, yPos_Caract, 30.0F, 30.0F)
                              MyBase.DrawRectangle(Pens.Black, 480.0F, yPos_Caract, 30.0F, 30.0F)
                              MyBase.DrawString("4", charFont, Brushes.White, New RectangleF(480.0F, yPos_Caract, 30.0F, 30.0F), MyBase.TxtAlignMiddleCenter)

                              MyBase.DrawString("Rupture n� exploit. :", caractFont, Brushes.Black, New RectangleF(520.0F, yPos_Caract, 170.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                              MyBase.FillRectangle(Brushes.Gray, 690.0F, yPos_Caract, 55.0F, 30.0F)
                              MyBase.DrawRectangle(Pens.Black, 690.0F, yPos_Caract, 55.0F, 30.0F)
                              MyBase.DrawString("OUI", charFont, Brushes.White, New RectangleF(690.0F, yPos_Caract, 55.0F, 30.0F), MyBase.TxtAlignMiddleCenter)

                              yPos_Caract += 30.0F
                           End If

                           ' Invoice count and total paid share a row. The count comes from the
                           ' slip's own invoice list.
                           MyBase.DrawString("Nb. cotisations :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 150.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.Factures.Count.ToNumberString(), valuesFont, Brushes.Black, New RectangleF(160.0F, yPos_Caract, 70.0F, 30.0F), MyBase.TxtAlignMiddleLeft)

                           MyBase.DrawString("Somme totale pay�e :", caractFont, Brushes.Black, New RectangleF(230.0F, yPos_Caract, 200.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.MontantTotal.ToCurrencyString(2), valuesFont, Brushes.Black, New RectangleF(430.0F, yPos_Caract, 120.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           yPos_Caract += 30.0F

                           ' Last row: amounts excluding tax, tax and including tax. yPos_Caract
                           ' is not advanced after it, as the block height already counts it.
                           MyBase.DrawString("Total H.T :", caractFont, Brushes.Black, New RectangleF(10.0F, yPos_Caract, 100.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.TotalHT.ToCurrencyString(2), valuesFont, Brushes.Black, New RectangleF(110.0F, yPos_Caract, 120.0F, 30.0F), MyBase.TxtAlignMiddleLeft)

                           MyBase.DrawString("Total T.V.A :", caractFont, Brushes.Black, New RectangleF(230.0F, yPos_Caract, 110.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.TotalTva.ToCurrencyString(2), valuesFont, Brushes.Black, New RectangleF(340.0F, yPos_Caract, 120.0F, 30.0F), MyBase.TxtAlignMiddleLeft)

                           MyBase.DrawString("Total T.T.C :", caractFont, Brushes.Black, New RectangleF(460.0F, yPos_Caract, 110.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                           MyBase.DrawString(_Bordereau.TotalTtc.ToCurrencyString(2), valuesFont, Brushes.Black, New RectangleF(570.0F, yPos_Caract, w - 570.0F, 30.0F), MyBase.TxtAlignMiddleLeft)
                        End Using
                     End Using
                  End Using
               End Using
            End Using
         End Using

         ' imprime le tableau des imputations comptables
         yPos += _HCaractGeneralSansTableau
         ' The allocations table starts at the end of the reserved block. Its returned bottom y
         ' drives the frame height.
         yPos = PrintTableauImputationComptables(yPos, _Imputations, e)

         ' petit espace entre le tableau d'imputation et le bord du rectangle
         yPos += 10
         ' Rounded frame from just under the block title down to 10 below the allocations table.
         ' It encloses the rows and the table.
         MyBase.DrawCurvedRectangle(Pens.Black, New RectangleF(0.0F, yPos_Init + _HEntetePagePaysage, w, yPos - yPos_Init - _HEntetePagePaysage), 20)

         Return yPos
      End Function

      ''' <summary>
      ''' Cette fois-ci, le papier est plac� � l'italienne  !
      ''' </summary>
      ''' <param name="e">Evenement .</param>
      Private Sub PrintPageDetail(e As EtatPrintPageEventArgs)

         ' Landscape detail page. The title block fills the first _HEntetePagePaysage points.
         Dim yPos As Single = 0.0F

         ' imprime l'entete
         ' titre trois lignes (deux lignes + 1 ligne suppl�mentaire pour les lignes avec plusieurs articles)
         ' sur la derni�re moiti� de l'entete seulement !
         Dim w As Single = e.MarginBounds.Width
         ' Slip number at the top centre and cotisation type at the bottom centre of a 45-high
         ' band. Payment mode and emission date appear in small text at the top right of the same
         ' title area.
         Using tFont As New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Point)
            Using lFont As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point)
               Using lineFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
                  MyBase.DrawString($"Bordereau n� {_Bordereau.LibelleNumeroBordereauComplet}", tFont, Brushes.Black, New RectangleF(0.0F, 0.0F, w, 45.0F), MyBase.TxtAlignTopCenter)
                  MyBase.DrawString($"- {_Bordereau.LibelleTypeCotisation} -", lFont, Brushes.Black, New RectangleF(0.0F, 0.0F, w, 45.0F), MyBase.TxtAlignBottomCenter)

                  Dim sb As New System.Text.StringBuilder
                  sb.Append("Mode de paiement : ")
                  sb.Append(_Bordereau.LibelleTypeBordereau)
                  sb.AppendLine()
                  sb.Append("Date de constitution : ")
                  sb.Append(_Bordereau.DateEmission.ToShortDateString)
                  sb.AppendLine()

                  MyBase.DrawString(sb.ToString(), lineFont, Brushes.Black, New RectangleF(0.0F, 0.0F, e.MarginBounds.Width, _HEntetePagePaysage), MyBase.TxtAlignTopRight)
               End Using
            End Using
         End Using
         ' Table rows start below the title band.
         yPos += _HEntetePagePaysage

         ' trace l'entete du tableau
         PrintFacture(e, Nothing, yPos)
         ' The header row is always drawn at _HEntetePagePaysage, so yPos must equal it here for
         ' the first invoice to sit right below.
         yPos += _HLigne

         ' boucle sur les factures imprimables
         Dim nbLignesCourantes As Integer = 1
         Dim nbLignesFacture As Integer
         ' Resumes at the first invoice not yet printed on an earlier page.
         Dim i As Integer = _FactureOffset
         Do While (i < _Factures.Count)
            Dim fact As Facture = _Factures(i)

            ' The counter starts at 1 for the header row. With the 25-row cap, eight 3-row
            ' invoices bring it to 25, and a ninth would make 28, so it waits for the next page.
            nbLignesFacture = CalculateNbLignesForCotisation(fact)
            ' Invoices are never split. One that would pass the cap waits whole for the next page,
            ' unless no invoice has been printed on this page yet.
            If nbLignesCourantes > 1 AndAlso nbLignesCourantes + nbLignesFacture > _MaxLigneParPagePaysage Then
               Exit Do
            End If

            ' trace cette facture
            PrintFacture(e, fact, yPos)
            yPos += _HLigne * nbLignesFacture
            nbLignesCourantes += nbLignesFacture
            ' The offset advances only for invoices actually drawn. When it is below the invoice
            ' count, another page is requested.
            _FactureOffset += 1

            i += 1
         Loop

         ' imprime le pied de page
         MyBase.PrintBasDePage(e)

         ' y a-t-il une autre page ?
         If _Factures.Count > _FactureOffset Then
            ' oui il y a une page suivante derri�re !
            e.HasMorePages = True
         End If
      End Sub

      ''' <summary>
      ''' Imprime une facture donne.
      ''' </summary>
      ''' <param name="e">Page settings.</param>
      ''' <param name="fact">Facture courante.</param>
      ''' <param name="yPos">Position verticale courante.</param>
      Private Sub PrintFacture(ByRef e As EtatPrintPageEventArgs, fact As Facture, yPos As Single)
         ' imprime une facture
         Using numFont As New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point)
            ' A Nothing invoice draws the grey header row at the fixed y _HEntetePagePaysage,
            ' ignoring yPos. Its column rules at x 0, 32, 112, 332, 1022 and the margin width must
            ' match those drawn for invoice rows.
            Using textFont As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point)
               If fact Is Nothing Then
                  ' trace l'entete du tableau
                  MyBase.FillRectangle(Brushes.LightGray, New RectangleF(0, _HEntetePagePaysage, e.MarginBounds.Width, _HLigne))
                  MyBase.DrawLine(Pens.Black, 0, _HEntetePagePaysage, e.MarginBounds.Width, _HEntetePagePaysage)
                  MyBase.DrawLine(Pens.Black, 0, _HEntetePagePaysage + _HLigne, e.MarginBounds.Width, _HEntetePagePaysage + _HLigne)
                  MyBase.DrawLine(Pens.Black, 0, _HEntetePagePaysage, 0, _HEntetePagePaysage + _HLigne)
                  MyBase.DrawLine(Pens.Black, 32, _HEntetePagePaysage, 32, _HEntetePagePaysage + _HLigne)
                  MyBase.DrawLine(Pens.Black, 112, _HEntetePagePaysage, 112, _HEntetePagePaysage + _HLigne)
                  MyBase.DrawLine(Pens.Black, 332, _HEntetePagePaysage, 332, _HEntetePagePaysage + _HLigne)
                  MyBase.DrawLine(Pens.Black, 1022.0F, _HEntetePagePaysage, 1022.0F, _HEntetePagePaysage + _HLigne)
                  MyBase.DrawLine(Pens.Black, e.MarginBounds.Width, _HEntetePagePaysage, e.MarginBounds.Width, _HEntetePagePaysage + _HLigne)

                  MyBase.DrawString("N�", numFont, Brushes.Black, New RectangleF(0, _HEntetePagePaysage, 32.0F, _HLigne), MyBase.TxtAlignMiddleCenter)
                  If _OptionsCompta.EstComptabiliteMuse Then
                     ' The Muse layout labels the second column with both the herd number and the
                     ' Octagri code, on two lines.
                     MyBase.DrawString("N� Cheptel" & Environment.NewLine & "N� Octagri", numFont, Brushes.Black, New RectangleF(32, _HEntetePagePaysage, 80.0F, _HLigne), MyBase.TxtAlignMiddleCenter)
                  Else
                     MyBase.DrawString("N� Cheptel", numFont, Brushes.Black, New RectangleF(32, _HEntetePagePaysage, 80.0F, _HLigne), MyBase.TxtAlignMiddleCenter)
                  End If
                  MyBase.DrawString("Eleveur", numFont, Brushes.Black, New RectangleF(112.0F, _HEntetePagePaysage, 220.0F, _HLigne), MyBase.TxtAlignMiddleCenter)
                  MyBase.DrawString("D�tail de la cotisation", numFont, Brushes.Black, New RectangleF(332.0F, _HEntetePagePaysage, 690.0F, _HLigne), MyBase.TxtAlignMiddleCenter)
                  MyBase.DrawString("Total T.T.C" & Environment.NewLine & "pay�", numFont, Brushes.Black, New RectangleF(1022.0F, _HEntetePagePaysage, e.MarginBounds.Width - 1022.0F, _HLigne), MyBase.TxtAlignMiddleCenter)

                  Exit Sub
               End If

               ' Articles are joined one per text line. The row count still assumes two articles
               ' per row.
               Dim sb As New System.Text.StringBuilder
               Dim nbLignesArt As Integer = 0

               ' imprime les articles
               For Each art As Article In fact.Articles
                  If nbLignesArt > 0 Then
                     sb.AppendLine()
                  End If
                  ' Articles with a zero VAT rate use the format without VAT, and all others the
                  ' format with it.
                  If art.TarifArticleTauxTva = 0 Then
                     sb.Append(art.DonneChaineArticle(TypeChaineArticle.QuantiteLibellePrixTotauxSansTva))
                  Else
                     sb.Append(art.DonneChaineArticle(TypeChaineArticle.QuantiteLibellePrixTotauxAvecTva))
                  End If

                  nbLignesArt += 1
               Next

               ' Same row count as the page count and pagination use, so drawn height and reserved
               ' height agree.
               Dim r As Integer = CalculateNbLignesForCotisation(fact)

               Dim p1 As Single = yPos
               Dim hCotis As Single = r * _HLigne
               Dim p2 As Single = yPos + hCotis
               ' Only vertical rules and the bottom line are drawn. The top edge is the previous
               ' invoice's bottom line or the header row's lower line.
               MyBase.DrawLine(Pens.Black, 0.0F, p1, 0.0F, p2)
               MyBase.DrawLine(Pens.Black, 32.0F, p1, 32.0F, p2)
               MyBase.DrawLine(Pens.Black, 112.0F, p1, 112.0F, p2)
               MyBase.DrawLine(Pens.Black, 332.0F, p1, 332.0F, p2)
               MyBase.DrawLine(Pens.Black, 1022.0F, p1, 1022.0F, p2)
               MyBase.DrawLine(Pens.Black, e.MarginBounds.Width, p1, e.MarginBounds.Width, p2)
               MyBase.DrawLine(Pens.Black, 0.0F, p2, e.MarginBounds.Width, p2)

               ' Text starts 1 point below the row top to clear the rule. The order number is a
               ' fixed 4-digit string.
               MyBase.DrawString(fact.NumeroOrdre.ToNumberFixedString(4), numFont, Brushes.Black, New RectangleF(0, yPos + 1, 32.0F, 26.0F), MyBase.TxtAlignMiddleCenter)
               If _OptionsCompta.EstComptabiliteMuse Then
                  ' The Muse layout stacks the tiers number and Octagri code with a blank line
                  ' between them, over the full invoice height.
                  MyBase.DrawString(fact.Tiers.FormattedNumeroTiers & Environment.NewLine & Environment.NewLine & fact.Tiers.CodeOctagri, textFont, Brushes.Black, New RectangleF(32.0F, yPos + 1, 80.0F, hCotis - 1.0F), MyBase.TxtAlignMiddleCenter)
               Else
                  MyBase.DrawString(fact.Tiers.FormattedNumeroTiers, textFont, Brushes.Black, New RectangleF(32.0F, yPos + 1, 80.0F, 26.0F), MyBase.TxtAlignMiddleCenter)
               End If

               ' The address cell is 52 high, about two rows, whatever the invoice's row count.
               MyBase.DrawString(fact.AdresseCompleteFormatted, textFont, Brushes.Black, New RectangleF(112.0F, yPos + 1, 220.0F, 52.0F), MyBase.TxtAlignMiddleCenter)
               ' The article lines are aligned top-right in the 690-wide detail column, within the
               ' invoice height less 2.
               MyBase.DrawString(sb.ToString(), textFont, Brushes.Black, New RectangleF(332.0F, yPos + 1, 690.0F, hCotis - 2.0F), MyBase.TxtAlignTopRight)
               ' Total paid, right-aligned with a 2-point inset from the right margin, in bold.
               MyBase.DrawString(fact.TotalPaye.ToCurrencyString(2), numFont, Brushes.Black, New RectangleF(1022.0F, yPos + 1, e.MarginBounds.Width - 1022.0F - 2.0F, 25.0F), MyBase.TxtAlignMiddleRight)
            End Using
         End Using

      End Sub

   End Class

End Namespace
