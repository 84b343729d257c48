Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

Imports GallaTor.Data
Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>
  ''' Classe de Collection de Diminutions
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class DiminutionCollection

    Inherits BaseUpdatableDataEntityCollection(Of Diminution)

#Region "Constructors"

    Private Sub New()

      MyBase.New()
    End Sub

    ''' <summary>
    ''' Retourne le Worker de Données associé à la Collection
    ''' </summary>
    ''' <returns>Un Worker de Données</returns>
    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return Data.NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

#Region "Serialization"

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

#End Region

    ''' <summary>
    ''' Retourne une instance de type DiminutionCollection
    ''' </summary>
    ''' <returns>Une instance de DiminutionCollection</returns>
    Public Shared Shadows Function NewInstance() As DiminutionCollection

      NewInstance = New DiminutionCollection
    End Function

    ''' <summary>
    ''' Retourne une instance de type DiminutionCollection
    ''' initialisée avec les données contenues dans l'élément queryResult 
    ''' </summary>
    ''' <returns>Une instance de DiminutionCollection</returns>
    Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of Diminution)) As DiminutionCollection

      ' Builds an empty collection first, then loads queryResult into it.
      NewInstance = NewInstance()
      NewInstance.InitializeCollection(queryResult)
    End Function

#End Region

#Region "Data Methods"

    ''' <summary>
    ''' Charge toutes les Diminutions d'une Facture
    ''' </summary>
    ''' <param name="fact">Un objet Facture</param>
    ''' <returns>L'instance courante de DiminutionCollection</returns>
    Public Shared Function Load(ByVal fact As Facture) As DiminutionCollection
      Load = LoadFact(fact, Nothing)
    End Function

    ''' <summary>
    ''' Charge toutes les Diminutions d'une Facture
    ''' avec gestion d'un Handler de Données
    ''' </summary>
    ''' <param name="fact">Un objet Facture</param>
    ''' <param name="handler">Un Handler de Données</param>
    ''' <returns>L'instance courante de DiminutionCollection</returns>
    Public Shared Function Load(ByVal fact As Facture, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DiminutionCollection
      Load = LoadFact(fact, handler)
    End Function

    ''' <summary>
    ''' Throws ArgumentNullException when fact is Nothing. Returns Nothing when fact.IdFacture is
    ''' zero or negative, with no database call. Also returns Nothing when the worker yields no
    ''' table.
    ''' </summary>
    Private Shared Function LoadFact(ByVal fact As Facture, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DiminutionCollection

      ArgumentNullException.ThrowIfNull(fact)

      ' Only a positive invoice id is queried. Otherwise the function ends with its default value,
      ' Nothing.
      If fact.IdFacture > 0 Then
        Dim dbWorker = Data.NewInterServicesDataWorker.NewInstance
        LoadFact = NewInstance()
        ' The handler events are connected before the query and disconnected after the fill.
        ConnectDataProcessingEvents(LoadFact, dbWorker, handler)
        Dim cTable = dbWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_DIMINUTION",
                                           New Microsoft.Data.SqlClient.SqlParameter("@CdFacture", fact.IdFacture))
        If cTable Is Nothing Then
          LoadFact = Nothing
        Else
          LoadFact.Fill(True, False, cTable)
        End If
        DisconnectDataProcessingEvents(LoadFact, dbWorker, handler)
      End If
    End Function

#End Region


  End Class

End Namespace
