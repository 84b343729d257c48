' Writes a Bordereau's invoices to a new Excel workbook through NetOffice and saves it under the
' given file name. CreateFile starts a hidden Excel, fills a header row and one row per invoice in
' order of DateValidationBordereau, and draws a grid round the filled block. It then fits the
' columns, saves and closes the workbook, and the Using block disposes the Excel application.
Imports NetOffice.ExcelApi
Imports GallaTor.Extensions
Imports NetOffice.ExcelApi.Enums
Imports System.Runtime.InteropServices

Namespace Process.Export
Public NotInheritable Class BordereauListeComptaVersXls
    Private ReadOnly _Bord As Objets.Bordereau
    Private ReadOnly _NomFichier As String

    Public Sub New(nomFichier As String, bord As Objets.Bordereau)
        _NomFichier = nomFichier
        _Bord = bord
    End Sub

    Public Function CreateFile() As Boolean
        Using appExcel As New Application
            Dim classeur As Workbook = Nothing
            Dim feuille As Worksheet = Nothing
            appExcel.Visible = False
            ' Turning DisplayAlerts off stops Excel from prompting, for instance when SaveAs
            ' targets a file that already exists.
            appExcel.DisplayAlerts = False
            Try
                classeur = appExcel.Workbooks.Add
            Catch ex As COMException
                GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement !",
                                                    "Excel n'a pas pu ouvrir un nouveau classeur.")
                ' On failure the user sees a critical message and control jumps to Fin, so nothing
                ' is written but cleanup still runs.
                GoTo Fin
            End Try
            Try
                feuille = classeur.Worksheets(1)
            Catch ex As COMException
                GallaTor.UI.Core.UserMessage.MessageCritical("Erreur de chargement !",
                                                    "Aucune feuille de calcul ne peut �tre charg�e.")
                GoTo Fin
            End Try
            feuille.Name = $"Bordereau {_Bord.LibelleNumeroBordereauComplet}"

            Dim r As Integer = 1
            feuille.Cells(r, 1).Value2 = "Rang"
            feuille.Cells(r, 2).Value2 = "Nom Tiers"
            feuille.Cells(r, 3).Value2 = "Montant"
            feuille.Cells(r, 4).Value2 = "Objet"

            For Each fact As Objets.Facture In _Bord.Factures.OrderBy(Function(fact1)
                                                                          Return fact1.DateValidationBordereau
                                                                      End Function)
                r += 1
                ' Rang is the 1-based position: the first invoice sits on row 2 and gets 1.
                feuille.Cells(r, 1).Value2 = r - 1
                feuille.Cells(r, 2).Value2 = fact.Tiers.DenominationTiers
                feuille.Cells(r, 3).Value2 = fact.MontantTotal.Arrondi(2)
                ' Every row carries the same bordereau-level label.
                feuille.Cells(r, 4).Value2 = _Bord.LibelleTypeCotisation
            Next
            ' r is now the last filled row, so three invoices give A1:D4; with no invoice only the
            ' header row is framed.
            Dim rg As Range = feuille.Range(feuille.Cells(1, 1), feuille.Cells(r, 4))
            rg.Borders(XlBordersIndex.xlEdgeLeft).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlEdgeRight).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlEdgeTop).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlEdgeBottom).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlInsideHorizontal).LineStyle = XlLineStyle.xlContinuous
            rg.Borders(XlBordersIndex.xlInsideVertical).LineStyle = XlLineStyle.xlContinuous

            ' Application.Columns acts on the active sheet, so this sheet is selected first.
            feuille.Select()
            appExcel.Columns.AutoFit()
            Try
                ' xlExcel8 is the Excel 97-2003 .xls format; if Excel refuses it, the save is
                ' retried in its default format.
                classeur.SaveAs(Filename:=_NomFichier, FileFormat:=XlFileFormat.xlExcel8)
            Catch ex2 As COMException
                classeur.SaveAs(Filename:=_NomFichier)
            End Try
Fin:
            If feuille IsNot Nothing Then feuille = Nothing
            If classeur IsNot Nothing Then
                ' Close(False) discards any unsaved changes, since the file has already been
                ' saved.
                classeur.Close(False)
                classeur = Nothing
            End If
        End Using
        Return True
    End Function
End Class
End Namespace
