' Holds a set of Facture invoices read through stored procedures, and derives from them three
' cached statistics dictionaries (account status, accounting imputations, tariffs), a CVO total
' and the list of grouping modes the invoices allow. Each public Load, LoadTitres, LoadCotisations
' or similar overload forwards to a private query method. That method creates a data worker and an
' empty collection through NewInstance, connects the caller's progress handler, fetches a
' DataTable, fills the collection from it and returns Nothing when no table comes back. The
' dictionaries are rebuilt lazily by LoadRelatedStatistiques on the first property read after a
' fill, with _Loaded_Statistiques marking them current and _CalculStatistiquesEnCours blocking
' re-entry. Passing bForceLoadTotaux makes CheckElementLoading recalculate each invoice's totals
' during the fill and builds the dictionaries at once.
Imports System.Data.Common
Imports Microsoft.Data
Imports GallaTor.Data
Imports Lordaren.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Traitements
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.InterServices.Objets

Namespace Objets
	''' <summary>Collection d'objets <see cref="Facture"/>.</summary>
	<Serializable()> _
	Public NotInheritable Class FactureCollection
		Inherits BaseUpdatableDataEntityCollection(Of Facture)

#Region "Membres privés"
		''' <summary>
		''' True only while the four-argument Fill runs with bForceLoadTotaux set.
		''' CheckElementLoading reads it to decide whether each Facture recalculates its totals as
		''' it is loaded. Both Fill methods set it back to False, so elements checked later through
		''' other paths skip the recalculation.
		''' </summary>
		Private _ForceLoadStatistiques As Boolean

		''' <summary>
		''' Détermine si les propriétés statistiques sont chargées.
		''' </summary>
		Private _Loaded_Statistiques As Boolean

		''' <summary>
		''' Permet de savoir si le calcul des statistiques est en cours.
		''' </summary>
		Private _CalculStatistiquesEnCours As Boolean

		''' <summary>Etat de compte de la collection, indexé par numéro de tiers, puis type de prestation (HCP, CPL que l'on lise comme "tiers à payer", ou ADH, CPV, CPLV que l'on lise comme "payés au tiers".</summary>
		Private _EtatCompte As EtatCompteEleveurDictionary

		''' <summary>Bilan d'imputation comptable de la collection, indexé par compte comptable.</summary>
		Private _ImputationsComptables As BilanImputationComptaDictionary

		''' <summary>Tarifications de la collection.</summary>
		Private _Tarifications As TarifArticleForStatsDictionary

#End Region

#Region "Constructeurs"
		''' <summary>Constructeur privé.</summary>
		Private Sub New()
			' Because the constructor is private, NewInstance and the deserialization constructor
			' are the only ways to create a collection. A new instance therefore starts with all
			' three flags False and the three dictionaries unset until LoadRelatedStatistiques
			' builds them.
			MyBase.New()
		End Sub
#End Region

#Region "Updating"
		''' <summary>
		''' Each read creates a new InterServices data worker instead of caching one, so the base
		''' class's update logic gets the same kind of worker that the load methods below create.
		''' </summary>
		Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
			Get
				Return Data.NewInterServicesDataWorker.NewInstance()
			End Get
		End Property

#End Region

#Region "Serialization"

		''' <summary>
		''' Constructeur de désérialisation.
		''' </summary>
		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			' Adds nothing to the base constructor; this class's own fields are written and read
			' by the InternalSerializeOwnedData and InternalDeserializeOwnedData pair below.
			MyBase.New(info, context)
		End Sub
		''' <summary>
		''' Overridden only to call the base implementation, so anything written for standard
		''' serialization comes from the base class.
		''' </summary>
		<System.Security.SecurityCritical()> _
		Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub
		''' <summary>
		''' Writes the base collection data first, then the three Boolean flags, then the three
		''' dictionaries, in a fixed order. InternalDeserializeOwnedData reads them back in exactly
		''' this sequence. Adding, removing or reordering a field here needs the same change there,
		''' or every later value lands in the wrong field or fails its cast.
		''' </summary>
		Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As System.Object)
			If writer Is Nothing Then
				Throw New ArgumentNullException(NameOf(writer))
			End If
			' The base portion must come first because the reader consumes it before this class's
			' fields.
			MyBase.InternalSerializeOwnedData(writer, context)
			writer.Write(_ForceLoadStatistiques)
			writer.Write(_Loaded_Statistiques)
			writer.Write(_CalculStatistiquesEnCours)
			writer.WriteObject(_EtatCompte)
			writer.WriteObject(_ImputationsComptables)
			writer.WriteObject(_Tarifications)
		End Sub
		''' <summary>
		''' Mirrors InternalSerializeOwnedData: base data, then the ForceLoad, Loaded and EnCours
		''' flags, then EtatCompte, ImputationsComptables and Tarifications. Each object is cast
		''' back to the dictionary type it was written as.
		''' </summary>
		Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As System.Object)
			If reader Is Nothing Then
				Throw New ArgumentNullException(NameOf(reader))
			End If
			MyBase.InternalDeserializeOwnedData(reader, context)
			With reader
				_ForceLoadStatistiques = .ReadBoolean()
				_Loaded_Statistiques = .ReadBoolean()
				_CalculStatistiquesEnCours = .ReadBoolean()
				' DirectCast throws InvalidCastException if the object at this position is not an
				' EtatCompteEleveurDictionary, which is what happens when writer and reader orders
				' drift apart.
				_EtatCompte = DirectCast(.ReadObject(), EtatCompteEleveurDictionary)
				_ImputationsComptables = DirectCast(.ReadObject(), BilanImputationComptaDictionary)
				_Tarifications = DirectCast(.ReadObject(), TarifArticleForStatsDictionary)
			End With
			' RefreshTotaux clears _Loaded_Statistiques and rebuilds all three dictionaries from
			' the restored items, replacing the ones just read. The exception is when the flag
			' read back for _CalculStatistiquesEnCours is True: RefreshTotaux then does nothing
			' and the deserialized dictionaries stay.
			Me.RefreshTotaux()
		End Sub
#End Region

#Region "Chargement global"
		''' <summary>
		''' This override only clears _ForceLoadStatistiques, so a plain Fill never recalculates
		''' per-invoice totals. The statistics are computed again on their next use.
		''' </summary>
		Public Overrides Sub Fill(bClearCollectionBefore As Boolean, bAutoValidateOnElementLoading As Boolean, dTable As DataTable)
			' Tout recalculer à l'utilisation de !
			_ForceLoadStatistiques = False
			' The force flag is cleared before the base Fill so that CheckElementLoading leaves
			' each invoice's totals as loaded, which keeps a plain Fill cheap.
			MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
			' Marking the statistics stale after the fill makes the next read of
			' ImputationsComptables, EtatCompte or Tarifications rebuild them from the new items.
			' Without this, those properties would keep returning dictionaries built from the
			' previous contents.
			_Loaded_Statistiques = False
		End Sub


		''' <summary>
		''' Remplir la collection à partir d'un datatable
		''' </summary>
		''' <param name="bClearCollectionBefore">Vider la collection avant le remplissage ?</param>
		''' <param name="bAutoValidateOnElementLoading">Appeler la méthode Validate sur chaque élément au chargement ?</param>
		''' <param name="dTable">DataTable</param>
		''' <param name="bForceLoadTotaux">Savoir si les totaux et les cvo éventuels sont également mis08</param>
		''' <remarks>Si bForceLoadTotaux est à false, alors seul le montant TTC de chaque facture est stocké mais sans le détail des TVA</remarks>
		Public Overloads Sub Fill(bClearCollectionBefore As Boolean,
				   bAutoValidateOnElementLoading As Boolean,
				   dTable As DataTable,
				   bForceLoadTotaux As Boolean)
			' The flag must be set before the base Fill, because CheckElementLoading consults it
			' for each element it is called with.
			_ForceLoadStatistiques = bForceLoadTotaux
			' MyBase.Fill is called directly and bypasses the override above, so
			' _Loaded_Statistiques is not cleared by this line. When bForceLoadTotaux is set,
			' RefreshTotaux clears it instead.
			MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
			' Example: with bForceLoadTotaux True and a table of 50 invoices, each invoice that
			' CheckElementLoading is called with runs RecalculTotaux, and the three dictionaries
			' are then built once from all 50. With False, only the flag is set and reset, and the
			' statistics wait for their first read.
			If bForceLoadTotaux Then
				RefreshTotaux()
			End If
			' Reset so that elements checked after this call, outside a forced fill, do not
			' recalculate their totals.
			_ForceLoadStatistiques = False
		End Sub
		''' <summary>
		''' Per-element hook used while loading. It optionally recalculates the invoice's totals,
		''' then defers to the base for the accept or reject decision and returns the base's Boolean
		''' unchanged.
		''' </summary>
		Protected Overrides Function CheckElementLoading(element As Facture) As Boolean
			If element Is Nothing Then
				Throw New ArgumentNullException(NameOf(element))
			End If
			If _ForceLoadStatistiques Then
				' Recalculation happens before the base check, so whatever the base inspects
				' already sees the refreshed totals.
				Call element.RecalculTotaux()
			End If
			Return MyBase.CheckElementLoading(element)
		End Function
#End Region

#Region "Totalisations"

		''' <summary>
		''' Retourne les totaux par imputation comptable de la collection, indexés par compte et par nature de page
		''' </summary>
		Public ReadOnly Property ImputationsComptables() As BilanImputationComptaDictionary
			Get
				' Each statistics getter calls LoadRelatedStatistiques first. Once the
				' dictionaries are current that call returns immediately, so repeated reads cost
				' nothing until a Fill or RefreshTotaux marks the data stale.
				LoadRelatedStatistiques()
				Return _ImputationsComptables
			End Get
		End Property
		''' <summary>Retourne l'état de compte de l'éleveur.</summary>
		Public ReadOnly Property EtatCompte() As EtatCompteEleveurDictionary
			Get
				' Same lazy pattern as ImputationsComptables. Reading any one of the three
				' properties builds all three dictionaries together.
				LoadRelatedStatistiques()
				Return _EtatCompte
			End Get
		End Property

		''' <summary>
		''' Retourne la liste des tarifications de la collection de factures.
		''' </summary>
		Public ReadOnly Property Tarifications() As TarifArticleForStatsDictionary
			Get
				' A read made re-entrantly during a build, for example from a PropertyChanging
				' handler, gets whatever _Tarifications held before the build. On a collection
				' never built before, that value is Nothing, because LoadRelatedStatistiques
				' returns without building while _CalculStatistiquesEnCours is set.
				LoadRelatedStatistiques()
				Return _Tarifications
			End Get
		End Property

		''' <summary>
		''' Get the the sum of all Cvo Amounts sorted by Cvo category and species
		''' </summary>
		Public ReadOnly Property BilanCvo() As ITotauxCvo
			Get
				' Unlike the three cached dictionaries, the CVO totals are recomputed from scratch
				' on every read. Callers that read this property repeatedly pay for a full pass
				' over the invoices each time.
				Dim bilan As New TotalCvo

				' Iterates ActiveItems, while LoadRelatedStatistiques feeds the dictionaries from
				' Items, so the two kinds of totals are taken over different item lists.
				For Each fact As Facture In Me.ActiveItems
					bilan.AddCvo(fact, True)
				Next

				' The concrete TotalCvo is exposed only through the ITotauxCvo interface.
				Return bilan
			End Get
		End Property

#End Region

#Region "Regroupement"

		''' <summary>
		''' Works out which grouping modes, identified by the codes NORG, COMP and CHEP, fit the
		''' active invoices, and returns the matching entries looked up by code in
		''' ModeRegroupementFacturesDictionary. The result is computed on every read.
		''' </summary>
		Public ReadOnly Property RegroupementPossibles As RefFacturationDiversCollection
			Get
				' Regroupements possibles : COMP, CHEP ou NORG
				Dim hasCvo As Boolean = False
				' The three flags start False, so an empty collection skips the loop and ends in
				' the Else branch.
				Dim hasCheptel As Boolean = False
				Dim hasNormal As Boolean = False
				For Each fact As Facture In Me.ActiveItems
					' A single invoice with EstOctagri set decides the outcome, so the loop stops
					' there. The CVO and cheptel flags gathered from earlier invoices no longer
					' matter, because the NORG branch ignores them.
					If fact.EstOctagri Then
						hasNormal = True
						Exit For
					End If

					' HasCvo and a cheptel number are tracked independently, so one invoice can
					' set both flags.
					If fact.HasCvo Then
						hasCvo = True
					End If
					' String.IsNullOrEmpty treats Nothing and an empty string alike, so only
					' invoices with a non-empty NumeroCheptel enable CHEP.
					If Not String.IsNullOrEmpty(fact.NumeroCheptel) Then
						hasCheptel = True
					End If
				Next fact

				Dim o As RefFacturationDiversCollection = RefFacturationDiversCollection.NewInstance
				Dim dictModes As ModeRegroupementFacturesDictionary = ModeRegroupementFacturesDictionary.NewInstance
				' Example: three active invoices, none with EstOctagri, one with HasCvo and one
				' with a cheptel number. hasCvo and hasCheptel are both True, so COMP is skipped
				' and only CHEP is returned. With no CVO invoice and no cheptel number, the result
				' is COMP alone, and an empty collection also yields COMP alone.
				If hasNormal Then
					' Si au moins une facture "OCTAGRI" normale présente, alors seule l'option "RegroupementNormal" est possible
					o.Add(dictModes("NORG"))
				Else
					' COMP and CHEP are not exclusive: with no CVO invoice and at least one
					' cheptel number, both are added, COMP first.
					If Not hasCvo Then
						' Si aucune facture CVO, alors RegroupementCompte est possible
						o.Add(dictModes("COMP"))
					End If
					If hasCheptel Then
						' S'il y a des factures afférentes à des bons de cheptel, alors on peut regrouper par cheptel
						o.Add(dictModes("CHEP"))
					End If
				End If

				' The returned collection can be empty, when there is a CVO invoice, no cheptel
				' number and no EstOctagri invoice.
				Return o
			End Get
		End Property

#End Region

#Region "Using"
		''' <summary>
		''' Builds the three statistics dictionaries from the current items when they are stale.
		''' _CalculStatistiquesEnCours stops a re-entrant call, such as one from a property-change
		''' handler that reads one of the properties, from starting a second build.
		''' _Loaded_Statistiques is set only at the very end, after the list-change lock is
		''' released.
		''' </summary>
		Private Sub LoadRelatedStatistiques()
			If (Not _Loaded_Statistiques) AndAlso (Not _CalculStatistiquesEnCours) Then
				' Set before anything else, so any call back into this method during the build
				' finds it True and returns at once.
				_CalculStatistiquesEnCours = True
				' List-changed notifications are held while the dictionaries are replaced. The id
				' returned here is what UnlockListChangedEvent needs further down to release that
				' same lock.
				Dim lockId As Guid = Me.LockListChangedEvent
				' All three PropertyChanging events are raised before any field changes, and all
				' three PropertyChanged events after all three fields are replaced. Listeners
				' therefore never receive a Changed event while one dictionary is new and the
				' others are still old.
				Me.OnPropertyChanging(NameOf(ImputationsComptables))
				Me.OnPropertyChanging(NameOf(EtatCompte))
				Me.OnPropertyChanging(NameOf(Tarifications))
				' Each dictionary is built from Items, the full item list, whereas BilanCvo and
				' RegroupementPossibles iterate ActiveItems.
				_EtatCompte = New EtatCompteEleveurDictionary(Me.Items)
				_ImputationsComptables = New BilanImputationComptaDictionary(Me.Items)
				_Tarifications = New TarifArticleForStatsDictionary(Me.Items)
				Me.OnPropertyChanged(NameOf(ImputationsComptables))
				Me.OnPropertyChanged(NameOf(EtatCompte))
				Me.OnPropertyChanged(NameOf(Tarifications))
				' Releasing the lock with the saved id lets list-changed notifications flow again
				' once all three fields hold their new dictionaries.
				Call Me.UnlockListChangedEvent(lockId)
				_CalculStatistiquesEnCours = False
				' The loaded flag is set last, so until the build finishes the getters still treat
				' the statistics as stale.
				_Loaded_Statistiques = True
			End If
		End Sub

		''' <summary>
		''' Force the refresh of all Totaux (ImputationsCompta, Tarifications, EtatCompteEleveur and any related Statistics
		''' </summary>
		Public Sub RefreshTotaux()
			' Does nothing while a build is running, so a call from inside a property-change
			' handler cannot restart the build. Otherwise it clears the loaded flag and rebuilds
			' immediately instead of waiting for a property read.
			If Not _CalculStatistiquesEnCours Then
				_Loaded_Statistiques = False
				LoadRelatedStatistiques()
			End If
		End Sub

#End Region

#Region "Instanciations"
		''' <summary>
		''' Shadows the base's NewInstance so that callers get a FactureCollection. It is the normal
		''' entry point, since the constructor is private, and every loader below starts from it.
		''' </summary>
		Public Shared Shadows Function NewInstance() As FactureCollection
			Return New FactureCollection
		End Function

		''' <summary>
		''' Wraps an existing sequence of invoices, such as a LINQ query result, and builds the
		''' statistics immediately through RefreshTotaux rather than lazily.
		''' </summary>
		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of Facture)) As FactureCollection
			Dim o As FactureCollection = NewInstance()
			' InitializeCollection runs before RefreshTotaux, so the dictionaries are built from
			' the items just added rather than from an empty list.
			Call o.InitializeCollection(queryResult)
			Call o.RefreshTotaux()
			Return o
		End Function
#End Region

#Region "Chargements en base de données (tous et ciblés)"
		''' <summary>
		''' The Load overloads are thin forwards to private query methods. Variants without a
		''' handler pass Nothing for it, and variants without bForceLoadTotaux pass False, so the
		''' collection fills without per-invoice recalculation.
		''' </summary>
		Public Shared Function Load() As FactureCollection
			Return LoadAll(False, Nothing)
		End Function
		Public Shared Function Load(events As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAll(False, events)
		End Function

		''' <summary>
		''' With bForceLoadTotaux True, each invoice passed to CheckElementLoading recalculates its
		''' totals during the fill and the statistics are built at once, which is the costliest form
		''' of the unfiltered load.
		''' </summary>
		Public Shared Function Load(bForceLoadTotaux As Boolean) As FactureCollection
			Return LoadAll(bForceLoadTotaux, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean,
						   handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAll(bForceLoadTotaux, handler)
		End Function

		''' <summary>
		''' Forwards to LoadBord, which throws on a Nothing bordereau and returns Nothing for a
		''' non-positive IdBordereau.
		''' </summary>
		Public Shared Function Load(bord As Bordereau) As FactureCollection
			Return LoadBord(bord, Nothing)
		End Function
		Public Shared Function Load(bord As Bordereau, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadBord(bord, handler)
		End Function

		''' <summary>
		''' Forwards to LoadTitreMuse, which applies the same Nothing and non-positive id rules to
		''' IdMuseTitre.
		''' </summary>
		Public Shared Function Load(tit As TitreMuse) As FactureCollection
			Return LoadTitreMuse(tit, Nothing)
		End Function
		Public Shared Function Load(tit As TitreMuse, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadTitreMuse(tit, handler)
		End Function

		''' <summary>
		''' Forwards to LoadBordTransDetteAtm, which returns Nothing for a non-positive
		''' IdBordereauTransDetteAtm without querying.
		''' </summary>
		Public Shared Function Load(bord As BordereauTransDetteAtm) As FactureCollection
			Return LoadBordTransDetteAtm(bord, Nothing)
		End Function
		Public Shared Function Load(bord As BordereauTransDetteAtm, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadBordTransDetteAtm(bord, handler)
		End Function

		''' <summary>
		''' The Tiers overloads check ti themselves because they read ti.NumeroTiers before
		''' LoadTiersAnneePrest can check anything. The IdentifiantTiers overloads rely on that
		''' method's own checks.
		''' </summary>
		Public Shared Function Load(ti As Tiers, an As Annee, prest As Prestation) As FactureCollection
			If ti Is Nothing Then
				Throw New ArgumentNullException(NameOf(ti))
			End If
			Return LoadTiersAnneePrest(ti.NumeroTiers, an, prest, Nothing)
		End Function
		Public Shared Function Load(ti As Tiers, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If ti Is Nothing Then
				Throw New ArgumentNullException(NameOf(ti))
			End If
			Return LoadTiersAnneePrest(ti.NumeroTiers, an, prest, handler)
		End Function

		''' <summary>
		''' All three of numeroTiers, an and prest are required; LoadTiersAnneePrest throws
		''' ArgumentNullException for any that is Nothing.
		''' </summary>
		Public Shared Function Load(numeroTiers As IdentifiantTiers, an As Annee, prest As Prestation) As FactureCollection
			Return LoadTiersAnneePrest(numeroTiers, an, prest, Nothing)
		End Function
		Public Shared Function Load(numeroTiers As IdentifiantTiers, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadTiersAnneePrest(numeroTiers, an, prest, handler)
		End Function

		''' <summary>
		''' Same guard as the three-argument Tiers overload, for the same reason: NumeroTiers is
		''' read here before LoadTiers runs.
		''' </summary>
		Public Shared Function Load(ti As Tiers) As FactureCollection
			If ti Is Nothing Then
				Throw New ArgumentNullException(NameOf(ti))
			End If
			Return LoadTiers(ti.NumeroTiers, Nothing)
		End Function
		Public Shared Function Load(ti As Tiers, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If ti Is Nothing Then
				Throw New ArgumentNullException(NameOf(ti))
			End If
			Return LoadTiers(ti.NumeroTiers, handler)
		End Function

		''' <summary>
		''' numeroTiers is checked inside LoadTiers, which splits it into type and number
		''' parameters.
		''' </summary>
		Public Shared Function Load(numeroTiers As IdentifiantTiers) As FactureCollection
			Return LoadTiers(numeroTiers, Nothing)
		End Function
		Public Shared Function Load(numeroTiers As IdentifiantTiers, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadTiers(numeroTiers, handler)
		End Function

		''' <summary>
		''' Forwards to LoadDemFact, which returns Nothing for a non-positive IdDemandeFacturation.
		''' </summary>
		Public Shared Function Load(demFact As DemandeFacturation) As FactureCollection
			Return LoadDemFact(demFact, Nothing)
		End Function
		Public Shared Function Load(demFact As DemandeFacturation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadDemFact(demFact, handler)
		End Function

		''' <summary>
		''' Forwards to LoadLotPaie, which returns Nothing for a non-positive IdLotPaiements.
		''' </summary>
		Public Shared Function Load(lotPaie As LotPaiements) As FactureCollection
			Return LoadLotPaie(lotPaie, Nothing)
		End Function
		Public Shared Function Load(lotPaie As LotPaiements, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadLotPaie(lotPaie, handler)
		End Function

		''' <summary>
		''' The year-and-prestation overloads differ only in the force flag and the handler. This
		''' one never forces totals.
		''' </summary>
		Public Shared Function Load(an As Annee, prest As Prestation) As FactureCollection
			Return LoadAnneePrest(False, an, prest, Nothing)
		End Function

		Public Shared Function Load(an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAnneePrest(False, an, prest, handler)
		End Function

		Public Shared Function Load(bForceLoadTotaux As Boolean, an As Annee, prest As Prestation) As FactureCollection
			Return LoadAnneePrest(bForceLoadTotaux, an, prest, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAnneePrest(bForceLoadTotaux, an, prest, handler)
		End Function

		''' <summary>
		''' Prestation-only selection. Both prestation overloads without a flag leave totals
		''' unforced.
		''' </summary>
		Public Shared Function Load(prest As Prestation) As FactureCollection
			Return LoadPrest(False, prest, Nothing)
		End Function
		Public Shared Function Load(prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadPrest(False, prest, handler)
		End Function

		Public Shared Function Load(bForceLoadTotaux As Boolean, prest As Prestation) As FactureCollection
			Return LoadPrest(bForceLoadTotaux, prest, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadPrest(bForceLoadTotaux, prest, handler)
		End Function

		''' <summary>
		''' Year-and-organisme selection. Both an and org are required by LoadAnneeOrganisme.
		''' </summary>
		Public Shared Function Load(an As Annee, org As Organisme) As FactureCollection
			Return LoadAnneeOrganisme(False, an, org, Nothing)
		End Function
		Public Shared Function Load(an As Annee, org As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAnneeOrganisme(False, an, org, handler)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, an As Annee, org As Organisme) As FactureCollection
			Return LoadAnneeOrganisme(bForceLoadTotaux, an, org, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, an As Annee, org As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAnneeOrganisme(bForceLoadTotaux, an, org, handler)
		End Function

		''' <summary>
		''' Organisme-only selection. org is required by LoadOrganisme.
		''' </summary>
		Public Shared Function Load(org As Organisme) As FactureCollection
			Return LoadOrganisme(False, org, Nothing)
		End Function
		Public Shared Function Load(org As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadOrganisme(False, org, handler)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, org As Organisme) As FactureCollection
			Return LoadOrganisme(bForceLoadTotaux, org, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, org As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadOrganisme(bForceLoadTotaux, org, handler)
		End Function

		''' <summary>
		''' Year-only selection, with the year sent in two-digit notation by LoadAnnee.
		''' </summary>
		Public Shared Function Load(an As Annee) As FactureCollection
			Return LoadAnnee(False, an, Nothing)
		End Function
		Public Shared Function Load(an As Annee, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAnnee(False, an, handler)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, an As Annee) As FactureCollection
			Return LoadAnnee(bForceLoadTotaux, an, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, an As Annee, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAnnee(bForceLoadTotaux, an, handler)
		End Function

		''' <summary>
		''' The BordereauAtm overloads exist only with an explicit bForceLoadTotaux; no overload
		''' defaults it to False.
		''' </summary>
		Public Shared Function Load(bForceLoadTotaux As Boolean, bordAtm As BordereauAtm) As FactureCollection
			Return LoadBordereauAtm(bForceLoadTotaux, bordAtm, Nothing)
		End Function
		Public Shared Function Load(bForceLoadTotaux As Boolean, bordAtm As BordereauAtm, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadBordereauAtm(bForceLoadTotaux, bordAtm, handler)
		End Function

		''' <summary>
		''' Unpacks Prestation, Annee and TypeFacture from the AttenteFacturation. att is checked
		''' here because its properties are read before the query method runs.
		''' </summary>
		Public Shared Function LoadAttenteFacturation(att As AttenteFacturation) As FactureCollection
			If att Is Nothing Then
				Throw New ArgumentNullException(NameOf(att))
			End If
			Return LoadAttenteFacturationQuery(att.Prestation, att.Annee, att.TypeFacture, Nothing)
		End Function
		Public Shared Function LoadAttenteFacturation(att As AttenteFacturation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If att Is Nothing Then
				Throw New ArgumentNullException(NameOf(att))
			End If
			Return LoadAttenteFacturationQuery(att.Prestation, att.Annee, att.TypeFacture, handler)
		End Function

		''' <summary>
		''' typeFact is passed through as given, including Nothing. Only prest and an are checked by
		''' the query method.
		''' </summary>
		Public Shared Function LoadAttenteFacturation(prest As Prestation, an As Annee, typeFact As String) As FactureCollection
			Return LoadAttenteFacturationQuery(prest, an, typeFact, Nothing)
		End Function
		Public Shared Function LoadAttenteFacturation(prest As Prestation, an As Annee, typeFact As String, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadAttenteFacturationQuery(prest, an, typeFact, handler)
		End Function


#End Region

#Region "Chargements en base de données ( 	ciblés)"

		''' <summary>Charger les titres (octagri + manuels)</summary>
		''' <param name="an">Annee demande factu </param>
		''' <param name="orga">organisme des titres</param>
		Public Shared Function LoadTitres(an As Annee, orga As Organisme, paye As TriState) As FactureCollection
			' Year-and-organisme variant. Both values must be non-Nothing, which LoadTitresQuery
			' checks, and paye is the three-way paid filter mapped in LoadTitresQueryDataTable.
			Return LoadTitresQuery(an, orga, paye, Nothing)
		End Function

		''' <summary>Charger les titres (octagri + manuels)</summary>
		''' <param name="an">Annee demande factu </param>
		''' <param name="orga">nature des titres</param>
		Public Shared Function LoadTitres(an As Annee, orga As Organisme, paye As TriState, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadTitresQuery(an, orga, paye, handler)
		End Function

		''' <summary>Charger les titres (octagri + manuels)</summary>
		Public Shared Function LoadTitres(compta As Comptabilite, paye As TriState) As FactureCollection
			' Accounting variant. It selects by compta alone, with the same three-way paid filter.
			Return LoadTitresQuery(compta, paye, Nothing)
		End Function

		''' <summary>Charger les titres (octagri + manuels)</summary>
		Public Shared Function LoadTitres(compta As Comptabilite, paye As TriState, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadTitresQuery(compta, paye, handler)
		End Function

		''' <summary>Charge les factures de cotisations selon les critères demandés par l'utilisateur.</summary>
		Public Shared Function LoadCotisations(
					typCotis As TypeCotisation,
					dept As Departement,
					annule As TriState,
					miseFact As TriState,
					demandeFact As TriState,
					paye As TriState,
					bAdhHcp As Boolean,
					bAdhCpl As Boolean,
					bAdhCpv As Boolean,
					bAdhCplv As Boolean) As FactureCollection
			' The TypeCotisation overloads take the year from typCotis.Campagne and also filter by
			' the type's id. typCotis must therefore be checked here, before Campagne is read.
			If typCotis Is Nothing Then
				Throw New ArgumentNullException(NameOf(typCotis))
			End If
			Return LoadCotisationsQuery(typCotis.Campagne, typCotis, dept, annule, miseFact, demandeFact, paye, bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, Nothing)
		End Function

		''' <summary>Charge les factures de cotisations selon les critères demandés par l'utilisateur.</summary>
		Public Shared Function LoadCotisations(
					typCotis As TypeCotisation,
					dept As Departement,
					annule As TriState,
					miseFact As TriState,
					demandeFact As TriState,
					paye As TriState,
					bAdhHcp As Boolean,
					bAdhCpl As Boolean,
					bAdhCpv As Boolean,
					bAdhCplv As Boolean,
					handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If typCotis Is Nothing Then
				Throw New ArgumentNullException(NameOf(typCotis))
			End If
			Return LoadCotisationsQuery(typCotis.Campagne, typCotis, dept, annule, miseFact, demandeFact, paye, bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, handler)
		End Function

		''' <summary>Charge les factures de cotisations selon les critères demandés par l'utilisateur.</summary>
		Public Shared Function LoadCotisations(
					an As Annee,
					dept As Departement,
					annule As TriState,
					miseFact As TriState,
					demandeFact As TriState,
					paye As TriState,
					bAdhHcp As Boolean,
					bAdhCpl As Boolean,
					bAdhCpv As Boolean,
					bAdhCplv As Boolean) As FactureCollection
			' The Annee overloads pass Nothing for the type, which LoadCotisationsQuery turns into
			' -1 for @CdTypeCotisation.
			Return LoadCotisationsQuery(an, Nothing, dept, annule, miseFact, demandeFact, paye, bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, Nothing)
		End Function

		''' <summary>Charge les factures de cotisations selon les critères demandés par l'utilisateur.</summary>
		Public Shared Function LoadCotisations(
					an As Annee,
					dept As Departement,
					annule As TriState,
					miseFact As TriState,
					demandeFact As TriState,
					paye As TriState,
					bAdhHcp As Boolean,
					bAdhCpl As Boolean,
					bAdhCpv As Boolean,
					bAdhCplv As Boolean,
					handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadCotisationsQuery(an, Nothing, dept, annule, miseFact, demandeFact, paye, bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, handler)
		End Function

		''' <summary>
		''' The collection variant has no handler parameter. It returns Nothing for a Nothing or
		''' empty PrestationCollection, and otherwise runs one query per prestation and merges the
		''' results.
		''' </summary>
		Public Shared Function LoadForRecu(maxRecords As Integer, codeModele As Integer, an As Annee, colPrest As PrestationCollection) As FactureCollection
			Return LoadForRecuQuery(maxRecords, codeModele, an, colPrest)
		End Function
		''' <summary>
		''' Single-prestation variant. an and prest are both required, and a handler can be supplied
		''' through the next overload.
		''' </summary>
		Public Shared Function LoadForRecu(maxRecords As Integer, codeModele As Integer, an As Annee, prest As Prestation) As FactureCollection
			Return LoadForRecuQuery(maxRecords, codeModele, an, prest, Nothing)
		End Function
		Public Shared Function LoadForRecu(maxRecords As Integer, codeModele As Integer, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadForRecuQuery(maxRecords, codeModele, an, prest, handler)
		End Function

		''' <summary>
		''' Charge tous les factures en cours de paiement (sans bordereau d'un tiers donné)
		''' </summary>
		''' <param name="campagne">Annee de la demande de paiement</param>
		''' <param name="prest">prestation </param>
		''' <returns>factures </returns>
		Public Shared Function LoadEncoursForLotPaiements(campagne As GallaTor.Objets.References.Annee, prest As Lordaren.InterServices.Objets.Prestation) As FactureCollection
			' The prestation variant filters by the prestation id together with the prestation's
			' own CodeOrganisme. The category variants below do the same with the category id and
			' its code.
			Return LoadEncoursForLotPaiementsQuery(campagne, prest, Nothing)
		End Function
		''' <summary>
		''' Charge tous les factures en cours de paiement (sans bordereau d'un tiers donné)
		''' </summary>
		''' <param name="campagne">Annee de la demande de paiement</param>
		''' <param name="prest">prestation </param>
		''' <returns>factures </returns>
		''' <remarks>Generalement demandé par la suite au travers de la saisie d'un bordereau de paiement</remarks>
		Public Shared Function LoadEncoursForLotPaiements(campagne As GallaTor.Objets.References.Annee, prest As Lordaren.InterServices.Objets.Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadEncoursForLotPaiementsQuery(campagne, prest, handler)
		End Function

		''' <summary>
		''' Charge tous les factures en cours de paiement (sans bordereau d'un tiers donné)
		''' </summary>
		''' <param name="campagne">Annee de la demande de paiement</param>
		''' <param name="catPrest">Categorie de prestation </param>
		''' <returns>factures </returns>
		Public Shared Function LoadEncoursForLotPaiements(campagne As GallaTor.Objets.References.Annee, catPrest As CategoriePrestation) As FactureCollection
			' Category variant. campagne and catPrest are required, and the organisme again comes
			' from the argument itself.
			Return LoadEncoursForLotPaiementsQuery(campagne, catPrest, Nothing)
		End Function

		''' <summary>
		''' Charge tous les factures en cours de paiement (sans bordereau d'un tiers donné)
		''' </summary>
		''' <param name="campagne">Annee de la demande de paiement</param>
		''' <param name="catPrest">Categorie de prestation </param>
		''' <returns>factures </returns>
		Public Shared Function LoadEncoursForLotPaiements(campagne As GallaTor.Objets.References.Annee, catPrest As CategoriePrestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadEncoursForLotPaiementsQuery(campagne, catPrest, handler)
		End Function

		''' <summary>Charge toutes les factures de "CVO" qui sont pas encore versées à Octagri (en fonction des quitus déjà transmis).</summary>
		''' <param name="anneeCompta">Annee de la demande de facturation avec laquelle ces CVO ont été collectées.</param>
		''' <param name="orga">Organisme pour lequel la facturation va s'éditer.</param>
		Public Shared Function LoadDispoForReversementAtm(anneeCompta As Annee, orga As Organisme, bForceLoadTotaux As Boolean) As FactureCollection
			' Overloads without filterDemFact pass Nothing, which LoadBordDispoForReversementAtm
			' turns into -1 for @FilterCdDemFact.
			Return LoadBordDispoForReversementAtm(anneeCompta, orga, bForceLoadTotaux, Nothing, Nothing)
		End Function
		''' <summary>Charge toutes les factures de "CVO" qui sont pas encore versées à Octagri (en fonction des quitus déjà transmis).</summary>
		''' <param name="anneeCompta">Annee de la demande de facturation avec laquelle ces CVO ont été collectées.</param>
		''' <param name="orga">Organisme pour lequel la facturation va s'éditer.</param>
		Public Shared Function LoadDispoForReversementAtm(anneeCompta As Annee, orga As Organisme, bForceLoadTotaux As Boolean, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadBordDispoForReversementAtm(anneeCompta, orga, bForceLoadTotaux, Nothing, handler)
		End Function

		Public Shared Function LoadDispoForReversementAtm(anneeCompta As Annee, orga As Organisme, bForceLoadTotaux As Boolean, filterDemFact As DemandeFacturation) As FactureCollection
			Return LoadBordDispoForReversementAtm(anneeCompta, orga, bForceLoadTotaux, filterDemFact, Nothing)
		End Function
		''' <summary>Charge toutes les factures de "CVO" qui sont pas encore versées à Octagri (en fonction des quitus déjà transmis).</summary>
		''' <param name="anneeCompta">Annee de la demande de facturation avec laquelle ces CVO ont été collectées.</param>
		''' <param name="orga">Organisme pour lequel la facturation va s'éditer.</param>
		Public Shared Function LoadDispoForReversementAtm(anneeCompta As Annee, orga As Organisme, bForceLoadTotaux As Boolean, filterDemFact As DemandeFacturation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadBordDispoForReversementAtm(anneeCompta, orga, bForceLoadTotaux, filterDemFact, handler)
		End Function
		''' <summary>Charger les factures de cotisation payées, en fonction d'un bordereau de tiers ocre ( et mode de paiement ESPe), sur une période.</summary>
		''' <param name="campagne">Annee de la facture Charge les factures de cotisation payées en fonction d'un bordereau ocre et du mode de paiement ESPE et sur une période concernée.</param>
		''' <param name="orga">Organisme de la facture </param>
		''' <param name="espece">Mode de paiment ( ESPE, CHQ, VIR,...)</param>
		''' <param name="dtDeb">Date de début de l'édition</param>
		''' <param name="dtFin">Date de fin d'édition</param>
		Public Shared Function LoadCotisationsPayeBordereauPeriode(campagne As Annee, orga As Organisme, espece As RefFacturationDivers, dtDeb As DateTime, dtFin As DateTime) As FactureCollection
			' All five arguments are required; the query method rejects Nothing references and
			' default DateTime values.
			Return LoadCotisationsPayeBordereauPeriodeQuery(campagne, orga, espece, dtDeb, dtFin, Nothing)
		End Function
		''' <summary>Charger les factures de cotisation payées, en fonction d'un bordereau de tiers ocre ( et mode de paiement ESPe), sur une période.</summary>
		''' <param name="campagne">Annee de la facture Charge les factures de cotisation payées en fonction d'un bordereau ocre et du mode de paiement ESPE et sur une période concernée.</param>
		''' <param name="orga">Organisme de la facture </param>
		''' <param name="espece">Mode de paiment ( ESPE, CHQ, VIR,...)</param>
		''' <param name="dtDeb">Date de début de l'édition</param>
		''' <param name="dtFin">Date de fin d'édition</param>
		Public Shared Function LoadCotisationsPayeBordereauPeriode(campagne As Annee, orga As Organisme, espece As RefFacturationDivers, dtDeb As DateTime, dtFin As DateTime, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Return LoadCotisationsPayeBordereauPeriodeQuery(campagne, orga, espece, dtDeb, dtFin, handler)
		End Function
#End Region

#Region "Chargement vers data table"
		''' <summary>
		''' Builds the parameters for the transmitted-invoice procedure and returns its raw
		''' DataTable without filling a collection, so Friend callers can use the rows with their
		''' own worker. The year goes in two-digit notation, whereas LoadTitresQueryDataTable uses
		''' the four-digit notation.
		''' </summary>
		Friend Overloads Shared Function LoadFactOctagriQueryDataTable(an As Annee, orga As Organisme, paye As TriState, prest As Prestation, worker As GallaTor.Data.DBWorker, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If orga Is Nothing Then
				Throw New ArgumentNullException(NameOf(orga))
			End If
			If worker Is Nothing Then
				Throw New ArgumentNullException(NameOf(worker))
			End If
			Dim bTestPaye As Boolean
			Dim bEstPaye As Boolean
			' paye is split into two flags. UseDefault gives TestPaye False and EstPaye False;
			' TriState.True gives True and True; TriState.False gives True and False. The same
			' mapping is used for every TriState filter in this file.
			If paye = TriState.UseDefault Then
				bTestPaye = False
				bEstPaye = False
			Else
				bTestPaye = True
				bEstPaye = (paye <> TriState.False)
			End If
			' A Nothing prest is sent as -1 in @CdPrest instead of an id.
			Dim idPrest As Integer
			If prest Is Nothing Then
				idPrest = -1
			Else
				idPrest = prest.IdPrestation
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_TransmisOctagri",
										   New DbParameter() {
											  New SqlClient.SqlParameter("@ExerciceDemFact", an.Notation2Chiffres),
											  New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme),
											   New SqlClient.SqlParameter("@TestPaye", bTestPaye),
											  New SqlClient.SqlParameter("@EstPaye", bEstPaye),
											  New SqlClient.SqlParameter("@CdPrest", idPrest)
										   })
			Return dTable
		End Function
		''' <summary>
		''' Selects by accounting id through the _All procedure. The year, organisme and prestation
		''' filters of the other variant do not apply here.
		''' </summary>
		Friend Overloads Shared Function LoadFactOctagriQueryDataTable(compta As Comptabilite, paye As TriState, worker As GallaTor.Data.DBWorker, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If compta Is Nothing Then
				Throw New ArgumentNullException(NameOf(compta))
			End If
			Dim bTestPaye As Boolean
			Dim bEstPaye As Boolean
			' Same three-way mapping as above: only UseDefault leaves TestPaye False.
			If paye = TriState.UseDefault Then
				bTestPaye = False
				bEstPaye = False
			Else
				bTestPaye = True
				bEstPaye = (paye <> TriState.False)
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_TransmisOctagri_All",
										  New DbParameter() {
											 New SqlClient.SqlParameter("@CdComptabilite", compta.IdComptabilite),
											  New SqlClient.SqlParameter("@TestPaye", bTestPaye),
											  New SqlClient.SqlParameter("@EstPaye", bEstPaye)
										  })
			Return dTable
		End Function

		''' <summary>
		''' Same shape as LoadFactOctagriQueryDataTable, but for the issued-titles procedure, with
		''' the year in four-digit notation and no prestation parameter.
		''' </summary>
		Friend Overloads Shared Function LoadTitresQueryDataTable(an As Annee, orga As Organisme, paye As TriState, worker As GallaTor.Data.DBWorker, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If orga Is Nothing Then
				Throw New ArgumentNullException(NameOf(orga))
			End If
			If worker Is Nothing Then
				Throw New ArgumentNullException(NameOf(worker))
			End If
			Dim bTestPaye As Boolean
			Dim bEstPaye As Boolean
			' Example: paye = TriState.False sends TestPaye True and EstPaye False.
			If paye = TriState.UseDefault Then
				bTestPaye = False
				bEstPaye = False
			Else
				bTestPaye = True
				bEstPaye = (paye <> TriState.False)
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_TitreEmis",
										   New DbParameter() {
											  New SqlClient.SqlParameter("@Exercice", an.Notation4Chiffres),
											  New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme),
											   New SqlClient.SqlParameter("@TestPaye", bTestPaye),
											  New SqlClient.SqlParameter("@EstPaye", bEstPaye)
										   })
			Return dTable
		End Function
		''' <summary>
		''' Accounting-id variant of the issued-titles query, with the same paid-filter mapping.
		''' </summary>
		Friend Overloads Shared Function LoadTitresQueryDataTable(compta As Comptabilite, paye As TriState, worker As GallaTor.Data.DBWorker, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If compta Is Nothing Then
				Throw New ArgumentNullException(NameOf(compta))
			End If
			Dim bTestPaye As Boolean
			Dim bEstPaye As Boolean
			If paye = TriState.UseDefault Then
				bTestPaye = False
				bEstPaye = False
			Else
				bTestPaye = True
				bEstPaye = (paye <> TriState.False)
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_TitreEmis_All",
										  New DbParameter() {
											  New SqlClient.SqlParameter("@CdComptabilite", compta.IdComptabilite),
											  New SqlClient.SqlParameter("@TestPaye", bTestPaye),
											  New SqlClient.SqlParameter("@EstPaye", bEstPaye)
										  })
			Return dTable
		End Function
#End Region

#Region "Chargements en base de données (par requete)"

		''' <summary>Charger les titres émis pour une année et un organisme donnés (octagri + manuels)</summary>
		Private Shared Function LoadTitresQuery(an As Annee, orga As Organisme, paye As TriState, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			' Arguments are checked before a worker is created, so invalid input fails without
			' creating worker or collection.
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If orga Is Nothing Then
				Throw New ArgumentNullException(NameOf(orga))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			' The caller's handler is connected for the duration of the load and disconnected at
			' the end. Both calls receive the same collection, worker and handler.
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = LoadTitresQueryDataTable(an, orga, paye, worker, handler)
			' A Nothing table yields a Nothing result rather than an empty collection, so callers
			' must test for Nothing. An empty table gives an empty collection.
			If dTable Is Nothing Then
				o = Nothing
			Else
				' Fill(True, False, ...) clears any existing items and does not validate each
				' element while loading. The three-argument Fill also leaves the statistics to be
				' built on first read.
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadTitresQuery(compta As Comptabilite, paye As TriState, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If compta Is Nothing Then
				Throw New ArgumentNullException(NameOf(compta))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = LoadTitresQueryDataTable(compta, paye, worker, handler)
			' Same Nothing-table rule as the year-and-organisme variant.
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>Charge les factures de cotisations selon les critères demandés par l'utilisateur.</summary>
		Private Shared Function LoadCotisationsQuery(
					an As Annee,
					typCotis As TypeCotisation,
					dept As Departement,
					annule As TriState,
					miseFact As TriState,
					demandeFact As TriState,
					paye As TriState,
					bAdhHcp As Boolean,
					bAdhCpl As Boolean,
					bAdhCpv As Boolean,
					bAdhCplv As Boolean,
					handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			' Only the year is mandatory; a Nothing typCotis is allowed and sent as -1.
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			Dim idTypCotis As Integer
			If typCotis Is Nothing Then
				idTypCotis = -1
			Else
				idTypCotis = typCotis.IdTypeCotisation
			End If
			Dim filtreDepartement As String
			' The department is turned into a LIKE-style pattern: Bas_Rhin gives 67%, Haut_Rhin
			' gives 68%, and any other value gives a bare %.
			Select Case dept
				Case Departement.Bas_Rhin
					filtreDepartement = "67%"
				Case Departement.Haut_Rhin
					filtreDepartement = "68%"
				Case Else
					filtreDepartement = "%"
			End Select
			Dim bTestMiseEnFact As Boolean
			Dim bEstMiseEnFact As Boolean
			' The four TriState filters are each mapped to a Test and Est pair the same way. For
			' example, annule = TriState.False sends TestAnnule True and EstAnnule False, while
			' UseDefault sends False for both.
			If miseFact = TriState.UseDefault Then
				bTestMiseEnFact = False
				bEstMiseEnFact = False
			Else
				bTestMiseEnFact = True
				bEstMiseEnFact = (miseFact <> TriState.False)
			End If
			Dim bTestDemandeFact As Boolean
			Dim bEstDemandeFact As Boolean
			If demandeFact = TriState.UseDefault Then
				bTestDemandeFact = False
				bEstDemandeFact = False
			Else
				bTestDemandeFact = True
				bEstDemandeFact = (demandeFact <> TriState.False)
			End If
			Dim bTestAnnule As Boolean
			Dim bEstAnnule As Boolean
			If annule = TriState.UseDefault Then
				bTestAnnule = False
				bEstAnnule = False
			Else
				bTestAnnule = True
				bEstAnnule = (annule <> TriState.False)
			End If
			Dim bTestPaye As Boolean
			Dim bEstPaye As Boolean
			If paye = TriState.UseDefault Then
				bTestPaye = False
				bEstPaye = False
			Else
				bTestPaye = True
				bEstPaye = (paye <> TriState.False)
			End If

			' The worker and collection are created only after every parameter value has been
			' worked out.
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			' The four membership Booleans are sent as given, without any TriState translation.
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_Cotisation",
										  New SqlClient.SqlParameter() {
											 New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres),
											 New SqlClient.SqlParameter("@CdTypeCotisation", idTypCotis),
											 New SqlClient.SqlParameter("@Departement", filtreDepartement),
											 New SqlClient.SqlParameter("@TestMiseEnFact", bTestMiseEnFact),
											 New SqlClient.SqlParameter("@EstMiseEnFact", bEstMiseEnFact),
											 New SqlClient.SqlParameter("@TestDemandeFact", bTestDemandeFact),
											 New SqlClient.SqlParameter("@EstDemandeFact", bEstDemandeFact),
											 New SqlClient.SqlParameter("@TestAnnule", bTestAnnule),
											 New SqlClient.SqlParameter("@EstAnnule", bEstAnnule),
											 New SqlClient.SqlParameter("@TestPaye", bTestPaye),
											 New SqlClient.SqlParameter("@EstPaye", bEstPaye),
											 New SqlClient.SqlParameter("@AdhHCP", bAdhHcp),
											 New SqlClient.SqlParameter("@AdhCPL", bAdhCpl),
											 New SqlClient.SqlParameter("@AdhCPV", bAdhCpv),
											 New SqlClient.SqlParameter("@AdhCPLV", bAdhCplv)
										  })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadForRecuQuery(maxRecords As Integer, codeModele As Integer, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If prest Is Nothing Then
				Throw New ArgumentNullException(NameOf(prest))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim maxTiers As New SqlClient.SqlParameter("@MaxTiers", SqlDbType.Int)
			Dim idEdit As New SqlClient.SqlParameter("@idEdit", SqlDbType.Int)
			Dim codeAnnee As New SqlClient.SqlParameter("@CdAnnee", SqlDbType.Char, 2)
			Dim codePrest As New SqlClient.SqlParameter("@TypePrest", SqlDbType.Char, 4)
			maxTiers.Value = maxRecords
			idEdit.Value = codeModele
			codeAnnee.Value = an.Notation2Chiffres
			codePrest.Value = prest.IdPrestation
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_cherche_edit_masse_recu",
										  New SqlClient.SqlParameter() {maxTiers, idEdit, codeAnnee, codePrest})
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function
		''' <summary>
		''' Merges one receipt query per prestation into a single collection. It has no handler, and
		''' it does not check maxRecords or codeModele.
		''' </summary>
		Private Shared Function LoadForRecuQuery(maxRecords As Integer, codeModele As Integer, an As Annee, colPrest As PrestationCollection) As FactureCollection
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If colPrest Is Nothing OrElse colPrest.Count = 0 Then
				Return Nothing
			End If
			Dim o As FactureCollection = NewInstance()
			For Each prest As Prestation In colPrest
				' Each prestation goes through the public single-prestation LoadForRecu, so each
				' sub-query gets its own worker and no handler. A prestation whose query returns
				' Nothing is skipped.
				Dim colPr As FactureCollection = LoadForRecu(maxRecords, codeModele, an, prest)
				If colPr IsNot Nothing Then
					For Each fact As Facture In colPr
						o.Add(fact)
					Next
				End If
			Next
			' The merged list is re-wrapped through NewInstance(IEnumerable), which sorts by
			' NumeroTiers and builds the statistics immediately. Invoices of the same tiers from
			' different prestations therefore end up next to each other.
			Return NewInstance(From f In o Order By f.NumeroTiers)
		End Function
		Private Shared Function LoadEncoursForLotPaiementsQuery(campagne As GallaTor.Objets.References.Annee, prest As Lordaren.InterServices.Objets.Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If campagne Is Nothing Then
				Throw New ArgumentNullException(NameOf(campagne))
			End If
			If prest Is Nothing Then
				Throw New ArgumentNullException(NameOf(prest))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			' @CdOrganisme comes from the prestation itself, so the caller does not choose the
			' organisme separately.
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_EnCoursForLotPaiements_Prest",
										  New SqlClient.SqlParameter() {
											 New SqlClient.SqlParameter("@CdPrestation", prest.IdPrestation),
											 New SqlClient.SqlParameter("@CdOrganisme", prest.CodeOrganisme),
											 New SqlClient.SqlParameter("@CdCampagne", campagne.Notation2Chiffres)
										  })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadEncoursForLotPaiementsQuery(campagne As GallaTor.Objets.References.Annee, catPrest As CategoriePrestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If campagne Is Nothing Then
				Throw New ArgumentNullException(NameOf(campagne))
			End If
			If catPrest Is Nothing Then
				Throw New ArgumentNullException(NameOf(catPrest))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			' Same pattern as the prestation variant, keyed by category id and the category's own
			' organisme code.
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_EnCoursForLotPaiements_CatPrest",
										  New SqlClient.SqlParameter() {
											 New SqlClient.SqlParameter("@CdCategorie", catPrest.IdCategorie),
											 New SqlClient.SqlParameter("@CdOrganisme", catPrest.CodeOrganisme),
											 New SqlClient.SqlParameter("@CdCampagne", campagne.Notation2Chiffres)
										  })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Calls the procedure with an empty parameter array, making it the unfiltered load. It
		''' uses the four-argument Fill so that bForceLoadTotaux takes effect.
		''' </summary>
		Private Shared Function LoadAll(bForceLoadTotaux As Boolean, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_All",
										   New SqlClient.SqlParameter() {})
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Friend DataTable variant that runs with a caller's worker. It connects no handler events
		''' itself and only forwards handler to GetDataTable. A non-positive IdBordereau returns
		''' Nothing without calling the database.
		''' </summary>
		Friend Overloads Shared Function LoadBordDataTable(worker As GallaTor.Data.DBWorker, bord As Bordereau, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If bord Is Nothing Then
				Throw New ArgumentNullException(NameOf(bord))
			End If
			If bord.IdBordereau <= 0 Then
				Return Nothing
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_Bordereau",
										   New System.Data.Common.DbParameter() {
											  New SqlClient.SqlParameter("@CdBordereau", bord.IdBordereau)
										   })
			Return dTable
		End Function
		''' <summary>
		''' Same rules as LoadBordDataTable, keyed by IdMuseTitre.
		''' </summary>
		Friend Shared Function LoadTitreMuseDataTable(worker As GallaTor.Data.DBWorker, tit As TitreMuse, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If tit Is Nothing Then
				Throw New ArgumentNullException(NameOf(tit))
			End If
			If tit.IdMuseTitre <= 0 Then
				Return Nothing
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_MuseTitre",
										   New System.Data.Common.DbParameter() {
											  New SqlClient.SqlParameter("@CdMuseTitre", tit.IdMuseTitre)
										   })
			Return dTable
		End Function
		''' <summary>
		''' Same rules as LoadBordDataTable, keyed by IdDemandeFacturation.
		''' </summary>
		Friend Overloads Shared Function LoadDemFactDataTable(worker As GallaTor.Data.DBWorker, demFact As DemandeFacturation, handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
			If demFact Is Nothing Then
				Throw New ArgumentNullException(NameOf(demFact))
			End If
			If demFact.IdDemandeFacturation <= 0 Then
				Return Nothing
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_DemFact",
										   New System.Data.Common.DbParameter() {
											  New SqlClient.SqlParameter("@CdDemandeFact", demFact.IdDemandeFacturation)
										   })
			Return dTable
		End Function
		Private Shared Function LoadBord(bord As Bordereau, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If bord Is Nothing Then
				Throw New ArgumentNullException(NameOf(bord))
			End If
			' The id check is repeated before a worker is created, so a non-positive IdBordereau
			' returns Nothing without creating worker or collection.
			If bord.IdBordereau <= 0 Then
				Return Nothing
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = LoadBordDataTable(worker, bord, handler)
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadTitreMuse(tit As TitreMuse, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If tit Is Nothing Then
				Throw New ArgumentNullException(NameOf(tit))
			End If
			' A non-positive IdMuseTitre returns Nothing before any worker or collection exists.
			If tit.IdMuseTitre <= 0 Then
				Return Nothing
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = LoadTitreMuseDataTable(worker, tit, handler)
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadBordTransDetteAtm(bord As BordereauTransDetteAtm, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If bord Is Nothing Then
				Throw New ArgumentNullException(NameOf(bord))
			End If
			' A non-positive IdBordereauTransDetteAtm returns Nothing before any worker or
			' collection exists.
			If bord.IdBordereauTransDetteAtm <= 0 Then
				Return Nothing
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_BordereauTransDetteATM",
										 New SqlClient.SqlParameter() {
											New SqlClient.SqlParameter("@CdTransfertDetteAtm", bord.IdBordereauTransDetteAtm)
										 })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' All three arguments are required. The tiers identifier is split into its TypeTiers and
		''' Numero parts, and the year goes in two-digit notation.
		''' </summary>
		Private Shared Function LoadTiersAnneePrest(numeroTiers As IdentifiantTiers, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If numeroTiers Is Nothing Then
				Throw New ArgumentNullException(NameOf(numeroTiers))
			End If
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If prest Is Nothing Then
				Throw New ArgumentNullException(NameOf(prest))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_TiersAnneePrest",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@TypeTiers", numeroTiers.TypeTiers),
											  New SqlClient.SqlParameter("@NumeroTiers", numeroTiers.Numero),
											  New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres),
											  New SqlClient.SqlParameter("@CdPrestation", prest.IdPrestation)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Same split of the tiers identifier into type and number, with no year or prestation
		''' filter.
		''' </summary>
		Private Shared Function LoadTiers(numeroTiers As IdentifiantTiers, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If numeroTiers Is Nothing Then
				Throw New ArgumentNullException(NameOf(numeroTiers))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_Tiers",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@TypeTiers", numeroTiers.TypeTiers),
											  New SqlClient.SqlParameter("@NumeroTiers", numeroTiers.Numero)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadDemFact(demFact As DemandeFacturation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If demFact Is Nothing Then
				Throw New ArgumentNullException(NameOf(demFact))
			End If
			' A non-positive IdDemandeFacturation returns Nothing without querying.
			If demFact.IdDemandeFacturation <= 0 Then
				Return Nothing
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = LoadDemFactDataTable(worker, demFact, handler)
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadLotPaie(lotPaie As LotPaiements, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If lotPaie Is Nothing Then
				Throw New ArgumentNullException(NameOf(lotPaie))
			End If
			' A non-positive IdLotPaiements returns Nothing without querying.
			If lotPaie.IdLotPaiements <= 0 Then
				Return Nothing
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_LotPaiements",
										  New SqlClient.SqlParameter() {
											 New SqlClient.SqlParameter("@CdLotPaiements", lotPaie.IdLotPaiements)
										  })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Passes bForceLoadTotaux to the four-argument Fill, as do the year, organisme and
		''' BordereauAtm loaders that follow.
		''' </summary>
		Private Shared Function LoadPrest(bForceLoadTotaux As Boolean, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If prest Is Nothing Then
				Throw New ArgumentNullException(NameOf(prest))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_Prest",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@CdPrestation", prest.IdPrestation)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Both an and prest are required; the year is sent in two-digit notation.
		''' </summary>
		Private Shared Function LoadAnneePrest(bForceLoadTotaux As Boolean, an As Annee, prest As Prestation, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If prest Is Nothing Then
				Throw New ArgumentNullException(NameOf(prest))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_AnneePrest",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres),
											  New SqlClient.SqlParameter("@CdPrestation", prest.IdPrestation)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Only org is required, and the organisme is sent by its IdOrganisme.
		''' </summary>
		Private Shared Function LoadOrganisme(bForceLoadTotaux As Boolean, org As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If org Is Nothing Then
				Throw New ArgumentNullException(NameOf(org))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_Organisme",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@CdOrganisme", org.IdOrganisme)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Both an and org are required; the year is sent in two-digit notation.
		''' </summary>
		Private Shared Function LoadAnneeOrganisme(bForceLoadTotaux As Boolean, an As Annee, org As Organisme, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			If org Is Nothing Then
				Throw New ArgumentNullException(NameOf(org))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_AnneeOrganisme",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres),
											  New SqlClient.SqlParameter("@CdOrganisme", org.IdOrganisme)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Only an is required; no other filter is sent.
		''' </summary>
		Private Shared Function LoadAnnee(bForceLoadTotaux As Boolean, an As Annee, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_Annee",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' Unlike the bordereau loaders above, there is no id check here: IdBordereauAtm is sent
		''' whatever its value.
		''' </summary>
		Private Shared Function LoadBordereauAtm(bForceLoadTotaux As Boolean, bordAtm As BordereauAtm, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If bordAtm Is Nothing Then
				Throw New ArgumentNullException(NameOf(bordAtm))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_BordereauATM",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@CdBordereauATM", bordAtm.IdBordereauAtm)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		Private Shared Function LoadAttenteFacturationQuery(prest As Prestation, an As Annee, typeFact As String, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If prest Is Nothing Then
				Throw New ArgumentNullException(NameOf(prest))
			End If
			If an Is Nothing Then
				Throw New ArgumentNullException(NameOf(an))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_AFacturerPrestationAnnee",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@TypeFacture", typeFact),
											  New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres),
											  New SqlClient.SqlParameter("@CdOrganismeFact", prest.CodeOrganisme),
											  New SqlClient.SqlParameter("@IdPrestation", prest.IdPrestation)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function


		Private Shared Function LoadBordDispoForReversementAtm(
			anneeCompta As Annee,
			orga As Organisme,
			bForceLoadTotaux As Boolean,
			filterDemFact As DemandeFacturation,
			handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If anneeCompta Is Nothing Then
				Throw New ArgumentNullException(NameOf(anneeCompta))
			End If
			If orga Is Nothing Then
				Throw New ArgumentNullException(NameOf(orga))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim idDemFactFilter = -1
			If filterDemFact IsNot Nothing Then
				idDemFactFilter = filterDemFact.IdDemandeFacturation
			End If
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_DisponibleATM",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme),
											  New SqlClient.SqlParameter("@TypeSpecial", "CVO%"),
											  New SqlClient.SqlParameter("@AnneeTitre", anneeCompta.Notation2Chiffres),
											  New SqlClient.SqlParameter("@FilterCdDemFact", idDemFactFilter)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable, bForceLoadTotaux)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function

		''' <summary>
		''' All five inputs are checked. The date checks compare against the default DateTime, since
		''' a DateTime structure cannot itself be Nothing.
		''' </summary>
		Private Shared Function LoadCotisationsPayeBordereauPeriodeQuery(campagne As Annee, orga As Organisme, espece As RefFacturationDivers, dtDeb As DateTime, dtFin As DateTime, handler As EventHandler(Of DataProcessingEventArgs)) As FactureCollection
			If campagne Is Nothing Then
				Throw New ArgumentNullException(NameOf(campagne))
			End If
			If orga Is Nothing Then
				Throw New ArgumentNullException(NameOf(orga))
			End If
			If espece Is Nothing Then
				Throw New ArgumentNullException(NameOf(espece))
			End If
			' In VB, comparing a DateTime to Nothing tests for its default value,
			' DateTime.MinValue. Only that exact value is rejected, and it is reported as
			' ArgumentNullException.
			If dtDeb = Nothing Then
				Throw New ArgumentNullException(NameOf(dtDeb))
			End If
			If dtFin = Nothing Then
				Throw New ArgumentNullException(NameOf(dtFin))
			End If
			Dim worker As Lordaren.Core.Data.NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
			Dim o As FactureCollection = NewInstance()
			ConnectDataProcessingEvents(o, worker, handler)
			Dim campCapp As String
			' Is compares references, so only the SpecialAllAnnee instance itself maps to the %
			' wildcard. Any other Annee object is sent in two-digit notation.
			If campagne Is Annee.SpecialAllAnnee Then
				campCapp = "%"
			Else
				campCapp = campagne.Notation2Chiffres
			End If
			Dim espe As String
			' A ValRef of ALL is turned into % in the same way; any other code is sent unchanged.
			If espece.ValRef = "ALL" Then
				espe = "%"
			Else
				espe = espece.ValRef
			End If
			' .Date drops the time of day from both bounds, so a value at 17:30 is sent as
			' midnight of the same day.
			Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_FACTURE_BordereauAnneeEspecePeriode",
										   New SqlClient.SqlParameter() {
											  New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme),
											  New SqlClient.SqlParameter("@Campagne", campCapp),
											  New SqlClient.SqlParameter("@Espece", espe),
											  New SqlClient.SqlParameter("@DtDebut", dtDeb.Date),
											  New SqlClient.SqlParameter("@DtFin", dtFin.Date)
										   })
			If dTable Is Nothing Then
				o = Nothing
			Else
				o.Fill(True, False, dTable)
			End If
			DisconnectDataProcessingEvents(o, worker, handler)
			Return o
		End Function


#End Region

	End Class
End Namespace
