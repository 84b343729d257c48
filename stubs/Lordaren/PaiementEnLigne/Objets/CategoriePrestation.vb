' Stand-in for the product's Lordaren.PaiementEnLigne module (online payment): only the members Lordaren.Facturation calls.
' Its service categories are the billing categories of an organisation (rows of dbo.fac_categorie_prestations).
Imports Microsoft.Data.SqlClient

Namespace Lordaren.PaiementEnLigne.Objets

    ''' <summary>A category of services offered for online payment by an organisation.</summary>
    <Serializable>
    Public Class CategoriePrestation

        Public Sub New(idCategorie As String, codeOrganisme As String, libelleCategorie As String, Optional prefixeCategorieOctagri As String = Nothing)
            If String.IsNullOrWhiteSpace(idCategorie) Then Throw New ArgumentException("Le code de la catégorie est obligatoire.", NameOf(idCategorie))
            Me.IdCategorie = idCategorie.Trim()
            Me.CodeOrganisme = If(codeOrganisme, String.Empty).Trim()
            Me.LibelleCategorie = If(libelleCategorie, String.Empty).Trim()
            Me.PrefixeCategorieOctagri = If(prefixeCategorieOctagri, String.Empty).Trim()
        End Sub

        ''' <summary>Code of the category (5 characters at most).</summary>
        Public ReadOnly Property IdCategorie As String
        Public ReadOnly Property CodeOrganisme As String
        Public ReadOnly Property LibelleCategorie As String
        Public ReadOnly Property PrefixeCategorieOctagri As String

        ''' <summary>The category of that code of the organisation; Nothing when there is none.</summary>
        Public Shared Function Load(codeOrganisme As String, idCategorie As String) As CategoriePrestation
            If String.IsNullOrWhiteSpace(codeOrganisme) OrElse String.IsNullOrWhiteSpace(idCategorie) Then Return Nothing
            Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            Dim table As DataTable = worker.GetDataTable(Nothing, CommandType.Text,
                "SELECT idcategorie, cdorganisme, libcategorie, prefixecategorieoctagri FROM dbo.fac_categorie_prestations " &
                "WHERE cdorganisme = @cdorganisme AND idcategorie = @idcategorie",
                New SqlParameter("@cdorganisme", codeOrganisme.Trim()), New SqlParameter("@idcategorie", idCategorie.Trim()))
            If table Is Nothing OrElse table.Rows.Count = 0 Then Return Nothing
            Dim row As DataRow = table.Rows(0)
            Return New CategoriePrestation(row("idcategorie").ToString(), row("cdorganisme").ToString(), If(row.IsNull("libcategorie"), Nothing, row("libcategorie").ToString()),
                                           If(row.IsNull("prefixecategorieoctagri"), Nothing, row("prefixecategorieoctagri").ToString()))
        End Function

        Public Overrides Function ToString() As String
            Return IdCategorie & " - " & LibelleCategorie
        End Function

    End Class

End Namespace
