Option Strict On
Option Explicit On
Option Infer On

Imports System.Data
Imports Microsoft.Data.SqlClient
Imports Lordaren.Facturation.Objets
Imports ENT = Lordaren.Facturation.Objets.BordereauTransDetteAtmEnvoi

Namespace Objets

  <Serializable()>
  Public NotInheritable Class BordereauTransDetteAtmEnvoiCollection
    Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of ENT)

    ''' <summary>
    ''' The constructor is private, so instances only come from NewInstance or Load.
    ''' </summary>
    Private Sub New()
      ' aucune instance directe
    End Sub

#Region " Cet objet fonctionne avec une collection d'entité "
    ''' <summary>
    ''' Saves use the same InterServices data worker as the load in this class.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
      Get
        Return Lordaren.Data.NewInterServicesDataWorker.NewInstance()
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Deserialization needs this constructor. The base restores the items.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      ' rien à diffèrencier
    End Sub
    <System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      ' assure la ré-écriture de la fonction dans notre class
      MyBase.GetObjectData(info, context)
    End Sub

#Region " NewInstance - méthodes génériques (Stateless) "

    ''' <summary>Instancie une Collection vide</summary>
    Public Shared Function NewInstance() As BordereauTransDetteAtmEnvoiCollection
      Return New BordereauTransDetteAtmEnvoiCollection()
    End Function
    ''' <summary>Instance une collection des lignes d'une table donnée</summary>
    ''' <param name="queryResult">Une table contenant l'ensemble des champs de l'entité</param>
    ''' <remarks>Cette méthode devrait disparaitre à terme !</remarks>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BordereauTransDetteAtmEnvoi)) As BordereauTransDetteAtmEnvoiCollection
      ' This fills from entities already in memory and runs no query.
      Dim result As BordereauTransDetteAtmEnvoiCollection = NewInstance()
      result.InitializeCollection(queryResult)
      Return result
    End Function

#End Region

#Region " Load - surcharge n°1 de la méthode Data Access "
    ''' <summary>Charge tous les envois d'un bordereau de transfert de dette ATM</summary>
    Public Shared Function Load(ByVal bordTransDetteAtm As BordereauTransDetteAtm) As BordereauTransDetteAtmEnvoiCollection
      If bordTransDetteAtm Is Nothing Then Throw New ArgumentNullException("bordTransDetteAtm")
      ' Nothing means no progress handler is attached. The statement is passed by its id only.
      Return LoadBordereauVersion(bordTransDetteAtm.IdBordereauTransDetteAtm, Nothing)
    End Function
    ''' <summary>Charge tous les envois d'un bordereau de transfert de dette ATM associé à un handler</summary>
    Public Shared Function Load(ByVal bordTransDetteAtm As BordereauTransDetteAtm, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmEnvoiCollection
      If bordTransDetteAtm Is Nothing Then Throw New ArgumentNullException("bordTransDetteAtm")
      Return LoadBordereauVersion(bordTransDetteAtm.IdBordereauTransDetteAtm, handler)
    End Function
#End Region

#Region " Méthodes d'accès aux données "

    ''' <summary>Charge tous les envois d'un bordereau des transferts de dette ATM</summary>
    Private Shared Function LoadBordereauVersion(ByVal cdBordereauTransDetteAtm As Integer, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauTransDetteAtmEnvoiCollection
      Dim myData As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()

      Dim result As BordereauTransDetteAtmEnvoiCollection = NewInstance()
      ' The handler is attached before the query so it sees that query's progress.
      ConnectDataProcessingEvents(result, myData, handler)

      Dim queryResult As DataTable = myData.GetDataTable(
        handler,
        CommandType.StoredProcedure,
        "dbo.sp_getcol_FAC_TRANSFERT_DETTE_ATM_ENVOI",
        New SqlParameter("@CdTransfertDetteAtm", cdBordereauTransDetteAtm)
        )

      ' A missing table makes the method return Nothing rather than an empty collection.
      If queryResult Is Nothing Then
        result = Nothing
      Else
        result.Fill(True, False, queryResult)
      End If

      ' The events attached before the query are detached here, on the path that returns normally.
      DisconnectDataProcessingEvents(result, myData, handler)

      Return result
    End Function

#End Region

  End Class

End Namespace
