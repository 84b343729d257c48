' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Imports Lordaren.Core.Entities

Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' Identifier of a tiers: its type, its number and, for a holder (cheptel, detenteur, adherent),
    ''' the holder number.
    ''' </summary>
    <Serializable>
    Public Class IdentifiantTiers
        Implements IEquatable(Of IdentifiantTiers), IComparable(Of IdentifiantTiers), IComparable

        Private ReadOnly _Numero As String
        Private _TypeTiers As TypeTiersEnum
        Private ReadOnly _NumeroDetenteur As String

        ''' <summary>A tiers of type <see cref="TypeTiersEnum.Tiers"/> with that number.</summary>
        Public Sub New(numero As String)
            Me.New(numero, TypeTiersEnum.Tiers, Nothing)
        End Sub

        Public Sub New(numero As String, typeTiers As TypeTiersEnum)
            Me.New(numero, typeTiers, Nothing)
        End Sub

        Public Sub New(numero As String, typeTiers As TypeTiersEnum, numeroDetenteur As String)
            _Numero = If(numero, String.Empty).Trim()
            _TypeTiers = typeTiers
            _NumeroDetenteur = If(String.IsNullOrWhiteSpace(numeroDetenteur), Nothing, numeroDetenteur.Trim())
        End Sub

        Public ReadOnly Property Numero As String
            Get
                Return _Numero
            End Get
        End Property

        Public Property TypeTiers As TypeTiersEnum
            Get
                Return _TypeTiers
            End Get
            Set(value As TypeTiersEnum)
                _TypeTiers = value
            End Set
        End Property

        ''' <summary>Holder number, Nothing when the identifier has none.</summary>
        Public ReadOnly Property NumeroDetenteur As String
            Get
                Return _NumeroDetenteur
            End Get
        End Property

        ''' <summary>A number is set, and the type is one of the enumeration.</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not String.IsNullOrEmpty(_Numero) AndAlso [Enum].IsDefined(GetType(TypeTiersEnum), _TypeTiers)
            End Get
        End Property

        ''' <summary>The number as printed: a cheptel number as "DD CCC NNN", others as stored.</summary>
        Public ReadOnly Property IdentifiantTiersFormatted As String
            Get
                If (_TypeTiers = TypeTiersEnum.Cheptel OrElse _TypeTiers = TypeTiersEnum.Exploitation) AndAlso _Numero.Length = 8 Then
                    Return String.Concat(_Numero.Substring(0, 2), " ", _Numero.Substring(2, 3), " ", _Numero.Substring(5, 3))
                End If
                Return _Numero
            End Get
        End Property

        ''' <summary>Department code: the first two characters of the number (cheptel numbers start with it).</summary>
        Public ReadOnly Property CodeDepartement As String
            Get
                Return If(_Numero.Length >= 2, _Numero.Substring(0, 2), String.Empty)
            End Get
        End Property

        ''' <summary>The department of the number (its first two digits, e.g. 67 for Bas-Rhin); Aucun when they are not digits.</summary>
        Public Function ToDepartement() As GallaTor.Objets.References.Departement
            Dim code As Integer
            If CodeDepartement.Length = 2 AndAlso Integer.TryParse(CodeDepartement, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, code) Then
                Return CType(code, GallaTor.Objets.References.Departement)
            End If
            Return GallaTor.Objets.References.Departement.Aucun
        End Function

        Public Overloads Function Equals(other As IdentifiantTiers) As Boolean Implements IEquatable(Of IdentifiantTiers).Equals
            If other Is Nothing Then Return False
            Return _TypeTiers = other._TypeTiers AndAlso String.Equals(_Numero, other._Numero, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(If(_NumeroDetenteur, String.Empty), If(other._NumeroDetenteur, String.Empty), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, IdentifiantTiers))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_TypeTiers, _Numero.ToUpperInvariant(), If(_NumeroDetenteur, String.Empty).ToUpperInvariant())
        End Function

        ''' <summary>
        ''' Order of the tiers numbers (lists sorted by tiers, e.g. a bordereau sorted by herd): the number, then the
        ''' type, then the holder number, consistent with Equals.
        ''' </summary>
        Public Function CompareTo(other As IdentifiantTiers) As Integer Implements IComparable(Of IdentifiantTiers).CompareTo
            If other Is Nothing Then Return 1
            Dim c As Integer = String.Compare(_Numero, other._Numero, StringComparison.OrdinalIgnoreCase)
            If c <> 0 Then Return c
            c = CInt(_TypeTiers).CompareTo(CInt(other._TypeTiers))
            If c <> 0 Then Return c
            Return String.Compare(If(_NumeroDetenteur, String.Empty), If(other._NumeroDetenteur, String.Empty), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function CompareToObject(obj As Object) As Integer Implements IComparable.CompareTo
            If obj Is Nothing Then Return 1
            Dim other = TryCast(obj, IdentifiantTiers)
            If other Is Nothing Then Throw New ArgumentException("L'objet comparé n'est pas un identifiant de tiers.", NameOf(obj))
            Return CompareTo(other)
        End Function

        Public Shared Operator =(a As IdentifiantTiers, b As IdentifiantTiers) As Boolean
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As IdentifiantTiers, b As IdentifiantTiers) As Boolean
            Return Not (a = b)
        End Operator

        Public Overrides Function ToString() As String
            Return IdentifiantTiersFormatted
        End Function

    End Class

End Namespace
