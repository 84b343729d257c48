' Holds a serializable set of EditHistoFact objects that can only be obtained through the static
' factories below. Each public Load overload checks its required arguments and hands off to a
' private loader. Most loaders follow the same sequence: they get a fresh DB worker and an empty
' collection, connect the optional handler, run one stored procedure into a DataTable, fill the
' collection from that table, and then disconnect. A null table makes the loader return Nothing.
' The two "à relancer" paths compute a cut-off date from the current clock; one builds its result
' from views, and the other lets the stored procedure apply the record limit.
Namespace Editions
    <Serializable()>
    Public NotInheritable Class EditHistoFactCollection
        Inherits GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of EditHistoFact)

#Region " Méthodes New "

        ''' <summary>
        ''' Private, so instances come only from the NewInstance and Load factories below; together
        ''' with NotInheritable, no other class can call it.
        ''' </summary>
        Private Sub New()
            ' A class with only 'Friend' constructors cannot be inherited
            ' If it's possible to inherit the class, then there is at least 1 'Public' Or 'Protected' constructor
            ' NOP
        End Sub

#End Region

#Region " Implémentation de GallaTor.Objets.Core.BaseUpdatableDataEntityCollection(Of EditHistoFact) "

        ''' <summary>
        ''' Each access returns a new worker from the same factory the loaders below use; nothing is
        ''' kept in a field of this class.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Data.NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Deserialization constructor; all restoring is left to the base class, just as
        ''' GetObjectData only forwards to the base.
        ''' </summary>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            ' NOP
        End Sub

        ''' <summary>
        ''' Writes nothing of its own, so a field added to this class would not survive
        ''' serialization unless it is written here and read back in the constructor above.
        ''' </summary>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Méthodes de Fabrique "

        ''' <summary>
        ''' Returns an empty collection; every factory and loader in this class starts from this one
        ''' and fills it afterwards.
        ''' </summary>
        Public Shared Overloads Function NewInstance() As EditHistoFactCollection
            Return New EditHistoFactCollection
        End Function

        ''' <summary>
        ''' Creates an empty collection first and then gives the sequence to the base
        ''' InitializeCollection, which decides what a null sequence does.
        ''' </summary>
        Public Shared Overloads Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoFact)) As EditHistoFactCollection
            Dim newEditCollection As EditHistoFactCollection = EditHistoFactCollection.NewInstance()
            newEditCollection.InitializeCollection(queryResult)
            Return newEditCollection
        End Function

#Region " Load ExtLink "

        ''' <summary>
        ''' Both public overloads reject a null link before delegating, so the private loader reads
        ''' extLink.Id without a check; this overload passes Nothing as the handler.
        ''' </summary>
        Public Shared Overloads Function Load(ByVal extLink As EditLinkedObjectFact) As EditHistoFactCollection
            If (extLink Is Nothing) Then
                Throw New ArgumentNullException(NameOf(extLink))
            End If
            Return Load_ExtLink(extLink, Nothing)
        End Function

        Public Shared Overloads Function Load(ByVal extLink As EditLinkedObjectFact, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            If (extLink Is Nothing) Then
                Throw New ArgumentNullException(NameOf(extLink))
            End If
            Return Load_ExtLink(extLink, handler)
        End Function

        ''' <summary>
        ''' An Id of zero or less returns Nothing without running any query; otherwise the link's Id
        ''' and TypeObjet select the rows.
        ''' </summary>
        Private Shared Function Load_ExtLink(ByVal extLink As EditLinkedObjectFact, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            If (extLink.Id <= 0) Then
                Return Nothing
            End If
            Dim wrk As GallaTor.Data.DBWorker = Data.NewInterServicesDataWorker.NewInstance
            Dim ret As EditHistoFactCollection = EditHistoFactCollection.NewInstance
            ' Connect and the Disconnect call after the fill receive the same collection, worker
            ' and handler; keep them paired if steps are added between them.
            ConnectDataProcessingEvents(ret, wrk, handler)
            ' The handler is also given to GetDataTable directly, not only through the event
            ' connection above.
            Dim dt As DataTable = wrk.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_EDI_HISTO_ExtLink",
                                                   New Microsoft.Data.SqlClient.SqlParameter("@ExtLinkID", extLink.Id),
                                                   New Microsoft.Data.SqlClient.SqlParameter("@ExtLinkType", extLink.TypeObjet))
            ' A null table replaces the collection with Nothing, so callers must check for Nothing
            ' and not only read the collection.
            If (dt Is Nothing) Then
                ret = Nothing
            Else
                ' Named arguments switch off primary-key constraint checking and keep duplicate
                ' rows; every loader in this class uses these same settings.
                ret.Fill(ignorePrimaryKeyConstraint:=True, ignoreDuplicateRows:=False, data:=dt)
            End If
            DisconnectDataProcessingEvents(ret, wrk, handler)
            Return ret
        End Function

        ''' <summary>
        ''' Unlike the link loader, this path makes no Id check: any non-null Tiers is queried by
        ''' its NumeroTiers type and number.
        ''' </summary>
        Public Shared Overloads Function Load(ByVal ti As InterServices.Objets.Tiers) As EditHistoFactCollection
            If (ti Is Nothing) Then
                Throw New ArgumentNullException(NameOf(ti))
            End If

            Return Load_Tiers(ti, Nothing)
        End Function

        Public Shared Overloads Function Load(ByVal ti As InterServices.Objets.Tiers, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            If (ti Is Nothing) Then
                Throw New ArgumentNullException(NameOf(ti))
            End If

            Return Load_Tiers(ti, handler)
        End Function

        ''' <summary>
        ''' Same sequence as Load_ExtLink: fresh worker, empty collection, connect, stored procedure
        ''' into a DataTable, fill or Nothing, disconnect. ti.NumeroTiers is read without a check,
        ''' so it must be set.
        ''' </summary>
        Private Shared Function Load_Tiers(ByVal ti As InterServices.Objets.Tiers, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            Dim wrk As GallaTor.Data.DBWorker = Data.NewInterServicesDataWorker.NewInstance
            Dim ret As EditHistoFactCollection = EditHistoFactCollection.NewInstance
            ConnectDataProcessingEvents(ret, wrk, handler)
            Dim dt As DataTable = wrk.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_EDI_HISTO_Tiers",
                                                   New Microsoft.Data.SqlClient.SqlParameter("@TypeTiers", ti.NumeroTiers.TypeTiers),
                                                   New Microsoft.Data.SqlClient.SqlParameter("@NumeroTiers", ti.NumeroTiers.Numero))
            If (dt Is Nothing) Then
                ret = Nothing
            Else
                ret.Fill(ignorePrimaryKeyConstraint:=True, ignoreDuplicateRows:=False, data:=dt)
            End If
            DisconnectDataProcessingEvents(ret, wrk, handler)
            Return ret
        End Function

        ''' <summary>
        ''' Both arguments are required, and each null check names its own parameter in the
        ''' exception.
        ''' </summary>
        Public Shared Overloads Function Load(ByVal ti As InterServices.Objets.Tiers,
                                              ByVal orga As InterServices.Objets.Organisme) As EditHistoFactCollection
            If (ti Is Nothing) Then
                Throw New ArgumentNullException(NameOf(ti))
            End If
            If (orga Is Nothing) Then
                Throw New ArgumentNullException(NameOf(orga))
            End If
            Return Load_Tiers(ti, orga, Nothing)
        End Function

        Public Shared Overloads Function Load(ByVal ti As InterServices.Objets.Tiers,
                                              ByVal orga As InterServices.Objets.Organisme,
                                              ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            If (ti Is Nothing) Then
                Throw New ArgumentNullException(NameOf(ti))
            End If
            If (orga Is Nothing) Then
                Throw New ArgumentNullException(NameOf(orga))
            End If
            Return Load_Tiers(ti, orga, handler)
        End Function

        Private Shared Function Load_Tiers(ByVal ti As InterServices.Objets.Tiers,
                                           ByVal orga As InterServices.Objets.Organisme,
                                           ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            Dim wrk As GallaTor.Data.DBWorker = Data.NewInterServicesDataWorker.NewInstance
            Dim ret As EditHistoFactCollection = EditHistoFactCollection.NewInstance
            ConnectDataProcessingEvents(ret, wrk, handler)
            Dim dt As DataTable = wrk.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_FAC_EDI_HISTO_TiersOrganisme ",
                                                   New Microsoft.Data.SqlClient.SqlParameter("@TypeTiers", ti.NumeroTiers.TypeTiers),
                                                   New Microsoft.Data.SqlClient.SqlParameter("@NumeroTiers", ti.NumeroTiers.Numero),
                                                   New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme))
            If (dt Is Nothing) Then
                ret = Nothing
            Else
                ret.Fill(ignorePrimaryKeyConstraint:=True, ignoreDuplicateRows:=False, data:=dt)
            End If
            DisconnectDataProcessingEvents(ret, wrk, handler)
            Return ret
        End Function

#End Region

#End Region

#Region " Méthodes statiques de chargement des données "

        ''' <summary>
        ''' Only the year is null-checked; dept is passed unchecked down to the view loader, and how
        ''' Nothing is handled is decided there.
        ''' </summary>
        Public Shared Overloads Function LoadARelancer(ByVal nombreJours As Integer,
                                                        ByVal idEdition As Integer,
                                                        ByVal an As GallaTor.Objets.References.Annee,
                                                        ByVal maxRecords As Integer,
                                                        ByVal dept As GallaTor.Objets.References.Departement) As EditHistoFactCollection
            If (an Is Nothing) Then
                Throw New ArgumentNullException(NameOf(an))
            End If

            Return Load_ARelancer(nombreJours, idEdition, an, maxRecords, dept, Nothing)
        End Function

        Public Shared Overloads Function LoadARelancer(ByVal nombreJours As Integer,
                                                       ByVal idEdition As Integer,
                                                       ByVal an As GallaTor.Objets.References.Annee,
                                                       ByVal maxRecords As Integer,
                                                       ByVal dept As GallaTor.Objets.References.Departement,
                                                       ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            If (an Is Nothing) Then
                Throw New ArgumentNullException(NameOf(an))
            End If
            Return Load_ARelancer(nombreJours, idEdition, an, maxRecords, dept, handler)
        End Function

        Public Shared Overloads Function LoadFactureARelancer(ByVal nombreJours As Integer,
                                                               ByVal idEdition As Integer,
                                                               ByVal an As GallaTor.Objets.References.Annee,
                                                               ByVal bAdhHcp As Boolean,
                                                               ByVal bAdhCpl As Boolean,
                                                               ByVal bAdhCpv As Boolean,
                                                               ByVal bAdhCplv As Boolean,
                                                               ByVal maxRecords As Integer) As EditHistoFactCollection
            If (an Is Nothing) Then
                Throw New ArgumentNullException(NameOf(an))
            End If
            Return Load_FactureARelancer(nombreJours, idEdition, an, bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, maxRecords, Nothing)
        End Function

        Public Shared Overloads Function LoadFactureARelancer(ByVal nombreJours As Integer,
                                                               ByVal idEdition As Integer,
                                                               ByVal an As GallaTor.Objets.References.Annee,
                                                               ByVal bAdhHcp As Boolean,
                                                               ByVal bAdhCpl As Boolean,
                                                               ByVal bAdhCpv As Boolean,
                                                               ByVal bAdhCplv As Boolean,
                                                               ByVal maxRecords As Integer,
                                                               ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            If (an Is Nothing) Then
                Throw New ArgumentNullException(NameOf(an))
            End If
            Return Load_FactureARelancer(nombreJours, idEdition, an, bAdhHcp, bAdhCpl, bAdhCpv, bAdhCplv, maxRecords, handler)
        End Function


#Region " Load ARelancer "

        ''' <summary>
        ''' This loader runs no query of its own. It takes the views returned by
        ''' EditHistoViewFactCollection.LoadAttenteReponse and keeps the EditHistoFact behind each
        ''' one. The date passed is now minus nombreJours days, so a value of 15 gives the moment
        ''' fifteen days before the call.
        ''' </summary>
        Private Shared Function Load_ARelancer(ByVal nombreJours As Integer,
                                               ByVal idEdition As Integer,
                                               ByVal an As GallaTor.Objets.References.Annee,
                                               ByVal maxRecords As Integer,
                                               ByVal dept As GallaTor.Objets.References.Departement,
                                               ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            Dim ret As EditHistoFactCollection = EditHistoFactCollection.NewInstance()
            For Each view As EditHistoViewFact In EditHistoViewFactCollection.LoadAttenteReponse(Date.Now.AddDays(nombreJours * -1), _
                                                                                           idEdition, an, dept, handler)
                ' A maxRecords of 0 means no limit. A positive value caps the count: 3 keeps the
                ' first three views. A negative value matches neither branch, so nothing is added.
                ' The loop still walks every view after the cap is reached.
                If (maxRecords = 0 Or (ret.Count < maxRecords And maxRecords > 0)) Then
                    ret.Add(view.EditHisto)
                End If
            Next
            Return ret
        End Function

        Private Shared Function Load_FactureARelancer(ByVal nombreJours As Integer,
                                                      ByVal idEdition As Integer,
                                                      ByVal an As GallaTor.Objets.References.Annee,
                                                      ByVal bAdhHcp As Boolean,
                                                      ByVal bAdhCpl As Boolean,
                                                      ByVal bAdhCpv As Boolean,
                                                      ByVal bAdhCplv As Boolean,
                                                      ByVal maxRecords As Integer,
                                                      ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As EditHistoFactCollection
            Dim wrk As GallaTor.Data.DBWorker = Data.NewInterServicesDataWorker.NewInstance
            Dim ret As EditHistoFactCollection = EditHistoFactCollection.NewInstance()
            Dim spMAX_TIERS As New Microsoft.Data.SqlClient.SqlParameter("@MaxTiers", SqlDbType.Int)
            Dim spIDEDIT As New Microsoft.Data.SqlClient.SqlParameter("@idEdit", SqlDbType.Int)
            ' The year is sent in its two-digit notation, which matches the Char size of 2
            ' declared here.
            Dim spANNEE As New Microsoft.Data.SqlClient.SqlParameter("@CdAnnee", SqlDbType.Char, 2)
            Dim spADHCPL As New Microsoft.Data.SqlClient.SqlParameter("@AdhCPL", SqlDbType.Bit)
            Dim spADHCPV As New Microsoft.Data.SqlClient.SqlParameter("@AdhCPV", SqlDbType.Bit)
            Dim spADHHCP As New Microsoft.Data.SqlClient.SqlParameter("@AdhHCP", SqlDbType.Bit)
            Dim spADHCPLV As New Microsoft.Data.SqlClient.SqlParameter("@AdhCPLV", SqlDbType.Bit)
            Dim spDTLIMITE As New Microsoft.Data.SqlClient.SqlParameter("@DtLimite", SqlDbType.DateTime)
            spMAX_TIERS.Value = maxRecords
            spIDEDIT.Value = idEdition
            spANNEE.Value = an.Notation2Chiffres
            spADHCPL.Value = bAdhCpl
            spADHCPV.Value = bAdhCpv
            spADHHCP.Value = bAdhHcp
            spADHCPLV.Value = bAdhCplv
            ' The cut-off comes from the current clock: nombreJours = 30 sends the date and time
            ' thirty days before the call, so two calls made moments apart can select different
            ' rows.
            spDTLIMITE.Value = Date.Now.AddDays(nombreJours * -1)

            ConnectDataProcessingEvents(ret, wrk, handler)
            Dim dt As DataTable = wrk.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_cherche_facture_a_relancer",
                                                   spMAX_TIERS,
                                                   spIDEDIT,
                                                   spANNEE,
                                                   spADHCPL,
                                                   spADHCPV,
                                                   spADHHCP,
                                                   spADHCPLV,
                                                   spDTLIMITE)
            ' Same rule as the other loaders: a null table returns Nothing instead of a
            ' collection.
            If (dt Is Nothing) Then
                ret = Nothing
            Else
                ret.Fill(ignorePrimaryKeyConstraint:=True, ignoreDuplicateRows:=False, data:=dt)
            End If
            DisconnectDataProcessingEvents(ret, wrk, handler)
            Return ret
        End Function

#End Region

#End Region

    End Class

End Namespace
