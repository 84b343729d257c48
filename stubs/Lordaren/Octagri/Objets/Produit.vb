' Stand-in for the product's Lordaren.Octagri module (link to Octagri): only the members Lordaren.Facturation calls.
' Products are rows of octagri.produit, their prices rows of octagri.tarif_produit, orders rows of octagri.commande.
Imports Lordaren.ComptaMuse

Namespace Lordaren.Octagri.Objets

    ''' <summary>A product of the Octagri catalogue, known by the technical identifier the tariffs carry.</summary>
    <Serializable>
    Public Class Produit

        Private Sub New(row As DataRow)
            IdProduit = SourceDb.Int(row, "idproduit")
            IdentifiantTechnique = SourceDb.Text(row, "identifianttechnique")
            Libelle = SourceDb.Text(row, "libelle")
            CodeTva = SourceDb.Text(row, "codetva")
            Dim libTva As String = SourceDb.Text(row, "libelletva")
            CodeTvaLibelle = If(libTva.Length = 0, CodeTva, libTva)
        End Sub

        Public ReadOnly Property IdProduit As Integer
        Public ReadOnly Property IdentifiantTechnique As String
        Public ReadOnly Property Libelle As String
        Public ReadOnly Property CodeTva As String
        ''' <summary>Label of the product's VAT code in Octagri (the code itself when Octagri gives no label).</summary>
        Public ReadOnly Property CodeTvaLibelle As String

        ''' <summary>The active product of that technical identifier; Nothing when the identifier is empty or unknown.</summary>
        Public Shared Function LoadIdentifiantTechnique(identifiantTechnique As String) As Produit
            If String.IsNullOrWhiteSpace(identifiantTechnique) Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM octagri.produit WHERE identifianttechnique = @identifianttechnique AND actif <> 0",
                SourceDb.Param("@identifianttechnique", identifiantTechnique.Trim()))
            Return If(row Is Nothing, Nothing, New Produit(row))
        End Function

        Public Overrides Function ToString() As String
            Return IdentifiantTechnique & " " & Libelle
        End Function

    End Class

    ''' <summary>A price of an Octagri product over a period.</summary>
    <Serializable>
    Public Class TarifProduit

        Private Sub New(row As DataRow, produit As Produit)
            Me.Produit = produit
            DateDebut = DateOnly.FromDateTime(SourceDb.DateValue(row, "dtdebut"))
            Dim fin As Date = SourceDb.DateValue(row, "dtfin")
            DateFin = If(fin = Nothing, DateOnly.MaxValue, DateOnly.FromDateTime(fin))
            PrixUnitaireHT = SourceDb.Dec(row, "prixunitaireht")
        End Sub

        Public ReadOnly Property Produit As Produit
        Public ReadOnly Property DateDebut As DateOnly
        ''' <summary>Last day of the price (DateOnly.MaxValue while it is open-ended).</summary>
        Public ReadOnly Property DateFin As DateOnly
        Public ReadOnly Property PrixUnitaireHT As Decimal

        ''' <summary>The price of the product in force on <paramref name="dtValeur"/> (the latest started on or before it, not ended before it); Nothing when none.</summary>
        Public Shared Function Load(dtValeur As DateOnly, produit As Produit) As TarifProduit
            If produit Is Nothing Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(
                "SELECT * FROM octagri.tarif_produit WHERE idproduit = @idproduit AND dtdebut <= @dtvaleur " &
                "AND (dtfin IS NULL OR dtfin >= @dtvaleur) ORDER BY dtdebut DESC LIMIT 1",
                SourceDb.Param("@idproduit", produit.IdProduit), SourceDb.Param("@dtvaleur", dtValeur))
            Return If(row Is Nothing, Nothing, New TarifProduit(row, produit))
        End Function

        Public Shared Function Load(dtValeur As Date, produit As Produit) As TarifProduit
            Return Load(DateOnly.FromDateTime(dtValeur), produit)
        End Function

    End Class

    ''' <summary>An order taken in Octagri and invoiced by a Lordaren invoice.</summary>
    <Serializable>
    Public Class CommandeOctagri

        Friend Sub New(row As DataRow)
            IdCommande = SourceDb.Int(row, "idcommande")
            IdFacture = SourceDb.Int(row, "idfacture")
            NumeroCommande = SourceDb.Text(row, "numerocommande")
            DateCommande = DateOnly.FromDateTime(SourceDb.DateValue(row, "dtcommande"))
            MontantHT = SourceDb.Dec(row, "montantht")
            MontantTVA = SourceDb.Dec(row, "montanttva")
            MontantTtc = SourceDb.Dec(row, "montantttc")
            Statut = SourceDb.Text(row, "statut")
        End Sub

        Public ReadOnly Property IdCommande As Integer
        Public ReadOnly Property IdFacture As Integer
        Public ReadOnly Property NumeroCommande As String
        Public ReadOnly Property DateCommande As DateOnly
        Public ReadOnly Property MontantHT As Decimal
        Public ReadOnly Property MontantTVA As Decimal
        Public ReadOnly Property MontantTtc As Decimal
        Public ReadOnly Property Statut As String

    End Class

    ''' <summary>Octagri orders.</summary>
    <Serializable>
    Public Class CommandeOctagriCollection
        Inherits List(Of CommandeOctagri)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of CommandeOctagri))
            MyBase.New(items)
        End Sub

        ''' <summary>The orders an invoice invoices, by order date and number (an empty collection when none).</summary>
        Public Shared Function LoadFacture(idFacture As Integer) As CommandeOctagriCollection
            If idFacture <= 0 Then Return New CommandeOctagriCollection()
            Dim table As DataTable = SourceDb.Query(
                "SELECT * FROM octagri.commande WHERE idfacture = @idfacture ORDER BY dtcommande, numerocommande",
                SourceDb.Param("@idfacture", idFacture))
            Return New CommandeOctagriCollection(table.Rows.Cast(Of DataRow)().Select(Function(r) New CommandeOctagri(r)))
        End Function

    End Class

End Namespace

Namespace Lordaren.Octagri

    ''' <summary>Addresses of Octagri's web pages.</summary>
    Public NotInheritable Class OctagriUriBuilder

        Private Sub New()
        End Sub

        ''' <summary>Root of the Octagri site the product pages are under.</summary>
        Public Shared Property BaseUri As New Uri("https://octagri.localhost/")

        ''' <summary>The page of an Octagri product ("produits/{id}" under <see cref="BaseUri"/>).</summary>
        Public Shared Function BuildProductUri(idProduit As Integer) As Uri
            If idProduit <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(idProduit), idProduit, "Identifiant de produit Octagri non valide.")
            Return New Uri(BaseUri, "produits/" & idProduit.ToString(Globalization.CultureInfo.InvariantCulture))
        End Function

    End Class

End Namespace
