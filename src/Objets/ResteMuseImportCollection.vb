Imports GallaTor.Objets.Core
Imports System.Text
Imports System.IO.Abstractions
Imports GallaTor.Objets.Core.SqlServer

Namespace Objets

	''' <summary>
	''' Collection sérialisable de <see cref="ResteMuseImport"/>
	''' </summary>
	<Serializable> _
	Public NotInheritable Class ResteMuseImportCollection
		Inherits BaseUpdatableDataEntityCollection(Of ResteMuseImport)

#Region "Constructeur"

		''' <summary>
		''' Constructeur
		''' </summary>
		Private Sub New()
		End Sub

#End Region
#Region "Implementation"

		''' <summary>
		''' DBWorker pour la mise à jour
		''' </summary>
		Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
			Get
				Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
			End Get
		End Property

#End Region
#Region "Sérialisation"

		'''<summary>
		''' Constructeur de désérialisation
		''' </summary>
		''' <param name="info">Flux de sérialisation</param>
		''' <param name="context">Contexte de sérialisation</param>
		''' <remarks></remarks>
		Private Sub New( info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext )
			MyBase.New( info, context )

		End Sub

		''' <summary>
		''' Données de sérialisation (géré par 'compilator')
		''' </summary>
		''' <param name="info">Flux de sérialisation</param>
		''' <param name="context">Contexte de sérialisation</param>
		<System.Security.SecurityCritical()> _
		Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)

			' Meme si IDeserializationCallback n'est pas implémentée et que le framework ne l'appellera pas,
			' il est recommandé d'appeler le parent dont les classes de base pourrait l'implémenter.
			MyBase.GetObjectData(info, context)

		End Sub

#End Region
#Region "Creation / Load"

		''' <summary>
		''' Créer une nouvelle instance de <see cref="ResteMuseImportCollection" />
		''' </summary>
		Public Shared Function NewInstance() As ResteMuseImportCollection
			Return New ResteMuseImportCollection
		End Function

		''' <summary>
		''' Créer une nouvelle instance de <see cref="ResteMuseImportCollection" /> et
		''' charger son contenu depuis une source de données.
		''' </summary>
		''' <param name="museFile">Chemin complet du reste à payer</param>
		Public Shared Function Load(ByVal museFile As IFileInfo) As ResteMuseImportCollection
			Return LoadAll(museFile, Nothing)
		End Function

		''' <summary>
		''' Créer une nouvelle instance de <see cref="ResteMuseImportCollection" /> et
		''' charger son contenu depuis une source de données.
		''' </summary>
		''' <param name="museFile">Chemin complet du reste à payer</param>
		''' <param name="handler">Delegate pour la gestion des événements émis par le processus d'importation</param>
		Public Shared Function Load(ByVal museFile As IFileInfo, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As ResteMuseImportCollection
			Return LoadAll(museFile, handler)
		End Function

		''' <summary>
		''' Copies the export to a file of the same name in the current directory, blanking
		''' semicolons inside the label zone. It then parses that copy as semicolon-separated text
		''' and fills a new collection from it. Returns Nothing when the parsed set holds no
		''' "ResteMuse" table.
		''' </summary>
		Private Shared Function LoadAll(ByVal museFile As IFileInfo, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As ResteMuseImportCollection

			ArgumentNullException.ThrowIfNull(museFile, "museFile")

			' Correction du délimiteur de champs, présent dans le libellé
			Dim fichierTemporaire As String = IO.Directory.GetCurrentDirectory & "\" & museFile.Name
			Dim ligne As String
			Dim numLigne As Integer = 0

			' Source and copy use the same encoding. The copy is opened without append, so a file
			' of that name already in the current directory is replaced.
			Using srNote As New IO.StreamReader(museFile.FullName, System.Text.Encoding.Default)
				Using swNote As New IO.StreamWriter(fichierTemporaire, False, System.Text.Encoding.Default)
					While srNote.EndOfStream = False
						ligne = srNote.ReadLine
						numLigne += 1

						' The first line is the header and is copied unchanged. Every later line
						' must be at least 78 characters long, or Substring throws. The 50
						' characters from offset 28 are the label zone, and each ";" there becomes
						' a space. Line length and the offsets after the zone stay the same, and
						' only real separators remain. Example: a label "A;B" in that zone is
						' written as "A B".
						If numLigne > 1 Then
							Dim txtTemp1 As String = ligne.Substring(0, 28)
							Dim txtTemp2 As String = ligne.Substring(28, 50)
							txtTemp2 = txtTemp2.Replace(";", " ")
							Dim txtTemp3 As String = ligne.Substring(78)
							ligne = txtTemp1 & txtTemp2 & txtTemp3
						End If

						swNote.WriteLine(ligne)

					End While

					swNote.Flush()

				End Using
			End Using

			Dim collDonnees As ResteMuseImportCollection = NewInstance()
			' Amounts are parsed with "." as the decimal separator whatever the current culture.
			' So "1234.50" gives 1234.50 instead of failing under a culture that uses a comma.
			Dim cultureUSNumberFormat As New Globalization.NumberFormatInfo
			cultureUSNumberFormat.NumberDecimalSeparator = "."
			cultureUSNumberFormat.CurrencyDecimalSeparator = "."

			' The handler is attached before Fill so it receives the import events, and detached
			' once the data set is released.
			BaseDataEntityCollection(Of ResteMuseImport).ConnectDataProcessingEvents(collDonnees, Nothing, handler)

			Using setDonnees As DataSet = GallaTor.Data.Common.TextToDataSet.Convert(fichierTemporaire, "ResteMuse", ";")

				Dim avecData As DataTable = setDonnees.Tables("ResteMuse")
				If avecData Is Nothing Then
					collDonnees = Nothing
				Else

					' Column lookup by name ignores case, so renaming a column to the same text
					' sets its exact case. Unguarded renames throw when the header is absent.
					' Guarded ones accept either of two spellings mapped to one name. A file
					' carrying both spellings would make the second rename throw, because column
					' names must stay unique in a table.
					With avecData
						'mise a jours du nom des colonnes : pour gerer le changement de structure
						.Columns("Etablissement").ColumnName = "Etablissement"
						.Columns("Comptabilite").ColumnName = "Comptabilite"
						.Columns("Exercice").ColumnName = "Exercice"
						.Columns("Code_journal").ColumnName = "CodeJournal"
						.Columns("Numero_de_brouilard").ColumnName = "NumBrouillard"
						.Columns("Mois_comptable").ColumnName = "MoisComptable"
						.Columns("Libelle_ecriture").ColumnName = "LibelleEcriture"
						.Columns("Compte_impute").ColumnName = "CompteImpute"
						.Columns("Libelle_du_compte").ColumnName = "LibelleCompte"
						If .Columns.Contains("Lettrage") Then .Columns("Lettrage").ColumnName = "Lettrage"
						If .Columns.Contains("Cle_de_lettrage") Then .Columns("Cle_de_lettrage").ColumnName = "Lettrage"
						.Columns("Nature_de_tiers").ColumnName = "NatureTiers"
						If .Columns.Contains("Code_tiers") Then .Columns("Code_tiers").ColumnName = "CodeTiers"
						If .Columns.Contains("Code_du_tiers") Then .Columns("Code_du_tiers").ColumnName = "CodeTiers"
						.Columns("Raison_sociale").ColumnName = "RaisonSociale"
						.Columns("Date_d_ecriture").ColumnName = "DtEcriture"
						.Columns("Montant_debit").ColumnName = "Debit"
						.Columns("Montant_credit").ColumnName = "Credit"
						If .Columns.Contains("Niveau_de_relance") Then .Columns("Niveau_de_relance").ColumnName = "NiveauRelance"
						If .Columns.Contains("Date_derniere_relance") Then .Columns("Date_derniere_relance").ColumnName = "DtDerniereRelance"
						If .Columns.Contains("Date_de_derniere_relance") Then .Columns("Date_de_derniere_relance").ColumnName = "DtDerniereRelance"
						If .Columns.Contains("Commentaire_relance") Then .Columns("Commentaire_relance").ColumnName = "CommentaireRelance"
						If .Columns.Contains("Commentaire_de_relance") Then .Columns("Commentaire_de_relance").ColumnName = "CommentaireRelance"
						If .Columns.Contains("Observations") Then .Columns("Observations").ColumnName = "Observations"

					End With

					' Traiter les montants (format US sinon ca ne marche pas !!!)
					For Each leRDR As DataRow In avecData.Rows
						' A blank or non-numeric amount throws FormatException and stops the whole
						' import.
						leRDR("Debit") = Decimal.Parse(leRDR("Debit").ToString.Trim, cultureUSNumberFormat)
						leRDR("Credit") = Decimal.Parse(leRDR("Credit").ToString.Trim, cultureUSNumberFormat)
					Next

					' Alimenter le DataSet
					collDonnees.Fill(True, avecData)

				End If

			End Using

			BaseDataEntityCollection(Of ResteMuseImport).DisconnectDataProcessingEvents(collDonnees, Nothing, handler)

			' Détruire le fichier temporaire
			If IO.File.Exists(fichierTemporaire) Then System.IO.File.Delete(fichierTemporaire)

			Return collDonnees

		End Function

#End Region

	End Class

End Namespace
