' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Imports System.Collections.Concurrent

Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' Organisation (service) of the group (table interservices.organisme): names printed on the
    ''' reports, its accounting set-up and the codes the exports write.
    ''' </summary>
    <Serializable>
    Public Class Organisme

        Private Shared ReadOnly _Cache As New ConcurrentDictionary(Of String, Organisme)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(row As DataRow)
            IdOrganisme = InterServicesDb.Text(row, "cdorganisme")
            Libelle = InterServicesDb.Text(row, "libelle")
            LibelleLong = InterServicesDb.Text(row, "libellelong")
            If LibelleLong.Length = 0 Then LibelleLong = Libelle
            NomService = InterServicesDb.Text(row, "nomservice")
            CodeComptabilite = InterServicesDb.Text(row, "cdcomptabilite")
            EstEde = InterServicesDb.Flag(row, "estede")
            EstAtm = InterServicesDb.Flag(row, "estatm")
            EstGds = InterServicesDb.Flag(row, "estgds")
            PrefixeServiceOctagri = InterServicesDb.Text(row, "prefixeserviceoctagri")
            ServiceOctagri = InterServicesDb.Text(row, "serviceoctagri")
            IdentifiantChambreOctagri = InterServicesDb.Text(row, "identifiantchambreoctagri")
        End Sub

        ''' <summary>Organisation code (5 characters, e.g. "ATMRU").</summary>
        Public ReadOnly Property IdOrganisme As String
        Public ReadOnly Property Libelle As String
        Public ReadOnly Property LibelleLong As String
        ''' <summary>Name of the service printed under the logo of the reports.</summary>
        Public ReadOnly Property NomService As String
        ''' <summary>Code of its accounting set-up, empty when it has none.</summary>
        Public ReadOnly Property CodeComptabilite As String
        Public ReadOnly Property EstEde As Boolean
        Public ReadOnly Property EstAtm As Boolean
        Public ReadOnly Property EstGds As Boolean
        Public ReadOnly Property PrefixeServiceOctagri As String
        Public ReadOnly Property ServiceOctagri As String
        Public ReadOnly Property IdentifiantChambreOctagri As String

        Public ReadOnly Property HasComptabilite As Boolean
            Get
                Return Comptabilite IsNot Nothing
            End Get
        End Property

        ''' <summary>Its accounting set-up, Nothing when it has none.</summary>
        Public ReadOnly Property Comptabilite As Comptabilite
            Get
                Return Global.Lordaren.InterServices.Objets.Comptabilite.GetComptabilite(CodeComptabilite)
            End Get
        End Property

        ''' <summary>Name of its accounting set-up (printed as the heading of the reports), else its long name.</summary>
        Public ReadOnly Property LibelleComptabilite As String
            Get
                Dim compta = Comptabilite
                Return If(compta Is Nothing OrElse String.IsNullOrEmpty(compta.Libelle), LibelleLong, compta.Libelle)
            End Get
        End Property

        ''' <summary>The organisation of that code, Nothing when there is none.</summary>
        Public Shared Function GetOrganisme(cdOrganisme As String) As Organisme
            If String.IsNullOrWhiteSpace(cdOrganisme) Then Return Nothing
            Dim code = cdOrganisme.Trim()
            Dim found As Organisme = Nothing
            If _Cache.TryGetValue(code, found) Then Return found
            Dim table = InterServicesDb.Query("SELECT * FROM interservices.organisme WHERE cdorganisme = @cdorganisme",
                                              InterServicesDb.Param("@cdorganisme", code))
            If table.Rows.Count = 0 Then Return Nothing
            found = New Organisme(table.Rows(0))
            _Cache(code) = found
            Return found
        End Function

        Public Shared Function GetOrganisme(cdOrganisme As Object) As Organisme
            If cdOrganisme Is Nothing OrElse TypeOf cdOrganisme Is DBNull Then Return Nothing
            Return GetOrganisme(cdOrganisme.ToString())
        End Function

        Public Shared Function OrganismeExists(cdOrganisme As String) As Boolean
            Return GetOrganisme(cdOrganisme) IsNot Nothing
        End Function

        Public Shared Function OrganismeExists(cdOrganisme As Object) As Boolean
            Return GetOrganisme(cdOrganisme) IsNot Nothing
        End Function

        ''' <summary>Forgets the organisations read so far (they are read again on next use).</summary>
        Public Shared Sub ClearCache()
            _Cache.Clear()
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, Organisme)
            Return other IsNot Nothing AndAlso String.Equals(other.IdOrganisme, IdOrganisme, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(IdOrganisme, String.Empty))
        End Function

        Public Overrides Function ToString() As String
            Return IdOrganisme & " - " & Libelle
        End Function

    End Class

    ''' <summary>A list of organisations.</summary>
    <Serializable>
    Public Class OrganismeCollection
        Inherits System.Collections.ObjectModel.Collection(Of Organisme)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of Organisme))
            For Each o In items
                Add(o)
            Next
        End Sub

        ''' <summary>Every organisation of the table, by code.</summary>
        Public Shared Function LoadAll() As OrganismeCollection
            Dim col As New OrganismeCollection()
            Dim table = InterServicesDb.Query("SELECT cdorganisme FROM interservices.organisme ORDER BY cdorganisme")
            For Each row As DataRow In table.Rows
                Dim o = Organisme.GetOrganisme(InterServicesDb.Text(row, "cdorganisme"))
                If o IsNot Nothing Then col.Add(o)
            Next
            Return col
        End Function

    End Class

End Namespace
