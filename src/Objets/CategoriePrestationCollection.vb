Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Collection pour la classe <see cref="CategoriePrestation"/>.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class CategoriePrestationCollection
        Inherits BaseUpdatableDataEntityCollection(Of CategoriePrestation)

#Region "New / Fill"

        ''' <summary>
        ''' Cr�ation d'une instance vide de la classe <see cref="CategoriePrestationCollection"/>.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            ' Private, so instances are only created through NewInstance.
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Worker � utiliser par cette classe pour que ses objets enfants
        ''' prennent les donn�es dans la bonne source de donn�es.
        ''' </summary>
        ''' <value></value>
        ''' <returns><see cref="NewInterServicesDataWorker"/></returns>
        ''' <remarks></remarks>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>Constructeur utilis� dans le cadre de la s�rialisation.</summary>
        ''' <param name="info">Objet <see cref="System.Runtime.Serialization.SerializationInfo"/></param>
        ''' <param name="context">Objet <see cref="System.Runtime.Serialization.StreamingContext"/></param>
        ''' <remarks></remarks>
        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>Cette m�thode partag�e (Shared) permet de fournir les donn�es n�cessaires � la s�rialisation
        ''' de l'instance sous forme de param�tres dans le flux pass� en argument.</summary>
        ''' <param name="info">Objet <see cref="System.Runtime.Serialization.SerializationInfo"/></param>
        ''' <param name="context">Objet <see cref="System.Runtime.Serialization.StreamingContext"/></param>
        ''' <remarks></remarks>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Cr�ation d'une instance vide de la classe <see cref="CategoriePrestationCollection"/>.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function NewInstance() As CategoriePrestationCollection
            Return New CategoriePrestationCollection()
        End Function

        ''' <summary>
        ''' Cr�ation d'une instance de la collection <see cref="CategoriePrestationCollection"/>
        ''' � partir d'une collection de donn�es cat�gories.
        ''' </summary>
        ''' <param name="queryResult"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of CategoriePrestation)) As CategoriePrestationCollection
            ' A new collection is filled from the given objects. No database access happens here.
            Dim oCC As CategoriePrestationCollection = CategoriePrestationCollection.NewInstance()
            oCC.InitializeCollection(queryResult)
            Return oCC
        End Function

        ''' <summary>
        ''' Chargement de toutes les cat�gories de prestations pr�sentes dans la source de donn�es.
        ''' </summary>
        ''' <param name="bWithTypeSpecial">
        ''' Indique si les cat�gories de prestations sp�ciales sont devant �tre list�es
        ''' (ou non lors de la r�cup�ration des donn�es).
        ''' </param>
        ''' <returns>
        ''' Collection des cat�gories de prestations charg�es ou Nothing en cas d'erreur.
        ''' </returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal bWithTypeSpecial As Boolean) As CategoriePrestationCollection
            Return CategoriePrestationCollection.LoadAll(bWithTypeSpecial, Nothing)
        End Function

        ''' <summary>
        ''' Chargement de toutes les cat�gories de prestations pr�sentes dans la source de donn�es.
        ''' </summary>
        ''' <param name="bWithTypeSpecial">
        ''' Indique si les cat�gories de prestations sp�ciales sont devant �tre list�es
        ''' (ou non lors de la r�cup�ration des donn�es).
        ''' </param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns>
        ''' Collection des cat�gories de prestations charg�s ou Nothing en cas d'erreur.
        ''' </returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal bWithTypeSpecial As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategoriePrestationCollection
            Return CategoriePrestationCollection.LoadAll(bWithTypeSpecial, handler)
        End Function

        ''' <summary>
        ''' Chargement des cat�gories de prestations d'un organisme depuis la branche locale.
        ''' </summary>
        ''' <param name="orga">Objet <see cref="Lordaren.InterServices.Objets.Organisme"/> propri�taire des cat�gories.</param>
        ''' <param name="bWithTypeSpecial">
        ''' Indique si les cat�gories de prestations sp�ciales sont devant �tre list�es
        ''' (ou non lors de la r�cup�ration des donn�es).
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal orga As Lordaren.InterServices.Objets.Organisme, ByVal bWithTypeSpecial As Boolean) As CategoriePrestationCollection
            ' Checked here as well so the exception names the caller's argument before any worker
            ' is created.
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            Return CategoriePrestationCollection.LoadOrganisme(orga, bWithTypeSpecial, Nothing)
        End Function

        ''' <summary>
        ''' Chargement des cat�gories de prestations d'un organisme depuis la branche locale.
        ''' </summary>
        ''' <param name="orga">Objet <see cref="Lordaren.InterServices.Objets.Organisme"/> propri�taire des cat�gories.</param>
        ''' <param name="bWithTypeSpecial">
        ''' Indique si les cat�gories de prestations sp�ciales sont devant �tre list�es
        ''' (ou non lors de la r�cup�ration des donn�es).
        ''' </param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function Load(ByVal orga As Lordaren.InterServices.Objets.Organisme, ByVal bWithTypeSpecial As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategoriePrestationCollection
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))
            Return CategoriePrestationCollection.LoadOrganisme(orga, bWithTypeSpecial, handler)
        End Function

        ''' <summary>
        ''' Chargement des cat�gories de prestations.
        ''' </summary>
        ''' <param name="bWithTypeSpecial">
        ''' Indique si les cat�gories de prestations sp�ciales sont devant �tre list�es
        ''' (ou non lors de la r�cup�ration des donn�es).
        ''' </param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns>
        ''' Collection des cat�gories de prestations charg�s ou Nothing en cas d'erreur.
        ''' </returns>
        ''' <remarks></remarks>
        Private Shared Function LoadAll(ByVal bWithTypeSpecial As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategoriePrestationCollection
            ' Each call gets its own worker, and that worker is connected to this collection's
            ' events only for the length of the load.
            Dim oWork As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            Dim oCol As CategoriePrestationCollection = CategoriePrestationCollection.NewInstance()
            ' Connected before GetDataTable so that connection errors raised during the query
            ' reach the handler.
            ConnectDataProcessingEvents(oCol, oWork, handler)

            ' The flag is sent as @WithSpecial. Which rows come back for each value is decided by
            ' the procedure.
            Dim oTable As DataTable = oWork.GetDataTable(handler,
                    CommandType.StoredProcedure, _
                    "dbo.sp_getcol_FAC_CATEGORIE_PRESTATIONS_All", _
                    New SqlParameter("@WithSpecial", bWithTypeSpecial))
            ' Nothing means the read failed, and the caller then gets Nothing. An empty table
            ' still yields an empty collection.
            If oTable Is Nothing Then
                oCol = Nothing
            Else
                oCol.Fill(True, False, oTable)
            End If
            DisconnectDataProcessingEvents(oCol, oWork, handler)
            Return oCol
        End Function

        ''' <summary>
        ''' Chargement des cat�gories de prestations d'un Organisme.
        ''' </summary>
        ''' <param name="orga">Organisme propri�taire desdites cat�gories.</param>
        ''' <param name="bWithTypeSpecial">
        ''' Indique si les cat�gories de prestations sp�ciales sont devant �tre list�es
        ''' (ou non lors de la r�cup�ration des donn�es).
        ''' </param>
        ''' <param name="handler">
        ''' Instance du handler � utiliser pour la gestion des erreurs de connexion � la source de donn�es.
        ''' </param>
        ''' <returns>
        ''' Collection des cat�gories de prestations charg�es ou Nothing en cas d'erreur.
        ''' </returns>
        ''' <remarks></remarks>
        Private Shared Function LoadOrganisme(ByVal orga As Lordaren.InterServices.Objets.Organisme, ByVal bWithTypeSpecial As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As CategoriePrestationCollection
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))

            Dim oWork As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            Dim oCol As CategoriePrestationCollection = CategoriePrestationCollection.NewInstance()
            ConnectDataProcessingEvents(oCol, oWork, handler)

            ' The organisation id and the special-category flag are the only filters sent to the
            ' procedure.
            Dim oTable As DataTable = oWork.GetDataTable(handler,
                    CommandType.StoredProcedure,
                    "dbo.sp_getcol_FAC_CATEGORIE_PRESTATIONS_Organisme",
                    New SqlParameter("@CdOrganisme", orga.IdOrganisme),
                    New SqlParameter("@WithSpecial", bWithTypeSpecial))
            If oTable Is Nothing Then
                oCol = Nothing
            Else
                oCol.Fill(True, False, oTable)
            End If
            DisconnectDataProcessingEvents(oCol, oWork, handler)
            Return oCol
        End Function

#End Region

    End Class

End Namespace
