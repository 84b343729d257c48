Option Strict On
Option Explicit On
Option Infer On

Imports System.Data
Imports Microsoft.Data.SqlClient
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>Une collection de bordereaux des transferts de dette ATM</summary>
  <Serializable()>
  Public NotInheritable Class BordereauTransDetteAtmCollection
    Inherits BaseUpdatableDataEntityCollection(Of BordereauTransDetteAtm)

#Region " Ctor "

    ''' <summary>
    ''' The constructor is private, so collections are only created through NewInstance or the Load
    ''' methods.
    ''' </summary>
    Private Sub New()
      ' aucune instance directe
    End Sub

#End Region

#Region " Cet objet fonctionne avec une collection d'entité "
    ''' <summary>
    ''' Saves of this collection go through the InterServices data worker, the same kind of worker
    ''' the Load methods read with.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
      Get
        Return Lordaren.Data.NewInterServicesDataWorker.NewInstance()
      End Get
    End Property
#End Region
    ''' <summary>Remplie vide</summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      ' Deserialization needs the (info, context) constructor. It only forwards to the base, which
      ' restores the content.
      MyBase.New(info, context)
      ' rien à diffèrencier
    End Sub
    ''' <remarks>L'héritage ne permet pas de relancer une sérialisation similaire sur la classe parent</remarks>
    <System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      ' assure la ré-écriture de la fonction dans notre class
      MyBase.GetObjectData(info, context)
    End Sub

#Region " NewInstance - méthodes génériques (Stateless) "
    ''' <summary>Instancie une collection vide</summary>
    Public Shared Function NewInstance() As BordereauTransDetteAtmCollection
      Return New BordereauTransDetteAtmCollection()
    End Function
    ''' <summary>Instance une collection des lignes d'une table donnée</summary>
    ''' <param name="queryResult">Une table contenant l'ensemble des champs de l'entité</param>
    ''' <remarks>Cette méthode devrait disparaitre à terme !</remarks>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BordereauTransDetteAtm)) As BordereauTransDetteAtmCollection
      ' This builds the collection from entities already in memory. It runs no query.
      Dim result As BordereauTransDetteAtmCollection = NewInstance()
      result.InitializeCollection(queryResult)
      Return result
    End Function
#End Region

#Region " Load - surcharge n°1 de la méthode Data Access "

    ''' <summary>Charge tous les bordereaux d'un organisme ou d'une comptabilité (multiversion)</summary>
    ''' <paramref name="orga">L'organisme (ou la comptabilité) dont il faut la liste des bordereaux</paramref>
    Public Shared Function Load(ByVal orga As Organisme) As BordereauTransDetteAtmCollection
      ' The typed Nothing means no progress handler is attached to this load.
      Return Load_Bord(orga, CType(Nothing, EventHandler(Of GallaTor.Data.DataProcessingEventArgs)))
    End Function

    ''' <summary>Charge tous les bordereaux d'un organisme ou d'une comptabilité (multiversion)</summary>
    ''' <paramref name="orga">L'organisme (ou la comptabilité) dont il faut la liste des bordereaux</paramref>
    Public Shared Function Load(ByVal orga As Organisme, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmCollection
      Return Load_Bord(orga, handler)
    End Function

    ''' <summary>Charge tous les bordereaux d'un organisme ou d'une comptabilité (multiversion) pour une année d'exercice de chiffre d'affaire</summary>
    ''' <param name="orga">L'organisme (ou la comptabilité) dont il faut la liste des bordereaux</param>
    ''' <param name="an">L'année d'exercice de chiffre d'affaire</param>
    Public Shared Function Load(ByVal orga As Organisme, ByVal an As GallaTor.Objets.References.Annee) As BordereauTransDetteAtmCollection
      Return Load_Bord(orga, an, CType(Nothing, EventHandler(Of GallaTor.Data.DataProcessingEventArgs)))
    End Function

    ''' <summary>Charge tous les bordereaux d'un organisme ou d'une comptabilité (multiversion) pour une année d'exercice de chiffre d'affaire</summary>
    ''' <param name="orga">L'organisme (ou la comptabilité) dont il faut la liste des bordereaux</param>
    ''' <param name="an">L'année d'exercice de chiffre d'affaire</param>
    Public Shared Function Load(ByVal orga As Organisme, ByVal an As GallaTor.Objets.References.Annee, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmCollection
      Return Load_Bord(orga, an, handler)
    End Function

    ''' <summary>Charge tous les bordereaux d'une comptabilité pour une année d'exercice de chiffre d'affaire</summary>
    ''' <param name="compt">La comptabilité dont il faut la liste des bordereaux</param>
    ''' <param name="an">L'année d'exercice de chiffre d'affaire</param>
    Public Shared Function Load(ByVal compt As Comptabilite, ByVal an As GallaTor.Objets.References.Annee) As BordereauTransDetteAtmCollection
      Return Load_Bord(compt, an, CType(Nothing, EventHandler(Of GallaTor.Data.DataProcessingEventArgs)))
    End Function

    ''' <summary>Charge tous les bordereaux d'une comptabilité pour une année d'exercice de chiffre d'affaire</summary>
    ''' <param name="compt">La comptabilité dont il faut la liste des bordereaux</param>
    ''' <param name="an">L'année d'exercice de chiffre d'affaire</param>
    Public Shared Function Load(ByVal compt As Comptabilite, ByVal an As GallaTor.Objets.References.Annee, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmCollection
      Return Load_Bord(compt, an, handler)
    End Function

#End Region

#Region " Méthodes d'accès aux données "

    ''' <summary>Charge tous les bordereaux d'un organisme ou d'une comptabilité (multiversion)</summary>
    ''' <paramref name="orga">L'organisme (ou la comptabilité) dont il faut la liste des bordereaux</paramref>
    Private Shared Function Load_Bord(ByVal orga As Organisme, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmCollection
      ' Checks for Nothing before the worker is created, so a missing organisation never reaches
      ' the database.
      If orga Is Nothing Then Throw New ArgumentNullException("orga")

      Dim myData As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()

      Dim result As BordereauTransDetteAtmCollection = NewInstance()
      ' The handler is hooked before the query so it receives the progress events of that query.
      ConnectDataProcessingEvents(result, myData, handler)

      Dim queryResult As DataTable = myData.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TRANSFERT_DETTE_ATM",
        New SqlParameter("@CdOrganisme", orga.IdOrganisme)
        )

      ' If the worker returns no table, the method returns Nothing, not an empty collection.
      ' Callers must handle both cases.
      If queryResult Is Nothing Then
        result = Nothing
      Else
        result.Fill(True, False, queryResult)
      End If

      ' The events hooked before the query are unhooked here, on the path that returns normally.
      DisconnectDataProcessingEvents(result, myData, handler)

      Return result
    End Function

    ''' <summary>Charge tous les bordereaux d'un organisme ou d'une comptabilité (multiversion) pour une année d'exercice de chiffre d'affaire</summary>
    ''' <param name="orga">L'organisme (ou la comptabilité) dont il faut la liste des bordereaux</param>
    ''' <param name="an">L'année d'exercice de chiffre d'affaire</param>
    Private Shared Function Load_Bord(ByVal orga As Organisme, ByVal an As GallaTor.Objets.References.Annee, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmCollection
      ' Both the organisation and the year are required. Nothing for either throws before any
      ' query runs.
      If orga Is Nothing Then Throw New ArgumentNullException("orga")
      If an Is Nothing Then Throw New ArgumentNullException("an")

      Dim myData As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()

      Dim result As BordereauTransDetteAtmCollection = NewInstance()
      ConnectDataProcessingEvents(result, myData, handler)

      Dim queryResult As DataTable = myData.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TRANSFERT_DETTE_ATM_OrganismeAnnee",
        New SqlParameter("@CdOrganisme", orga.IdOrganisme),
        New SqlParameter("@AnneeCompta", an.Notation2Chiffres)
        )

      If queryResult Is Nothing Then
        result = Nothing
      Else
        result.Fill(True, False, queryResult)
      End If

      DisconnectDataProcessingEvents(result, myData, handler)

      Return result
    End Function

    ''' <summary>Charge tous les bordereaux d'une comptabilité pour une année d'exercice de chiffre d'affaire</summary>
    ''' <param name="compt">La comptabilité dont il faut la liste des bordereaux</param>
    ''' <param name="an">L'année d'exercice de chiffre d'affaire</param>
    Private Shared Function Load_Bord(ByVal compt As Comptabilite, ByVal an As GallaTor.Objets.References.Annee, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmCollection
      ' This overload filters on the accounting unit's own id (@CdComptabilite), not on an
      ' organisation id.
      If compt Is Nothing Then Throw New ArgumentNullException("compt")
      If an Is Nothing Then Throw New ArgumentNullException("an")

      Dim myData As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()

      Dim result As BordereauTransDetteAtmCollection = NewInstance()
      ConnectDataProcessingEvents(result, myData, handler)

      Dim queryResult As DataTable = myData.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TRANSFERT_DETTE_ATM_ComptaAnnee",
        New SqlParameter("@CdComptabilite", compt.IdComptabilite),
        New SqlParameter("@AnneeCompta", an.Notation2Chiffres)
        )

      If queryResult Is Nothing Then
        result = Nothing
      Else
        result.Fill(True, False, queryResult)
      End If

      DisconnectDataProcessingEvents(result, myData, handler)

      Return result
    End Function

#End Region

  End Class

End Namespace
