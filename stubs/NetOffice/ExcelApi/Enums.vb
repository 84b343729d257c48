' Stand-in for NetOffice.ExcelApi.Enums (Excel automation through COM): only the enums Lordaren.Facturation uses, with Excel's values.
Namespace NetOffice.ExcelApi.Enums

    ''' <summary>Which border of a range (Excel's XlBordersIndex).</summary>
    Public Enum XlBordersIndex As Integer
        xlDiagonalDown = 5
        xlDiagonalUp = 6
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    ''' <summary>Line style of a border (Excel's XlLineStyle).</summary>
    Public Enum XlLineStyle As Integer
        xlContinuous = 1
        xlDashDot = 4
        xlDashDotDot = 5
        xlSlantDashDot = 13
        xlDash = -4115
        xlDot = -4118
        xlDouble = -4119
        xlLineStyleNone = -4142
    End Enum

    ''' <summary>File formats of Workbook.SaveAs (Excel's XlFileFormat).</summary>
    Public Enum XlFileFormat As Integer
        xlCSV = 6
        xlTextWindows = 20
        xlXMLSpreadsheet = 46
        xlOpenXMLWorkbook = 51
        xlWorkbookDefault = 51
        xlExcel8 = 56
    End Enum

End Namespace
