' Stand-in for the product's Lordaren.ComptaMuse module (Muse accounting): only the members Lordaren.Facturation calls.
' RIBs are rows of muse.rib, sale pieces rows of muse.piece_vente.
Imports Lordaren.InterServices.Objets

Namespace Lordaren.ComptaMuse.Objets

    ''' <summary>A bank account (RIB) of a Muse tiers; type "PR" for direct debits.</summary>
    <Serializable>
    Public Class RibMuse

        ''' <summary>Nature of the Muse tiers that stand for Lordaren tiers (their code is the tiers' Octagri code).</summary>
        Public Const NatureTiersLordaren As String = "M"

        Private Sub New(row As DataRow)
            CodeEtablissement = SourceDb.Text(row, "coetab")
            NatureTiers = SourceDb.Text(row, "natier")
            CodeTiers = SourceDb.Text(row, "cotier")
            NumeroRib = SourceDb.Int(row, "nurib")
            TypeRib = SourceDb.Text(row, "tyrib")
            NumeroIban = SourceDb.Text(row, "iban")
            NumeroBic = SourceDb.Text(row, "bic")
            LibelleBanque = SourceDb.Text(row, "libban")
            NumeroMandatSepa = SourceDb.Text(row, "rum")
            EstActif = SourceDb.Flag(row, "actif")
        End Sub

        Public ReadOnly Property CodeEtablissement As String
        Public ReadOnly Property NatureTiers As String
        Public ReadOnly Property CodeTiers As String
        ''' <summary>Number of the RIB among the tiers' RIBs.</summary>
        Public ReadOnly Property NumeroRib As Integer
        Public ReadOnly Property TypeRib As String
        Public ReadOnly Property NumeroIban As String
        Public ReadOnly Property NumeroBic As String
        Public ReadOnly Property LibelleBanque As String
        ''' <summary>Unique mandate reference (RUM) of the SEPA mandate; empty when the RIB was not set up for SEPA.</summary>
        Public ReadOnly Property NumeroMandatSepa As String
        Public ReadOnly Property EstActif As Boolean

        ''' <summary>
        ''' The active RIB of type <paramref name="typeRib"/> with that IBAN (spaces and case ignored) of the Muse tiers of a
        ''' Lordaren tiers (nature "M", code = the tiers' Octagri code) in the accounting's establishment; among several, the
        ''' one set up for SEPA (with a RUM), then the latest. Nothing when there is none.
        ''' </summary>
        Public Shared Function LoadForInitSepa(compta As Comptabilite, tiers As Tiers, iban As String, typeRib As String) As RibMuse
            If compta Is Nothing OrElse tiers Is Nothing OrElse String.IsNullOrWhiteSpace(iban) Then Return Nothing
            Dim codeTiers As String = tiers.CodeOctagri
            If String.IsNullOrWhiteSpace(codeTiers) Then Return Nothing
            Dim codes = SourceDb.MuseCodes(compta.IdComptabilite)
            If codes Is Nothing Then Return Nothing
            Return LoadRib(codes.Value.Etablissement, NatureTiersLordaren, codeTiers.Trim(), iban, typeRib)
        End Function

        ''' <summary>The active RIB of type <paramref name="typeRib"/> with that IBAN of the tiers of a sale piece (see the other overload).</summary>
        Public Shared Function LoadForInitSepa(pieceVente As PieceVente, iban As String, typeRib As String) As RibMuse
            If pieceVente Is Nothing OrElse String.IsNullOrWhiteSpace(iban) Then Return Nothing
            Return LoadRib(pieceVente.CodeEtablissement, pieceVente.NatureTiers, pieceVente.CodeTiers, iban, typeRib)
        End Function

        ''' <summary>The RIB of that number of a Muse tiers (active or not); Nothing when there is none.</summary>
        Public Shared Function Load(coetab As String, natureTiers As String, codeTiers As String, numeroRib As Integer) As RibMuse
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM muse.rib WHERE coetab = @coetab AND natier = @natier AND cotier = @cotier AND nurib = @nurib",
                SourceDb.Param("@coetab", coetab), SourceDb.Param("@natier", natureTiers), SourceDb.Param("@cotier", codeTiers),
                SourceDb.Param("@nurib", numeroRib))
            Return If(row Is Nothing, Nothing, New RibMuse(row))
        End Function

        Private Shared Function LoadRib(coetab As String, natureTiers As String, codeTiers As String, iban As String, typeRib As String) As RibMuse
            Dim ibanNorm As String = iban.Replace(" ", String.Empty).ToUpperInvariant()
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM muse.rib WHERE coetab = @coetab AND natier = @natier AND cotier = @cotier " &
                "AND UPPER(REPLACE(iban, ' ', '')) = @iban AND tyrib = @tyrib AND actif <> 0 " &
                "ORDER BY CASE WHEN COALESCE(TRIM(rum), '') = '' THEN 1 ELSE 0 END, nurib DESC LIMIT 1",
                SourceDb.Param("@coetab", coetab), SourceDb.Param("@natier", natureTiers), SourceDb.Param("@cotier", codeTiers),
                SourceDb.Param("@iban", ibanNorm), SourceDb.Param("@tyrib", If(typeRib, String.Empty).Trim()))
            Return If(row Is Nothing, Nothing, New RibMuse(row))
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "RIB n°{0} {1} ({2}/{3})", NumeroRib, NumeroIban, NatureTiers, CodeTiers)
        End Function

    End Class

    ''' <summary>A Muse sale piece (the document a liquidation was made from), with the RIB it was paid with.</summary>
    <Serializable>
    Public Class PieceVente

        Private ReadOnly _NumeroRib As Integer
        Private _Rib As RibMuse
        Private _LoadedRib As Boolean

        Private Sub New(row As DataRow)
            CodeEtablissement = SourceDb.Text(row, "coetab")
            CodeComptabiliteMuse = SourceDb.Text(row, "cocomp")
            Exercice = SourceDb.Int(row, "exerci")
            NumeroPiece = SourceDb.Int(row, "nupiec")
            DatePiece = SourceDb.DateValue(row, "dtpiec")
            NatureTiers = SourceDb.Text(row, "natier")
            CodeTiers = SourceDb.Text(row, "cotier")
            _NumeroRib = SourceDb.Int(row, "nurib")
        End Sub

        Public ReadOnly Property CodeEtablissement As String
        Public ReadOnly Property CodeComptabiliteMuse As String
        Public ReadOnly Property Exercice As Integer
        Public ReadOnly Property NumeroPiece As Integer
        Public ReadOnly Property DatePiece As Date
        Public ReadOnly Property NatureTiers As String
        Public ReadOnly Property CodeTiers As String

        ''' <summary>The RIB of the piece (Nothing when the piece names none or it no longer exists).</summary>
        Public ReadOnly Property Rib As RibMuse
            Get
                If Not _LoadedRib Then
                    _Rib = If(_NumeroRib > 0, RibMuse.Load(CodeEtablissement, NatureTiers, CodeTiers, _NumeroRib), Nothing)
                    _LoadedRib = True
                End If
                Return _Rib
            End Get
        End Property

        ''' <summary>
        ''' The sale piece of the Muse liquidation of an entity (its piece number in its exercise, in the accounting's
        ''' establishment); Nothing when the entity has no Muse data or no piece.
        ''' </summary>
        Public Shared Function Load(comptabilite As Comptabilite, liquidation As BaseLiquidationMuse) As PieceVente
            If liquidation Is Nothing Then Return Nothing
            Dim id As IdentifiantTitreMuse = liquidation.IdentifiantTitre
            If id Is Nothing OrElse liquidation.NumeroPieceVente <= 0 Then Return Nothing
            Dim coetab As String = id.CodeEtablissement
            Dim cocomp As String = id.CodeComptabiliteMuse
            If comptabilite IsNot Nothing AndAlso (coetab.Length = 0 OrElse cocomp.Length = 0) Then
                Dim codes = SourceDb.MuseCodes(comptabilite.IdComptabilite)
                If codes Is Nothing Then Return Nothing
                coetab = codes.Value.Etablissement
                cocomp = codes.Value.Comptabilite
            End If
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM muse.piece_vente WHERE coetab = @coetab AND cocomp = @cocomp AND exerci = @exerci AND nupiec = @nupiec",
                SourceDb.Param("@coetab", coetab), SourceDb.Param("@cocomp", cocomp), SourceDb.Param("@exerci", id.Exercice.AnneeNumber),
                SourceDb.Param("@nupiec", liquidation.NumeroPieceVente))
            Return If(row Is Nothing, Nothing, New PieceVente(row))
        End Function

    End Class

End Namespace
