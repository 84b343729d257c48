Imports Lordaren.Core.Objets

Namespace Objets
    ''' <summary>
    ''' Construction de la séquence (chiffres seuls) du code barre d'une cotisation, selon la version du code barre.
    ''' </summary>
    ''' <remarks>
    ''' Séquences produites :
    ''' <list type="bullet">
    ''' <item>NonDefini : chaîne vide (pas de code barre) ;</item>
    ''' <item>NoVersion : identifiant de la cotisation sur 10 chiffres ;</item>
    ''' <item>SansArticleFacultatif : "1", campagne (2), identifiant (10), montant obligatoire en centimes (9), clé (2) ;</item>
    ''' <item>AvecArticleFacultatif : "2", campagne (2), identifiant (10), montant obligatoire (9), montant facultatif (9), clé (2).</item>
    ''' </list>
    ''' La clé est 97 moins le reste de la division par 97 des chiffres qui précèdent, sur deux chiffres. Un montant
    ''' négatif est écrit 0 (rien à payer).
    ''' </remarks>
    Public NotInheritable Class CodeBarreCotisationHelper

        Private Sub New()
        End Sub

        Public Shared Function BuildSequenceCodeBarre(ByVal elements As CodeBarreCotisationElements) As String
            ArgumentNullException.ThrowIfNull(elements)
            Select Case elements.Version
                Case CodeBarreCotisationVersion.NonDefini
                    Return String.Empty
                Case CodeBarreCotisationVersion.NoVersion
                    Return FormatEntier(elements.IdComplementCotisation, 10)
                Case CodeBarreCotisationVersion.SansArticleFacultatif
                    Return AjouterCle("1" & elements.CodeAnnee & FormatEntier(elements.IdComplementCotisation, 10) &
                                      FormatMontant(elements.TotalTtcSansFacultatif))
                Case CodeBarreCotisationVersion.AvecArticleFacultatif
                    Return AjouterCle("2" & elements.CodeAnnee & FormatEntier(elements.IdComplementCotisation, 10) &
                                      FormatMontant(elements.TotalTtcSansFacultatif) & FormatMontant(elements.TotalTtcFacultatifSeul))
                Case Else
                    Throw New InvalidOperationException(String.Format(Globalization.CultureInfo.InvariantCulture, "La version de code barre <{0}> n'est pas prise en charge.", elements.Version))
            End Select
        End Function

        Private Shared Function FormatEntier(ByVal valeur As Long, ByVal longueur As Integer) As String
            If valeur < 0 Then Throw New ArgumentOutOfRangeException(NameOf(valeur), valeur, "Valeur négative dans un code barre.")
            Dim s As String = valeur.ToString(Globalization.CultureInfo.InvariantCulture)
            If s.Length > longueur Then Throw New ArgumentOutOfRangeException(NameOf(valeur), valeur, "Valeur trop longue pour le code barre.")
            Return s.PadLeft(longueur, "0"c)
        End Function

        ''' <summary>Montant en centimes sur 9 chiffres, par exemple 125,5 donne "000012550".</summary>
        Private Shared Function FormatMontant(ByVal montant As Decimal) As String
            If montant < 0D Then montant = 0D
            Return FormatEntier(CLng(Math.Round(montant * 100D, 0, MidpointRounding.AwayFromZero)), 9)
        End Function

        Private Shared Function AjouterCle(ByVal chiffres As String) As String
            Dim reste As Integer = 0
            For Each c As Char In chiffres
                reste = (reste * 10 + (AscW(c) - AscW("0"c))) Mod 97
            Next
            Return chiffres & (97 - reste).ToString("00", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
