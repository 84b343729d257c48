' Holds a list of VisuFacture rows together with a derived account-state dictionary, EtatCompte.
' The dictionary is built from the items and rebuilt lazily: Fill clears the loaded flag, and
' EtatCompte or RefreshTotaux rebuilds it, with a guard against re-entry while it is being built.
' The Load overloads all go through LoadTiers, which runs a stored procedure filtered by tiers
' type and number and fills a new collection. ToFactures turns the rows into full Facture objects,
' loading each one separately.
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer


Namespace Objets

  ''' <summary>
  ''' Construction goes through NewInstance or the Load methods, because both constructors are
  ''' private.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class VisuFactureCollection
    Inherits GallaTor.Objets.Core.BaseDataEntityCollection(Of VisuFacture)

#Region " Champs "

    ''' <summary>
    ''' Indique qu'il ne faut pas vérifier l'état de la vue (_Loaded pourrait avoir été déjà testé et calculé à partir des objets eux-mêmes au lieu de relire la vue ).
    ''' </summary>
    Private _ForceLoadStatistiques As Boolean

    ''' <summary>
    ''' True once _EtatCompte matches the current items. Each Fill clears it.
    ''' </summary>
    Private _Loaded_Statistiques As Boolean
    ''' <summary>
    ''' Set while the dictionary is being built. LoadRelatedStatistiques and RefreshTotaux return at
    ''' once while it is set, which stops nested rebuilds triggered by events raised during the
    ''' build.
    ''' </summary>
    Private _CalculStatistiquesEnCours As Boolean
    Private _EtatCompte As EtatCompteEleveurDictionary

#End Region 'Champs

#Region " Constructeurs "

    Private Sub New()
      MyBase.New()
    End Sub
    'End New

#End Region 'Constructeurs

#Region " Constructeurs de sérialisation et Méthodes de sérialisation "

    Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
    'End New

    <System.Security.SecurityCritical>
    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub
    'End GetObjectData

    Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
      If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))

      MyBase.InternalSerializeOwnedData(writer, context)
      writer.Write(_ForceLoadStatistiques)
      writer.Write(_Loaded_Statistiques)
      writer.Write(_CalculStatistiquesEnCours)
      writer.WriteObject(_EtatCompte)
    End Sub
    'End InternalSerializeOwnedData

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
      If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))

      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        _ForceLoadStatistiques = .ReadBoolean
        _Loaded_Statistiques = .ReadBoolean
        _CalculStatistiquesEnCours = .ReadBoolean
        _EtatCompte = DirectCast(.ReadObject, EtatCompteEleveurDictionary)
      End With

      ' Rebuilds the dictionary after deserialization. This does nothing if the deserialized
      ' in-progress flag is True.
      RefreshTotaux()
    End Sub
    'End InternalDeserializeOwnedData

    Public Overrides Sub Fill(bClearCollectionBefore As Boolean, dTable As DataTable)
      _ForceLoadStatistiques = False
      MyBase.Fill(bClearCollectionBefore, dTable)
      ' Clearing the flag after the base fill makes the next read of EtatCompte rebuild the
      ' dictionary from the new items.
      _Loaded_Statistiques = False
    End Sub
    'End Fill

    Public Overloads Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal dTable As DataTable, ByVal bForceLoadTotaux As Boolean)
      ' The force flag is held only during this fill and is reset to False at the end.
      _ForceLoadStatistiques = bForceLoadTotaux

      MyBase.Fill(bClearCollectionBefore, dTable)
      _Loaded_Statistiques = False
      ' With bForceLoadTotaux set, the dictionary is rebuilt now instead of at its first read.
      If bForceLoadTotaux Then RefreshTotaux()

      _ForceLoadStatistiques = False
    End Sub
    'End Fill

#End Region 'Constructeurs de sérialisation

#Region " Nouvelle instance de VisuFactureCollection et chargement de VisuFactureCollection "

    Public ReadOnly Property EtatCompte As EtatCompteEleveurDictionary
      Get
        ' Builds the dictionary first if it is stale, so the value is never older than the last
        ' Fill.
        LoadRelatedStatistiques()
        Return _EtatCompte
      End Get
    End Property
    'End EtatCompte

    Public Sub RefreshTotaux()
      If _CalculStatistiquesEnCours Then Return

      _Loaded_Statistiques = False
      LoadRelatedStatistiques()
    End Sub
    'End RefreshTotaux

    Private Sub LoadRelatedStatistiques()
      ' Returns when the dictionary is already current, or when a build is already running higher
      ' up the call stack.
      If _Loaded_Statistiques OrElse _CalculStatistiquesEnCours Then Return
      _CalculStatistiquesEnCours = True

      '--> Verrouillage des événements 
      Dim listId As Guid = LockListChangedEvent()

      'Reinit des objets liés à la collection
      Me.OnPropertyChanging("EtatCompte")
      ' Suppressing list-changed events while EtatCompteEleveurDictionary is built from the
      ' current items stops the build from setting off listeners. The property notifications are
      ' still raised.
      _EtatCompte = New EtatCompteEleveurDictionary(Me.Items)
      Me.OnPropertyChanged("EtatCompte")

      '--> Deverouillage des événements 
      UnlockListChangedEvent(listId)

      ' The in-progress flag is cleared before the loaded flag is set. An exception during the
      ' build leaves both flags unchanged.
      _CalculStatistiquesEnCours = False
      _Loaded_Statistiques = True
    End Sub
    'End LoadRelatedStatistiques

    Public Function ToFactures(recalcul As Boolean) As FactureCollection
      Dim result = FactureCollection.NewInstance
      For Each vfact In Me.Items
        ' Each row loads its full invoice through VisuFacture.Facture, so this makes one database
        ' load per item.
        Dim f = vfact.Facture
        If recalcul Then
          ' With recalcul set, RecalculTotaux is called on each loaded invoice before it is added.
          f.RecalculTotaux()
        End If
        result.Add(f)
      Next

      Return result
    End Function
    'End ToFactures

    Public Shared Shadows Function NewInstance() As VisuFactureCollection
      Return New VisuFactureCollection()
    End Function
    'End NewInstance

    Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of VisuFacture)) As VisuFactureCollection
      Dim r = NewInstance()
      ' The dictionary is built at once, so a collection made from a query is consistent as soon
      ' as it is returned.
      r.InitializeCollection(queryResult)
      r.RefreshTotaux()
      Return r
    End Function
    'End NewInstance

#End Region 'Nouvelle instance de VisuFactureCollection et chargement de VisuFactureCollection

#Region " Load Tiers (Partie) "

    Public Shared Overloads Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers) As VisuFactureCollection
      If ti Is Nothing Then Throw New ArgumentNullException(NameOf(ti))

      ' These overloads only check the argument or pass the tiers number on. All loading happens
      ' in LoadTiers.
      Return LoadTiers(ti.NumeroTiers, Nothing)

    End Function
    'end Load

    Public Shared Overloads Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers, handler As EventHandler(Of DataProcessingEventArgs)) As VisuFactureCollection
      If ti Is Nothing Then Throw New ArgumentNullException(NameOf(ti))

      Return LoadTiers(ti.NumeroTiers, handler)
    End Function
    'end Load

    Public Shared Overloads Function Load(numeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers) As VisuFactureCollection

      Return LoadTiers(numeroTiers, Nothing)

    End Function
    'end Load

    Public Shared Overloads Function Load(numeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers, handler As EventHandler(Of DataProcessingEventArgs)) As VisuFactureCollection
      Return LoadTiers(numeroTiers, handler)
    End Function
    'end Load

    Private Shared Overloads Function LoadTiers(numeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As VisuFactureCollection
      If numeroTiers Is Nothing Then Throw New ArgumentNullException(NameOf(numeroTiers))

      Dim worker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
      Dim result = NewInstance()
      ' The handler is connected before the query so that it receives progress events from the
      ' worker, and it is disconnected afterwards.
      ConnectDataProcessingEvents(result, worker, handler)
      ' Rows are selected by tiers type and number only. The holder number is not passed.
      Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_V_FAC_VISU_FACTURE_Tiers", {New Microsoft.Data.SqlClient.SqlParameter("@TypeTiers", numeroTiers.TypeTiers), New Microsoft.Data.SqlClient.SqlParameter("@NumeroTiers", numeroTiers.Numero)})

      ' A null table gives a Nothing result. Otherwise the collection is cleared and filled, which
      ' leaves its statistics stale until they are next read.
      If dTable Is Nothing Then result = Nothing Else result.Fill(True, dTable)

      DisconnectDataProcessingEvents(result, worker, handler)
      Return result
    End Function
    'end LoadTiers

#End Region ' Load Tiers (Partie)

  End Class

End Namespace
