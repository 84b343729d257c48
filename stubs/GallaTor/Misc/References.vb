' Stand-in for the GallaTor framework (GallaTor.Objets.References): only the members Lordaren.Facturation calls.
Imports System.Globalization
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.References

    ''' <summary>
    ''' A year (calendar year, campaign or accounting year), written with 4 digits ("2009") or with 2 ("09").
    ''' Two Annee are equal when they hold the same year.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Annee
        Implements IComparable(Of Annee), IComparable, IEquatable(Of Annee), IOwnedDataSerializable

        Private _Annee As Integer

        Private Shared ReadOnly _SpecialAllAnnee As New Annee() With {._Annee = 0}

        ''' <summary>Used by the serializer only.</summary>
        Private Sub New()
        End Sub

        ''' <summary>A year given as a number; 0 to 99 are two-digit years (see <see cref="New(String)"/>).</summary>
        Public Sub New(annee As Integer)
            If annee < 0 OrElse annee > 9999 Then Throw New ArgumentOutOfRangeException(NameOf(annee), annee, "Année non valide.")
            _Annee = If(annee < 100, ToFourDigits(annee), annee)
        End Sub

        ''' <summary>
        ''' A year read from a data row or passed untyped: a number (see New(Integer)), a text (see New(String)),
        ''' a date, or an Annee (copied).
        ''' </summary>
        Public Sub New(annee As Object)
            Select Case True
                Case annee Is Nothing OrElse TypeOf annee Is DBNull
                    Throw New ArgumentNullException(NameOf(annee))
                Case TypeOf annee Is Annee
                    _Annee = DirectCast(annee, Annee)._Annee
                Case TypeOf annee Is String
                    _Annee = New Annee(DirectCast(annee, String))._Annee
                Case TypeOf annee Is Date
                    _Annee = DirectCast(annee, Date).Year
                Case TypeOf annee Is DateOnly
                    _Annee = DirectCast(annee, DateOnly).Year
                Case TypeOf annee Is DateTimeOffset
                    _Annee = DirectCast(annee, DateTimeOffset).Year
                Case TypeOf annee Is IConvertible
                    _Annee = New Annee(Convert.ToInt32(annee, CultureInfo.InvariantCulture))._Annee
                Case Else
                    _Annee = New Annee(annee.ToString())._Annee
            End Select
        End Sub

        ''' <summary>
        ''' A year given as text: 4 digits ("2009") or 2 digits ("09", "98": 00 to 50 are 2000 to 2050, 51 to 99 are
        ''' 1951 to 1999). A date text gives its year.
        ''' </summary>
        Public Sub New(annee As String)
            If annee Is Nothing Then Throw New ArgumentNullException(NameOf(annee))
            Dim s As String = annee.Trim()
            Dim n As Integer
            If s.Length > 0 AndAlso s.Length <= 4 AndAlso Integer.TryParse(s, NumberStyles.None, CultureInfo.InvariantCulture, n) Then
                _Annee = If(s.Length <= 2, ToFourDigits(n), n)
            Else
                Dim d As Date
                If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) OrElse
                   Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    _Annee = d.Year
                Else
                    Throw New FormatException(String.Format(CultureInfo.InvariantCulture, "'{0}' n'est pas une année valide.", annee))
                End If
            End If
        End Sub

        ''' <summary>The year of a date.</summary>
        Public Sub New(dt As Date)
            _Annee = dt.Year
        End Sub

        ''' <summary>The year of a date.</summary>
        Public Sub New(dt As DateOnly)
            _Annee = dt.Year
        End Sub

        Private Shared Function ToFourDigits(yy As Integer) As Integer
            If yy > 99 Then Return yy
            Return If(yy <= 50, 2000 + yy, 1900 + yy)
        End Function

        ''' <summary>The special value standing for every year (compared by reference: <c>x Is Annee.SpecialAllAnnee</c>).</summary>
        Public Shared ReadOnly Property SpecialAllAnnee As Annee
            Get
                Return _SpecialAllAnnee
            End Get
        End Property

        ''' <summary>The current year.</summary>
        Public Shared ReadOnly Property Current As Annee
            Get
                Return New Annee(Date.Today)
            End Get
        End Property

        ''' <summary>The year as a number (2009).</summary>
        Public ReadOnly Property AnneeNumber As Integer
            Get
                Return _Annee
            End Get
        End Property

        ''' <summary>The year on 2 digits ("09"); "%" for <see cref="SpecialAllAnnee"/>.</summary>
        Public ReadOnly Property Notation2Chiffres As String
            Get
                If Me Is _SpecialAllAnnee Then Return "%"
                Return (_Annee Mod 100).ToString("00", CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>The year on 4 digits ("2009"); "Toutes" for <see cref="SpecialAllAnnee"/>.</summary>
        Public ReadOnly Property Notation4Chiffres As String
            Get
                If Me Is _SpecialAllAnnee Then Return "Toutes"
                Return _Annee.ToString("0000", CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>1st January of the year, at midnight.</summary>
        Public ReadOnly Property PremierJour As Date
            Get
                Return New Date(Math.Max(_Annee, 1), 1, 1)
            End Get
        End Property

        ''' <summary>31st December of the year, at midnight.</summary>
        Public ReadOnly Property DernierJour As Date
            Get
                Return New Date(Math.Max(_Annee, 1), 12, 31)
            End Get
        End Property

        ''' <summary>Whether a date falls in the year.</summary>
        Public Function Contains(dt As Date) As Boolean
            Return dt.Year = _Annee
        End Function

        Public Function Contains(dt As DateOnly) As Boolean
            Return dt.Year = _Annee
        End Function

        Public Overrides Function ToString() As String
            Return Notation4Chiffres
        End Function

        Public Overloads Function Equals(other As Annee) As Boolean Implements IEquatable(Of Annee).Equals
            If other Is Nothing Then Return False
            If Me Is _SpecialAllAnnee OrElse other Is _SpecialAllAnnee Then Return Me Is other
            Return _Annee = other._Annee
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, Annee))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _Annee.GetHashCode()
        End Function

        Public Function CompareTo(other As Annee) As Integer Implements IComparable(Of Annee).CompareTo
            If other Is Nothing Then Return 1
            Return _Annee.CompareTo(other._Annee)
        End Function

        Private Function CompareToObject(obj As Object) As Integer Implements IComparable.CompareTo
            Return CompareTo(TryCast(obj, Annee))
        End Function

        Public Shared Operator +(a As Annee, nb As Integer) As Annee
            ArgumentNullException.ThrowIfNull(a)
            Return New Annee() With {._Annee = a._Annee + nb}
        End Operator

        Public Shared Operator -(a As Annee, nb As Integer) As Annee
            ArgumentNullException.ThrowIfNull(a)
            Return New Annee() With {._Annee = a._Annee - nb}
        End Operator

        ''' <summary>Number of years between two years.</summary>
        Public Shared Operator -(a As Annee, b As Annee) As Integer
            ArgumentNullException.ThrowIfNull(a)
            ArgumentNullException.ThrowIfNull(b)
            Return a._Annee - b._Annee
        End Operator

        Public Shared Operator =(a As Annee, b As Annee) As Boolean
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As Annee, b As Annee) As Boolean
            Return Not (a = b)
        End Operator

        Public Shared Operator <(a As Annee, b As Annee) As Boolean
            Return Compare(a, b) < 0
        End Operator

        Public Shared Operator >(a As Annee, b As Annee) As Boolean
            Return Compare(a, b) > 0
        End Operator

        Public Shared Operator <=(a As Annee, b As Annee) As Boolean
            Return Compare(a, b) <= 0
        End Operator

        Public Shared Operator >=(a As Annee, b As Annee) As Boolean
            Return Compare(a, b) >= 0
        End Operator

        ' Comparisons with a year number (If exercice <= 2013 ...).

        Public Shared Operator =(a As Annee, annee As Integer) As Boolean
            Return a IsNot Nothing AndAlso a._Annee = annee
        End Operator

        Public Shared Operator <>(a As Annee, annee As Integer) As Boolean
            Return Not (a = annee)
        End Operator

        Public Shared Operator <(a As Annee, annee As Integer) As Boolean
            ArgumentNullException.ThrowIfNull(a)
            Return a._Annee < annee
        End Operator

        Public Shared Operator >(a As Annee, annee As Integer) As Boolean
            ArgumentNullException.ThrowIfNull(a)
            Return a._Annee > annee
        End Operator

        Public Shared Operator <=(a As Annee, annee As Integer) As Boolean
            ArgumentNullException.ThrowIfNull(a)
            Return a._Annee <= annee
        End Operator

        Public Shared Operator >=(a As Annee, annee As Integer) As Boolean
            ArgumentNullException.ThrowIfNull(a)
            Return a._Annee >= annee
        End Operator

        Public Shared Operator =(annee As Integer, a As Annee) As Boolean
            Return a = annee
        End Operator

        Public Shared Operator <>(annee As Integer, a As Annee) As Boolean
            Return Not (a = annee)
        End Operator

        Public Shared Operator <(annee As Integer, a As Annee) As Boolean
            Return a > annee
        End Operator

        Public Shared Operator >(annee As Integer, a As Annee) As Boolean
            Return a < annee
        End Operator

        Public Shared Operator <=(annee As Integer, a As Annee) As Boolean
            Return a >= annee
        End Operator

        Public Shared Operator >=(annee As Integer, a As Annee) As Boolean
            Return a <= annee
        End Operator

        Private Shared Function Compare(a As Annee, b As Annee) As Integer
            If a Is Nothing Then Return If(b Is Nothing, 0, -1)
            Return a.CompareTo(b)
        End Function

        Private Sub SerializeOwnedData(writer As SerializationWriter, context As Object) Implements IOwnedDataSerializable.SerializeOwnedData
            writer.WriteOptimized(_Annee)
        End Sub

        Private Sub DeserializeOwnedData(reader As SerializationReader, context As Object) Implements IOwnedDataSerializable.DeserializeOwnedData
            _Annee = reader.ReadOptimizedInt32()
        End Sub

    End Class

    ''' <summary>A list of years (the years an edition or an extraction offers).</summary>
    <Serializable()>
    Public Class AnneeCollection
        Inherits List(Of Annee)

        Public Sub New()
        End Sub

        Public Sub New(annees As IEnumerable(Of Annee))
            MyBase.New(annees)
        End Sub

        ''' <summary>The years from <paramref name="premiere"/> to <paramref name="derniere"/>, both included.</summary>
        Public Sub New(premiere As Annee, derniere As Annee)
            ArgumentNullException.ThrowIfNull(premiere)
            ArgumentNullException.ThrowIfNull(derniere)
            For a As Integer = premiere.AnneeNumber To derniere.AnneeNumber
                Add(New Annee(a))
            Next
        End Sub

        ''' <summary>The year whose 2- or 4-digit code is given, or Nothing.</summary>
        Public Overloads Function Find(code As String) As Annee
            If String.IsNullOrWhiteSpace(code) Then Return Nothing
            Dim wanted As New Annee(code)
            Return Me.FirstOrDefault(Function(a) a = wanted)
        End Function

    End Class

    ''' <summary>The departments a selection can be restricted to (the codes are those of REF_DIVERS: 67, 68, AL, TD).</summary>
    Public Enum Departement As Integer
        ''' <summary>No department (every department).</summary>
        Aucun = 0
        ''' <summary>Alsace (67 and 68), code "AL".</summary>
        ALSACE = 1
        ''' <summary>Every department except Moselle, code "TD".</summary>
        TOUS_DEPT_SAUF_MSL = 2
        ''' <summary>Bas-Rhin, code "67".</summary>
        BAS_RHIN = 67
        ''' <summary>Haut-Rhin, code "68".</summary>
        HAUT_RHIN = 68
        Dep67 = BAS_RHIN
        Dep68 = HAUT_RHIN
        DR67 = BAS_RHIN
        DR68 = HAUT_RHIN
    End Enum

End Namespace
