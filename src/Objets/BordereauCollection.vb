' Loads collections of Bordereau rows from SQL Server stored procedures and keeps two cached
' totals over them: the sum of MontantTotal and the sum of NombrePaiements. Each shared Load
' method works the same way. It creates an empty collection, wires the progress handler, fetches a
' DataTable and calls the four-argument Fill, which sets _ForceLoadTotaux only for the duration of
' the fill. While that flag is set, CheckElementLoading asks each loaded element to compute its
' own totals. Any list change calls RefreshTotaux, and _CalculTotaux_EnCours stops a recompute
' from starting while another is running. The fast serializer writes the cached totals and their
' flags along with the base data.
Imports System.Data
Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.FastSerializer
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Lordaren.Core.Data
Imports Lordaren.InterServices.Objets
Imports System.ComponentModel
Imports SqlClient = Microsoft.Data.SqlClient

Namespace Objets

#Region " BordereauCollection "
	<Serializable()> _
	Public NotInheritable Class BordereauCollection
		Inherits BaseUpdatableDataEntityCollection(Of Bordereau)

#Region " Accesseurs "

        ''' <summary>
        ''' When True during a fill, CheckElementLoading calls CalculerTotaux on each loaded
        ''' element; the Fill overloads reset it to False once loading ends.
        ''' </summary>
        Private _ForceLoadTotaux As Boolean
        ''' <summary>
        ''' True while _SommeTotale and _TotalPaiements match the items; RefreshTotaux clears it,
        ''' and the two total properties recompute when they find it False.
        ''' </summary>
        Private _Loaded_Totaux As Boolean
        ''' <summary>
        ''' Re-entrancy guard held while LoadRelatedTotaux sums the items, so that notifications
        ''' raised during the sum cannot start a second recompute.
        ''' </summary>
        Private _CalculTotaux_EnCours As Boolean

        ''' <summary>
        ''' Cached sum of every item's MontantTotal, read through SommeTotale.
        ''' </summary>
        Private _SommeTotale As Decimal
        ''' <summary>
        ''' Cached sum of every item's NombrePaiements, read through NombreTotalPaiements.
        ''' </summary>
        Private _TotalPaiements As Integer

#End Region


#Region " Constructeurs "

        ''' <summary>
        ''' Private, so instances come only from NewInstance or the shared Load methods.
        ''' </summary>
        Private Sub New()
            MyBase.New()

        End Sub

#End Region
#Region " Constructeurs obligatoires à la sérialisation "

        ''' <param name="info">le SerializationInfo pour désérialiser</param>
        ''' <param name="context">le StreamingContext (n'est pas utilisé, peut être utilisé par les objets yant besoin de renvoyer le même objet dans le cas de graphes)</param>
        ''' <remarks>ce constructeur est utilisée par la désérialisation</remarks>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)

        End Sub

        ''' <param name="info">Le SerializationInfo qui sera utilisé lors de la sérialization des données</param>
        ''' <param name="context">le StreamingContext (n'est pas utilisé, peut être utilisé par les objets yant besoin de renvoyer le même objet dans le cas de graphes)</param>
        ''' <remarks>cette méthode est utilisée lors de la sérialization</remarks>
        <System.Security.SecurityCritical()> _
       Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            ' Writes only what the base writes; the totals and flags are written by
            ' InternalSerializeOwnedData.
            MyBase.GetObjectData(info, context)

        End Sub

#End Region
#Region " Sérialisation rapide "

        ''' <summary>
        ''' Sérialise les données de cet objet.
        ''' </summary>
        ''' <param name="writer">Le SerializationWriter à utiliser pour écrire les données.</param>
        ''' <param name="context">le StreamingContext (n'est pas utilisé, peut être utilisé par les objets yant besoin de renvoyer le même objet dans le cas de graphes)</param>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
            If (writer Is Nothing) Then Throw New ArgumentNullException("writer")

            ' Base data goes first, and InternalDeserializeOwnedData reads it first as well, so
            ' the two methods stay aligned.
            MyBase.InternalSerializeOwnedData(writer, context)

            ' The order here is three booleans, then the decimal, then the integer, and the reader
            ' must consume exactly the same sequence.
            writer.Write(Me._ForceLoadTotaux)
            writer.Write(Me._Loaded_Totaux)
            writer.Write(Me._CalculTotaux_EnCours)

            ' The optimized writers must be paired with ReadOptimizedDecimal and
            ' ReadOptimizedInt32 on the reading side, or the stream falls out of step.
            writer.WriteOptimized(Me._SommeTotale)
            writer.WriteOptimized(Me._TotalPaiements)

        End Sub

        ''' <summary>
        ''' Désérialise les données de cet objet.
        ''' </summary>
        ''' <param name="reader">Le SerializationReader à utiliser pour lire les données.</param>
        ''' <param name="context">le StreamingContext (n'est pas utilisé, peut être utilisé par les objets yant besoin de renvoyer le même objet dans le cas de graphes)</param>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
            If (reader Is Nothing) Then Throw New ArgumentNullException("reader")

            MyBase.InternalDeserializeOwnedData(reader, context)

            ' Reads the fields back in the same order as they were written, so the cached totals
            ' and the loaded flag are restored without a recompute.
            With reader
                Me._ForceLoadTotaux = .ReadBoolean
                Me._Loaded_Totaux = .ReadBoolean
                Me._CalculTotaux_EnCours = .ReadBoolean

                Me._SommeTotale = .ReadOptimizedDecimal
                Me._TotalPaiements = .ReadOptimizedInt32
            End With

        End Sub

#End Region


#Region " Base Data Persistence "

        ''' <summary>
        ''' Returns a worker from the same NewInterServicesDataWorker factory that the shared Load
        ''' methods use.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' The base-signature fill clears the force flag, so elements loaded this way are not asked
        ''' to compute their own totals, and it calls no refresh of its own.
        ''' </summary>
        Public Overrides Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal bAutoValidateOnElementLoading As Boolean, ByVal dTable As DataTable)
            Me._ForceLoadTotaux = False

            MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
        End Sub

        ''' <summary>
        ''' remplit la collection avec les donnees issues de la base appelante dans les resultats de requetes
        ''' </summary>
        ''' <param name="bClearCollectionBefore">determine s'il faut vider la collection (this.Clear) avant chargement des données ou non dans la collection</param>
        ''' <param name="bAutoValidateOnElementLoading">precise à la collection s'il faut considerer les objets charges comme valides</param>
        ''' <param name="dTable">la datatable issue de la base contenant les donnees a utiliser dans la collection </param>
        Public Overloads Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal bAutoValidateOnElementLoading As Boolean, ByVal dTable As System.Data.DataTable, ByVal bForceLoadTotaux As Boolean)
            ' Set before the base fill so that CheckElementLoading sees the flag for every row it
            ' loads.
            Me._ForceLoadTotaux = bForceLoadTotaux

            MyBase.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, dTable)
            ' Totals are recomputed once after all rows are in, and the flag is then cleared so
            ' that later additions do not force per-element computation.
            Me.RefreshTotaux()
            Me._ForceLoadTotaux = False
        End Sub

        ''' <summary>
        ''' remplit la collection avec les elements passés dans le paramètre elements 
        ''' </summary>
        ''' <param name="bClearCollectionBefore">determine s'il faut vider la collection (this.Clear) avant chargement des données ou non dans la collection</param>
        ''' <param name="bAutoValidateOnElementLoading">precise à la collection s'il faut considerer les objets charges comme valides</param>
        ''' <param name="elements">la sequence d'elements à utiliser dans la collection (un copie des éléments de cette séquence sera ajoutée à la collection courante)</param>
        Public Overloads Sub Fill(ByVal bClearCollectionBefore As Boolean, ByVal bAutoValidateOnElementLoading As Boolean, ByVal elements As IEnumerable(Of Bordereau), ByVal bForceLoadTotaux As Boolean)
            Me._ForceLoadTotaux = bForceLoadTotaux

            ' Delegates to the inherited three-argument Fill that takes a sequence of elements,
            ' with the force flag already set for its element checks.
            Me.Fill(bClearCollectionBefore, bAutoValidateOnElementLoading, elements)
            Me.RefreshTotaux()
            Me._ForceLoadTotaux = False
        End Sub

#End Region
#Region " Element Loading "

        ''' <summary>
        ''' Vérifie ou effectue les opérations subséquentes au chargement des données d'un élément.
        ''' </summary>
        Protected Overrides Function CheckElementLoading(ByVal element As Bordereau) As Boolean
            ' A null element is rejected before any per-element work.
            If (element Is Nothing) Then Throw New ArgumentNullException("element")

            ' Per-element totals are computed only during a forced fill, before the base check
            ' decides the return value.
            If Me._ForceLoadTotaux Then element.CalculerTotaux()
            Return MyBase.CheckElementLoading(element)
        End Function

#End Region
#Region " Totaux "

        ''' <summary>
        ''' Totals are recomputed before the base raises the change, so listeners read up-to-date
        ''' values; during a running recompute RefreshTotaux returns immediately.
        ''' </summary>
        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            Me.RefreshTotaux()

            MyBase.OnListChanged(e)
        End Sub


        Public ReadOnly Property NombreTotalPaiements() As Integer
            Get
                ' Lazy read: computes the totals when they are stale, then returns the cached
                ' count.
                If (Not Me._Loaded_Totaux) Then Me.LoadRelatedTotaux()
                Return Me._TotalPaiements
            End Get
        End Property
        Public ReadOnly Property SommeTotale() As Decimal
            Get
                ' Same lazy pattern as NombreTotalPaiements; both properties share one recompute.
                If (Not Me._Loaded_Totaux) Then Me.LoadRelatedTotaux()
                Return Me._SommeTotale
            End Get
        End Property

        ''' <summary>
        ''' Builds a new TotalCvo on every read and caches nothing, and it walks ActiveItems,
        ''' whereas the cached totals walk Items.
        ''' </summary>
        Public ReadOnly Property BilanCvo As ITotauxCvo
            Get
                Dim oTotal As New TotalCvo

                For Each oItemBord As Bordereau In Me.ActiveItems
                    ' Each bordereau's CVO amounts are added into the running TotalCvo with the
                    ' flag True.
                    oTotal.AddCvo(oItemBord, True)
                Next oItemBord

                Return oTotal
            End Get
        End Property

        Public Sub RefreshTotaux()
            ' A call made while a recompute is running is ignored and does not queue another pass.
            If (Me._CalculTotaux_EnCours) Then Return
            ' Clearing the flag forces LoadRelatedTotaux past its first early return.
            Me._Loaded_Totaux = False
            Me.LoadRelatedTotaux()
        End Sub

        Private Sub LoadRelatedTotaux()
            ' Already current, so nothing is summed and no property notifications are raised.
            If (Me._Loaded_Totaux) Then Return
            If (Me._CalculTotaux_EnCours) Then Return

            ' The guard is set before any notification, because the notifications below may lead
            ' back into RefreshTotaux.
            Me._CalculTotaux_EnCours = True

            ' The Guid token returned here is passed back to UnlockListChangedEvent once the sum
            ' is finished.
            Dim oGuid As Guid = MyBase.LockListChangedEvent


            ' Both properties announce the change before the values are reset, and both announce
            ' completion afterwards.
            Me.OnPropertyChanging("NombreTotalPaiements")
            Me.OnPropertyChanging("SommeTotale")

            ' Totals start from zero and are rebuilt from the current items rather than adjusted,
            ' so an empty collection gives 0 and 0.
            Me._SommeTotale = 0D
            Me._TotalPaiements = 0

            ' For example, items with MontantTotal 100 and 250.5 and NombrePaiements 2 and 3 give
            ' SommeTotale 350.5 and NombreTotalPaiements 5.
            For Each oBord As Bordereau In MyBase.Items
                Me._SommeTotale += oBord.MontantTotal
                Me._TotalPaiements += oBord.NombrePaiements
            Next oBord

            Me.OnPropertyChanged("NombreTotalPaiements")
            Me.OnPropertyChanged("SommeTotale")

            ' The same token taken at the start is handed back, which closes the locked span.
            MyBase.UnlockListChangedEvent(oGuid)

            ' The guard is released before the totals are marked current; until the next refresh,
            ' the lazy getters return cached values.
            Me._CalculTotaux_EnCours = False

            Me._Loaded_Totaux = True
        End Sub

#End Region
#Region " Shared members "

        Public Shared Function NewInstance() As BordereauCollection
            ' Returns an empty collection; its totals are computed on first read.
            Return New BordereauCollection()
        End Function
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of Bordereau)) As BordereauCollection
            Dim col As BordereauCollection = NewInstance()

            ' The collection is initialized from the given sequence without the force flag, so
            ' elements are not asked to compute their own totals.
            col.InitializeCollection(queryResult)

            ' Brings the cached totals in line with the items just added.
            col.RefreshTotaux()

            Return col
        End Function


        Public Shared Function Load(ByVal bForceLoadTotaux As Boolean) As BordereauCollection
            ' Each public Load pair differs only in the handler, and the overload without one
            ' passes Nothing.
            Return Load_Bord(bForceLoadTotaux, Nothing)
        End Function
        Public Shared Function Load(ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            Return Load_Bord(bForceLoadTotaux, handler)
        End Function

        Public Shared Function Load(ByVal anneeCompta As Annee, orga As Organisme, ByVal bForceLoadTotaux As Boolean) As BordereauCollection
            Return Load_Bord(anneeCompta, orga, bForceLoadTotaux, Nothing)
        End Function
        Public Shared Function Load(ByVal anneeCompta As Annee, orga As Organisme, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            Return Load_Bord(anneeCompta, orga, bForceLoadTotaux, handler)
        End Function

        Public Shared Function Load(ByVal bordAtm As BordereauAtm, ByVal bForceLoadTotaux As Boolean) As BordereauCollection
            Return Load_Bord(bordAtm, bForceLoadTotaux, Nothing)
        End Function
        Public Shared Function Load(ByVal bordAtm As BordereauAtm, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            Return Load_Bord(bordAtm, bForceLoadTotaux, handler)
        End Function

        ''' <summary>
        ''' Selects bordereaux for one accounting (Comptabilite) and year, filtered by whether the
        ''' invoice number is filled in.
        ''' </summary>
        Public Shared Function LoadTitresCompletes(anneeCompta As Annee, ByVal compta As Comptabilite, bAvecNumFactRenseigne As Boolean, ByVal bForceLoadTotaux As Boolean) As BordereauCollection
            Return Load_BordTitresCompletes(anneeCompta, compta, bAvecNumFactRenseigne, bForceLoadTotaux, Nothing)
        End Function
        Public Shared Function LoadTitresCompletes(anneeCompta As Annee, ByVal compta As Comptabilite, bAvecNumFactRenseigne As Boolean, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            Return Load_BordTitresCompletes(anneeCompta, compta, bAvecNumFactRenseigne, bForceLoadTotaux, handler)
        End Function

        ''' <summary>
        ''' Selects bordereaux of an organisme available for an ATM reversal, up to dtMaxBordereau.
        ''' </summary>
        Public Shared Function LoadDispoForReversementAtm(anneeCompta As Annee, ByVal orga As Organisme, dtMaxBordereau As Date, ByVal bForceLoadTotaux As Boolean) As BordereauCollection
            Return Load_BordDispoForReversementAtm(anneeCompta, orga, dtMaxBordereau, bForceLoadTotaux, Nothing)
        End Function
        Public Shared Function LoadDispoForReversementAtm(anneeCompta As Annee, ByVal orga As Organisme, dtMaxBordereau As Date, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            Return Load_BordDispoForReversementAtm(anneeCompta, orga, dtMaxBordereau, bForceLoadTotaux, handler)
        End Function

#Region " Les methodes de chargement BD partagees "

        ''' <summary>
        ''' Every private loader follows the same steps: validate the arguments, create the worker
        ''' and collection, connect events, fetch the table, fill, disconnect and return.
        ''' </summary>
        Private Shared Function Load_Bord(ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection

            Dim myData As NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim col As BordereauCollection = NewInstance()

            ' The handler is connected before the query and disconnected after the fill, so it
            ' spans both the fetch and the loading.
            BaseDataEntityCollection(Of Bordereau).ConnectDataProcessingEvents(col, myData, handler)


            ' Sends the procedure name as a text command with no parameters, which returns every
            ' bordereau.
            Dim dTable As DataTable = myData.GetDataTable(handler, CommandType.Text, _
                                                       "dbo.sp_getcol_FAC_BORDEREAU_All")

            ' When the worker returns no table, the method returns Nothing, so callers must check
            ' the result before use.
            If (dTable Is Nothing) Then
                col = Nothing
            Else
                ' Clears the collection first and does not treat the loaded elements as valid; the
                ' caller's force flag decides whether each element computes its own totals.
                col.Fill(True, False, dTable, bForceLoadTotaux)
            End If

            BaseDataEntityCollection(Of Bordereau).DisconnectDataProcessingEvents(col, myData, handler)
            Return col
        End Function

        Private Shared Function Load_Bord(ByVal anneeCompta As Annee, ByVal orga As Organisme, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            ' Arguments are checked before any database work, so bad input never opens a query.
            If (anneeCompta Is Nothing) Then Throw New ArgumentNullException("anneeCompta")
            If (orga Is Nothing) Then Throw New ArgumentNullException("orga")

            Dim myData As NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim col As BordereauCollection = NewInstance()

            BaseDataEntityCollection(Of Bordereau).ConnectDataProcessingEvents(col, myData, handler)


            ' The year is sent in its two-digit notation, together with the organisme identifier.
            Dim dTable As DataTable = myData.GetDataTable(handler, CommandType.StoredProcedure, _
                                                       "dbo.sp_getcol_FAC_BORDEREAU", _
                                                        New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                                                        New SqlClient.SqlParameter("@AnneeCompta", anneeCompta.Notation2Chiffres))

            If (dTable Is Nothing) Then
                col = Nothing
            Else
                ' The same fill arguments as the unfiltered loader, so only the row selection
                ' differs.
                col.Fill(True, False, dTable, bForceLoadTotaux)
            End If

            BaseDataEntityCollection(Of Bordereau).DisconnectDataProcessingEvents(col, myData, handler)
            Return col
        End Function

        Private Shared Function Load_Bord(ByVal bordAtm As BordereauAtm, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            If (bordAtm Is Nothing) Then Throw New ArgumentNullException("bordAtm")

            Dim myData As NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim col As BordereauCollection = NewInstance()

            BaseDataEntityCollection(Of Bordereau).ConnectDataProcessingEvents(col, myData, handler)


            ' Filters on the identifier of the given ATM bordereau.
            Dim dTable As DataTable = myData.GetDataTable(handler, CommandType.StoredProcedure, _
                                                       "dbo.sp_getcol_FAC_BORDEREAU_BordereauATM", _
                                                        New SqlClient.SqlParameter("@CdBordereauATM", bordAtm.IdBordereauAtm))

            If (dTable Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, False, dTable, bForceLoadTotaux)
            End If

            BaseDataEntityCollection(Of Bordereau).DisconnectDataProcessingEvents(col, myData, handler)
            Return col
        End Function


        Private Shared Function Load_BordTitresCompletes(anneeCompta As Annee, ByVal compta As Comptabilite, bAvecNumFactRenseigne As Boolean, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            ' Both the year and the accounting are required, because their identifiers go into the
            ' query.
            If (anneeCompta Is Nothing) Then Throw New ArgumentNullException("anneeCompta")
            If (compta Is Nothing) Then Throw New ArgumentNullException("compta")

            Dim myData As NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim col As BordereauCollection = NewInstance()

            BaseDataEntityCollection(Of Bordereau).ConnectDataProcessingEvents(col, myData, handler)


            ' Three parameters are sent: the accounting identifier, the two-digit year and the
            ' invoice-number flag as given.
            Dim dTable As DataTable = myData.GetDataTable(handler, CommandType.StoredProcedure, _
                                                       "dbo.sp_getcol_FAC_BORDEREAU_TitresCompletes", _
                                                        New SqlClient.SqlParameter("@CdComptabilite", compta.IdComptabilite), _
                                                        New SqlClient.SqlParameter("@AnneeCompta", anneeCompta.Notation2Chiffres), _
                                                        New SqlClient.SqlParameter("@AvecNumFactRenseigne", bAvecNumFactRenseigne))

            If (dTable Is Nothing) Then
                col = Nothing
            Else
                col.Fill(True, False, dTable, bForceLoadTotaux)
            End If

            BaseDataEntityCollection(Of Bordereau).DisconnectDataProcessingEvents(col, myData, handler)
            Return col
        End Function

        Private Shared Function Load_BordDispoForReversementAtm(anneeCompta As Annee, ByVal orga As Organisme, dtMaxBordereau As Date, ByVal bForceLoadTotaux As Boolean, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BordereauCollection
            If (anneeCompta Is Nothing) Then Throw New ArgumentNullException("anneeCompta")
            If (orga Is Nothing) Then Throw New ArgumentNullException("orga")
            ' Date.MinValue is treated as an unset date and rejected like a null argument.
            If dtMaxBordereau = Date.MinValue Then Throw New ArgumentNullException(NameOf(dtMaxBordereau))

            Dim myData As NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance
            Dim col As BordereauCollection = NewInstance()

            BaseDataEntityCollection(Of Bordereau).ConnectDataProcessingEvents(col, myData, handler)


            ' @TypeSpecial always receives the fixed value "CVO%", which the caller cannot change.
            Dim dTable As DataTable = myData.GetDataTable(handler, CommandType.StoredProcedure, _
                                                       "dbo.sp_getcol_FAC_BORDEREAU_DisponibleATM", _
                                                        New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme), _
                                                        New SqlClient.SqlParameter("@DtMaxBordereau", dtMaxBordereau), _
                                                        New SqlClient.SqlParameter("@TypeSpecial", "CVO%"), _
                                                        New SqlClient.SqlParameter("@AnneeCompta", anneeCompta.Notation2Chiffres))

            If (dTable Is Nothing) Then
                col = Nothing
            Else
                ' A forced fill here computes each element's totals as it loads and then refreshes
                ' the collection totals once.
                col.Fill(True, False, dTable, bForceLoadTotaux)
            End If

            BaseDataEntityCollection(Of Bordereau).DisconnectDataProcessingEvents(col, myData, handler)
            Return col
        End Function


#End Region

#End Region

    End Class

#End Region


End Namespace
