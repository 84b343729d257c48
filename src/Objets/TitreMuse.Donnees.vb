' Handles the data side of a Muse titre. It reads the titre from a DataRow, saves it and its
' dependent invoices, restes and SEPA data, and validates it before saving. It also keeps its
' amounts in step with the linked invoices and Muse restes. Restes, Factures, PieceVente and Sepa
' load lazily on first access, each guarded by its _Loaded_ flag. Adding or removing an invoice,
' integrating a reste and reloading from Muse all end in RecalculTotaux, which rebuilds the
' totals, the relance data and the sync indicator from those collections. DeterminerAction must
' run before AppliquerAction, which then pays or flags the invoices according to the chosen
' action.
Imports System.ComponentModel

Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports SqlClient = Microsoft.Data.SqlClient

Namespace Objets
	Partial Public NotInheritable Class TitreMuse

#Region " Constructeurs & lecture des donn�es "

		''' <summary>
		''' Obtenir les DataRow permettant le remplissage de l'entit�.
		''' </summary>
		Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
			Get
				' Reloading looks the row up again by the titre's own primary key through the
				' shared ReadData.
				Return TitreMuse.ReadData(Me.IdMuseTitre)
			End Get
		End Property

		''' <summary>
		''' Fonction de remplissage des valeurs de l'entite.
		''' </summary>
		''' <param name="dRow">DataRow de lecture contenant les values.</param>
		''' <param name="rowPosition">Position de lecture de la DataRow</param>
		Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
			If dRow Is Nothing Then Throw New ArgumentNullException(NameOf(dRow))

			' The primary key is set first, so IdMuseTitre is already valid while the rest of the
			' row is read.
			Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IdMuseTitre")))

			'Lecture de la comptabilit�...
			Dim cdCompta As String = dRow.Item("CdComptabilite").ToString
			' An accounting code that no longer exists is kept as an empty string rather than
			' failing the load; OnValidating then refuses to save the titre until a code is set.
			Me.InternalCodeComptabilite = If(Comptabilite.ComptabiliteExists(cdCompta),
																			cdCompta,
																			String.Empty)

			'Lecture des propri�t�s du titre directement dans la DataRow :
			Me._TypeFacture = dRow.Item("TypeFacture").ToString
			' The exercice is rebuilt from the column's text, and SaveEntity writes it back as
			' Notation4Chiffres.
			Me._Exercice = New GallaTor.Objets.References.Annee(dRow.Item("Exercice").ToString)
			Me._NumTitre = CInt(dRow.Item("NumTitre"))
			Me._DtTitre = DateOnlyHelper.FromDB(dRow, "DtTitre")

			Me._TotalHT = CDec(dRow.Item("TotalHT"))
			Me._TotalTTC = CDec(dRow.Item("TotalTTC"))
			Me._ResteAPayer = CDec(dRow.Item("ResteAPayer"))

			' A NULL relance level and a NULL relance date become an empty string and an empty
			' Date. The pair rule in OnValidating treats that combination as "no relance".
			Me._NiveauRelance = If(dRow.IsNull("NiveauRelance"), _
							 String.Empty, _
							 dRow.Item("NiveauRelance").ToString)

			Me._DtDerniereRelance = If(dRow.IsNull("DtDerniereRelance"), _
									   Nothing, _
									   CDate(dRow.Item("DtDerniereRelance")))

			Me._IndicateurSynchroMuse = CType(CInt(dRow.Item("IndicateurSynchroMuse")), IndicateurSynchroTitreMuse)
			Me._DiffMontantMuse = CDec(dRow.Item("DiffMontantMuse"))
			Me._TitreRecent = CBool(dRow.Item("TitreRecent"))
			Me._PaiementValideService = CBool(dRow.Item("PaiementValideService"))
			Me._DtMaj = CDate(dRow.Item("DtMaj"))

			' The base fill runs after the titre's own columns and completes the liquidation data
			' inherited from the base class.
			MyBase.FillEntityFromDataRow(dRow, rowPosition)

			'Les propri�t�s de la liquidation sont de toutes fa�ons ReadOnly : inutile de renseigner leur _DataState.

			'Les objets rattach�s seront charg�s � la demande.
			Me._Loaded_Restes = False
			' All four flags are cleared on every fill, including a reload. The next access to
			' Restes, Factures, PieceVente or Sepa therefore queries the database again instead of
			' reusing objects loaded earlier.
			Me._Loaded_Factures = False
			Me._Loaded_Pve = False
			Me._Loaded_Sepa = False

			' CodeAction is not a column. It restarts as RienFaire on each fill, and only
			' DeterminerAction changes it.
			Me._CodeAction = ActionTitreMuse.RienFaire
    End Sub

		''' <inheritdoc />
		Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
			' The procedure adds (A), updates (U) or deletes (D) the title with the key of its Muse liquidation, and gives
			' the new key on an add.
			Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_MUSE_TITRE", {
				New SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
				New SqlClient.SqlParameter("@IdMuseTitre", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
				New SqlClient.SqlParameter("@CdComptabilite", SqlDbType.VarChar) With {.Value = FillParameter(Me.InternalCodeComptabilite)},
				New SqlClient.SqlParameter("@TypeFacture", SqlDbType.VarChar) With {.Value = FillParameter(Me._TypeFacture)},
				New SqlClient.SqlParameter("@Exercice", SqlDbType.VarChar) With {.Value = FillParameter(Me._Exercice?.Notation4Chiffres)},
				New SqlClient.SqlParameter("@NumTitre", SqlDbType.Int) With {.Value = FillParameter(Me._NumTitre)},
				New SqlClient.SqlParameter("@DtTitre", SqlDbType.Date) With {.Value = FillParameter(Me._DtTitre)},
				New SqlClient.SqlParameter("@TotalHT", SqlDbType.Decimal) With {.Value = FillParameter(Me._TotalHT)},
				New SqlClient.SqlParameter("@TotalTTC", SqlDbType.Decimal) With {.Value = FillParameter(Me._TotalTTC)},
				New SqlClient.SqlParameter("@ResteAPayer", SqlDbType.Decimal) With {.Value = FillParameter(Me._ResteAPayer)},
				New SqlClient.SqlParameter("@NiveauRelance", SqlDbType.VarChar) With {.Value = FillParameter(Me._NiveauRelance)},
				New SqlClient.SqlParameter("@DtDerniereRelance", SqlDbType.DateTime) With {.Value = FillParameter(Me._DtDerniereRelance)},
				New SqlClient.SqlParameter("@IndicateurSynchroMuse", SqlDbType.Int) With {.Value = FillParameter(CInt(Me._IndicateurSynchroMuse))},
				New SqlClient.SqlParameter("@DiffMontantMuse", SqlDbType.Decimal) With {.Value = FillParameter(Me._DiffMontantMuse)},
				New SqlClient.SqlParameter("@DtMaj", SqlDbType.DateTime) With {.Value = FillParameter(Me._DtMaj)}}.Concat(GetLiquidationParameters()).ToArray())
			' The base class turns the procedure's result into this method's Boolean. The
			' liquidation parameters from GetLiquidationParameters are appended after the titre's
			' own parameters.
			Return ProcessEntityWithUpdateResults(queryResult)
		End Function

    ''' <summary>
    ''' Runs once the new titre has its database key, so every child can be stamped with IdMuseTitre
    ''' and saved. The order is removed invoices, then current invoices, then restes, then SEPA
    ''' data. The first save that fails stops the chain and returns False.
    ''' </summary>
    Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
      If Me._RemovedFactures IsNot Nothing AndAlso
         Me._RemovedFactures.IsDirty AndAlso
         Not Me._RemovedFactures.SaveToDatabase Then
        Return False
      End If


      For Each fact As Facture In Me.Factures
        ' Deleted invoices are skipped, so they do not get the new titre key and are not saved
        ' from here.
        If fact.DataState = DataState.Deleted Then Continue For
        fact.SetTitreMuse(Me.IdMuseTitre)
        If Not fact.SaveToDatabase() Then Return False
      Next

      For Each re As ResteMuse In Me.Restes
        If re.DataState = DataState.Deleted Then Continue For
        re.SetCodeMuseTitre(Me.IdMuseTitre)
        If Not re.SaveToDatabase() Then Return False
      Next

      If Me.Sepa IsNot Nothing AndAlso Me.Sepa.DataState <> DataState.Deleted Then
        Me.Sepa.SetCodeMuseTitre(Me.IdMuseTitre)
        If Not Me.Sepa.SaveToDatabase() Then Return False
      End If

      Return MyBase.DependanceUpdateAfterAdding()
    End Function

    ''' <summary>
    ''' Invoices, removed invoices and restes are saved only when the invoices were loaded. If the
    ''' invoices were never loaded, none of these could have been changed through this object. Sepa
    ''' is checked in all cases, and reading it triggers its own lazy load.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
      If Me._Loaded_Factures Then
        If Me._RemovedFactures IsNot Nothing AndAlso
           Me._RemovedFactures.IsDirty AndAlso
           Not Me._RemovedFactures.SaveToDatabase Then
          Return False
        End If
        If Me.Factures IsNot Nothing AndAlso
           Me.Factures.IsDirty AndAlso
           Not Me.Factures.SaveToDatabase Then
          Return False
        End If
        If Me.Restes IsNot Nothing AndAlso
           Me.Restes.IsDirty AndAlso
           Not Me.Restes.SaveToDatabase Then
          Return False
        End If
      End If

      ' The Sepa getter loads the SEPA data on first access. A titre without SEPA data returns
      ' Nothing here, so this step is skipped.
      If Me.Sepa IsNot Nothing AndAlso Me.Sepa.IsDirty AndAlso Not Me.Sepa.SaveToDatabase Then Return False

      Return MyBase.DependanceUpdateBeforeModifying()
    End Function

    ''' <summary>
    ''' Before deleting, pending changes on every dependent collection are saved, including the
    ''' deletions queued by Delete(True). There is no loaded check, so reading Factures, Restes and
    ''' Sepa here loads them if needed.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
      If Me._RemovedFactures IsNot Nothing AndAlso
         Me._RemovedFactures.IsDirty AndAlso
         Not Me._RemovedFactures.SaveToDatabase Then
        Return False
      End If
      If Me.Factures IsNot Nothing AndAlso
         Me.Factures.IsDirty AndAlso
         Not Me.Factures.SaveToDatabase Then
        Return False
      End If
      If Me.Restes IsNot Nothing AndAlso
         Me.Restes.IsDirty AndAlso
         Not Me.Restes.SaveToDatabase Then
        Return False
      End If
      If Me.Sepa IsNot Nothing AndAlso
         Me.Sepa.IsDirty AndAlso
         Not Me.Sepa.SaveToDatabase Then
        Return False
      End If

      Return MyBase.DependanceUpdateBeforeDeleting()
    End Function

#End Region

#Region " Validation des donn�es "

    ''' <summary>
    ''' Each failed check warns the user, marks the entity invalid and returns at once. The
    ''' duplicate-number check is the only one that does not return, so the relance checks still run
    ''' after it.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
      If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))

      MyBase.OnValidating(e)

      ' A titre whose accounting code was unknown at load time, and was therefore blanked, stops
      ' here.
      If String.IsNullOrEmpty(Me.InternalCodeComptabilite) Then
        GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le code comptabilite de ce titre est obligatoire !")
        e.Validated = False
        Return
      End If

      If Me._Exercice Is Nothing Then
        GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "L'exercice comptable de ce titre est obligatoire !")
        e.Validated = False
        Return
      End If
      If Me._NumTitre <= 0 Then
        GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le numero de ce titre est obligatoire !")
        e.Validated = False
        Return
      End If
      If Me._DtTitre = Nothing Then
        GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "La date d'�mission de ce titre est obligatoire !")
        e.Validated = False
        Return
      End If
      ' The exercice must be the year of the titre date. For example, a date taken from the first
      ' day of a year is compared with an Annee built from that same date, and the two years must
      ' be equal.
      If Me._Exercice <> New GallaTor.Objets.References.Annee(Me._DtTitre) Then
        GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "La date d'�mission doit �tre de la m�me ann�e que l'exercice comptable !")
        e.Validated = False
        Return
      End If

      If Me._NumTitre <> Nothing Or Me._DtTitre <> Nothing Or Me._Exercice IsNot Nothing Then
        If Me._NumTitre = Nothing Then
          GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le date d'�mission d'un titre doit �tre accompagn�e de son num�ro de titre!")
          e.Validated = False
          Return
        End If
        If Me._DtTitre = Nothing Then
          GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le num�ro de titre doit �tre accompagn� d'une date d'�mission !")
          e.Validated = False
          Return
        End If
        If Me._Exercice Is Nothing Then
          GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le num�ro de titre doit �tre accompagn� d'une ann�e d'�mission du titre !")
          e.Validated = False
          Return
        End If

        ' The titre's own id is passed for exclusion, so re-saving an existing titre does not
        ' count its own row as a duplicate.
        If Me.NumTitreExists(Me.InternalCodeComptabilite, Me._Exercice, Me._NumTitre, Me.IdMuseTitre) Then
          GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Il existe d�j� un titre n�{0} pour l'ann�e {1} dans la comptabilit� '{2}' !", Me._NumTitre, Me._Exercice.Notation4Chiffres, Me.InternalCodeComptabilite)
          e.Validated = False
        End If
      End If

      ' The relance level and the relance date must be set together or both left empty. Either one
      ' alone is refused.
      If Not String.IsNullOrEmpty(Me._NiveauRelance) Or Me._DtDerniereRelance <> Nothing Then
        If String.IsNullOrEmpty(Me._NiveauRelance) Then
          GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le date de derni�re relance d'un titre doit �tre accompagn�e de son niveau de relance !")
          e.Validated = False
          Return
        End If
        If Me._DtDerniereRelance = Nothing Then
          GallaTor.UI.Core.UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le niveau de relance d'un titre doit �tre accompagn� de sa date de derni�re relance !")
          e.Validated = False
          Return
        End If
      End If

    End Sub

    Public Overrides Function Delete() As Boolean
      ' The public Delete always runs the usage test; only the private cascade path skips it.
      Return Me.Delete(False)
    End Function

    ''' <summary>
    ''' Suppression du titre en base et dans la collection parente.
    ''' </summary>
    ''' <param name="skipTestUtilisation">Utilis� par le code lors d'une suppression "en cascade" dans
    ''' la collection contenante, pour ne pas v�rifier si le titre est encore utilis�.</param>
    Private Overloads Function Delete(ByVal skipTestUtilisation As Boolean) As Boolean
      ' In a cascade, the restes and the SEPA data are marked deleted first.
      ' DependanceUpdateBeforeDeleting then saves those deletions during MyBase.Delete.
      If skipTestUtilisation Then
        Me.Restes.DeleteAll()
        If Me.Sepa IsNot Nothing Then Me.Sepa.Delete()
      ElseIf Me.EstUtilise Then
        GallaTor.UI.Core.UserMessage.MessageCritical(Me.WarnTitleSuppressionImpossible, "Le titre MUSE '{0}' ne peut �tre supprim� car il est utilis� dans des factures et/ou comporte des restes et/ou comporte des informations SEPA !", Me.IdMuseTitre)
        Return False
      End If

      Return MyBase.Delete()
    End Function

#End Region

#Region " Propri�t�s d'instance "

		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				Return Me.IdMuseTitre.ToNumberInvariantString
			End Get
		End Property
		Public Overrides ReadOnly Property TypeEntiteMetier() As String
			Get
				Return "Titre Muse"
			End Get
		End Property

		Public ReadOnly Property IdMuseTitre As Integer
			Get
				' The titre's identifier is its database primary key converted to Integer, so it
				' is only meaningful once that key has been set.
				Return CInt(Me.DatabasePrimaryKeyValue)
			End Get
		End Property
		Public ReadOnly Property CodeComptabilite() As String
			Get
				Return Me.InternalCodeComptabilite
			End Get
		End Property
		Public ReadOnly Property Comptabilite As Comptabilite
			Get
				Return Me.InternalComptabilite
			End Get
		End Property
		Public ReadOnly Property TypeFacture As String
			Get
				Return Me._TypeFacture
			End Get
		End Property
		Public ReadOnly Property LibelleTypeFacture As String
			Get
				' A type code missing from the reference dictionary yields the marker "# ERROR #"
				' instead of an exception.
				Dim dicoTypeFacture As DictionarySpecialized.TypeFactureDictionary = DictionarySpecialized.TypeFactureDictionary.NewInstance()
				Dim refTypeFacture As RefFacturationDivers = Nothing

				If dicoTypeFacture.TryGetValue(Me._TypeFacture, refTypeFacture) Then Return refTypeFacture.LibRef

				Return "# ERROR #"
			End Get
		End Property
		Public ReadOnly Property Exercice As GallaTor.Objets.References.Annee
			Get
				Return Me._Exercice
			End Get
		End Property
		Public ReadOnly Property NumeroTitre() As Integer
			Get
				Return Me._NumTitre
			End Get
		End Property
		Public Property DateTitre() As DateOnly
			Get
				Return Me._DtTitre
			End Get
			Set(ByVal value As DateOnly)
				' Setting the same date does nothing. A real change also notifies TitreRecent,
				' because recency is computed from this date.
				If Me._DtTitre = value Then Return

				Me.OnPropertyChanging("DateTitre", "TitreRecent")
				Me._DtTitre = If(value = Nothing, Nothing, value)
				Me.OnPropertyChanged("DateTitre", "TitreRecent")
			End Set
		End Property
		Public ReadOnly Property TotalHT As Decimal
			Get
				Return Me._TotalHT
			End Get
		End Property
		Public ReadOnly Property TotalTtc As Decimal
			Get
				Return Me._TotalTTC
			End Get
		End Property
		Public ReadOnly Property ResteAPayer As Decimal
			Get
				Return Me._ResteAPayer
			End Get
		End Property
		Public ReadOnly Property TotalDejaPaye As Decimal
			Get
				' Amount already paid is the inherited MontantTTC minus the remaining amount; for
				' example 120.00 minus 45.00 gives 75.00.
				Return Me.MontantTTC - Me._ResteAPayer
			End Get
		End Property
		Public ReadOnly Property NiveauRelance() As String
			Get
				Return Me._NiveauRelance
			End Get
		End Property
		Public ReadOnly Property LibelleNiveauRelance() As String
			Get
				' An empty level gives an empty label, while an unknown level gives "# ERROR #".
				If String.IsNullOrEmpty(Me._NiveauRelance) Then Return String.Empty

				Dim dicoRelance As DictionarySpecialized.NiveauRelanceComptaDictionary = DictionarySpecialized.NiveauRelanceComptaDictionary.NewInstance()
				Dim refRelance As RefFacturationDivers = Nothing

				If dicoRelance.TryGetValue(Me._NiveauRelance, refRelance) Then Return refRelance.LibRef

				Return "# ERROR #"
			End Get
		End Property
		Public ReadOnly Property DateDerniereRelance() As Date
			Get
				Return Me._DtDerniereRelance
			End Get
		End Property
    Public ReadOnly Property HasRelanceCompta() As Boolean
      Get
        ' A relance exists exactly when a last-relance date has been set; SetRestes notifies this
        ' property whenever that date changes.
        Return Me._DtDerniereRelance <> Nothing
      End Get
    End Property
		Public ReadOnly Property HasMultipleFactures() As Boolean
			Get
				' Reading Factures loads the invoices on first access. A titre with no invoices
				' then yields an empty collection and answers False.
				If Me.Factures Is Nothing Then Return False

				Return Me.Factures.Count > 1
			End Get
		End Property
		Public ReadOnly Property IndicateurSynchroMuse() As IndicateurSynchroTitreMuse
			Get
				Return Me._IndicateurSynchroMuse
			End Get
		End Property
		Public ReadOnly Property EstSynchoniseMuse() As Boolean
			Get
				' True only for SynchroOk, which RecalculTotaux also assigns when the gap with
				' Muse stays within DifferenceMontantMuseAcceptable.
				Return Me._IndicateurSynchroMuse = IndicateurSynchroTitreMuse.SynchroOk
			End Get
		End Property
		Public ReadOnly Property ComporteDonneesMuse() As Boolean
			Get
				' A titre counts as having Muse data as soon as its inherited ClefLiquidation is
				' not empty. RecalculTotaux relies on this to decide whether to compare amounts.
				Return Not String.IsNullOrEmpty(Me.ClefLiquidation)
			End Get
		End Property
		Public ReadOnly Property DifferenceMontantMuse() As Decimal
			Get
				Return Me._DiffMontantMuse
			End Get
		End Property
    Public ReadOnly Property TitreRecent() As Boolean
      Get
        ' Recency is recomputed on every read from the type, the date and the current clock. When
        ' the stored flag differs it is updated with change notifications, so a plain read can
        ' change the entity.
        Dim titreRecenteCalcule As Boolean = CheckIfTitreRecent(Me._TypeFacture, Me._DtTitre)

        If Not Equals(Me._TitreRecent, titreRecenteCalcule) Then
          Me.OnPropertyChanging("TitreRecent")
          Me._TitreRecent = titreRecenteCalcule
          Me.OnPropertyChanged("TitreRecent")
        End If

        Return Me._TitreRecent
      End Get
    End Property
		Public ReadOnly Property PaiementValideService() As Boolean
			Get
				Return Me._PaiementValideService
			End Get
		End Property
		Public ReadOnly Property DateMaj As Date
			Get
				Return Me._DtMaj
			End Get
		End Property
		Public ReadOnly Property CodeAction As ActionTitreMuse
			Get
				Return Me._CodeAction
			End Get
		End Property
		Public ReadOnly Property LibelleAction As String
			Get
				' Any unlisted action falls back to the same text as RienFaire.
				Select Case Me._CodeAction
					Case ActionTitreMuse.MettrePaye
						Return "Solder le titre"
					Case ActionTitreMuse.MettreImpaye
						Return "Noter le titre comme impaye"
					Case ActionTitreMuse.MajEtatRecouvrement
						Return "Prendre en compte l'�tat de recouvrement"
					Case ActionTitreMuse.RienFaire
						Return "Pas de mise � jour"
					Case Else
						Return "Pas de mise � jour"
				End Select
			End Get
		End Property
		Public ReadOnly Property EstUtilise() As Boolean
			Get
				' Each read runs a database query, so the result reflects saved data rather than
				' the in-memory collections.
				Return TitreMuse.IsUsed(Me)
			End Get
		End Property
		Public ReadOnly Property Restes As ResteMuseCollection
			Get
				' The collection getters below load once on first use and then return the cached
				' object until the next FillEntityFromDataRow clears the flags.
				Me.LoadRelatedRestes()
				Return Me._Restes
			End Get
		End Property
		Public ReadOnly Property Factures As FacturePaiementMuseCollection
			Get
				Me.LoadRelatedFactures()
				Return Me._Factures
			End Get
		End Property
		''' <summary>
		''' D�nomination de tiers du premier destinataire de facture du titre Muse.
		''' </summary>
		Public ReadOnly Property FirstFactureDenominationTiers() As String
			Get
				If Me.Factures Is Nothing OrElse Me.Factures.Count = 0 Then Return String.Empty

				' The first invoice is taken in collection order, as loaded or as added by
				' FillFromFacture.
				Return Me.Factures.Item(0).DenominationTiers
			End Get
		End Property
		''' <summary>
		''' Libelle de la pr�station du premier destinataire de facture du titre Muse.
		''' </summary>
		Public ReadOnly Property FirstFactureLibelleTypePrestation() As String
			Get
				If Me.Factures Is Nothing OrElse Me.Factures.Count = 0 Then Return String.Empty

				Return Me.Factures.Item(0).LibelleTypePrestation
			End Get
		End Property
		''' <summary>
		''' Num�ro de cheptel du premier destinataire de facture du titre Muse.
		''' </summary>
		Public ReadOnly Property FirstFactureNumeroCheptel() As String
			Get
				If Me.Factures Is Nothing OrElse Me.Factures.Count = 0 Then Return String.Empty

				Return Me.Factures.Item(0).NumeroCheptel
			End Get
		End Property
		Public ReadOnly Property PieceVente As ComptaMuse.Objets.PieceVente
			Get
				Me.LoadRelatedPieceVente()
				Return Me._Pve
			End Get
		End Property
		Public ReadOnly Property Sepa As SepaMuse
			Get
				Me.LoadRelatedSepa()
				Return Me._Sepa
			End Get
		End Property

#Region "Fonctions de chargement des donn�es relatives"

		Private Sub LoadRelatedRestes()
			' Each loader follows the same steps: it returns if already loaded, announces the
			' change, loads, sets the flag and then notifies. The flag is set before the final
			' notification, so a handler that reads the property again does not trigger a second
			' load.
			If Me._Loaded_Restes Then Return

			Me.OnPropertyChanging("Restes")

			Me._Restes = ResteMuseCollection.Load(Me)

			' When the load returns Nothing, an empty collection is used instead, so callers such
			' as RecalculTotaux can read Restes.Count without a null check.
			If Me._Restes Is Nothing Then Me._Restes = ResteMuseCollection.NewInstance()

			Me._Loaded_Restes = True
      Me.OnPropertyChangedWithKeepDatastate("Restes")
		End Sub

		Private Sub LoadRelatedFactures()
			If Me._Loaded_Factures Then Return

			Me.OnPropertyChanging("Factures")

			Me._Factures = FacturePaiementMuseCollection.Load(Me)
			If Me._Factures Is Nothing Then Me._Factures = FacturePaiementMuseCollection.NewInstance()
			' DeleteOnListRemove is turned off so that removing an invoice from the list, as
			' RetirerFacture does, unlinks it without deleting it.
			Me._Factures.DeleteOnListRemove = False

			Dim removedFactures As FacturePaiementMuseCollection = FacturePaiementMuseCollection.NewInstance()
			removedFactures.DeleteOnListRemove = False
			' _RemovedFactures is created only here, and is emptied on every reload.
			' FillFromFacture and RetirerFacture touch Factures before they use _RemovedFactures,
			' which guarantees it exists.
			Me._RemovedFactures = removedFactures

			Me._Loaded_Factures = True
      Me.OnPropertyChangedWithKeepDatastate("Factures")
		End Sub

		Private Sub LoadRelatedPieceVente()
			If Me._Loaded_Pve Then Return

			Me.OnPropertyChanging("PieceVente")

			' Unlike the collections, the sales piece and the SEPA data have no empty fallback and
			' may stay Nothing after loading.
			Me._Pve = ComptaMuse.Objets.PieceVente.Load(Me.Comptabilite, Me)

			Me._Loaded_Pve = True
			Me.OnPropertyChangedWithKeepDatastate("PieceVente")
		End Sub

		Private Sub LoadRelatedSepa()
			If Me._Loaded_Sepa Then Return

			Me.OnPropertyChanging("Sepa")

			Me._Sepa = SepaMuse.Load(Me)

			Me._Loaded_Sepa = True
			Me.OnPropertyChangedWithKeepDatastate("Sepa")
		End Sub

		Private Sub SetIndicateur(ByVal indic As IndicateurSynchroTitreMuse, ByVal diffMontantMuse As Decimal)
			' Each private setter raises change notifications only when the value actually
			' changes, so an unchanged recalculation does not mark the titre as modified.
			If Not Equals(Me._IndicateurSynchroMuse, indic) Then
				Me.OnPropertyChanging("IndicateurSynchroMuse")
				Me._IndicateurSynchroMuse = indic
				Me.OnPropertyChanged("IndicateurSynchroMuse")
			End If

			If Not Equals(Me._DiffMontantMuse, diffMontantMuse) Then
				Me.OnPropertyChanging("DifferenceMontantMuse")
				Me._DiffMontantMuse = diffMontantMuse
				Me.OnPropertyChanged("DifferenceMontantMuse")
			End If
		End Sub

		Private Sub SetMontants(ByVal totHT As Decimal, ByVal totTTC As Decimal)
			If Not Equals(Me._TotalHT, totHT) Then
				Me.OnPropertyChanging("TotalHT")
				Me._TotalHT = totHT
				Me.OnPropertyChanged("TotalHT")
			End If

			' The TTC total is compared and updated on its own, independently of the HT total
			' above.
			If Equals(Me._TotalTTC, totTTC) Then Return

			Me.OnPropertyChanging("TotalTtc")
			Me._TotalTTC = totTTC
			Me.OnPropertyChanged("TotalTtc")
		End Sub

		Private Sub SetPaiementValideService(ByVal paiementValideService As Boolean)
			If Equals(Me._PaiementValideService, paiementValideService) Then Return

			Me.OnPropertyChanging("PaiementValideService")
			Me._PaiementValideService = paiementValideService
			Me.OnPropertyChanged("PaiementValideService")
		End Sub

		Private Sub SetRestes(ByVal resteImpaye As Decimal, ByVal dtDerniereRelance As Date, ByVal niveauRelance As String)
			If Not Equals(Me._ResteAPayer, resteImpaye) Then
				' TotalDejaPaye is derived from ResteAPayer, so it is notified together with it.
				Me.OnPropertyChanging("ResteAPayer", "TotalDejaPaye")
				Me._ResteAPayer = resteImpaye
				Me.OnPropertyChanged("ResteAPayer", "TotalDejaPaye")
			End If

			If Not Equals(Me._DtDerniereRelance, dtDerniereRelance) Then
				Me.OnPropertyChanging("DateDerniereRelance", "HasRelanceCompta")
				Me._DtDerniereRelance = dtDerniereRelance
				Me.OnPropertyChanged("DateDerniereRelance", "HasRelanceCompta")
			End If
			If Not Equals(Me._NiveauRelance, niveauRelance) Then
				Me.OnPropertyChanging("NiveauRelance", "LibelleNiveauRelance")
				Me._NiveauRelance = niveauRelance
				Me.OnPropertyChanged("NiveauRelance", "LibelleNiveauRelance")
			End If
		End Sub

#End Region

#End Region

    ''' <summary>
    ''' Recharge les donn�es depuis les donn�es Muse.
    ''' </summary>
    Public Sub LoadFromMuse()
      Dim liquid As ComptaMuse.Objets.Liquidation

      ' The liquidation is looked up by accounting, exercice and titre number. If none exists, the
      ' titre is left untouched and no recalculation happens.
      liquid = ComptaMuse.Objets.Liquidation.Load(Me.Comptabilite, Me.Exercice, Me.NumeroTitre)

      If liquid Is Nothing Then Return

      'Int�grer les titres.
      Me.IntegrerTitreMuse(liquid)

      ' SEPA data is refreshed only while the titre is less than two months old. For example, a
      ' titre dated three months ago gives a date one month in the past here, so the SEPA step is
      ' skipped.
      If Me.DateTitre.AddMonths(2) > DateOnlyHelper.Now Then
        Me.IntegrerSepa()
      End If

      'Recalculer la synchro avec Muse.
      Me.RecalculTotaux()
    End Sub

    ''' <summary>
    ''' Ajoute une facture � ce titre Muse.
    ''' </summary>
    ''' <param name="fact">Facture � ajouter au titre.</param>
    Public Sub AjouterFacture(ByVal fact As Objets.FacturePaiementMuse)
      If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

      ' An invoice already attached to a titre is refused with a warning rather than an exception,
      ' and nothing changes.
      If fact.HasTitre Then
        GallaTor.UI.Core.UserMessage.MessageWarning("Facture d�j� rattach�e � un titre", "La facture n�{0} est d�j� rattach�e au titre MUSE n�'{1}'.".ToFormatInvariant(fact.IdFacture, Me.IdMuseTitre))
        Return
      End If

      For Each lfa As Objets.FacturePaiementMuse In Me.Factures
        ' The same invoice id already in this titre's list is also refused with a warning.
        If lfa.IdFacture = fact.IdFacture Then
          GallaTor.UI.Core.UserMessage.MessageWarning("Facture d�j� rattach�e � ce titre", "La facture n�{0} est d�j� rattach�e � ce titre MUSE n�'{1}'.".ToFormatInvariant(fact.IdFacture, Me.IdMuseTitre))
          Return
        End If
      Next

      Dim compta As Comptabilite
      ' The accounting comes from the billing request first, then from the bordereau, then from
      ' the organisme.
      If fact.HasDemandeFacturation Then
        compta = fact.DemandeFacturation.Comptabilite
      ElseIf fact.HasBordereau Then
        compta = fact.Bordereau.Comptabilite
      Else
        compta = fact.Organisme.Comptabilite
      End If

      ' bCheck is True here: an invoice whose accounting or type differs from the titre makes
      ' FillFromFacture throw InvalidOperationException.
      Me.FillFromFacture(compta, fact, True)

      ' The invoice receives the titre's current id; the link is also re-stamped and saved by
      ' DependanceUpdateAfterAdding when a new titre is first saved.
      fact.SetTitreMuse(Me.IdMuseTitre)
    End Sub

    ''' <summary>
    ''' Termine les associations entre une facture et un titre Muse, et retire la facture sp�cifi�e.
    ''' </summary>
    ''' <param name="fact">Facture � retirer du titre.</param>
    Public Sub RetirerFacture(ByVal fact As Objets.FacturePaiementMuse)
      If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

      If Not fact.HasTitre Then
        GallaTor.UI.Core.UserMessage.MessageWarning("Facture non rattach�e � un titre", "La facture n�{0} n'est rattach�e � aucun titre MUSE.".ToFormatInvariant(fact.IdFacture))
        Return
      End If

      Dim iFactAvantSuppr As Integer = -1
      For i As Integer = 0 To Me.Factures.Count - 1
        ' The loop does not stop early, so if the same id appears twice, the last position is the
        ' one removed.
        If Me.Factures(i).IdFacture = fact.IdFacture Then iFactAvantSuppr = i
      Next

      If iFactAvantSuppr < 0 Then
        GallaTor.UI.Core.UserMessage.MessageWarning("Facture non rattach�e � ce titre", "La facture n�{0} n'est rattach�e au titre MUSE n�{1}.".ToFormatInvariant(fact.IdFacture, Me.IdMuseTitre))
        Return
      End If

      ' The invoice leaves the list without being deleted and is unlinked. It is kept in
      ' _RemovedFactures so that the next save persists the unlink.
      Me.Factures.RemoveAt(iFactAvantSuppr)
      fact.SetTitreMuse(Nothing)
      Me._RemovedFactures.Add(fact)

      Me.RecalculTotaux()

      ' Removing the last invoice deletes the titre in cascade, which skips the usage test and
      ' also deletes its restes and SEPA data.
      If Me.Factures.Count = 0 Then
        Me.Delete(True)
      End If
    End Sub

    ''' <summary>
    ''' Remplir depuis les donn�es de la facture :
    ''' type de facture.
    ''' </summary>
    ''' <param name="compta">Comptabilit� de la facture/titre (objet pr� charg�).</param>
    ''' <param name="fact">Facture � ajouter.</param>
    ''' <param name="bCheck">Indique s'il faut v�rifier la coh�rence entre la facture
    ''' et le titre Muse.</param>
    Private Sub FillFromFacture(ByVal compta As Comptabilite,
                           ByVal fact As FacturePaiementMuse,
                           ByVal bCheck As Boolean)
      If compta Is Nothing Then Throw New ArgumentNullException(NameOf(compta))
      If fact Is Nothing Then Throw New ArgumentNullException(NameOf(fact))

      If bCheck Then
        ' The constructor passes False because a brand new titre has no accounting or type yet;
        ' 1019 and 1020 then take both values from its first invoice.
        If compta.IdComptabilite <> Me.InternalCodeComptabilite Then
          Throw New InvalidOperationException("La facture n�{0} qui doit �tre ajout�e au titre n�{1} n'est pas compatible avec celui-ci au niveau du <CodeCompatibilite>.".ToFormatInvariant(fact.IdFacture, Me.IdMuseTitre))
        End If
        If fact.TypeFacture <> Me._TypeFacture Then
          Throw New InvalidOperationException("La facture n�{0} qui doit �tre ajout�e au titre n�{1} n'est pas compatible avec celui-ci au niveau du <TypeFacture>.".ToFormatInvariant(fact.IdFacture, Me.IdMuseTitre))
        End If
      End If

      If String.IsNullOrEmpty(Me.InternalCodeComptabilite) Then Me.InternalCodeComptabilite = compta.IdComptabilite
      If String.IsNullOrEmpty(Me._TypeFacture) Then Me._TypeFacture = fact.TypeFacture

      ' Adding through Factures triggers the lazy load first, which also creates _RemovedFactures
      ' before the loop below reads it.
      Me.Factures.Add(fact)

      Dim iFactAvantSuppr As Integer = -1
      For i As Integer = 0 To Me._RemovedFactures.Count - 1
        If Me._RemovedFactures(i).IdFacture = fact.IdFacture Then iFactAvantSuppr = i
      Next
      ' Re-adding an invoice that was removed earlier cancels its pending removal, so the next
      ' save does not unlink it.
      If iFactAvantSuppr >= 0 Then
        Me._RemovedFactures.RemoveAt(iFactAvantSuppr)
      End If

      Me.RecalculTotaux()
    End Sub

    ''' <summary>
    ''' Remise � plat des donn�es li�es au titre.
    ''' </summary>
    Public Sub NettoyerRestes()
      ' Every reste is marked deleted, and the totals are recalculated even when there were none.
      ' With no restes, ResteAPayer and the relance data are reset, and the recency rules in
      ' RecalculTotaux still apply.
      If Me.Restes IsNot Nothing AndAlso Me.Restes.Count <> 0 Then
        Me.OnPropertyChanging("Restes")

        Me.Restes.DeleteAll()

        Me.OnPropertyChanged("Restes")
      End If
      Me.RecalculTotaux()
    End Sub

    ''' <summary>
    ''' Association d'un reste � un titre s'il n'existe pas d�j�.
    ''' </summary>
    ''' <param name="reste">Reste Muse � associer.</param>
    Public Sub IntegrerReste(ByVal reste As ResteMuse)
      If reste Is Nothing Then Throw New ArgumentNullException(NameOf(reste))

      ' The checks run in this order: titre identifier, recency, tiers nature, tiers code. The
      ' first mismatch throws InvalidOperationException and the reste is not attached.
      If reste.IdentifiantTitre <> Me.IdentifiantTitre Then
        Throw New InvalidOperationException("Le reste n�{0} qui doit �tre ajout�e au titre n�{1} n'est pas compatible avec celui-ci au niveau de <IdentifiantTitre>.".ToFormatInvariant(reste.IdMuseReste, Me.IdMuseTitre))
      End If

      ' A recent titre refuses restes, consistent with RecalculTotaux, which ignores restes while
      ' the titre is recent.
      If Me.TitreRecent Then
        Throw New InvalidOperationException("Le titre n�{0} est trop r�cent pour l'int�gration de restes.".ToFormatInvariant(Me.IdMuseTitre))
      End If

      If Me.NatureTiers <> reste.MuseNatureTiers Then
        Throw New InvalidOperationException("Le reste n�{0} qui doit �tre ajout�e au titre n�{1} n'est pas compatible avec celui-ci au niveau de <MuseNatureTiers>.".ToFormatInvariant(reste.IdMuseReste, Me.IdMuseTitre))
      End If

      If Me.CodeTiers <> reste.MuseCodeTiers Then
        Throw New InvalidOperationException("Le reste n�{0} qui doit �tre ajout�e au titre n�{1} n'est pas compatible avec celui-ci au niveau de <MuseCodeTiers>.".ToFormatInvariant(reste.IdMuseReste, Me.IdMuseTitre))
      End If

      ' The reste is stamped with this titre's id before being added, then the totals are rebuilt
      ' with it included.
      reste.SetCodeMuseTitre(Me.IdMuseTitre)

      Me.Restes.Add(reste)
      Me.RecalculTotaux()
    End Sub



    ''' <summary>
    ''' D�terminer quel est le verbe la prochaine mise � jour.
    ''' </summary>
    Public Sub DeterminerAction()
      ' The action depends on whether the titre has restes and whether its invoices still owe
      ' anything. No restes and 50.00 owed gives MettrePaye. No restes and nothing owed gives
      ' RienFaire. Restes with 50.00 owed gives MajEtatRecouvrement. Restes with nothing owed
      ' gives MettreImpaye.
      Dim sommeRestePayer As Decimal = Me.Factures.Sum(Function(f) f.RestePayer)
      Me._CodeAction = If(Me.Restes Is Nothing OrElse Me.Restes.Count = 0,
                        If(sommeRestePayer > 0, ActionTitreMuse.MettrePaye, ActionTitreMuse.RienFaire),
                        If(sommeRestePayer > 0, ActionTitreMuse.MajEtatRecouvrement, ActionTitreMuse.MettreImpaye)
                       )
    End Sub

    ''' <summary>
    ''' Appliquer l'action de mise � jour du paiement ou du titre.
    ''' </summary>
    ''' <returns>Indique si l'application a r�ussi.</returns>
    ''' <remarks>La validation en base doit avoir lieu par le traitement appelant.</remarks>
    Public Function AppliquerAction() As Boolean
      ' RienFaire succeeds immediately, without recalculating the totals.
      If Me.CodeAction = ActionTitreMuse.RienFaire Then Return True

      ' The totals are refreshed first so that TotalDejaPaye reflects the current restes before
      ' any amounts are spread.
      Me.RecalculTotaux()


      Select Case Me.CodeAction
        Case ActionTitreMuse.MettrePaye
          Me.OnPropertyChanging("Factures")
          For Each fact As FacturePaiementMuse In Me.Factures
            ' Every invoice is evaluated for automatic debit and then recorded as paid by the
            ' titre.
            fact.EvaluerPaiementPrelAuto()
            fact.EnregistrePaiementTitre()
          Next
          Me.OnPropertyChanged("Factures")

        Case ActionTitreMuse.MettreImpaye, ActionTitreMuse.MajEtatRecouvrement
          'V�rifier la coh�rence de montants :
          Dim RestePartiellementPayeCourant As Decimal = Me.TotalDejaPaye
          For Each fact As FacturePaiementMuse In Me.Factures
            If fact.HasDiminutions Or (fact.Organisme.EstAtm And Me.HasMultipleFactures) Then
              RestePartiellementPayeCourant -= fact.Diminution.Ttc
            End If
            If RestePartiellementPayeCourant < 0 Then
              GallaTor.UI.Core.UserMessage.MessageCritical("Titre incoh�rent ignor� du traitement", "Le montant partiellement pay� du titre {0} est incoh�rent avec les diminutions connues. Ce titre n'a par cons�quent pas �t� trait�.".ToFormatInvariant(Me.IdentifiantTitre))
              Return False
            End If
          Next

          Me.OnPropertyChanging("Factures")
          For Each fact As FacturePaiementMuse In Me.Factures
            ' When the titre has several invoices, those whose organisme is ATM are left
            ' untouched.
            If fact.Organisme.EstAtm And Me.HasMultipleFactures Then Continue For

            ' When nothing remains to spread, any titre payment already recorded on the invoice is
            ' removed.
            If RestePartiellementPayeCourant = 0 And fact.HasPaiementTitre Then
              fact.OterPaiementTitre()
            End If
            fact.EvaluerPaiementPrelAuto()
            fact.EnregistreIncidentPaiement(DateOnlyHelper.Now)
            ' The partly paid amount is spread over the invoices in list order. For example, with
            ' 80.00 left, an invoice of 50.00 is paid in full and the remainder drops by its
            ' TotalPaye. A second invoice of 60.00 then receives the remaining 30.00 as a partial
            ' payment, and the remainder becomes 0.
            If RestePartiellementPayeCourant > 0 Then
              If RestePartiellementPayeCourant < fact.Total.Ttc Then
                fact.EnregistrePaiementTitre(RestePartiellementPayeCourant)
                RestePartiellementPayeCourant = 0
              Else
                fact.EnregistrePaiementTitre()
                RestePartiellementPayeCourant -= fact.TotalPaye
              End If
            End If
          Next
          Me.OnPropertyChanged("Factures")

        Case ActionTitreMuse.RienFaire
          'Rien � faire

      End Select

      Return True
    End Function

    ''' <summary>
    ''' Recalcule les montants et informations de syncho avec Muse.
    ''' </summary>
    Public Sub RecalculTotaux()
      ' When the titre has no invoices, every accumulator keeps its starting value, so the totals,
      ' the remaining amount and the relance data are all cleared and the service flag is False.
      Dim serviceEncaissePrel As Boolean
      Dim tmpTotHT As Decimal = 0D
      Dim tmpTotTTC As Decimal = 0D
      Dim tmpTotDimTTC As Decimal = 0D
      Dim tmpRestePayer As Decimal = 0D
      ' Holds the latest relance date found among the restes.
      Dim tmpDtDerniereRelance As Date = Nothing
      Dim tmpCodeNiveau As String = String.Empty
      Dim diffMontantMuse As Decimal

      If Me.Factures IsNot Nothing AndAlso Me.Factures.Count <> 0 Then

        'Recalculer les totaux des factures et les �ventuels ajustements pour suite de titre.
        For Each fact As Facture In Me.Factures
          tmpTotHT += fact.Total.HT
          tmpTotTTC += fact.Total.Ttc

          If fact.HasDiminutions Then
            For Each [dim] As Diminution In fact.Diminutions
              tmpTotDimTTC += [dim].Total.Ttc
            Next
          End If

          ' Any earlier adjustment on the invoice is reset to zero before the gap with Muse is
          ' measured again.
          If fact.AjustementSuiteTitre <> 0D Then
            fact.SetAjustementTitreMuse(0D, False, True)
          End If
        Next

        ' The diminutions' TTC amounts are added into the TTC total only; the HT total keeps
        ' invoice amounts alone.
        tmpTotTTC += tmpTotDimTTC

        'Recalculer la diff�rence de montant avec les ajouter aux factures :
        If Me.ComporteDonneesMuse Then
          ' The gap is the liquidation amount minus the recomputed TTC total; only a non-zero gap
          ' is pushed back onto the invoices.
          diffMontantMuse = Me.MontantTTC - tmpTotTTC
          If diffMontantMuse <> 0D Then
            Dim suiteTitre As Decimal = diffMontantMuse
            ' A single invoice takes the whole gap as its adjustment.
            If Me.Factures.Count = 1 Then
              'Facturation unique pour ce titre M�me si l'ajustement �choue on force pour ce volet pour conserver les montants C�t� FACTU
              Me.Factures.Item(0).SetAjustementTitreMuse(suiteTitre, True, True)
            ElseIf Me.Factures.Any(Function(f) Not f.Organisme.EstAtm) Then
              ' With only ATM invoices, the gap is not spread.
              'Dispatcher la diff�rence de montant (arrondis) sur les pr�stations != 'ATM' (PAS ATM en '79' ?)
              '(uniquement s'il s'agit de factures � prestations (et non pas de pr�l�vement ou de cotisations !)...
              Dim lFacts As IEnumerable(Of FacturePaiementMuse) = Me.Factures.Where(Function(f) Not f.Organisme.EstAtm)
              ' The gap is split equally over the non-ATM invoices, in whole cents rounded toward
              ' zero. For example, 0.04 over two invoices gives 0.02 each and no remainder; 0.01
              ' over two gives nothing each and leaves the cent to the loop below.
              Dim AdditionCentimeMoyenneFact As Decimal = Math.Abs(Math.Round(suiteTitre / lFacts.Count, 2, MidpointRounding.ToZero))

              ' Each non-ATM invoice receives the rounded share, and the share is taken off what
              ' remains to distribute.
              For Each lfact As FacturePaiementMuse In lFacts
                lfact.SetAjustementTitreMuse(AdditionCentimeMoyenneFact, True, True)
                suiteTitre -= AdditionCentimeMoyenneFact
              Next
              '#Probl�me d'arrondis et son incidence HT TTC : 
              '--> Finaliser l'ajustement arrondis : 1 centimes par facture s�quentiellement
              ' jusqu'� y parvenir.
              If suiteTitre <> 0D Then
                ' The remaining cents are added one at a time, with the sign of the gap.
                Dim AdditionCentime As Decimal = If(diffMontantMuse < 0D, -1, 1) * 0.01D

                ' Cents go to the invoices in turn until nothing remains. For example, a gap of
                ' 0.05 over two invoices gives 0.02 each, which leaves 0.01; that cent goes to the
                ' first invoice, which ends at 0.03 while the second stays at 0.02.
                Do While suiteTitre <> 0D
                  For Each lFact As FacturePaiementMuse In lFacts
                    ' These per-cent calls pass False as the last argument, unlike the earlier
                    ' calls; each invoice's RecalculTotaux is then called once the distribution is
                    ' finished.
                    lFact.SetAjustementTitreMuse(lFact.AjustementSuiteTitre + AdditionCentime, True, False)
                    suiteTitre -= AdditionCentime

                    If suiteTitre = 0D Then Exit Do
                  Next
                Loop
                For Each lFact As FacturePaiementMuse In lFacts
                  lFact.RecalculTotaux()
                Next
              End If
            End If
          End If
        End If

        ' The flag is set when the database counts at least one payment of origin "SERV" on this
        ' titre.
        serviceEncaissePrel = GetCountPaiements(Me, "SERV") > 0

        ' For a recent titre, the amount left to pay is 0 when such a payment exists and the full
        ' MontantTTC otherwise. For a titre that is not recent and has no restes, it is 0.
        If Me.Restes.Count = 0 Or Me.TitreRecent Then
          tmpRestePayer = If(Me.TitreRecent,
                           If(serviceEncaissePrel, 0D, Me.MontantTTC),
                           0D
                          )
        Else
          'Interroger la collection des restes.
          For Each re As ResteMuse In Me.Restes
            ' Each reste adds its debit minus its credit. For example, restes of 100.00 − 40.00
            ' and 20.00 − 0.00 leave 80.00 to pay.
            tmpRestePayer += (re.MuseMontantDebit - re.MuseMontantCredit)

            If re.MuseDateDerniereRelance <> Nothing Then
              ' The relance level is taken from the reste with the latest relance date. On equal
              ' dates, the first reste found keeps its level.
              If tmpDtDerniereRelance = Nothing OrElse re.MuseDateDerniereRelance > tmpDtDerniereRelance Then
                tmpDtDerniereRelance = re.MuseDateDerniereRelance
                tmpCodeNiveau = re.MuseNiveauRelance.ToNumberString
              End If
            End If
          Next
        End If
      End If

      ' All values go through the change-aware setters, so only real differences raise
      ' notifications.
      Me.SetMontants(tmpTotHT, tmpTotTTC)
      Me.SetRestes(tmpRestePayer, tmpDtDerniereRelance, tmpCodeNiveau)
      Me.SetPaiementValideService(serviceEncaissePrel)

      If Me.ComporteDonneesMuse Then
        ' The gap with Muse is classified by size. For example, a liquidation of 100.00 against a
        ' total of 99.98 leaves 0.02, within the 0.03 tolerance, so the result is SynchroOk with
        ' 0.02 recorded. A total of 99.95 leaves 0.05, so the result is TotalNonIdentique.
        If Me.MontantTTC = Me.TotalTtc Then
          Me.SetIndicateur(IndicateurSynchroTitreMuse.SynchroOk, 0D)
        Else
          diffMontantMuse = Me.MontantTTC - Me.TotalTtc
          If Math.Abs(diffMontantMuse) <= Me.DifferenceMontantMuseAcceptable Then
            Me.SetIndicateur(IndicateurSynchroTitreMuse.SynchroOk, diffMontantMuse)
          Else
            Me.SetIndicateur(IndicateurSynchroTitreMuse.TotalNonIdentique, diffMontantMuse)
          End If
        End If
      Else
        ' A titre without Muse liquidation data is always NonSynchronise with a zero gap.
        Me.SetIndicateur(IndicateurSynchroTitreMuse.NonSynchronise, 0D)
      End If
    End Sub

    Private Sub IntegrerSepa()
      'L'ERF V5 semble s'arr�ter en 2013 : pas de prev en 2010 par ex :
      If Me.TypeFacture = "P" AndAlso Not Me.Exercice <= 2013 Then
        ' Existing SEPA data is updated in place; otherwise a new SepaMuse is created for this
        ' titre.
        Dim infS As SepaMuse = If(Me.Sepa, New SepaMuse(Me))

        If Me.PieceVente IsNot Nothing AndAlso Me.PieceVente.Rib IsNot Nothing Then
          ' For sales pieces dated before the fixed date in the condition, the RIB is reloaded
          ' through LoadForInitSepa using the piece's IBAN. Later pieces use their own RIB
          ' directly.
          Dim rib As ComptaMuse.Objets.RibMuse = If(Me.PieceVente.DatePiece < #04/13/2014#,
                                                    ComptaMuse.Objets.RibMuse.LoadForInitSepa(Me.PieceVente, Me.PieceVente.Rib.NumeroIban, "PR"),
                                                    Me.PieceVente.Rib
                                                   )

          If rib IsNot Nothing Then
            infS.Iban = rib.NumeroIban
            infS.Bic = rib.NumeroBic
            infS.NomBanque = rib.LibelleBanque
            infS.ReferenceUniqueMandat = rib.NumeroMandatSepa
            infS.NumeroRibMuse = rib.NumeroRib
          Else
            ' Without a usable RIB nothing is kept, and execution falls through to the removal of
            ' any existing SEPA data.
            infS = Nothing
          End If
        Else
          infS = Nothing
        End If

        ' The new or updated SEPA data replaces the field and the method returns, which skips the
        ' removal below.
        If infS IsNot Nothing Then
          Me.OnPropertyChanging("Sepa")
          Me._Sepa = infS
          Me.OnPropertyChanged("Sepa")
          Return
        End If
      End If

      ' In every other case, existing SEPA data is deleted and saved at once, without waiting for
      ' the titre itself to be saved.
      If Me.Sepa IsNot Nothing Then
        Me.Sepa.Delete()
        Me.Sepa.SaveToDatabase()
      End If
    End Sub

    ''' <summary>
    ''' Remet � z�ro les informations de synchro entre titre MUSE et export des factures/paiements.
    ''' </summary>
    Public Sub ReinitSynchroMuse()
      Me.OnPropertyChanging("IndicateurSynchroMuse", "EstSynchoniseMuse")
      ' Only the indicator is reset; DiffMontantMuse keeps its last value until RecalculTotaux
      ' runs again.
      Me._IndicateurSynchroMuse = IndicateurSynchroTitreMuse.NonSynchronise
      Me.OnPropertyChanged("IndicateurSynchroMuse", "EstSynchoniseMuse")
    End Sub

    ''' <summary>
    ''' Mise � jour des informations de tiers � partir d'un reste associ�.
    ''' </summary>
    ''' <param name="re">Reste Muse source de la mise � jour.</param>
    Public Sub MajTiersFromReste(ByVal re As BaseResteMuse)
      If re Is Nothing Then Throw New ArgumentNullException(NameOf(re))

      ' The tiers nature and tiers code are copied from the reste through the inherited
      ' UpdateTiers.
      Me.UpdateTiers(re.MuseNatureTiers, re.MuseCodeTiers)
    End Sub

#Region " Gestion r�cence paiement "

    ''' <summary>
    ''' V�rifier si un titre est consid�r� trop r�cent pour �tre trait�
    ''' pour le paiement.
    ''' </summary>
    ''' <param name="ti">Titre Muse.</param>
    Public Shared Function CheckIfTitreRecent(ByVal ti As TitreMuse) As Boolean
      If ti Is Nothing Then Throw New ArgumentNullException(NameOf(ti))
      ' This overload reads the titre's type and date and delegates to the rule below.
      Return CheckIfTitreRecent(ti.TypeFacture, ti.DateTitre)
    End Function

    ''' <summary>
    ''' V�rifier si un titre est consid�r� trop r�cent pour �tre trait�
    ''' pour le paiement.
    ''' </summary>
    ''' <param name="typeFact">Type de la facture du titre.</param>
    ''' <param name="dtTitre">Date du titre.</param>
    Public Shared Function CheckIfTitreRecent(ByVal typeFact As String,
                                            ByVal dtTitre As DateOnly
                                           ) As Boolean
      ' Only types "F" and "P" can be recent. For example, an "F" titre dated three weeks ago is
      ' on or after the date one month back, so it is recent. A "P" titre dated seven weeks ago is
      ' within two months, so it is recent too. Any other type never is.
      Select Case typeFact
        Case "F"
          Return dtTitre >= DateOnly.FromDateTime(DateTime.Now.AddMonths(-TitreMuse._NB_MOIS_FACTURE_RECENTE))
        Case "P"
          Return dtTitre >= DateOnly.FromDateTime(DateTime.Now.AddMonths(-TitreMuse._NB_MOIS_PRELEVEMENT_RECENT))
      End Select
      Return False
    End Function

#End Region


#Region " V�rification de doublons "

    ''' <summary>
    ''' Interroger la base de donn�es pour la r�cup�ration de num�ros de titres existants
    ''' pour une comptabilit�/exercice et un num�ro donn�.
    ''' </summary>
    ''' <param name="compta">Comptabilit� du titre � tester.</param>
    ''' <param name="exercice">Ann�e d'�mission du titre Muse � tester.</param>
    ''' <param name="numTitre">Num�ro de titre � v�rifier.</param>
    ''' <param name="idMuseTitre">Identifiant de titre Muse � exclure du test.</param>
    Public Shared Function NumTitreExists(ByVal compta As Comptabilite,
                                       ByVal exercice As GallaTor.Objets.References.Annee,
                                       ByVal numTitre As Integer,
                                       ByVal idMuseTitre As Integer
                                      ) As Boolean
      If compta Is Nothing Then Throw New ArgumentNullException(NameOf(compta))
      If exercice Is Nothing Then Throw New ArgumentNullException(NameOf(exercice))

      ' This overload only unpacks the accounting code; the check itself runs in the string
      ' overload.
      Return TitreMuse.NumTitreExists(compta.IdComptabilite, exercice, numTitre, idMuseTitre)
    End Function

    ''' <summary>
    ''' Interroger la base de donn�es pour la r�cup�ration de num�ros de titres existants
    ''' pour une comptabilit�/exercice et un num�ro donn�.
    ''' </summary>
    ''' <param name="cdComptabilite">Code comptabilit� du titre � tester.</param>
    ''' <param name="exercice">Ann�e d'�mission du titre Muse � tester.</param>
    ''' <param name="numTitre">Num�ro de titre � v�rifier.</param>
    ''' <param name="idMuseTitre">Identifiant de titre Muse � exclure du test.</param>
    Public Shared Function NumTitreExists(ByVal cdComptabilite As String,
                                          ByVal exercice As GallaTor.Objets.References.Annee,
                                          ByVal numTitre As Integer,
                                          ByVal idMuseTitre As Integer
                                         ) As Boolean
      If exercice Is Nothing Then Throw New ArgumentNullException(NameOf(exercice))

      ' The stored procedure returns a count, and the number is taken when that count is above
      ' zero. The row whose id equals idMuseTitre is excluded from the count.
      Return CInt(NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_MUSE_TITRE",
                                                                       New SqlClient.SqlParameter("@CdComptabilite", cdComptabilite),
                                                                       New SqlClient.SqlParameter("@Exercice", exercice.Notation4Chiffres),
                                                                       New SqlClient.SqlParameter("@NumTitre", numTitre),
                                                                       New SqlClient.SqlParameter("@IdMuseTitre", idMuseTitre))
                                                                  ) > 0
    End Function

#End Region

    ''' <summary>
    ''' Obteir le nombre de paiements sur un titre selon l'origine sp�cifi�e.
    ''' </summary>
    ''' <param name="titre">Titre Muse concern�.</param>
    ''' <param name="originePaiement">Origine des paiements � compter.</param>
    Public Shared Function GetCountPaiements(ByVal titre As TitreMuse, ByVal originePaiement As String) As Integer
      If titre Is Nothing Then Throw New ArgumentNullException(NameOf(titre))

      Return GetCountPaiements(titre.IdMuseTitre, originePaiement)
    End Function

    ''' <summary>
    ''' Obteir le nombre de paiements sur un titre selon l'origine sp�cifi�e.
    ''' </summary>
    ''' <param name="idMuseTitre">Titre Muse concern�.</param>
    ''' <param name="originePaiement">Origine des paiements � compter.</param>
    Public Shared Function GetCountPaiements(ByVal idMuseTitre As Integer, ByVal originePaiement As String) As Integer
      ' Returns the raw count from the stored procedure; RecalculTotaux only tests whether it is
      ' above zero.
      Return CInt(NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getCount_FAC_MUSE_TITRE_Paiements",
                                                                       New SqlClient.SqlParameter("@IdMuseTitre", idMuseTitre),
                                                                       New SqlClient.SqlParameter("@OriginePaiement", originePaiement)
                                                                      ))
    End Function

    ''' <summary>
    ''' Diff�rence acceptable entre les montants TTC de ce titre et celui de sa liquidation Muse r�f�renc�e.
    ''' </summary>
    Public Shared ReadOnly Property DifferenceMontantMuseAcceptable() As Decimal
      Get
        ' Largest gap, in either direction, that RecalculTotaux still accepts as SynchroOk.
        Return 0.03D
      End Get
    End Property

  End Class
End Namespace
