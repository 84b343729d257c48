Imports System.Runtime.Serialization
Imports Microsoft.Data.SqlClient

Imports GallaTor.Cultures
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.LinqHelpers
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.Objets.Interfaces
Imports Lordaren.Core.Data
Imports Lordaren.Core.Enumerations
Imports Lordaren.InterServices.Objets
Imports Lordaren.Objets
Imports GallaTor.Data.Data_OpenFile
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core

Namespace Objets
''' <summary>
''' Classe contenant les informations concernant une offre de service.
''' </summary>
<Serializable()>
Public NotInheritable Class OffreService
    Inherits SqlServerUpdatableDataEntity
    Implements ICopyable(Of OffreService)

#Region "Variables locales"
    ''' <summary>
    ''' A single cache shared by every caller in the process. It is Nothing until first used through
    ''' Dictionary and again after ResetDictionary.
    ''' </summary>
    Private Shared _DicOffre As OffreServiceDictionary
    Private _CdOrganisme As String
    Private _Intitule As String
    Private _Detail As String
    Private _TypeContrat As String
#End Region

#Region "Constructeurs"
    ''' <summary>
    ''' Initialise une nouvelle offre de service.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' Fields start as empty strings, not Nothing, so a new offer serialises and fails
        ' validation in the same way as one read with blank columns.
        Me._CdOrganisme = String.Empty
        Me._Intitule = String.Empty
        Me._Detail = String.Empty
        Me._TypeContrat = String.Empty
    End Sub

    ''' <summary>
    ''' Initialise une nouvelle offre de service <i>via</i> un enregistrement de la base de
    ''' données.
    ''' </summary>
    ''' <param name="dRow">Enregistrement contenant les données de l'entité.</param>
    ''' <param name="rowPosition">Position de la ligne dans le résultat de la requête.
    ''' </param>
    Private Sub New(ByVal dRow As DataRow,
                    ByVal rowPosition As Integer)
        Call MyBase.New(dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Initialise une nouvelle offre de service à partir de données sérialisées.
    ''' </summary>
    ''' <param name="info">Informations nécessaires à la désérialisation de les rendre 
    ''' persistants.</param>
    ''' <param name="context">Informations sur la source ou la destination des données 
    ''' sérialisées.</param>
    Private Sub New(ByVal info As SerializationInfo,
                    ByVal context As StreamingContext)
        ' Field values are restored through InternalDeserializeOwnedData.
        Call MyBase.New(info, context)
    End Sub
#End Region

#Region "Sérialisation"
    ''' <summary>
    ''' Implémentation de <see cref="ISerializable"/> afin de pouvoir sérialiser l'instance
    ''' courante.
    ''' </summary>
    ''' <param name="info">Informations nécessaires à la sérialisation de les rendre 
    ''' persistants.</param>
    ''' <param name="context">Informations sur la source ou la destination des données 
    ''' sérialisées.</param>
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo,
                                       ByVal context As StreamingContext)
        Call MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Sérialise les membres spécifiques de cette classe.
    ''' </summary>
    ''' <param name="writer">Système de classe permettant de réaliser la sérialisation des
    ''' données.</param>
    ''' <param name="context">Contexte de sérialisation.</param>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter,
                                                       ByVal context As Object)
        ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

        ' Base data is written first and read first. The four fields after it must stay in the same
        ' order as the reads of InternalDeserializeOwnedData.
        MyBase.InternalSerializeOwnedData(writer, context)

        Call writer.WriteOptimized(Me._CdOrganisme)
        Call writer.WriteOptimized(Me._Intitule)
        Call writer.WriteOptimized(Me._Detail)
        Call writer.WriteOptimized(Me._TypeContrat)
    End Sub

    ''' <summary>
    ''' Désérialise les membres spécifiques de cette classe.
    ''' </summary>
    ''' <param name="reader">Système de classe permettant de réaliser la désérialisation des
    ''' données.</param>
    ''' <param name="context">Contexte de sérialisation.</param>
    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader,
                                                         ByVal context As Object)
        ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader
            ' Must mirror the write order of InternalSerializeOwnedData. Adding, removing or swapping
            ' a field on one side only shifts every later value into the wrong member.
            Me._CdOrganisme = .ReadOptimizedString()
            Me._Intitule = .ReadOptimizedString()
            Me._Detail = .ReadOptimizedString()
            Me._TypeContrat = .ReadOptimizedString()
        End With
    End Sub

    ''' <summary>
    ''' Copie cette entité métier pour en créer une nouvelle qui en est strictement identique
    ''' ou presque (dans le cadre notamment de duplication de lignes).
    ''' </summary>
    ''' <returns>Instance de <see cref="OffreService"/> contenant les données copiées.</returns>
    Public Shadows Function Copy() As OffreService _
    Implements ICopyable(Of OffreService).Copy
        ' The base copy is cast back to OffreService. This relies on CopyCore returning an
        ' instance of the runtime type.
        Return CType(MyBase.CopyCore(), OffreService)
    End Function
#End Region

#Region "Implémentations de la classe BaseUpdatableDataEntity"
    ''' <summary>
    ''' Lire au niveau de la base de données les données concernant l'entité métier, puis
    ''' renvoie l'enregistrement associé.
    ''' </summary>
    ''' <value>Ligne de données.</value>
    ''' <remarks>Doit recharger tous les champs nécessaires au bon fonctionnement de la
    ''' classe.</remarks>
    Protected Overrides ReadOnly Property ReloadDataRow As System.Data.DataRow
        Get
            ' Re-reads by id. A record deleted meanwhile yields Nothing.
            Return OffreService.ReadData(idOffreService:=Me.IdOffreService)
        End Get
    End Property

    ''' <summary>
    ''' Instance d'accès aux données à partir de laquelle les mises à jour d'une entité de
    ''' cette classe sont accessibles.
    ''' </summary>
    ''' <value>Instance de <see cref="NewLordarenDataWorker"/></value>
    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
        Get
            Return Data.NewInterServicesDataWorker.NewInstance()
        End Get
    End Property

    ''' <summary>
    ''' Remplit l'enregistrement donné en paramètre avec les valeurs issues de la ligne de
    ''' données donnée, à la position donnée, à l'aide de la collection de propriétés.
    ''' </summary>
    ''' <param name="dRow">Ligne de données.</param>
    ''' <param name="rowPosition">Position de la ligne de données dans le jeu de données ou
    ''' dans la collection collection.</param>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow,
                                                  ByVal rowPosition As Integer)
        ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

        ' Only the organisation code is trimmed; padding is removed before it is compared with
        ' IdOrganisme in the Organisme setter. The other text columns keep their spaces.
        Call MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdOffreService")))
        Me._CdOrganisme = dRow("CdOrganisme").ToString().Trim()
        Me._Intitule = dRow("Intitule").ToString()
        ' A NULL Detail becomes an empty string. DBNull.ToString also returns an empty string, so
        ' a NULL Intitule or TypeContrat likewise ends up empty and is caught by OnValidating.
        Me._Detail = If(dRow.IsNull("Detail"), String.Empty, dRow("Detail").ToString())
        Me._TypeContrat = dRow("TypeContrat").ToString()
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_OFFRE_SERVICE",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IdOffreService", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(_CdOrganisme)},
            New SqlParameter("@Intitule", SqlDbType.VarChar) With {.Value = FillParameter(_Intitule)},
            New SqlParameter("@Detail", SqlDbType.VarChar) With {.Value = FillParameter(_Detail)},
            New SqlParameter("@TypeContrat", SqlDbType.VarChar) With {.Value = FillParameter(_TypeContrat)})
        Dim saved As Boolean = ProcessEntityWithUpdateResults(queryResult)
        ' Once saved, the shared cache drops this entry: the next lookup reads the row again.
        If saved Then
            ResetDictionary(IdOffreService)
        End If
        Return saved
    End Function

    ''' <summary>
    ''' Valider l'objet.
    ''' </summary>
    ''' <param name="e">Données de l'événement à traiter.</param>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))

        ' Base checks run first. The checks below only ever set Validated to False and stop at the
        ' first missing field.
        Call MyBase.OnValidating(e)

        ' An empty code is what the Organisme setter stores for Nothing, so clearing the
        ' organisation makes the offer fail here.
        If String.IsNullOrEmpty(Me.CodeOrganisme) Then
            Call UserMessage.MessageWarning(
                Me.WarnTitleSaisieIncomplete,
                "Le code organisme pour cette offre de service est obligatoire !")

            e.Validated = False
            Exit Sub
        End If

        If String.IsNullOrEmpty(Me.Intitule) Then
            Call UserMessage.MessageWarning(
                Me.WarnTitleSaisieIncomplete,
                "L'intitulé de cette offre de service est obligatoire !")

            e.Validated = False
            Exit Sub
        End If

        If String.IsNullOrEmpty(Me.TypeContrat) Then
            Call UserMessage.MessageWarning(
                Me.WarnTitleSaisieIncomplete,
                "Le type de contrat de cette offre de service est obligatoire !")

            e.Validated = False
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Supprimer cet élément du stockage.
    ''' </summary>
    ''' <returns><i>True</i> si la suppression c'est déroulée sinon, <i>False</i> :
    ''' <list type="bullet">
    ''' <item>mise à <i>Nothing</i> de cette entité dans la table de
    ''' hachage ;</item>
    ''' <item>mise à <i>True</i> de l'état <see cref="DataState.Deleted"/> pour cette
    ''' entité ;</item>
    ''' <item>envoi de l'événement <see cref="IDataEntity.ObjectRemoved"/>.
    ''' </item>
    ''' </list></returns>
    Public Overrides Function Delete() As Boolean
        ' Each call runs a database query through IsUsed. When the offer is referenced by
        ' products, nothing is deleted and the base Delete is never reached.
        If (Me.EstUtilise) Then
            Call UserMessage.MessageCritical(
                Me.WarnTitleSuppressionImpossible,
                "L'offre de service '{1} ({0})' ne peut être supprimée car elle est utilisée da" _
                & "ns des produits !",
                Me.IdOffreService, Me.Intitule)

            Return False
        End If

        Return MyBase.Delete()
    End Function

    ''' <summary>
    ''' Identifiant à donner à cette entité.
    ''' </summary>
    ''' <value>Chaîne de caractères contenant l'identifiant de cette entité.</value>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            ' The id is turned into text through ToNumberInvariantString, unlike MvtDocCirc which
            ' uses ToString.
            Return Me.IdOffreService.ToNumberInvariantString()
        End Get
    End Property

    ''' <summary>
    ''' Type de cette entité métier.
    ''' </summary>
    ''' <value>Chaîne de caractères contenant le type de cette entité.</value>
    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Offre de service"
        End Get
    End Property
#End Region

#Region "Propriétés"
    ''' <summary>
    ''' Identifiant de cette offre de service.
    ''' </summary>
    ''' <value>Entier.</value>
    Public ReadOnly Property IdOffreService As Integer
        Get
            ' This is the key set in FillEntityFromDataRow. It must be convertible to Integer.
            Return CInt(MyBase.DatabasePrimaryKeyValue)
        End Get
    End Property

    ''' <summary>
    ''' Organisme propriétaire de cette offre de service.
    ''' </summary>
    ''' <value>Un organisme via l'infrastructure globale
    ''' (<see cref="Organisme"/>).</value>
    Public Property Organisme As Organisme
        Get
            ' Only the code is stored. The Organisme object is looked up again on every read.
            Return Organisme.GetOrganisme(Me._CdOrganisme)
        End Get
        Set(value As Organisme)
            ' Nothing is stored as an empty code, never as Nothing.
            Dim cdTmp As String = If(value Is Nothing, String.Empty, value.IdOrganisme)
            ' Assigning the same code raises no change events.
            If Object.Equals(Me._CdOrganisme, cdTmp) Then Exit Property

            ' Both names are raised because CodeOrganisme reads the same field and changes along
            ' with Organisme.
            Call MyBase.OnPropertyChanging("Organisme", "CodeOrganisme")
            Me._CdOrganisme = cdTmp
            Call MyBase.OnPropertyChanged("Organisme", "CodeOrganisme")
        End Set
    End Property

    ''' <summary>
    ''' Code de l'organisme propriétaire de cette offre de service.
    ''' </summary>
    ''' <value>Chaîne de caractères.</value>
    Public ReadOnly Property CodeOrganisme As String
        Get
            Return Me._CdOrganisme
        End Get
    End Property

    ''' <summary>
    ''' Intitulé de cette offre de service.
    ''' </summary>
    ''' <value>Chaîne de caractères.</value>
    Public Property Intitule As String
        Get
            Return Me._Intitule
        End Get
        Set(value As String)
            ' Object.Equals treats two Nothing values as equal. The setter accepts Nothing even
            ' though the constructor starts with an empty string.
            If Object.Equals(Me._Intitule, value) Then Exit Property
            Call MyBase.OnPropertyChanging("Intitule")
            Me._Intitule = value
            Call MyBase.OnPropertyChanged("Intitule")
        End Set
    End Property

    ''' <summary>
    ''' Éventuel détail de cette offre de service.
    ''' </summary>
    ''' <value>Chaîne de caractères (vide si aucune information complémentaire).</value>
    Public Property Detail As String
        Get
            Return Me._Detail
        End Get
        Set(value As String)
            If Object.Equals(Me._Detail, value) Then Exit Property
            Call MyBase.OnPropertyChanging("Detail")
            Me._Detail = value
            Call MyBase.OnPropertyChanged("Detail")
        End Set
    End Property

    ''' <summary>
    ''' Type de contrat de cette offre de service.
    ''' </summary>
    ''' <value>Chaîne de caractères.</value>
    Public Property TypeContrat As String
        Get
            Return Me._TypeContrat
        End Get
        Set(value As String)
            If Object.Equals(Me._TypeContrat, value) Then Exit Property
            Call MyBase.OnPropertyChanging("TypeContrat")
            Me._TypeContrat = value
            Call MyBase.OnPropertyChanged("TypeContrat")
        End Set
    End Property

    ''' <summary>
    ''' Indique si cette offre de service est utilisée ou non.
    ''' </summary>
    ''' <value><i>True</i> si l'offre de service est présente dans la table des produits,
    ''' <i>False</i> sinon.</value>
    Public ReadOnly Property EstUtilise As Boolean
        Get
            ' This is a database round trip on every access, not a stored flag.
            Return OffreService.IsUsed(Me)
        End Get
    End Property
#End Region

#Region "Méthodes partagées"
    ''' <summary>
    ''' Lire au niveau de la base de données les données concernant une offre de service
    ''' donnée, puis renvoie l'enregistrement associé.
    ''' </summary>
    ''' <param name="idOffreService">Identifiant de l'offre de service.</param>
    ''' <returns>Ligne de données ou <i>Nothing</i> si aucun enregistrement trouvé.</returns>
    Private Shared Function ReadData(ByVal idOffreService As Integer) As System.Data.DataRow
        Dim dWorker As SqlServerWorker = Data.NewInterServicesDataWorker.NewInstance()
        Return dWorker.GetDataRow(
            CommandType.StoredProcedure,
            "dbo.sp_get_FAC_OFFRE_SERVICE",
            New SqlParameter("@IdOffreService", idOffreService))
    End Function

    ''' <summary>
    ''' Teste si l'offre de service donnée est présente dans la table des produits.
    ''' </summary>
    ''' <param name="os">Offre de service dont on veut tester l'utilisation.</param>
    ''' <returns><i>True</i> si l'offre de service est présente dans la table des produits,
    ''' <i>False</i> sinon.</returns>
    Public Shared Function IsUsed(ByVal os As OffreService) As Boolean
        ArgumentNullException.ThrowIfNull(os, NameOf(os))

        Dim dWorker As GallaTor.Data.SqlServer.SqlServerWorker =
            Data.NewInterServicesDataWorker.NewInstance()

        ' Any count above zero means at least one product references the offer. The offer's
        ' integer id is what gets passed.
        Return CInt(dWorker.ExecuteScalar(
            CommandType.StoredProcedure,
            "dbo.sp_getused_FAC_OFFRE_SERVICE",
            New SqlParameter("@CdOffreService", os.IdOffreService))) > 0
    End Function
#End Region

#Region "Accès aux données"
    ''' <summary>
    ''' Charge et renvoie l'offre de service associée à l'identifiant donné s'il existe.
    ''' Renvoie <i>Nothing</i> sinon.
    ''' </summary>
    ''' <param name="idOffreService">Identifiant de l'offre de service.</param>
    ''' <returns>Instance de <see cref="OffreService"/> associée à l'identifiant, ou
    ''' <i>Nothing</i> si non trouvée.</returns>
    Public Shared Function Load(ByVal idOffreService As Integer) As OffreService
        ' Unlike MvtDocCirc.Load, zero and negative ids still reach the database.
        Dim dRow As DataRow = OffreService.ReadData(idOffreService)
        If dRow IsNot Nothing Then
            Return New OffreService(dRow, 1)
        End If

        Return Nothing
    End Function
#End Region

#Region "Table de hachage"
    ''' <summary>
    ''' Cache type keyed by IdOffreService. Values are the same instances returned to callers.
    ''' </summary>
    <Serializable()>
    Private NotInheritable Class OffreServiceDictionary
        Inherits Dictionary(Of Integer, OffreService)

        ''' <summary>
        ''' Initialise un nouveau dictionnaire de gestion des offres de service via une
        ''' collection de résultat de requête LINQ.
        ''' </summary>
        ''' <param name="queryResult">Résultat de la requête LINQ.</param>
        Public Sub New(ByVal queryResult As IEnumerable(Of OffreService))
            MyBase.New()

            For Each item As OffreService In queryResult
                ' Dictionary.Add throws if the sequence holds two offers with the same id.
                Call MyBase.Add(item.IdOffreService, item)
            Next
        End Sub

        ''' <summary>
        '''  Initialise une nouvelle instance de cette classe.
        ''' </summary>
        Public Sub New()
            Call MyBase.New()
        End Sub

        ''' <summary>
        ''' Initialise un nouveau dictionnaire de gestion des offres de service à partir de
        ''' données sérialisées.
        ''' </summary>
        ''' <param name="info">Informations nécessaires à la sérialisation pour rendre 
        ''' persistants.</param>
        ''' <param name="context">Informations sur la source ou la destination des données 
        ''' sérialisées.</param>
        Private Sub New(ByVal info As SerializationInfo,
                        ByVal context As StreamingContext)

            Call MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Implémentation de <see cref="ISerializable"/> afin de pouvoir sérialiser
        ''' l'instance courante.
        ''' </summary>
        ''' <param name="info">Informations nécessaires à la sérialisation pour rendre 
        ''' persistants.</param>
        ''' <param name="context">Informations sur la source ou la destination des données 
        ''' sérialisées.</param>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo,
                                           ByVal context As StreamingContext)
            Call MyBase.GetObjectData(info, context)
        End Sub
    End Class

    Private Shared ReadOnly Property Dictionary As OffreServiceDictionary
        Get
            ' Created lazily on first access, so after ResetDictionary the next lookup starts from
            ' an empty cache.
            If (OffreService._DicOffre Is Nothing) Then _
            OffreService._DicOffre = New OffreServiceDictionary()

            Return OffreService._DicOffre
        End Get
    End Property

    ''' <summary>
    ''' Renvoie l'offre de service correspondant à l'identifiant donné.
    ''' </summary>
    ''' <param name="idOffreService">Identifiant de l'offre de service cherchée.
    ''' </param>
    ''' <returns>Offre de service trouvée (<i>Nothing</i> si non trouvée).</returns>
    Public Shared Function GetOffreService(ByVal idOffreService As Integer) As OffreService
        ' A cache hit returns the shared instance. Changes made by one caller are seen by every
        ' other caller of GetOffreService.
        If OffreService.Dictionary.ContainsKey(idOffreService) Then
            Return OffreService.Dictionary(idOffreService)

        End If

        ' On a miss the offer is loaded from the database. Ids that are not found are not
        ' remembered, so every lookup of a missing id queries again.
        OffreService.UpdateDictionary(idOffreService)

        Return If(OffreService.Dictionary.ContainsKey(idOffreService),
                  OffreService.Dictionary(idOffreService), Nothing)
    End Function

    ''' <summary>
    ''' Teste si l'offre de service donnée existe. 
    ''' </summary>
    ''' <param name="idOffreService">Identifiant de l'offre de service à tester.</param>
    ''' <returns><i>True</i> si l'offre de service donnée existe, <i>False</i> sinon.
    ''' </returns>
    Public Shared Function OffreServiceExists(ByVal idOffreService As Integer) As Boolean
        ' Checking existence also loads and caches the offer as a side effect.
        If (OffreService.Dictionary.ContainsKey(idOffreService)) Then Return True

        Call OffreService.UpdateDictionary(idOffreService)

        Return OffreService.Dictionary.ContainsKey(idOffreService)
    End Function

    ''' <summary>
    ''' Mise à jour du dictionnaire en ajoutant l'offre de service donnée. Ne met rien à jour
    ''' si l'offre de service est introuvable.
    ''' </summary>
    ''' <param name="idOffreService">Identifiant de l'offre de service.</param>
    Private Shared Sub UpdateDictionary(ByVal idOffreService As Integer)
        Dim os As OffreService = OffreService.Load(idOffreService)
        If (os Is Nothing) Then Exit Sub

        ' Add throws on an existing key. Both callers reach this only after ContainsKey returned
        ' False.
        Call OffreService.Dictionary.Add(idOffreService, os)
    End Sub

    ''' <summary>
    ''' Efface le dictionnaire des offres de service.
    ''' </summary>
    Public Shared Sub ResetDictionary()
        ' Instances already handed out stay alive in callers and are no longer linked to the
        ' cache.
        OffreService._DicOffre = Nothing
    End Sub

    ''' <summary>
    ''' Efface une seule offre de service dans le dictionnaire.
    ''' </summary>
    ''' <param name="idOffreService">Identifiant de l'offre de service à supprimer.</param>
    Private Shared Sub ResetDictionary(ByVal idOffreService As Integer)
        ' Never creates the cache just to remove an entry from it.
        If (OffreService._DicOffre Is Nothing) Then Exit Sub
        If Not OffreService._DicOffre.ContainsKey(idOffreService) Then Exit Sub

        Call OffreService._DicOffre.Remove(idOffreService)
    End Sub
#End Region

End Class

''' <summary>
''' Classe contenant la collection des offres de service.
''' </summary>
<Serializable()>
Public NotInheritable Class OffreServiceCollection
    Inherits BaseUpdatableDataEntityCollection(Of OffreService)

#Region "Constructeurs"
    ''' <summary>
    ''' Initialise une nouvelle collection d'offres de service.
    ''' </summary>
    Private Sub New()
        Call MyBase.New()
    End Sub

    ''' <summary>
    ''' Initialise une nouvelle instance de collection d'offres de service à partir de données 
    ''' sérialisées.
    ''' </summary>
    ''' <param name="info">Informations nécessaires à la désérialisation pour rendre 
    ''' persistants.</param>
    ''' <param name="context">Informations sur la source ou la destination des données 
    ''' sérialisées.</param>
    Private Sub New(ByVal info As SerializationInfo,
                    ByVal context As StreamingContext)
        ' Items are restored by the base collection.
        Call MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Implémentation de <see cref="ISerializable"/> afin de pouvoir sérialiser l'instance
    ''' courante.
    ''' </summary>
    ''' <param name="info">Informations nécessaires à la sérialisation pour rendre 
    ''' persistants.</param>
    ''' <param name="context">Informations sur la source ou la destination des données 
    ''' sérialisées.</param>
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo,
                                       ByVal context As StreamingContext)
        Call MyBase.GetObjectData(info, context)
    End Sub
#End Region

#Region "Implémentation de la classe de base"
    ''' <summary>
    ''' Instance d'accès aux données à partir de laquelle les mises à jour d'une entité de cette
    ''' classe sont accessibles.
    ''' </summary>
    ''' <value>Instance de <see cref="NewLordarenDataWorker"/></value>
    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
        Get
            Return Data.NewInterServicesDataWorker.NewInstance()
        End Get
    End Property
#End Region

#Region "Créateurs d'instance"
    ''' <summary>
    ''' Initialise une nouvelle instance de collection d'offres de service.
    ''' </summary>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Public Shared Function NewInstance() As OffreServiceCollection
        Return New OffreServiceCollection()
    End Function

    ''' <summary>
    ''' Initialise une nouvelle instance de collection d'offres de service à partir d'une
    ''' collection de résultat de requête LINQ.
    ''' </summary>
    ''' <param name="queryResult">Collection de résultat de la requête LINQ.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Public Shared Function NewInstance(
        ByVal queryResult As IEnumerable(Of OffreService)) As OffreServiceCollection

        Dim retVal As OffreServiceCollection = OffreServiceCollection.NewInstance()

        Call retVal.InitializeCollection(queryResult)

        Return retVal
    End Function
#End Region

#Region "Chargement"
    ''' <summary>
    ''' Charge toutes les offres de service existantes.
    ''' </summary>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Public Shared Function Load() As OffreServiceCollection
        ' The bulk loads below neither read from nor add to OffreService's shared dictionary.
        Return OffreServiceCollection.LoadAll(handler:=Nothing)
    End Function

    ''' <summary>
    ''' Charge toutes les offres de service existantes tout en associant le gestionnaire
    ''' d'événement à la progression de chargement.
    ''' </summary>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Public Shared Function Load(
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As OffreServiceCollection

        Return OffreServiceCollection.LoadAll(handler)
    End Function

    ''' <summary>
    ''' Charge toutes les offres de service rattachés à l'organisme donné.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire des offres de service recherchés.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Public Shared Function Load(ByVal orga As Organisme) As OffreServiceCollection
        Return OffreServiceCollection.LoadOrga(orga, handler:=Nothing)
    End Function

    ''' <summary>
    ''' Charge toutes les offres de service rattachés à l'organisme donné tout en associant
    ''' le gestionnaire d'événement à la progression de chargement.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire des offres de service recherchés.
    ''' </param>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Public Shared Function Load(ByVal orga As Organisme,
                                ByVal handler As EventHandler(Of DataProcessingEventArgs)
                                ) As OffreServiceCollection
        Return OffreServiceCollection.LoadOrga(orga, handler)
    End Function

    ''' <summary>
    ''' Charge toutes les offres de service existantes.
    ''' </summary>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Private Shared Function LoadAll(
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As OffreServiceCollection
        Dim dWorker As NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
        Dim retVal As OffreServiceCollection = OffreServiceCollection.NewInstance()

        ' The handler is wired before the read so that it receives the progress events. The
        ' DisconnectDataProcessingEvents call after it undoes it.
        Call OffreServiceCollection.ConnectDataProcessingEvents(bindable:=retVal, worker:=
                                                                dWorker, handler:=handler)

        Dim dTable As DataTable = dWorker.GetDataTable(handler, CommandType.StoredProcedure,
                                                       "dbo.sp_getcol_FAC_OFFRE_SERVICE_All")

        ' A Nothing table gives a Nothing collection, not an empty one.
        If (dTable Is Nothing) Then
            retVal = Nothing
        Else
            Call retVal.Fill(fillInEditingMode:=True, useCallEvents:=False, dTable)
        End If

        ' This runs on both branches, so the handler does not stay attached after the load.
        Call OffreServiceCollection.DisconnectDataProcessingEvents(
            bindable:=retVal, worker:=dWorker, handler:=handler)

        Return retVal
    End Function

    ''' <summary>
    ''' Charge toutes les offres de service rattachés à l'organisme donné tout en associant
    ''' le gestionnaire d'événement à la progression de chargement.
    ''' </summary>
    ''' <param name="orga">Organisme propriétaire des offres de service recherchés.</param>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Private Shared Function LoadOrga(
        ByVal orga As Organisme,
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As OffreServiceCollection
        ' A Nothing organisation throws before any database access.
        ArgumentNullException.ThrowIfNull(orga, NameOf(orga))

        Return OffreServiceCollection.LoadOrga(orga.IdOrganisme, handler)
    End Function

    ''' <summary>
    ''' Charge toutes les offres de service rattachés à l'organisme donné tout en associant
    ''' le gestionnaire d'événement à la progression de chargement.
    ''' </summary>
    ''' <param name="cdOrga">Code de l'organisme propriétaire des offres de service 
    ''' recherchés.</param>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance de <see cref="OffreServiceCollection"/>.</returns>
    Private Shared Function LoadOrga(
        ByVal cdOrga As String,
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As OffreServiceCollection
        Dim dWorker As NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
        Dim retVal As OffreServiceCollection = OffreServiceCollection.NewInstance()

        Call OffreServiceCollection.ConnectDataProcessingEvents(bindable:=retVal, worker:=
                                                                dWorker, handler:=handler)

        Dim dTable As DataTable = dWorker.GetDataTable(
            handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_OFFRE_SERVICE_Organisme",
            New SqlParameter("@CdOrganisme", cdOrga))

        ' A Nothing table gives a Nothing collection. An organisation with no offers is expected
        ' to give an empty one instead.
        If (dTable Is Nothing) Then
            retVal = Nothing
        Else
            Call retVal.Fill(fillInEditingMode:=True, useCallEvents:=False, dTable)
        End If

        Call OffreServiceCollection.DisconnectDataProcessingEvents(bindable:=retVal, worker:=
                                                                   dWorker, handler:=handler)

        Return retVal
    End Function
#End Region

End Class
End Namespace
