' Stand-in for the GallaTor framework (GallaTor.Common): only the members Lordaren.Facturation calls.
Imports System.Globalization
Imports System.Numerics
Imports System.Text

Namespace GallaTor.Common

    ''' <summary>Bar codes.</summary>
    Public NotInheritable Class CodeBarre

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The text to print with a Code 128 bar-code font (the common "code128.ttf" mapping: symbol value v is the
        ''' character v + 32 below 95 and v + 100 from 95; Start B = 204, Start C = 205, Stop = 206): start code, data
        ''' (digits by pairs in code set C where it saves room, other characters in code set B), check symbol, stop.
        ''' Characters outside ASCII 32-126 are refused. An empty sequence gives an empty string.
        ''' </summary>
        Public Shared Function ChaineVersCodeBarre128(sequenceCodeBarre As String) As String
            If String.IsNullOrEmpty(sequenceCodeBarre) Then Return String.Empty
            For Each c As Char In sequenceCodeBarre
                If AscW(c) < 32 OrElse AscW(c) > 126 Then
                    Throw New ArgumentException(String.Format(CultureInfo.InvariantCulture, "Caractère non codable en Code 128 : '{0}'.", c), NameOf(sequenceCodeBarre))
                End If
            Next

            Dim values As New List(Of Integer)
            Dim s As String = sequenceCodeBarre
            Dim i As Integer = 0
            Dim tableB As Boolean = True
            Dim started As Boolean = False
            While i < s.Length
                If tableB Then
                    ' Switch to code set C for 4 digits or more (or 2 at the very start / end).
                    Dim mini As Integer = If(Not started OrElse i + 2 >= s.Length, 2, 4)
                    If Not started AndAlso mini = 2 Then mini = If(s.Length = 2, 2, 4)
                    If CountDigits(s, i) >= mini Then
                        values.Add(If(started, 99, 105))
                        tableB = False
                    ElseIf Not started Then
                        values.Add(104)
                    End If
                    started = True
                End If
                If Not tableB Then
                    While i + 1 < s.Length AndAlso CountDigits(s, i) >= 2
                        values.Add(Integer.Parse(s.Substring(i, 2), CultureInfo.InvariantCulture))
                        i += 2
                    End While
                    If i < s.Length Then
                        values.Add(100)
                        tableB = True
                    End If
                Else
                    values.Add(AscW(s(i)) - 32)
                    i += 1
                End If
            End While

            Dim checksum As Integer = values(0)
            For k As Integer = 1 To values.Count - 1
                checksum += k * values(k)
            Next
            values.Add(checksum Mod 103)
            values.Add(106)

            Dim result As New StringBuilder(values.Count)
            For Each v As Integer In values
                result.Append(ChrW(If(v < 95, v + 32, v + 100)))
            Next
            Return result.ToString()
        End Function

        Private Shared Function CountDigits(s As String, start As Integer) As Integer
            Dim n As Integer = 0
            While start + n < s.Length AndAlso Char.IsAsciiDigit(s(start + n))
                n += 1
            End While
            Return n
        End Function

    End Class

    ''' <summary>French bank account numbers: RIB key and IBAN.</summary>
    Public NotInheritable Class FinanceHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Whether the RIB key is right: 97 - ((89 × bank + 15 × branch + 3 × account) mod 97), the letters of the
        ''' account being replaced by digits (A, J = 1; B, K, S = 2; ... I, R, Z = 9).
        ''' </summary>
        Public Shared Function CheckRib(codeBanque As String, codeGuichet As String, numCompte As String, cleRib As String) As Boolean
            Dim cle As Integer
            If String.IsNullOrWhiteSpace(cleRib) OrElse Not Integer.TryParse(cleRib.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, cle) Then Return False
            Dim calc As Integer = CalculerCleRib(codeBanque, codeGuichet, numCompte)
            Return calc >= 0 AndAlso calc = cle
        End Function

        ''' <summary>The RIB key of an account, or -1 when a part is not valid.</summary>
        Public Shared Function CalculerCleRib(codeBanque As String, codeGuichet As String, numCompte As String) As Integer
            Dim banque As String = RibDigits(codeBanque, 5)
            Dim guichet As String = RibDigits(codeGuichet, 5)
            Dim compte As String = RibDigits(numCompte, 11)
            If banque Is Nothing OrElse guichet Is Nothing OrElse compte Is Nothing Then Return -1
            Dim total As BigInteger = 89 * BigInteger.Parse(banque, CultureInfo.InvariantCulture) +
                                      15 * BigInteger.Parse(guichet, CultureInfo.InvariantCulture) +
                                      3 * BigInteger.Parse(compte, CultureInfo.InvariantCulture)
            Return 97 - CInt(BigInteger.Remainder(total, 97))
        End Function

        ''' <summary>
        ''' The French IBAN of a RIB: "FR" + 2 check digits + bank (5) + branch (5) + account (11) + key (2), the check
        ''' digits being 98 - (BBAN + "FR00" with letters as 10 to 35, mod 97). Throws InvalidOperationException
        ''' when the RIB is not valid.
        ''' </summary>
        Public Shared Function ConvertirRibVersIban(codeBanque As String, codeGuichet As String, numCompte As String, cleRib As String) As String
            If Not CheckRib(codeBanque, codeGuichet, numCompte, cleRib) Then
                Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture,
                    "Le RIB {0} {1} {2} {3} n'est pas valide : conversion en IBAN impossible.", codeBanque, codeGuichet, numCompte, cleRib))
            End If
            Dim bban As String = (codeBanque.Trim().PadLeft(5, "0"c) & codeGuichet.Trim().PadLeft(5, "0"c) &
                                  numCompte.Trim().PadLeft(11, "0"c) & cleRib.Trim().PadLeft(2, "0"c)).ToUpperInvariant()
            Dim numeric As New StringBuilder()
            For Each c As Char In bban & "FR00"
                If Char.IsAsciiDigit(c) Then
                    numeric.Append(c)
                Else
                    numeric.Append((AscW(c) - AscW("A"c) + 10).ToString(CultureInfo.InvariantCulture))
                End If
            Next
            Dim modulo As Integer = CInt(BigInteger.Remainder(BigInteger.Parse(numeric.ToString(), CultureInfo.InvariantCulture), 97))
            Return "FR" & (98 - modulo).ToString("00", CultureInfo.InvariantCulture) & bban
        End Function

        ''' <summary>Whether an IBAN is well formed and its check digits right (mod 97 = 1).</summary>
        Public Shared Function CheckIban(iban As String) As Boolean
            If String.IsNullOrWhiteSpace(iban) Then Return False
            Dim s As String = iban.Replace(" ", String.Empty).ToUpperInvariant()
            If s.Length < 5 OrElse s.Length > 34 Then Return False
            Dim rearranged As String = s.Substring(4) & s.Substring(0, 4)
            Dim numeric As New StringBuilder()
            For Each c As Char In rearranged
                If Char.IsAsciiDigit(c) Then
                    numeric.Append(c)
                ElseIf c >= "A"c AndAlso c <= "Z"c Then
                    numeric.Append((AscW(c) - AscW("A"c) + 10).ToString(CultureInfo.InvariantCulture))
                Else
                    Return False
                End If
            Next
            Return BigInteger.Remainder(BigInteger.Parse(numeric.ToString(), CultureInfo.InvariantCulture), 97) = 1
        End Function

        ''' <summary>A RIB part as digits (letters converted), padded to its length; Nothing when not valid.</summary>
        Private Shared Function RibDigits(value As String, length As Integer) As String
            If String.IsNullOrWhiteSpace(value) Then Return Nothing
            Dim v As String = value.Trim().ToUpperInvariant()
            If v.Length > length Then Return Nothing
            Dim sb As New StringBuilder(length)
            For Each c As Char In v.PadLeft(length, "0"c)
                If Char.IsAsciiDigit(c) Then
                    sb.Append(c)
                ElseIf c >= "A"c AndAlso c <= "Z"c Then
                    sb.Append(RibLetter(c))
                Else
                    Return Nothing
                End If
            Next
            Return sb.ToString()
        End Function

        Private Shared Function RibLetter(c As Char) As Char
            ' A-I = 1-9, J-R = 1-9, S-Z = 2-9.
            Dim n As Integer
            If c <= "I"c Then
                n = AscW(c) - AscW("A"c) + 1
            ElseIf c <= "R"c Then
                n = AscW(c) - AscW("J"c) + 1
            Else
                n = AscW(c) - AscW("S"c) + 2
            End If
            Return ChrW(AscW("0"c) + n)
        End Function

    End Class

End Namespace
