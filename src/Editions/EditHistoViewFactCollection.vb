Option Explicit On
Option Infer Off
Option Strict On

Imports System.Data
Imports System.Runtime.Serialization
Imports System.Security
Imports Microsoft.Data.SqlClient
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.Data.SqlServer
Imports Lordaren.Core.Data


Namespace Editions
''' <summary>
''' Derived strongly-typed collection of <see cref="EditHistoViewFact"/> that represents objects persisted to the SQL Server database.
''' </summary>
<Serializable()> _
Public NotInheritable Class EditHistoViewFactCollection
    Inherits BaseUpdatableDataEntityCollection(Of EditHistoViewFact)


#Region " Constructors "

    ''' <summary>
    ''' The constructor is private, so every collection comes from one of the NewInstance factories.
    ''' </summary>
    Private Sub New()
    End Sub

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
        Get
            ' A new data worker is returned on each read, so callers get no shared worker state
            ' between updates.
            Return Data.NewInterServicesDataWorker.NewInstance()
        End Get
    End Property

#End Region


#Region " Serialization "

    ''' <summary>
    ''' Private constructor to be used during binary deserialization.
    ''' </summary>
    ''' <param name="info">The serialization info.</param>
    ''' <param name="context">The serialization context.</param>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub


    ''' <summary>
    ''' Provides binary serialization of object data.
    ''' </summary>
    ''' <exception cref="ArgumentNullException"><paramref name="info"/> is <see langword="null"/>.</exception>
    <SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region


#Region " Factory Methods "
    ''' <summary>
    ''' Creates a new instance of the <see cref="EditHistoViewFactCollection"/> collection.
    ''' </summary>
    ''' <returns>The new collection instance.</returns>
    Public Shared Function NewInstance() As EditHistoViewFactCollection
        Return New EditHistoViewFactCollection
    End Function

    ''' <summary>
    ''' Creates a new instance of the <see cref="EditHistoViewFactCollection"/> collection, and initializes it with
    ''' a list of <see cref="EditHistoViewFact"/>.
    ''' </summary>
    ''' <param name="queryResult">A LINQ query result used to initialize the collection.</param>
    ''' <returns>The new collection instance.</returns>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoViewFact)) As EditHistoViewFactCollection
        Dim objColl As EditHistoViewFactCollection = NewInstance()

        objColl.InitializeCollection(queryResult)
        Return objColl
    End Function

    ''' <summary>
    ''' Creates a new instance of the <see cref="EditHistoViewFactCollection"/> collection, and initializes it with
    ''' a list of <see cref="EditHistoFact"/>.
    ''' </summary>
    ''' <param name="queryResult">A LINQ query result used to initialize the collection.</param>
    ''' <returns>The new collection instance.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="queryResult"/> is <see langword="null"/>.</exception>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoFact)) As EditHistoViewFactCollection
        Dim objColl As EditHistoViewFactCollection = NewInstance()

        ' This check runs before the loop, so a Nothing argument fails here and not partway
        ' through adding rows.
        If (queryResult Is Nothing) Then Throw New ArgumentNullException("queryResult")

        ' Each history gives one row per follow-up step, keyed by the step's own Rang. A history
        ' with no steps adds no rows.
        For Each editHisto As EditHistoFact In queryResult
            For Each suivi As EditHistoSuiviFact In editHisto.Suivis
                objColl.Add(New EditHistoViewFact(editHisto, suivi.Rang))
            Next suivi
        Next editHisto

        Return objColl
    End Function

    ''' <summary>
    ''' Creates a new instance of the <see cref="EditHistoViewFactCollection"/> collection, and initializes it with
    ''' the historic items created for another <see cref="EditHistoFact"/>.
    ''' </summary>
    ''' <returns>The new collection instance.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="editHisto"/> is <see langword="null"/>.</exception>
    Public Shared Function NewInstance(ByVal editHisto As EditHistoFact) As EditHistoViewFactCollection
        Dim objColl As EditHistoViewFactCollection = NewInstance()

        If (editHisto Is Nothing) Then Throw New ArgumentNullException("editHisto")

        ' Here the rank is the position in Suivis, from 0 to Count - 1. CType to Byte throws
        ' OverflowException if there are more than 256 steps.
        For lLoop As Integer = 0 To (editHisto.Suivis.Count - 1)
            objColl.Add(New EditHistoViewFact(editHisto, CType(lLoop, Byte)))
        Next lLoop
        Return objColl

    End Function
#End Region


#Region " Load Data Methods "
    ''' <summary>
    ''' Loads the editors history for a linked object.
    ''' </summary>
    ''' <param name="extLink">The linked object.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="extLink"/> is <see langword="null"/>.</exception>
    Public Shared Function Load(ByVal extLink As EditLinkedObjectFact) As EditHistoViewFactCollection
        If (extLink Is Nothing) Then Throw New ArgumentNullException("extLink")

        Return Load_ExtLink(extLink, Nothing)
    End Function

    ''' <summary>
    ''' Loads the editors history for a linked object.
    ''' </summary>
    ''' <param name="extLink">The linked object.</param>
    ''' <param name="handler">The Data Processing events handler that will watch current data processing.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="extLink"/> is <see langword="null"/>.</exception>
    Public Shared Function Load(ByVal extLink As EditLinkedObjectFact, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection
        If (extLink Is Nothing) Then Throw New ArgumentNullException("extLink")

        Return Load_ExtLink(extLink, handler)
    End Function

    ''' <summary>
    ''' Loads the editors history for a <see cref="Lordaren.InterServices.Objets.Tiers">customer</see>.
    ''' </summary>
    ''' <param name="ti">The customer.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="ti"/> is <see langword="null"/>.</exception>
    Public Shared Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers) As EditHistoViewFactCollection
        If (ti Is Nothing) Then Throw New ArgumentNullException("ti")

        Return Load_Tiers(ti, Nothing)
    End Function

    ''' <summary>
    ''' Loads the editors history for a <see cref="Lordaren.InterServices.Objets.Tiers">customer</see>.
    ''' </summary>
    ''' <param name="ti">The customer.</param>
    ''' <param name="handler">The Data Processing events handler that will watch current data processing.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="ti"/> is <see langword="null"/>.</exception>
    Public Shared Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection
        If (ti Is Nothing) Then Throw New ArgumentNullException("ti")

        Return Load_Tiers(ti, handler)
    End Function

    ''' <summary>
    ''' Loads the editors history for a <see cref="Lordaren.InterServices.Objets.Tiers">customer</see>
    ''' and a <see cref="Lordaren.InterServices.Objets.Organisme">research organization</see>.
    ''' </summary>
    ''' <param name="ti">The customer.</param>
    ''' <param name="orga">The research organization.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="ti"/> or <paramref name="orga"/> is <see langword="null"/>.</exception>
    Public Shared Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal orga As Lordaren.InterServices.Objets.Organisme) As EditHistoViewFactCollection
        If (ti Is Nothing) Then Throw New ArgumentNullException("ti")
        If (orga Is Nothing) Then Throw New ArgumentNullException("orga")

        Return Load_Tiers(ti, orga, Nothing)
    End Function

    ''' <summary>
    ''' Loads the editors history for a <see cref="Lordaren.InterServices.Objets.Tiers">customer</see>
    ''' and a <see cref="Lordaren.InterServices.Objets.Organisme">research organization</see>.
    ''' </summary>
    ''' <param name="ti">The customer.</param>
    ''' <param name="orga">The research organization.</param>
    ''' <param name="handler">The Data Processing events handler that will watch current data processing.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="ti"/> or <paramref name="orga"/> is <see langword="null"/>.</exception>
    Public Shared Function Load(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal orga As Lordaren.InterServices.Objets.Organisme, _
       ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
    As EditHistoViewFactCollection
        If (ti Is Nothing) Then Throw New ArgumentNullException("ti")
        If (orga Is Nothing) Then Throw New ArgumentNullException("orga")

        Return Load_Tiers(ti, orga, handler)
    End Function

    ''' <summary>
    ''' Loads the editors tracking detail of invoices awaiting reply.
    ''' This load does not follow the tracking status.
    ''' </summary>
    ''' <param name="dtLimite">The invoicing date limit.</param>
    ''' <param name="idEdition">The actual edition ID.</param>
    ''' <param name="an">The actual year.</param>
    ''' <param name="dept">The actual department.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="an"/> is <see langword="null"/>.</exception>
    Public Shared Function LoadAttenteReponse(ByVal dtLimite As Date, ByVal idEdition As Integer, _
        ByVal an As Annee, ByVal dept As Departement) As EditHistoViewFactCollection

        If (an Is Nothing) Then Throw New ArgumentNullException("an")

        Return Load_AttenteReponse(dtLimite, idEdition, an, dept, Nothing)
    End Function

    ''' <summary>
    ''' Loads the editors tracking detail of invoices awaiting reply.
    ''' This load does not follow the tracking status.
    ''' </summary>
    ''' <param name="dtLimite">The invoicing date limit.</param>
    ''' <param name="idEdition">The actual edition ID.</param>
    ''' <param name="an">The actual year.</param>
    ''' <param name="dept">The actual department.</param>
    ''' <param name="handler">The Data Processing events handler that will watch current data processing.</param>
    ''' <returns>The requested collection.</returns>
    ''' <exception cref="ArgumentNullException"><paramref name="an"/> is <see langword="null"/>.</exception>
    Public Shared Function LoadAttenteReponse(ByVal dtLimite As Date, ByVal idEdition As Integer, _
        ByVal an As Annee, ByVal dept As Departement, _
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection

        If (an Is Nothing) Then Throw New ArgumentNullException("an")

        Return Load_AttenteReponse(dtLimite, idEdition, an, dept, handler)
    End Function


    Private Shared Function Load_ExtLink(ByVal extLink As EditLinkedObjectFact, _
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection

        ' An Id of zero or less returns Nothing, not an empty collection, and no query is run.
        ' Callers must handle both Nothing and an empty result.
        If (extLink.Id <= 0) Then Return Nothing

        Dim DW As NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
        Dim objColl As EditHistoViewFactCollection = NewInstance()

        ' Events are connected before the query so the handler sees the whole load. They are
        ' disconnected afterwards.
        ConnectDataProcessingEvents(objColl, DW, handler)

        Dim dt As DataTable = DW.GetDataTable(handler, CommandType.StoredProcedure, _
            "dbo.sp_getcol_V_FAC_EDI_HISTO_ExtLink", _
            New SqlParameter("@ExtLinkID", extLink.Id), New SqlParameter("@ExtLinkType", extLink.TypeObjet))
        ' A Nothing table also gives back Nothing rather than an empty collection.
        If (dt Is Nothing) Then
            objColl = Nothing
        Else
            objColl.Fill(True, False, dt)
        End If

        DisconnectDataProcessingEvents(objColl, DW, handler)

        Return objColl

    End Function

    Private Shared Function Load_Tiers(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection

        If (ti Is Nothing) Then Throw New ArgumentNullException("ti")

        ' The identity Select only turns the loaded collection into a sequence. Histories without
        ' a Modele are dropped, and the rest are spread into one row per step. For example,
        ' histories with 2 and 3 steps give 5 rows. Rows are ordered by DateHeureEdition, newest
        ' first, and copied into a fresh collection.
        Dim colEdits As IEnumerable(Of EditHistoFact) = EditHistoFactCollection.Load(ti, handler).Select(Of EditHistoFact)(Function(ed As EditHistoFact) ed)
        Return NewInstance(NewInstance(colEdits.Where(Function(ed As EditHistoFact) ed.Modele IsNot Nothing) _
            ).Select(Of EditHistoViewFact)(Function(v As EditHistoViewFact) v).OrderByDescending(Of DateTime)(Function(v As EditHistoViewFact) v.DateHeureEdition))

    End Function

    Private Shared Function Load_Tiers(ByVal ti As Lordaren.InterServices.Objets.Tiers, ByVal orga As Lordaren.InterServices.Objets.Organisme, _
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection

        ' Same pipeline as the customer-only overload. Only the public Load overloads reject a
        ' Nothing ti or orga, so there is no check here.
        Dim colEdits As IEnumerable(Of EditHistoFact) = EditHistoFactCollection.Load(ti, orga, handler).Select(Of EditHistoFact)(Function(ed As EditHistoFact) ed)
        Return NewInstance(NewInstance(colEdits.Where(Function(ed As EditHistoFact) ed.Modele IsNot Nothing) _
            ).Select(Of EditHistoViewFact)(Function(v As EditHistoViewFact) v).OrderByDescending(Of DateTime)(Function(v As EditHistoViewFact) v.DateHeureEdition))

    End Function


    Private Shared Function Load_AttenteReponse(ByVal dtLimite As Date, ByVal idEdition As Integer, _
        ByVal an As Annee, ByVal dept As Departement, _
        ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoViewFactCollection

        Dim DW As NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance()
        Dim objColl As EditHistoViewFactCollection = NewInstance()
        Dim index As Integer

        ConnectDataProcessingEvents(objColl, DW, handler)

        ' DtLimite, IdEdition
        Dim paramDtLimite As New SqlParameter("DtLimite", SqlDbType.DateTime)
        Dim paramIdEdit As New SqlParameter("idEdit", SqlDbType.Int)
        ' The year goes in as exactly two characters taken from Notation2Chiffres.
        Dim paramCdAnnee As New SqlParameter("CdAnnee", SqlDbType.Char, 2)

        paramDtLimite.Value = dtLimite
        paramIdEdit.Value = idEdition
        paramCdAnnee.Value = an.Notation2Chiffres

        Dim dTable As DataTable = DW.GetDataTable(handler, CommandType.StoredProcedure, _
            "dbo.sp_cherche_edit_fact_non_reponse", _
            paramDtLimite, _
            paramIdEdit, _
            paramCdAnnee)

        If (dTable IsNot Nothing) Then
            index = 0
            ' One key is shared by every row filled during this load, so those rows belong to a
            ' single group.
            Dim keyGroup As Guid = Guid.NewGuid()

            For Each Row As DataRow In dTable.Rows
                ' Each result row triggers its own history load, so a result of N rows makes N
                ' more loads. A row whose history is not found is skipped without error.
                Dim histoFact As EditHistoFact = EditHistoFact.Load(CInt(Row("IdEditHisto")))
                If (histoFact IsNot Nothing) Then
                    ' Rang from the result is converted to Byte. A value outside 0 to 255 throws.
                    Dim histoViewFact As New EditHistoViewFact(histoFact, CType(Row("Rang"), Byte))
                    ' For dept 67 or 68, a row is kept only when the customer identifier starts
                    ' with the same two digits, compared ordinally. Any other dept value keeps
                    ' every row.
                    If (dept = Departement.BAS_RHIN) Then
                        If (histoViewFact.IdentifiantTiers.StartsWith("67", StringComparison.Ordinal)) Then _
                        objColl.Fill(False, histoViewFact, index, dTable.Rows.Count, keyGroup)
                    ElseIf (dept = Departement.HAUT_RHIN) Then
                        If (histoViewFact.IdentifiantTiers.StartsWith("68", StringComparison.Ordinal)) Then _
                        objColl.Fill(False, histoViewFact, index, dTable.Rows.Count, keyGroup)
                    Else
                        objColl.Fill(False, histoViewFact, index, dTable.Rows.Count, keyGroup)
                    End If
                End If
                ' The index moves on for every result row, including skipped ones, and the total
                ' passed to Fill is always the full row count. For example, with 10 rows of which
                ' 4 are kept, Fill may see indexes 0, 3, 5 and 9 out of 10.
                index += 1
            Next Row
        End If

        ' The collection is returned even when the query gave no table, so this load returns an
        ' empty collection where the other loads return Nothing.
        DisconnectDataProcessingEvents(objColl, DW, handler)

        Return objColl
    End Function

#End Region


End Class
End Namespace
