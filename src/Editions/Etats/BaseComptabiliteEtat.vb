' Shared drawing routines for the accounting print documents: a cover-page header, a table of
' accounting imputations and a list of tariff details that can run over several pages. Each
' routine takes a start Y position and the page event arguments, draws through the base-class
' drawing helpers, and returns one of two things: the next Y position, or, for the tariff list,
' the index of the next tariff still to print. Heights are exposed in advance through
' HauteurEntetePageGarde, GetHauteurTableauImputationComptables and GetHauteurTarification, so a
' derived document can plan its layout before drawing. The tariff list spans pages because the
' caller passes the returned index back as the offset on the next page, until every tariff is
' printed.
Imports System.Drawing
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.Extensions

Namespace Editions.Etats
    ''' <summary>
    ''' Abstract base that adds layout helpers on top of BaseEtat and keeps no fields of its own.
    ''' Every method works only from its arguments, the page event data and inherited members.
    ''' </summary>
    Public MustInherit Class BaseComptabiliteEtat
        Inherits BaseEtat

        ''' <summary>
        ''' Chooses the tariff layout. NonDefini is accepted by no method: GetHauteurTarification
        ''' and PrintTarifications both throw InvalidOperationException for it.
        ''' </summary>
        Protected Enum TarificationPrintMode
            NonDefini
            Facturation
            ''' <summary>
            ''' LotPaiements and Bordereau share one layout and differ only in the label of the
            ''' count field ('Nb. reçu' versus 'Nb. Cotis').
            ''' </summary>
            LotPaiements
            Bordereau
        End Enum

#Region "Constructeurs"
        ''' <summary>
        ''' Passes every setting unchanged to BaseEtat. Because the constructor is Protected, only
        ''' derived document classes can reach it.
        ''' </summary>
        Protected Sub New(sNomDocument As String, bInitialeOrientationPaysage As Boolean, hBasPage As Single, oMarges As Printing.Margins, sImprimante As String, iNombreCopies As Integer)
            MyBase.New(sNomDocument, bInitialeOrientationPaysage, hBasPage, oMarges, sImprimante, iNombreCopies)
        End Sub
#End Region

#Region "Méthodes protected : Page de garde"
        ''' <summary>
        ''' Fixed height that both PrintEntetePageGarde overloads add to initPosY, whatever they
        ''' actually draw. Their blocks lie between y 0 and y 150, and only the optional old-tariff
        ''' warning extends down to y 210.
        ''' </summary>
        Protected Shared ReadOnly Property HauteurEntetePageGarde As Single
            Get
                Return 150
            End Get
        End Property

        ''' <summary>
        ''' Draws the cover-page header with a single title line, either plain or framed in a gray
        ''' box with white text. Drawing coordinates are fixed from y 0 and ignore initPosY, which
        ''' only feeds the returned value initPosY + 150. A null tarifications is accepted and
        ''' simply suppresses the old-tariff warning. A null e or orga throws ArgumentNullException
        ''' before anything is drawn.
        ''' </summary>
        Protected Function PrintEntetePageGarde(initPosY As Single, titre As String, bEncadre As Boolean, tarifications As IEnumerable(Of TarifArticleForStats), _
                                                orga As Organisme, e As EtatPrintPageEventArgs) As Single
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '- Largeur utilisée pour le papier (plusieurs usages)
            Dim printableWidth As Single = e.MarginBounds.Width
            '- Largeur utilisée pour le texte d'entête sur la droite
            Dim largeurNomOrganisme As Single = 0
            '- Indique le nombre d'anciens tarifs utilisés dans ce lot de facturation
            Dim numberAncienTarifArticle As Integer = 0
            ' Counts the tariffs flagged EstAncienTarif. For example, three such entries print
            ' 'Attention, ce lot comporte 3 ancien(s) tarif(s) !' under the header.
            If (tarifications IsNot Nothing) Then
                numberAncienTarifArticle = tarifications.Where(Function(t) t.EstAncienTarif).Count()
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '- Impression du Logo de l'Organisme à facturer + Texte d'entête sur deux lignes (Nom de l'organisme + Type Doc)
            Select Case (orga.CodeComptabilite)
                ' Each accounting code selects its logo, placed in the left 180-unit column above
                ' the service name drawn at y 135. largeurNomOrganisme reserves room on the right
                ' for a second logo, so that the organisation name, which starts at x 180, stops
                ' before it.
                Case "CAB"
                    DrawImage(My.Resources.LogoCA67_New, 30, 0, 120, 135)
                    largeurNomOrganisme = 0
                Case "GDB"
                    DrawImage(My.Resources.GDS67, 0, 0, 180, 72)
                    largeurNomOrganisme = 0
                Case "CRA"
                    DrawImage(My.Resources.LogoCRA_New, 30, 0, 120, 135)
                    largeurNomOrganisme = 0
                Case "CAR"
                    DrawImage(My.Resources.LogoCARA, 30, 0, 120, 136)
                    largeurNomOrganisme = 0
                ' Example with printableWidth 700: the second logo is drawn at x 595 with width
                ' 100. The name box then runs from x 180 with width 700 - 180 - 105 = 415, so it
                ' ends at 595, exactly where the logo starts.
                Case "CAI"
                    DrawImage(My.Resources.LogoCAIA, 30, 0, 120, 136)
                    '- Rajout du logo 3CE
                    DrawImage(My.Resources.Logo3CE, printableWidth - 105, 0, 100, 55)
                    largeurNomOrganisme = 105
                Case "C57"
                    DrawImage(My.Resources.LogoCA57, 30, 0, 120, 136)
                    '- Rajout du logo 3CE
                    DrawImage(My.Resources.Logo3CE, printableWidth - 105, 0, 100, 55)
                    largeurNomOrganisme = 105
                Case "C52"
                    DrawImage(My.Resources.LogoCA10_52, 30, 0, 120, 136)
                    '- Rajout du logo 3CE
                    DrawImage(My.Resources.Logo3CE, printableWidth - 105, 0, 100, 55)
                    largeurNomOrganisme = 105
                ' The partner logo is 80 wide at printableWidth - 85, which is why 85 units are
                ' reserved here instead of 105.
                Case "ALV"
                    DrawImage(My.Resources.LogoCAIA, 30, 0, 120, 136)
                    '- Rajout du logo partenaire
                    DrawImage(My.Resources.AlsaceVolaille, printableWidth - 85, 0, 80, 64)
                    largeurNomOrganisme = 85
                ' No logo is drawn and largeurNomOrganisme keeps its initial 0, so the name spans
                ' the full width to the right of x 180. The left column holds only the service
                ' name.
                Case "ATM"
                    '- Aucun logo à imprimer
                Case "GDS"
                    DrawImage(My.Resources.LogoGdsAlsace, 0, 0, 180, 60)
                    largeurNomOrganisme = 0
                ' Any code not listed aborts the header with InvalidOperationException. A new
                ' accounting code therefore needs its own Case here and also in the other
                ' overload.
                Case Else
                    Throw New InvalidOperationException($"Aucun logo n'est défini pour la comptabilité de type '{orga.CodeComptabilite}'.")
            End Select

            ' Fonts are created on each call and disposed by the Using block. The stock Brushes
            ' and Pens are shared system objects and must not be disposed.
            Using fontNomService As Font = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point),
                    fontNomOrganisme As Font = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point),
                    fontTypeDoc As Font = New Font("Arial", 20, FontStyle.Bold, GraphicsUnit.Point),
                    fontMessage As Font = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)

                '- Ajout du nom du service
                DrawString(orga.NomService, fontNomService, Brushes.Black, New RectangleF(0, 135, 180, 15), TxtAlignMiddleCenter)

                '- Ajout du nom de l'organisme
                DrawString(orga.LibelleComptabilite, fontNomOrganisme, Brushes.Black, New RectangleF(180, 0, printableWidth - 180 - largeurNomOrganisme, 33), TxtAlignMiddleCenter)

                '- Ajout du type du document
                If (bEncadre) Then
                    ' Framed variant: the gray fill is painted first, then the black border, then
                    ' the white text. Painting the fill after the text would hide it.
                    FillRectangle(Brushes.Gray, 180, 66, printableWidth - 180, 50)
                    DrawRectangle(Pens.Black, 180, 66, printableWidth - 180, 50)
                    DrawString(titre, fontTypeDoc, Brushes.White, New RectangleF(180, 66, printableWidth - 180, 50), TxtAlignMiddleCenter)
                Else
                    DrawString(titre, fontTypeDoc, Brushes.Black, New RectangleF(180, 66, printableWidth - 180, 50), TxtAlignMiddleCenter)
                End If

                '- Imprimer les éventuels messages d'avertissement
                If (numberAncienTarifArticle > 0) Then
                    ' The warning band starts at y 150 with a height of 60, just below the header
                    ' block, and covers only the area to the right of x 180.
                    DrawString($"Attention, ce lot comporte {numberAncienTarifArticle} ancien(s) tarif(s) !",
                               fontMessage, Brushes.Red, New RectangleF(180, 150, printableWidth - 180, 60), TxtAlignMiddleCenter)
                End If
            End Using
            ' The returned height stays at 150 even when the warning is printed.
            Return initPosY + HauteurEntetePageGarde
        End Function

        ''' <summary>
        ''' Variant for accounting pieces. Three stacked lines sit to the right of the logo:
        ''' organisation name (y 0 to 33), piece title (33 to 66) and exercise year (66 to 100).
        ''' titDetailPiece then appears in a framed gray box from y 100 to 150. exercice is required
        ''' here, as well as e and orga. As in the other overload, drawing ignores initPosY and the
        ''' method returns initPosY + 150.
        ''' </summary>
        Protected Function PrintEntetePageGarde(initPosY As Single, titPiece As String, titDetailPiece As String, exercice As References.Annee, _
                                                tarifications As IEnumerable(Of TarifArticleForStats), orga As Organisme, e As EtatPrintPageEventArgs) As Single
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            ArgumentNullException.ThrowIfNull(exercice, NameOf(exercice))

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '- Largeur utilisée pour le papier (plusieurs usages)
            Dim printableWidth As Single = e.MarginBounds.Width
            '- Largeur utilisée pour le texte d'entête sur la droite
            Dim largeurNomOrganisme As Single = 0
            '- Indique le nombre d'anciens tarifs utilisés dans ce lot de facturation
            Dim numberAncienTarifArticle As Integer = 0
            If (tarifications IsNot Nothing) Then
                numberAncienTarifArticle = tarifications.Where(Function(t) t.EstAncienTarif).Count()
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
            '- Impression du Logo de l'Organisme à facturer + Texte d'entête sur deux lignes (Nom de l'organisme + Type Doc)
            Select Case (orga.CodeComptabilite)
                Case "CAB"
                    DrawImage(My.Resources.LogoCA67_New, 30, 0, 120, 135)
                    largeurNomOrganisme = 0
                Case "GDB"
                    DrawImage(My.Resources.GDS67, 0, 0, 180, 72)
                    largeurNomOrganisme = 0
                Case "CRA"
                    DrawImage(My.Resources.LogoCRA_New, 30, 0, 120, 135)
                    largeurNomOrganisme = 0
                Case "CAR"
                    DrawImage(My.Resources.LogoCARA, 30, 0, 120, 136)
                    largeurNomOrganisme = 0
                ' Unlike the single-title overload, this code draws no second logo here and
                ' reserves no width on the right; C57 and C52 below do the same.
                Case "CAI"
                    DrawImage(My.Resources.LogoCAIA, 30, 0, 120, 136)
                    largeurNomOrganisme = 0
                Case "C57"
                    DrawImage(My.Resources.LogoCA57, 30, 0, 120, 136)
                    largeurNomOrganisme = 0
                Case "C52"
                    DrawImage(My.Resources.LogoCA10_52, 30, 0, 120, 136)
                    largeurNomOrganisme = 0
                Case "ALV"
                    DrawImage(My.Resources.LogoCAIA, 30, 0, 120, 136)
                    '- Rajout du logo partenaire
                    DrawImage(My.Resources.AlsaceVolaille, printableWidth - 85, 0, 80, 64)
                    largeurNomOrganisme = 85
                Case "ATM"
                    '- Aucun logo à imprimer
                Case "GDS"
                    DrawImage(My.Resources.LogoGdsAlsace, 0, 0, 180, 60)
                    largeurNomOrganisme = 0
                ' Same rule as the other overload: an unlisted code throws, so the two code lists
                ' must be kept in step.
                Case Else
                    Throw New InvalidOperationException($"Aucun logo n'est défini pour la comptabilité de type '{orga.CodeComptabilite}'.")
            End Select

            Using fontNomService As Font = New Font("Arial", 8, FontStyle.Bold, GraphicsUnit.Point),
                    fontNomOrganisme As Font = New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point),
                    bigFont As Font = New Font("Arial", 18, FontStyle.Bold, GraphicsUnit.Point),
                    fontMessage As Font = New Font("Arial", 14, FontStyle.Bold, GraphicsUnit.Point)

                '- Ajout du nom du service
                DrawString(orga.NomService, fontNomService, Brushes.Black, New RectangleF(0, 135, 180, 15), TxtAlignMiddleCenter)

                '- Ajout du nom de l'organisme
                DrawString(orga.LibelleComptabilite, fontNomOrganisme, Brushes.Black, New RectangleF(180, 0, printableWidth - 180 - largeurNomOrganisme, 33), TxtAlignMiddleCenter)

                '- Ajout du type de la pièce
                DrawString(titPiece, bigFont, Brushes.Black, New RectangleF(180, 33, printableWidth - 180 - largeurNomOrganisme, 33), TxtAlignMiddleCenter)

                '- Ajout de l'exercice
                DrawString($"Exercice comptable {exercice.Notation4Chiffres}", bigFont, Brushes.Black, New RectangleF(180, 66, printableWidth - 180 - largeurNomOrganisme, 34), TxtAlignMiddleCenter)

                '- Ajout du détail du type de pièce
                FillRectangle(Brushes.Gray, 180, 100, printableWidth - 180, 50)
                ' The detail box uses the full width to the right of x 180 and ignores
                ' largeurNomOrganisme. The partner logo is 64 high from y 0, so it ends above the
                ' box's top edge at y 100.
                DrawRectangle(Pens.Black, 180, 100, printableWidth - 180, 50)
                DrawString(titDetailPiece, bigFont, Brushes.White, New RectangleF(180, 100, printableWidth - 180, 50), TxtAlignMiddleCenter)

                '- Imprimer les éventuels messages d'avertissement
                If (numberAncienTarifArticle > 0) Then
                    ' Drawn at y 150, directly under the detail box, which ends there.
                    DrawString($"Attention, ce lot comporte {numberAncienTarifArticle} ancien(s) tarif(s) !",
                               fontMessage, Brushes.Red, New RectangleF(180, 150, printableWidth - 180, 60), TxtAlignMiddleCenter)
                End If
            End Using
            Return initPosY + HauteurEntetePageGarde
        End Function

#End Region

#Region "Méthodes protected : Tableau des imputations comptables"
        ''' <summary>
        ''' Matches the height that PrintTableauImputationComptables draws: one 30-unit row per
        ''' imputation, plus the heading row and the VAT row. For example, 3 imputations give 30 * 5
        ''' = 150. A caller can use this value to test whether the table fits before printing it.
        ''' </summary>
        Protected Shared Function GetHauteurTableauImputationComptables(imp As BilanImputationComptaDictionary) As Single
            ArgumentNullException.ThrowIfNull(imp, NameOf(imp))
            Return 30 * (imp.Count + 2)
        End Function

        ''' <summary>
        ''' Draws a two-column table (label, amount excluding tax) whose left edge is at x 240 and
        ''' whose top is at initPosY, with the title 'Imputations comptables :' to its left. The
        ''' rows are sorted by account, and a final row shows the summed VAT. Returns initPosY plus
        ''' the same height that GetHauteurTableauImputationComptables reports.
        ''' </summary>
        Protected Function PrintTableauImputationComptables(initPosY As Single, imp As BilanImputationComptaDictionary, e As EtatPrintPageEventArgs) As Single
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ArgumentNullException.ThrowIfNull(imp, NameOf(imp))

            '' Variables & paramètres
            Dim printableWidth As Single = e.MarginBounds.Width
            Dim lastPosY As Single = initPosY
            Dim nHeightLine As Integer = 30
            ' Row index 0 is the column heading, rows 1 to imp.Count are the imputations, and row
            ' imp.Count + 1 is the VAT total.
            Dim nItemsCount As Integer = imp.Count + 2 ' +2 pour le titre et le récapitulatif

            '' Trier la collection des imputations
            Dim impList As IEnumerable(Of BilanImputationCompta)
            ' OrderBy is a stable sort. Sorting by SectionAnalytique first and then by
            ' NumeroCompteBudgetaire therefore yields rows ordered by account, with rows of the
            ' same account kept in section order.
            impList = imp.Values.OrderBy(Function(i2) i2.SectionAnalytique).OrderBy(Function(i) i.NumeroCompteBudgetaire)

            '~ Calcul de la somme totales des lignes de TVA
            Dim nSommeTva As Decimal
            ' VAT is not shown per line; only this total across all imputations appears, in the
            ' last row. An empty dictionary gives a total of 0.
            nSommeTva = imp.Values.Sum(Function(iTva) iTva.SommeTva)

            '' Définition des longueurs de colonne
            Dim right As Single = printableWidth - 20
            Dim middle As Single = right - 130
            Dim left As Single = middle - 240

            '' Création des ressources : Fonts, Brushes & Pens
            Using cFnt As New Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Point),
                      bFnt As New Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Point),
                      uFnt As New Font("Arial", 12, FontStyle.Italic, GraphicsUnit.Point)
                '~ Ajout du titre
                DrawString("Imputations comptables :", bFnt, Brushes.Black, New RectangleF(10, lastPosY, 240, 30), TxtAlignMiddleLeft)

                '~ Tracer le fond de la colonne comptes budgétaires
                FillRectangle(Brushes.LightGray, 240, lastPosY, left + 130, 30)

                '~ Tracés lignes de tableau
                For iLigne As Integer = 0 To nItemsCount
                    ' The loop runs from 0 To nItemsCount inclusive, so it draws nItemsCount + 1
                    ' horizontal lines, the last one closing the bottom row. With 3 imputations
                    ' that means 6 lines spanning 150 units.
                    DrawLine(Pens.Black, 240, lastPosY + (iLigne * nHeightLine), right, lastPosY + (iLigne * nHeightLine))
                Next
                ' Three vertical lines mark the outer left edge at x 240, the column separator at
                ' middle, and the right edge. Each spans the full table height.
                DrawLine(Pens.Black, 240, lastPosY, 240, lastPosY + (nItemsCount * nHeightLine))
                DrawLine(Pens.Black, middle, lastPosY, middle, lastPosY + (nItemsCount * nHeightLine))
                DrawLine(Pens.Black, right, lastPosY, right, lastPosY + (nItemsCount * nHeightLine))

                '~ Tracé cases titre categs / articles
                DrawString("Compte budgétaire / Imput. analytique ", bFnt, Brushes.Black, New RectangleF(250, lastPosY, left - 20, 30), TxtAlignMiddleCenter)
                DrawString("Montant H.T", bFnt, Brushes.Black, New RectangleF(middle + 10, lastPosY, 110, 30), TxtAlignMiddleCenter)

                '' Print Data
                Dim i As Integer = 1
                ' i starts at 1 because row 0 holds the column headings. After the loop it equals
                ' imp.Count + 1, the row used for the VAT total.
                For Each impItem As BilanImputationCompta In impList
                    DrawString(impItem.LibelleComplet, cFnt, Brushes.Black, New RectangleF(250, lastPosY + (i * nHeightLine), left - 20, 30), TxtAlignMiddleLeft)
                    ' The C2 format takes the currency symbol and separators from the current
                    ' culture.
                    DrawString($"{impItem.SommeHT:C2}", cFnt, Brushes.Black, New RectangleF(middle + 10, lastPosY + (i * nHeightLine), 110, 30), TxtAlignMiddleRight)
                    i += 1
                Next

                '~ Récapitulatif / TVA Collectée
                DrawString("T.V.A collectée", uFnt, Brushes.Black, New RectangleF(250, lastPosY + (i * nHeightLine), left - 20, 30), TxtAlignMiddleRight)
                DrawString($"{nSommeTva:C2}", uFnt, Brushes.Black, New RectangleF(middle + 10, lastPosY + (i * nHeightLine), 110, 30), TxtAlignMiddleRight)
            End Using
            ' The height comes from the same formula as the grid, so the returned position always
            ' lands right under the last line drawn.
            Return initPosY + GetHauteurTableauImputationComptables(imp)
        End Function
#End Region

#Region "Méthodes Protected : Tarifications"
        ''' <summary>
        ''' Per-item height for each layout: 80 for Facturation and 60 for the two payment layouts.
        ''' Any other mode throws. These are constants and do not depend on the page or the tariffs.
        ''' </summary>
        Protected Shared Function GetHauteurTarification(mode As TarificationPrintMode) As Single
            If (mode = TarificationPrintMode.Facturation) Then
                Return 80
            ElseIf (mode = TarificationPrintMode.LotPaiements Or mode = TarificationPrintMode.Bordereau) Then
                Return 60
            Else
                Throw New InvalidOperationException("Le mode d'impression de la tarification n'est pas reconnu !")
            End If
        End Function

        ''' <summary>
        ''' Dispatches to the layout for mode and returns the index of the first tariff not yet
        ''' printed. The caller passes that index back as tarifOffset on the next page; once it
        ''' equals the number of tariffs, the list is complete. A null tarifications or e throws
        ''' NullReferenceException. exercice is only passed on to the Facturation layout.
        ''' </summary>
        Protected Function PrintTarifications(mode As TarificationPrintMode, yPos As Single, tarifOffset As Integer, tarifications As IEnumerable(Of TarifArticleForStats), exercice As References.Annee, e As EtatPrintPageEventArgs) As Integer
            If (tarifications Is Nothing) Then Throw New NullReferenceException("tarifications")
            If (e Is Nothing) Then Throw New NullReferenceException("e")
            If (mode = TarificationPrintMode.Facturation) Then
                Return PrintTarifications_Facturation(yPos, tarifOffset, tarifications, exercice, e)
            ElseIf (mode = TarificationPrintMode.LotPaiements) Then
                ' Both payment modes share one routine; only the label of the count field changes.
                Return PrintTarifications_Paiements(yPos, "Nb. reçu", tarifOffset, tarifications, e)
            ElseIf (mode = TarificationPrintMode.Bordereau) Then
                Return PrintTarifications_Paiements(yPos, "Nb. Cotis", tarifOffset, tarifications, e)
            Else
                Throw New InvalidOperationException("Le mode d'impression de la tarification n'est pas reconnu !")
            End If
        End Function

        ''' <summary>
        ''' Draws the title and a rounded frame that reaches down to the footer. It then prints
        ''' tariffs from tarifOffset onward, each in two 20-unit rows, until the page runs out. If
        ''' tarifOffset is already past the last tariff, only the title and an empty frame are drawn
        ''' and tarifOffset is returned unchanged.
        ''' </summary>
        Private Function PrintTarifications_Facturation(yPos As Single, tarifOffset As Integer, tarifications As IEnumerable(Of TarifArticleForStats), exercice As References.Annee, e As EtatPrintPageEventArgs) As Integer
            ' Variables & paramètres
            Dim printableWidth As Single = e.MarginBounds.Width
            Dim printableHeight As Single = e.MarginBounds.Height
            ' Counts the items drawn on this page. It only decides whether a separator line
            ' precedes an item, so the first item on each page has none.
            Dim numberDisplayedItems As Integer = 1
            Dim currentTarifOffset As Integer = tarifOffset

            Using fntTitle As New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Point),
                    fntLibel As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point),
                    fntDetail As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point),
                    fntCodeExt As New Font("Arial", 8, FontStyle.Regular, GraphicsUnit.Point),
                    fntOldTarif As New Font("Arial", 8, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)

                '- Dessiner le titre du tableau
                DrawString("Détail des tarifications utilisées :", fntTitle, Brushes.Black, New RectangleF(0, yPos, printableWidth, 30), TxtAlignMiddleLeft)
                yPos += 30

                '- Dessiner un rectangle encapsulant les tarifications
                DrawCurvedRectangle(Pens.Black, New RectangleF(0, yPos, printableWidth, printableHeight - yPos - HauteurPiedPage), 20)
                ' The frame is drawn once, before any item, sized from its top down to
                ' printableHeight - HauteurPiedPage, whatever number of items follows. The 10
                ' units added here are the inner top padding.
                yPos += 10

                '- Afficher les tarifications
                For i As Integer = tarifOffset To (tarifications.Count() - 1)
                    '' Détail Tarif
                    Dim objTarf = tarifications(i)

                    '- Tracer la ligne horizontale de séparation 
                    If (numberDisplayedItems > 1) Then
                        ' The separator runs from x 100 to printableWidth - 100 and takes 10
                        ' units. Each item after the first therefore uses 80 units, the value
                        ' GetHauteurTarification gives for Facturation; the first item on a page
                        ' uses 70.
                        DrawLine(Pens.Black, 100, yPos, printableWidth - 100, yPos)
                        yPos += 10
                    End If

                    '- Afficher les libellés des champs
                    DrawString("Code : ", fntLibel, Brushes.Black, New RectangleF(10, yPos, 50, 20), TxtAlignMiddleLeft)
                    ' Exercises up to 2013 show CodeCatRefComplet. Later ones show
                    ' IdentifiantTechnique and CodeExterne on two lines in 8-point type, inside a
                    ' 30-high box that starts 8 units above the row so both lines fit around it.
                    If (exercice <= 2013) Then
                        DrawString(objTarf.CodeCatRefComplet, fntDetail, Brushes.Black, New RectangleF(60, yPos, 160, 20), TxtAlignMiddleLeft)
                    Else
                        DrawString(objTarf.IdentifiantTechnique & Environment.NewLine & objTarf.CodeExterne, fntCodeExt, Brushes.Black, New RectangleF(60, yPos - 8, 160, 30), TxtAlignMiddleLeft)
                    End If

                    '- Afficher le libellé
                    DrawString("Libelle : ", fntLibel, Brushes.Black, New RectangleF(220, yPos, 60, 20), TxtAlignMiddleLeft)
                    DrawString(objTarf.Libelle, fntDetail, Brushes.Black, New RectangleF(280, yPos, printableWidth - 280, 20), TxtAlignMiddleLeft)

                    ' The first row (code and label) is done. The second row holds the unit price,
                    ' discount rate, net unit price and VAT rate.
                    yPos += 20

                    '- Afficher le montant unitaire
                    DrawString("P.U : ", fntLibel, Brushes.Black, New RectangleF(10, yPos, 40, 20), TxtAlignMiddleLeft)
                    DrawString(objTarf.MontantUnitHT.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(50, yPos, 75, 20), TxtAlignMiddleLeft)

                    '- Afficher le taux de remise
                    DrawString("Tx Remise : ", fntLibel, Brushes.Black, New RectangleF(125, yPos, 85, 20), TxtAlignMiddleRight)
                    DrawString(objTarf.TauxRemise.ToPourcentString(2), fntDetail, Brushes.Black, New RectangleF(210, yPos, 65, 20), TxtAlignMiddleLeft)

                    '- Afficher le montant unitaire après réduction
                    DrawString("P.U Net de remise : ", fntLibel, Brushes.Black, New RectangleF(275, yPos, 150, 20), TxtAlignMiddleRight)
                    ' The net unit price is printed with 3 decimals, while the other amounts use
                    ' 2.
                    DrawString(objTarf.MontantUnitHTNetRemise.ToCurrencyString(3), fntDetail, Brushes.Black, New RectangleF(425, yPos, 75, 20), TxtAlignMiddleLeft)

                    '- Afficher le taux TVA
                    DrawString("Tx TVA : ", fntLibel, Brushes.Black, New RectangleF(500, yPos, 65, 20), TxtAlignMiddleRight)
                    DrawString(objTarf.TauxTva.ToPourcentString(2), fntDetail, Brushes.Black, New RectangleF(565, yPos, 60, 20), TxtAlignMiddleLeft)

                    '- Avertir s'il s'agit d'un ancien tarif
                    If (objTarf.EstAncienTarif) Then
                        ' The warning box is 40 high, so it spans this row and the next, from x
                        ' 625 to the right edge.
                        DrawString("Ancienne tarification", fntOldTarif, Brushes.Red, New RectangleF(625, yPos, printableWidth - 625, 40), TxtAlignMiddleCenter)
                    End If

                    yPos += 20

                    '- Afficher le Nombre
                    DrawString("Nb. : ", fntLibel, Brushes.Black, New RectangleF(10, yPos, 40, 20), TxtAlignMiddleLeft)
                    ' For TypeSpecial 'CVOV', the displayed quantity is Nombre multiplied by 1000;
                    ' for example, 2.5 prints as 2500 with two decimals. Only the display changes,
                    ' and the totals below are read from Total as they are.
                    If (objTarf.TypeSpecial = "CVOV") Then
                        DrawString((objTarf.Nombre * 1000).ToNumberString(2), fntDetail, Brushes.Black, New RectangleF(50, yPos, 75, 20), TxtAlignMiddleLeft)
                    Else
                        DrawString(objTarf.Nombre.ToNumberString(2), fntDetail, Brushes.Black, New RectangleF(50, yPos, 75, 20), TxtAlignMiddleLeft)
                    End If

                    '- Afficher les cumuls des colonnes HT + TVA + TTC
                    DrawString("HT : ", fntLibel, Brushes.Black, New RectangleF(125, yPos, 40, 20), TxtAlignMiddleRight)
                    ' Totals are read from the tariff's Total, not recomputed from the unit price
                    ' and quantity.
                    DrawString(objTarf.Total.HT.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(165, yPos, 110, 20), TxtAlignMiddleLeft)
                    DrawString("TVA : ", fntLibel, Brushes.Black, New RectangleF(275, yPos, 45, 20), TxtAlignMiddleRight)
                    DrawString(objTarf.Total.Tva.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(320, yPos, 110, 20), TxtAlignMiddleLeft)
                    DrawString("TTC : ", fntLibel, Brushes.Black, New RectangleF(430, yPos, 45, 20), TxtAlignMiddleRight)
                    DrawString(objTarf.Total.Ttc.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(475, yPos, printableWidth - 475, 20), TxtAlignMiddleLeft)

                    '- Modifier la position (prévoir un espace entre chaque Notation d'article)
                    yPos += 30
                    ' Incremented after the item is drawn, so the returned value always points at
                    ' the first item not printed on this page.
                    currentTarifOffset += 1

                    '- Vérifier si on peut encore afficher un article dans cette page
                    If (yPos + 70 > printableHeight - HauteurPiedPage) Then
                        '- Non => On arrête de boucler les articles
                        Exit For
                        '- Oui => Incrémentation du numéro d'article courant
                    Else
                        ' The fit test runs after each item: the loop stops when fewer than 70
                        ' units remain above the footer. Example: with printableHeight 1000 and a
                        ' 50-unit footer the limit is 950, so yPos 890 ends the page (960 > 950)
                        ' while 880 allows another item. The first item on a page is drawn without
                        ' any check.
                        numberDisplayedItems += 1
                    End If
                Next
            End Using

            ' Equals tarifOffset plus the number of items drawn. For example, starting at 0 with
            ' 12 tariffs and room for 9, it returns 9, and the next page resumes at index 9.
            Return currentTarifOffset
        End Function

        ''' <summary>
        ''' Compact layout for payment batches and bordereaux. Each tariff takes a 25-unit row
        ''' (count, net unit price, VAT rate, label) and a 20-unit row (quantity, HT, TVA, TTC,
        ''' old-tariff warning). The frame, the paging and the returned offset follow the same rules
        ''' as PrintTarifications_Facturation.
        ''' </summary>
        Private Function PrintTarifications_Paiements(yPos As Single, libNbElements As String, tarifOffset As Integer, tarifications As IEnumerable(Of TarifArticleForStats), e As EtatPrintPageEventArgs) As Integer
            ' Variables & paramètres
            Dim printableWidth As Single = e.MarginBounds.Width
            Dim printableHeight As Single = e.MarginBounds.Height
            Dim numberDisplayedItems As Integer = 1
            Dim currentTarifOffset As Integer = tarifOffset

            Using fntTitle As New Font("Arial", 16, FontStyle.Bold, GraphicsUnit.Point),
                    fntLibel As New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point),
                    fntDetail As New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point),
                    fntString As New Font("Arial", 8, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point),
                    fntOldTarif As New Font("Arial", 8, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)

                '- Dessiner le titre du tableau
                DrawString("Détail des tarifications utilisées :", fntTitle, Brushes.Black, New RectangleF(0, yPos, printableWidth, 30), TxtAlignMiddleLeft)
                yPos += 30

                '- Dessiner un rectangle encapsulant les tarifications
                DrawCurvedRectangle(Pens.Black, New RectangleF(0, yPos, printableWidth, printableHeight - yPos - HauteurPiedPage), 20)
                yPos += 10

                '- Afficher les tarifications
                For i As Integer = tarifOffset To (tarifications.Count() - 1)
                    '' Détail Tarif
                    Dim objTarf = tarifications(i)

                    '- Tracer la ligne horizontale de séparation 
                    If (numberDisplayedItems > 1) Then
                        ' With this 5-unit separator, each item after the first uses 80 units (5 +
                        ' 25 + 20 + 30); the first item on a page uses 75.
                        DrawLine(Pens.Black, 100, yPos, printableWidth - 100, yPos)
                        yPos += 5
                    End If

                    '- Afficher le nombre d'éléments reçus + Montant unitaire résultant
                    DrawString(libNbElements & " : ", fntLibel, Brushes.Black, New RectangleF(10, yPos, 80, 25), TxtAlignMiddleLeft)
                    ' The first row shows NombrePieceComptables under the caller's label, while
                    ' the second row shows Nombre as the quantity.
                    DrawString(objTarf.NombrePieceComptables.ToNumberString(), fntDetail, Brushes.Black, New RectangleF(90, yPos, 85, 25), TxtAlignMiddleLeft)
                    DrawString("P.U : ", fntLibel, Brushes.Black, New RectangleF(175, yPos, 40, 25), TxtAlignMiddleLeft)
                    DrawString(objTarf.MontantUnitHTNetRemise.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(215, yPos, 85, 25), TxtAlignMiddleLeft)

                    '- Afficher le taux de tva
                    DrawString("Tx TVA : ", fntLibel, Brushes.Black, New RectangleF(300, yPos, 65, 25), TxtAlignMiddleLeft)
                    DrawString(objTarf.TauxTva.ToPourcentString(2), fntDetail, Brushes.Black, New RectangleF(365, yPos, 85, 25), TxtAlignMiddleLeft)

                    '- Afficher les libellés des tarifications (Montant Unit + %)
                    DrawString("Libelle : ", fntLibel, Brushes.Black, New RectangleF(450, yPos, 60, 25), TxtAlignMiddleLeft)
                    ' The label comes from the linked Tarif rather than the item's own Libelle,
                    ' and it is printed in the small bold italic font.
                    DrawString(objTarf.Tarif.Libelle, fntOldTarif, Brushes.Black, New RectangleF(510, yPos, printableWidth - 510, 25), TxtAlignMiddleLeft)
                    yPos += 25

                    '- Afficher le Nombre
                    DrawString("Quantité : ", fntLibel, Brushes.Black, New RectangleF(10, yPos, 80, 20), TxtAlignMiddleLeft)
                    If (objTarf.TypeSpecial = "CVOV") Then
                        ' For 'CVOV', the quantity is again multiplied by 1000 but printed without
                        ' decimals, unlike the two decimals used by the Facturation layout.
                        DrawString((objTarf.Nombre * 1000).ToNumberString(0), fntDetail, Brushes.Black, New RectangleF(90, yPos, 85, 20), TxtAlignMiddleLeft)
                    Else
                        DrawString(objTarf.Nombre.ToNumberString(2), fntDetail, Brushes.Black, New RectangleF(90, yPos, 85, 20), TxtAlignMiddleLeft)
                    End If

                    '- Afficher les cumuls des colonnes HT + TVA + TTC
                    DrawString("HT : ", fntLibel, Brushes.Black, New RectangleF(175, yPos, 40, 20), TxtAlignMiddleLeft)
                    DrawString(objTarf.Total.HT.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(215, yPos, 85, 20), TxtAlignMiddleLeft)
                    DrawString("TVA : ", fntLibel, Brushes.Black, New RectangleF(300, yPos, 65, 20), TxtAlignMiddleLeft)
                    DrawString(objTarf.Total.Tva.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(365, yPos, 85, 20), TxtAlignMiddleLeft)
                    DrawString("TTC : ", fntLibel, Brushes.Black, New RectangleF(450, yPos, 45, 20), TxtAlignMiddleLeft)
                    DrawString(objTarf.Total.Ttc.ToCurrencyString(2), fntDetail, Brushes.Black, New RectangleF(495, yPos, 85, 20), TxtAlignMiddleLeft)

                    '- Avertir s'il s'agit d'un ancien tarif
                    If (objTarf.EstAncienTarif) Then
                        ' Here the warning fits within the second row (20 high, from x 580)
                        ' instead of spanning two rows.
                        DrawString("Ancienne tarification", fntString, Brushes.Red, New RectangleF(580, yPos, printableWidth - 580, 20), TxtAlignMiddleCenter)
                    End If

                    '- Modifier la position (prévoir un espace entre chaque Notation d'article)
                    yPos += 30
                    currentTarifOffset += 1

                    '- Vérifier si on peut encore afficher un article dans cette page
                    If (yPos + 55 > printableHeight - HauteurPiedPage) Then
                        '- Non => On arrête de boucler les articles
                        Exit For
                        '- Oui => Incrémentation du numéro d'article courant
                    Else
                        ' The loop stops once fewer than 55 units remain above the footer, a
                        ' smaller margin than the 70 used by the Facturation layout.
                        numberDisplayedItems += 1
                    End If
                Next
            End Using

            ' As in the Facturation layout, the result is tarifOffset plus the number of items
            ' drawn on this page.
            Return currentTarifOffset
        End Function
#End Region
    End Class
End Namespace
