Imports GallaTor.Extensions
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Process.Export
Imports Lordaren.InterServices.Objets

Namespace Objets

    ''' <summary>
    ''' Billing settings read from the general parameters. Build them with NewInstance, which fails
    ''' at once on an invalid A.T.M. placement or an over-long line.
    ''' </summary>
    Public Class ParamCvo

#Region " Champs "

        ''' <summary>
        ''' Suffixe "exercice" de la facturation en TEXTE.
        ''' </summary>
        Public SuffixeFactCie As String

        ''' <summary>
        ''' User de la facturation en TEXTE.
        ''' </summary>
        Public UserFactCie As String

        ''' <summary>
        ''' Place de la mention obligatoire A.T.M..
        ''' </summary>
        Public MentionAtmPlace As TypeLigneExportOctagri

        ''' <summary>
        ''' Date de démarrage de la facturation QUALIAC.
        ''' </summary>
        Public DateDebutQualiac As DateOnly

        ''' <summary>
        ''' Le NON nombre de lignes pour la mention obligatoire A.T.M (c'est un décompte!).
        ''' </summary>
        Public MentionAtmNbLigne As Integer

        ''' <summary>
        ''' Les libellés N° / Lib de lignes pour la mention obligatoire A.T.M.
        ''' </summary>
        Public MentionAtm As Dictionary(Of Integer, String)

#End Region

#Region " New "
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Créer une instance de <see cref="ParamCvo"/> à partir des valeurs de paramètres généraux.
        ''' </summary>
        ''' <returns>Une instance de <see cref="ParamCvo"/> initialisée à partir des valeurs de la base de données.</returns>
        ''' <exception cref="InvalidOperationException">Si <see cref="MentionAtmPlace"/> n'est pas valorisé avec une valeur associée à <see cref="TypeLigneExportOctagri.Entete"/> ou <see cref="TypeLigneExportOctagri.Pied"/> (paramètre fonctionnel).</exception>
        Public Shared Function NewInstance() As ParamCvo
            ' instance vide
            Dim inst As New ParamCvo

            With inst
                ' Suffixe "exercice" de la facturation
                .SuffixeFactCie = RefParamDivers.GetTexteParam("SUFFIXE_FACT_CIE")
                ' User de la facturation
                .UserFactCie = RefParamDivers.GetTexteParam("USER_FACT_CIE")
                ' Place de la mention obligatoire A.T.M.
                Dim placeAtm As String = RefParamDivers.GetTexteParam("MENTION_ATM_PLACE")
                ' Only "CE" and "CP" are accepted. Any other value, including an empty one,
                ' throws, so a bad setting is found before export.
                Select Case placeAtm
                    Case "CE" ' C(olonne A) avec E
                        .MentionAtmPlace = TypeLigneExportOctagri.Entete
                    Case "CP" ' C(olonne A) avec P
                        .MentionAtmPlace = TypeLigneExportOctagri.Pied
                    Case Else
                        Throw New InvalidOperationException("Le paramètre général de place de la mention obligatoire A.T.M <'{0}'> n'est pas valide. Veuillez le corriger dans les paramètres généraux.".ToFormatInvariant(placeAtm))
                End Select
                ' Dates de démarrage de la facturation en mode QUALIAC
                .DateDebutQualiac = RefParamDivers.GetDateOnlyParam("DT_QUALIAC_DEMARRAGE").Value
                ' Le NON nb de lignes pour la mention obligatoire A.T.M
                .MentionAtmNbLigne = RefParamDivers.GetNombreParam("MENTION_ATM_NB_LIG").Value
                ' Les instructions pour la mention obligatoire A.T.M
                '  valeur par défaut
                .MentionAtm = New Dictionary(Of Integer, String)
                ' With MentionAtmNbLigne at 0 or below, the dictionary stays empty but is never
                ' Nothing.
                If .HasMentionAtm Then
                    ' Keys run from 1 to the count. For example, a count of 3 reads
                    ' MENTION_ATM_L1, L2 and L3 and stores them under keys 1, 2 and 3.
                    For ii As Integer = 1 To .MentionAtmNbLigne
                        Dim mentionAtmInstruction As String = RefParamDivers.GetTexteParam("MENTION_ATM_L{0}".ToFormatInvariant(ii))
                        ' contrôle de longueur (50 caractères max)
                        If mentionAtmInstruction.Length > 50 Then
                            ' Exactly 50 characters is accepted. A 51-character line throws, with
                            ' the parameter number and actual length in the message.
                            Throw New InvalidOperationException("Le commentaire de mention A.T.M issus du paramètre <MENTION_ATM_L{0}> a une longeur de {1} caractères, ce qui dépasse la limite fixée à 50 caratères maximum. Veuillez corriger ce commentaire dans les paramètres généraux.".ToFormatInvariant(ii, mentionAtmInstruction.Length))
                        End If
                        ' addition au dico
                        .MentionAtm.Add(ii, mentionAtmInstruction)
                    Next
                End If
            End With
            Return inst

        End Function
#End Region

#Region " Propriétés "
        ''' <summary>
        ''' Indicateur "mention A.T.M autorisée" sur les factures CVO
        ''' </summary>
        Public ReadOnly Property HasMentionAtm As Boolean
            Get
                ' > Zéro = OK
                Return MentionAtmNbLigne > 0
            End Get
        End Property
#End Region

    End Class

End Namespace
