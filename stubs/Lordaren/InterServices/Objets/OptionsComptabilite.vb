' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' Options of an accounting set-up in force from a date (table interservices.options_comptabilite):
    ''' target accounting software, bank details printed on the reports, Octagri prefix.
    ''' </summary>
    <Serializable>
    Public Class OptionsComptabilite

        Friend Sub New(codeComptabilite As String, row As DataRow)
            Me.CodeComptabilite = codeComptabilite
            If row Is Nothing Then Return
            DateDebutValidite = InterServicesDb.DateValue(row, "dtdebvalidite")
            EstComptabiliteMuse = InterServicesDb.Flag(row, "estcomptabilitemuse")
            EstComptabiliteQualiac = InterServicesDb.Flag(row, "estcomptabilitequaliac")
            Iban = InterServicesDb.Text(row, "iban")
            Bic = InterServicesDb.Text(row, "bic")
            DomiciliationRib = InterServicesDb.Text(row, "domiciliationrib")
            ReleveIdentiteBancaire = InterServicesDb.Text(row, "releveidentitebancaire")
            OrdreCheque = InterServicesDb.Text(row, "ordrecheque")
            OctagriPrefixeCodeExterne = InterServicesDb.Text(row, "octagriprefixecodeexterne")
        End Sub

        Public ReadOnly Property CodeComptabilite As String
        ''' <summary>Start of validity of these options; Nothing for the blank options given when none is in force.</summary>
        Public ReadOnly Property DateDebutValidite As DateOnly?
        Public ReadOnly Property EstComptabiliteMuse As Boolean
        Public ReadOnly Property EstComptabiliteQualiac As Boolean
        Public ReadOnly Property Iban As String = String.Empty
        Public ReadOnly Property Bic As String = String.Empty
        Public ReadOnly Property DomiciliationRib As String = String.Empty
        Public ReadOnly Property ReleveIdentiteBancaire As String = String.Empty
        Public ReadOnly Property OrdreCheque As String = String.Empty
        Public ReadOnly Property OctagriPrefixeCodeExterne As String = String.Empty

    End Class

End Namespace
