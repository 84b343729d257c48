' Holds billing requests loaded together by a stored procedure keyed on an organisation and a
' year. It can also make each request load its invoices and statistics while the collection is
' being filled. Two private flags carry that choice from the five-argument Fill into
' CheckElementLoading, and both are cleared once the base fill returns. The shared Load overloads
' check their arguments, run the query through a new data worker whose processing events go to an
' optional handler, and fill a new collection from the returned table. After the base collection
' data, the flags are also written to and read from the fast serializer.
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets
Imports GallaTor.Objets.References
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.FastSerializer
Imports System.Runtime.Serialization
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets

Namespace Objets
    ''' <summary>
    ''' Represents a collection of <see cref="DemandeFacturation"/>.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class DemandeFacturationCollection
        Inherits BaseUpdatableDataEntityCollection(Of DemandeFacturation)

        ''' <summary>
        ''' True only while the five-argument Fill runs its base fill. While it is set,
        ''' CheckElementLoading asks each element it checks to load its statistics.
        ''' </summary>
        Private _ForceLoadStatistiques As Boolean
        ''' <summary>
        ''' Has the same lifetime as the statistics flag, but makes CheckElementLoading call
        ''' LoadFactures on each element it checks.
        ''' </summary>
        Private _ForceLoadFactures As Boolean

        ''' <summary>
        ''' Private, so instances can only come from NewInstance or Load.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds a new worker on every read instead of returning a stored one.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
            Get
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

        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
            If (writer Is Nothing) Then
                Throw New ArgumentNullException("writer")
            End If

            MyBase.InternalSerializeOwnedData(writer, context)

            ' The flags follow the base data. InternalDeserializeOwnedData must read them back in
            ' this same order, statistics first, then invoices.
            writer.Write(_ForceLoadStatistiques)
            writer.Write(_ForceLoadFactures)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
            If (reader Is Nothing) Then
                Throw New ArgumentNullException("reader")
            End If

            MyBase.InternalDeserializeOwnedData(reader, context)

            ' Uses "With" to cut down on line noise
            With reader
                _ForceLoadStatistiques = .ReadBoolean()
                _ForceLoadFactures = .ReadBoolean()
            End With
        End Sub

#End Region

        Public Overrides Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal bAutoValidateOnElementLoading As Boolean, ByVal dTable As System.Data.DataTable)
            ' Cleared before the base fill, so a plain three-argument fill never forces extra
            ' loading, whatever the flags held before, for example after deserialization.
            _ForceLoadFactures = False
            _ForceLoadStatistiques = False

            MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
        End Sub

        Public Overloads Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal bAutoValidateOnElementLoading As Boolean, ByVal dTable As System.Data.DataTable, ByVal bForceLoadFactures As Boolean, ByVal bForceLoadStatistiques As Boolean)
            ' The flags are set only for the base fill below and reset right after. Example:
            ' Fill(True, False, t, True, False) loads invoices, but not statistics, for each
            ' element checked during that fill.
            _ForceLoadFactures = bForceLoadFactures
            _ForceLoadStatistiques = bForceLoadStatistiques

            MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)

            _ForceLoadFactures = False
            _ForceLoadStatistiques = False
        End Sub

        Protected Overrides Function CheckElementLoading(ByVal element As DemandeFacturation) As Boolean
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            ' Extra loading runs before the base check. The value from MyBase.CheckElementLoading
            ' is then returned unchanged, so the flags never change whether an element is
            ' accepted.
            If _ForceLoadFactures Then
                element.LoadFactures()
            End If
            If _ForceLoadStatistiques Then
                ' Statistics are loaded with False, the same argument that LoadStatitiques uses
                ' below.
                element.LoadStatitiques(False)
            End If

            Return MyBase.CheckElementLoading(element)
        End Function

        ''' <summary>
        ''' Loads invoices for every element already in the collection, one call per element. Useful
        ''' after a fill that did not force loading.
        ''' </summary>
        Public Sub LoadFactures()
            For Each dmdFac As DemandeFacturation In Me.Items
                dmdFac.LoadFactures()
            Next
        End Sub

        ''' <summary>
        ''' Loads statistics for every element already in the collection, passing False to each, as
        ''' the forced load does during Fill.
        ''' </summary>
        Public Sub LoadStatitiques()
            For Each dmdFac As DemandeFacturation In Me.Items
                dmdFac.LoadStatitiques(False)
            Next
        End Sub

#Region " Public Shared "

        Public Shared Overloads Function NewInstance() As DemandeFacturationCollection
            Return New DemandeFacturationCollection()
        End Function

        Public Overloads Shared Function NewInstance(ByVal queryResult As IEnumerable(Of DemandeFacturation)) As DemandeFacturationCollection
            ' Starts from an empty instance and lets the base collection initialise it from the
            ' given sequence.
            Dim collection As DemandeFacturationCollection = NewInstance()
            collection.InitializeCollection(queryResult)

            Return collection
        End Function

        ''' <summary>
        ''' Loads Collection of <see cref="DemandeFacturation"/> for one <see cref="Annee"/> and an <see cref="Organisme"/> by calling the SP sp_getcol_FAC_DEMANDE_FACTURATION.
        ''' </summary>
        ''' <param name="an">Year of Invoice.</param>
        ''' <param name="orga">Organisme.</param>
        ''' <returns>A new instance of <see cref="DemandeFacturationCollection"/>.</returns>
        Public Overloads Shared Function Load(ByVal an As Annee, ByVal orga As Organisme, ByVal bForceLoadFactures As Boolean, ByVal bForceLoadStatistiques As Boolean) As DemandeFacturationCollection
            ' Same as the next overload, but with no processing handler.
            Return LoadAnOrga(an, orga, bForceLoadFactures, bForceLoadStatistiques, Nothing)
        End Function

        Public Overloads Shared Function Load(ByVal an As Annee, ByVal orga As Organisme, ByVal bForceLoadFactures As Boolean, ByVal bForceLoadStatistiques As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DemandeFacturationCollection
            Return LoadAnOrga(an, orga, bForceLoadFactures, bForceLoadStatistiques, handler)
        End Function

        Private Shared Function LoadAnOrga(ByVal an As Annee, ByVal orga As Organisme, ByVal bForceLoadFactures As Boolean, ByVal bForceLoadStatistiques As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As DemandeFacturationCollection
            ' Both the year and the organisation are needed to build the procedure parameters, so
            ' a missing one fails here before any database work.
            If (an Is Nothing) Then
                Throw New ArgumentNullException("an")
            End If
            If (orga Is Nothing) Then
                Throw New ArgumentNullException("orga")
            End If

            Dim worker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim col As DemandeFacturationCollection = NewInstance()

            ' Events are connected before the query so the handler can follow the worker's
            ' processing. They are disconnected once the fill is done.
            ConnectDataProcessingEvents(col, worker, handler)

            ' The organisation key and the year's two-digit notation are the only filters sent to
            ' the procedure.
            Dim dTable As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_DEMANDE_FACTURATION", _
                    New SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                    New SqlParameter("@Annee", an.Notation2Chiffres))

            ' A Nothing table makes the method return Nothing rather than an empty collection, so
            ' callers must test for it.
            If (dTable Is Nothing) Then
                col = Nothing
            Else
                ' Clears the new collection first, does not auto-validate elements, and passes
                ' both force flags through to the element checks.
                col.Fill(True, False, dTable, bForceLoadFactures, bForceLoadStatistiques)
            End If

            DisconnectDataProcessingEvents(col, worker, handler)

            Return col
        End Function

#End Region

    End Class
End Namespace
