' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports Lordaren.Core.Entities

Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' A tiers (customer, holder, farm...) of the shared tiers base (table interservices.tiers):
    ''' names, main address, mail and invoicing addresses, activity period and Octagri code.
    ''' Loaded through an <see cref="ITiersLoader"/>.
    ''' </summary>
    <Serializable>
    Public Class Tiers
        Inherits Lordaren.Core.Objets.BaseLordarenDataEntity
        Implements GallaTor.Domain.Entities.IAdresse

        Protected Sub New()
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Consultation)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(NumeroTiers)
            For Each v In TextValues()
                writer.WriteOptimized(If(v, String.Empty))
            Next
            writer.WriteOptimized(DateDebutActivite)
            writer.WriteOptimized(DateFinActivite)
            writer.WriteObject(AdresseCourrier)
            writer.WriteObject(AdresseFacturation)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            NumeroTiers = CType(reader.ReadObject(), IdentifiantTiers)
            Dim v(TextValues().Length - 1) As String
            For i = 0 To v.Length - 1
                v(i) = reader.ReadOptimizedString()
            Next
            TiersUniqueId = v(0) : Denomination = v(1) : DenominationCourte = v(2) : Destinataire1 = v(3) : Destinataire2 = v(4)
            ComplementAdresse = v(5) : AdresseVoie = v(6) : DistributionSpeciale = v(7) : CodePostal = v(8) : Commune = v(9)
            Pays = v(10) : Telephone1 = v(11) : Telephone2 = v(12) : Fax = v(13) : Mail = v(14) : NomContact = v(15)
            CodeOctagri = v(16) : NomAgentCL = v(17)
            DateDebutActivite = reader.ReadOptimizedDateOnly()
            DateFinActivite = reader.ReadOptimizedDateOnly()
            AdresseCourrier = CType(reader.ReadObject(), GallaTor.Objets.Core.Adresse)
            AdresseFacturation = CType(reader.ReadObject(), GallaTor.Objets.Core.Adresse)
        End Sub

        ' The text fields, in the order they are serialized.
        Private Function TextValues() As String()
            Return {TiersUniqueId, Denomination, DenominationCourte, Destinataire1, Destinataire2, ComplementAdresse, AdresseVoie,
                    DistributionSpeciale, CodePostal, Commune, Pays, Telephone1, Telephone2, Fax, Mail, NomContact, CodeOctagri, NomAgentCL}
        End Function

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Tiers"
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return String.Concat(FormattedNumeroTiers, " ", Denomination).Trim()
            End Get
        End Property

        ''' <summary>Builds the tiers from a row of interservices.tiers.</summary>
        Protected Friend Sub New(row As DataRow)
            Me.New()
            Dim typeTiers = CType(CInt(row("typetiers")), TypeTiersEnum)
            NumeroTiers = New IdentifiantTiers(InterServicesDb.Text(row, "numerotiers"), typeTiers, InterServicesDb.TextOrNothing(row, "numdetenteur"))
            TiersUniqueId = InterServicesDb.Text(row, "uniqueid")
            If TiersUniqueId.Length = 0 Then TiersUniqueId = String.Concat(CInt(typeTiers), "/", NumeroTiers.Numero, "/", NumeroTiers.NumeroDetenteur)
            Denomination = InterServicesDb.Text(row, "denomination")
            DenominationCourte = InterServicesDb.Text(row, "denominationcourte")
            If DenominationCourte.Length = 0 Then DenominationCourte = Denomination
            Destinataire1 = InterServicesDb.Text(row, "destinataire1")
            If Destinataire1.Length = 0 Then Destinataire1 = Denomination
            Destinataire2 = InterServicesDb.Text(row, "destinataire2")
            ComplementAdresse = InterServicesDb.Text(row, "complementadresse")
            AdresseVoie = InterServicesDb.Text(row, "adressevoie")
            DistributionSpeciale = InterServicesDb.Text(row, "distributionspeciale")
            CodePostal = InterServicesDb.Text(row, "codepostal")
            Commune = InterServicesDb.Text(row, "commune")
            Pays = InterServicesDb.Text(row, "pays")
            Telephone1 = InterServicesDb.Text(row, "telephone1")
            Telephone2 = InterServicesDb.Text(row, "telephone2")
            Fax = InterServicesDb.Text(row, "fax")
            Mail = InterServicesDb.Text(row, "mail")
            NomContact = InterServicesDb.Text(row, "nomcontact")
            CodeOctagri = InterServicesDb.Text(row, "codeoctagri")
            NomAgentCL = InterServicesDb.Text(row, "nomagentcl")
            DateDebutActivite = If(InterServicesDb.DateValue(row, "dtdebutactivite"), DateOnly.MinValue)
            DateFinActivite = If(InterServicesDb.DateValue(row, "dtfinactivite"), DateOnly.MinValue)
        End Sub

#Region "Identity"
        Public Property NumeroTiers As IdentifiantTiers
        ''' <summary>Key of the tiers in the shared base (column uniqueid, else type/number/holder).</summary>
        Public Property TiersUniqueId As String = String.Empty

        Public ReadOnly Property FormattedNumeroTiers As String
            Get
                Return If(NumeroTiers Is Nothing, String.Empty, NumeroTiers.IdentifiantTiersFormatted)
            End Get
        End Property

        Public Property Denomination As String = String.Empty
        Public Property DenominationCourte As String = String.Empty

        Public ReadOnly Property DenominationTiers As String
            Get
                Return Denomination
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers As String
            Get
                Return DenominationCourte
            End Get
        End Property

        Public Property CodeOctagri As String = String.Empty
        ''' <summary>Name of the field agent (printed on the unpaid invoices list of an EDE).</summary>
        Public Property NomAgentCL As String = String.Empty
        ''' <summary>Start of activity; DateOnly.MinValue when unknown.</summary>
        Public Property DateDebutActivite As DateOnly
        ''' <summary>End of activity; DateOnly.MinValue while active.</summary>
        Public Property DateFinActivite As DateOnly

        ''' <summary>Active on <paramref name="dt"/>: started on or before it and not ended before it.</summary>
        Public Function EstActifA(dt As DateOnly) As Boolean
            Return DateDebutActivite <= dt AndAlso (DateFinActivite = DateOnly.MinValue OrElse DateFinActivite >= dt)
        End Function

        Public ReadOnly Property EstActif As Boolean
            Get
                Return EstActifA(DateOnly.FromDateTime(Date.Today))
            End Get
        End Property

        ''' <summary>Department of the tiers number (cheptel numbers start with it).</summary>
        Public ReadOnly Property Departement As GallaTor.Objets.References.Departement
            Get
                Return If(NumeroTiers Is Nothing, Nothing, NumeroTiers.ToDepartement())
            End Get
        End Property
#End Region

#Region "Main address (IAdresse)"
        Public Property Destinataire1 As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Destinataire1
        Public Property Destinataire2 As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Destinataire2
        Public Property ComplementAdresse As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.ComplementAdresse
        Public Property AdresseVoie As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.AdresseVoie
        Public Property DistributionSpeciale As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.DistributionSpeciale
        Public Property CodePostal As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.CodePostal
        Public Property Commune As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Commune
        Public Property Pays As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Pays
        Public Property Telephone1 As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Telephone1
        Public Property Telephone2 As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Telephone2
        Public Property Fax As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Fax
        Public Property Mail As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.Mail
        Public Property NomContact As String = String.Empty Implements GallaTor.Domain.Entities.IAdresse.NomContact

        Public ReadOnly Property Telephone1Formatted As String
            Get
                Return InterServicesDb.FormatTelephone(Telephone1)
            End Get
        End Property

        Public ReadOnly Property Telephone2Formatted As String
            Get
                Return InterServicesDb.FormatTelephone(Telephone2)
            End Get
        End Property

        Public ReadOnly Property FaxFormatted As String
            Get
                Return InterServicesDb.FormatTelephone(Fax)
            End Get
        End Property

        Public ReadOnly Property TelephonesFormatted As String Implements GallaTor.Domain.Entities.IAdresse.TelephonesFormatted
            Get
                Return String.Join(" - ", {Telephone1Formatted, Telephone2Formatted}.Where(Function(s) s.Length > 0))
            End Get
        End Property

        Public ReadOnly Property TelephonesFaxFormatted As String Implements GallaTor.Domain.Entities.IAdresse.TelephonesFaxFormatted
            Get
                Dim fx = FaxFormatted
                Return If(fx.Length = 0, TelephonesFormatted, String.Join(" - ", {TelephonesFormatted, "Fax " & fx}.Where(Function(s) s.Length > 0)))
            End Get
        End Property

        Private Function Lignes(avecPays As Boolean) As IEnumerable(Of String)
            Dim l As New List(Of String) From {Destinataire1, Destinataire2, ComplementAdresse, AdresseVoie, DistributionSpeciale,
                                                String.Join(" ", {CodePostal, Commune}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))}
            If avecPays Then l.Add(Pays)
            Return l.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Select(Function(s) s.Trim())
        End Function

        ''' <summary>The address lines (recipient to town), one a line.</summary>
        Public ReadOnly Property AdresseCompleteFormatted As String
            Get
                Return String.Join(Environment.NewLine, Lignes(False))
            End Get
        End Property

        Public ReadOnly Property AdresseCompleteAvecPaysFormatted As String
            Get
                Return String.Join(Environment.NewLine, Lignes(True))
            End Get
        End Property

        Public ReadOnly Property AdresseCompleteAvecPaysTelFaxFormatted As String Implements GallaTor.Domain.Entities.IAdresse.AdresseCompleteAvecPaysTelFaxFormatted
            Get
                Dim tel = TelephonesFaxFormatted
                Return If(tel.Length = 0, AdresseCompleteAvecPaysFormatted, AdresseCompleteAvecPaysFormatted & Environment.NewLine & tel)
            End Get
        End Property

        Public Function CompareAdresse(otherAdresse As GallaTor.Domain.Entities.IAdresse) As Boolean Implements GallaTor.Domain.Entities.IAdresse.CompareAdresse
            If otherAdresse Is Nothing Then Return False
            Return String.Equals(Destinataire1, otherAdresse.Destinataire1) AndAlso String.Equals(Destinataire2, otherAdresse.Destinataire2) _
                AndAlso String.Equals(ComplementAdresse, otherAdresse.ComplementAdresse) AndAlso String.Equals(AdresseVoie, otherAdresse.AdresseVoie) _
                AndAlso String.Equals(DistributionSpeciale, otherAdresse.DistributionSpeciale) AndAlso String.Equals(CodePostal, otherAdresse.CodePostal) _
                AndAlso String.Equals(Commune, otherAdresse.Commune) AndAlso String.Equals(Pays, otherAdresse.Pays)
        End Function
#End Region

#Region "Other addresses"
        ''' <summary>Address for mail (row of interservices.tiers_adresse of type 'C'), else the main address.</summary>
        Public Property AdresseCourrier As GallaTor.Objets.Core.Adresse
        ''' <summary>Address for invoices (row of interservices.tiers_adresse of type 'F'), else the mail address.</summary>
        Public Property AdresseFacturation As GallaTor.Objets.Core.Adresse
#End Region

        ''' <summary>The Octagri company of the tiers (by its Octagri code), Nothing without code.</summary>
        Public ReadOnly Property EntrepriseOctagri As Lordaren.Octagri.Objets.EntrepriseOctagri
            Get
                If String.IsNullOrEmpty(CodeOctagri) Then Return Nothing
                Return Lordaren.Octagri.Objets.EntrepriseOctagri.LoadCodeOctagri(CodeOctagri)
            End Get
        End Property

        ''' <summary>"number denomination" (the invoice file names use it with spaces removed).</summary>
        Public Overrides Function ToString() As String
            Return IdentiteEntiteMetier
        End Function

    End Class

End Namespace
