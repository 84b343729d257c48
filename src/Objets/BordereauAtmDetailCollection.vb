' Loads and holds the BordereauAtmDetail entries of one BordereauAtm. The constructor is private,
' so instances come only from NewInstance or Load. Both Load overloads reject a null statement and
' pass its key, with or without a progress handler, to LoadBordereauVersion, which runs the
' collection procedure and fills a new collection from its table. Updates use the worker returned
' by UpdateDataWorker, which is created anew on each read.
Imports System.Diagnostics.CodeAnalysis
Imports System.Security

Imports Lordaren.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core


Namespace Objets

    <Serializable> _
    Public NotInheritable Class BordereauAtmDetailCollection
        Inherits BaseUpdatableDataEntityCollection(Of BordereauAtmDetail)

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

        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

#End Region ' DataEntityCollection

#Region " New "

        Public Shared Overloads Function NewInstance() As BordereauAtmDetailCollection
            Return New BordereauAtmDetailCollection()
        End Function

        ''' <summary>
        ''' Starts from an empty collection and hands the sequence to InitializeCollection, so
        ''' callers get this collection type whatever the source.
        ''' </summary>
        Public Overloads Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BordereauAtmDetail)) As BordereauAtmDetailCollection
            Dim NewColl As BordereauAtmDetailCollection = NewInstance()
            NewColl.InitializeCollection(queryResult)
            Return NewColl
        End Function

#End Region ' New

#Region " Load "

        Public Overloads Shared Function Load(ByVal bordAtm As BordereauAtm) As BordereauAtmDetailCollection
            ArgumentNullException.ThrowIfNull(bordAtm, NameOf(bordAtm))
            Return LoadBordereauVersion(bordAtm.IdBordereauAtm, Nothing)
        End Function

        ''' <summary>
        ''' Same as the overload above, but the handler is passed through to report progress during
        ''' the read.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal bordAtm As BordereauAtm, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauAtmDetailCollection
            ArgumentNullException.ThrowIfNull(bordAtm, NameOf(bordAtm))
            Return LoadBordereauVersion(bordAtm.IdBordereauAtm, handler)
        End Function

        ''' <summary>
        ''' Only the statement key filters the query. The handler is connected before GetDataTable
        ''' and disconnected after the fill.
        ''' </summary>
        Private Shared Overloads Function LoadBordereauVersion( _
            ByVal cdBordereauAtm As Integer, _
            ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs) _
            ) As BordereauAtmDetailCollection
            Dim dataWorker As Core.Data.NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim Coll As BordereauAtmDetailCollection = NewInstance()

            ConnectDataProcessingEvents(Coll, dataWorker, handler)
            Dim dt As DataTable = dataWorker.GetDataTable(handler, CommandType.StoredProcedure, _
                                                          "dbo.sp_getcol_FAC_BORDEREAU_ATM_DETAIL", _
                                                          New Microsoft.Data.SqlClient.SqlParameter("@CdBordereauATM", cdBordereauAtm) _
                                                          )
            ' A missing table yields Nothing rather than an empty collection;
            ' BordereauAtmDetailDictionary.Load passes that result straight to its constructor.
            If (dt Is Nothing) Then
                Coll = Nothing
            Else
                Coll.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(Coll, dataWorker, handler)
            Return Coll
        End Function

#End Region ' Load

    End Class ' BordereauAtmDetailCollection

End Namespace
