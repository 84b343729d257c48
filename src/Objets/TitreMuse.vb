Imports GallaTor.Data

Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports SqlClient = Microsoft.Data.SqlClient

Namespace Objets
	Partial Public NotInheritable Class TitreMuse


		''' <summary>
		''' Lecture des donn�es via GallaTor.Data.SqlServer.SqlServerWorker.GetDataRow()
		''' </summary>
		''' <param name="idMuseTitre">Identifiant du titre Muse � retourner.</param>
		Private Shared Function ReadData(ByVal idMuseTitre As Integer) As DataRow

			' Shared by Load(Integer) and ReloadDataRow. Load treats a Nothing row as "no such
			' title".
			Return NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_MUSE_TITRE_Id",
																	 New SqlClient.SqlParameter("@IdMuseTitre", idMuseTitre))

		End Function

		Public Overloads Shared Function Load(ByVal idMuseTitre As Integer) As TitreMuse
			' Ids of zero or less return Nothing without querying the database.
			If idMuseTitre <= 0 Then Return Nothing

			Dim dTi As DataRow = ReadData(idMuseTitre)
			If dTi Is Nothing Then Return Nothing

			' Every loader in this class passes row position 1 to the private constructor.
			Return New TitreMuse(dTi, 1)
		End Function

		''' <summary>
		''' Verifier si le titre Muse est utilise.
		''' </summary>
		''' <param name="titre">Titre MUSE � v�rifier.</param>
		Public Overloads Shared Function IsUsed(ByVal titre As TitreMuse) As Boolean
			' A null title throws here instead of returning False, so EstUtilise always needs an
			' instance.
			If titre Is Nothing Then Throw New ArgumentNullException(NameOf(titre))
      ' Any positive count from the procedure counts as "used". Delete(False) refuses to delete a
      ' title in that case.
      Return CInt(NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getused_FAC_MUSE_TITRE",
                                                                        New SqlClient.SqlParameter("@CdMuseTitre", titre.IdMuseTitre))) > 0
		End Function

#Region " Requetes de chargement "

		''' <summary>
		''' Shared function pour la recherche de titre pour une comptabilit�, une ann�e et un num�ro.
		''' </summary>
		''' <param name="compta">Comptabilit� du titre.</param>
		''' <param name="anneeTitre">Ann�e d'�mission du titre Muse.</param>
		''' <param name="numTitre">Numero du titre.</param>
		Public Overloads Shared Function Load(ByVal compta As Comptabilite,
                                          ByVal anneeTitre As GallaTor.Objets.References.Annee,
                                          ByVal numTitre As Integer) As TitreMuse
			If compta Is Nothing Then Throw New ArgumentNullException(NameOf(compta))
			If anneeTitre Is Nothing Then Throw New ArgumentNullException(NameOf(anneeTitre))

			' The exercise is sent in four-digit notation here, while the reste-based and full-key
			' lookups send Annee.AnneeNumber.
			Dim dTi As DataRow = NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_MUSE_TITRE_NumTitre",
																			   New SqlClient.SqlParameter("@CdComptabilite", compta.IdComptabilite),
																			   New SqlClient.SqlParameter("@Exercice", anneeTitre.Notation4Chiffres),
																			   New SqlClient.SqlParameter("@NumTitre", numTitre))
			If dTi IsNot Nothing Then Return New TitreMuse(dTi, 1)

			Return Nothing
		End Function

		''' <summary>
		''' Shared function pour la recherche de titre par identifiant d'un reste Muse.
		''' </summary>
		''' <param name="re">Reste Muse � associer.</param>
		Public Overloads Shared Function Load(ByVal re As BaseResteMuse) As TitreMuse
			If re Is Nothing Then Throw New ArgumentNullException(NameOf(re))

      ' A reste that carries no title identifier gives Nothing rather than an exception.
      Dim ldTi As ComptaMuse.Objets.IdentifiantTitreMuse = re.IdentifiantTitre
			If ldTi Is Nothing Then Return Nothing

      ' This lookup keys on the mandate number (NUMAND). The full-key overload keys on the
      ' liquidation journal and number instead.
      Dim dTi As DataRow = NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_MUSE_TITRE_MuseReste",
                                                                             New SqlClient.SqlParameter("@CdComptabilite", ldTi.Comptabilite.IdComptabilite),
                                                                             New SqlClient.SqlParameter("@COETAB", ldTi.CodeEtablissement),
                                                                             New SqlClient.SqlParameter("@COCOMP", ldTi.CodeComptabiliteMuse),
                                                                             New SqlClient.SqlParameter("@TYLIQU", ldTi.TypeLiquidation),
                                                                             New SqlClient.SqlParameter("@EXERCI", ldTi.Exercice.AnneeNumber),
                                                                             New SqlClient.SqlParameter("@NUMAND", ldTi.NumeroMandat))
      If dTi IsNot Nothing Then Return New TitreMuse(dTi, 1)

      Return Nothing
		End Function

		''' <summary>
		''' Shared function pour la recherche de titre par identifiant complet de titre MUSE.
		''' </summary>
		''' <param name="idTitre">Identifiant de titre MUSE (comptabilite et toutes cl�s primaires utilis�es pour un titre d�di� � la facturation).</param>
		Public Overloads Shared Function Load(ByVal idTitre As ComptaMuse.Objets.IdentifiantTitreMuse) As TitreMuse
			If idTitre Is Nothing Then Throw New ArgumentNullException(NameOf(idTitre))

			' Every part of the identifier is sent, so one title matches only one liquidation key.
			Dim dsTi As DataRow = NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_MUSE_TITRE_MusePk",
																				New SqlClient.SqlParameter("@CdComptabilite", idTitre.Comptabilite.IdComptabilite),
																				New SqlClient.SqlParameter("@COETAB", idTitre.CodeEtablissement),
                                        New SqlClient.SqlParameter("@COCOMP", idTitre.CodeComptabiliteMuse),
                                        New SqlClient.SqlParameter("@TYLIQU", idTitre.TypeLiquidation),
                                        New SqlClient.SqlParameter("@EXERCI", idTitre.Exercice.AnneeNumber),
                                        New SqlClient.SqlParameter("@JOLIQU", idTitre.JournalLiquidation),
                                        New SqlClient.SqlParameter("@NULIQU", idTitre.NumeroLiquidation))

			If dsTi IsNot Nothing Then Return New TitreMuse(dsTi, 1)

			Return Nothing
		End Function

#End Region

  End Class
End Namespace
