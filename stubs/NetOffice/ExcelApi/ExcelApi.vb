' Stand-in for NetOffice.ExcelApi (Excel driven through COM; Excel is a host program and NetOffice is not served by NuGet):
' only the members Lordaren.Facturation calls. It keeps in memory the cells, borders and column widths the code sets and
' Workbook.SaveAs writes them to the file as SpreadsheetML 2003 XML (readable by Excel and LibreOffice, and as plain XML);
' the formats xlCSV and xlTextWindows write ";"- and tab-separated text instead. Errors Excel reports through COM
' (invalid sheet name, unknown sheet, unwritable file) are raised as COMException, as the callers expect.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports NetOffice.ExcelApi.Enums

Namespace NetOffice.ExcelApi

    ''' <summary>
    ''' Excel itself. Holds the open workbooks; the active sheet is the last one selected (or the first sheet of the
    ''' last workbook added).
    ''' </summary>
    Public Class Application
        Implements IDisposable

        Private ReadOnly _Workbooks As Workbooks
        Private _Disposed As Boolean

        Public Sub New()
            _Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>Whether Excel's window shows (no window here: the value is only kept).</summary>
        Public Property Visible As Boolean = True

        ''' <summary>When False, SaveAs overwrites an existing file without asking; when True, an existing file makes SaveAs fail (nobody can answer the prompt).</summary>
        Public Property DisplayAlerts As Boolean = True

        Public ReadOnly Property Workbooks As Workbooks
            Get
                CheckNotDisposed()
                Return _Workbooks
            End Get
        End Property

        ''' <summary>The active sheet, or Nothing when no workbook is open.</summary>
        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                CheckNotDisposed()
                Return _ActiveSheetCore
            End Get
        End Property

        Friend _ActiveSheetCore As Worksheet

        ''' <summary>All the columns of the active sheet.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Dim sh As Worksheet = ActiveSheet
                If sh Is Nothing Then Throw New COMException("Aucune feuille active.")
                Return sh.Columns
            End Get
        End Property

        ''' <summary>Closes every workbook without saving and ends the application.</summary>
        Public Sub Quit()
            If _Disposed Then Return
            ' Open workbooks are closed here without saving and without any prompt, whereas Excel
            ' asks about unsaved changes while DisplayAlerts is True.
            For Each wb As Workbook In _Workbooks.ToList()
                wb.Close(False)
            Next
            _ActiveSheetCore = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Disposed Then Return
            Quit()
            _Disposed = True
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub CheckNotDisposed()
            If _Disposed Then Throw New COMException("L'application Excel a été fermée.")
        End Sub

    End Class

    ''' <summary>The open workbooks of an application.</summary>
    Public Class Workbooks
        Implements IEnumerable(Of Workbook)

        Private ReadOnly _Application As Application
        Private ReadOnly _Items As New List(Of Workbook)

        Friend Sub New(app As Application)
            _Application = app
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _Application
            End Get
        End Property

        ''' <summary>Adds a new workbook with one empty sheet, which becomes the active sheet.</summary>
        Public Function Add() As Workbook
            ' The number in the default name is the count of open workbooks plus one, so a name
            ' such as Classeur2 can come back after a close, whereas Excel keeps counting up for
            ' the whole session.
            Dim wb As New Workbook(Me, _Items.Count + 1)
            _Items.Add(wb)
            _Application._ActiveSheetCore = wb.Worksheets.Item(1)
            Return wb
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        ''' <summary>Workbook by 1-based position.</summary>
        Default Public ReadOnly Property Item(index As Integer) As Workbook
            Get
                If index < 1 OrElse index > _Items.Count Then Throw New COMException("Index de classeur hors limites : " & index.ToString(CultureInfo.InvariantCulture))
                Return _Items(index - 1)
            End Get
        End Property

        Friend Sub Remove(wb As Workbook)
            _Items.Remove(wb)
            If _Application._ActiveSheetCore IsNot Nothing AndAlso _Application._ActiveSheetCore.Parent Is wb Then
                _Application._ActiveSheetCore = If(_Items.Count = 0, Nothing, _Items(_Items.Count - 1).Worksheets.Item(1))
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Workbook) Implements IEnumerable(Of Workbook).GetEnumerator
            Return _Items.GetEnumerator()
        End Function

        Private Function GetEnumeratorObj() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Items.GetEnumerator()
        End Function

    End Class

    ''' <summary>A workbook: its sheets, and the file it was saved to.</summary>
    Public Class Workbook

        Private ReadOnly _Owner As Workbooks
        Private ReadOnly _Worksheets As Sheets
        Private _FullName As String
        Private _Closed As Boolean

        Friend Sub New(owner As Workbooks, number As Integer)
            _Owner = owner
            _Worksheets = New Sheets(Me)
            _Worksheets.AddSheet("Feuil1")
            _FullName = "Classeur" & number.ToString(CultureInfo.InvariantCulture)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return _Owner.Application
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                CheckOpen()
                Return _Worksheets
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        ''' <summary>Full path of the file last saved, or the workbook's default name before any save.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return _FullName
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return Not _Worksheets.IsDirty
            End Get
        End Property

        ''' <summary>
        ''' Writes the workbook to <paramref name="Filename"/>. xlCSV writes the first sheet as ";"-separated text,
        ''' xlTextWindows as tab-separated text; any other format (xlExcel8, the default...) writes SpreadsheetML 2003 XML.
        ''' </summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing)
            CheckOpen()
            Dim path As String = If(Filename Is Nothing OrElse Filename Is DBNull.Value, _FullName, Convert.ToString(Filename, CultureInfo.InvariantCulture))
            If String.IsNullOrWhiteSpace(path) Then Throw New COMException("Nom de fichier non valide.")
            Dim fullPath As String
            Try
                fullPath = IO.Path.GetFullPath(path)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is PathTooLongException
                Throw New COMException("Nom de fichier non valide : " & path, ex)
            End Try
            If File.Exists(fullPath) AndAlso Application.DisplayAlerts Then
                ' Excel would ask whether to replace the file; nobody can answer here, so the save is refused.
                Throw New COMException("Le fichier '" & fullPath & "' existe déjà.")
            End If
            Dim fmt As XlFileFormat = XlFileFormat.xlWorkbookDefault
            If FileFormat IsNot Nothing AndAlso FileFormat IsNot DBNull.Value Then fmt = CType(Convert.ToInt32(FileFormat, CultureInfo.InvariantCulture), XlFileFormat)
            Try
                Select Case fmt
                    Case XlFileFormat.xlCSV
                        ' Only the first sheet is written, as ";"-separated UTF-8 with booleans as
                        ' 1 and 0 and dates in ISO form, whereas Excel saves the active sheet,
                        ' uses commas unless Local is set, and writes values as they are
                        ' displayed.
                        File.WriteAllText(fullPath, _Worksheets.Item(1).ToDelimitedText(";"c), Encoding.UTF8)
                    Case XlFileFormat.xlTextWindows
                        File.WriteAllText(fullPath, _Worksheets.Item(1).ToDelimitedText(ControlChars.Tab), Encoding.UTF8)
                    Case Else
                        ' Formats such as xlOpenXMLWorkbook and xlExcel8 also produce
                        ' SpreadsheetML 2003 XML here, whatever the file extension, whereas Excel
                        ' writes a real .xlsx or .xls file.
                        WriteSpreadsheetMl(fullPath)
                End Select
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Throw New COMException("Impossible d'enregistrer le classeur dans '" & fullPath & "' : " & ex.Message, ex)
            End Try
            _FullName = fullPath
            _Worksheets.IsDirty = False
        End Sub

        ''' <summary>Saves to the file it was last saved to.</summary>
        Public Sub Save()
            Dim display As Boolean = Application.DisplayAlerts
            Application.DisplayAlerts = False
            Try
                ' For a workbook that was never saved, _FullName is only "ClasseurN", so this
                ' writes a file with no extension in the current directory, whereas Excel saves it
                ' in its default file location.
                SaveAs(_FullName)
            Finally
                Application.DisplayAlerts = display
            End Try
        End Sub

        ''' <summary>Closes the workbook; with SaveChanges True, unsaved changes are saved first.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            If _Closed Then Return
            ' When SaveChanges is omitted, unsaved changes are simply dropped, whereas Excel
            ' prompts the user while DisplayAlerts is True.
            If SaveChanges IsNot Nothing AndAlso SaveChanges IsNot DBNull.Value AndAlso Convert.ToBoolean(SaveChanges, CultureInfo.InvariantCulture) AndAlso _Worksheets.IsDirty Then
                Save()
            End If
            _Closed = True
            _Owner.Remove(Me)
        End Sub

        Private Sub CheckOpen()
            If _Closed Then Throw New COMException("Le classeur est fermé.")
        End Sub

        Private Sub WriteSpreadsheetMl(fullPath As String)
            Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim settings As New XmlWriterSettings With {.Indent = True, .Encoding = New UTF8Encoding(False)}
            ' One style per distinct combination of borders.
            Dim styles As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each sh As Worksheet In _Worksheets
                For Each c As CellData In sh.CellValues.Values
                    Dim key As String = c.BorderKey
                    If key.Length > 0 AndAlso Not styles.ContainsKey(key) Then styles.Add(key, "b" & (styles.Count + 1).ToString(CultureInfo.InvariantCulture))
                Next
            Next
            Using w As XmlWriter = XmlWriter.Create(fullPath, settings)
                w.WriteStartDocument()
                w.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
                w.WriteStartElement("Workbook", ss)
                w.WriteAttributeString("xmlns", "ss", Nothing, ss)
                w.WriteStartElement("Styles", ss)
                For Each kv As KeyValuePair(Of String, String) In styles
                    w.WriteStartElement("Style", ss)
                    w.WriteAttributeString("ss", "ID", ss, kv.Value)
                    w.WriteStartElement("Borders", ss)
                    For Each part As String In kv.Key.Split(","c)
                        w.WriteStartElement("Border", ss)
                        w.WriteAttributeString("ss", "Position", ss, part)
                        ' Each drawn edge is written as a thin continuous line, so the chosen
                        ' XlLineStyle (dash, double...) and any Border.Weight are lost in the
                        ' file, unlike in Excel.
                        w.WriteAttributeString("ss", "LineStyle", ss, "Continuous")
                        w.WriteAttributeString("ss", "Weight", ss, "1")
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                For Each sh As Worksheet In _Worksheets
                    w.WriteStartElement("Worksheet", ss)
                    w.WriteAttributeString("ss", "Name", ss, sh.Name)
                    w.WriteStartElement("Table", ss)
                    Dim maxCol As Integer = sh.UsedColumns
                    For col As Integer = 1 To maxCol
                        w.WriteStartElement("Column", ss)
                        w.WriteAttributeString("ss", "Index", ss, col.ToString(CultureInfo.InvariantCulture))
                        Dim width As Double
                        If sh.ColumnWidths.TryGetValue(col, width) Then
                            w.WriteAttributeString("ss", "AutoFitWidth", ss, "0")
                            w.WriteAttributeString("ss", "Width", ss, width.ToString("0.##", CultureInfo.InvariantCulture))
                        End If
                        w.WriteEndElement()
                    Next
                    For Each rowGroup In sh.CellValues.GroupBy(Function(kv) kv.Key.Row).OrderBy(Function(g) g.Key)
                        w.WriteStartElement("Row", ss)
                        w.WriteAttributeString("ss", "Index", ss, rowGroup.Key.ToString(CultureInfo.InvariantCulture))
                        For Each kv In rowGroup.OrderBy(Function(x) x.Key.Col)
                            w.WriteStartElement("Cell", ss)
                            w.WriteAttributeString("ss", "Index", ss, kv.Key.Col.ToString(CultureInfo.InvariantCulture))
                            Dim bkey As String = kv.Value.BorderKey
                            If bkey.Length > 0 Then w.WriteAttributeString("ss", "StyleID", ss, styles(bkey))
                            If kv.Value.Value IsNot Nothing Then
                                w.WriteStartElement("Data", ss)
                                w.WriteAttributeString("ss", "Type", ss, CellData.XmlType(kv.Value.Value))
                                w.WriteString(CellData.XmlText(kv.Value.Value))
                                w.WriteEndElement()
                            End If
                            w.WriteEndElement()
                        Next
                        w.WriteEndElement()
                    Next
                    w.WriteEndElement()
                    w.WriteEndElement()
                Next
                w.WriteEndElement()
                w.WriteEndDocument()
            End Using
        End Sub

    End Class

    ''' <summary>The sheets of a workbook. Item takes a 1-based position or a sheet name.</summary>
    Public Class Sheets
        Implements IEnumerable(Of Worksheet)

        Private ReadOnly _Parent As Workbook
        Private ReadOnly _Items As New List(Of Worksheet)
        Friend IsDirty As Boolean

        Friend Sub New(parent As Workbook)
            _Parent = parent
        End Sub

        Friend Function AddSheet(name As String) As Worksheet
            Dim sh As New Worksheet(_Parent, Me, name)
            _Items.Add(sh)
            Return sh
        End Function

        ''' <summary>Adds a new empty sheet after the last one and returns it.</summary>
        Public Function Add() As Worksheet
            ' The new sheet goes after the last one and does not become active, whereas Excel's
            ' Sheets.Add without Before or After inserts it before the active sheet and activates
            ' it.
            Dim n As Integer = _Items.Count + 1
            While _Items.Any(Function(s) String.Equals(s.Name, "Feuil" & n.ToString(CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase))
                n += 1
            End While
            IsDirty = True
            Return AddSheet("Feuil" & n.ToString(CultureInfo.InvariantCulture))
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        ''' <summary>Sheet by 1-based position or by name (COMException when there is none, as Excel does).</summary>
        Default Public ReadOnly Property Item(index As Object) As Object
            Get
                If TypeOf index Is String Then
                    Dim found As Worksheet = _Items.FirstOrDefault(Function(s) String.Equals(s.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New COMException("La feuille '" & CStr(index) & "' n'existe pas.")
                    Return found
                End If
                Dim i As Integer = Convert.ToInt32(index, CultureInfo.InvariantCulture)
                If i < 1 OrElse i > _Items.Count Then Throw New COMException("Index de feuille hors limites : " & i.ToString(CultureInfo.InvariantCulture))
                Return _Items(i - 1)
            End Get
        End Property

        Friend Function NameInUse(name As String, except As Worksheet) As Boolean
            Return _Items.Any(Function(s) s IsNot except AndAlso String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Worksheet) Implements IEnumerable(Of Worksheet).GetEnumerator
            Return _Items.GetEnumerator()
        End Function

        Private Function GetEnumeratorObj() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Items.GetEnumerator()
        End Function

    End Class

    ''' <summary>Key of a cell: 1-based row and column.</summary>
    Friend Structure CellKey
        Public ReadOnly Row As Integer
        Public ReadOnly Col As Integer
        Public Sub New(row As Integer, col As Integer)
            Me.Row = row
            Me.Col = col
        End Sub
    End Structure

    ''' <summary>What a cell holds: its value and the borders drawn on its edges.</summary>
    Friend NotInheritable Class CellData
        Public Value As Object
        Public ReadOnly Borders As New Dictionary(Of String, Object)(StringComparer.Ordinal)

        ''' <summary>The edges that carry a visible line, in a fixed order ("Left,Top,Right,Bottom"), or "".</summary>
        Public ReadOnly Property BorderKey As String
            Get
                Dim parts As New List(Of String)
                For Each edge As String In {"Left", "Top", "Right", "Bottom"}
                    Dim style As Object = Nothing
                    If Borders.TryGetValue(edge, style) AndAlso style IsNot Nothing AndAlso
                       Convert.ToInt32(style, CultureInfo.InvariantCulture) <> XlLineStyle.xlLineStyleNone Then parts.Add(edge)
                Next
                Return String.Join(",", parts)
            End Get
        End Property

        Public Shared Function XmlType(value As Object) As String
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return "Number"
                Case TypeCode.Boolean
                    Return "Boolean"
                Case TypeCode.DateTime
                    Return "DateTime"
                Case Else
                    If TypeOf value Is DateOnly Then Return "DateTime"
                    Return "String"
            End Select
        End Function

        Public Shared Function XmlText(value As Object) As String
            If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
            If TypeOf value Is DateOnly Then Return DirectCast(value, DateOnly).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "T00:00:00.000"
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Text shown in the cell (current culture), used for column widths and text exports.</summary>
        Public Shared Function DisplayText(value As Object) As String
            If value Is Nothing Then Return String.Empty
            If TypeOf value Is DateOnly Then Return DirectCast(value, DateOnly).ToString("d", CultureInfo.CurrentCulture)
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function
    End Class

    ''' <summary>A sheet: its name, its cells and its column widths.</summary>
    Public Class Worksheet

        Friend Const MaxRows As Integer = 1048576
        Friend Const MaxColumns As Integer = 16384

        Private ReadOnly _Parent As Workbook
        Private ReadOnly _Sheets As Sheets
        Private _Name As String
        Friend ReadOnly CellValues As New Dictionary(Of CellKey, CellData)
        Friend ReadOnly ColumnWidths As New Dictionary(Of Integer, Double)

        Friend Sub New(parent As Workbook, sheets As Sheets, name As String)
            _Parent = parent
            _Sheets = sheets
            _Name = name
        End Sub

        Public ReadOnly Property Parent As Workbook
            Get
                Return _Parent
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return _Parent.Application
            End Get
        End Property

        ''' <summary>Sheet name, within Excel's rules: 1 to 31 characters, none of : \ / ? * [ ], not starting or ending with an apostrophe, unique in the workbook.</summary>
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.Length > 31 OrElse value.IndexOfAny({":"c, "\"c, "/"c, "?"c, "*"c, "["c, "]"c}) >= 0 OrElse
                   value.StartsWith("'", StringComparison.Ordinal) OrElse value.EndsWith("'", StringComparison.Ordinal) Then
                    Throw New COMException("Nom de feuille non valide : '" & value & "'.")
                End If
                If _Sheets.NameInUse(value, Me) Then Throw New COMException("Le nom de feuille '" & value & "' est déjà utilisé.")
                _Name = value
                _Sheets.IsDirty = True
            End Set
        End Property

        ''' <summary>The cell at (row, col), 1-based.</summary>
        Public ReadOnly Property Cells(row As Integer, col As Integer) As Range
            Get
                Return New Range(Me, row, col, row, col)
            End Get
        End Property

        ''' <summary>The rectangle between two cells (Range objects or addresses such as "A1"); one argument gives that cell or address ("A1:C4").</summary>
        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
            Get
                Dim r1 As Range = ToRange(cell1)
                If cell2 Is Nothing Then Return r1
                Dim r2 As Range = ToRange(cell2)
                Return New Range(Me, Math.Min(r1.FirstRow, r2.FirstRow), Math.Min(r1.FirstColumn, r2.FirstColumn),
                                 Math.Max(r1.LastRow, r2.LastRow), Math.Max(r1.LastColumn, r2.LastColumn))
            End Get
        End Property

        ''' <summary>All the columns of the sheet.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxColumns)
            End Get
        End Property

        ''' <summary>Makes this sheet the application's active sheet.</summary>
        Public Sub [Select]()
            Application._ActiveSheetCore = Me
        End Sub

        Public Sub Activate()
            [Select]()
        End Sub

        Friend ReadOnly Property UsedColumns As Integer
            Get
                Dim m As Integer = 0
                For Each k As CellKey In CellValues.Keys
                    m = Math.Max(m, k.Col)
                Next
                For Each c As Integer In ColumnWidths.Keys
                    m = Math.Max(m, c)
                Next
                Return m
            End Get
        End Property

        Friend Function GetCell(row As Integer, col As Integer, create As Boolean) As CellData
            Dim key As New CellKey(row, col)
            Dim c As CellData = Nothing
            If Not CellValues.TryGetValue(key, c) AndAlso create Then
                c = New CellData()
                CellValues.Add(key, c)
            End If
            If create Then _Sheets.IsDirty = True
            Return c
        End Function

        Friend Function ToDelimitedText(separator As Char) As String
            Dim sb As New StringBuilder()
            If CellValues.Count = 0 Then Return String.Empty
            Dim maxRow As Integer = CellValues.Keys.Max(Function(k) k.Row)
            Dim maxCol As Integer = CellValues.Keys.Max(Function(k) k.Col)
            For r As Integer = 1 To maxRow
                For c As Integer = 1 To maxCol
                    If c > 1 Then sb.Append(separator)
                    Dim cell As CellData = GetCell(r, c, False)
                    If cell IsNot Nothing AndAlso cell.Value IsNot Nothing Then
                        Dim text As String = If(TypeOf cell.Value Is String, CStr(cell.Value), CellData.XmlText(cell.Value))
                        If text.IndexOf(separator) >= 0 OrElse text.Contains(""""c) OrElse text.Contains(ControlChars.Lf) Then text = """" & text.Replace("""", """""") & """"
                        sb.Append(text)
                    End If
                Next
                sb.Append(ControlChars.CrLf)
            Next
            Return sb.ToString()
        End Function

        Private Function ToRange(cell As Object) As Range
            If TypeOf cell Is Range Then
                Dim r As Range = DirectCast(cell, Range)
                If r.Worksheet IsNot Me Then Throw New COMException("La plage appartient à une autre feuille.")
                Return r
            End If
            If TypeOf cell Is String Then Return ParseAddress(CStr(cell))
            Throw New COMException("Référence de cellule non valide.")
        End Function

        Private Function ParseAddress(address As String) As Range
            Dim parts As String() = address.Replace("$", String.Empty).Split(":"c)
            If parts.Length < 1 OrElse parts.Length > 2 Then Throw New COMException("Adresse non valide : " & address)
            Dim a As (Row As Integer, Col As Integer) = ParseCell(parts(0), address)
            Dim b As (Row As Integer, Col As Integer) = If(parts.Length = 2, ParseCell(parts(1), address), a)
            Return New Range(Me, Math.Min(a.Row, b.Row), Math.Min(a.Col, b.Col), Math.Max(a.Row, b.Row), Math.Max(a.Col, b.Col))
        End Function

        Private Shared Function ParseCell(text As String, address As String) As (Row As Integer, Col As Integer)
            Dim t As String = text.Trim().ToUpperInvariant()
            Dim i As Integer = 0
            Dim col As Integer = 0
            While i < t.Length AndAlso t(i) >= "A"c AndAlso t(i) <= "Z"c
                col = col * 26 + (AscW(t(i)) - AscW("A"c) + 1)
                i += 1
            End While
            Dim row As Integer
            If col = 0 OrElse i = t.Length OrElse Not Integer.TryParse(t.Substring(i), NumberStyles.None, CultureInfo.InvariantCulture, row) OrElse row < 1 Then
                Throw New COMException("Adresse non valide : " & address)
            End If
            Return (row, col)
        End Function

    End Class

    ''' <summary>A rectangle of cells of one sheet (1-based, bounds included).</summary>
    Public Class Range

        Private ReadOnly _Sheet As Worksheet
        Private ReadOnly _R1, _C1, _R2, _C2 As Integer

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            If r1 < 1 OrElse c1 < 1 OrElse r2 > Worksheet.MaxRows OrElse c2 > Worksheet.MaxColumns OrElse r1 > r2 OrElse c1 > c2 Then
                Throw New COMException("Plage de cellules hors limites.")
            End If
            _Sheet = sheet
            _R1 = r1 : _C1 = c1 : _R2 = r2 : _C2 = c2
        End Sub

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return _Sheet
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return _R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _C1
            End Get
        End Property

        Friend ReadOnly Property FirstRow As Integer
            Get
                Return _R1
            End Get
        End Property
        Friend ReadOnly Property FirstColumn As Integer
            Get
                Return _C1
            End Get
        End Property
        Friend ReadOnly Property LastRow As Integer
            Get
                Return _R2
            End Get
        End Property
        Friend ReadOnly Property LastColumn As Integer
            Get
                Return _C2
            End Get
        End Property

        ''' <summary>Cell relative to the top-left corner of the range (1-based).</summary>
        Public ReadOnly Property Cells(row As Integer, col As Integer) As Range
            Get
                Return New Range(_Sheet, _R1 + row - 1, _C1 + col - 1, _R1 + row - 1, _C1 + col - 1)
            End Get
        End Property

        ''' <summary>The entire columns crossed by the range.</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(_Sheet, 1, _C1, Worksheet.MaxRows, _C2)
            End Get
        End Property

        ''' <summary>
        ''' The value of a single cell (Nothing when empty); for several cells, a 1-based Object(rows, cols) array.
        ''' Setting a single value fills every cell of the range; setting a 2-D array fills the cells it covers.
        ''' </summary>
        Public Property Value2 As Object
            Get
                If _R1 = _R2 AndAlso _C1 = _C2 Then
                    Dim c As CellData = _Sheet.GetCell(_R1, _C1, False)
                    Return If(c Is Nothing, Nothing, c.Value)
                End If
                Dim rows As Integer = _R2 - _R1 + 1
                Dim cols As Integer = _C2 - _C1 + 1
                Dim arr As Array = Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1})
                For Each kv In _Sheet.CellValues
                    If kv.Key.Row >= _R1 AndAlso kv.Key.Row <= _R2 AndAlso kv.Key.Col >= _C1 AndAlso kv.Key.Col <= _C2 Then
                        arr.SetValue(kv.Value.Value, kv.Key.Row - _R1 + 1, kv.Key.Col - _C1 + 1)
                    End If
                Next
                Return arr
            End Get
            Set(value As Object)
                Dim arr As Array = TryCast(value, Array)
                If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                    Dim lr As Integer = arr.GetLowerBound(0)
                    Dim lc As Integer = arr.GetLowerBound(1)
                    ' Only the cells covered by both the array and the range are written, whereas
                    ' Excel fills the range cells beyond the array with #N/A.
                    For r As Integer = 0 To Math.Min(arr.GetLength(0), _R2 - _R1 + 1) - 1
                        For c As Integer = 0 To Math.Min(arr.GetLength(1), _C2 - _C1 + 1) - 1
                            SetCellValue(_R1 + r, _C1 + c, arr.GetValue(lr + r, lc + c))
                        Next
                    Next
                    Return
                End If
                ' Assigning one value to more than a million cells raises COMException here,
                ' whereas Excel fills the whole range.
                If CLng(_R2 - _R1 + 1) * CLng(_C2 - _C1 + 1) > 1000000L Then Throw New COMException("Plage trop grande pour une affectation de valeur.")
                For r As Integer = _R1 To _R2
                    For c As Integer = _C1 To _C2
                        SetCellValue(r, c, value)
                    Next
                Next
            End Set
        End Property

        Public Property Value As Object
            Get
                ' Value and Value2 give the same stored object here, whereas in Excel Value2
                ' returns dates as serial numbers and currency as Double.
                Return Value2
            End Get
            Set(v As Object)
                Value2 = v
            End Set
        End Property

        ''' <summary>The text the cell shows.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim c As CellData = _Sheet.GetCell(_R1, _C1, False)
                Return If(c Is Nothing, String.Empty, CellData.DisplayText(c.Value))
            End Get
        End Property

        ''' <summary>Borders of the range; index it with an XlBordersIndex.</summary>
        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        ''' <summary>Fits the width of the range's columns to the longest text they hold (columns with no text keep their width).</summary>
        Public Function AutoFit() As Object
            Dim longest As New Dictionary(Of Integer, Integer)
            For Each kv In _Sheet.CellValues
                If kv.Key.Col < _C1 OrElse kv.Key.Col > _C2 OrElse kv.Key.Row < _R1 OrElse kv.Key.Row > _R2 Then Continue For
                Dim len As Integer = CellData.DisplayText(kv.Value.Value).Length
                Dim cur As Integer
                If Not longest.TryGetValue(kv.Key.Col, cur) OrElse len > cur Then longest(kv.Key.Col) = len
            Next
            For Each kv In longest
                ' About 5.25 points per character of the default font, plus the cell margins.
                _Sheet.ColumnWidths(kv.Key) = Math.Round(kv.Value * 5.25 + 7.5, 2)
            Next
            Return True
        End Function

        Private Sub SetCellValue(row As Integer, col As Integer, value As Object)
            If value Is DBNull.Value Then value = Nothing
            If value IsNot Nothing AndAlso TypeOf value Is String AndAlso CStr(value).Length = 0 Then value = Nothing
            ' Values are stored as given, so the string "12" stays text, whereas Excel converts
            ' such strings to numbers or dates when they are assigned.
            Dim c As CellData = _Sheet.GetCell(row, col, value IsNot Nothing)
            If c IsNot Nothing Then c.Value = value
        End Sub

        Friend Sub SetEdge(row As Integer, col As Integer, edge As String, lineStyle As Object)
            _Sheet.GetCell(row, col, True).Borders(edge) = lineStyle
        End Sub

        Friend Function GetEdge(row As Integer, col As Integer, edge As String) As Object
            Dim c As CellData = _Sheet.GetCell(row, col, False)
            Dim style As Object = Nothing
            If c IsNot Nothing AndAlso c.Borders.TryGetValue(edge, style) Then Return style
            Return Nothing
        End Function

    End Class

    ''' <summary>The borders of a range, indexed by XlBordersIndex.</summary>
    Public Class Borders
        Private ReadOnly _Range As Range

        Friend Sub New(rg As Range)
            _Range = rg
        End Sub

        Default Public ReadOnly Property Item(index As XlBordersIndex) As Border
            Get
                Return New Border(_Range, index)
            End Get
        End Property

        ''' <summary>Sets the line style of every edge and inside line of the range.</summary>
        Public Property LineStyle As Object
            Get
                ' Only the top edge of the first cell is read, whereas Excel returns Null when the
                ' edges of the range differ.
                Return Item(XlBordersIndex.xlEdgeTop).LineStyle
            End Get
            Set(value As Object)
                For Each idx As XlBordersIndex In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeRight, XlBordersIndex.xlEdgeBottom,
                                                   XlBordersIndex.xlInsideHorizontal, XlBordersIndex.xlInsideVertical}
                    Item(idx).LineStyle = value
                Next
            End Set
        End Property
    End Class

    ''' <summary>One border of a range: setting LineStyle draws it on the cells concerned.</summary>
    Public Class Border
        Private ReadOnly _Range As Range
        Private ReadOnly _Index As XlBordersIndex

        Friend Sub New(rg As Range, index As XlBordersIndex)
            _Range = rg
            _Index = index
        End Sub

        Public Property Weight As Object

        ''' <summary>Line style (an XlLineStyle value) of this border; Nothing when the border was never drawn.</summary>
        Public Property LineStyle As Object
            Get
                Select Case _Index
                    ' An edge that was never drawn reads as Nothing in this stub, unlike Excel,
                    ' which gives xlLineStyleNone.
                    Case XlBordersIndex.xlEdgeLeft : Return _Range.GetEdge(_Range.FirstRow, _Range.FirstColumn, "Left")
                    Case XlBordersIndex.xlEdgeRight : Return _Range.GetEdge(_Range.FirstRow, _Range.LastColumn, "Right")
                    Case XlBordersIndex.xlEdgeTop : Return _Range.GetEdge(_Range.FirstRow, _Range.FirstColumn, "Top")
                    Case XlBordersIndex.xlEdgeBottom : Return _Range.GetEdge(_Range.LastRow, _Range.FirstColumn, "Bottom")
                    Case XlBordersIndex.xlInsideHorizontal
                        Return If(_Range.LastRow > _Range.FirstRow, _Range.GetEdge(_Range.FirstRow, _Range.FirstColumn, "Bottom"), Nothing)
                    Case XlBordersIndex.xlInsideVertical
                        Return If(_Range.LastColumn > _Range.FirstColumn, _Range.GetEdge(_Range.FirstRow, _Range.FirstColumn, "Right"), Nothing)
                    Case Else
                        Return Nothing
                End Select
            End Get
            Set(value As Object)
                Dim style As Object = If(value Is Nothing, Nothing, CObj(Convert.ToInt32(value, CultureInfo.InvariantCulture)))
                Dim rg As Range = _Range
                If CLng(rg.LastRow - rg.FirstRow + 1) * CLng(rg.LastColumn - rg.FirstColumn + 1) > 1000000L Then Throw New COMException("Plage trop grande pour des bordures.")
                Select Case _Index
                    Case XlBordersIndex.xlEdgeLeft
                        For r As Integer = rg.FirstRow To rg.LastRow : rg.SetEdge(r, rg.FirstColumn, "Left", style) : Next
                    Case XlBordersIndex.xlEdgeRight
                        For r As Integer = rg.FirstRow To rg.LastRow : rg.SetEdge(r, rg.LastColumn, "Right", style) : Next
                    Case XlBordersIndex.xlEdgeTop
                        For c As Integer = rg.FirstColumn To rg.LastColumn : rg.SetEdge(rg.FirstRow, c, "Top", style) : Next
                    Case XlBordersIndex.xlEdgeBottom
                        For c As Integer = rg.FirstColumn To rg.LastColumn : rg.SetEdge(rg.LastRow, c, "Bottom", style) : Next
                    Case XlBordersIndex.xlInsideHorizontal
                        ' The line between two rows is the bottom of the upper cell and the top of the lower one.
                        For r As Integer = rg.FirstRow To rg.LastRow - 1
                            For c As Integer = rg.FirstColumn To rg.LastColumn
                                rg.SetEdge(r, c, "Bottom", style)
                                rg.SetEdge(r + 1, c, "Top", style)
                            Next
                        Next
                    Case XlBordersIndex.xlInsideVertical
                        For r As Integer = rg.FirstRow To rg.LastRow
                            For c As Integer = rg.FirstColumn To rg.LastColumn - 1
                                rg.SetEdge(r, c, "Right", style)
                                rg.SetEdge(r, c + 1, "Left", style)
                            Next
                        Next
                    Case Else
                        ' Diagonals are not drawn by this stand-in's file format.
                End Select
            End Set
        End Property
    End Class

End Namespace
