' Stand-in for the GallaTor framework (GallaTor.Extensions): only the members Lordaren.Facturation calls.
' Display forms use the current culture; the *Invariant* forms use the invariant culture (files, SQL, identifiers).
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace GallaTor.Extensions

    ''' <summary>Shared formatting rules of the numeric extensions.</summary>
    Friend Module NumberFormat

        Friend Function Decimals(nb As Integer) As Integer
            Return Math.Max(0, Math.Min(nb, 28))
        End Function

        ''' <summary>Zero-padded integer on at least <paramref name="digits"/> digits ("0012"), sign first.</summary>
        Friend Function Fixed(value As Long, digits As Integer) As String
            Dim s As String = Math.Abs(value).ToString("D" & Math.Max(digits, 1).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
            Return If(value < 0, "-" & s, s)
        End Function

        ''' <summary>Commercial rounding (half away from zero).</summary>
        Friend Function Round(value As Decimal, nb As Integer) As Decimal
            Return Math.Round(value, Decimals(nb), MidpointRounding.AwayFromZero)
        End Function

        Friend Function Currency(value As Decimal, nb As Integer) As String
            Return Round(value, nb).ToString("N" & Decimals(nb).ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture) & " €"
        End Function

        Friend Function Pourcent(value As Decimal, nb As Integer) As String
            ' The value is a ratio: 0.055 gives "5,50 %".
            Return Round(value * 100D, nb).ToString("N" & Decimals(nb).ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture) & " %"
        End Function

        Friend Function Number(value As Decimal, nb As Integer) As String
            Return Round(value, nb).ToString("N" & Decimals(nb).ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture)
        End Function

        Friend Function InvariantNoSeparator(value As Decimal, nb As Integer) As String
            Return Round(value, nb).ToString("F" & Decimals(nb).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
        End Function

        Friend Function DoubleToDecimal(value As Double) As Decimal
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return 0D
            If value > CDbl(Decimal.MaxValue) Then Return Decimal.MaxValue
            If value < CDbl(Decimal.MinValue) Then Return Decimal.MinValue
            Return CDec(value)
        End Function

    End Module

    Public Module ByteExtensions

        <Extension()>
        Public Function ToNumberFixedString(value As Byte, digits As Integer) As String
            Return Fixed(value, digits)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Byte) As String
            Return Number(value, 0)
        End Function

        <Extension()>
        Public Function ToNumberInvariantString(value As Byte) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Module ShortExtensions

        ''' <summary>Zero-padded on <paramref name="digits"/> digits: 12.ToNumberFixedString(4) = "0012".</summary>
        <Extension()>
        Public Function ToNumberFixedString(value As Short, digits As Integer) As String
            Return Fixed(value, digits)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Short) As String
            Return Number(value, 0)
        End Function

        <Extension()>
        Public Function ToNumberInvariantString(value As Short) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Module IntegerExtensions

        ''' <summary>Zero-padded on <paramref name="digits"/> digits: 12.ToNumberFixedString(4) = "0012".</summary>
        <Extension()>
        Public Function ToNumberFixedString(value As Integer, digits As Integer) As String
            Return Fixed(value, digits)
        End Function

        ''' <summary>With the thousands separator of the current culture: "12 345".</summary>
        <Extension()>
        Public Function ToNumberString(value As Integer) As String
            Return Number(value, 0)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Integer, nb As Integer) As String
            Return Number(value, nb)
        End Function

        ''' <summary>Plain digits, invariant culture: "12345".</summary>
        <Extension()>
        Public Function ToNumberInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        <Extension()>
        Public Function ToCurrencyString(value As Integer, Optional nb As Integer = 2) As String
            Return Currency(value, nb)
        End Function

    End Module

    Public Module LongExtensions

        <Extension()>
        Public Function ToNumberFixedString(value As Long, digits As Integer) As String
            Return Fixed(value, digits)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Long) As String
            Return Number(value, 0)
        End Function

        <Extension()>
        Public Function ToNumberInvariantString(value As Long) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

    Public Module DecimalExtensions

        ''' <summary>Rounded to <paramref name="nb"/> decimals, half away from zero (2.345 gives 2.35).</summary>
        <Extension()>
        Public Function Arrondi(value As Decimal, nb As Integer) As Decimal
            Return Round(value, nb)
        End Function

        ''' <summary>Amount in euros with <paramref name="nb"/> decimals: "1 234,50 €".</summary>
        <Extension()>
        Public Function ToCurrencyString(value As Decimal, Optional nb As Integer = 2) As String
            Return Currency(value, nb)
        End Function

        ''' <summary>A ratio as a percentage with <paramref name="nb"/> decimals: 0.2 gives "20,00 %".</summary>
        <Extension()>
        Public Function ToPourcentString(value As Decimal, nb As Integer) As String
            Return Pourcent(value, nb)
        End Function

        ''' <summary>Number with <paramref name="nb"/> decimals and thousands separator (current culture).</summary>
        <Extension()>
        Public Function ToNumberString(value As Decimal, nb As Integer) As String
            Return Number(value, nb)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Decimal) As String
            Return Number(value, 0)
        End Function

        ''' <summary>Rounded to a whole number, zero-padded on <paramref name="digits"/> digits.</summary>
        <Extension()>
        Public Function ToNumberFixedString(value As Decimal, digits As Integer) As String
            Return Fixed(CLng(Round(value, 0)), digits)
        End Function

        ''' <summary>Invariant culture, thousands separator: "1,234.50".</summary>
        <Extension()>
        Public Function ToNumberInvariantString(value As Decimal, nb As Integer) As String
            Return Round(value, nb).ToString("N" & Decimals(nb).ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Invariant culture, no thousands separator: 15.5 with 3 gives "15.500".</summary>
        <Extension()>
        Public Function ToNumberInvariantStringWithoutThousandSeparator(value As Decimal, nb As Integer) As String
            Return InvariantNoSeparator(value, nb)
        End Function

    End Module

    Public Module DoubleExtensions

        <Extension()>
        Public Function Arrondi(value As Double, nb As Integer) As Double
            Return Math.Round(value, Math.Max(0, Math.Min(nb, 15)), MidpointRounding.AwayFromZero)
        End Function

        <Extension()>
        Public Function ToCurrencyString(value As Double, Optional nb As Integer = 2) As String
            Return Currency(DoubleToDecimal(value), nb)
        End Function

        <Extension()>
        Public Function ToPourcentString(value As Double, nb As Integer) As String
            Return Pourcent(DoubleToDecimal(value), nb)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Double, nb As Integer) As String
            Return Number(DoubleToDecimal(value), nb)
        End Function

        <Extension()>
        Public Function ToNumberInvariantStringWithoutThousandSeparator(value As Double, nb As Integer) As String
            Return InvariantNoSeparator(DoubleToDecimal(value), nb)
        End Function

    End Module

    Public Module SingleExtensions

        <Extension()>
        Public Function ToPourcentString(value As Single, nb As Integer) As String
            Return Pourcent(DoubleToDecimal(value), nb)
        End Function

        <Extension()>
        Public Function ToCurrencyString(value As Single, Optional nb As Integer = 2) As String
            Return Currency(DoubleToDecimal(value), nb)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Single, nb As Integer) As String
            Return Number(DoubleToDecimal(value), nb)
        End Function

    End Module

    Public Module StringExtensions

        ''' <summary>String.Format with the invariant culture.</summary>
        <Extension()>
        Public Function ToFormatInvariant(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.InvariantCulture, LineBreaks(format), If(args, New Object() {Nothing}))
        End Function

        ''' <summary>The format with its "\n" (written so in Visual Basic strings, which have no escapes) as line breaks.</summary>
        Private Function LineBreaks(format As String) As String
            Return If(format, String.Empty).Replace("\n", vbCrLf, StringComparison.Ordinal)
        End Function

        ''' <summary>String.Format with the current culture.</summary>
        <Extension()>
        Public Function ToFormat(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.CurrentCulture, LineBreaks(format), If(args, New Object() {Nothing}))
        End Function

        ''' <summary>At most <paramref name="length"/> characters (Nothing gives an empty string).</summary>
        <Extension()>
        Public Function ToTruncated(value As String, length As Integer) As String
            If value Is Nothing Then Return String.Empty
            If length <= 0 Then Return String.Empty
            Return If(value.Length <= length, value, value.Substring(0, length))
        End Function

        ''' <summary>The first <paramref name="length"/> characters (all of them when shorter).</summary>
        <Extension()>
        Public Function Left(value As String, length As Integer) As String
            Return ToTruncated(value, length)
        End Function

        ''' <summary>
        ''' Exactly <paramref name="length"/> characters, for fixed-width files: cut when longer, completed on the
        ''' right with <paramref name="fill"/> (space by default) when shorter.
        ''' </summary>
        <Extension()>
        Public Function ToLimitedString(value As String, length As Integer, Optional fill As Char = " "c) As String
            If length <= 0 Then Return String.Empty
            Dim s As String = If(value, String.Empty)
            If s.Length > length Then Return s.Substring(0, length)
            Return s.PadRight(length, fill)
        End Function

    End Module

    Public Module DateOnlyExtensions

        ''' <summary>The date with a custom format of the current culture ("ddMMyyyy", "ddd dd/MM/yy").</summary>
        <Extension()>
        Public Function ToCustomString(value As DateOnly, format As String) As String
            Return value.ToString(format, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Whether the date lies between the two dates (time ignored), both included.</summary>
        <Extension()>
        Public Function IsBetweenIncluded(value As DateOnly, dtDebut As Date, dtFin As Date) As Boolean
            Return value >= DateOnly.FromDateTime(dtDebut) AndAlso value <= DateOnly.FromDateTime(dtFin)
        End Function

        <Extension()>
        Public Function IsBetweenIncluded(value As DateOnly, dtDebut As DateOnly, dtFin As DateOnly) As Boolean
            Return value >= dtDebut AndAlso value <= dtFin
        End Function

        ''' <summary>Whether the date is the empty date (DateOnly.MinValue).</summary>
        <Extension()>
        Public Function IsEmpty(value As DateOnly) As Boolean
            Return value = DateOnly.MinValue
        End Function

        ''' <summary>The date at midnight.</summary>
        <Extension()>
        Public Function ToDateTime(value As DateOnly) As Date
            Return value.ToDateTime(TimeOnly.MinValue)
        End Function

    End Module

    Public Module DateTimeExtensions

        <Extension()>
        Public Function ToCustomString(value As Date, format As String) As String
            Return value.ToString(format, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Whether the date lies between the two dates (days only), both included.</summary>
        <Extension()>
        Public Function IsBetweenIncluded(value As Date, dtDebut As Date, dtFin As Date) As Boolean
            Return value.Date >= dtDebut.Date AndAlso value.Date <= dtFin.Date
        End Function

    End Module

    Public Module TypeExtensions

        ''' <summary>
        ''' An instance of the type, built with the constructor matching the arguments (public or not); Nothing when
        ''' the type cannot be built (abstract, no such constructor). An exception thrown by the constructor itself
        ''' reaches the caller as it was thrown.
        ''' </summary>
        <Extension()>
        Public Function CreateInstance(value As Type, ParamArray args As Object()) As Object
            ArgumentNullException.ThrowIfNull(value)
            If value.IsAbstract OrElse value.IsInterface OrElse value.ContainsGenericParameters Then Return Nothing
            Try
                Return Activator.CreateInstance(value, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic,
                                                Nothing, If(args, New Object() {Nothing}), CultureInfo.CurrentCulture)
            Catch ex As MissingMethodException
                Return Nothing
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Whether the type derives from <paramref name="baseType"/> (a class, an interface, or an open generic
        ''' type such as BaseGroupeBons(Of )); the type itself does not count.
        ''' </summary>
        <Extension()>
        Public Function IsSubClassOfType(value As Type, baseType As Type) As Boolean
            If value Is Nothing OrElse baseType Is Nothing OrElse value Is baseType Then Return False
            If baseType.IsInterface Then
                If baseType.IsGenericTypeDefinition Then
                    Return value.GetInterfaces().Any(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is baseType)
                End If
                Return baseType.IsAssignableFrom(value)
            End If
            Dim cur As Type = value.BaseType
            While cur IsNot Nothing
                If cur Is baseType Then Return True
                If baseType.IsGenericTypeDefinition AndAlso cur.IsGenericType AndAlso cur.GetGenericTypeDefinition() Is baseType Then Return True
                cur = cur.BaseType
            End While
            Return False
        End Function

    End Module

    Public Module IAdresseExtensions

        ''' <summary>The postal lines of the address, one a line, empty lines left out.</summary>
        <Extension()>
        Public Function AdresseCompleteFormatted(value As GallaTor.Domain.Entities.IAdresse) As String
            If value Is Nothing Then Return String.Empty
            Dim lines As New List(Of String)
            For Each part As String In New String() {value.Destinataire1, value.Destinataire2, value.ComplementAdresse, value.AdresseVoie, value.DistributionSpeciale}
                If Not String.IsNullOrWhiteSpace(part) Then lines.Add(part.Trim())
            Next
            Dim ville As String = String.Join(" ", New String() {value.CodePostal, value.Commune}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Select(Function(s) s.Trim()))
            If ville.Length > 0 Then lines.Add(ville)
            Return String.Join(Environment.NewLine, lines)
        End Function

    End Module

End Namespace
