' Stand-in for the product's Lordaren.ComptaMuse module (Muse accounting): only the members Lordaren.Facturation calls.
' A liquidation is a row of muse.liquidation (the titles and the reductions of receipts Muse issued).
Imports GallaTor.Objets.References
Imports Lordaren.InterServices.Objets

Namespace Lordaren.ComptaMuse.Objets

    ''' <summary>A Muse liquidation: a receipt title ("TR") or a reduction of receipt ("DR") on an earlier title.</summary>
    <Serializable>
    Public Class Liquidation

        ''' <summary>Liquidation type of a receipt title.</summary>
        Public Const TypeTitreRecette As String = "TR"
        ''' <summary>Liquidation type of a reduction of receipt.</summary>
        Public Const TypeDiminutionRecette As String = "DR"

        Friend Const SelectSql As String =
            "SELECT c.cdcomptabilite, l.* FROM muse.liquidation l " &
            "JOIN muse.comptabilite c ON c.coetab = l.coetab AND c.cocomp = l.cocomp "

        Friend Sub New(row As DataRow)
            Dim compta As Comptabilite = Lordaren.InterServices.Objets.Comptabilite.GetComptabilite(SourceDb.Text(row, "cdcomptabilite"))
            Dim exerci As Integer = SourceDb.Int(row, "exerci")
            IdentifiantTitre = New IdentifiantTitreMuse(compta, SourceDb.Text(row, "coetab"), SourceDb.Text(row, "cocomp"), SourceDb.Text(row, "tyliqu"),
                                                        If(exerci > 0, New Annee(exerci), Nothing), SourceDb.Text(row, "joliqu"), SourceDb.Text(row, "nuliqu"),
                                                        SourceDb.Text(row, "numand"), SourceDb.Text(row, "lettra"))
            NumeroTitre = SourceDb.Int(row, "nutitr")
            DateLiquidation = DateOnly.FromDateTime(SourceDb.DateValue(row, "dtliqu"))
            NatureTiers = SourceDb.Text(row, "natier")
            CodeTiers = SourceDb.Text(row, "cotier")
            NumeroFacture = SourceDb.Text(row, "nufact")
            MontantHT = SourceDb.Dec(row, "mtht")
            MontantTTC = SourceDb.Dec(row, "mtttc")
            CompteBudgetaire = SourceDb.Text(row, "cobudg")
            LettrageCARA = SourceDb.Text(row, "lettcara")
            LettrageCAIA = SourceDb.Text(row, "lettcaia")
            Libelle = SourceDb.Text(row, "libell")
            NumeroPiece = SourceDb.Int(row, "nupiec")
        End Sub

        Public ReadOnly Property IdentifiantTitre As IdentifiantTitreMuse

        Public ReadOnly Property Comptabilite As Comptabilite
            Get
                Return IdentifiantTitre.Comptabilite
            End Get
        End Property

        Public ReadOnly Property Exercice As Annee
            Get
                Return IdentifiantTitre.Exercice
            End Get
        End Property

        Public ReadOnly Property TypeLiquidation As String
            Get
                Return IdentifiantTitre.TypeLiquidation
            End Get
        End Property

        ''' <summary>Number of the title Muse issued for this liquidation.</summary>
        Public ReadOnly Property NumeroTitre As Integer
        Public ReadOnly Property DateLiquidation As DateOnly
        ''' <summary>Nature of the Muse tiers ("M" for the tiers known by their Octagri code).</summary>
        Public ReadOnly Property NatureTiers As String
        Public ReadOnly Property CodeTiers As String
        Public ReadOnly Property NumeroFacture As String
        Public ReadOnly Property MontantHT As Decimal
        Public ReadOnly Property MontantTTC As Decimal
        Public ReadOnly Property CompteBudgetaire As String
        Public ReadOnly Property Libelle As String
        ''' <summary>Number of the sale piece (muse.piece_vente) of the liquidation, 0 when none.</summary>
        Public ReadOnly Property NumeroPiece As Integer

        Public ReadOnly Property Lettrage As String
            Get
                Return IdentifiantTitre.Lettrage
            End Get
        End Property

        Public ReadOnly Property LettrageCARA As String
        Public ReadOnly Property LettrageCAIA As String

        ''' <summary>"TR|001|01|2015|VT|1234": the stored key of the liquidation.</summary>
        Public ReadOnly Property ClefLiquidation As String
            Get
                Return BuildClef(IdentifiantTitre)
            End Get
        End Property

        Friend Shared Function BuildClef(id As IdentifiantTitreMuse) As String
            If id Is Nothing Then Return String.Empty
            Return String.Join("|", id.TypeLiquidation, id.CodeEtablissement, id.CodeComptabiliteMuse,
                               If(id.Exercice Is Nothing, String.Empty, id.Exercice.AnneeNumber.ToString("0000", Globalization.CultureInfo.InvariantCulture)),
                               id.JournalLiquidation, id.NumeroLiquidation)
        End Function

        ''' <summary>The receipt title Muse issued with that number in that exercise for the accounting; Nothing when there is none.</summary>
        Public Shared Function Load(compta As Comptabilite, exercice As Annee, numeroTitre As Integer) As Liquidation
            If compta Is Nothing OrElse exercice Is Nothing OrElse numeroTitre <= 0 Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(SelectSql &
                "WHERE c.cdcomptabilite = @cdcomptabilite AND l.exerci = @exerci AND l.nutitr = @nutitr AND l.tyliqu = @tyliqu " &
                "ORDER BY l.joliqu, l.nuliqu LIMIT 1",
                SourceDb.Param("@cdcomptabilite", compta.IdComptabilite), SourceDb.Param("@exerci", exercice.AnneeNumber),
                SourceDb.Param("@nutitr", numeroTitre), SourceDb.Param("@tyliqu", TypeTitreRecette))
            Return If(row Is Nothing, Nothing, New Liquidation(row))
        End Function

        ''' <summary>The liquidation of that key (by journal and number, or by mandate when the key has only that); Nothing when none.</summary>
        Public Shared Function Load(idTitre As IdentifiantTitreMuse) As Liquidation
            If idTitre Is Nothing OrElse idTitre.Exercice Is Nothing Then Return Nothing
            Dim sql As String = SelectSql &
                "WHERE c.cdcomptabilite = @cdcomptabilite AND l.coetab = @coetab AND l.cocomp = @cocomp AND l.tyliqu = @tyliqu AND l.exerci = @exerci "
            Dim keyParams As New List(Of Microsoft.Data.SqlClient.SqlParameter) From {
                SourceDb.Param("@cdcomptabilite", idTitre.CodeComptabilite), SourceDb.Param("@coetab", idTitre.CodeEtablissement),
                SourceDb.Param("@cocomp", idTitre.CodeComptabiliteMuse), SourceDb.Param("@tyliqu", idTitre.TypeLiquidation),
                SourceDb.Param("@exerci", idTitre.Exercice.AnneeNumber)}
            If idTitre.EstComplet Then
                sql &= "AND l.joliqu = @joliqu AND l.nuliqu = @nuliqu"
                keyParams.Add(SourceDb.Param("@joliqu", idTitre.JournalLiquidation))
                keyParams.Add(SourceDb.Param("@nuliqu", idTitre.NumeroLiquidation))
            Else
                sql &= "AND l.numand = @numand ORDER BY l.joliqu, l.nuliqu LIMIT 1"
                keyParams.Add(SourceDb.Param("@numand", idTitre.NumeroMandat))
            End If
            Dim row As DataRow = SourceDb.QueryRow(sql, keyParams.ToArray())
            Return If(row Is Nothing, Nothing, New Liquidation(row))
        End Function

        Public Overrides Function ToString() As String
            Return IdentifiantTitre.ToString()
        End Function

    End Class

    ''' <summary>Liquidations read from Muse.</summary>
    <Serializable>
    Public Class LiquidationCollection
        Inherits List(Of Liquidation)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of Liquidation))
            MyBase.New(items)
        End Sub

        ''' <summary>
        ''' The reductions of receipt ("DR") Muse recorded on the liquidation of a title (their original key is the
        ''' title's), in date order; Nothing when the title has no Muse data or no reduction.
        ''' </summary>
        Public Shared Function LoadDiminutionsRecette(titre As BaseLiquidationMuse) As LiquidationCollection
            If titre Is Nothing Then Return Nothing
            Return LoadDiminutionsRecette(titre.IdentifiantTitre)
        End Function

        Public Shared Function LoadDiminutionsRecette(idTitre As IdentifiantTitreMuse) As LiquidationCollection
            If idTitre Is Nothing OrElse idTitre.Exercice Is Nothing OrElse Not idTitre.EstComplet Then Return Nothing
            Dim table As DataTable = SourceDb.Query(Liquidation.SelectSql &
                "WHERE c.cdcomptabilite = @cdcomptabilite AND l.coetab = @coetab AND l.cocomp = @cocomp AND l.tyliqu = @tyliqu " &
                "AND l.exorig = @exorig AND l.joorig = @joorig AND l.nuorig = @nuorig ORDER BY l.dtliqu, l.exerci, l.joliqu, l.nuliqu",
                SourceDb.Param("@cdcomptabilite", idTitre.CodeComptabilite), SourceDb.Param("@coetab", idTitre.CodeEtablissement),
                SourceDb.Param("@cocomp", idTitre.CodeComptabiliteMuse), SourceDb.Param("@tyliqu", Liquidation.TypeDiminutionRecette),
                SourceDb.Param("@exorig", idTitre.Exercice.AnneeNumber), SourceDb.Param("@joorig", idTitre.JournalLiquidation),
                SourceDb.Param("@nuorig", idTitre.NumeroLiquidation))
            If table.Rows.Count = 0 Then Return Nothing
            Return New LiquidationCollection(table.Rows.Cast(Of DataRow)().Select(Function(r) New Liquidation(r)))
        End Function

    End Class

End Namespace
