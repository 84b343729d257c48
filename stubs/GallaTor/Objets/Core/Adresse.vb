' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports System.Text
Imports GallaTor.Domain.Entities
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' A postal address (French layout: up to six lines, then the country) with its telephones, fax, mail and contact.
    ''' The parts are changed through the Set* methods; the *Formatted properties give ready-to-print texts, one
    ''' non-empty part a line.
    ''' </summary>
    <Serializable>
    Public Class Adresse
        Inherits SerializableObject
        Implements IAdresse

        Private _Destinataire1 As String
        Private _Destinataire2 As String
        Private _ComplementAdresse As String
        Private _AdresseVoie As String
        Private _DistributionSpeciale As String
        Private _CodePostal As String
        Private _Commune As String
        Private _Pays As String
        Private _Telephone1 As String
        Private _Telephone2 As String
        Private _Fax As String
        Private _Mail As String
        Private _NomContact As String

        ''' <summary>An empty address (every part an empty string).</summary>
        Public Sub New()
            MyBase.New()
            Clear()
        End Sub

        ''' <summary>A copy of the parts of <paramref name="adr"/> (an empty address when it is Nothing).</summary>
        Public Sub New(adr As IAdresse)
            Me.New()
            SetCompleteAdresse(adr)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private Sub Clear()
            _Destinataire1 = String.Empty
            _Destinataire2 = String.Empty
            _ComplementAdresse = String.Empty
            _AdresseVoie = String.Empty
            _DistributionSpeciale = String.Empty
            _CodePostal = String.Empty
            _Commune = String.Empty
            _Pays = String.Empty
            _Telephone1 = String.Empty
            _Telephone2 = String.Empty
            _Fax = String.Empty
            _Mail = String.Empty
            _NomContact = String.Empty
        End Sub

#Region "Serialization"

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_Destinataire1)
            writer.WriteOptimized(_Destinataire2)
            writer.WriteOptimized(_ComplementAdresse)
            writer.WriteOptimized(_AdresseVoie)
            writer.WriteOptimized(_DistributionSpeciale)
            writer.WriteOptimized(_CodePostal)
            writer.WriteOptimized(_Commune)
            writer.WriteOptimized(_Pays)
            writer.WriteOptimized(_Telephone1)
            writer.WriteOptimized(_Telephone2)
            writer.WriteOptimized(_Fax)
            writer.WriteOptimized(_Mail)
            writer.WriteOptimized(_NomContact)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _Destinataire1 = reader.ReadOptimizedString()
            _Destinataire2 = reader.ReadOptimizedString()
            _ComplementAdresse = reader.ReadOptimizedString()
            _AdresseVoie = reader.ReadOptimizedString()
            _DistributionSpeciale = reader.ReadOptimizedString()
            _CodePostal = reader.ReadOptimizedString()
            _Commune = reader.ReadOptimizedString()
            _Pays = reader.ReadOptimizedString()
            _Telephone1 = reader.ReadOptimizedString()
            _Telephone2 = reader.ReadOptimizedString()
            _Fax = reader.ReadOptimizedString()
            _Mail = reader.ReadOptimizedString()
            _NomContact = reader.ReadOptimizedString()
        End Sub

#End Region

#Region "Parts"

        Public ReadOnly Property Destinataire1 As String Implements IAdresse.Destinataire1
            Get
                Return _Destinataire1
            End Get
        End Property

        Public ReadOnly Property Destinataire2 As String Implements IAdresse.Destinataire2
            Get
                Return _Destinataire2
            End Get
        End Property

        Public ReadOnly Property ComplementAdresse As String Implements IAdresse.ComplementAdresse
            Get
                Return _ComplementAdresse
            End Get
        End Property

        Public ReadOnly Property AdresseVoie As String Implements IAdresse.AdresseVoie
            Get
                Return _AdresseVoie
            End Get
        End Property

        Public ReadOnly Property DistributionSpeciale As String Implements IAdresse.DistributionSpeciale
            Get
                Return _DistributionSpeciale
            End Get
        End Property

        Public ReadOnly Property CodePostal As String Implements IAdresse.CodePostal
            Get
                Return _CodePostal
            End Get
        End Property

        Public ReadOnly Property Commune As String Implements IAdresse.Commune
            Get
                Return _Commune
            End Get
        End Property

        Public ReadOnly Property Pays As String Implements IAdresse.Pays
            Get
                Return _Pays
            End Get
        End Property

        Public ReadOnly Property Telephone1 As String Implements IAdresse.Telephone1
            Get
                Return _Telephone1
            End Get
        End Property

        Public ReadOnly Property Telephone2 As String Implements IAdresse.Telephone2
            Get
                Return _Telephone2
            End Get
        End Property

        Public ReadOnly Property Fax As String Implements IAdresse.Fax
            Get
                Return _Fax
            End Get
        End Property

        Public ReadOnly Property Mail As String Implements IAdresse.Mail
            Get
                Return _Mail
            End Get
        End Property

        Public ReadOnly Property NomContact As String Implements IAdresse.NomContact
            Get
                Return _NomContact
            End Get
        End Property

        Public Sub SetDestinataire1(value As String)
            _Destinataire1 = Clean(value)
        End Sub

        Public Sub SetDestinataire2(value As String)
            _Destinataire2 = Clean(value)
        End Sub

        Public Sub SetComplementAdresse(value As String)
            _ComplementAdresse = Clean(value)
        End Sub

        Public Sub SetAdresseVoie(value As String)
            _AdresseVoie = Clean(value)
        End Sub

        Public Sub SetDistributionSpeciale(value As String)
            _DistributionSpeciale = Clean(value)
        End Sub

        Public Sub SetCodePostal(value As String)
            _CodePostal = Clean(value)
        End Sub

        Public Sub SetCommune(value As String)
            _Commune = Clean(value)
        End Sub

        Public Sub SetPays(value As String)
            _Pays = Clean(value)
        End Sub

        Public Sub SetTelephone1(value As String)
            _Telephone1 = Clean(value)
        End Sub

        Public Sub SetTelephone2(value As String)
            _Telephone2 = Clean(value)
        End Sub

        Public Sub SetFax(value As String)
            _Fax = Clean(value)
        End Sub

        Public Sub SetMail(value As String)
            _Mail = Clean(value)
        End Sub

        Public Sub SetNomContact(value As String)
            _NomContact = Clean(value)
        End Sub

        ''' <summary>Takes every part of <paramref name="adr"/> (empties the address when it is Nothing).</summary>
        Public Sub SetCompleteAdresse(adr As IAdresse)
            If adr Is Nothing Then
                Clear()
                Return
            End If
            SetDestinataire1(adr.Destinataire1)
            SetDestinataire2(adr.Destinataire2)
            SetComplementAdresse(adr.ComplementAdresse)
            SetAdresseVoie(adr.AdresseVoie)
            SetDistributionSpeciale(adr.DistributionSpeciale)
            SetCodePostal(adr.CodePostal)
            SetCommune(adr.Commune)
            SetPays(adr.Pays)
            SetTelephone1(adr.Telephone1)
            SetTelephone2(adr.Telephone2)
            SetFax(adr.Fax)
            SetMail(adr.Mail)
            SetNomContact(adr.NomContact)
        End Sub

        ''' <summary>A part is stored as given, Nothing as an empty string.</summary>
        Private Shared Function Clean(value As String) As String
            Return If(value, String.Empty)
        End Function

#End Region

#Region "Formatted texts"

        ''' <summary>Postal code and town on one line ("67000 STRASBOURG").</summary>
        Public ReadOnly Property CodePostalCommune As String
            Get
                Return JoinNonEmpty(" ", _CodePostal, _Commune)
            End Get
        End Property

        Public ReadOnly Property Telephone1Formatted As String
            Get
                Return FormatPhone(_Telephone1)
            End Get
        End Property

        Public ReadOnly Property Telephone2Formatted As String
            Get
                Return FormatPhone(_Telephone2)
            End Get
        End Property

        Public ReadOnly Property FaxFormatted As String
            Get
                Return FormatPhone(_Fax)
            End Get
        End Property

        ''' <summary>The telephones on one line ("Tél. : 03 88 00 00 00 / 06 00 00 00 00"), empty when there is none.</summary>
        Public ReadOnly Property TelephonesFormatted As String Implements IAdresse.TelephonesFormatted
            Get
                Dim phones As String = JoinNonEmpty(" / ", Telephone1Formatted, Telephone2Formatted)
                Return If(phones.Length = 0, String.Empty, "Tél. : " & phones)
            End Get
        End Property

        ''' <summary>The telephones and the fax on one line, empty when there is none.</summary>
        Public ReadOnly Property TelephonesFaxFormatted As String Implements IAdresse.TelephonesFaxFormatted
            Get
                Dim fax As String = FaxFormatted
                Return JoinNonEmpty(" - ", TelephonesFormatted, If(fax.Length = 0, String.Empty, "Fax : " & fax))
            End Get
        End Property

        ''' <summary>The address lines without the recipients (complement, street, special distribution, postal code and town).</summary>
        Public ReadOnly Property AdresseSeuleFormatted As String
            Get
                Return JoinLines(_ComplementAdresse, _AdresseVoie, _DistributionSpeciale, CodePostalCommune)
            End Get
        End Property

        ''' <summary>The whole postal address: recipients, then the address lines.</summary>
        Public ReadOnly Property AdresseCompleteFormatted As String
            Get
                Return JoinLines(_Destinataire1, _Destinataire2, AdresseSeuleFormatted)
            End Get
        End Property

        ''' <summary>The whole postal address, then the country.</summary>
        Public ReadOnly Property AdresseCompleteAvecPaysFormatted As String
            Get
                Return JoinLines(AdresseCompleteFormatted, _Pays)
            End Get
        End Property

        ''' <summary>The whole postal address, then the telephones and fax.</summary>
        Public ReadOnly Property AdresseCompleteTelFaxFormatted As String
            Get
                Return JoinLines(AdresseCompleteFormatted, TelephonesFaxFormatted)
            End Get
        End Property

        ''' <summary>The whole postal address, the country, then the telephones and fax.</summary>
        Public ReadOnly Property AdresseCompleteAvecPaysTelFaxFormatted As String Implements IAdresse.AdresseCompleteAvecPaysTelFaxFormatted
            Get
                Return JoinLines(AdresseCompleteAvecPaysFormatted, TelephonesFaxFormatted)
            End Get
        End Property

        ''' <summary>True when the other address has the same postal parts (recipients, lines, postal code, town, country; case and surrounding spaces ignored).</summary>
        Public Function CompareAdresse(otherAdresse As IAdresse) As Boolean Implements IAdresse.CompareAdresse
            If otherAdresse Is Nothing Then Return False
            Return SamePart(_Destinataire1, otherAdresse.Destinataire1) AndAlso
                   SamePart(_Destinataire2, otherAdresse.Destinataire2) AndAlso
                   SamePart(_ComplementAdresse, otherAdresse.ComplementAdresse) AndAlso
                   SamePart(_AdresseVoie, otherAdresse.AdresseVoie) AndAlso
                   SamePart(_DistributionSpeciale, otherAdresse.DistributionSpeciale) AndAlso
                   SamePart(_CodePostal, otherAdresse.CodePostal) AndAlso
                   SamePart(_Commune, otherAdresse.Commune) AndAlso
                   SamePart(_Pays, otherAdresse.Pays)
        End Function

        Public Overrides Function ToString() As String
            Return AdresseCompleteAvecPaysFormatted
        End Function

        Private Shared Function SamePart(a As String, b As String) As Boolean
            Return String.Equals(If(a, String.Empty).Trim(), If(b, String.Empty).Trim(), StringComparison.CurrentCultureIgnoreCase)
        End Function

        Private Shared Function JoinNonEmpty(separator As String, ParamArray parts As String()) As String
            Return String.Join(separator, parts.Select(Function(p) If(p, String.Empty).Trim()).Where(Function(p) p.Length > 0))
        End Function

        Private Shared Function JoinLines(ParamArray parts As String()) As String
            Return String.Join(Environment.NewLine, parts.Select(Function(p) If(p, String.Empty).Trim()).Where(Function(p) p.Length > 0))
        End Function

        ''' <summary>A French number of ten digits is written in pairs ("0388123456" gives "03 88 12 34 56"); other texts stay as they are.</summary>
        Private Shared Function FormatPhone(value As String) As String
            Dim s As String = If(value, String.Empty).Trim()
            Dim digits As String = New String(s.Where(Function(c) Char.IsDigit(c)).ToArray())
            If digits.Length = 10 AndAlso s.All(Function(c) Char.IsDigit(c) OrElse c = " "c OrElse c = "."c OrElse c = "-"c) Then
                Dim sb As New StringBuilder()
                For i As Integer = 0 To 8 Step 2
                    If sb.Length > 0 Then sb.Append(" "c)
                    sb.Append(digits, i, 2)
                Next
                Return sb.ToString()
            End If
            Return s
        End Function

#End Region

    End Class

End Namespace
