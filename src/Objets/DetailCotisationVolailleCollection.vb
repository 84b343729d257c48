' Holds the poultry lines of one complementary contribution, loaded by contribution code through a
' stored procedure. It also carries a decimal QuantiteCaisseCoupDur that sits beside the entries
' and is not filled by the load. Load overloads share one private routine: it creates a worker and
' an empty collection, wires processing events to an optional handler, fills the collection from
' the returned table, then unwires the events.
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.FastSerializer
Imports System.Runtime.Serialization
Imports Lordaren.Core.Data
Imports Lordaren.Data

Namespace Objets
    ''' <summary>
    ''' Represents a collection of <see cref="DetailCotisationVolaille"/>.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DetailCotisationVolailleCollection
        Inherits BaseUpdatableDataEntityCollection(Of DetailCotisationVolaille)

        ''' <summary>
        ''' Held by the collection itself rather than by any line. Only the property setter changes
        ''' it.
        ''' </summary>
        Private _QuantiteCaisseCoupDur As Decimal

        ''' <summary>
        ''' Private, so instances come only from NewInstance or Load.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
            Get
                ' Returns a new worker on every read.
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

#Region "Serialization"

        ''' <summary>
        ''' Special constructor for deserialization.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <see cref="BaseTransactionalEntity.GetObjectData"/>
        <System.Security.SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#Region "Non-entity member data"

        Public Property QuantiteCaisseCoupDur() As Decimal
            Get
                Return _QuantiteCaisseCoupDur
            End Get
            Set(ByVal value As Decimal)
                ' Plain assignment with no change events or checks. Any decimal is accepted.
                _QuantiteCaisseCoupDur = value
            End Set
        End Property

#End Region

#End Region

#Region " Public Shared "

        Public Shared Overloads Function NewInstance() As DetailCotisationVolailleCollection
            Return New DetailCotisationVolailleCollection()
        End Function

        Public Overloads Shared Function NewInstance(ByVal queryResult As IEnumerable(Of DetailCotisationVolaille)) As DetailCotisationVolailleCollection
            Dim collection As DetailCotisationVolailleCollection = NewInstance()
            ' Starts from an empty instance and lets the base collection initialise it from the
            ' given sequence.
            collection.InitializeCollection(queryResult)

            Return collection
        End Function

        Public Overloads Shared Function Load(ByVal cdCotisation As Integer) As DetailCotisationVolailleCollection
            ' Same as the next overload, but with no processing handler.
            Return LoadCotisation(cdCotisation, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal cdCotisation As Integer, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DetailCotisationVolailleCollection
            Return LoadCotisation(cdCotisation, handler)
        End Function

        Private Shared Function LoadCotisation(ByVal cdCotisation As Integer, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DetailCotisationVolailleCollection
            Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim col As DetailCotisationVolailleCollection = NewInstance()

            ' Connected before the query so the handler can follow the worker's processing.
            ConnectDataProcessingEvents(col, worker, handler)

            Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_COMPL_COTISATION_VOLAILLES", _
                    New SqlParameter("@CdComplCotisation", cdCotisation))
            ' A Nothing table makes the method return Nothing rather than an empty collection.
            If (dTable Is Nothing) Then
                col = Nothing
            Else
                ' Clears the new collection first and fills it without auto-validating elements.
                col.Fill(True, False, dTable)
            End If

            DisconnectDataProcessingEvents(col, worker, handler)

            Return col
        End Function

#End Region

    End Class
End Namespace
