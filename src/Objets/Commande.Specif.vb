Namespace Objets
''' <summary>
''' Every Load creates a new collection and a new data worker for each call. No call reuses an
''' existing instance.
''' </summary>
<Serializable()>
Public NotInheritable Class CommandeCollection
  Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of Commande)

#Region "Constructor"
  ''' <summary>
  ''' Constructs a new instance
  ''' </summary>
  Private Sub New()
    ' The constructors are private, so instances come only from NewInstance or the Load methods.
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Constructs a new instance for Serialization purposes
  ''' </summary>
  Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.New(info, context)
  End Sub
  ''' <summary>
  ''' Defers entirely to the base. _ForceLoadRelatedElements is carried only by
  ''' InternalSerializeOwnedData.
  ''' </summary>
  <System.Security.SecurityCritical()>
  Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
    MyBase.GetObjectData(info, context)
  End Sub
  Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
    If writer Is Nothing Then
      Throw New ArgumentNullException("writer")
    End If

    MyBase.InternalSerializeOwnedData(writer, context)

    ' The flag is written after the base data, and InternalDeserializeOwnedData reads it back at
    ' the same position. Any added field must be written and read in the same order on both sides,
    ' or every later read is shifted.
    writer.Write(Me._ForceLoadRelatedElements)
  End Sub
  Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
    If reader Is Nothing Then
      Throw New ArgumentNullException("reader")
    End If

    MyBase.InternalDeserializeOwnedData(reader, context)

    With reader
      ' This read must stay paired with the Write of _ForceLoadRelatedElements, after the base
      ' data has been read.
      Me._ForceLoadRelatedElements = .ReadBoolean
    End With
  End Sub

#End Region  ' Constructor

  Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
    Get
      ' A new worker instance is returned on each access.
      Return Data.NewInterServicesDataWorker.NewInstance
    End Get
  End Property

#Region "DataEntity specific properties"

#Region "ForceLoadItemsRelatedElements method"
  ''' <summary>
  ''' Used to force the loading of RelatedElement on items
  ''' </summary>
  ''' <remarks>
  ''' Used to force the loading of RelatedElement on items
  ''' </remarks>
  Private _ForceLoadRelatedElements As Boolean
  Public Overrides Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal bAutoValidateOnElementLoading As Boolean, ByVal dTable As System.Data.DataTable)
    ' The plain Fill always clears the flag first, so a value restored by deserialization cannot
    ' make this path load related elements.
    _ForceLoadRelatedElements = False
    MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
  End Sub

  Public Overloads Sub Fill(ByVal bClearCollectionBefore As Boolean, bAutoValidateOnElementLoading As Boolean, ByVal dTable As System.Data.DataTable, ByVal bForceLoadRelatedElements As Boolean)
    ' Only this overload can turn the flag on. The related elements of each order are loaded when
    ' the base Fill checks that order.
    _ForceLoadRelatedElements = bForceLoadRelatedElements
    MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
    ' Reset after the base fill so the flag only affects elements loaded by this call, and later
    ' fills do not trigger LoadAllRelated.
    _ForceLoadRelatedElements = False
  End Sub

  Protected Overrides Function CheckElementLoading(ByVal element As Commande) As Boolean
    If element Is Nothing Then
      Throw New ArgumentNullException("element")
    End If

    ' While the flag is true, each element checked here has all its related data loaded before the
    ' base check runs, which adds database work for every order.
    If Me._ForceLoadRelatedElements = True Then
      element.LoadAllRelated()
    End If

    Return MyBase.CheckElementLoading(element)
  End Function

#End Region
#Region "SelectedItemsXXX properties"
  Public ReadOnly Property SelectedItemsCanEditRecu As Boolean
    Get
      ' This is true when at least one selected order has CanEditRecu True. An empty selection
      ' gives False.
      Dim liste As IEnumerable(Of Commande) = Me.SelectedItems.Select(Function(cde) cde).Where(Function(cde) cde.CanEditRecu = True)

      If liste.Any = True Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
  Public ReadOnly Property SelectedItemsCanEditBonCommandeFabricant As Boolean
    Get
      ' Same rule as SelectedItemsCanEditRecu: one selected order with CanEditBonCommandeFabricant
      ' True is enough.
      Dim liste As IEnumerable(Of Commande) = Me.SelectedItems.Select(Function(cde) cde).Where(Function(cde) cde.CanEditBonCommandeFabricant = True)

      If liste.Any = True Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
  Public ReadOnly Property SelectedItemsCanBeDeleted As Boolean
    Get
      ' This is true as soon as one selected order has CommandeValidee False, not only when all of
      ' them do. An empty selection gives False.
      Dim liste As IEnumerable(Of Commande) = Me.SelectedItems.Select(Function(cde) cde).Where(Function(cde) cde.CommandeValidee = False)

      If liste.Any = True Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property
#End Region
#End Region

#Region "Custom Functions"

  ''' <summary>
  ''' Force le chargement de tous les éléments liés de chaque commande de la collection
  ''' </summary>
  Public Sub ForceLoadItemsRelatedElements()
    ' Covers every item in the collection, not only the selected ones, and calls LoadAllRelated
    ' once per order.
    For Each cde As Commande In Me.Items
      cde.LoadAllRelated()
    Next
  End Sub

  ''' <summary>
  ''' Return a new instance
  ''' </summary>
  ''' <remarks>Meant to be used in an ObjectDataProvider to manage the entity.</remarks>
  Public Shared Function NewInstance() As CommandeCollection
    Return New CommandeCollection
  End Function

  ''' <summary>
  ''' Return a new instance
  ''' </summary>
  ''' <remarks>Meant to be used in an ObjectDataProvider to manage the entity.</remarks>
  Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of Commande)) As CommandeCollection
    Dim col As CommandeCollection = CommandeCollection.NewInstance

    ' The collection is built from the given query result without reading the database.
    col.InitializeCollection(queryResult)

    Return col
  End Function

  ''' <summary>
  ''' Charge la collection des commandes pour un tiers
  ''' </summary>
  ''' <param name="ti">Le tiers pour lequel on charge les commandes.</param>
  ''' <param name="bForceLoadRelatedElements">True pour forcer le chargement de tous les éléments liés aux commandes.</param>
  Public Shared Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal bForceLoadRelatedElements As Boolean) As CommandeCollection
    ' A null tiers throws before any database access. Only its NumeroTiers is used.
    If ti Is Nothing Then
      Throw New ArgumentNullException("ti")
    End If

    Return CommandeCollection.LoadTiers(ti.NumeroTiers, bForceLoadRelatedElements, Nothing)
  End Function
  Public Shared Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal bForceLoadRelatedElements As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    If ti Is Nothing Then
      Throw New ArgumentNullException("ti")
    End If

    Return CommandeCollection.LoadTiers(ti.NumeroTiers, bForceLoadRelatedElements, handler)
  End Function
  Public Shared Function Load(ByVal numeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers, bForceLoadRelatedElements As Boolean) As CommandeCollection
    Return CommandeCollection.LoadTiers(numeroTiers, bForceLoadRelatedElements, Nothing)
  End Function
  Public Shared Function Load(ByVal numeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers, bForceLoadRelatedElements As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    Return CommandeCollection.LoadTiers(numeroTiers, bForceLoadRelatedElements, handler)
  End Function

  ''' <summary>
  ''' Charge la collection des commandes pour une année/type/organisme
  ''' </summary>
  ''' <param name="an">L'année pour laquelle on charge les commandes.</param>
  ''' <param name="typeCommande">Le type de commande.</param>
  ''' <param name="orga">L'organisme pour lequel on charge les commandes.</param>
  ''' <param name="bForceLoadRelatedElements">True pour forcer le chargement de tous les éléments liés aux commandes.</param>
  Public Shared Function Load(ByVal an As GallaTor.Objets.References.Annee, ByVal typeCommande As String, ByVal orga As Lordaren.InterServices.Objets.Organisme, bForceLoadRelatedElements As Boolean) As CommandeCollection
    Return CommandeCollection.LoadAnneeTypeOrga(an, typeCommande, orga, bForceLoadRelatedElements, Nothing)
  End Function
  Public Shared Function Load(ByVal an As GallaTor.Objets.References.Annee, ByVal typeCommande As String, ByVal orga As Lordaren.InterServices.Objets.Organisme, bForceLoadRelatedElements As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    Return CommandeCollection.LoadAnneeTypeOrga(an, typeCommande, orga, bForceLoadRelatedElements, handler)
  End Function

  ''' <summary>
  ''' Charge la collection des commande d'un lot commande
  ''' </summary>
  Public Shared Function Load(ByVal lot As LotCde, bForceLoadRelatedElements As Boolean) As CommandeCollection
    Return CommandeCollection.LoadLotCde(lot, bForceLoadRelatedElements, Nothing)
  End Function
  Public Shared Function Load(ByVal lot As LotCde, bForceLoadRelatedElements As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    Return CommandeCollection.LoadLotCde(lot, bForceLoadRelatedElements, handler)
  End Function
  ''' <summary>
  ''' Charge la collection des commande d'un lot de paiements
  ''' </summary>
  Public Shared Function Load(ByVal lot As LotPaiements, bForceLoadRelatedElements As Boolean) As CommandeCollection
    Return CommandeCollection.LoadLotPaie(lot, bForceLoadRelatedElements, Nothing)
  End Function
  Public Shared Function Load(ByVal lot As LotPaiements, bForceLoadRelatedElements As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    Return CommandeCollection.LoadLotPaie(lot, bForceLoadRelatedElements, handler)
  End Function
  ''' <summary>
  ''' Permet de charger les commandes à mettre dans un lot cde
  ''' </summary>
  ''' <param name="dept">On peut filtrer un lot de facture en fonction d'un departement</param>
  Public Shared Function LoadEncoursForLotCde(orga As Lordaren.InterServices.Objets.Organisme, an As GallaTor.Objets.References.Annee, cat As PaiementEnLigne.Objets.CategoriePrestation, avecFacture As Boolean, avecRecu As Boolean, avecPrelevement As Boolean, avecGratuit As Boolean, avecOctagri As Boolean, dept As GallaTor.Objets.References.Departement, bForceLoadRelatedElements As Boolean) As CommandeCollection
    Return CommandeCollection.LoadEncoursForLotCde_Query(orga, an, cat, avecFacture, avecRecu, avecPrelevement, avecGratuit, avecOctagri, dept, bForceLoadRelatedElements, Nothing)
  End Function
  Public Shared Function LoadEncoursForLotCde(orga As Lordaren.InterServices.Objets.Organisme, an As GallaTor.Objets.References.Annee, cat As PaiementEnLigne.Objets.CategoriePrestation, avecFacture As Boolean, avecRecu As Boolean, avecPrelevement As Boolean, avecGratuit As Boolean, avecOctagri As Boolean, dept As GallaTor.Objets.References.Departement, bForceLoadRelatedElements As Boolean, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    Return CommandeCollection.LoadEncoursForLotCde_Query(orga, an, cat, avecFacture, avecRecu, avecPrelevement, avecGratuit, avecOctagri, dept, bForceLoadRelatedElements, handler)
  End Function

  ''' <summary>
  ''' Loads the CommandeCollection from the Tiers passed as parameter
  ''' </summary>
  ''' <param name="numeroTiers">Tiers that own the CommandeCollection to load.</param>
  ''' <returns>The loaded CommandeCollection</returns>
  Private Shared Function LoadTiers(numeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers, bForceLoadRelatedElements As Boolean, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    If numeroTiers Is Nothing Then
      Throw New ArgumentNullException("numeroTiers")
    End If

    Dim args() As Microsoft.Data.SqlClient.SqlParameter
    Dim dw As Lordaren.Core.Data.NewLordarenDataWorker
    Dim col As CommandeCollection
    Dim myTable As System.Data.DataTable

    ' Initialisation de la collection
    dw = Data.NewInterServicesDataWorker.NewInstance
    col = CommandeCollection.NewInstance
    ' Connected before the query and disconnected after the fill, so the handler stays attached
    ' only for this load.
    ConnectDataProcessingEvents(col, dw, handler)

    ' Chargement des données dans une table
    ReDim args(1)
    ' Parameter names must match those of the stored procedure. The identifier is sent as its type
    ' and its number.
    args(0) = New Microsoft.Data.SqlClient.SqlParameter("@TypeTiers", numeroTiers.TypeTiers)
    args(1) = New Microsoft.Data.SqlClient.SqlParameter("@NumeroTiers", numeroTiers.Numero)

    myTable = dw.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CDE_COMMANDE_Tiers", args)

    ' Remplissage de la collection
    If myTable Is Nothing Then
      ' When no table comes back, the result is Nothing and not an empty collection, so callers of
      ' every Load overload must test for Nothing.
      col = Nothing
    Else
      ' True clears the collection before filling, and False turns off auto-validation while the
      ' rows are loaded.
      col.Fill(True, False, myTable, bForceLoadRelatedElements)
    End If

    ' Libération des ressources
    DisconnectDataProcessingEvents(col, dw, handler)

    Return col
  End Function
  ''' <summary>
  ''' Loads the CommandeCollection from the parameters passed
  ''' </summary>
  ''' <param name="an">Annee de la facture.</param>
  ''' <param name="typeCommande">Code du type de commande d'IZ (le type de transaction équivaut souvent au type de facture).</param>
  ''' <param name="orga">Organisme de la facture.</param>
  ''' <returns>The loaded CommandeCollection</returns>
  Private Shared Function LoadAnneeTypeOrga(an As GallaTor.Objets.References.Annee, typeCommande As String, orga As Lordaren.InterServices.Objets.Organisme, bForceLoadRelatedElements As Boolean, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    ' The year and the organisation are required because both supply procedure parameters below.
    If an Is Nothing Then
      Throw New ArgumentNullException("an")
    End If
    If orga Is Nothing Then
      Throw New ArgumentNullException("orga")
    End If

    Dim args() As Microsoft.Data.SqlClient.SqlParameter
    Dim dw As Lordaren.Core.Data.NewLordarenDataWorker
    Dim col As CommandeCollection
    Dim myTable As System.Data.DataTable

    ' Initialisation de la collection
    dw = Data.NewInterServicesDataWorker.NewInstance
    col = CommandeCollection.NewInstance
    ConnectDataProcessingEvents(col, dw, handler)

    ' Chargement des données dans une table
    ReDim args(2)
    ' The year is sent in its Notation2Chiffres form, the same form LoadEncoursForLotCde_Query
    ' sends.
    args(0) = New Microsoft.Data.SqlClient.SqlParameter("@CdAnnee", an.Notation2Chiffres)
    args(1) = New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme)
    args(2) = New Microsoft.Data.SqlClient.SqlParameter("@TypeFacture", typeCommande)

    myTable = dw.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CDE_COMMANDE_AnneeTypeOrganisme", args)

    ' Remplissage de la collection
    If myTable Is Nothing Then
      col = Nothing
    Else
      col.Fill(True, False, myTable, bForceLoadRelatedElements)
    End If

    ' Libération des ressources
    DisconnectDataProcessingEvents(col, dw, handler)

    Return col
  End Function
  ''' <summary>
  ''' Loads the CommandeCollection from the LotCommandes passed as parameter
  ''' </summary>
  ''' <param name="lot">lot to load.</param>
  ''' <returns>The loaded CommandeCollection</returns>
  Private Shared Function LoadLotCde(lot As LotCde, bForceLoadRelatedElements As Boolean, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    If lot Is Nothing Then
      Throw New ArgumentNullException("lot")
    End If

    Dim args() As Microsoft.Data.SqlClient.SqlParameter
    Dim dw As Lordaren.Core.Data.NewLordarenDataWorker
    Dim col As CommandeCollection
    Dim myTable As System.Data.DataTable

    ' Initialisation de la collection
    dw = Data.NewInterServicesDataWorker.NewInstance
    col = CommandeCollection.NewInstance
    ConnectDataProcessingEvents(col, dw, handler)

    ' Chargement des données dans une table
    ReDim args(0)
    ' Only the lot's IdLotCommande is sent to the procedure.
    args(0) = New Microsoft.Data.SqlClient.SqlParameter("@CdLotCommandes", lot.IdLotCommande)

    myTable = dw.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CDE_COMMANDE_Lot", args)

    ' Remplissage de la collection
    If myTable Is Nothing Then
      col = Nothing
    Else
      col.Fill(True, False, myTable, bForceLoadRelatedElements)
    End If

    ' Libération des ressources
    DisconnectDataProcessingEvents(col, dw, handler)

    Return col
  End Function
  ''' <summary>
  ''' Loads the CommandeCollection from the LotPaie passed as parameter
  ''' </summary>
  ''' <param name="lot">lot to load.</param>
  ''' <returns>The loaded CommandeCollection</returns>
  Private Shared Function LoadLotPaie(lot As LotPaiements, bForceLoadRelatedElements As Boolean, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    If lot Is Nothing Then
      Throw New ArgumentNullException("lot")
    End If

    Dim args() As Microsoft.Data.SqlClient.SqlParameter
    Dim dw As Lordaren.Core.Data.NewLordarenDataWorker
    Dim col As CommandeCollection
    Dim myTable As System.Data.DataTable

    ' Initialisation de la collection
    dw = Data.NewInterServicesDataWorker.NewInstance
    col = CommandeCollection.NewInstance
    ConnectDataProcessingEvents(col, dw, handler)

    ' Chargement des données dans une table
    ReDim args(0)
    args(0) = New Microsoft.Data.SqlClient.SqlParameter("@CdLotPaiements", lot.IdLotPaiements)

    myTable = dw.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CDE_COMMANDE_LotPaiements", args)

    ' Remplissage de la collection
    If myTable Is Nothing Then
      col = Nothing
    Else
      col.Fill(True, False, myTable, bForceLoadRelatedElements)
    End If

    ' Libération des ressources
    DisconnectDataProcessingEvents(col, dw, handler)

    Return col
  End Function
  ''' <summary>
  ''' Loads the CommandeCollection from the parameters passed
  ''' </summary>
  Private Shared Function LoadEncoursForLotCde_Query(ByVal orga As Lordaren.InterServices.Objets.Organisme, an As GallaTor.Objets.References.Annee, cat As PaiementEnLigne.Objets.CategoriePrestation, avecFacture As Boolean, avecRecu As Boolean, avecPrelevement As Boolean, avecGratuit As Boolean, avecOctagri As Boolean, dept As GallaTor.Objets.References.Departement, bForceLoadRelatedElements As Boolean, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CommandeCollection
    ' The year, organisation and category are required. The Boolean flags are passed as given, and
    ' the department is mapped below.
    If an Is Nothing Then
      Throw New ArgumentNullException("an")
    End If
    If orga Is Nothing Then
      Throw New ArgumentNullException("orga")
    End If
    If cat Is Nothing Then
      Throw New ArgumentNullException("cat")
    End If

    Dim args() As Microsoft.Data.SqlClient.SqlParameter
    Dim dw As Lordaren.Core.Data.NewLordarenDataWorker
    Dim col As CommandeCollection
    Dim myTable As System.Data.DataTable
    Dim deptFiltre As String

    ' The department becomes the prefix pattern sent as @Departement. DR67 gives "67%", DR68 gives
    ' "68%", and any other value gives "%" instead of raising an error.
    Select Case dept
      Case GallaTor.Objets.References.Departement.DR67
        deptFiltre = "67%"
      Case GallaTor.Objets.References.Departement.DR68
        deptFiltre = "68%"
      Case Else
        deptFiltre = "%"
    End Select

    ' Initialisation de la collection
    dw = Data.NewInterServicesDataWorker.NewInstance
    col = CommandeCollection.NewInstance
    ConnectDataProcessingEvents(col, dw, handler)

    ' Chargement des données dans une table
    ReDim args(8)
    args(0) = New Microsoft.Data.SqlClient.SqlParameter("@CdCategorie", cat.IdCategorie)
    args(1) = New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme)
    args(2) = New Microsoft.Data.SqlClient.SqlParameter("@CdAnnee", an.Notation2Chiffres)
    args(3) = New Microsoft.Data.SqlClient.SqlParameter("@AvecFacture", avecFacture)
    args(4) = New Microsoft.Data.SqlClient.SqlParameter("@AvecRecu", avecRecu)
    args(5) = New Microsoft.Data.SqlClient.SqlParameter("@AvecPrelevement", avecPrelevement)
    args(6) = New Microsoft.Data.SqlClient.SqlParameter("@AvecGratuit", avecGratuit)
    args(7) = New Microsoft.Data.SqlClient.SqlParameter("@AvecOctagri", avecOctagri)
    args(8) = New Microsoft.Data.SqlClient.SqlParameter("@Departement", deptFiltre)

    myTable = dw.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_CDE_COMMANDE_EnCoursForLotCde", args)

    ' Remplissage de la collection
    If myTable Is Nothing Then
      col = Nothing
    Else
      col.Fill(True, False, myTable, bForceLoadRelatedElements)
    End If

    ' Libération des ressources
    DisconnectDataProcessingEvents(col, dw, handler)

    Return col
  End Function
#End Region
End Class
End Namespace
