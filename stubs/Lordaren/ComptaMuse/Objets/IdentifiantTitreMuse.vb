' Stand-in for the product's Lordaren.ComptaMuse module (Muse accounting): only the members Lordaren.Facturation calls.
Imports GallaTor.Objets.References
Imports Lordaren.InterServices.Objets

Namespace Lordaren.ComptaMuse.Objets

    ''' <summary>
    ''' Key of a Muse liquidation (a title): Lordaren accounting, Muse establishment (COETAB) and accounting (COCOMP),
    ''' liquidation type (TYLIQU), exercise (EXERCI), liquidation journal (JOLIQU) and number (NULIQU), and the mandate
    ''' number (NUMAND) the remaining balances (restes) carry instead of the journal and number.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class IdentifiantTitreMuse
        Implements IEquatable(Of IdentifiantTitreMuse)

        Private ReadOnly _CdComptabilite As String
        <NonSerialized> Private _Comptabilite As Comptabilite

        Public Sub New(compta As Comptabilite, codeEtablissement As String, codeComptabiliteMuse As String, typeLiquidation As String,
                       exercice As Annee, journalLiquidation As String, numeroLiquidation As String, numeroMandat As String,
                       Optional lettrage As String = Nothing)
            _Comptabilite = compta
            _CdComptabilite = If(compta Is Nothing, String.Empty, compta.IdComptabilite)
            Me.CodeEtablissement = If(codeEtablissement, String.Empty).Trim()
            Me.CodeComptabiliteMuse = If(codeComptabiliteMuse, String.Empty).Trim()
            Me.TypeLiquidation = If(typeLiquidation, String.Empty).Trim()
            Me.Exercice = exercice
            Me.JournalLiquidation = If(journalLiquidation, String.Empty).Trim()
            Me.NumeroLiquidation = If(numeroLiquidation, String.Empty).Trim()
            Me.NumeroMandat = If(numeroMandat, String.Empty).Trim()
            Me.Lettrage = If(String.IsNullOrWhiteSpace(lettrage), BuildLettrage(), lettrage.Trim())
        End Sub

        ''' <summary>The Lordaren accounting of the title.</summary>
        ''' <summary>The Lordaren accounting kept in Muse under this establishment and Muse accounting; Nothing when none.</summary>
        Public Shared Function ComptabiliteDe(codeEtablissement As String, codeComptabiliteMuse As String) As Comptabilite
            Return SourceDb.ComptabiliteOf(codeEtablissement, codeComptabiliteMuse)
        End Function

        Public ReadOnly Property Comptabilite As Comptabilite
            Get
                If _Comptabilite Is Nothing AndAlso Not String.IsNullOrEmpty(_CdComptabilite) Then _Comptabilite = Lordaren.InterServices.Objets.Comptabilite.GetComptabilite(_CdComptabilite)
                Return _Comptabilite
            End Get
        End Property

        Public ReadOnly Property CodeComptabilite As String
            Get
                Return _CdComptabilite
            End Get
        End Property

        Public ReadOnly Property CodeEtablissement As String
        Public ReadOnly Property CodeComptabiliteMuse As String
        Public ReadOnly Property TypeLiquidation As String
        Public ReadOnly Property Exercice As Annee
        Public ReadOnly Property JournalLiquidation As String
        Public ReadOnly Property NumeroLiquidation As String
        Public ReadOnly Property NumeroMandat As String

        ''' <summary>Lettering key of the title in Muse (given by Muse, else made of type, exercise, journal and number).</summary>
        Public ReadOnly Property Lettrage As String

        ''' <summary>Whether the key names a liquidation (journal and number) rather than only a mandate.</summary>
        Public ReadOnly Property EstComplet As Boolean
            Get
                Return JournalLiquidation.Length > 0 AndAlso NumeroLiquidation.Length > 0
            End Get
        End Property

        Private Function BuildLettrage() As String
            Dim ex As String = If(Exercice Is Nothing, String.Empty, Exercice.AnneeNumber.ToString("0000", Globalization.CultureInfo.InvariantCulture))
            If JournalLiquidation.Length = 0 AndAlso NumeroLiquidation.Length = 0 Then
                Return String.Concat(TypeLiquidation, ex, "M", NumeroMandat)
            End If
            Return String.Concat(TypeLiquidation, ex, JournalLiquidation, NumeroLiquidation)
        End Function

        ''' <summary>
        ''' Same title: same accounting, establishment, Muse accounting, type and exercise, and the same liquidation
        ''' (journal and number) when both keys have them, otherwise the same mandate number.
        ''' </summary>
        Public Overloads Function Equals(other As IdentifiantTitreMuse) As Boolean Implements IEquatable(Of IdentifiantTitreMuse).Equals
            If other Is Nothing Then Return False
            If ReferenceEquals(Me, other) Then Return True
            If Not String.Equals(_CdComptabilite, other._CdComptabilite, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not String.Equals(CodeEtablissement, other.CodeEtablissement, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not String.Equals(CodeComptabiliteMuse, other.CodeComptabiliteMuse, StringComparison.OrdinalIgnoreCase) Then Return False
            If Not String.Equals(TypeLiquidation, other.TypeLiquidation, StringComparison.OrdinalIgnoreCase) Then Return False
            If (If(Exercice Is Nothing, 0, Exercice.AnneeNumber)) <> (If(other.Exercice Is Nothing, 0, other.Exercice.AnneeNumber)) Then Return False
            If EstComplet AndAlso other.EstComplet Then
                Return String.Equals(JournalLiquidation, other.JournalLiquidation, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(NumeroLiquidation, other.NumeroLiquidation, StringComparison.OrdinalIgnoreCase)
            End If
            Return NumeroMandat.Length > 0 AndAlso String.Equals(NumeroMandat, other.NumeroMandat, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, IdentifiantTitreMuse))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCode.Combine(_CdComptabilite.ToUpperInvariant(), CodeEtablissement.ToUpperInvariant(), CodeComptabiliteMuse.ToUpperInvariant(),
                                    TypeLiquidation.ToUpperInvariant(), If(Exercice Is Nothing, 0, Exercice.AnneeNumber))
        End Function

        Public Shared Operator =(a As IdentifiantTitreMuse, b As IdentifiantTitreMuse) As Boolean
            If a Is Nothing Then Return b Is Nothing
            Return a.Equals(b)
        End Operator

        Public Shared Operator <>(a As IdentifiantTitreMuse, b As IdentifiantTitreMuse) As Boolean
            Return Not (a = b)
        End Operator

        ''' <summary>"CA67/001-01 TR 2015 VT-1234" (accounting/establishment-accounting, type, exercise, journal-number or M mandate).</summary>
        Public Overrides Function ToString() As String
            Dim ex As String = If(Exercice Is Nothing, "????", Exercice.AnneeNumber.ToString("0000", Globalization.CultureInfo.InvariantCulture))
            Dim liq As String = If(EstComplet, JournalLiquidation & "-" & NumeroLiquidation, "M" & NumeroMandat)
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}/{1}-{2} {3} {4} {5}", _CdComptabilite, CodeEtablissement, CodeComptabiliteMuse, TypeLiquidation, ex, liq)
        End Function

    End Class

End Namespace
