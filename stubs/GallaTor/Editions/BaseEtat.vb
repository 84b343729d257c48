' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Globalization

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Base of the printed reports: a System.Drawing.Printing.PrintDocument sent to a named printer
    ''' (CUPS queues on this machine) with a number of copies. The report overrides the hooks
    ''' (CheckDataIsValid, InternalCalculNombrePages, OnDocument*) and draws with the helpers below,
    ''' whose coordinates are relative to the top-left corner of the margin bounds.
    ''' </summary>
    Public MustInherit Class BaseEtat
        Implements IDisposable

        ''' <summary>Safety stop against a report whose HasMorePages never ends.</summary>
        Private Const MaxPages As Integer = 10000

        Private ReadOnly _Titre As String
        Private ReadOnly _OrientationPaysage As Boolean
        Private ReadOnly _HauteurPiedPage As Single
        Private ReadOnly _Marges As Margins
        Private ReadOnly _Imprimante As String
        Private ReadOnly _NombreCopies As Integer

        Private _Graphics As Graphics
        Private _CurrentPageNumber As Integer
        Private _NombrePages As Integer
        Private _NombrePagesImprimees As Integer
        Private _Disposed As Boolean

        Private _TxtAlignTopLeft, _TxtAlignTopCenter, _TxtAlignTopRight As StringFormat
        Private _TxtAlignMiddleLeft, _TxtAlignMiddleCenter, _TxtAlignMiddleRight As StringFormat
        Private _TxtAlignBottomLeft, _TxtAlignBottomCenter, _TxtAlignBottomRight As StringFormat

#Region "Constructeur"
        ''' <param name="sNomDocument">Title of the report (document name of the print job, footer text).</param>
        ''' <param name="bInitialeOrientationPaysage">True for landscape pages.</param>
        ''' <param name="hBasPage">Height kept at the bottom of every page for the footer.</param>
        ''' <param name="oMarges">Page margins, in hundredths of an inch.</param>
        ''' <param name="sImprimante">Printer (CUPS queue) name; empty for the default printer.</param>
        ''' <param name="iNombreCopies">Number of copies (at least 1).</param>
        Protected Sub New(sNomDocument As String, bInitialeOrientationPaysage As Boolean, hBasPage As Single, oMarges As Margins, sImprimante As String, iNombreCopies As Integer)
            _Titre = If(sNomDocument, String.Empty)
            _OrientationPaysage = bInitialeOrientationPaysage
            _HauteurPiedPage = Math.Max(0.0F, hBasPage)
            _Marges = If(oMarges, New Margins(40, 40, 40, 40))
            _Imprimante = sImprimante
            _NombreCopies = Math.Max(1, iNombreCopies)
        End Sub
#End Region

#Region "Propriétés"
        Public ReadOnly Property Titre As String
            Get
                Return _Titre
            End Get
        End Property

        Public ReadOnly Property OrientationPaysage As Boolean
            Get
                Return _OrientationPaysage
            End Get
        End Property

        ''' <summary>Height reserved for the footer at the bottom of the margin bounds.</summary>
        Public ReadOnly Property HauteurPiedPage As Single
            Get
                Return _HauteurPiedPage
            End Get
        End Property

        Public ReadOnly Property Marges As Margins
            Get
                Return _Marges
            End Get
        End Property

        Public ReadOnly Property Imprimante As String
            Get
                Return _Imprimante
            End Get
        End Property

        Public ReadOnly Property NombreCopies As Integer
            Get
                Return _NombreCopies
            End Get
        End Property

        ''' <summary>Font size (points) of the footer.</summary>
        Public Property TaillePolice As Single = 8.0F

        ''' <summary>Number (from 1) of the page being printed in the current document.</summary>
        Public ReadOnly Property CurrentPageNumber As Integer
            Get
                Return _CurrentPageNumber
            End Get
        End Property

        ''' <summary>Page count computed by InternalCalculNombrePages for the current document (0 if unknown).</summary>
        Public ReadOnly Property NombrePages As Integer
            Get
                Return _NombrePages
            End Get
        End Property

        ''' <summary>Pages printed by the last Print / ImprimerPdf call (all documents and copies excluded).</summary>
        Public ReadOnly Property NombrePagesImprimees As Integer
            Get
                Return _NombrePagesImprimees
            End Get
        End Property

        ''' <summary>Graphics of the page being printed (Nothing outside of a page).</summary>
        Protected ReadOnly Property Graphics As Graphics
            Get
                Return _Graphics
            End Get
        End Property
#End Region

#Region "Alignements"
        Private Shared Function NewFormat(h As StringAlignment, v As StringAlignment) As StringFormat
            Dim sf As New StringFormat() With {.Alignment = h, .LineAlignment = v, .Trimming = StringTrimming.EllipsisCharacter}
            Return sf
        End Function

        Public ReadOnly Property TxtAlignTopLeft As StringFormat
            Get
                If _TxtAlignTopLeft Is Nothing Then _TxtAlignTopLeft = NewFormat(StringAlignment.Near, StringAlignment.Near)
                Return _TxtAlignTopLeft
            End Get
        End Property
        Public ReadOnly Property TxtAlignTopCenter As StringFormat
            Get
                If _TxtAlignTopCenter Is Nothing Then _TxtAlignTopCenter = NewFormat(StringAlignment.Center, StringAlignment.Near)
                Return _TxtAlignTopCenter
            End Get
        End Property
        Public ReadOnly Property TxtAlignTopRight As StringFormat
            Get
                If _TxtAlignTopRight Is Nothing Then _TxtAlignTopRight = NewFormat(StringAlignment.Far, StringAlignment.Near)
                Return _TxtAlignTopRight
            End Get
        End Property
        Public ReadOnly Property TxtAlignMiddleLeft As StringFormat
            Get
                If _TxtAlignMiddleLeft Is Nothing Then _TxtAlignMiddleLeft = NewFormat(StringAlignment.Near, StringAlignment.Center)
                Return _TxtAlignMiddleLeft
            End Get
        End Property
        Public ReadOnly Property TxtAlignMiddleCenter As StringFormat
            Get
                If _TxtAlignMiddleCenter Is Nothing Then _TxtAlignMiddleCenter = NewFormat(StringAlignment.Center, StringAlignment.Center)
                Return _TxtAlignMiddleCenter
            End Get
        End Property
        Public ReadOnly Property TxtAlignMiddleRight As StringFormat
            Get
                If _TxtAlignMiddleRight Is Nothing Then _TxtAlignMiddleRight = NewFormat(StringAlignment.Far, StringAlignment.Center)
                Return _TxtAlignMiddleRight
            End Get
        End Property
        Public ReadOnly Property TxtAlignBottomLeft As StringFormat
            Get
                If _TxtAlignBottomLeft Is Nothing Then _TxtAlignBottomLeft = NewFormat(StringAlignment.Near, StringAlignment.Far)
                Return _TxtAlignBottomLeft
            End Get
        End Property
        Public ReadOnly Property TxtAlignBottomCenter As StringFormat
            Get
                If _TxtAlignBottomCenter Is Nothing Then _TxtAlignBottomCenter = NewFormat(StringAlignment.Center, StringAlignment.Far)
                Return _TxtAlignBottomCenter
            End Get
        End Property
        Public ReadOnly Property TxtAlignBottomRight As StringFormat
            Get
                If _TxtAlignBottomRight Is Nothing Then _TxtAlignBottomRight = NewFormat(StringAlignment.Far, StringAlignment.Far)
                Return _TxtAlignBottomRight
            End Get
        End Property
#End Region

#Region "Points d'extension"
        ''' <summary>Checked before printing: False prints nothing (the report tells the user why).</summary>
        Protected Overridable Function CheckDataIsValid() As Boolean
            Return True
        End Function

        ''' <summary>Number of pages of the document, computed on its first page (0 when unknown).</summary>
        Protected Overridable Function InternalCalculNombrePages(e As EtatPrintPageEventArgs) As Integer
            Return 0
        End Function

        Protected Overridable Sub OnDocumentBeginPrint(e As PrintEventArgs)
        End Sub

        Protected Overridable Sub OnDocumentQueryPageSettings(e As QueryPageSettingsEventArgs)
        End Sub

        Protected Overridable Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
        End Sub

        Protected Overridable Sub OnDocumentEndPrint(e As PrintEventArgs)
        End Sub
#End Region

#Region "Impression"
        ''' <summary>
        ''' Prints the report on the printer named at construction. Returns False (and prints nothing)
        ''' when CheckDataIsValid refuses the data. An unknown printer raises InvalidPrinterException.
        ''' </summary>
        Public Overridable Function Print() As Boolean
            _NombrePagesImprimees = 0
            If Not CheckDataIsValid() Then Return False
            RunDocument(Nothing)
            Return True
        End Function

        ''' <summary>
        ''' Prints the report into the PDF file named (one copy), instead of the printer.
        ''' Returns False (and writes nothing) when CheckDataIsValid refuses the data.
        ''' </summary>
        Public Overridable Function ImprimerPdf(fileName As String) As Boolean
            If String.IsNullOrWhiteSpace(fileName) Then Throw New ArgumentNullException(NameOf(fileName))
            _NombrePagesImprimees = 0
            If Not CheckDataIsValid() Then Return False
            Dim ps As String = IO.Path.Combine(IO.Path.GetTempPath(), $"etat-{Guid.NewGuid():N}.ps")
            Try
                RunDocument(ps)
                ConvertPostScriptToPdf({ps}, fileName)
            Finally
                If IO.File.Exists(ps) Then IO.File.Delete(ps)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Runs one PrintDocument: to the printer, or to a PostScript file when psFile is given.
        ''' </summary>
        Protected Sub RunDocument(psFile As String)
            Using doc As New PrintDocument()
                doc.DocumentName = If(String.IsNullOrEmpty(_Titre), Me.GetType().Name, _Titre)
                If Not String.IsNullOrEmpty(_Imprimante) Then
                    doc.PrinterSettings.PrinterName = _Imprimante
                End If
                If Not doc.PrinterSettings.IsValid Then
                    ' A file output needs no printer: the default settings (page size) are used then.
                    If psFile Is Nothing Then Throw New InvalidPrinterException(doc.PrinterSettings)
                    doc.PrinterSettings = New PrinterSettings()
                End If
                If psFile Is Nothing Then
                    doc.PrinterSettings.Copies = CShort(Math.Min(_NombreCopies, Short.MaxValue))
                Else
                    doc.PrinterSettings.PrintToFile = True
                    doc.PrinterSettings.PrintFileName = psFile
                    doc.PrinterSettings.Copies = 1
                End If
                doc.DefaultPageSettings.Landscape = _OrientationPaysage
                doc.DefaultPageSettings.Margins = CType(_Marges.Clone(), Margins)

                AddHandler doc.BeginPrint, AddressOf Document_BeginPrint
                AddHandler doc.QueryPageSettings, AddressOf Document_QueryPageSettings
                AddHandler doc.PrintPage, AddressOf Document_PrintPage
                AddHandler doc.EndPrint, AddressOf Document_EndPrint
                doc.Print()
            End Using
        End Sub

        ''' <summary>Joins PostScript files into one PDF file with Ghostscript.</summary>
        Protected Shared Sub ConvertPostScriptToPdf(psFiles As IEnumerable(Of String), pdfFile As String)
            Dim existing = psFiles.Where(Function(f) IO.File.Exists(f)).ToList()
            If existing.Count = 0 Then Return
            Dim dir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(pdfFile))
            If Not String.IsNullOrEmpty(dir) Then IO.Directory.CreateDirectory(dir)
            Dim psi As New ProcessStartInfo("gs") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            psi.ArgumentList.Add("-q")
            psi.ArgumentList.Add("-dBATCH")
            psi.ArgumentList.Add("-dNOPAUSE")
            psi.ArgumentList.Add("-dSAFER")
            psi.ArgumentList.Add("-sDEVICE=pdfwrite")
            psi.ArgumentList.Add("-sOutputFile=" & IO.Path.GetFullPath(pdfFile))
            For Each f In existing
                psi.ArgumentList.Add(f)
            Next
            Using p As Process = Process.Start(psi)
                Dim errTask = p.StandardError.ReadToEndAsync()
                p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then
                    Throw New IO.IOException($"La conversion PDF de l'état a échoué (gs, code {p.ExitCode}) : {errTask.Result}")
                End If
            End Using
        End Sub

        Private Sub Document_BeginPrint(sender As Object, e As PrintEventArgs)
            _CurrentPageNumber = 0
            _NombrePages = 0
            OnDocumentBeginPrint(e)
        End Sub

        Private Sub Document_QueryPageSettings(sender As Object, e As QueryPageSettingsEventArgs)
            e.PageSettings.Landscape = _OrientationPaysage
            e.PageSettings.Margins = CType(_Marges.Clone(), Margins)
            OnDocumentQueryPageSettings(e)
        End Sub

        Private Sub Document_PrintPage(sender As Object, e As PrintPageEventArgs)
            _CurrentPageNumber += 1
            _NombrePagesImprimees += 1
            _Graphics = e.Graphics
            Dim state As GraphicsState = e.Graphics.Save()
            Try
                e.Graphics.PageUnit = GraphicsUnit.Display
                TurnPageIfNeeded(e)
                e.Graphics.TranslateTransform(e.MarginBounds.Left, e.MarginBounds.Top)
                Dim ee As New EtatPrintPageEventArgs(e)
                If _CurrentPageNumber = 1 Then CalculerNombrePages(ee)
                OnDocumentPrintPage(ee)
                e.HasMorePages = ee.HasMorePages AndAlso _CurrentPageNumber < MaxPages
                e.Cancel = ee.Cancel
            Finally
                e.Graphics.Restore(state)
                _Graphics = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' On Unix (libgdiplus) the PostScript surface keeps the orientation the document started with
        ''' (DefaultPageSettings) for all its pages: a page whose orientation differs (set by
        ''' OnDocumentQueryPageSettings) is drawn turned by a quarter on the sheet. Windows drivers turn
        ''' the sheet themselves.
        ''' </summary>
        Private Sub TurnPageIfNeeded(e As PrintPageEventArgs)
            If OperatingSystem.IsWindows() OrElse e.PageSettings Is Nothing Then Return
            If e.PageSettings.Landscape = _OrientationPaysage Then Return
            Dim paper As PaperSize = e.PageSettings.PaperSize
            Dim shortSide As Single = If(paper Is Nothing, 827.0F, CSng(Math.Min(paper.Width, paper.Height)))
            If _OrientationPaysage Then
                ' Landscape sheet, portrait page.
                e.Graphics.TranslateTransform(0, shortSide)
                e.Graphics.RotateTransform(-90)
            Else
                ' Portrait sheet, landscape page.
                e.Graphics.TranslateTransform(shortSide, 0)
                e.Graphics.RotateTransform(90)
            End If
        End Sub

        Private Sub Document_EndPrint(sender As Object, e As PrintEventArgs)
            OnDocumentEndPrint(e)
        End Sub

        Protected Sub ResetNombrePagesImprimees()
            _NombrePagesImprimees = 0
        End Sub

        ''' <summary>(Re)computes the page count of the current document through InternalCalculNombrePages.</summary>
        Public Sub CalculerNombrePages(e As EtatPrintPageEventArgs)
            _NombrePages = Math.Max(0, InternalCalculNombrePages(e))
        End Sub
#End Region

#Region "Messages"
        ''' <summary>Tells the user that there is nothing to print.</summary>
        Public Sub PromptInfoNoElement()
            GallaTor.UI.Core.UserMessage.MessageInformation(If(String.IsNullOrEmpty(_Titre), "Impression", _Titre), "Aucun élément à imprimer : l'impression est annulée.")
        End Sub

        ''' <summary>Tells the user that a parameter needed by the report is not set.</summary>
        Public Sub PromptParamNotInitialized(nomParametre As String)
            GallaTor.UI.Core.UserMessage.MessageWarning(If(String.IsNullOrEmpty(_Titre), "Impression", _Titre), $"Le paramètre <{nomParametre}> n'est pas initialisé : l'impression est annulée.")
        End Sub
#End Region

#Region "Formatage"
        Protected Shared Function ToFormat(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        End Function

        Protected Shared Function ToFormatInvariant(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.InvariantCulture, format, args)
        End Function
#End Region

#Region "Dessin"
        Private Function CurrentGraphics() As Graphics
            If _Graphics Is Nothing Then Throw New InvalidOperationException("Aucune page n'est en cours d'impression.")
            Return _Graphics
        End Function

        ''' <summary>
        ''' Draws a text in a rectangle, aligned as the format says (horizontal Alignment, vertical
        ''' LineAlignment); lines are wrapped on words to the rectangle's width. The layout is computed
        ''' here and each line drawn at a point (see DrawTextLine).
        ''' </summary>
        Public Sub DrawString(text As String, font As Font, brush As Brush, layout As RectangleF, format As StringFormat)
            If String.IsNullOrEmpty(text) Then Return
            Dim g As Graphics = CurrentGraphics()
            Dim lines As List(Of String) = WrapText(g, text, font, layout.Width)
            Dim lineHeight As Single = font.GetHeight(g)
            ' As GDI+ clips the text to its layout rectangle, only the lines that fit in its height are
            ' kept (always the first one).
            If layout.Height > 0 AndAlso lineHeight > 0 Then
                Dim maxLines As Integer = Math.Max(1, CInt(Math.Floor((layout.Height + 1) / lineHeight)))
                If lines.Count > maxLines Then lines.RemoveRange(maxLines, lines.Count - maxLines)
            End If
            Dim total As Single = lines.Count * lineHeight
            Dim hAlign As StringAlignment = If(format Is Nothing, StringAlignment.Near, format.Alignment)
            Dim vAlign As StringAlignment = If(format Is Nothing, StringAlignment.Near, format.LineAlignment)
            Dim y As Single
            Select Case vAlign
                Case StringAlignment.Center : y = layout.Y + (layout.Height - total) / 2
                Case StringAlignment.Far : y = layout.Bottom - total
                Case Else : y = layout.Y
            End Select
            For Each line In lines
                Dim w As Single = If(line.Length = 0, 0, g.MeasureString(line, font).Width)
                Dim x As Single
                Select Case hAlign
                    Case StringAlignment.Center : x = layout.X + (layout.Width - w) / 2
                    Case StringAlignment.Far : x = layout.Right - w
                    Case Else : x = layout.X
                End Select
                If line.Length > 0 Then DrawTextLine(g, line, font, brush, x, y)
                y += lineHeight
            Next
        End Sub

        Public Sub DrawString(text As String, font As Font, brush As Brush, x As Single, y As Single)
            If String.IsNullOrEmpty(text) Then Return
            Dim g As Graphics = CurrentGraphics()
            Dim lineHeight As Single = font.GetHeight(g)
            For Each line In text.Replace(vbCr, String.Empty).Split(ChrW(10))
                If line.Length > 0 Then DrawTextLine(g, line, font, brush, x, y)
                y += lineHeight
            Next
        End Sub

        ''' <summary>
        ''' Splits a text into lines (its own line breaks, then words wrapped to the width given).
        ''' </summary>
        Protected Shared Function WrapText(g As Graphics, text As String, font As Font, width As Single) As List(Of String)
            Dim result As New List(Of String)
            For Each paragraph In text.Replace(vbCr, String.Empty).Split(ChrW(10))
                If paragraph.Length = 0 OrElse width <= 0 OrElse g.MeasureString(paragraph, font).Width <= width Then
                    result.Add(paragraph)
                    Continue For
                End If
                Dim line As String = String.Empty
                For Each word In paragraph.Split(" "c)
                    Dim candidate As String = If(line.Length = 0, word, line & " " & word)
                    If line.Length > 0 AndAlso g.MeasureString(candidate, font).Width > width Then
                        result.Add(line)
                        line = word
                    Else
                        line = candidate
                    End If
                Next
                result.Add(line)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Scale applied around the text drawing calls. Printing on Unix goes through libgdiplus, whose
        ''' PostScript surface renders text in points (1/72 inch) while the page unit of a printer is the
        ''' hundredth of an inch: text would come out 100/72 too large and too far from the origin, and a
        ''' layout rectangle clips it away. The text is therefore drawn line by line at a point, under a
        ''' 72/100 scale that brings it back to the page unit. On Windows (GDI+) no correction is needed.
        ''' </summary>
        Private Shared ReadOnly TextScale As Single = If(OperatingSystem.IsWindows(), 1.0F, 0.72F)

        Private Shared Sub DrawTextLine(g As Graphics, line As String, font As Font, brush As Brush, x As Single, y As Single)
            If TextScale = 1.0F OrElse g.PageUnit <> GraphicsUnit.Display Then
                g.DrawString(line, font, brush, x, y)
                Return
            End If
            Dim state As GraphicsState = g.Save()
            Try
                g.ScaleTransform(TextScale, TextScale)
                g.DrawString(line, font, brush, x, y)
            Finally
                g.Restore(state)
            End Try
        End Sub

        Public Sub DrawLine(pen As Pen, x1 As Single, y1 As Single, x2 As Single, y2 As Single)
            CurrentGraphics().DrawLine(pen, x1, y1, x2, y2)
        End Sub

        Public Sub DrawRectangle(pen As Pen, x As Single, y As Single, width As Single, height As Single)
            CurrentGraphics().DrawRectangle(pen, x, y, width, height)
        End Sub

        Public Sub DrawRectangle(pen As Pen, rect As RectangleF)
            CurrentGraphics().DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height)
        End Sub

        Public Sub FillRectangle(brush As Brush, x As Single, y As Single, width As Single, height As Single)
            CurrentGraphics().FillRectangle(brush, x, y, width, height)
        End Sub

        Public Sub FillRectangle(brush As Brush, rect As RectangleF)
            CurrentGraphics().FillRectangle(brush, rect)
        End Sub

        ''' <summary>Draws a rectangle with rounded corners of the given radius.</summary>
        Public Sub DrawCurvedRectangle(pen As Pen, rect As RectangleF, radius As Integer)
            Dim r As Single = Math.Max(0, Math.Min(radius, CInt(Math.Min(rect.Width, rect.Height) / 2)))
            If r <= 0 Then
                DrawRectangle(pen, rect)
                Return
            End If
            Dim d As Single = r * 2
            Using path As New GraphicsPath()
                path.AddArc(rect.X, rect.Y, d, d, 180, 90)
                path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
                path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
                path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
                path.CloseFigure()
                CurrentGraphics().DrawPath(pen, path)
            End Using
        End Sub

        Public Sub DrawImage(image As Image, x As Single, y As Single, width As Single, height As Single)
            If image Is Nothing Then Return
            CurrentGraphics().DrawImage(image, x, y, width, height)
        End Sub

        ''' <summary>
        ''' Draws the grid of a table of nbLignes rows of height hLigne and nbColonnes columns of width
        ''' largeurColonne from pointStart, and returns the Y of its bottom edge.
        ''' </summary>
        Public Function PrintTableau(pointStart As PointF, nbLignes As Integer, nbColonnes As Integer, hLigne As Single, largeurColonne As Single) As Single
            Dim width As Single = nbColonnes * largeurColonne
            Dim height As Single = nbLignes * hLigne
            For i As Integer = 0 To nbLignes
                DrawLine(Pens.Black, pointStart.X, pointStart.Y + i * hLigne, pointStart.X + width, pointStart.Y + i * hLigne)
            Next
            For j As Integer = 0 To nbColonnes
                DrawLine(Pens.Black, pointStart.X + j * largeurColonne, pointStart.Y, pointStart.X + j * largeurColonne, pointStart.Y + height)
            Next
            Return pointStart.Y + height
        End Function

        ''' <summary>
        ''' Rectangle of the cell (ligne, colonne) of a table drawn by PrintTableau, less the cell margins.
        ''' </summary>
        Public Shared Function GetCaseTableau(pointStart As PointF, ligne As Integer, colonne As Integer, hLigne As Single, largeurColonne As Single, margesCases As Margins) As RectangleF
            Dim mL, mR, mT, mB As Single
            If margesCases IsNot Nothing Then
                mL = margesCases.Left : mR = margesCases.Right : mT = margesCases.Top : mB = margesCases.Bottom
            End If
            Return New RectangleF(pointStart.X + colonne * largeurColonne + mL,
                                  pointStart.Y + ligne * hLigne + mT,
                                  Math.Max(0, largeurColonne - mL - mR),
                                  Math.Max(0, hLigne - mT - mB))
        End Function

        ''' <summary>
        ''' Prints the footer in the HauteurPiedPage band at the bottom of the margin bounds: the report
        ''' title and print date on the left, the page number on the right.
        ''' </summary>
        Public Sub PrintBasDePage(e As EtatPrintPageEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            PrintBasDePageCore(e, _Titre, _CurrentPageNumber, _NombrePages)
        End Sub

        Protected Sub PrintBasDePageCore(e As EtatPrintPageEventArgs, libelle As String, numeroPage As Integer, nombrePages As Integer)
            Dim w As Single = e.MarginBounds.Width
            Dim h As Single = Math.Max(_HauteurPiedPage, 12.0F)
            Dim top As Single = e.MarginBounds.Height - h
            Using f As New Font("Arial", TaillePolice, FontStyle.Italic, GraphicsUnit.Point)
                DrawLine(Pens.Black, 0, top, w, top)
                Dim gauche As String = $"{libelle} - imprimé le {Date.Now.ToString("dd/MM/yyyy HH:mm", CultureInfo.GetCultureInfo("fr-FR"))}"
                DrawString(gauche, f, Brushes.Black, New RectangleF(0, top, w * 0.75F, h), TxtAlignMiddleLeft)
                Dim droite As String = If(nombrePages > 0, $"Page {numeroPage} / {nombrePages}", $"Page {numeroPage}")
                DrawString(droite, f, Brushes.Black, New RectangleF(w * 0.75F, top, w * 0.25F, h), TxtAlignMiddleRight)
            End Using
        End Sub
#End Region

#Region "IDisposable"
        Protected Overridable Sub Dispose(disposing As Boolean)
            If _Disposed Then Return
            If disposing Then
                For Each sf In {_TxtAlignTopLeft, _TxtAlignTopCenter, _TxtAlignTopRight, _TxtAlignMiddleLeft, _TxtAlignMiddleCenter,
                                _TxtAlignMiddleRight, _TxtAlignBottomLeft, _TxtAlignBottomCenter, _TxtAlignBottomRight}
                    sf?.Dispose()
                Next
            End If
            _Disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
