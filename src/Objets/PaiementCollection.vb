Imports System.Runtime.Serialization
Imports System.Security

Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Collection d'Objets <see cref="Paiement"/>.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class PaiementCollection
        Inherits BaseUpdatableDataEntityCollection(Of Paiement)

#Region " Constructeur(s) "
        ''' <summary>
        ''' Instances come only from NewInstance, which the Load functions call before filling.
        ''' </summary>
        Private Sub New()
            ' objet non instanciable de l'extérieur
        End Sub
#End Region

#Region " Sérialisation "

        ''' <summary>
        ''' Constructeur "technique" permetant la sérialisation binaire/réseau de l'objet.
        ''' </summary>
        ''' <param name="info">Les informations de sérialisation.</param>
        ''' <param name="context"> Le context de sérialisation.</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' Restores the collection through the base class only.
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Sérialiser les données de l'objet via .NET BinaryFormatter ou SoapFormatter.
        ''' </summary>
        ''' <param name="info">Les informations de sérialisation.</param>
        ''' <param name="context">Le "context" de sérialisation.</param>
        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Propriétés "
        ''' <summary>
        ''' <see cref="BaseUpdatableDataEntityCollection(Of TEntity).UpdateDataWorker">Cf. abrrégé</see>.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance
            End Get
        End Property
#End Region

#Region " Méthodes : Load & co "
        ''' <summary>
        ''' Créer une instance "vide" de collection.
        ''' </summary>
        ''' <returns>Un objet <see cref="PaiementCollection"/> vide.</returns>
        Public Shared Function NewInstance() As PaiementCollection

            Return New PaiementCollection
        End Function

        ''' <summary>
        ''' Créer une instance "pleine" de collection avec des données provenant d'une requête SQL.
        ''' </summary>
        ''' <param name="queryResult">La requête SQL résultant en une collection de <see cref="Paiement"/>.</param>
        ''' <returns>Un objet <see cref="PaiementCollection"/> rempli avec des données de la base.</returns>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of Paiement)) As PaiementCollection
            ' Fills from the given sequence through the base class, with no database access.
            Dim colObj As PaiementCollection = NewInstance()
            colObj.InitializeCollection(queryResult)
            Return colObj
        End Function

        ''' <summary>
        ''' Charger tous les paiements liés à une <see cref="Facture"/>.
        ''' </summary>
        ''' <param name="fact">La <see cref="Facture"/> concernée.</param>
        ''' <returns>Les éléments chargés.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="fact"/> est invalide (i.e. pas d'ID).</remarks>
        Public Shared Function Load(fact As Facture) As PaiementCollection
            ' Without a handler, no processing events are forwarded to the caller.
            Return LoadFact(fact, Nothing)
        End Function

        ''' <summary>
        ''' Charger tous les paiements liés à une <see cref="Facture"/> et connexion à des event de gestion de DB.
        ''' </summary>
        ''' <param name="fact">La <see cref="Facture"/> concernée.</param>
        ''' <returns>Les éléments chargés.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="fact"/> est invalide (i.e. pas d'ID).</remarks>
        Public Shared Function Load(fact As Facture, handler As EventHandler(Of DataProcessingEventArgs)) As PaiementCollection
            Return LoadFact(fact, handler)
        End Function

        ''' <summary>
        ''' Charger tous les paiements validés non répartis selon un bordereau.
        ''' </summary>
        ''' <param name="typeValidation">Le type de validation qui doit être renseigné pour chaque entité.</param>
        ''' <param name="typCot">Le code de type de cotisation concernée.</param>
        ''' <returns>Les éléments chargés.</returns>
        Public Shared Function Load(typeValidation As String, typCot As TypeCotisation) As PaiementCollection
            Return LoadValidTypeCot(typeValidation, typCot, Nothing)
        End Function

        ''' <summary>
        ''' Charger tous les paiements validés non répartis selon un bordereau et connexion à des event de gestion de DB.
        ''' </summary>
        ''' <param name="typeValidation">Le type de validation qui doit être renseigné pour chaque entité.</param>
        ''' <param name="typCot">Le code de type de cotisation concernée.</param>
        ''' <returns>Les éléments chargés.</returns>
        Public Shared Function Load(typeValidation As String, typCot As TypeCotisation, handler As EventHandler(Of DataProcessingEventArgs)) As PaiementCollection
            Return LoadValidTypeCot(typeValidation, typCot, handler)
        End Function

        ''' <summary>
        ''' Charger tous les paiements d'un bordereau.
        ''' </summary>
        ''' <param name="bord">Le <see cref="Bordereau"/> concerné.</param>
        ''' <returns>Les éléments chargés.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="bord"/> est invalide (i.e. pas d'ID).</remarks>
        Public Shared Function Load(bord As Bordereau) As PaiementCollection
            Return LoadBord(bord, Nothing)
        End Function

        ''' <summary>
        ''' Charger tous les paiements d'un bordereau et connexion à des event de gestion de DB.
        ''' </summary>
        ''' <param name="bord">Le <see cref="Bordereau"/> concerné.</param>
        ''' <returns>Les éléments chargés.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="bord"/> est invalide (i.e. pas d'ID).</remarks>
        Public Shared Function Load(bord As Bordereau, handler As EventHandler(Of DataProcessingEventArgs)) As PaiementCollection
            Return LoadBord(bord, handler)
        End Function

        ''' <summary>
        ''' Charger tous les paiements liés à une <see cref="Facture"/>.
        ''' </summary>
        ''' <param name="fact">La <see cref="Facture"/> concernée.</param>
        ''' <param name="handler">Le gestionnaire d'events de processing de data.</param>
        ''' <returns>Les éléments chargés.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="fact"/> est invalide (i.e. pas d'ID).</remarks>
        Private Shared Function LoadFact(fact As Facture, handler As EventHandler(Of DataProcessingEventArgs)) As PaiementCollection
            ' A null invoice throws. An invoice without an id gives Nothing rather than an empty
            ' collection, so callers must test for Nothing.
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))

            ' Si l'objet n'a pas de ID -> retourner Nothing
            If fact.IdFacture <= 0 Then Return Nothing

            ' Créer un worker de DB
            Dim dtWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            ' Lecture des paiements via l'ID de la facture
            Dim colObj As PaiementCollection = NewInstance()
            ' Events are connected before the read so the handler sees GetDataTable's progress.
            ' They are disconnected after it whatever the result.
            ConnectDataProcessingEvents(colObj, dtWorker, handler)
            Dim dt As DataTable = dtWorker.GetDataTable(handler,
                                                        CommandType.StoredProcedure,
                                                        "dbo.sp_getcol_FAC_PAIEMENT_Facture",
                                                        {New SqlParameter("@CdFacture", fact.IdFacture)})

            ' Remplir les objets depuis la table lue
            If dt Is Nothing Then
                ' Nothing is returned when no table comes back, which is distinct from a table
                ' with no rows.
                colObj = Nothing
            Else
                colObj.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(colObj, dtWorker, handler)

            Return colObj
        End Function

        ''' <summary>
        ''' Charger tous les paiements validés pour un type de validation et de cotisations donnés et non répartis selon un bordereau.
        ''' </summary>
        ''' <param name="typeValidation">Le type de validation qui doit être renseigné pour chaque entité.</param>
        ''' <param name="typCot">Le code de type de cotisation concernée.</param>
        ''' <param name="handler">Le gestionnaire d'events de processing de data.</param>
        ''' <returns>Les éléments chargés.</returns>
        Private Shared Function LoadValidTypeCot(typeValidation As String, typCot As TypeCotisation, handler As EventHandler(Of DataProcessingEventArgs)) As PaiementCollection
            ' Only typCot is checked; typeValidation is passed to the procedure as given.
            ArgumentNullException.ThrowIfNull(typCot, NameOf(typCot))

            ' Si l'objet n'a pas de ID -> retourner Nothing
            If typCot.IdTypeCotisation <= 0 Then Return Nothing

            ' Créer un worker de DB
            Dim dtWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            ' Lecture des Paiements dont la validation est renseignée et non encore liés à un bordereau
            Dim colObj As PaiementCollection = NewInstance()
            ConnectDataProcessingEvents(colObj, dtWorker, handler)
            ' These are validated payments of this type that are not yet on a slip, i.e. the
            ' candidates for a new Bordereau.
            Dim dt As DataTable = dtWorker.GetDataTable(handler,
                                                        CommandType.StoredProcedure,
                                                        "dbo.sp_getcol_FAC_PAIEMENT_ValideForBordereau",
                                                        {New SqlParameter("@CdTypeValidation", typeValidation),
                                                         New SqlParameter("@CdTypeCotisation", typCot.IdTypeCotisation)})

            ' Remplir les objets depuis la table lue
            If dt Is Nothing Then
                colObj = Nothing
            Else
                colObj.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(colObj, dtWorker, handler)

            Return colObj
        End Function

        ''' <summary>
        ''' Charger tous les paiements d'un bordereau donné.
        ''' </summary>
        ''' <param name="bord">Le <see cref="Bordereau"/> concerné.</param>
        ''' <param name="handler">Le gestionnaire d'events de processing de data.</param>
        ''' <returns>Les éléments chargés.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="bord"/> est invalide (i.e. pas d'ID).</remarks>
        Private Shared Function LoadBord(bord As Bordereau, handler As EventHandler(Of DataProcessingEventArgs)) As PaiementCollection
            ' The same rule as the invoice load applies: a null slip throws, and a slip without an
            ' id gives Nothing.
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))

            ' Si l'objet n'a pas de ID -> retourner Nothing
            If bord.IdBordereau <= 0 Then Return Nothing

            ' Créer un worker de DB
            Dim dtWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            ' Lecture des paiements via l'ID du bordereau
            Dim colObj As PaiementCollection = NewInstance()
            ConnectDataProcessingEvents(colObj, dtWorker, handler)
            Dim dt As DataTable = dtWorker.GetDataTable(handler,
                                                        CommandType.StoredProcedure,
                                                        "dbo.sp_getcol_FAC_PAIEMENT_Bordereau",
                                                        {New SqlParameter("@CdBordereau", bord.IdBordereau)})

            ' Remplir les objets depuis la table lue
            If dt Is Nothing Then
                colObj = Nothing
            Else
                colObj.Fill(True, False, dt)
            End If
            DisconnectDataProcessingEvents(colObj, dtWorker, handler)

            Return colObj
        End Function
#End Region

    End Class

End Namespace
