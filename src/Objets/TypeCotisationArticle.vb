Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Article facturé par un type de cotisation : son mode de décompte (LB, CVOB, FIEL...), son
    ''' tarif, la quantité fixe facturée et son caractère facultatif.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TypeCotisationArticle
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
        Implements GallaTor.Objets.Core.ICopyable(Of TypeCotisationArticle)

#Region "Constantes"

        ''' <summary>
        ''' Modes de décompte de C.V.O (cotisations interprofessionnelles et leurs forfaits et circuits).
        ''' </summary>
        Private Shared ReadOnly ModesDecompteCvo As String() = {"CVOB", "CVOO", "CVOC", "CVOV", "FIBF", "FIRT", "FIOF", "CIOR", "CIOE", "CICR", "CICE"}

#End Region

#Region "Champs"

        ' Aucun initialiseur de champ : le constructeur de base remplit l'entité depuis la ligne de
        ' données avant que les initialiseurs ne s'exécutent.
        Private _CdTypeCotisation As Integer
        ''' <summary>
        ''' Only the code in _CdTypeCotisation goes through serialization, not the parent object.
        ''' After a round trip, the TypeCotisation getter reloads the parent from that code on first
        ''' read.
        ''' </summary>
        <NonSerialized()>
        Private _TypeCotisation As TypeCotisation
        ''' <summary>
        ''' Read trimmed from the row, and replaced by an empty string wherever Nothing could come
        ''' in, so ModeDecompte and the serializer see a string.
        ''' </summary>
        Private _ModeDecompte As String
        ''' <summary>
        ''' Code 0 means no tariff: the lazy TarifArticle getter only queries the database when this
        ''' code is above 0.
        ''' </summary>
        Private _CdTarifArticle As Integer
        ''' <summary>
        ''' Like the parent type, the tariff object is not serialized and is rebuilt from
        ''' _CdTarifArticle on the next read of TarifArticle.
        ''' </summary>
        <NonSerialized()>
        Private _TarifArticle As TarifArticle
        ''' <summary>
        ''' Zero when the database column is null.
        ''' </summary>
        Private _QuantiteFixe As Decimal
        Private _Facultatif As Boolean
        ''' <summary>
        ''' Stored, saved and serialized apart from _Facultatif: nothing in this class ties the two
        ''' flags together.
        ''' </summary>
        Private _FacultatifActiveDefaut As Boolean

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Nouvel article, sans type de cotisation.
        ''' </summary>
        Public Sub New()
            ' Same four access rules as the data-row constructor, so an article built in code and
            ' one loaded from the database carry the same rules.
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule)
            ' An article built in code starts with an empty mode rather than Nothing, matching
            ' what ModeDecompte returns and what the serializer writes.
            _ModeDecompte = String.Empty
        End Sub

        ''' <summary>
        ''' Nouvel article d'un type de cotisation.
        ''' </summary>
        Public Sub New(typeCot As TypeCotisation)
            ' VB requires the chained constructor call to be the first statement, so the null
            ' check can only come after it.
            Me.New()
            ArgumentNullException.ThrowIfNull(typeCot, NameOf(typeCot))
            _TypeCotisation = typeCot
            _CdTypeCotisation = typeCot.IdTypeCotisation
            ' The article takes its parent's organism code so that the @CdOrganisme sent on save
            ' matches the type it belongs to.
            MyBase.CodeOrganisme = typeCot.CodeOrganisme
        End Sub

        ''' <summary>
        ''' Used by Load with row position 1. The base constructor receives the row and fills the
        ''' entity through FillEntityFromDataRow.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Adds nothing to the base; the article's own fields travel through
        ''' InternalSerializeOwnedData and InternalDeserializeOwnedData.
        ''' </summary>
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Sérialisation et copie"

        ''' <summary>
        ''' The fields are written after the base data in a fixed order with fixed types.
        ''' InternalDeserializeOwnedData must read them back in exactly the same order, so a new
        ''' field has to be added at the same place in both. Only the codes of the parent and of the
        ''' tariff are written, never the objects.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_CdTypeCotisation)
            ' A Nothing mode goes out as an empty string, so the read side never gets Nothing
            ' back.
            writer.WriteOptimized(If(_ModeDecompte, String.Empty))
            writer.WriteOptimized(_CdTarifArticle)
            writer.WriteOptimized(_QuantiteFixe)
            writer.Write(_Facultatif)
            writer.Write(_FacultatifActiveDefaut)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            ' Same order and types as the writer: optimized Int32, String, Int32, Decimal, then
            ' two plain Booleans.
            With reader
                _CdTypeCotisation = .ReadOptimizedInt32()
                _ModeDecompte = .ReadOptimizedString()
                _CdTarifArticle = .ReadOptimizedInt32()
                _QuantiteFixe = .ReadOptimizedDecimal()
                _Facultatif = .ReadBoolean()
                _FacultatifActiveDefaut = .ReadBoolean()
            End With
        End Sub

        ''' <summary>
        ''' Whatever the base CopyCore builds is cast to this type; any other type there would raise
        ''' InvalidCastException.
        ''' </summary>
        Public Function Copy() As TypeCotisationArticle Implements GallaTor.Objets.Core.ICopyable(Of TypeCotisationArticle).Copy
            Return DirectCast(CopyCore(), TypeCotisationArticle)
        End Function

#End Region

#Region "Accès aux données"

        ''' <summary>
        ''' Re-reads the row through the same procedure as Load, keyed by the current primary key;
        ''' an unsaved article asks for id 0.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(IdTypeCotisationArticle)
            End Get
        End Property

        ''' <summary>
        ''' Each call gives a new worker instance; nothing is kept between saves.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Colonnes : IdTypeCotisationArticle, CdTypeCotisation, CdOrganisme, ModeDecompte,
        ''' CdTarifArticle, QuantiteFixe, Facultatif, FacultatifActiveDefaut.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key is kept by the base entity; IdTypeCotisationArticle reads it back.
            Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdTypeCotisationArticle")))
            _CdTypeCotisation = CInt(dRow("CdTypeCotisation"))
            ' The cached parent is dropped so the lazy getter loads the one matching the freshly
            ' read code, not an object from before a reload.
            _TypeCotisation = Nothing
            MyBase.CodeOrganisme = dRow("CdOrganisme").ToString()
            ' Surrounding spaces are trimmed because ModeDecompteEstCvo and the collection's flags
            ' compare codes ordinally. For example, "LB  " would match nothing where "LB" is
            ' expected.
            _ModeDecompte = dRow("ModeDecompte").ToString().Trim()
            _CdTarifArticle = CInt(dRow("CdTarifArticle"))
            ' Dropped for the same reason as the parent: the next TarifArticle read loads the
            ' tariff for the new code.
            _TarifArticle = Nothing
            _QuantiteFixe = If(dRow.IsNull("QuantiteFixe"), Decimal.Zero, CDec(dRow("QuantiteFixe")))
            _Facultatif = CBool(dRow("Facultatif"))
            _FacultatifActiveDefaut = CBool(dRow("FacultatifActiveDefaut"))
        End Sub

        ''' <summary>
        ''' Enregistre l'article par dbo.Action_FAC_TYPE_COTISATION_ARTICLE (@MODE A, U ou D).
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The declared sizes give the shape of the procedure's arguments: one-character mode,
            ' 5-character organism code, mode of decompte up to 4 characters, and a quantity of 18
            ' digits with 4 decimals.
            Dim parMode As New SqlParameter With {.ParameterName = "@MODE", .SqlDbType = SqlDbType.Char, .Size = 1}
            Dim parId As New SqlParameter With {.ParameterName = "@IdTypeCotisationArticle", .SqlDbType = SqlDbType.Int}
            Dim parTypeCot As New SqlParameter With {.ParameterName = "@CdTypeCotisation", .SqlDbType = SqlDbType.Int}
            Dim parOrga As New SqlParameter With {.ParameterName = "@CdOrganisme", .SqlDbType = SqlDbType.Char, .Size = 5}
            Dim parModeDecompte As New SqlParameter With {.ParameterName = "@ModeDecompte", .SqlDbType = SqlDbType.VarChar, .Size = 4}
            Dim parTarif As New SqlParameter With {.ParameterName = "@CdTarifArticle", .SqlDbType = SqlDbType.Int}
            Dim parQte As New SqlParameter With {.ParameterName = "@QuantiteFixe", .SqlDbType = SqlDbType.Decimal, .Precision = 18, .Scale = 4}
            Dim parFac As New SqlParameter With {.ParameterName = "@Facultatif", .SqlDbType = SqlDbType.Bit}
            Dim parFacDef As New SqlParameter With {.ParameterName = "@FacultatifActiveDefaut", .SqlDbType = SqlDbType.Bit}

            parMode.Value = FillParameter(mode)
            ' On an insert ("A") the id goes as DBNull, since the article has none yet. On "U" and
            ' "D" the current key is sent.
            parId.Value = If(mode = "A", CObj(DBNull.Value), CObj(IdTypeCotisationArticle))
            ' Goes through CodeTypeCotisation rather than the field, so the id is read live from
            ' an attached parent. An article attached before its parent's own insert still saves
            ' with the parent's new id.
            parTypeCot.Value = CodeTypeCotisation
            parOrga.Value = FillParameter(CodeOrganisme)
            parModeDecompte.Value = FillParameter(_ModeDecompte)
            ' Same live lookup for the tariff when a tariff object is attached.
            parTarif.Value = CodeTarifArticle
            parQte.Value = _QuantiteFixe
            parFac.Value = _Facultatif
            parFacDef.Value = _FacultatifActiveDefaut

            ' The base ProcessEntityWithUpdateResults turns the action result into the Boolean
            ' returned here.
            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_TYPE_COTISATION_ARTICLE",
                                              parMode, parId, parTypeCot, parOrga, parModeDecompte, parTarif, parQte, parFac, parFacDef)
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Article d'un type de cotisation"
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' Type code and mode separated by a slash, e.g. type 12 with mode CVOB gives
                ' "12/CVOB"; invariant culture keeps the number free of group separators.
                Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}/{1}", CodeTypeCotisation, _ModeDecompte)
            End Get
        End Property

#End Region

#Region "Propriétés"

        Public ReadOnly Property IdTypeCotisationArticle As Integer
            Get
                Dim key As Object = DatabasePrimaryKeyValue
                ' 0 stands for "no key yet": an article not yet inserted, or whose key is DBNull.
                If key Is Nothing OrElse TypeOf key Is DBNull Then Return 0
                Return CInt(key)
            End Get
        End Property

        Public ReadOnly Property CodeTypeCotisation As Integer
            Get
                ' An attached parent wins over the stored code, so a parent's id that changes
                ' after attachment is seen here.
                If _TypeCotisation IsNot Nothing Then Return _TypeCotisation.IdTypeCotisation
                Return _CdTypeCotisation
            End Get
        End Property

        ''' <summary>
        ''' Type de cotisation de l'article (le type parent le renseigne avant d'enregistrer ses articles).
        ''' </summary>
        Public Property TypeCotisation As TypeCotisation
            Get
                ' Loaded only once and only for a positive code; a code of 0 gives Nothing without
                ' a query. If the lookup gives Nothing, the next read queries again.
                If _TypeCotisation Is Nothing AndAlso _CdTypeCotisation > 0 Then
                    _TypeCotisation = Lordaren.Facturation.Objets.TypeCotisation.GetTypeCotisation(_CdTypeCotisation)
                End If
                Return _TypeCotisation
            End Get
            Set(value As TypeCotisation)
                ' Reference comparison: assigning the same instance raises no events, but another
                ' instance with the same id counts as a change.
                If Not Object.ReferenceEquals(_TypeCotisation, value) Then
                    ' CodeTypeCotisation is named too because it derives from the parent.
                    OnPropertyChanging("TypeCotisation", "CodeTypeCotisation")
                    _TypeCotisation = value
                    _CdTypeCotisation = If(value Is Nothing, 0, value.IdTypeCotisation)
                    ' The organism code only follows a parent that is set; assigning Nothing keeps
                    ' the previous organism code and sets the code to 0.
                    If value IsNot Nothing Then MyBase.CodeOrganisme = value.CodeOrganisme
                    OnPropertyChanged("TypeCotisation", "CodeTypeCotisation")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Code du mode de décompte de l'article (LB, CVOB, FIEL...).
        ''' </summary>
        Public Property ModeDecompte As String
            Get
                Return If(_ModeDecompte, String.Empty)
            End Get
            Set(value As String)
                ' Nothing is treated as empty, so setting Nothing on an empty mode raises no
                ' change.
                If value Is Nothing Then value = String.Empty
                ' Ordinal, case-sensitive comparison: "cvob" is a different mode from "CVOB" and
                ' is not in ModesDecompteCvo.
                If Not String.Equals(_ModeDecompte, value, StringComparison.Ordinal) Then
                    ' The two derived properties are named as well, since both change with the
                    ' mode.
                    OnPropertyChanging("ModeDecompte", "CodeModeDecompte", "ModeDecompteEstCvo")
                    _ModeDecompte = value
                    OnPropertyChanged("ModeDecompte", "CodeModeDecompte", "ModeDecompteEstCvo")
                End If
            End Set
        End Property

        Public ReadOnly Property CodeModeDecompte As String
            Get
                ' The collection's mode flags match on this name.
                Return ModeDecompte
            End Get
        End Property

        ''' <summary>
        ''' Vrai pour un mode de décompte de C.V.O, ou un article dont le tarif est une C.V.O.
        ''' </summary>
        Public ReadOnly Property ModeDecompteEstCvo As Boolean
            Get
                ' The mode list is checked first. "CVOB" gives True without touching the tariff.
                ' For "LB", TarifArticle is read, which may load the tariff from the database when
                ' its code is above 0, and the result is then that tariff's IsCvo.
                Return ModesDecompteCvo.Contains(ModeDecompte) OrElse (TarifArticle IsNot Nothing AndAlso TarifArticle.IsCvo)
            End Get
        End Property

        Public Property TarifArticle As TarifArticle
            Get
                ' Same lazy load as the parent type: only for a positive code, retried while the
                ' lookup gives Nothing.
                If _TarifArticle Is Nothing AndAlso _CdTarifArticle > 0 Then
                    _TarifArticle = Lordaren.Facturation.Objets.TarifArticle.GetTarifArticle(_CdTarifArticle)
                End If
                Return _TarifArticle
            End Get
            Set(value As TarifArticle)
                ' The second condition covers a tariff never loaded. With code 5 and no cached
                ' object, assigning Nothing compares equal (Nothing with Nothing) but must still
                ' clear the code to 0.
                If Not Object.Equals(_TarifArticle, value) OrElse (value Is Nothing AndAlso _CdTarifArticle <> 0) Then
                    OnPropertyChanging("TarifArticle", "CodeTarifArticle")
                    _TarifArticle = value
                    _CdTarifArticle = If(value Is Nothing, 0, value.IdTarifArticle)
                    OnPropertyChanged("TarifArticle", "CodeTarifArticle")
                End If
            End Set
        End Property

        Public ReadOnly Property CodeTarifArticle As Integer
            Get
                ' An attached tariff's id wins over the stored code, as for the parent type.
                If _TarifArticle IsNot Nothing Then Return _TarifArticle.IdTarifArticle
                Return _CdTarifArticle
            End Get
        End Property

        ''' <summary>
        ''' Quantité facturée d'office pour cet article.
        ''' </summary>
        Public Property QuantiteFixe As Decimal
            Get
                Return _QuantiteFixe
            End Get
            Set(value As Decimal)
                ' Decimal comparison ignores scale: 1.0 and 1.00 are equal and raise no change.
                If _QuantiteFixe <> value Then
                    OnPropertyChanging("QuantiteFixe")
                    _QuantiteFixe = value
                    OnPropertyChanged("QuantiteFixe")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Article facultatif : le cotisant peut choisir de ne pas le payer.
        ''' </summary>
        Public Property Facultatif As Boolean
            Get
                Return _Facultatif
            End Get
            Set(value As Boolean)
                If _Facultatif <> value Then
                    OnPropertyChanging("Facultatif")
                    _Facultatif = value
                    OnPropertyChanged("Facultatif")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Un article facultatif est sélectionné par défaut.
        ''' </summary>
        Public Property FacultatifActiveDefaut As Boolean
            Get
                Return _FacultatifActiveDefaut
            End Get
            Set(value As Boolean)
                If _FacultatifActiveDefaut <> value Then
                    OnPropertyChanging("FacultatifActiveDefaut")
                    _FacultatifActiveDefaut = value
                    OnPropertyChanged("FacultatifActiveDefaut")
                End If
            End Set
        End Property

#End Region

#Region "Méthodes partagées"

        ''' <summary>
        ''' Shared by Load and ReloadDataRow so both read the article through the same procedure.
        ''' </summary>
        Private Shared Function ReadData(idTypeCotisationArticle As Integer) As DataRow
            Return NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                                       "dbo.sp_get_FAC_TYPE_COTISATION_ARTICLE",
                                                                       New SqlParameter("@IdTypeCotisationArticle", idTypeCotisationArticle))
        End Function

        ''' <summary>
        ''' Charge un article de type de cotisation ; Nothing pour un identifiant nul ou inconnu.
        ''' </summary>
        Public Shared Function Load(idTypeCotisationArticle As Integer) As TypeCotisationArticle
            ' An id of 0 or below gives Nothing without touching the database.
            If idTypeCotisationArticle <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadData(idTypeCotisationArticle)
            ' Nothing when the procedure returns no row, i.e. an unknown id.
            If dRow Is Nothing Then Return Nothing
            Return New TypeCotisationArticle(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
