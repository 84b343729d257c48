Imports System.Runtime.CompilerServices
Imports Microsoft.Data.SqlClient

Imports Lordaren.Extensionsdotnet
Imports Lordaren.Core.Data

Imports GallaTor.Cultures
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.LinqHelpers
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.Objets.Interfaces
Imports GallaTor.Data.Data_OpenFile
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core

Namespace Objets
''' <summary>
''' Classe contenant les informations concernant un mouvement de document de circulation.
''' </summary>
Public NotInheritable Class MvtDocCirc
    Inherits BaseMvtDocCirc

#Region "Constructeurs"
    ''' <summary>
    ''' Initialise un nouveau mouvement de document de circulation.
    ''' </summary>
    Public Sub New()
        ' Parameterless construction is left entirely to the base class; this type declares no
        ' fields of its own.
        Call MyBase.New()

    End Sub

    ''' <summary>
    ''' Initialise un nouveau mouvement de document de circulation <i>via</i> un enregistrement de
    ''' la base de données.
    ''' </summary>
    ''' <param name="dRow">Enregistrement contenant les données du mouvement de document de
    ''' circulation.</param>
    ''' <param name="rowPosition">Position de la ligne dans le résultat de la requête.</param>
    Private Sub New(ByVal dRow As DataRow,
                    ByVal rowPosition As Integer)
        ' Private so that rows are only turned into entities through Load, which has already
        ' checked the id and the row.
        Call MyBase.New(dRow, rowPosition)

    End Sub
#End Region

#Region "Implémentations de la classe BaseMvtDocCirc"
    ''' <summary>
    ''' Lire au niveau de la base de données le mouvement de document de circulation, puis rend la
    ''' ligne de donnée correspondante.
    ''' </summary>
    ''' <value>Ligne de donnée.</value>
    ''' <remarks>
    ''' Doit recharger tous les champs nécessaires au bon fonctionnement de la classe.
    ''' </remarks>
    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
        Get
            ' Re-reads by UniqueId. When the record no longer exists, ReadData returns Nothing
            ' rather than throwing.
            Return ReadData(Me.UniqueId)
        End Get
    End Property

    ''' <summary>
    ''' Instance de accès aux données à partir de laquelle les mises à jour d'une entité de cette
    ''' classe sont accessibles.
    ''' </summary>
    ''' <value>Instance de <see cref="NewLordarenDataWorker"/></value>
    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
        Get
            ' Every call hands out a new worker instance from the same factory used for reads.
            Return Data.NewInterServicesDataWorker.NewInstance()
        End Get
    End Property

    ''' <summary>
    ''' Remplit l'enregistrement donné en paramètre avec les valeurs issues de la ligne de données
    ''' donnée, à la position donnée, à l'aide de la collection de propriétés.
    ''' </summary>
    ''' <param name="dRow">Ligne de données.</param>
    ''' <param name="rowPosition">Position de la ligne de données dans le jeu de données ou dans la
    ''' collection collection.</param>
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow,
                                                  ByVal rowPosition As Integer)
        ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

        ' The key is set before the base fill, so the entity already carries its database key
        ' while the remaining columns are copied. CInt throws if IdMvtDocCirc is NULL or missing,
        ' and then nothing else is filled.
        Call Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdMvtDocCirc")))
        ' The base class fills all the other columns, so new columns belong there, not here.
        Call MyBase.FillEntityFromDataRow(dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Valider l'objet.
    ''' </summary>
    ''' <param name="e">Données de l'événement à traiter.</param>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))

        ' Base checks run first. This method only ever sets Validated to False, never back to
        ' True, so a failure reported by the base is kept even when every check below passes.
        Call MyBase.OnValidating(e)

        ' A row marked for deletion skips all input checks, so incomplete data can never block its
        ' removal.
        If (Me.DataState <> DataState.Deleted) Then
#Region "Controles de saisie"
            ' Zero and negative counts are both rejected. Each check exits on its first failure,
            ' so the user gets one warning per validation attempt.
            If Me.NombreDocuments <= 0 Then
                Call UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete,
                                                "Le nombre de documents de circulation doit sup" _
                                                & "érieur à zéro !")

                e.Validated = False
                Exit Sub
            End If

            ' This must stay ahead of the Select Case, which reads TypeOperation.ValRef and would
            ' fail on Nothing.
            If (Me.TypeOperation Is Nothing) Then
                Call UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete,
                                                "Le type d'opération doit être défini !")

                e.Validated = False
                Exit Sub
            End If

            ' Date.MinValue is the marker for a date that was never entered.
            If (Me.DateOperation = Date.MinValue) Then
                Call UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete,
                                                "La date de l'opération doit être définie !")

                e.Validated = False
                Exit Sub
            End If

            ' Rules per operation code. A: no third party. D: no adding, third party required. E:
            ' no adding, no third party. L: no removal, no third party. R: no removal, third party
            ' required. Any other code, including a lower-case one under the default binary
            ' comparison, falls into Case Else.
            Select Case Me.TypeOperation.ValRef
                Case "A" ' Ajustement
                    ' A third party that is set but not IsValid counts as absent here, so it does
                    ' not trigger this rejection.
                    If (Me.NumeroTiers IsNot Nothing) AndAlso (Me.NumeroTiers.IsValid) Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Aucun tiers ne doit être fourni pour le" _
                                                        & " type d'opération 'Ajustement' !")

                        e.Validated = False
                        Exit Sub
                    End If

                Case "D" 'Distribution éleveurs
                    ' A distribution only takes documents out of stock, so the adding mode is
                    ' refused.
                    If Me.ModeAjout Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Il n'est pas possible d'ajouter des" _
                                                        & " documents au stock avec le type" _
                                                        & " d'opération 'Distribution" _
                                                        & " éleveur' !")

                        e.Validated = False
                        Exit Sub
                    End If

                    ' Both Nothing and an invalid third party are treated as missing.
                    If (Me.NumeroTiers Is Nothing) OrElse (Me.NumeroTiers.IsValid = False) Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete,
                                                        "Un tiers doit être renseigné pour le ty" _
                                                        & "pe d'opération 'Distribution éleveur'" _
                                                        & " !")

                        e.Validated = False
                        Exit Sub
                    End If

                Case "E" 'Dépannage autre EDE
                    If Me.ModeAjout Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Il n'est pas possible d'ajouter des" _
                                                        & " documents au stock avec le type d'op" _
                                                        & "ération 'Dépannage autre EDE' !")

                        e.Validated = False
                        Exit Sub
                    End If

                    If (Me.NumeroTiers IsNot Nothing) AndAlso (Me.NumeroTiers.IsValid) Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Aucun tiers ne doit être fourni pour le" _
                                                        & " type d'opération 'Dépannage autre EDE'" _
                                                        & " !")

                        e.Validated = False
                        Exit Sub
                    End If

                Case "L" 'Livraison de l'imprimeur
                    ' A printer delivery only brings documents into stock, so the removal mode is
                    ' refused.
                    If Me.ModeRetrait Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Il n'est pas possible de retirer des doc" _
                                                        & "uments du stock avec le type d'opéra" _
                                                        & "tion 'Livraison de l''imprimeur' !")

                        e.Validated = False
                        Exit Sub
                    End If

                    If (Me.NumeroTiers IsNot Nothing) AndAlso (Me.NumeroTiers.IsValid) Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Aucun tiers ne doit être fourni pour le" _
                                                        & " type d'opération 'Livraison de l''imp" _
                                                        & "rimeur' !")

                        e.Validated = False
                        Exit Sub
                    End If

                Case "R" 'Reprise éleveur
                    ' Taking documents back from a breeder only adds to stock, so the removal mode
                    ' is refused.
                    If Me.ModeRetrait Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                        "Il n'est pas possible de retirer des doc" _
                                                        & "uments du stock avec le type d'opéra" _
                                                        & "tion 'Reprise éleveur' !")

                        e.Validated = False
                        Exit Sub
                    End If

                    If (Me.NumeroTiers Is Nothing) OrElse (Me.NumeroTiers.IsValid = False) Then
                        Call UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete,
                                                        "Un tiers doit être renseigné pour le ty" _
                                                        & "pe d'opération 'Reprise éleveur' !")

                        e.Validated = False
                        Exit Sub
                    End If

                Case Else
                    ' The rejected code is passed as the {0} argument so that it appears in the
                    ' warning.
                    Call UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide,
                                                    "Le type d'opération '{0}' n'est pas val" _
                                                    & "ide !",
                                                    Me.TypeOperation.ValRef)

                    e.Validated = False
                    Exit Sub
            End Select
#End Region
        End If
    End Sub

    ''' <summary>
    ''' Identifiant à donner à cette entité.
    ''' </summary>
    ''' <value>Chaîne de caractères contenant l'identifiant de cette entité.</value>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            ' The identity string is the UniqueId in its default ToString form.
            Return Me.UniqueId.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Type de cette entité métier.
    ''' </summary>
    ''' <value>Chaîne de caractères contenant le type de cette entité.</value>
    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Mouvement de document de circulation"

        End Get
    End Property
#End Region

#Region "Accès aux données"
    ''' <summary>
    ''' Lire au niveau de la base de données les informations concernant un mouvement de
    ''' document de circulation, puis rend l'enregistrement associé.
    ''' </summary>
    ''' <param name="idMvtDocCirc">Identifiant du mouvement dont on veut charger les données.
    ''' </param>
    ''' <returns>Ligne de données ou <i>Nothing</i> si aucun enregistrement trouvé.</returns>
    Private Shared Function ReadData(ByVal idMvtDocCirc As Integer) As Global.System.Data.DataRow
        Dim dWorker As SqlServerWorker = Data.NewInterServicesDataWorker.NewInstance()
        Return dWorker.GetDataRow(CommandType.StoredProcedure,
                                  "dbo.sp_get_MVT_DOC_CIRC",
                                  New SqlParameter("@IdMvtDocCirc", idMvtDocCirc))
    End Function

    ''' <summary>
    ''' Charge et renvoie le mouvement de document de circulation associé à l'identifiant donné
    ''' s'il existe. Renvoi <i>Nothing</i> sinon.
    ''' </summary>
    ''' <param name="idMvtDocCirc">Identifiant du mouvement de document de circulation.</param>
    ''' <returns>Instance de <see cref="MvtDocCirc"/> associée à l'identifiant, ou <i>Nothing</i>
    ''' si non trouvée.</returns>
    Public Shared Function Load(ByVal idMvtDocCirc As Integer) As MvtDocCirc
        ' Zero and negative ids return Nothing without any database call.
        If (idMvtDocCirc <= 0) Then Return Nothing

        Dim dRow As DataRow = MvtDocCirc.ReadData(idMvtDocCirc)
        If (dRow Is Nothing) Then Return Nothing

        ' A single-row load always uses position 1.
        Return New MvtDocCirc(dRow, rowPosition:=1)
    End Function
#End Region

End Class


''' <summary>
''' Collection d'informations concernant un mouvement de document de circulation
''' </summary>
Public NotInheritable Class MvtDocCircCollection
    Inherits BaseUpdatableDataEntityCollection(Of MvtDocCirc)

#Region "Constructeurs"
    ''' <summary>
    ''' Initialise une nouvelle collection d'informations concernant un mouvement de
    ''' document de circulation.
    ''' </summary>
    Private Sub New()
        ' Private so that instances come only from NewInstance or Load.
        Call MyBase.New()
    End Sub
#End Region

#Region "Implémentation de la classe de base"
    ''' <summary>
    ''' Instance d'accès aux données à partir de laquelle les mises à jour d'une entité de cette
    ''' classe sont accessibles.
    ''' </summary>
    ''' <value>Instance de <see cref="NewLordarenDataWorker"/></value>
    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
        Get
            Return Data.NewInterServicesDataWorker.NewInstance()
        End Get
    End Property
#End Region

#Region "Créateurs d'instance"
    ''' <summary>
    ''' Initialise une nouvelle instance de collection d'informations concernant un mouvement de
    ''' document de circulation.
    ''' </summary>
    ''' <returns>Instance de <see cref="MvtDocCircCollection"/>.</returns>
    Public Shared Function NewInstance() As MvtDocCircCollection
        Return New MvtDocCircCollection()
    End Function

    ''' <summary>
    ''' Initialise une nouvelle instance de collection d'informations concernant un mouvement de
    ''' document de circulation.
    ''' </summary>
    ''' <param name="queryResult">Résultat d'une requête LINQ contenant des entités.</param>
    ''' <returns>Instance de <see cref="MvtDocCircCollection"/>.</returns>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of MvtDocCirc)) _
    As MvtDocCircCollection
        Dim retVal As MvtDocCircCollection = MvtDocCircCollection.NewInstance()

        ' Entities are taken from the sequence as given; the database is not queried.
        Call retVal.InitializeCollection(queryResult)

        Return retVal
    End Function
#End Region

#Region "Chargement"
    ''' <summary>
    ''' Charge la collection d'informations concernant un mouvement de document de circulation.
    ''' </summary>
    ''' <returns>Instance contenant la collection.</returns>
    Public Shared Function Load() As MvtDocCircCollection
        Return MvtDocCircCollection.InternalLoad(handler:=Nothing)
    End Function

    ''' <summary>
    ''' Charge la collection d'informations concernant un mouvement de document de circulation, en
    ''' associant le gestionnaire d'événement à la progression de chargement.
    ''' </summary>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance contenant la collection.</returns>
    Public Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
    As MvtDocCircCollection
        Return MvtDocCircCollection.InternalLoad(handler)
    End Function

    ''' <summary>
    ''' Charge la collection d'informations concernant un mouvement de document de circulation, en
    ''' associant le gestionnaire d'événement à la progression de chargement.
    ''' </summary>
    ''' <param name="handler">Gestionnaire d'événement.</param>
    ''' <returns>Instance contenant la collection.</returns>
    Private Shared Function InternalLoad(ByVal handler As EventHandler(Of DataProcessingEventArgs)) _
    As MvtDocCircCollection
        Dim dWorker = Data.NewInterServicesDataWorker.NewInstance()
        Dim retVal As MvtDocCircCollection = MvtDocCircCollection.NewInstance()

        ' The handler is wired before GetDataTable so that it receives the progress events of this
        ' load. The DisconnectDataProcessingEvents call after it undoes it.
        Call MvtDocCircCollection.ConnectDataProcessingEvents(bindable:=retVal,
                                                              worker:=dWorker,
                                                              handler:=handler)

        ' The same handler is also passed directly to the worker for the table read.
        Dim dTable As DataTable = dWorker.GetDataTable(handler, CommandType.StoredProcedure,
                                                       "dbo.sp_getcol_MVT_DOC_CIRC")

        ' A Nothing table gives a Nothing collection rather than an empty one, so callers must
        ' test for Nothing as well as for zero items.
        If (dTable Is Nothing) Then
            retVal = Nothing

        Else
            ' Every row of the procedure's result becomes one MvtDocCirc, with per-item events
            ' switched off for this bulk fill.
            Call retVal.Fill(fillInEditingMode:=True, useCallEvents:=False, dTable)

        End If

        ' This runs on both branches, so the handler is not left attached once the load returns.
        Call MvtDocCircCollection.DisconnectDataProcessingEvents(bindable:=retVal, worker:=dWorker,
                                                                 handler:=handler)

        Return retVal
    End Function
#End Region

End Class
End Namespace
