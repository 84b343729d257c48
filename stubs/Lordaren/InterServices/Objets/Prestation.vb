' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' A prestation as the other services see it: its id and organisation (read from the
    ''' billing module's table dbo.fac_prestations).
    ''' </summary>
    <Serializable>
    Public Class Prestation

        Public Sub New(idPrestation As Integer, codeOrganisme As String)
            Me.IdPrestation = idPrestation
            Me.CodeOrganisme = If(codeOrganisme, String.Empty).Trim()
        End Sub

        Public ReadOnly Property IdPrestation As Integer
        Public ReadOnly Property CodeOrganisme As String
        Public Property CodePrestation As String = String.Empty
        Public Property Libelle As String = String.Empty

        Public ReadOnly Property Organisme As Organisme
            Get
                Return Global.Lordaren.InterServices.Objets.Organisme.GetOrganisme(CodeOrganisme)
            End Get
        End Property

        ''' <summary>The prestation of that id, Nothing when none.</summary>
        Public Shared Function GetPrestation(idPrestation As Integer) As Prestation
            Dim table = InterServicesDb.Query("SELECT idprestation, cdorganisme, codeprestation, libprestation FROM dbo.fac_prestations WHERE idprestation = @idprestation",
                                              InterServicesDb.Param("@idprestation", idPrestation))
            If table.Rows.Count = 0 Then Return Nothing
            Dim row = table.Rows(0)
            Return New Prestation(CInt(row("idprestation")), InterServicesDb.Text(row, "cdorganisme")) With {
                .CodePrestation = InterServicesDb.Text(row, "codeprestation"),
                .Libelle = InterServicesDb.Text(row, "libprestation")}
        End Function

        Public Overrides Function ToString() As String
            Return String.Concat(CodeOrganisme, " ", CodePrestation, " ", Libelle).Trim()
        End Function

    End Class

End Namespace
