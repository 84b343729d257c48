' Loads and holds the BordereauAtm entities of one organisation for one accounting year. The
' constructor is private, so instances come only from the shared NewInstance factories or from
' Load. Both Load overloads hand off to Load_Bord, which builds a data worker, wires the optional
' progress handler, runs the collection procedure and fills a new collection from the returned
' table. Updates of the collection use the worker returned by UpdateDataWorker.
Imports System.Diagnostics.CodeAnalysis
Imports System.Security

Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core


Namespace Objets

    <Serializable> _
    Public NotInheritable Class BordereauAtmCollection
        Inherits BaseUpdatableDataEntityCollection(Of BordereauAtm)

#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region ' Constructors

#Region " Serialisation "

        Private Sub New( _
            ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()> _
        Public Overrides Sub GetObjectData( _
            ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region ' Serialisation

#Region " DataEntityCollection "

        ''' <summary>
        ''' Each read creates a new worker instance; nothing is cached on the collection, so every
        ''' update gets its own worker.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

#End Region ' DataEntityCollection

#Region " New "

        Public Shared Overloads Function NewInstance() As BordereauAtmCollection
            Return New BordereauAtmCollection()
        End Function

        ''' <summary>
        ''' Starts from an empty collection and then hands the sequence to InitializeCollection, so
        ''' callers get this collection type whatever the source of the entities.
        ''' </summary>
        Public Overloads Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BordereauAtm)) As BordereauAtmCollection
            Dim NewColl As BordereauAtmCollection = NewInstance()
            NewColl.InitializeCollection(queryResult)
            Return NewColl
        End Function

#End Region ' New

#Region " Load "

        ''' <summary>
        ''' Both public Load overloads funnel into Load_Bord; this one passes no progress handler.
        ''' </summary>
        Public Overloads Shared Function Load( _
            ByVal anneeCompta As GallaTor.Objets.References.Annee, _
            ByVal orga As Organisme _
            ) As BordereauAtmCollection
            Return Load_Bord(anneeCompta, orga, Nothing)
        End Function

        Public Overloads Shared Function Load( _
            ByVal anneeCompta As GallaTor.Objets.References.Annee, _
            ByVal orga As Organisme, _
            ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs) _
            ) As BordereauAtmCollection
            Return Load_Bord(anneeCompta, orga, handler)
        End Function

        Private Overloads Shared Function Load_Bord( _
            ByVal anneeCompta As GallaTor.Objets.References.Annee, _
            ByVal orga As Organisme, _
            ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs) _
            ) As BordereauAtmCollection
            ' Both arguments are dereferenced to build the query parameters, so they are rejected
            ' up front with ArgumentNullException rather than failing inside the query.
            ArgumentNullException.ThrowIfNull(anneeCompta, NameOf(anneeCompta))
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))

            Dim dataWorker As Core.Data.NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim Coll As BordereauAtmCollection = NewInstance()

            ' The same handler goes to the connect call and to GetDataTable, and the matching
            ' disconnect runs only after the fill, so it covers both the read and the filling.
            ConnectDataProcessingEvents(Coll, dataWorker, handler)
            ' The organisation's IdOrganisme and the year in its Notation2Chiffres form are the
            ' only filters sent to the procedure.
            Dim dt As DataTable = dataWorker.GetDataTable(handler, CommandType.StoredProcedure, _
                                                          "dbo.sp_getcol_FAC_BORDEREAU_ATM", _
                                                          New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                                                          New Microsoft.Data.SqlClient.SqlParameter("@AnneeCompta", anneeCompta.Notation2Chiffres) _
                                                          )
            ' When no table comes back the method returns Nothing rather than an empty collection,
            ' so callers must test the result before using it.
            If (dt Is Nothing) Then
                Coll = Nothing
            Else
                Coll.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(Coll, dataWorker, handler)
            Return Coll
        End Function

#End Region ' Load

    End Class ' BordereauAtmCollection

End Namespace
