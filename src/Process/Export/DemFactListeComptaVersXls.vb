' Writes a DemandeFacturation's FacturesRegroupementMuse invoices to a new Excel workbook through
' NetOffice and saves it under the given name. CreateFile writes a header row, then one row per
' invoice sorted by CodeOctagri, and frames the filled block with a bordered grid. The Excel
' instance stays hidden and is disposed by the Using block once the workbook is closed.
Imports NetOffice.ExcelApi
Imports GallaTor.Extensions
Imports NetOffice.ExcelApi.Enums
Imports System.Runtime.InteropServices

Namespace Process.Export
Public NotInheritable Class DemFactListeComptaVersXls
    Private ReadOnly _DemFact As Objets.DemandeFacturation
    Private ReadOnly _NomFichier As String

    Public Sub New(nomFichier As String, demFact As Objets.DemandeFacturation)
        _NomFichier = nomFichier
        _DemFact = demFact
    End Sub

    Public Function CreateFile() As Boolean
        Using appExcel As New Application
            Dim classeur As Workbook = Nothing
            Dim feuille As Worksheet = Nothing
            appExcel.Visible = False
            appExcel.DisplayAlerts = False
            Try
                ' A COMException here, or when fetching the first sheet, shows a critical message
                ' and jumps to Fin, skipping all writing while still closing what was opened.
                classeur = appExcel.Workbooks.Add
            Catch ex As COMException
                GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement !",
                                                    "Excel n'a pas pu ouvrir un nouveau classeur.")
                GoTo Fin
            End Try
            Try
                feuille = classeur.Worksheets(1)
            Catch ex As COMException
                GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement !",
                                                    "Aucune feuille de calcul ne peut �tre charg�e.")
                GoTo Fin
            End Try
            ' The sheet name is built from the request's full number label.
            feuille.Name = $"Demande {_DemFact.LibelleNumeroDemandeComplet}"

            ' Row 1 holds the three headers; invoice rows start at row 2.
            Dim r As Integer = 1
            feuille.Cells(r, 1).Value2 = "Nom Tiers"
            feuille.Cells(r, 2).Value2 = "Montant"
            feuille.Cells(r, 3).Value2 = "Objet"

            For Each fact As Objets.Facture In _DemFact.FacturesRegroupementMuse.OrderBy(Function(fact1)
                                                                                             Return fact1.CodeOctagri
                                                                                         End Function)
                r += 1
                feuille.Cells(r, 1).Value2 = fact.Tiers.Denomination
                feuille.Cells(r, 2).Value2 = fact.Net.Ttc.Arrondi(2)
                ' Every row repeats the request-level LibelleObjet.
                feuille.Cells(r, 3).Value2 = _DemFact.LibelleObjet
            Next
            ' r ends on the last written row, so two invoices frame A1:C3, while an empty list
            ' frames only the header.
            Dim rg As Range = feuille.Range(feuille.Cells(1, 1), feuille.Cells(r, 3))
            rg.Borders(XlBordersIndex.xlEdgeLeft).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlEdgeRight).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlEdgeTop).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlInsideHorizontal).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlInsideVertical).LineStyle = XlLineStyle.xlContinuous

            ' Selecting the sheet makes it the active one, which appExcel.Columns.AutoFit acts on.
            feuille.Select()
            appExcel.Columns.AutoFit()
            Try
                ' The file is saved as xlExcel8 (.xls); on a COMException the save is retried with
                ' Excel's default format for that name.
                classeur.SaveAs(Filename:=_NomFichier, FileFormat:=XlFileFormat.xlExcel8)
            Catch ex2 As COMException
                classeur.SaveAs(Filename:=_NomFichier)
            End Try
Fin:
            If feuille IsNot Nothing Then feuille = Nothing
            If classeur IsNot Nothing Then
                ' Passing False closes the workbook without saving again or prompting.
                classeur.Close(False)
                classeur = Nothing
            End If
        End Using
        Return True
    End Function

End Class
End Namespace
