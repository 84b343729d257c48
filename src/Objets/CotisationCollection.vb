' Holds a serializable, updatable list of Cotisation objects and builds it from stored-procedure
' results. Each shared Load variant checks its key, creates a fresh data worker, wires the
' optional DataProcessing handler between worker and collection, fetches a DataTable, fills the
' list (clearing it first, without auto-validation), then unhooks the events. A private flag is
' set only for the span of a Fill call, and while it is set CheckElementLoading pulls each
' element's related data; the same flag also travels through the custom serialization. Several
' searches turn three-valued TriState filters into test/value bit pairs before sending them. List
' changes re-raise notifications for two computed properties that bound views read.
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports Lordaren.InterServices.Objets
Imports GallaTor.FastSerializer
Imports Microsoft.Data

Namespace Objets
''' <summary>
''' Sealed collection of Cotisation built on the updatable base collection, which supplies Fill,
''' Items, SelectedItems, InitializeCollection and the property-change plumbing used here. Both
''' constructors are private, so instances come only from the shared factories and loaders below or
''' from deserialization.
''' </summary>
<Serializable()> _
Public NotInheritable Class CotisationCollection
    Inherits BaseUpdatableDataEntityCollection(Of Cotisation)

    ' =============================================================================
    ' Constructeurs
    ' =============================================================================
#Region "Constructeurs"

    ''' <summary>
    ''' Kept private so callers go through NewInstance or a Load method; the base constructor runs
    ''' with its defaults and the force-load flag starts False.
    ''' </summary>
    Private Sub New()
    End Sub

    'used for serializable
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                    ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Adds nothing to the base restore; the extra force-load flag is read back separately in
        ' InternalDeserializeOwnedData.
        MyBase.New(info, context)
    End Sub

#End Region

#Region "Data Serialization"

    ''' <summary>
    ''' Overridden only to carry the SecurityCritical attribute on the serialization entry point;
    ''' all the work is done by the base implementation.
    ''' </summary>
    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                                       ByVal context As System.Runtime.Serialization.StreamingContext)

        ' The flag is not written here; it goes through InternalSerializeOwnedData, which the fast
        ' serializer path uses.
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Writes the base class's owned data first and then this class's single extra field;
    ''' InternalDeserializeOwnedData must read in exactly the same order or every later value
    ''' shifts.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, _
                                                       ByVal context As Object)

        ' A null writer is rejected up front, before the base class gets a chance to use it.
        If writer Is Nothing Then Throw New ArgumentNullException("writer")

        ' Base data goes first so that the Boolean written next sits at a fixed position just
        ' after it.
        MyBase.InternalSerializeOwnedData(writer, context)
        With writer
            ' Exactly one Boolean is appended; any new field must be appended after it here and
            ' read at the matching position in InternalDeserializeOwnedData.
            .Write(_ForceLoadRelatedElements)
        End With

    End Sub

    ''' <summary>
    ''' Mirror of InternalSerializeOwnedData: restores base data, then the force-load flag, in the
    ''' order they were written.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, _
                                                         ByVal context As Object)

        ' A null reader is rejected before anything is consumed from the stream.
        If reader Is Nothing Then Throw New ArgumentNullException("reader")

        ' Must run before reading the flag because the base payload precedes it in the stream.
        MyBase.InternalDeserializeOwnedData(reader, context)
        With reader
            ' Restores the flag as it was at serialization time; outside a Fill call that is
            ' normally False, since both Fill overloads leave it False on return.
            _ForceLoadRelatedElements = .ReadBoolean
        End With

    End Sub

#End Region

    ' =============================================================================
    ' SGBD
    ' =============================================================================

#Region "Accesseurs aux données"

    ''' <summary>
    ''' Worker the base class uses for saving changes; it is the same kind of worker the loaders
    ''' below create.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
        Get
            ' A new worker is created on every access and nothing is cached, so two reads give two
            ' independent workers.
            Return NewInterServicesDataWorker.NewInstance
        End Get
    End Property

#End Region

    ' =============================================================================
    ' Méthodes Publiques
    ' =============================================================================

#Region "Méthodes Publiques"

    ''' <summary>
    ''' Permet le remplissage de la collection à partir d'un datatable
    ''' </summary>
    ''' <param name="bClearCollectionBefore">Indique si la collection doit etre vidée avant remplissage</param>
    ''' <param name="bAutoValidateOnElementLoading">Indique si la collection doit etre validée à la fin du remplissage
    ''' (ie Validate(True) si aucune erreur lors du parcours des éléments</param>
    ''' <param name="dTable">Le datatable</param>
    Public Overloads Overrides Sub Fill(ByVal bClearCollectionBefore As Boolean, _
                                        ByVal bAutoValidateOnElementLoading As Boolean, _
                                        ByVal dTable As DataTable)
        ' The plain three-argument Fill always runs with the flag cleared, so CheckElementLoading
        ' does not call LoadAllRelated for elements checked during this call.
        _ForceLoadRelatedElements = False
        ' Clearing and validation behaviour are left entirely to the base Fill; only the flag
        ' differs between the two overloads.
        MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
    End Sub

    ''' <summary>
    ''' Remplissage de la collection à partir d'un datatable avec gestion du bChargeElements des éléments
    ''' </summary>
    ''' <param name="bClearCollectionBefore">Indique si la collection doit etre vidée avant remplissage</param>
    ''' <param name="bAutoValidateOnElementLoading">Indique si la collection doit etre validée à la fin du remplissage
    ''' (ie Validate(true) si aucune erreur lors du parcours des éléments</param>
    ''' <param name="dTable">Le datatable à utiliser</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <remarks></remarks>
    Public Overloads Sub Fill(ByVal bClearCollectionBefore As Boolean, _
                              ByVal bAutoValidateOnElementLoading As Boolean, _
                              ByVal dTable As DataTable, _
                              ByVal bForceLoadRelatedElements As Boolean)
        ' The flag is read by CheckElementLoading, so elements checked while this base Fill runs
        ' get their related data loaded when True.
        _ForceLoadRelatedElements = bForceLoadRelatedElements
        ' Calls MyBase.Fill directly rather than the overridden three-argument Fill, which would
        ' reset the flag to False before any element is checked.
        MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
        ' Cleared afterwards so later fills, checks and serialization do not inherit a True value
        ' from this call.
        _ForceLoadRelatedElements = False
    End Sub

#End Region

    ' =============================================================================
    ' Evènements
    ' =============================================================================
#Region "Evènements"

    ''' <summary>
    ''' Set only inside the four-argument Fill and restored from a serialized stream;
    ''' CheckElementLoading reads it for each element being loaded.
    ''' </summary>
    Private _ForceLoadRelatedElements As Boolean

    ''' <summary>
    ''' Per-element hook: rejects a null element, optionally loads its related data, then defers to
    ''' the base check and returns that result unchanged.
    ''' </summary>
    Protected Overrides Function CheckElementLoading(ByVal element As Cotisation) As Boolean
        ' A null element is an error here rather than something to skip.
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        Else
            ' LoadAllRelated runs before the base check, so whatever the base check inspects
            ' already has related data loaded; it runs once per element checked.
            If _ForceLoadRelatedElements Then element.LoadAllRelated()
            ' Returns the base result unchanged; this override changes no accept or reject
            ' decision.
            Return MyBase.CheckElementLoading(element)
        End If
    End Function

    ''' <summary>
    ''' After the base handling, raises change notifications for the two computed properties that
    ''' depend on list content, so bound views re-read them on every add, remove, reset or item
    ''' change.
    ''' </summary>
    Protected Overrides Sub OnListChanged( _
        ByVal e As System.ComponentModel.ListChangedEventArgs)
        ' Base handling comes first so the list is in its new state when listeners re-read the
        ' dependent properties.
        MyBase.OnListChanged(e)
        ' SelectedItemsCanBeDeleted stores nothing, so listeners learn of a change only through
        ' this notification.
        OnPropertyChanged("SelectedItemsCanBeDeleted")
        ' TotauxArticles is rebuilt on each read, so this notification is what prompts a bound
        ' view to fetch a fresh one.
        OnPropertyChanged("TotauxArticles")
    End Sub


#End Region


    ' =============================================================================
    ' Accesseurs
    ' =============================================================================

#Region "Accesseurs publics"

    ''' <summary>
    ''' True as soon as at least one selected cotisation is neither validated nor has editions.
    ''' Example: a selection of one validated item and one unvalidated item without editions gives
    ''' True; a selection where every item is validated or has editions gives False; an empty
    ''' selection gives False.
    ''' </summary>
    Public Overloads ReadOnly Property SelectedItemsCanBeDeleted() As Boolean
        Get
            ' And (not AndAlso) evaluates both CotisationValidee and HasEditions for each item;
            ' Any stops at the first item that matches.
            Return (From cotis In SelectedItems _
                   Where (Not cotis.CotisationValidee) And (Not cotis.HasEditions)).Any
        End Get
    End Property

    ''' <summary>
    ''' Computed on each read from the current contents; no totals object is kept between reads.
    ''' </summary>
    Public Overloads ReadOnly Property TotauxArticles() As TotalArticleCotisationCollection
        Get
            ' Builds a new totals collection from this collection every time, so repeated reads
            ' return separate objects.
            Return TotalArticleCotisationCollection.NewInstance(Me)
        End Get
    End Property

    ''' <summary>
    ''' Loads related data for every item already in the list, independent of the force-load flag;
    ''' useful after a fill done without forcing.
    ''' </summary>
    Public Sub ForceLoadItemsRelatedElements()
        ' Iterates Items directly, so every element is processed whether or not it is selected.
        For Each cot As Cotisation In Items
            ' One LoadAllRelated call per element; for a list of n items this means n separate
            ' loads.
            cot.LoadAllRelated()
        Next
    End Sub

#End Region

    ' =============================================================================
    ' Fabriques
    ' =============================================================================
#Region "Fabriques"

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Shared Function NewInstance() As CotisationCollection
        ' The single place the private constructor is called from the factories;
        ' InternalLoadForVerif calls the constructor directly, which has the same effect.
        Return New CotisationCollection()
    End Function

    ''' <summary>
    ''' Builds a collection from an in-memory sequence such as a LINQ query result instead of a
    ''' DataTable, without going through the database.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of Cotisation)) As CotisationCollection
        ' Created through NewInstance so the collection starts in the same state as one about to
        ' be loaded from the database.
        Dim tmp As CotisationCollection = NewInstance()
        ' The base class populates the new list from the sequence; Fill and its force-load flag
        ' are not involved on this path.
        tmp.InitializeCollection(queryResult)
        Return tmp
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="ti">Le tiers</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal ti As Tiers, _
                                          ByVal bForceLoadRelatedElements As Boolean) _
        As CotisationCollection
        ' A null Tiers is rejected here; LoadTiers then applies its own null check to the
        ' NumeroTiers taken from it.
        If ti Is Nothing Then
            Throw New ArgumentNullException("ti")
        Else
            ' Delegates with no handler; the query key is the tiers number and type carried by
            ' NumeroTiers.
            Return LoadTiers(ti.NumeroTiers, bForceLoadRelatedElements, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="ti">Le tiers</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal ti As Tiers, _
                                          ByVal bForceLoadRelatedElements As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same null check as the overload without a handler, so both behave alike on a missing
        ' Tiers.
        If ti Is Nothing Then
            Throw New ArgumentNullException("ti")
        Else
            ' The handler is passed through to both the event wiring and the data fetch inside
            ' LoadTiers.
            Return LoadTiers(ti.NumeroTiers, bForceLoadRelatedElements, handler)
        End If
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="numeroTiers">Identifiant unique du tiers</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal numeroTiers As IdentifiantTiers, _
                                          ByVal bForceLoadRelatedElements As Boolean) _
        As CotisationCollection
        ' No check here; a null numeroTiers is rejected inside LoadTiers.
        Return LoadTiers(numeroTiers, bForceLoadRelatedElements, Nothing)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="numeroTiers">Identifiant unique du tiers</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal numeroTiers As IdentifiantTiers, _
                                          ByVal bForceLoadRelatedElements As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same as the overload above but forwards the DataProcessing handler.
        Return LoadTiers(numeroTiers, bForceLoadRelatedElements, handler)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="bord">Le bordereau</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal bord As Bordereau) As CotisationCollection
        ' This bordereau overload offers no force-load option; LoadBord fills through the
        ' three-argument Fill, which clears the flag.
        Return LoadBord(bord, Nothing)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="bord">Le bordereau</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal bord As Bordereau, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Forwards the handler; a bordereau id of zero or less makes LoadBord return Nothing
        ' without querying.
        Return LoadBord(bord, handler)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="orga">L'organisme</param>
    ''' <param name="an">L'annee</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal orga As Organisme, _
                                          ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal bForceLoadRelatedElements As Boolean) As CotisationCollection
        ' Both orga and an must be non-null; LoadOrgaAnnee throws otherwise.
        Return LoadOrgaAnnee(orga, an, bForceLoadRelatedElements, Nothing)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="orga">L'organisme</param>
    ''' <param name="an">L'annee</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal orga As Organisme, _
                                          ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal bForceLoadRelatedElements As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CotisationCollection
        ' Same as above with the DataProcessing handler forwarded.
        Return LoadOrgaAnnee(orga, an, bForceLoadRelatedElements, handler)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="typCotis">Le type de cotisation</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal typCotis As TypeCotisation, _
                                          ByVal bForceLoadRelatedElements As Boolean) _
        As CotisationCollection
        ' A type whose IdTypeCotisation is zero or negative yields Nothing rather than an empty
        ' collection.
        Return LoadTypeCot(typCotis, bForceLoadRelatedElements, Nothing)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="typCotis">Le type de cotisation</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal typCotis As TypeCotisation, _
                                          ByVal bForceLoadRelatedElements As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same as above with the DataProcessing handler forwarded.
        Return LoadTypeCot(typCotis, bForceLoadRelatedElements, handler)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="bord">Le bordereau de transfert de dette ATM</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal bord As BordereauTransDetteAtm, _
                                          ByVal bForceLoadRelatedElements As Boolean) _
        As CotisationCollection
        ' A bordereau id of zero or less yields Nothing without a database call.
        Return LoadTransDetteAtm(bord, bForceLoadRelatedElements, Nothing)
    End Function

    ''' <summary>
    ''' Instanciation d'un objet de la classe
    ''' </summary>
    ''' <param name="bord">Le bordereau de transfert de dette ATM</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal bord As BordereauTransDetteAtm, _
                                          ByVal bForceLoadRelatedElements As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same as above with the DataProcessing handler forwarded.
        Return LoadTransDetteAtm(bord, bForceLoadRelatedElements, handler)
    End Function

    ''' <summary>
    ''' Recherche généraliste
    ''' </summary>
    ''' <param name="an">L'annee</param>
    ''' <param name="typCotis">Le type de cotisation (obligatoire)</param>
    ''' <param name="dept">Un departement (facultatif=Nothing)</param>
    ''' <param name="annule">Etat 'annulee' (facultatif=Nothing)</param>
    ''' <param name="miseFact">Etat 'mise en facturation' (facultatif=Nothing)</param>
    ''' <param name="demandeFact">Etat 'demande de facturation' (facultatif=Nothing)</param>
    ''' <param name="paye">Etat 'payee' (facultatif=Nothing)</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal typCotis As TypeCotisation, _
                                          ByVal dept As GallaTor.Objets.References.Departement, _
                                          ByVal annule As TriState, _
                                          ByVal miseFact As TriState, _
                                          ByVal demandeFact As TriState, _
                                          ByVal paye As TriState, _
                                          ByVal bAdhHcp As Boolean, _
                                          ByVal bAdhCpl As Boolean, _
                                          ByVal bAdhCpv As Boolean, _
                                          ByVal bAdhCplv As Boolean) _
        As CotisationCollection
        ' Typed search: unlike the overload without typCotis, a null type is an error here, and
        ' the type's id becomes the @CdTypeCotisation filter.
        Return LoadMultiSelect(an, typCotis, dept, _
                               annule, miseFact, demandeFact, paye, _
                               bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, _
                               Nothing)
    End Function

    ''' <summary>
    ''' Recherche généraliste
    ''' </summary>
    ''' <param name="an">L'annee</param>
    ''' <param name="typCotis">Le type de cotisation (obligatoire)</param>
    ''' <param name="dept">Un departement (facultatif=Nothing)</param>
    ''' <param name="annule">Etat 'annulee' (facultatif=Nothing)</param>
    ''' <param name="miseFact">Etat 'mise en facturation' (facultatif=Nothing)</param>
    ''' <param name="demandeFact">Etat 'demande de facturation' (facultatif=Nothing)</param>
    ''' <param name="paye">Etat 'payee' (facultatif=Nothing)</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal typCotis As TypeCotisation, _
                                          ByVal dept As GallaTor.Objets.References.Departement, _
                                          ByVal annule As TriState, _
                                          ByVal miseFact As TriState, _
                                          ByVal demandeFact As TriState, _
                                          ByVal paye As TriState, _
                                          ByVal bAdhHcp As Boolean, _
                                          ByVal bAdhCpl As Boolean, _
                                          ByVal bAdhCpv As Boolean, _
                                          ByVal bAdhCplv As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same as above with the DataProcessing handler forwarded to the worker and the fetch.
        Return LoadMultiSelect(an, typCotis, dept, _
                               annule, miseFact, demandeFact, paye, _
                               bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, _
                               handler)
    End Function

    ''' <summary>
    ''' Recherche generaliste
    ''' </summary>
    ''' <param name="an">l'annee</param>
    ''' <param name="dept">un departement (facultatif=Nothing)</param>
    ''' <param name="annule">Etat 'annulee' (facultatif=Nothing)</param>
    ''' <param name="miseFact">Etat 'mise en facturation' (facultatif=Nothing)</param>
    ''' <param name="demandeFact">Etat 'demande de facturation' (facultatif=Nothing)</param>
    ''' <param name="paye">Etat 'payee' (facultatif=Nothing)</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal dept As GallaTor.Objets.References.Departement, _
                                          ByVal annule As TriState, _
                                          ByVal miseFact As TriState, _
                                          ByVal demandeFact As TriState, _
                                          ByVal paye As TriState, _
                                          ByVal bAdhHcp As Boolean, _
                                          ByVal bAdhCpl As Boolean, _
                                          ByVal bAdhCpv As Boolean, _
                                          ByVal bAdhCplv As Boolean) _
        As CotisationCollection
        ' Search across all types: LoadMultiSelect passes Nothing as the type, which dTableLoad
        ' turns into -1 for @CdTypeCotisation.
        Return LoadMultiSelect(an, dept, annule, miseFact, demandeFact, paye, _
                               bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, Nothing)
    End Function

    ''' <summary>
    ''' Recherche generaliste
    ''' </summary>
    ''' <param name="an">l'annee</param>
    ''' <param name="dept">un departement (facultatif=Nothing)</param>
    ''' <param name="annule">Etat 'annulee' (facultatif=Nothing)</param>
    ''' <param name="miseFact">Etat 'mise en facturation' (facultatif=Nothing)</param>
    ''' <param name="demandeFact">Etat 'demande de facturation' (facultatif=Nothing)</param>
    ''' <param name="paye">Etat 'payee' (facultatif=Nothing)</param>
    ''' <param name="handler">Le délégué à l'évènement DataProcessing du worker à utiliser</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function Load(ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal dept As GallaTor.Objets.References.Departement, _
                                          ByVal annule As TriState, _
                                          ByVal miseFact As TriState, _
                                          ByVal demandeFact As TriState, _
                                          ByVal paye As TriState, _
                                          ByVal bAdhHcp As Boolean, _
                                          ByVal bAdhCpl As Boolean, _
                                          ByVal bAdhCpv As Boolean, _
                                          ByVal bAdhCplv As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same as above with the DataProcessing handler forwarded.
        Return LoadMultiSelect(an, dept, annule, miseFact, demandeFact, paye, _
                               bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, handler)
    End Function

    ''' <summary>
    ''' Search for mass edition that sends True for all four membership flags; the fill clears
    ''' first, does not auto-validate and does not force related loading.
    ''' </summary>
    Public Overloads Shared Function LoadForEdition(ByVal maxRecords As Integer, _
                                                     ByVal codeModele As Integer, _
                                                     ByVal typCot As TypeCotisation, _
                                                     ByVal dept As GallaTor.Objets.References.Departement, _
                                                     ByVal mode As Facturation.UIWorkers.ModeRechercheMasse) _
        As CotisationCollection
        ' The four True literals fill the bAdhCpl, bAdhCpv, bAdhHcp and bAdhCplv positions of
        ' LoadForEdition_Query.
        Return LoadForEdition_Query(maxRecords, codeModele, typCot, dept, mode, _
                                    True, True, True, True, _
                                    Nothing)
    End Function

    ''' <summary>
    ''' Same as above with the DataProcessing handler forwarded.
    ''' </summary>
    Public Overloads Shared Function LoadForEdition(ByVal maxRecords As Integer, _
                                                     ByVal codeModele As Integer, _
                                                     ByVal typCot As TypeCotisation, _
                                                     ByVal dept As GallaTor.Objets.References.Departement, _
                                                     ByVal mode As Facturation.UIWorkers.ModeRechercheMasse, _
                                                     ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        Return LoadForEdition_Query(maxRecords, codeModele, typCot, dept, mode, _
                                    True, True, True, True, _
                                    handler)
    End Function

    ''' <summary>
    ''' Note the flag order Cpl, Cpv, Hcp, Cplv here, which differs from the Load overloads where
    ''' Hcp comes first; callers must pass arguments in this order.
    ''' </summary>
    Public Overloads Shared Function LoadForEdition(ByVal maxRecords As Integer, _
                                                     ByVal codeModele As Integer, _
                                                     ByVal typCot As TypeCotisation, _
                                                     ByVal dept As GallaTor.Objets.References.Departement, _
                                                     ByVal mode As Facturation.UIWorkers.ModeRechercheMasse, _
                                                     ByVal bAdhCpl As Boolean, _
                                                     ByVal bAdhCpv As Boolean, _
                                                     ByVal bAdhHcp As Boolean, _
                                                     ByVal bAdhCplv As Boolean) _
        As CotisationCollection
        ' Forwards the flags in the same order they were received, which matches
        ' LoadForEdition_Query's signature.
        Return LoadForEdition_Query(maxRecords, codeModele, typCot, dept, mode, _
                                    bAdhCpl, bAdhCpv, bAdhHcp, bAdhCplv, _
                                    Nothing)
    End Function

    ''' <summary>
    ''' Same as above with the DataProcessing handler forwarded.
    ''' </summary>
    Public Overloads Shared Function LoadForEdition(ByVal maxRecords As Integer, _
                                                     ByVal codeModele As Integer, _
                                                     ByVal typCot As TypeCotisation, _
                                                     ByVal dept As GallaTor.Objets.References.Departement, _
                                                     ByVal mode As Facturation.UIWorkers.ModeRechercheMasse, _
                                                     ByVal bAdhCpl As Boolean, _
                                                     ByVal bAdhCpv As Boolean, _
                                                     ByVal bAdhHcp As Boolean, _
                                                     ByVal bAdhCplv As Boolean, _
                                                     ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same argument order as the overload above, plus the handler.
        Return LoadForEdition_Query(maxRecords, codeModele, typCot, dept, mode, _
                                    bAdhCpl, bAdhCpv, bAdhHcp, bAdhCplv, _
                                    handler)
    End Function

    ''' <summary>
    ''' Chargement des cotisations en cours avec filtre sur presence d'une position ou non
    ''' pour le transfert de la dette atm
    ''' </summary>
    ''' <param name="typCotis">Le type de cotisation CVO (ou) TAXE</param>
    ''' <param name="hasTitre">Flag Nothing : indifferent Vrai : Avec titre Faux : Sans titre</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadForTransfertDetteCvo(ByVal typCotis As TypeCotisation, _
                                                    ByVal hasTitre As TriState, _
                                                    ByVal bForceLoadRelatedElements As Boolean) _
        As CotisationCollection
        ' Returns Nothing for a type whose id is zero or less; a null type throws inside the
        ' internal loader.
        Return InternalLoadForTransfertDetteCvo(typCotis, hasTitre, bForceLoadRelatedElements, Nothing)
    End Function

    ''' <summary>
    ''' Chargement des cotisations en cours avec filtre sur presence d'une position ou non
    ''' pour le transfert de la dette atm
    ''' </summary>
    ''' <param name="typCotis">Le type de cotisation CVO (ou) TAXE</param>
    ''' <param name="hasTitre">Flag Nothing : indifferent Vrai : Avec titre Faux : Sans titre</param>
    ''' <param name="bForceLoadRelatedElements">Indique si les éléments connexes des éléments de la collection doivent être rechargés via LoadAllRelated</param>
    ''' <returns>L'objet créé</returns>
    ''' <remarks></remarks>
    Public Shared Function LoadForTransfertDetteCvo(ByVal typCotis As TypeCotisation, _
                                                    ByVal hasTitre As TriState, _
                                                    ByVal bForceLoadRelatedElements As Boolean, _
                                                    ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Same as above with the DataProcessing handler forwarded.
        Return InternalLoadForTransfertDetteCvo(typCotis, hasTitre, bForceLoadRelatedElements, handler)
    End Function

    ''' <summary>
    ''' Verification search with four TriState filters and no force-load option; each filter is
    ''' turned into a test/value bit pair by InternalLoadForVerif.
    ''' </summary>
    Public Overloads Shared Function LoadForVerif(ByVal typCotis As TypeCotisation, _
                                                   ByVal ckFactAnnule As TriState, _
                                                   ByVal ckFactMvt As TriState, _
                                                   ByVal ckMvtPapier As TriState, _
                                                   ByVal ckMvtElec As TriState) _
        As CotisationCollection
        ' Forwards with no handler.
        Return InternalLoadForVerif(typCotis, ckFactAnnule, ckFactMvt, ckMvtPapier, ckMvtElec, Nothing)
    End Function


    ''' <summary>
    ''' Same as above with the DataProcessing handler forwarded.
    ''' </summary>
    Public Overloads Shared Function LoadForVerif(ByVal typCotis As TypeCotisation, _
                                                   ByVal ckFactAnnule As TriState, _
                                                   ByVal ckFactMvt As TriState, _
                                                   ByVal ckMvtPapier As TriState, _
                                                   ByVal ckMvtElec As TriState, _
                                                   ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Forwards with the handler.
        Return InternalLoadForVerif(typCotis, ckFactAnnule, ckFactMvt, ckMvtPapier, ckMvtElec, handler)
    End Function

#End Region

    ' =============================================================================
    ' Moteurs propres à la collection
    ' =============================================================================
#Region "Moteurs"

    ''' <summary>
    ''' Loads every cotisation of one tiers by number and type. Like the other loaders it returns
    ''' Nothing when the worker yields no table, and a filled collection (possibly empty) otherwise.
    ''' </summary>
    Private Shared Function LoadTiers(ByVal numeroTiers As IdentifiantTiers, _
                                      ByVal bForceLoadRelatedElements As Boolean, _
                                      ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Checked here because the IdentifiantTiers overloads reach this method without any prior
        ' check.
        If numeroTiers Is Nothing Then
            Throw New ArgumentNullException("numeroTiers")
        Else
            ' A fresh worker per load, so loads share no connection or event state.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            ' The target list is created before the query so the events can be connected to it
            ' first.
            Dim mlist As CotisationCollection = NewInstance()
            ' Hooks the collection and optional handler to the worker before the fetch so progress
            ' raised during GetDataTable reaches them.
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' Numero and TypeTiers together select the tiers; both are sent as named
            ' stored-procedure parameters.
            Dim dt As DataTable = _
                myWorker.GetDataTable(handler, _
                                      CommandType.StoredProcedure, _
                                      "dbo.sp_getcol_FAC_COMPL_COTISATION_Tiers", _
                                      New SqlClient.SqlParameter("@NumeroTiers", numeroTiers.Numero), _
                                      New SqlClient.SqlParameter("@TypeTiers", numeroTiers.TypeTiers))
            ' A missing table is reported as Nothing to the caller, which is different from a
            ' table with zero rows, which gives an empty collection.
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Clears before filling, skips auto-validation, and passes the caller's force flag
                ' through the four-argument Fill.
                mlist.Fill(True, False, dt, bForceLoadRelatedElements)
            End If
            ' Runs on both branches, after the fill, so the events raised while filling stay
            ' connected.
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            ' Returns Nothing or the filled list; exceptions from the fetch or the fill propagate
            ' without this line being reached.
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Loads the cotisations of one bordereau; the fill never forces related loading on this path.
    ''' </summary>
    Private Shared Function LoadBord(ByVal bord As Bordereau, _
                                      ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' A null bordereau throws, whereas a non-positive id returns Nothing below: two distinct
        ' outcomes for callers to handle.
        If bord Is Nothing Then
            Throw New ArgumentNullException("bord")
        ElseIf bord.IdBordereau <= 0 Then
            ' No query is made for ids of zero or less; for example IdBordereau = 0 gives Nothing.
            Return Nothing
        Else
            ' Same worker, list and event wiring as LoadTiers.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' Only the bordereau id is sent as @CdBordereau.
            Dim dt As DataTable = _
                myWorker.GetDataTable(handler, _
                                      CommandType.StoredProcedure, _
                                      "dbo.sp_getcol_FAC_COMPL_COTISATION_Bordereau", _
                                      New SqlClient.SqlParameter("@CdBordereau", bord.IdBordereau))
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' The three-argument Fill clears the force-load flag, so elements are checked
                ' without LoadAllRelated.
                mlist.Fill(True, False, dt)
            End If
            ' Disconnect follows the fill on both branches.
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Loads cotisations for an organisme within one year; both arguments are required.
    ''' </summary>
    Private Shared Function LoadOrgaAnnee(ByVal orga As Organisme, _
                                          ByVal an As GallaTor.Objets.References.Annee, _
                                          ByVal bForceLoadRelatedElements As Boolean, _
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Checked in order: a null orga is reported first even if an is also null.
        If orga Is Nothing Then
            Throw New ArgumentNullException("orga")
        ElseIf an Is Nothing Then
            Throw New ArgumentNullException("an")
        Else
            ' Fresh worker, list and event wiring, as in the other loaders.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' The year is sent in its two-character notation as @CdAnnee alongside the organisme
            ' id.
            Dim dt As DataTable = _
                myWorker.GetDataTable(handler, _
                                      CommandType.StoredProcedure, _
                                      "dbo.sp_getcol_FAC_COMPL_COTISATION_OrganismeAnnee", _
                                      New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                                      New SqlClient.SqlParameter("@CdAnnee", an.Notation2Chiffres))
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Caller's force flag decides whether each element's related data is loaded during
                ' the fill.
                mlist.Fill(True, False, dt, bForceLoadRelatedElements)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Loads all cotisations of one cotisation type.
    ''' </summary>
    Private Shared Function LoadTypeCot(ByVal typCotis As TypeCotisation, _
                                        ByVal bForceLoadRelatedElements As Boolean, _
                                        ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Null type throws; a non-positive id returns Nothing below without querying.
        If typCotis Is Nothing Then
            Throw New ArgumentNullException("typCotis")
        ElseIf typCotis.IdTypeCotisation <= 0 Then
            ' For example IdTypeCotisation = -1 or 0 gives Nothing rather than an empty list.
            Return Nothing
        Else
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' The type id is the only filter sent.
            Dim dt As DataTable = _
                myWorker.GetDataTable(handler, CommandType.StoredProcedure, _
                                      "dbo.sp_getcol_FAC_COMPL_COTISATION_TypeCotisation", _
                                      New SqlClient.SqlParameter("@CdTypeCotisation", typCotis.IdTypeCotisation))
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Clear first, no auto-validation, caller's force flag.
                mlist.Fill(True, False, dt, bForceLoadRelatedElements)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Loads the cotisations attached to one debt-transfer bordereau.
    ''' </summary>
    Private Shared Function LoadTransDetteAtm(ByVal bord As BordereauTransDetteAtm, _
                                              ByVal bForceLoadRelatedElements As Boolean, _
                                              ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Null throws; an id of zero or less returns Nothing without a query.
        If bord Is Nothing Then
            Throw New ArgumentNullException("bord")
        ElseIf bord.IdBordereauTransDetteAtm <= 0 Then
            Return Nothing
        Else
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' The bordereau id goes out as @CdTransfertDetteAtm.
            Dim dt As DataTable = _
                myWorker.GetDataTable(handler, CommandType.StoredProcedure, _
                                      "dbo.sp_getcol_FAC_COMPL_COTISATION_TransfertDetteATM", _
                                      New SqlClient.SqlParameter("@CdTransfertDetteAtm", bord.IdBordereauTransDetteAtm))
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Caller's force flag is honoured, unlike LoadBord.
                mlist.Fill(True, False, dt, bForceLoadRelatedElements)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Runs the general search procedure on the given worker and returns its DataTable untouched;
    ''' the caller owns event wiring and filling. Each TriState filter arrives already split into a
    ''' test bit and a value bit.
    ''' </summary>
    Private Shared Function dTableLoad(ByVal an As GallaTor.Objets.References.Annee, _
                                     ByVal typCot As TypeCotisation, _
                                     ByVal dept As GallaTor.Objets.References.Departement, _
                                     ByVal bTestAnnule As Boolean, ByVal bEstAnnule As Boolean, _
                                     ByVal bTestMiseFact As Boolean, ByVal bEstMiseFact As Boolean, _
                                     ByVal bTestDemandeFact As Boolean, ByVal bEstDemandeFact As Boolean, _
                                     ByVal bTestPaye As Boolean, ByVal bEstPaye As Boolean, _
                                     ByVal bAdhHcp As Boolean, _
                                     ByVal bAdhCpl As Boolean, _
                                     ByVal bAdhCpv As Boolean, _
                                     ByVal bAdhCplv As Boolean, _
                                     ByVal worker As DBWorker, _
                                     ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DataTable
        ' The year is mandatory; the type and department may be absent.
        If an Is Nothing Then
            Throw New ArgumentNullException("an")
        Else
            ' A null type is sent as -1, used by the overload that searches all types; otherwise
            ' the type's id is sent.
            Dim cdType As Integer = If(typCot Is Nothing, -1, typCot.IdTypeCotisation)
            ' Department maps to a prefix pattern: Dep67 gives "67%", Dep68 gives "68%", and any
            ' other value, including the default, gives "%".
            Dim sDept As String = If(dept = GallaTor.Objets.References.Departement.Dep67, "67%", _
                                    If(dept = GallaTor.Objets.References.Departement.Dep68, "68%", "%"))

            ' Parameters are bound by name, so their order in this list does not have to match the
            ' procedure's declaration.
            Return worker.GetDataTable(handler, _
                                       CommandType.StoredProcedure, _
                                       "dbo.sp_getcol_FAC_COMPL_COTISATION", _
                                       New SqlClient.SqlParameter("@Annee", an.Notation2Chiffres), _
                                       New SqlClient.SqlParameter("@CdTypeCotisation", cdType), _
                                       New SqlClient.SqlParameter("@Departement", sDept), _
                                       New SqlClient.SqlParameter("@TestMiseEnFact", bTestMiseFact), _
                                       New SqlClient.SqlParameter("@EstMiseEnFact", bEstMiseFact), _
                                       New SqlClient.SqlParameter("@TestDemandeFact", bTestDemandeFact), _
                                       New SqlClient.SqlParameter("@EstDemandeFact", bEstDemandeFact), _
                                       New SqlClient.SqlParameter("@TestAnnule", bTestAnnule), _
                                       New SqlClient.SqlParameter("@EstAnnule", bEstAnnule), _
                                       New SqlClient.SqlParameter("@TestPaye", bTestPaye), _
                                       New SqlClient.SqlParameter("@EstPaye", bEstPaye), _
                                       New SqlClient.SqlParameter("@AdhHCP", bAdhHcp), _
                                       New SqlClient.SqlParameter("@AdhCPL", bAdhCpl), _
                                       New SqlClient.SqlParameter("@AdhCPV", bAdhCpv), _
                                       New SqlClient.SqlParameter("@AdhCPLV", bAdhCplv))
        End If

    End Function


    ''' <summary>
    ''' Typed general search: converts four TriState filters into test/value bit pairs, then runs
    ''' dTableLoad and fills without forcing related loading.
    ''' </summary>
    Private Shared Function LoadMultiSelect(ByVal an As GallaTor.Objets.References.Annee, _
                                            ByVal typCotis As TypeCotisation, _
                                            ByVal dept As GallaTor.Objets.References.Departement, _
                                            ByVal annule As TriState, _
                                            ByVal miseFact As TriState, _
                                            ByVal demandeFact As TriState, _
                                            ByVal paye As TriState, _
                                            ByVal bAdhHcp As Boolean, _
                                            ByVal bAdhCpl As Boolean, _
                                            ByVal bAdhCpv As Boolean, _
                                            ByVal bAdhCplv As Boolean, _
                                            ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Both the year and the type are required in this overload; a null type throws rather than
        ' becoming -1.
        If an Is Nothing Then
            Throw New ArgumentNullException("an")
        ElseIf typCotis Is Nothing Then
            Throw New ArgumentNullException("typCotis")
        Else

            ' TriState mapping used by every filter here: Flag_Par_Defaut means no filter (test
            ' False); Faux means test True with value False; any other value means test True with
            ' value True.
            Dim bTestMiseFact, bEstMiseFact As Boolean
            ' Example: miseFact = Flag_Par_Defaut gives bTestMiseFact = False, bEstMiseFact =
            ' False, so the value bit is sent but is not meant to be tested.
            If miseFact = TriState.Flag_Par_Defaut Then
                bTestMiseFact = False : bEstMiseFact = False
            Else
                ' Example: miseFact = Faux gives (True, False); any non-Faux, non-default value
                ' gives (True, True).
                bTestMiseFact = True : bEstMiseFact = (miseFact <> TriState.Faux)
            End If

            ' Same mapping as for miseFact, applied to the billing-request state.
            Dim bTestDemandeFact, bEstDemandeFact As Boolean
            If demandeFact = TriState.Flag_Par_Defaut Then
                bTestDemandeFact = False : bEstDemandeFact = False
            Else
                bTestDemandeFact = True : bEstDemandeFact = (demandeFact <> TriState.Faux)
            End If

            ' Same mapping, applied to the cancelled state.
            Dim bTestAnnule, bEstAnnule As Boolean
            If annule = TriState.Flag_Par_Defaut Then
                bTestAnnule = False : bEstAnnule = False
            Else
                bTestAnnule = True : bEstAnnule = (annule <> TriState.Faux)
            End If

            ' Same mapping, applied to the paid state.
            Dim bTestPaye, bEstPaye As Boolean
            If paye = TriState.Flag_Par_Defaut Then
                bTestPaye = False : bEstPaye = False
            Else
                bTestPaye = True : bEstPaye = (paye <> TriState.Faux)
            End If

            ' Worker and list are created only after every flag is computed, so a null argument
            ' throws before any worker exists.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)

            ' Argument order must follow dTableLoad's signature: annule before miseFact, then
            ' demandeFact and paye, then the four membership flags and the worker.
            Dim dt As DataTable = _
                dTableLoad(
                    an, typCotis, dept, _
                  bTestAnnule, bEstAnnule, _
                  bTestMiseFact, bEstMiseFact, _
                  bTestDemandeFact, bEstDemandeFact, _
                  bTestPaye, bEstPaye, _
                  bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, _
                  myWorker, handler)

            ' As in the other loaders, a missing table becomes Nothing.
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Three-argument Fill: clears first, no auto-validation, no related loading.
                mlist.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Variant of the search across all types: identical flag mapping, but passes Nothing as the
    ''' type so dTableLoad sends -1.
    ''' </summary>
    Private Shared Function LoadMultiSelect(ByVal an As GallaTor.Objets.References.Annee, _
                                            ByVal dept As GallaTor.Objets.References.Departement, _
                                            ByVal annule As TriState, _
                                            ByVal miseFact As TriState, _
                                            ByVal demandeFact As TriState, _
                                            ByVal paye As TriState, _
                                            ByVal bAdhHcp As Boolean, _
                                            ByVal bAdhCpl As Boolean, _
                                            ByVal bAdhCpv As Boolean, _
                                            ByVal bAdhCplv As Boolean, _
                                            ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Only the year is required here.
        If an Is Nothing Then
            Throw New ArgumentNullException("an")
        Else
            ' Same TriState-to-bit-pair mapping as the typed overload; a change to one should
            ' normally be mirrored in the other.
            Dim bTestMiseFact, bEstMiseFact As Boolean
            If miseFact = TriState.Flag_Par_Defaut Then
                bTestMiseFact = False : bEstMiseFact = False
            Else
                bTestMiseFact = True : bEstMiseFact = (miseFact <> TriState.Faux)
            End If

            Dim bTestDemandeFact, bEstDemandeFact As Boolean
            If demandeFact = TriState.Flag_Par_Defaut Then
                bTestDemandeFact = False : bEstDemandeFact = False
            Else
                bTestDemandeFact = True : bEstDemandeFact = (demandeFact <> TriState.Faux)
            End If

            Dim bTestAnnule, bEstAnnule As Boolean
            If annule = TriState.Flag_Par_Defaut Then
                bTestAnnule = False : bEstAnnule = False
            Else
                bTestAnnule = True : bEstAnnule = (annule <> TriState.Faux)
            End If

            Dim bTestPaye, bEstPaye As Boolean
            If paye = TriState.Flag_Par_Defaut Then
                bTestPaye = False : bEstPaye = False
            Else
                bTestPaye = True : bEstPaye = (paye <> TriState.Faux)
            End If

            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)

            ' Nothing for the type is what makes @CdTypeCotisation -1 in dTableLoad.
            Dim dt As DataTable = _
                dTableLoad(
                    an, Nothing, dept, _
                  bTestAnnule, bEstAnnule, _
                  bTestMiseFact, bEstMiseFact, _
                  bTestDemandeFact, bEstDemandeFact, _
                  bTestPaye, bEstPaye, _
                  bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, _
                  myWorker, handler)

            ' Nothing when the worker returns no table; otherwise the list is filled without
            ' forcing.
            If dt Is Nothing Then
                mlist = Nothing
            Else
                mlist.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If

    End Function

    ''' <summary>
    ''' Mass-edition search with explicitly typed parameters. The year comes from the cotisation
    ''' type's CodeCampagne, not from an Annee argument, and the result is filled without forcing
    ''' related loading.
    ''' </summary>
    Private Overloads Shared Function LoadForEdition_Query(ByVal maxRecords As Integer, _
                                                           ByVal codeModele As Integer, _
                                                           ByVal typCot As TypeCotisation, _
                                                            ByVal dept As GallaTor.Objets.References.Departement, _
                                                            ByVal mode As Facturation.UIWorkers.ModeRechercheMasse, _
                                                            ByVal bAdhCpl As Boolean, _
                                                            ByVal bAdhCpv As Boolean, _
                                                            ByVal bAdhHcp As Boolean, _
                                                            ByVal bAdhCplv As Boolean, _
                                                            ByVal handler As EventHandler(Of DataProcessingEventArgs)) As CotisationCollection
        ' The type is required because it supplies both the campaign code and the type id.
        If typCot Is Nothing Then
            Throw New ArgumentNullException("typCot")
        Else
            ' Assigned by the department mapping below, the same mapping used in dTableLoad.
            Dim sDept As String
            ' Parameters are declared with explicit SQL types and sizes, unlike the other loaders,
            ' which let the values set the types.
            Dim pMaxTiers As SqlClient.SqlParameter = New SqlClient.SqlParameter("@MaxTiers", SqlDbType.Int)
            Dim pCdEdit As SqlClient.SqlParameter = New SqlClient.SqlParameter("@idEdit", SqlDbType.Int)
            ' Fixed two-character field: CodeCampagne is sent in a Char(2) parameter.
            Dim pCdAnnee As SqlClient.SqlParameter = New SqlClient.SqlParameter("@CdAnnee", SqlDbType.Char, 2)
            ' VarChar(3) fits the longest pattern produced below, "67%" or "68%", which are three
            ' characters each.
            Dim pDept As SqlClient.SqlParameter = New SqlClient.SqlParameter("@Departement", SqlDbType.VarChar, 3)
            Dim pAdhCpl As SqlClient.SqlParameter = New SqlClient.SqlParameter("@AdhCPL", SqlDbType.Bit)
            Dim pAdhCpv As SqlClient.SqlParameter = New SqlClient.SqlParameter("@AdhCPV", SqlDbType.Bit)
            Dim pAdhHcp As SqlClient.SqlParameter = New SqlClient.SqlParameter("@AdhHCP", SqlDbType.Bit)
            Dim pAdhCplv As SqlClient.SqlParameter = New SqlClient.SqlParameter("@AdhCPLV", SqlDbType.Bit)
            Dim pTypeCot As SqlClient.SqlParameter = New SqlClient.SqlParameter("@CdTypeCotisation", SqlDbType.Int)
            Dim pMode As SqlClient.SqlParameter = New SqlClient.SqlParameter("@Mode", SqlDbType.Int)

            ' Dep67 gives "67%", Dep68 gives "68%", anything else gives "%".
            If dept = GallaTor.Objets.References.Departement.Dep67 Then
                sDept = "67%"
            ElseIf dept = GallaTor.Objets.References.Departement.Dep68 Then
                sDept = "68%"
            Else
                sDept = "%"
            End If

            ' maxRecords and codeModele are passed as given, with no range check here.
            pMaxTiers.Value = maxRecords
            pCdEdit.Value = codeModele
            ' The year filter is derived from the type's campaign code.
            pCdAnnee.Value = typCot.CodeCampagne
            pDept.Value = sDept
            pAdhCpl.Value = bAdhCpl
            pAdhCpv.Value = bAdhCpv
            pAdhHcp.Value = bAdhHcp
            pAdhCplv.Value = bAdhCplv
            ' The type id goes to @CdTypeCotisation.
            pTypeCot.Value = typCot.IdTypeCotisation
            ' The enum is sent as its integer value, so renumbering ModeRechercheMasse changes
            ' what the procedure receives.
            pMode.Value = CInt(mode)

            ' Fresh worker, list and event wiring before the query, as in the other loaders.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' DirectCast requires the worker to actually be a SqlServerWorker; any other runtime
            ' type throws InvalidCastException here.
            Dim dt As DataTable = _
                DirectCast(myWorker, SqlServer.SqlServerWorker).GetDataTable( _
                    handler, _
                    CommandType.StoredProcedure, _
                    "dbo.sp_cherche_edit_masse_cotisation", _
                    pMaxTiers, pCdEdit, _
                    pCdAnnee, pDept, _
                    pAdhCpl, pAdhCpv, pAdhHcp, pAdhCplv, _
                    pTypeCot, pMode _
                )
            ' Nothing when no table is returned; otherwise a cleared, non-forced fill.
            If dt Is Nothing Then
                mlist = Nothing
            Else
                mlist.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If
    End Function

    ''' <summary>
    ''' Loads outstanding cotisations of one type for the debt transfer, optionally filtered on
    ''' whether a title exists, and honours the caller's force-load flag.
    ''' </summary>
    Private Shared Function InternalLoadForTransfertDetteCvo(ByVal typCotis As TypeCotisation, _
                                                             ByVal hasTitre As TriState, _
                                                             ByVal bForceLoadRelatedElements As Boolean, _
                                                             ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Null type throws; a non-positive id returns Nothing below without any query.
        If typCotis Is Nothing Then
            Throw New ArgumentNullException("typCotis")
        ElseIf typCotis.IdTypeCotisation <= 0 Then
            Return Nothing
        Else

            ' hasTitre uses the same mapping as the other filters: default means no test, Faux
            ' means test for no title, any other value means test for a title.
            Dim bTestTitre, bEstTitre As Boolean
            If hasTitre = TriState.Flag_Par_Defaut Then
                bTestTitre = False : bEstTitre = False
            Else
                ' Example: hasTitre = Faux gives bTestTitre = True and bEstTitre = False.
                bTestTitre = True : bEstTitre = (hasTitre <> TriState.Faux)
            End If

            ' Worker, list and events are set up only after the title flags are computed.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim mlist As CotisationCollection = NewInstance()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' Uses the same SqlServerWorker cast as the mass-edition search, with untyped named
            ' parameters.
            Dim dt As DataTable = _
                DirectCast(myWorker, SqlServer.SqlServerWorker).GetDataTable( _
                    handler, _
                    CommandType.StoredProcedure, _
                    "dbo.sp_getcol_FAC_COMPL_COTISATION_EncoursForTransfertDetteATM", _
                    New SqlClient.SqlParameter("@CdTypeCotisation", typCotis.IdTypeCotisation), _
                    New SqlClient.SqlParameter("@TestTitre", bTestTitre), _
                    New SqlClient.SqlParameter("@EstTitre", bEstTitre)
                )
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Clear first, no auto-validation, caller's force flag.
                mlist.Fill(True, False, dt, bForceLoadRelatedElements)
            End If
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If
    End Function

    ''' <summary>
    ''' Verification search on one type with four TriState filters, each sent as a test bit and an
    ''' "avec" bit; the fill does not force related loading.
    ''' </summary>
    Private Shared Function InternalLoadForVerif(ByVal typCotis As TypeCotisation, _
                                                   ByVal ckFactAnnule As TriState, _
                                                   ByVal ckFactMvt As TriState, _
                                                   ByVal ckMvtPapier As TriState, _
                                                   ByVal ckMvtElec As TriState, _
                                                   ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
        As CotisationCollection
        ' Null type throws; an id of zero or less returns Nothing.
        If typCotis Is Nothing Then
            Throw New ArgumentNullException("typCotis")
        ElseIf typCotis.IdTypeCotisation <= 0 Then
            Return Nothing
        Else
            ' Each of the four filters below follows the same rule: default gives (False, False),
            ' Faux gives (True, False), any other value gives (True, True).
            Dim bTestFactAnnule, bAvecFactAnnule As Boolean
            If ckFactAnnule = TriState.Flag_Par_Defaut Then
                bTestFactAnnule = False : bAvecFactAnnule = False
            Else
                bTestFactAnnule = True : bAvecFactAnnule = (ckFactAnnule <> TriState.Faux)
            End If
            Dim bTestFactMvt, bAvecFactMvt As Boolean
            If ckFactMvt = TriState.Flag_Par_Defaut Then
                bTestFactMvt = False : bAvecFactMvt = False
            Else
                bTestFactMvt = True : bAvecFactMvt = (ckFactMvt <> TriState.Faux)
            End If
            Dim bTestMvtPapier, bAvecMvtPapier As Boolean
            If ckMvtPapier = TriState.Flag_Par_Defaut Then
                bTestMvtPapier = False : bAvecMvtPapier = False
            Else
                bTestMvtPapier = True : bAvecMvtPapier = (ckMvtPapier <> TriState.Faux)
            End If
            Dim bTestMvtElec, bAvecMvtElec As Boolean
            If ckMvtElec = TriState.Flag_Par_Defaut Then
                bTestMvtElec = False : bAvecMvtElec = False
            Else
                bTestMvtElec = True : bAvecMvtElec = (ckMvtElec <> TriState.Faux)
            End If

            ' Fresh worker per call, as in the other loaders.
            Dim myWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            ' Calling the private constructor directly is equivalent to NewInstance here.
            Dim mlist As CotisationCollection = New CotisationCollection()
            ConnectDataProcessingEvents(mlist, myWorker, handler)
            ' Eight bit parameters follow the type id, one test/value pair per filter, all bound
            ' by name.
            Dim dt As DataTable = _
                DirectCast(myWorker, SqlServer.SqlServerWorker).GetDataTable( _
                    handler, _
                    CommandType.StoredProcedure, _
                    "dbo.sp_verif_cotisation_bovine_extraite_MvtBovins", _
                    New SqlClient.SqlParameter("@CdTypeCotisation", typCotis.IdTypeCotisation), _
                    New SqlClient.SqlParameter("@TestFactAnnule", bTestFactAnnule), _
                    New SqlClient.SqlParameter("@AvecFactAnnule", bAvecFactAnnule), _
                    New SqlClient.SqlParameter("@TestFactMvt", bTestFactMvt), _
                    New SqlClient.SqlParameter("@AvecFactMvt", bAvecFactMvt), _
                    New SqlClient.SqlParameter("@TestMvtPapier", bTestMvtPapier), _
                    New SqlClient.SqlParameter("@AvecMvtPapier", bAvecMvtPapier), _
                    New SqlClient.SqlParameter("@TestMvtElec", bTestMvtElec), _
                    New SqlClient.SqlParameter("@AvecMvtElec", bAvecMvtElec) _
                )
            ' Nothing when no table is returned.
            If dt Is Nothing Then
                mlist = Nothing
            Else
                ' Three-argument Fill, so no LoadAllRelated calls on this path.
                mlist.Fill(True, False, dt)
            End If
            ' Events are unhooked after filling, before the result is returned.
            DisconnectDataProcessingEvents(mlist, myWorker, handler)
            Return mlist
        End If
    End Function

#End Region

End Class
End Namespace
