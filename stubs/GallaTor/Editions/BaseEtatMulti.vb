' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
Imports System.Drawing.Printing

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Report printing several documents in one run: OnMultiPrintInitialize is called first; while the
    ''' hooks leave EtatMultiPrintEventArgs.HasMoreElements True, each element is begun
    ''' (OnMultiPrintBeginElement), checked (CheckDataIsValid), printed as one document and ended
    ''' (OnMultiPrintEndElement); OnMultiPrintTerminate closes the run. When the initialisation already
    ''' clears HasMoreElements, the report prints a single document, as a plain <see cref="BaseEtat"/>.
    ''' </summary>
    Public MustInherit Class BaseEtatMulti
        Inherits BaseEtat

        Protected Sub New(sNomDocument As String, bInitialeOrientationPaysage As Boolean, hBasPage As Single, oMarges As Margins, sImprimante As String, iNombreCopies As Integer)
            MyBase.New(sNomDocument, bInitialeOrientationPaysage, hBasPage, oMarges, sImprimante, iNombreCopies)
        End Sub

        ''' <summary>Number of documents printed by the last run.</summary>
        Public ReadOnly Property NombreDocumentsImprimes As Integer

        Protected Overridable Sub OnMultiPrintInitialize(e As EtatMultiPrintEventArgs)
        End Sub

        Protected Overridable Sub OnMultiPrintBeginElement(e As EtatMultiPrintEventArgs)
        End Sub

        Protected Overridable Sub OnMultiPrintEndElement(e As EtatMultiPrintEventArgs)
        End Sub

        Protected Overridable Sub OnMultiPrintTerminate(e As EtatMultiPrintEventArgs)
        End Sub

        Public Overrides Function Print() As Boolean
            Return RunMulti(Nothing)
        End Function

        ''' <summary>All the documents of the run go into one PDF file.</summary>
        Public Overrides Function ImprimerPdf(fileName As String) As Boolean
            If String.IsNullOrWhiteSpace(fileName) Then Throw New ArgumentNullException(NameOf(fileName))
            Return RunMulti(fileName)
        End Function

        Private Function RunMulti(pdfFile As String) As Boolean
            _NombreDocumentsImprimes = 0
            ResetNombrePagesImprimees()
            Dim psFiles As New List(Of String)
            Try
                Dim e As New EtatMultiPrintEventArgs()
                OnMultiPrintInitialize(e)
                If Not e.HasMoreElements Then
                    PrintOneDocument(pdfFile, psFiles)
                Else
                    While e.HasMoreElements
                        e.ElementIndex += 1
                        OnMultiPrintBeginElement(e)
                        PrintOneDocument(pdfFile, psFiles)
                        OnMultiPrintEndElement(e)
                    End While
                End If
                OnMultiPrintTerminate(e)
                If pdfFile IsNot Nothing AndAlso psFiles.Count > 0 Then
                    ConvertPostScriptToPdf(psFiles, pdfFile)
                End If
            Finally
                For Each f In psFiles
                    If IO.File.Exists(f) Then IO.File.Delete(f)
                Next
            End Try
            Return _NombreDocumentsImprimes > 0
        End Function

        Private Sub PrintOneDocument(pdfFile As String, psFiles As List(Of String))
            If Not CheckDataIsValid() Then Return
            If pdfFile Is Nothing Then
                RunDocument(Nothing)
            Else
                Dim ps As String = IO.Path.Combine(IO.Path.GetTempPath(), $"etat-{Guid.NewGuid():N}.ps")
                psFiles.Add(ps)
                RunDocument(ps)
            End If
            _NombreDocumentsImprimes += 1
        End Sub

        ''' <summary>
        ''' Footer of a multi-document report: the given label (e.g. the organism of the current
        ''' document) and the given page number over the page count of the current document.
        ''' </summary>
        Public Overloads Sub PrintBasDePage(e As EtatPrintPageEventArgs, libelle As String, numeroPage As Integer)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            PrintBasDePageCore(e, If(String.IsNullOrEmpty(libelle), Titre, libelle), numeroPage, NombrePages)
        End Sub

    End Class

End Namespace
