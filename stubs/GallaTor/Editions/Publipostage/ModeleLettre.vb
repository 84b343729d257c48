' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
' Word is a host program that is not rebuilt: this plain stand-in of a Word letter model is a text file
' whose merge fields are written «NomDuChamp» (or {{NomDuChamp}}).
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Letter model of a mail merge: a plain text whose merge fields («Champ» or {{Champ}}, a field
    ''' being a property path such as Tiers.Denomination) are replaced by each element's values.
    ''' </summary>
    Public NotInheritable Class ModeleLettre

        Private Shared ReadOnly FieldPattern As New Regex("«\s*(?<f>[^»]+?)\s*»|\{\{\s*(?<f>[^}]+?)\s*\}\}", RegexOptions.Compiled)

        Private ReadOnly _Code As String
        Private ReadOnly _Texte As String

        Public Sub New(code As String, texte As String)
            _Code = If(code, String.Empty)
            _Texte = If(texte, String.Empty).Replace(vbCrLf, vbLf)
        End Sub

        ''' <summary>Reads a model file (UTF-8, or Latin-1 when the bytes are not valid UTF-8).</summary>
        Public Shared Function Load(code As String, path As String) As ModeleLettre
            Return New ModeleLettre(code, DecodeText(IO.File.ReadAllBytes(path)))
        End Function

        ''' <summary>Text of a model's bytes: UTF-8 (with or without BOM), else Latin-1.</summary>
        Public Shared Function DecodeText(bytes As Byte()) As String
            Try
                Dim utf8 As New Text.UTF8Encoding(False, True)
                Dim start As Integer = If(bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF, 3, 0)
                Return utf8.GetString(bytes, start, bytes.Length - start)
            Catch ex As Text.DecoderFallbackException
                Return Text.Encoding.Latin1.GetString(bytes)
            End Try
        End Function

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Texte As String
            Get
                Return _Texte
            End Get
        End Property

        ''' <summary>The distinct merge fields of the model, in order of appearance.</summary>
        Public ReadOnly Property Champs As IList(Of String)
            Get
                Return FieldPattern.Matches(_Texte).Cast(Of Match)().Select(Function(m) m.Groups("f").Value).Distinct(StringComparer.Ordinal).ToList()
            End Get
        End Property

        ''' <summary>Merges the model: each field is replaced by the text the function gives for it.</summary>
        Public Function Fusionner(valeurChamp As Func(Of String, String)) As String
            ArgumentNullException.ThrowIfNull(valeurChamp, NameOf(valeurChamp))
            Return FieldPattern.Replace(_Texte, Function(m) If(valeurChamp(m.Groups("f").Value), String.Empty))
        End Function

        ''' <summary>
        ''' Value of a property path (e.g. "Tiers.Denomination") read on an object; Nothing when a step
        ''' of the path is missing or Nothing.
        ''' </summary>
        Public Shared Function LireValeur(source As Object, chemin As String) As Object
            Dim current As Object = source
            For Each part In chemin.Split("."c)
                If current Is Nothing Then Return Nothing
                Dim name As String = part.Trim()
                Dim t As Type = current.GetType()
                Dim p = t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).
                          Where(Function(pi) String.Equals(pi.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso pi.GetIndexParameters().Length = 0).
                          OrderByDescending(Function(pi) Depth(pi.DeclaringType)).FirstOrDefault()
                If p IsNot Nothing Then
                    current = p.GetValue(current)
                    Continue For
                End If
                Dim f = t.GetField(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                If f IsNot Nothing Then
                    current = f.GetValue(current)
                    Continue For
                End If
                Dim m = t.GetMethod(name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase, Nothing, Type.EmptyTypes, Nothing)
                If m IsNot Nothing AndAlso m.ReturnType IsNot GetType(Void) Then
                    current = m.Invoke(current, Nothing)
                    Continue For
                End If
                Return Nothing
            Next
            Return current
        End Function

        ''' <summary>Text of a merged value, French formats (dates dd/MM/yyyy, amounts with 2 decimals).</summary>
        Public Shared Function FormaterValeur(value As Object) As String
            Dim fr = CultureInfo.GetCultureInfo("fr-FR")
            If value Is Nothing OrElse value Is DBNull.Value Then Return String.Empty
            Select Case True
                Case TypeOf value Is Date
                    Dim d = CDate(value)
                    If d = Date.MinValue Then Return String.Empty
                    Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("dd/MM/yyyy", fr), d.ToString("dd/MM/yyyy HH:mm", fr))
                Case TypeOf value Is DateOnly
                    Return DirectCast(value, DateOnly).ToString("dd/MM/yyyy", fr)
                Case TypeOf value Is Decimal, TypeOf value Is Double, TypeOf value Is Single
                    Return Convert.ToDecimal(value).ToString("N2", fr)
                Case TypeOf value Is Boolean
                    Return If(CBool(value), "Oui", "Non")
                Case TypeOf value Is IFormattable
                    Return DirectCast(value, IFormattable).ToString(Nothing, fr)
                Case Else
                    Return value.ToString()
            End Select
        End Function

        Private Shared Function Depth(t As Type) As Integer
            Dim d As Integer = 0
            While t IsNot Nothing
                d += 1
                t = t.BaseType
            End While
            Return d
        End Function
    End Class

    ''' <summary>
    ''' Prints merged letters (plain text) on the printer path of the reports: each letter starts on a
    ''' new page, its lines are wrapped to the page width and continue on further pages when needed.
    ''' </summary>
    Public NotInheritable Class LettresPubliposteesEtat
        Inherits BaseEtat

        Private ReadOnly _Lettres As List(Of String)
        Private _LettreIndex As Integer
        Private _Lignes As Queue(Of String)

        Public Sub New(titre As String, lettres As IEnumerable(Of String), imprimante As String, nbCopies As Integer)
            MyBase.New(titre, False, 20.0F, New Drawing.Printing.Margins(80, 80, 80, 60), imprimante, nbCopies)
            _Lettres = If(lettres, Enumerable.Empty(Of String)()).ToList()
        End Sub

        Public Property TailleTexte As Single = 11.0F

        Public ReadOnly Property NombreLettres As Integer
            Get
                Return _Lettres.Count
            End Get
        End Property

        Protected Overrides Function CheckDataIsValid() As Boolean
            If _Lettres.Count = 0 Then
                PromptInfoNoElement()
                Return False
            End If
            Return True
        End Function

        Protected Overrides Sub OnDocumentBeginPrint(e As Drawing.Printing.PrintEventArgs)
            _LettreIndex = 0
            _Lignes = Nothing
        End Sub

        Protected Overrides Sub OnDocumentPrintPage(e As EtatPrintPageEventArgs)
            Dim g As Graphics = e.Graphics
            Dim w As Single = e.MarginBounds.Width
            Dim hMax As Single = e.MarginBounds.Height - HauteurPiedPage - 5
            Using f As New Font("Arial", TailleTexte, FontStyle.Regular, GraphicsUnit.Point)
                Dim lh As Single = f.GetHeight(g)
                If _Lignes Is Nothing Then _Lignes = New Queue(Of String)(WrapLines(g, f, _Lettres(_LettreIndex), w))
                Dim y As Single = 0
                While _Lignes.Count > 0 AndAlso (y + lh <= hMax OrElse y = 0)
                    DrawString(_Lignes.Dequeue(), f, Brushes.Black, New RectangleF(0, y, w, lh), TxtAlignTopLeft)
                    y += lh
                End While
            End Using
            PrintBasDePageLettre(e)
            If _Lignes.Count = 0 Then
                _LettreIndex += 1
                _Lignes = Nothing
            End If
            e.HasMorePages = _LettreIndex < _Lettres.Count
        End Sub

        Private Sub PrintBasDePageLettre(e As EtatPrintPageEventArgs)
            Dim top As Single = e.MarginBounds.Height - HauteurPiedPage
            Using f As New Font("Arial", 7, FontStyle.Italic, GraphicsUnit.Point)
                DrawString($"{Titre} - lettre {_LettreIndex + 1} / {_Lettres.Count}", f, Brushes.Gray, New RectangleF(0, top, e.MarginBounds.Width, HauteurPiedPage), TxtAlignMiddleRight)
            End Using
        End Sub

        Private Shared Function WrapLines(g As Graphics, f As Font, texte As String, width As Single) As List(Of String)
            Dim result As New List(Of String)
            For Each paragraph In texte.Replace(vbCr, String.Empty).Split(ChrW(10))
                If paragraph.Length = 0 Then
                    result.Add(String.Empty)
                    Continue For
                End If
                Dim line As String = String.Empty
                For Each word In paragraph.Split(" "c)
                    Dim candidate As String = If(line.Length = 0, word, line & " " & word)
                    If line.Length > 0 AndAlso g.MeasureString(candidate, f).Width > width Then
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
    End Class

End Namespace
