' Stand-in for the product's Lordaren.Octagri module (link to Octagri): only the members Lordaren.Facturation calls.
' Octagri is another system; its companies are rows of octagri.entreprise (same PostgreSQL database), read with parameterised SQL.
Imports Lordaren.ComptaMuse
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets

Namespace Lordaren.Octagri.Objets

    ''' <summary>
    ''' A company of Octagri, seen as a tiers: its Octagri code, the Lordaren tiers number it stands for, its name and
    ''' billing address, its Octagri status and, for a holder, how many Octagri companies carry the same holder number
    ''' (column nboccurencesdetenteur of the query).
    ''' </summary>
    <Serializable>
    Public Class EntrepriseOctagri
        Inherits Tiers

        Private Const SelectSql As String =
            "SELECT e.*, (SELECT COUNT(*) FROM octagri.entreprise d WHERE COALESCE(TRIM(e.numerodetenteur), '') <> '' " &
            "AND d.numerodetenteur = e.numerodetenteur) AS nboccurencesdetenteur " &
            "FROM octagri.entreprise e WHERE e.codeoctagri = @codeoctagri"

        ' No initialisers: a fill from the base constructor would run before them.
        Private _EstActif As Boolean
        Private _NumeroDetenteur As String
        Private _NombreOccurencesDetenteur As Integer

        Private Sub New()
            MyBase.New()
        End Sub

        Private Sub New(row As DataRow)
            Me.New()
            FillEntityFromDataRow(row, 1)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>Fills the company from a row of octagri.entreprise (with its nboccurencesdetenteur count).</summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            CodeOctagri = SourceDb.Text(dRow, "codeoctagri")
            _NumeroDetenteur = SourceDb.Text(dRow, "numerodetenteur")
            Dim typeTiers As TypeTiersEnum = CType(SourceDb.Int(dRow, "typetiers"), TypeTiersEnum)
            NumeroTiers = New IdentifiantTiers(SourceDb.Text(dRow, "numerotiers"), typeTiers, If(_NumeroDetenteur.Length = 0, Nothing, _NumeroDetenteur))
            TiersUniqueId = "OCTAGRI/" & CodeOctagri
            Denomination = SourceDb.Text(dRow, "raisonsociale")
            DenominationCourte = SourceDb.Text(dRow, "denominationcourte")
            If DenominationCourte.Length = 0 Then DenominationCourte = Denomination
            Destinataire1 = Denomination
            Destinataire2 = SourceDb.Text(dRow, "destinataire2")
            ComplementAdresse = SourceDb.Text(dRow, "complementadresse")
            AdresseVoie = SourceDb.Text(dRow, "adressevoie")
            DistributionSpeciale = SourceDb.Text(dRow, "distributionspeciale")
            CodePostal = SourceDb.Text(dRow, "codepostal")
            Commune = SourceDb.Text(dRow, "commune")
            Pays = SourceDb.Text(dRow, "pays")
            Telephone1 = SourceDb.Text(dRow, "telephone1")
            Telephone2 = SourceDb.Text(dRow, "telephone2")
            Fax = SourceDb.Text(dRow, "fax")
            Mail = SourceDb.Text(dRow, "mail")
            _EstActif = SourceDb.Flag(dRow, "actif")
            _NombreOccurencesDetenteur = SourceDb.Int(dRow, "nboccurencesdetenteur")
            ' Octagri keeps one address per company: it is the billing and the mail address.
            Dim adr As New GallaTor.Objets.Core.Adresse()
            adr.SetCompleteAdresse(Me)
            AdresseFacturation = adr
            AdresseCourrier = adr
        End Sub

        ''' <summary>The company's row read again from Octagri (Nothing when it no longer exists).</summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return SourceDb.QueryRow(SelectSql, SourceDb.Param("@codeoctagri", CodeOctagri))
            End Get
        End Property

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.Write(_EstActif)
            writer.WriteObject(_NumeroDetenteur)
            writer.WriteObject(_NombreOccurencesDetenteur)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _EstActif = reader.ReadBoolean()
            _NumeroDetenteur = CStr(reader.ReadObject())
            _NombreOccurencesDetenteur = CInt(reader.ReadObject())
        End Sub

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Entreprise Octagri"
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return String.Concat(CodeOctagri, " ", Denomination).Trim()
            End Get
        End Property

        ''' <summary>Status of the company in Octagri ("Actif"/"Inactif").</summary>
        Public Shadows ReadOnly Property EstActif As Boolean
            Get
                Return _EstActif
            End Get
        End Property

        ''' <summary>Holder number (EDE) of the company, empty when it is not a holder.</summary>
        Public ReadOnly Property NumeroDetenteur As String
            Get
                Return If(_NumeroDetenteur, String.Empty)
            End Get
        End Property

        ''' <summary>How many Octagri companies carry this company's holder number (0 when it has none).</summary>
        Public ReadOnly Property NombreOccurencesDetenteur As Integer
            Get
                Return _NombreOccurencesDetenteur
            End Get
        End Property

        ''' <summary>The company of that Octagri code; Nothing when the code is empty or unknown.</summary>
        Public Shared Function LoadCodeOctagri(code As String) As EntrepriseOctagri
            If String.IsNullOrWhiteSpace(code) Then Return Nothing
            Dim row As DataRow = SourceDb.QueryRow(SelectSql, SourceDb.Param("@codeoctagri", code.Trim()))
            Return If(row Is Nothing, Nothing, New EntrepriseOctagri(row))
        End Function

        ''' <summary>The Muse tiers of the company in the accounting (nature "M", code = Octagri code); Nothing when Muse has none.</summary>
        Public Function GetTiersMuse(compta As Comptabilite) As TiersMuse
            Return TiersMuse.Load(compta, RibMuse.NatureTiersLordaren, CodeOctagri)
        End Function

        ''' <summary>The external Muse tiers of the company in the accounting; Nothing when Muse has none.</summary>
        Public Function GetTiersExterneMuse(compta As Comptabilite) As TiersExterneMuse
            Return TiersExterneMuse.Load(compta, RibMuse.NatureTiersLordaren, CodeOctagri)
        End Function

    End Class

    ''' <summary>Octagri companies.</summary>
    <Serializable>
    Public Class EntrepriseOctagriCollection
        Inherits List(Of EntrepriseOctagri)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of EntrepriseOctagri))
            MyBase.New(items)
        End Sub

        ''' <summary>A collection of the given companies, in the given order (Nothing entries left out).</summary>
        Public Shared Function NewInstance(items As IEnumerable(Of EntrepriseOctagri)) As EntrepriseOctagriCollection
            If items Is Nothing Then Return New EntrepriseOctagriCollection()
            Return New EntrepriseOctagriCollection(items.Where(Function(e) e IsNot Nothing))
        End Function

        Public Shared Function NewInstance() As EntrepriseOctagriCollection
            Return New EntrepriseOctagriCollection()
        End Function

    End Class

End Namespace
