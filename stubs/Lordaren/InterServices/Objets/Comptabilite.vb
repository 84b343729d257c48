' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Imports System.Collections.Concurrent

Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' Accounting set-up (table interservices.comptabilite); its options by date are in
    ''' interservices.options_comptabilite.
    ''' </summary>
    <Serializable>
    Public Class Comptabilite

        Private Shared ReadOnly _Cache As New ConcurrentDictionary(Of String, Comptabilite)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(row As DataRow)
            IdComptabilite = InterServicesDb.Text(row, "cdcomptabilite")
            Libelle = InterServicesDb.Text(row, "libelle")
            DateDebutValidite = If(InterServicesDb.DateValue(row, "dtdebutvalidite"), DateOnly.MinValue)
        End Sub

        ''' <summary>Accounting code (5 characters).</summary>
        Public ReadOnly Property IdComptabilite As String
        Public ReadOnly Property Libelle As String
        ''' <summary>Date from which the set-up is in use.</summary>
        Public ReadOnly Property DateDebutValidite As DateOnly

        ''' <summary>The options in force on <paramref name="dtValidite"/>: the ones whose start is the latest on or before it. Blank options (nothing set) when none is in force.</summary>
        Public Function GetOptions(dtValidite As DateOnly) As OptionsComptabilite
            Dim table = InterServicesDb.Query(
                "SELECT * FROM interservices.options_comptabilite WHERE cdcomptabilite = @cdcomptabilite AND dtdebvalidite <= @dtvalidite ORDER BY dtdebvalidite DESC LIMIT 1",
                InterServicesDb.Param("@cdcomptabilite", IdComptabilite),
                InterServicesDb.Param("@dtvalidite", dtValidite.ToDateTime(TimeOnly.MinValue)))
            Return New OptionsComptabilite(IdComptabilite, If(table.Rows.Count > 0, table.Rows(0), Nothing))
        End Function

        Public Function GetOptions(dtValidite As Date) As OptionsComptabilite
            Return GetOptions(DateOnly.FromDateTime(dtValidite))
        End Function

        ''' <summary>The set-up of that code, Nothing when there is none.</summary>
        Public Shared Function GetComptabilite(cdComptabilite As String) As Comptabilite
            If String.IsNullOrWhiteSpace(cdComptabilite) Then Return Nothing
            Dim code = cdComptabilite.Trim()
            Dim found As Comptabilite = Nothing
            If _Cache.TryGetValue(code, found) Then Return found
            Dim table = InterServicesDb.Query("SELECT * FROM interservices.comptabilite WHERE cdcomptabilite = @cdcomptabilite",
                                              InterServicesDb.Param("@cdcomptabilite", code))
            If table.Rows.Count = 0 Then Return Nothing
            found = New Comptabilite(table.Rows(0))
            _Cache(code) = found
            Return found
        End Function

        Public Shared Function ComptabiliteExists(cdCompta As String) As Boolean
            Return GetComptabilite(cdCompta) IsNot Nothing
        End Function

        ''' <summary>Forgets the set-ups read so far (they are read again on next use).</summary>
        Public Shared Sub ClearCache()
            _Cache.Clear()
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, Comptabilite)
            Return other IsNot Nothing AndAlso String.Equals(other.IdComptabilite, IdComptabilite, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return StringComparer.OrdinalIgnoreCase.GetHashCode(If(IdComptabilite, String.Empty))
        End Function

        Public Overrides Function ToString() As String
            Return IdComptabilite & " - " & Libelle
        End Function

    End Class

End Namespace
