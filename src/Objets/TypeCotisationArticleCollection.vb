Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Articles facturés par un type de cotisation, avec les indicateurs des options qu'ils couvrent
    ''' (un indicateur est vrai dès qu'un article a l'un des modes de décompte de l'option).
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TypeCotisationArticleCollection
        Inherits BaseUpdatableDataEntityCollection(Of TypeCotisationArticle)

#Region "Constructeurs"

        ''' <summary>
        ''' Private: instances come from NewInstance or Load.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' A new worker for each use, as for the single article.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Vrai quand un article actif a l'un des modes de décompte donnés.
        ''' </summary>
        Private Function HasModeDecompte(ParamArray modes As String()) As Boolean
            ' Only ActiveItems are searched, and the match is ordinal on CodeModeDecompte, trimmed
            ' at load. An empty collection, or no matching active article, gives False. For
            ' example, one active article in "SQRE" makes HasRemiseNotificationElectronique True.
            Return Me.ActiveItems.Any(Function(a) modes.Contains(a.CodeModeDecompte))
        End Function

        Public ReadOnly Property HasRemiseNotificationElectronique As Boolean
            Get
                ' True when either of the two codes is present.
                Return HasModeDecompte("LBRE", "SQRE")
            End Get
        End Property

        Public ReadOnly Property HasRemboursementBouclesN98 As Boolean
            Get
                Return HasModeDecompte("REBO")
            End Get
        End Property

        Public ReadOnly Property HasForfaitNotificationElectronique As Boolean
            Get
                Return HasModeDecompte("FIEL")
            End Get
        End Property

        Public ReadOnly Property HasCotisationCpb As Boolean
            Get
                Return HasModeDecompte("FICP")
            End Get
        End Property

        Public ReadOnly Property HasDocumentCirculationOC As Boolean
            Get
                Return HasModeDecompte("DOOC")
            End Get
        End Property

        Public ReadOnly Property HasForfaitElevageVolaille As Boolean
            Get
                Return HasModeDecompte("FIVO")
            End Get
        End Property

        Public ReadOnly Property HasDetailVolaille As Boolean
            Get
                Return HasModeDecompte("CVOV")
            End Get
        End Property

        Public ReadOnly Property HasFactBouclesN10 As Boolean
            Get
                ' True when any of the three codes is present; the same pattern applies to the
                ' next flag.
                Return HasModeDecompte("BN10", "N10H", "N10F")
            End Get
        End Property

        Public ReadOnly Property HasFactBouclesR2Elec As Boolean
            Get
                Return HasModeDecompte("BR2E", "R2EH", "R2EF")
            End Get
        End Property

        Public ReadOnly Property HasFactCaisseCoupDurVolailles As Boolean
            Get
                Return HasModeDecompte("CDVO")
            End Get
        End Property

        Public ReadOnly Property HasFactMouvements As Boolean
            Get
                Return HasModeDecompte("SMVT")
            End Get
        End Property

        Public ReadOnly Property HasFactBouclesNaisBovin As Boolean
            Get
                Return HasModeDecompte("BNAI")
            End Get
        End Property

        Public ReadOnly Property HasFactBouclesR2 As Boolean
            Get
                Return HasModeDecompte("BREB")
            End Get
        End Property

        Public ReadOnly Property HasFactBouclesN98 As Boolean
            Get
                Return HasModeDecompte("BN98")
            End Get
        End Property

        Public ReadOnly Property HasFactBouclesR2Conv As Boolean
            Get
                Return HasModeDecompte("BR2C")
            End Get
        End Property

        Public ReadOnly Property HasFactVeauxCPB As Boolean
            Get
                Return HasModeDecompte("VXCP")
            End Get
        End Property

        ''' <summary>
        ''' Vrai quand un article actif est facultatif.
        ''' </summary>
        Public ReadOnly Property HasArticleFacultatif As Boolean
            Get
                ' Looks at Facultatif only, whatever FacultatifActiveDefaut says.
                Return Me.ActiveItems.Any(Function(a) a.Facultatif)
            End Get
        End Property

#End Region

#Region "Méthodes statiques"

        Public Shared Function NewInstance() As TypeCotisationArticleCollection
            Return New TypeCotisationArticleCollection()
        End Function

        Public Shared Function NewInstance(queryResult As IEnumerable(Of TypeCotisationArticle)) As TypeCotisationArticleCollection
            Dim oColl As TypeCotisationArticleCollection = NewInstance()
            ' The base InitializeCollection fills the new collection from the given sequence.
            oColl.InitializeCollection(queryResult)
            Return oColl
        End Function

        ''' <summary>
        ''' Articles d'un type de cotisation ; Nothing pour un type absent ou pas encore enregistré.
        ''' </summary>
        Public Shared Function Load(typeCot As TypeCotisation) As TypeCotisationArticleCollection
            Return Load(typeCot, Nothing)
        End Function

        Public Shared Function Load(typeCot As TypeCotisation, handler As EventHandler(Of DataProcessingEventArgs)) As TypeCotisationArticleCollection
            ' A missing type or one with no id yet (0 or below) gives Nothing without a query, not
            ' an empty collection.
            If typeCot Is Nothing OrElse typeCot.IdTypeCotisation <= 0 Then Return Nothing

            Dim oWork As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
            Dim oColl As TypeCotisationArticleCollection = NewInstance()

            ' The handler is connected to the collection and the worker before the query, and is
            ' also passed to GetDataTable so it hears the read's progress.
            ConnectDataProcessingEvents(oColl, oWork, handler)
            Dim dt As DataTable = oWork.GetDataTable(handler,
                                                     CommandType.StoredProcedure,
                                                     "dbo.sp_getcol_FAC_TYPE_COTISATION_ARTICLE",
                                                     New SqlParameter("@CdTypeCotisation", typeCot.IdTypeCotisation))
            ' A Nothing table makes the whole result Nothing, so a caller can tell a failed read
            ' from a type with no article, which gives an empty collection.
            If dt Is Nothing Then
                oColl = Nothing
            Else
                oColl.Fill(True, False, dt)
            End If
            ' Runs on both branches, so the handler is disconnected whether the read failed or
            ' not.
            DisconnectDataProcessingEvents(oColl, oWork, handler)
            Return oColl
        End Function

#End Region

    End Class

End Namespace
