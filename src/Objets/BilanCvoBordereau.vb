Imports Lordaren.Core.Data
Imports Lordaren.Data

Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Imports Microsoft.Data.SqlClient
Imports System.Security

Namespace Objets
    ''' <summary>
    ''' Collection des éléments du bilan cvo d'un bordereau ATM
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoBordereauCollection
        Inherits BaseUpdatableDataEntityCollection(Of BilanCvoBordereau)

    #Region "Constructeur"

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        Private Sub New()
        End Sub

    #End Region

    #Region "Propriétés"

        ''' <summary>
        ''' Moteur d'update sur la base de données
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                ' A new worker is built on every access, so no connection state is shared between
                ' two updates of this collection.
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

    #End Region

    #Region "Méthodes non statiques"

        ''' <summary>
        ''' Constructeur pour serialisation
        ''' </summary>
        Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            ' Only the runtime serializer calls this constructor. It stays private, so outside
            ' deserialization a collection is only created through NewInstance.
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            ' This class adds no state of its own; everything is written by the base collection.
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Retourne le bilan cvo
        ''' </summary>
        ''' <returns>Le bilan cvo</returns>
        Public ReadOnly Property BilanCvo() As ITotauxCvo
            Get
                ' The total is rebuilt on every read, so it always reflects the current items. An
                ' empty collection yields an empty total, and the cost grows with the item count.
                Dim oCvo As New TotalCvo
                Dim cvo As BilanCvoBordereau

                ' Only active items are summed. Items the base collection leaves out of
                ' ActiveItems do not count in the totals.
                For Each cvo In ActiveItems
                    oCvo.AddCvo(cvo, True)
                Next

                Return oCvo
            End Get
        End Property

    #End Region

    #Region "Méthodes statiques"

        ''' <summary>
        ''' Retourne une nouvelle collection vide
        ''' </summary>
        ''' <returns>Collection vide</returns>
        Public Shared Function NewInstance() As BilanCvoBordereauCollection
            Return New BilanCvoBordereauCollection()
        End Function

        ''' <summary>
        ''' Retourne une nouvelle collection initialisée avec le résultat d'une requête
        ''' </summary>
        ''' <param name="queryResult">Éléments à insérer dans la collection</param>
        ''' <returns>Collection initialisée</returns>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BilanCvoBordereau)) As BilanCvoBordereauCollection
            Dim oColl As BilanCvoBordereauCollection = NewInstance()
            ' The collection is filled from entities that are already built, with no database
            ' access.
            oColl.InitializeCollection(queryResult)
            Return oColl
        End Function

        ''' <summary>
        ''' Retourne la liste des éléments du bilan cvo d'un bordereau ATM
        ''' </summary>
        ''' <param name="bordAtm">Bordereau ATM dont on veut extraire les éléments du bilan cvo</param>
        ''' <returns>Collection des éléments du bordereau ATM</returns>
        Public Shared Function Load(ByVal bordAtm As BordereauAtm) As BilanCvoBordereauCollection
            Return Load_Bord(bordAtm, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des éléments du bilan cvo d'un bordereau ATM
        ''' </summary>
        ''' <param name="bordAtm">Bordereau ATM dont on veut extraire les éléments du bilan cvo</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection des éléments du bordereau ATM</returns>
        Public Shared Function Load(ByVal bordAtm As BordereauAtm,
                                    ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoBordereauCollection
            Return Load_Bord(bordAtm, handler)
        End Function

        ''' <summary>
        ''' Retourne la liste des éléments disponibles pour insertion dans un nouveau bordereau ATM
        ''' </summary>
        ''' <param name="anneeCompta">Année de comptabilité</param>
        ''' <param name="orga">Organisme dont on veut extraire les éléments</param>
        ''' <param name="dtMaxBordereau">Date max de saisie d'un bordereau ATM</param>
        ''' <returns>Collection des éléments du bilan cvo</returns>        
        Public Shared Function LoadDispoForReversementAtm(ByVal anneeCompta As Annee,
                                                          ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                          ByVal dtMaxBordereau As Date) As BilanCvoBordereauCollection
            Return Load_BordDispoForReversementAtm(anneeCompta, orga, dtMaxBordereau, Nothing)
        End Function

        ''' <summary>
        ''' Retourne la liste des éléments disponibles pour insertion dans un nouveau bordereau ATM
        ''' </summary>
        ''' <param name="anneeCompta">Année de comptabilité</param>
        ''' <param name="orga">Organisme dont on veut extraire les éléments</param>
        ''' <param name="dtMaxBordereau">Date max de saisie d'un bordereau ATM</param>
        ''' <param name="handler">Handler pour événéments asyncrhones</param>
        ''' <returns>Collection des éléments du bilan cvo</returns>
        Public Shared Function LoadDispoForReversementAtm(ByVal anneeCompta As Annee,
                                                          ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                          ByVal dtMaxBordereau As Date,
                                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoBordereauCollection
            Return Load_BordDispoForReversementAtm(anneeCompta, orga, dtMaxBordereau, handler)
        End Function

        ''' <summary>
        ''' Charge la liste des éléments d'un bordereau ATM
        ''' </summary>
        ''' <param name="bordAtm">Bordereau ATM</param>
        ''' <param name="handler">Handler</param>
        ''' <returns>Collection des éléments du bilan cvo d'un bordereau ATM</returns>
        Private Shared Function Load_Bord(ByVal bordAtm As BordereauAtm,
                                          ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoBordereauCollection

            ' A missing slip is rejected before any worker is created or any event is connected,
            ' so there is nothing to undo.
            If (bordAtm Is Nothing) Then
                Throw New ArgumentNullException("bordAtm")
            End If

            Dim oDataWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As BilanCvoBordereauCollection = BilanCvoBordereauCollection.NewInstance()
            Dim dt As DataTable

            ' Events must be connected before the query so the handler receives the progress of
            ' GetDataTable. They are disconnected once the fill is done.
            BaseDataEntityCollection(Of BilanCvoBordereau).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_Bordereau_BordereauATM",
                                          New SqlParameter("@CdBordereauATM", bordAtm.IdBordereauAtm))

            ' A missing table returns Nothing, not an empty collection. A table with no rows
            ' returns an empty collection, so callers must test for both cases.
            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            ' Disconnecting releases the handler from the worker, so the caller's handler is not
            ' kept alive by it.
            BaseDataEntityCollection(Of BilanCvoBordereau).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

        ''' <summary>
        ''' Charge la liste des éléments disponibles pour insertion dans un nouveau bordereau ATM
        ''' </summary>
        ''' <param name="anneeCompta">Année de comptabilité</param>
        ''' <param name="orga">Organisme dont on veut extraire les éléments</param>
        ''' <param name="dtMaxBordereau">Date max de saisie d'un bordereau ATM</param>
        ''' <param name="handler">Handler</param>
        ''' <returns>Collection des éléments du bilan cvo</returns>        
        Private Shared Function Load_BordDispoForReversementAtm(ByVal anneeCompta As Annee,
                                                                ByVal orga As Lordaren.InterServices.Objets.Organisme,
                                                                ByVal dtMaxBordereau As Date,
                                                                ByVal handler As EventHandler(Of DataProcessingEventArgs)) As BilanCvoBordereauCollection

            ' Date is a value type, so comparing it to Nothing tests for its default value. An
            ' unset date is therefore rejected just like a null reference.
            If (anneeCompta Is Nothing) Then
                Throw New ArgumentNullException("anneeCompta")
            ElseIf (orga Is Nothing) Then
                Throw New ArgumentNullException("orga")
            ElseIf (dtMaxBordereau = Nothing) Then
                Throw New ArgumentNullException("dtMaxBordereau")
            End If

            Dim oDataWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As BilanCvoBordereauCollection = BilanCvoBordereauCollection.NewInstance()
            Dim dt As DataTable

            BaseDataEntityCollection(Of BilanCvoBordereau).ConnectDataProcessingEvents(oColl, oDataWorker, handler)

            ' The year is sent in its Notation2Chiffres form, not as the Annee object. The date
            ' bound is passed unchanged.
            dt = oDataWorker.GetDataTable(handler,
                                          CommandType.StoredProcedure,
                                          "dbo.sp_getcol_V_FAC_BILAN_CVO_Bordereau_DisponibleATM",
                                          New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                                          New SqlParameter("@DtMaxBordereau", dtMaxBordereau),
                                          New SqlParameter("@AnneeCompta", anneeCompta.Notation2Chiffres))

            If (dt Is Nothing) Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If

            BaseDataEntityCollection(Of BilanCvoBordereau).DisconnectDataProcessingEvents(oColl, oDataWorker, handler)
            Return oColl
        End Function

    #End Region

    End Class

    ''' <summary>
    ''' Un élément de bilan cvo de type transfert de dette ATM
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoBordereauTransDetteAtm
        Inherits BaseBilanCvo
        Implements ICopyable(Of BilanCvoBordereauTransDetteAtm)

    #Region "Constructeurs"

        ''' <summary>
        ''' Builds the element from a debt transfer slip; the base class takes its data from the
        ''' slip.
        ''' </summary>
        Public Sub New(ByVal bord As BordereauTransDetteAtm)
            MyBase.New(bord)
        End Sub

        ''' <summary>
        ''' Used only by Load, with the single row read for one slip.
        ''' </summary>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

    #End Region

    #Region "Constructeur pour serialisation"

        Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

    #End Region

    #Region "Méthodes non statiques"

        ''' <summary>
        ''' The writer is checked here, so a null is reported before the base serializer is reached.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)

            If (writer Is Nothing) Then
                Throw New ArgumentNullException("writer")
            End If

            MyBase.InternalSerializeOwnedData(writer, context)
        End Sub

        ''' <summary>
        ''' Shadows hides the base Copy so callers get a typed copy. CType throws
        ''' InvalidCastException if CopyCore returns another type.
        ''' </summary>
        Public Shadows Function Copy() As BilanCvoBordereauTransDetteAtm Implements ICopyable(Of BilanCvoBordereauTransDetteAtm).Copy
            Return CType(MyBase.CopyCore(), BilanCvoBordereauTransDetteAtm)
        End Function

    #End Region

    #Region "Propriétés"

        ''' <summary>
        ''' The slip code is the base CodeExterne; no separate field holds it.
        ''' </summary>
        Public ReadOnly Property CodeBordereauTransDetteAtm() As Integer
            Get
                Return CodeExterne
            End Get
        End Property

    #End Region

        ''' <summary>
        ''' Friend: only code in this assembly can push a slip's changes into its balance element. A
        ''' null slip throws instead of being ignored.
        ''' </summary>
        Friend Sub IntegrerModificationBordereau(ByVal bord As BordereauTransDetteAtm)
            If (bord Is Nothing) Then
                Throw New ArgumentNullException("bord")
            Else
                IntegrerModificationParent(bord)
            End If
        End Sub


    #Region "Méthodes statiques"

        Private Shared Function ReadData(ByVal cdBordereauTransDetteAtm As Integer) As DataRow
            Return NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                                       "dbo.sp_get_V_FAC_BILAN_CVO_TransfertDetteAtm",
                                                                       New SqlParameter("@CdTransfertDetteAtm", cdBordereauTransDetteAtm))
        End Function

        Public Shared Function Load(ByVal cdBordereauTransDetteAtm As Integer) As BilanCvoBordereauTransDetteAtm
            Dim dRow As DataRow

            ' A code of zero or less returns Nothing without querying the database. A code with no
            ' row also returns Nothing.
            If (cdBordereauTransDetteAtm <= 0) Then
                Return Nothing
            Else
                dRow = ReadData(cdBordereauTransDetteAtm)
                If (dRow Is Nothing) Then
                    Return Nothing
                Else
                    ' The single row read is passed with position 1.
                    Return New BilanCvoBordereauTransDetteAtm(dRow, 1)
                End If
            End If
        End Function


    #End Region

    End Class

End Namespace
