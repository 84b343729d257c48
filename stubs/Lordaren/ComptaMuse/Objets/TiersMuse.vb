' Stand-in for the product's Lordaren.ComptaMuse module (Muse accounting): only the members Lordaren.Facturation calls.
' Products are rows of muse.produit, tiers rows of muse.tiers, external tiers rows of muse.tiers_externe.
Imports System.Globalization
Imports System.Text
Imports Lordaren.InterServices.Objets

Namespace Lordaren.ComptaMuse.Objets

    ''' <summary>Action a line of the Muse tiers file (MS_TIERS.TXT) asks for; its code is the line's first character.</summary>
    Public Enum ModeFichierTiersMuse
        ''' <summary>"C": create the tiers.</summary>
        Creation = 0
        ''' <summary>"M": update an existing tiers.</summary>
        MiseAJour = 1
        ''' <summary>"A": update the tiers, creating it when Muse does not know it.</summary>
        MajCreation = 2
    End Enum

    ''' <summary>A Muse product (sold article) of an accounting.</summary>
    <Serializable>
    Public Class ProduitMuse

        Private Sub New(row As DataRow)
            CodeProduit = SourceDb.Text(row, "coprod")
            Libelle = SourceDb.Text(row, "libell")
            Remisable = SourceDb.Text(row, "remisable")
            CodeImputation = SourceDb.Text(row, "coimpu")
            CompteExterne = SourceDb.Text(row, "cpexte")
            SectionAnalytique = SourceDb.Text(row, "secana")
        End Sub

        ''' <summary>Code of the product in Muse (the tariff's technical identifier, or its full catalogue reference for old tariffs).</summary>
        Public ReadOnly Property CodeProduit As String
        Public ReadOnly Property Libelle As String
        ''' <summary>"O" when the customer discount applies to the product, "N" otherwise.</summary>
        Public ReadOnly Property Remisable As String
        Public ReadOnly Property CodeImputation As String
        Public ReadOnly Property CompteExterne As String
        Public ReadOnly Property SectionAnalytique As String

        ''' <summary>The active product of that code in the Muse accounting of <paramref name="comptabilite"/>; Nothing when there is none.</summary>
        Public Shared Function Load(comptabilite As Comptabilite, codeProduit As String) As ProduitMuse
            If comptabilite Is Nothing OrElse String.IsNullOrWhiteSpace(codeProduit) Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT p.* FROM muse.produit p JOIN muse.comptabilite c ON c.coetab = p.coetab AND c.cocomp = p.cocomp " &
                "WHERE c.cdcomptabilite = @cdcomptabilite AND p.coprod = @coprod AND p.actif <> 0",
                SourceDb.Param("@cdcomptabilite", comptabilite.IdComptabilite), SourceDb.Param("@coprod", codeProduit.Trim()))
            Return If(row Is Nothing, Nothing, New ProduitMuse(row))
        End Function

    End Class

    ''' <summary>A tiers of the Muse accounting (customer file), with its customer discount.</summary>
    <Serializable>
    Public Class TiersMuse

        Friend Sub New(row As DataRow)
            CodeEtablissement = SourceDb.Text(row, "coetab")
            NatureTiers = SourceDb.Text(row, "natier")
            CodeTiers = SourceDb.Text(row, "cotier")
            RaisonSociale = SourceDb.Text(row, "raisoc")
            Adresse1 = SourceDb.Text(row, "adres1")
            Adresse2 = SourceDb.Text(row, "adres2")
            CodePostal = SourceDb.Text(row, "copost")
            Commune = SourceDb.Text(row, "commun")
            TauxRemise = SourceDb.Dec(row, "remise")
        End Sub

        Public ReadOnly Property CodeEtablissement As String
        Public ReadOnly Property NatureTiers As String
        Public ReadOnly Property CodeTiers As String
        Public ReadOnly Property RaisonSociale As String
        Public ReadOnly Property Adresse1 As String
        Public ReadOnly Property Adresse2 As String
        Public ReadOnly Property CodePostal As String
        Public ReadOnly Property Commune As String
        ''' <summary>Customer discount in percent (e.g. 12.5).</summary>
        Public ReadOnly Property TauxRemise As Decimal

        ''' <summary>
        ''' The line of this tiers in the Muse tiers file, fields separated by one space:
        ''' mode (1: C, M or A), establishment (3), nature (1), code (15), company name (40), postal code (5), town (30),
        ''' discount (a fraction, written in 5 digits of hundredths of a percent: 0.125 gives 01250). Text fields are cut or padded with spaces on the right.
        ''' </summary>
        Public Function GetLigneTiers(mode As ModeFichierTiersMuse, remiseClient As Decimal) As String
            If remiseClient < 0D OrElse remiseClient > 1D Then
                Throw New ArgumentOutOfRangeException(NameOf(remiseClient), remiseClient, "Le taux de remise doit être compris entre 0 et 1.")
            End If
            Dim code As String
            Select Case mode
                Case ModeFichierTiersMuse.Creation : code = "C"
                Case ModeFichierTiersMuse.MiseAJour : code = "M"
                Case ModeFichierTiersMuse.MajCreation : code = "A"
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(mode), mode, "Mode de fichier tiers inconnu.")
            End Select
            Dim sb As New StringBuilder()
            sb.Append(code).Append(" "c)
            sb.Append(Fixed(CodeEtablissement, 3)).Append(" "c)
            sb.Append(Fixed(NatureTiers, 1)).Append(" "c)
            sb.Append(Fixed(CodeTiers, 15)).Append(" "c)
            sb.Append(Fixed(RaisonSociale, 40)).Append(" "c)
            sb.Append(Fixed(CodePostal, 5)).Append(" "c)
            sb.Append(Fixed(Commune, 30)).Append(" "c)
            sb.Append(CInt(Math.Round(remiseClient * 10000D, 0, MidpointRounding.AwayFromZero)).ToString("00000", CultureInfo.InvariantCulture))
            Return sb.ToString()
        End Function

        Friend Shared Function Fixed(value As String, width As Integer) As String
            Dim s As String = If(value, String.Empty)
            Return If(s.Length > width, s.Substring(0, width), s.PadRight(width, " "c))
        End Function

        ''' <summary>The active Muse tiers of that nature and code in the establishment of the accounting; Nothing when there is none.</summary>
        Public Shared Function Load(compta As Comptabilite, natureTiers As String, codeTiers As String) As TiersMuse
            If compta Is Nothing OrElse String.IsNullOrWhiteSpace(codeTiers) Then Return Nothing
            Dim codes = SourceDb.MuseCodes(compta.IdComptabilite)
            If codes Is Nothing Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM muse.tiers WHERE coetab = @coetab AND natier = @natier AND cotier = @cotier AND actif <> 0",
                SourceDb.Param("@coetab", codes.Value.Etablissement), SourceDb.Param("@natier", natureTiers),
                SourceDb.Param("@cotier", codeTiers.Trim()))
            Return If(row Is Nothing, Nothing, New TiersMuse(row))
        End Function

        Public Overrides Function ToString() As String
            Return NatureTiers & "/" & CodeTiers & " " & RaisonSociale
        End Function

    End Class

    ''' <summary>Muse tiers.</summary>
    <Serializable>
    Public Class TiersMuseCollection
        Inherits List(Of TiersMuse)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of TiersMuse))
            MyBase.New(items)
        End Sub

        Public Shared ReadOnly Property NewInstance As TiersMuseCollection
            Get
                Return New TiersMuseCollection()
            End Get
        End Property

        ''' <summary>The active Muse tiers of the accounting's establishment that have a customer discount, by nature and code; Nothing when the accounting has no Muse codes.</summary>
        Public Shared Function LoadAvecRemise(compta As Comptabilite) As TiersMuseCollection
            If compta Is Nothing Then Throw New ArgumentNullException(NameOf(compta))
            Dim codes = SourceDb.MuseCodes(compta.IdComptabilite)
            If codes Is Nothing Then Return Nothing
            Dim table As DataTable = SourceDb.Query(
                "SELECT * FROM muse.tiers WHERE coetab = @coetab AND actif <> 0 AND COALESCE(remise, 0) <> 0 ORDER BY natier, cotier",
                SourceDb.Param("@coetab", codes.Value.Etablissement))
            Return New TiersMuseCollection(table.Rows.Cast(Of DataRow)().Select(Function(r) New TiersMuse(r)))
        End Function

    End Class

    ''' <summary>
    ''' A tiers Muse knows only as an external tiers (muse.tiers_externe): it must be taken into the customer file in Muse
    ''' before invoices for it can be imported.
    ''' </summary>
    <Serializable>
    Public Class TiersExterneMuse

        Private Sub New(row As DataRow)
            CodeEtablissement = SourceDb.Text(row, "coetab")
            IdTiers = SourceDb.Int(row, "idtiers")
            NatureTiers = SourceDb.Text(row, "natier")
            CodeTiers = SourceDb.Text(row, "cotier")
            RaisonSociale = SourceDb.Text(row, "raisoc")
            Commune = SourceDb.Text(row, "commun")
        End Sub

        Public ReadOnly Property CodeEtablissement As String
        ''' <summary>Number of the external tiers in Muse.</summary>
        Public ReadOnly Property IdTiers As Integer
        Public ReadOnly Property NatureTiers As String
        Public ReadOnly Property CodeTiers As String
        Public ReadOnly Property RaisonSociale As String
        Public ReadOnly Property Commune As String

        ''' <summary>The external tiers of that nature and code in the establishment of the accounting; Nothing when there is none.</summary>
        Public Shared Function Load(compta As Comptabilite, natureTiers As String, codeTiers As String) As TiersExterneMuse
            If compta Is Nothing OrElse String.IsNullOrWhiteSpace(codeTiers) Then Return Nothing
            Dim codes = SourceDb.MuseCodes(compta.IdComptabilite)
            If codes Is Nothing Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM muse.tiers_externe WHERE coetab = @coetab AND natier = @natier AND cotier = @cotier ORDER BY idtiers LIMIT 1",
                SourceDb.Param("@coetab", codes.Value.Etablissement), SourceDb.Param("@natier", natureTiers),
                SourceDb.Param("@cotier", codeTiers.Trim()))
            Return If(row Is Nothing, Nothing, New TiersExterneMuse(row))
        End Function

        Public Overrides Function ToString() As String
            Return IdTiers.ToString(CultureInfo.InvariantCulture) & " " & RaisonSociale
        End Function

    End Class

    ''' <summary>External Muse tiers.</summary>
    <Serializable>
    Public Class TiersExterneMuseCollection
        Inherits List(Of TiersExterneMuse)

        Public Sub New()
        End Sub

        Public Shared ReadOnly Property NewInstance As TiersExterneMuseCollection
            Get
                Return New TiersExterneMuseCollection()
            End Get
        End Property

    End Class

End Namespace
