' Loads article rate records from the database into a serializable collection. Both constructors
' are private, so instances come only from NewInstance or the shared Load overloads. Each public
' Load overload forwards to a private loader and passes Nothing when no progress handler is given.
' Each loader follows the same sequence: create a data worker and an empty collection, wire the
' worker's processing events, run one stored procedure, fill the collection from the returned
' table, then unwire the events. Loaders that take an object check it for Nothing first and then
' read the codes they need from it.
Namespace Objets

  ''' <summary>
  '''   Collection des diff�rents tarifs d'articles (faibles et simples) par date de d�but de validit�.
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()>
  Public NotInheritable Class TarifArticleCollection
    Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of TarifArticle)

#Region " Cr�ateurs "

    ''' <summary>
    ''' Private, so callers must go through NewInstance or one of the Load overloads below.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Used by binary serialization; the class declares no fields of its own, so the base
    ''' constructor restores all of its state.
    ''' </summary>
    Private Sub New(
      info As System.Runtime.Serialization.SerializationInfo,
      context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Adds nothing to the base serialization because this class holds no state of its own.
    ''' </summary>
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(
      info As System.Runtime.Serialization.SerializationInfo,
      context As System.Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

    Public Shared Function NewInstance() As TarifArticleCollection
      Return New TarifArticleCollection()
    End Function

    ''' <summary>
    ''' Builds a collection from items already in memory, such as the result of a query, without
    ''' touching the database; the base InitializeCollection does the filling.
    ''' </summary>
    Public Shared Function NewInstance(
      queryResult As IEnumerable(Of TarifArticle)) As TarifArticleCollection

      Dim col = NewInstance()
      col.InitializeCollection(queryResult)

      Return col
    End Function

#End Region 'Cr�ateurs

#Region " M�thodes "

    ''' <summary>
    ''' Loads every rate record with no filter and returns Nothing if the query yields no table.
    ''' </summary>
    Public Shared Function Load() As TarifArticleCollection
      Return LoadAll(Nothing)
    End Function

    Public Shared Function Load(
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadAll(handler)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly) As TarifArticleCollection
      Return LoadActif(dtActif, Nothing)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadActif(dtActif, handler)
    End Function

    ''' <summary>
    ''' The category object is reduced to its identifier and then takes the same path as the
    ''' category-code overload below.
    ''' </summary>
    Public Shared Function Load(
      dtActif As DateOnly,
      cat As CategorieArticle) As TarifArticleCollection
      Return LoadActifCat(dtActif, cat, Nothing)
    End Function

    Public Shared Function Load(
       dtActif As DateOnly,
      cat As CategorieArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadActifCat(dtActif, cat, handler)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      cdCategorie As String) As TarifArticleCollection
      Return LoadActifCat(dtActif, cdCategorie, Nothing)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      cdCategorie As String,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadActifCat(dtActif, cdCategorie, handler)
    End Function

    ''' <summary>
    ''' Behaves like the two-code overload, but reads the category and reference codes from the
    ''' reference object.
    ''' </summary>
    Public Shared Function Load(
      dtActif As DateOnly,
      ref As ReferenceArticle) As TarifArticleCollection
      Return LoadActifRef(dtActif, ref, Nothing)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      ref As ReferenceArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadActifRef(dtActif, ref, handler)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      cdCategorie As String,
      cdReference As String) As TarifArticleCollection
      Return LoadActifRef(dtActif, cdCategorie, cdReference, Nothing)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      cdCategorie As String,
      cdReference As String,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadActifRef(dtActif, cdCategorie, cdReference, handler)
    End Function

    ''' <summary>
    ''' Filters active rates by organisation; the TriState decides whether the contribution flag is
    ''' tested at all, as shown in LoadActifOrga.
    ''' </summary>
    Public Shared Function Load(
      dtActif As DateOnly,
      orga As InterServices.Objets.Organisme,
      ByVal filterArticleCotisation As GallaTor.Objets.Core.TriState) As TarifArticleCollection
      Return LoadActifOrga(dtActif, orga, filterArticleCotisation, Nothing)
    End Function

    Public Shared Function Load(
      dtActif As DateOnly,
      orga As InterServices.Objets.Organisme,
      ByVal filterArticleCotisation As GallaTor.Objets.Core.TriState,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadActifOrga(dtActif, orga, filterArticleCotisation, handler)
    End Function

    ''' <summary>
    ''' Loads by category and the category's own organisation, without a date filter.
    ''' </summary>
    Public Shared Function Load(
      cat As CategorieArticle) As TarifArticleCollection
      Return LoadCat(cat, Nothing)
    End Function

    Public Shared Function Load(
      cat As CategorieArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadCat(cat, handler)
    End Function

    ''' <summary>
    ''' Loads by reference, its category and its organisation, without a date filter.
    ''' </summary>
    Public Shared Function Load(
      ref As ReferenceArticle) As TarifArticleCollection
      Return LoadRef(ref, Nothing)
    End Function

    Public Shared Function Load(
      ref As ReferenceArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      Return LoadRef(ref, handler)
    End Function

    ''' <summary>
    ''' Serves as the pattern for every loader in this region; only the procedure name and its
    ''' parameters change from one loader to the next.
    ''' </summary>
    Private Shared Function LoadAll(
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ' Events are connected before the query so that the handler can receive progress raised
      ' while the stored procedure runs.
      ConnectDataProcessingEvents(col, worker, handler)

      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_All")

      ' A Nothing table counts as a failed load, and the caller then gets Nothing; an empty but
      ' non-Nothing table still goes through Fill.
      If dt Is Nothing Then
        col = Nothing
      Else
        ' The meaning of the two flags belongs to the base Fill; every loader here passes the same
        ' True, False pair.
        col.Fill(True, False, dt)
      End If

      ' Runs on both paths, so after a failed load it receives Nothing as the collection argument.
      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

    Private Shared Function LoadActif(
      dtActif As DateOnly,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ConnectDataProcessingEvents(col, worker, handler)

      ' The DateOnly value goes straight into the SqlParameter as @Dt; no time part is added here.
      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_Actif",
        New SqlClient.SqlParameter("@Dt", dtActif))

      If dt Is Nothing Then
        col = Nothing
      Else
        col.Fill(True, False, dt)
      End If

      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

    Private Shared Function LoadActifCat(
      dtActif As DateOnly,
      cat As CategorieArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      ' Throws ArgumentNullException before any worker is created, so a missing category triggers
      ' no database call.
      ArgumentNullException.ThrowIfNull(cat, NameOf(cat))

      ' Re-enters through the public Load overload that takes a category code, which ends in the
      ' string-based LoadActifCat below.
      Return Load(dtActif, cat.IdCategorie, handler)
    End Function

    Private Shared Function LoadActifCat(
      dtActif As DateOnly,
      cdCategorie As String,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ConnectDataProcessingEvents(col, worker, handler)

      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_ActifCategorie",
        New SqlClient.SqlParameter("@Dt", dtActif),
        New SqlClient.SqlParameter("@CdCategorie", cdCategorie))

      If dt Is Nothing Then
        col = Nothing
      Else
        col.Fill(True, False, dt)
      End If

      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

    Private Shared Function LoadActifRef(
      dtActif As DateOnly,
      ref As ReferenceArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      ArgumentNullException.ThrowIfNull(ref, NameOf(ref))

      ' Re-enters through the public four-argument Load overload, so the two-code loader does the
      ' database work.
      Return Load(dtActif, ref.CodeCategorie, ref.IdReference, handler)
    End Function

    Private Shared Function LoadActifRef(
      dtActif As DateOnly,
      cdCategorie As String,
      cdReference As String,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ConnectDataProcessingEvents(col, worker, handler)

      ' Sends the date plus the category and reference codes; SqlClient matches stored procedure
      ' parameters by name.
      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_ActifCategorieReference",
        New SqlClient.SqlParameter("@Dt", dtActif),
        New SqlClient.SqlParameter("@CdCategorie", cdCategorie),
        New SqlClient.SqlParameter("@CdReference", cdReference))

      If dt Is Nothing Then
        col = Nothing
      Else
        col.Fill(True, False, dt)
      End If

      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

    Private Shared Function LoadActifOrga(
      dtActif As DateOnly,
      orga As InterServices.Objets.Organisme,
      ByVal filterArticleCotisation As GallaTor.Objets.Core.TriState,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      ' Checked before the worker is created, because orga.IdOrganisme is read while the
      ' parameters are built.
      ArgumentNullException.ThrowIfNull(orga, NameOf(orga))

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ConnectDataProcessingEvents(col, worker, handler)

      ' These two flags carry the TriState to the procedure: the first says whether to test the
      ' contribution flag, the second gives the value to match.
      Dim testEstArticleCotisation As Boolean
      Dim estArticleCotisation As Boolean

      ' UseDefault means no filtering on the contribution flag, so both values are sent as False.
      If filterArticleCotisation = GallaTor.Objets.Core.TriState.UseDefault Then
        testEstArticleCotisation = False
        estArticleCotisation = False

      Else
        testEstArticleCotisation = True
        ' Any other TriState member is converted with CBool, so a member whose value is zero gives
        ' False and any non-zero member gives True.
        estArticleCotisation = CBool(filterArticleCotisation)
      End If

      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_ActifOrganisme",
        New SqlClient.SqlParameter("@Dt", dtActif),
        New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme),
        New SqlClient.SqlParameter("@TestEstArticleCotisation", testEstArticleCotisation),
        New SqlClient.SqlParameter("@EstArticleCotisation", estArticleCotisation))

      If dt Is Nothing Then
        col = Nothing
      Else
        col.Fill(True, False, dt)
      End If

      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

    Private Shared Function LoadCat(
      cat As CategorieArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      ArgumentNullException.ThrowIfNull(cat, NameOf(cat))

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ConnectDataProcessingEvents(col, worker, handler)

      ' No date is sent here, only the category identifier and the category's own organisation
      ' code.
      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_CategorieOrganisme",
        New SqlClient.SqlParameter("@CdCategorie", cat.IdCategorie),
        New SqlClient.SqlParameter("@CdOrganisme", cat.CodeOrganisme))

      If dt Is Nothing Then
        col = Nothing
      Else
        col.Fill(True, False, dt)
      End If

      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

    Private Shared Function LoadRef(
      ref As ReferenceArticle,
      handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As TarifArticleCollection
      ArgumentNullException.ThrowIfNull(ref, NameOf(ref))

      Dim worker = Data.NewInterServicesDataWorker.NewInstance()
      Dim col = NewInstance()
      ConnectDataProcessingEvents(col, worker, handler)

      ' All three codes come from the reference object, and no date is sent.
      Dim dt = worker.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TARIF_ARTICLE_CategorieOrganismeReference",
        New SqlClient.SqlParameter("@CdCategorie", ref.CodeCategorie),
        New SqlClient.SqlParameter("@CdReference", ref.IdReference),
        New SqlClient.SqlParameter("@CdOrganisme", ref.CodeOrganisme))

      If dt Is Nothing Then
        col = Nothing
      Else
        col.Fill(True, False, dt)
      End If

      DisconnectDataProcessingEvents(col, worker, handler)
      Return col
    End Function

#End Region 'M�thodes

#Region " Propri�t�s prot�g�es "

    ''' <summary>
    ''' A new worker is created on every access, so each update made through the base class gets its
    ''' own worker instance.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
      Get
        Return Data.NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

#End Region 'Propri�t�s prot�g�es

  End Class

End Namespace
