' Represents one type de cotisation as an updatable entity. It is filled from a stored-procedure
' row, edited through properties that raise change notifications, checked in OnValidating and
' written back through a single add/update/delete stored procedure. Two child collections, the
' articles and the poultry details, load lazily on first access; the DependanceUpdate overrides
' save them around the parent, so children created under a new parent are saved only once the
' parent key exists. Several setters cascade: turning an option off resets its companion value,
' and the optional-article flag recomputes the barcode version, which keeps the pairing rules of
' OnValidating met. The entity serializes its own fields in a fixed order, and a shared dictionary
' caches instances loaded by id.
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Objets

''' <summary>
''' Sealed entity class. The Serializable attribute, the SerializationInfo constructor and
''' GetObjectData support standard runtime serialization. InternalSerializeOwnedData and
''' InternalDeserializeOwnedData carry the type's own fields on the
''' SerializationWriter/SerializationReader path.
''' </summary>
<Serializable()>
Public NotInheritable Class TypeCotisation
    Inherits BaseLordarenUpdatableDataEntity
    Implements ICopyable(Of TypeCotisation)

    ''' <summary>
    ''' Creates an empty, unsaved entity with the same four RegleAutorisationEntite values as the
    ''' row constructor, so new and loaded instances carry identical rules. Fields keep their
    ''' language defaults: numbers 0, flags False, strings and references Nothing. OnValidating
    ''' rejects those defaults for the required ones.
    ''' </summary>
    Public Sub New()
        MyBase.New(RegleAutorisationEntite.Tous, RegleAutorisationEntite.Caisse, RegleAutorisationEntite.Caisse, RegleAutorisationEntite.Caisse)
    End Sub

    ''' <summary>
    ''' Used by the two Load functions, each passing rowPosition 1; the row given to the base has
    ''' the columns FillEntityFromDataRow reads.
    ''' </summary>
    Private Sub New(dRow As DataRow, rowPosition As Integer)
        MyBase.New(RegleAutorisationEntite.Tous, RegleAutorisationEntite.Caisse, RegleAutorisationEntite.Caisse, RegleAutorisationEntite.Caisse, dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Constructeur pour la sérialisation
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Private Sub New(info As SerializationInfo, context As StreamingContext)
        ' Runtime deserialization is handed entirely to the base; this class adds no
        ' SerializationInfo entries of its own.
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Permet de serialiser l'objet
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        ' Adds no fields of its own here; the type-specific fields are written by
        ' InternalSerializeOwnedData.
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Permet de serialiser les proprietes propres de l'objet (sans les objets liés)
    ''' </summary>
    ''' <param name="writer"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
        ' The write order below is a contract with InternalDeserializeOwnedData. Each value is
        ' read back at exactly this position with the matching method: WriteOptimized pairs with
        ' the ReadOptimized call of the same type, Write of a Boolean pairs with ReadBoolean, and
        ' WriteObject pairs with ReadObject. Adding, removing or reordering a field on one side
        ' only shifts every later read, so both methods must change together.
        ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
        ' Base fields go first, so the base reader consumes them before this class reads its own.
        MyBase.InternalSerializeOwnedData(writer, context)

        ' Campaign and species are written as whole objects rather than codes, so the reading side
        ' rebuilds them without a dictionary lookup.
        writer.WriteObject(_Campagne)
        writer.WriteObject(_Espece)
        writer.WriteOptimized(_CdPrestation)

        ' Each lazily loaded collection is preceded by its loaded flag. A True flag on the
        ' receiving copy keeps the Articles and DetailsCoupDurVolaille getters from reloading what
        ' was already fetched. A False flag lets the collection load on first access there.
        writer.Write(_Loaded_Articles)
        writer.WriteObject(_Articles)

        writer.Write(_Loaded_DetailsCoupDurVolaille)
        writer.WriteObject(_DetailsCoupDurVolaille)

        writer.WriteOptimized(_TauxMinRemiseNotifElectronique)
        writer.Write(_AvecRemiseNotifElectronique)
        writer.WriteOptimized(_MinNbBovins)
        writer.WriteOptimized(_MaxNbBovins)

        writer.WriteOptimized(_Libelle)
        writer.WriteObject(_ModeSelection)
        writer.WriteObject(_DepartementSelection)
        writer.WriteObject(_SousTypeCotisation)

        writer.Write(_AvecRemboursementN98)
        writer.WriteOptimized(_FranchiseRemboursementN98)
        writer.WriteOptimized(_DtRechActifOC)
        writer.Write(_OnlyActifsDtJour)
        writer.Write(_AvecForfaitNotifElec)

        writer.Write(_AvecCotisationCPB)
        writer.Write(_AvecDocCircOC)
        writer.Write(_AvecForfaitElevageVolaille)
        writer.Write(_AvecDetailVolaille)

        writer.Write(_AvecFactBouclesN10)
        writer.Write(_AvecFactBouclesR2Elec)
        writer.Write(_NbBovinsArrondi)
        writer.Write(_AvecArticleFacultatif)
        ' The barcode version enumeration is written as an optimized integer and cast back with
        ' CType on reading, so changing the enumeration's underlying values alters what earlier
        ' streams read back as.
        writer.WriteOptimized(_CodeBarreVersion)
        writer.WriteOptimized(_TitreArticleFacultatif)

        writer.WriteOptimized(_CdTypeCotisTrfAtm)
        writer.WriteOptimized(_CdOrganismePrest)

        writer.Write(_ForcerDateValeur)
        ' DateValeurForcee is a DateOnly written with its own optimized overload;
        ' ReadOptimizedDateOnly sits at the same position on the reader side.
        writer.WriteOptimized(_DateValeurForcee)
        writer.Write(_UtiliserDateMiseFacturation)

        writer.Write(_AvecCaisseCoupDurVolaille)

        ' These last six flags are read in the same order at the end of
        ' InternalDeserializeOwnedData; a new field is simplest to add after them on both sides.
        writer.Write(_AvecFactMouvements)
        writer.Write(_AvecFactBouclesNaisBov)
        writer.Write(_AvecFactBouclesR2)
        writer.Write(_AvecFactBouclesN98)
        writer.Write(_AvecFactBouclesR2Conv)
        writer.Write(_AvecFactVeauxCPB)
    End Sub

    ''' <summary>
    ''' Permet de DEserialiser les proprietes propres de l'objet (sans les objets liés)
    ''' </summary>
    ''' <param name="reader"></param>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
        ' Mirrors InternalSerializeOwnedData line for line, so any change there must be repeated
        ' here at the same position.
        ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader
            ' ReadObject returns Object, so each reference field is cast back to its declared
            ' type. A stream written in another order fails here with an invalid cast, or silently
            ' swaps values between neighbours of the same type.
            _Campagne = CType(.ReadObject(), Annee)
            _Espece = CType(.ReadObject(), RefFacturationDivers)
            _CdPrestation = .ReadOptimizedInt32

            ' Restoring the loaded flag with the collection keeps the Articles getter from
            ' replacing a deserialized collection with a fresh database load.
            _Loaded_Articles = .ReadBoolean
            _Articles = CType(.ReadObject(), TypeCotisationArticleCollection)

            _Loaded_DetailsCoupDurVolaille = .ReadBoolean
            _DetailsCoupDurVolaille = CType(.ReadObject, TypeCotisationCoupDurVolailleDetailCollection)

            _TauxMinRemiseNotifElectronique = .ReadOptimizedInt32
            _AvecRemiseNotifElectronique = .ReadBoolean
            _MinNbBovins = .ReadOptimizedDecimal
            _MaxNbBovins = .ReadOptimizedDecimal

            _Libelle = .ReadOptimizedString
            _ModeSelection = CType(.ReadObject(), RefFacturationDivers)
            _DepartementSelection = CType(.ReadObject(), RefFacturationDivers)
            _SousTypeCotisation = CType(.ReadObject, RefFacturationDivers)

            _AvecRemboursementN98 = .ReadBoolean
            _FranchiseRemboursementN98 = .ReadOptimizedInt32
            _DtRechActifOC = .ReadOptimizedDateTime
            _OnlyActifsDtJour = .ReadBoolean
            _AvecForfaitNotifElec = .ReadBoolean

            _AvecCotisationCPB = .ReadBoolean
            _AvecDocCircOC = .ReadBoolean
            _AvecForfaitElevageVolaille = .ReadBoolean
            _AvecDetailVolaille = .ReadBoolean

            _AvecFactBouclesN10 = .ReadBoolean
            _AvecFactBouclesR2Elec = .ReadBoolean
            _NbBovinsArrondi = .ReadBoolean
            _AvecArticleFacultatif = .ReadBoolean
            ' The enumeration was written as an integer and is cast back to
            ' CodeBarreCotisationVersion here.
            _CodeBarreVersion = CType(.ReadOptimizedInt32, CodeBarreCotisationVersion)
            _TitreArticleFacultatif = .ReadOptimizedString

            _CdTypeCotisTrfAtm = .ReadOptimizedInt32
            _CdOrganismePrest = .ReadOptimizedString

            _ForcerDateValeur = .ReadBoolean
            ' Read as a DateOnly to match the field and the WriteOptimized overload used for it.
            _DateValeurForcee = .ReadOptimizedDateOnly
            _UtiliserDateMiseFacturation = .ReadBoolean

            _AvecCaisseCoupDurVolaille = .ReadBoolean

            _AvecFactMouvements = .ReadBoolean
            _AvecFactBouclesNaisBov = .ReadBoolean
            _AvecFactBouclesR2 = .ReadBoolean
            _AvecFactBouclesN98 = .ReadBoolean
            _AvecFactBouclesR2Conv = .ReadBoolean
            _AvecFactVeauxCPB = .ReadBoolean
        End With
    End Sub

    ''' <summary>
    ''' Shadows the base Copy to return a strongly typed copy; it only casts what the base CopyCore
    ''' returns.
    ''' </summary>
    Public Shadows Function Copy() As TypeCotisation Implements ICopyable(Of TypeCotisation).Copy
        Return CType(MyBase.CopyCore, TypeCotisation)
    End Function

    ''' <summary>
    ''' Lets the base re-read this entity's row by its current key, through the same ReadData call
    ''' that Load(id) uses.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
        Get
            Return ReadData(IdTypeCotisation)
        End Get
    End Property

    ''' <summary>
    ''' Each access returns a new worker from NewInterServicesDataWorker.NewInstance rather than a
    ''' stored one.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
        Get
            Return NewInterServicesDataWorker.NewInstance
        End Get
    End Property

    ''' <summary>
    ''' Maps one row of the type query to the fields. Required columns are converted directly, so a
    ''' DBNull in CdPrestation or in any Boolean flag column makes CInt or CBool throw. Columns
    ''' tested with IsNull get a neutral default instead: 0 for the integers and decimals,
    ''' DateTime.MinValue for DtRechActifOC, and String.Empty for TitreArticleFacultatif.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
        ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

        ' The four code dictionaries turn trimmed code columns into RefFacturationDivers objects;
        ' trimming removes surrounding spaces so a space-padded code still matches its key.
        Dim dicEspece As CotisationEspeceDictionary = CotisationEspeceDictionary.NewInstance
        Dim dicModeSelectionCotis As CotisationModeSelectionDictionary = CotisationModeSelectionDictionary.NewInstance
        Dim dicDeptSelection As CotisationDeptSelectionDictionary = CotisationDeptSelectionDictionary.NewInstance
        Dim dicSousTypeCotis As CotisationSousTypeDictionary = CotisationSousTypeDictionary.NewInstance

        ' The key goes through the base setter rather than a field, so IdTypeCotisation and every
        ' key-based call read it from DatabasePrimaryKeyValue.
        MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IdTypeCotisation")))
        ' The stored campaign is a two-digit code. Prefixing "20" gives the four-digit year, so
        ' CdCampagne "24" yields an Annee built from "2024". The save sends the campaign back
        ' through Notation2Chiffres.
        _Campagne = New Annee("20" & dRow.Item("CdCampagne").ToString)
        _Espece = dicEspece.Item(dRow.Item("Espece").ToString.Trim)
        ' The owner code is assigned through the shadowed CodeOrganisme property, which forwards
        ' to the base, not to a field of this class.
        Me.CodeOrganisme = dRow.Item("CdOrganisme").ToString
        _CdPrestation = CInt(dRow.Item("CdPrestation"))

        ' A NULL rate, bovine limit or franchise loads as 0, the same value the validation rules
        ' treat as not set; for example, only a rate above 0 requires AvecRemiseNotifElectronique.
        _TauxMinRemiseNotifElectronique = If(dRow.IsNull("TauxMinRemiseNotifElectronique"), 0, CInt(dRow.Item("TauxMinRemiseNotifElectronique")))
        _AvecRemiseNotifElectronique = CBool(dRow.Item("AvecRemiseNotifElectronique"))
        _MinNbBovins = If(dRow.IsNull("MinNbBovins"), 0D, CDec(dRow.Item("MinNbBovins")))
        _MaxNbBovins = If(dRow.IsNull("MaxNbBovins"), 0D, CDec(dRow.Item("MaxNbBovins")))
        _Libelle = dRow.Item("Libelle").ToString
        _ModeSelection = dicModeSelectionCotis.Item(dRow.Item("ModeSelection").ToString.Trim)
        _DepartementSelection = dicDeptSelection.Item(dRow.Item("DepartementSelection").ToString.Trim)
        _SousTypeCotisation = dicSousTypeCotis.Item(dRow.Item("SousTypeCotisation").ToString.Trim)

        _AvecRemboursementN98 = CBool(dRow.Item("AvecRemboursementN98"))
        _FranchiseRemboursementN98 = If(dRow.IsNull("FranchiseRemboursementN98"), 0, CInt(dRow.Item("FranchiseRemboursementN98")))
        ' DateTime.MinValue stands for no search date; OnValidating rejects it for species code
        ' "OC".
        _DtRechActifOC = If(dRow.IsNull("DtRechActifOC"), DateTime.MinValue, CDate(dRow.Item("DtRechActifOC")))
        _OnlyActifsDtJour = CBool(dRow.Item("OnlyActifsDtJour"))
        _AvecForfaitNotifElec = CBool(dRow.Item("AvecForfaitNotifElec"))

        _AvecCotisationCPB = CBool(dRow.Item("AvecCotisationCPB"))
        _AvecDocCircOC = CBool(dRow.Item("AvecDocCircOC"))
        _AvecForfaitElevageVolaille = CBool(dRow.Item("AvecForfaitElevageVolaille"))
        _AvecDetailVolaille = CBool(dRow.Item("AvecDetailVolaille"))

        _AvecFactBouclesN10 = CBool(dRow.Item("AvecFactBouclesN10"))
        _AvecFactBouclesR2Elec = CBool(dRow.Item("AvecFactBouclesR2Elec"))
        _NbBovinsArrondi = CBool(dRow.Item("NbbovinsArrondi"))
        _AvecArticleFacultatif = CBool(dRow.Item("AvecArticleFacultatif"))
        ' The stored version is cast straight to the enumeration and may be changed at once by
        ' MajCodeBarreVersion at the end of this method.
        _CodeBarreVersion = CType(dRow.Item("CodeBarreVersion"), CodeBarreCotisationVersion)
        _TitreArticleFacultatif = If(dRow.IsNull("TitreArticleFacultatif"), String.Empty, dRow.Item("TitreArticleFacultatif").ToString)

        _CdTypeCotisTrfAtm = If(dRow.IsNull("CdTypeCotisTrfAtm"), 0, CInt(dRow.Item("CdTypeCotisTrfAtm")))
        _CdOrganismePrest = dRow.Item("CdOrganismePrest").ToString

        _ForcerDateValeur = CBool(dRow.Item("ForcerDateValeur"))
        _DateValeurForcee = DateOnlyHelper.FromDB(dRow, "DateValeurForcee")
        ' Column UseDtMiseFact feeds _UtiliserDateMiseFacturation; the save sends it back as
        ' @UseDtMiseFact.
        _UtiliserDateMiseFacturation = CBool(dRow.Item("UseDtMiseFact"))

        _AvecCaisseCoupDurVolaille = CBool(dRow.Item("AvecCaisseCoupDurVolaille"))

        _AvecFactMouvements = CBool(dRow.Item("AvecFactMouvements"))
        _AvecFactBouclesNaisBov = CBool(dRow.Item("AvecFactBouclesNaisBov"))
        _AvecFactBouclesR2 = CBool(dRow.Item("AvecFactBouclesR2"))
        _AvecFactBouclesN98 = CBool(dRow.Item("AvecFactBouclesN98"))
        _AvecFactBouclesR2Conv = CBool(dRow.Item("AvecFactBouclesR2Conv"))
        _AvecFactVeauxCPB = CBool(dRow.Item("AvecFactVeauxCPB"))

        ' Clearing both loaded flags makes the next read of Articles or DetailsCoupDurVolaille
        ' fetch the children of this row, instead of keeping collections held from before this
        ' fill.
        _Loaded_Articles = False
        _Loaded_DetailsCoupDurVolaille = False
        ' Runs last because it needs both _CodeBarreVersion and _AvecArticleFacultatif already
        ' read. A stored version other than NoVersion is realigned with the optional-article flag.
        ' For example, SansArticleFacultatif with the flag True becomes AvecArticleFacultatif and
        ' raises the CodeBarreVersion notifications.
        Me.MajCodeBarreVersion()
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_TYPE_COTISATION",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IdTypeCotisation", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@CdCampagne", SqlDbType.VarChar) With {.Value = FillParameter(_Campagne.Notation2Chiffres)},
            New SqlParameter("@Espece", SqlDbType.VarChar) With {.Value = FillParameter(_Espece?.ValRef)},
            New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
            New SqlParameter("@CdPrestation", SqlDbType.Int) With {.Value = FillParameter(_CdPrestation)},
            New SqlParameter("@TauxMinRemiseNotifElectronique", SqlDbType.Int) With {.Value = FillParameter(_TauxMinRemiseNotifElectronique)},
            New SqlParameter("@AvecRemiseNotifElectronique", SqlDbType.Bit) With {.Value = FillParameter(_AvecRemiseNotifElectronique)},
            New SqlParameter("@MinNbBovins", SqlDbType.Decimal) With {.Value = FillParameter(_MinNbBovins)},
            New SqlParameter("@MaxNbBovins", SqlDbType.Decimal) With {.Value = FillParameter(_MaxNbBovins)},
            New SqlParameter("@Libelle", SqlDbType.VarChar) With {.Value = FillParameter(_Libelle)},
            New SqlParameter("@ModeSelection", SqlDbType.VarChar) With {.Value = FillParameter(_ModeSelection?.ValRef)},
            New SqlParameter("@DepartementSelection", SqlDbType.VarChar) With {.Value = FillParameter(_DepartementSelection?.ValRef)},
            New SqlParameter("@SousTypeCotisation", SqlDbType.VarChar) With {.Value = FillParameter(_SousTypeCotisation?.ValRef)},
            New SqlParameter("@AvecRemboursementN98", SqlDbType.Bit) With {.Value = FillParameter(_AvecRemboursementN98)},
            New SqlParameter("@FranchiseRemboursementN98", SqlDbType.Int) With {.Value = FillParameter(_FranchiseRemboursementN98)},
            New SqlParameter("@DtRechActifOC", SqlDbType.DateTime) With {.Value = FillParameter(_DtRechActifOC)},
            New SqlParameter("@OnlyActifsDtJour", SqlDbType.Bit) With {.Value = FillParameter(_OnlyActifsDtJour)},
            New SqlParameter("@AvecForfaitNotifElec", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitNotifElec)},
            New SqlParameter("@AvecCotisationCPB", SqlDbType.Bit) With {.Value = FillParameter(_AvecCotisationCPB)},
            New SqlParameter("@AvecDocCircOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecDocCircOC)},
            New SqlParameter("@AvecForfaitElevageVolaille", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitElevageVolaille)},
            New SqlParameter("@AvecDetailVolaille", SqlDbType.Bit) With {.Value = FillParameter(_AvecDetailVolaille)},
            New SqlParameter("@AvecFactBouclesN10", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesN10)},
            New SqlParameter("@AvecFactBouclesR2Elec", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesR2Elec)},
            New SqlParameter("@NbbovinsArrondi", SqlDbType.Bit) With {.Value = FillParameter(_NbBovinsArrondi)},
            New SqlParameter("@AvecArticleFacultatif", SqlDbType.Bit) With {.Value = FillParameter(_AvecArticleFacultatif)},
            New SqlParameter("@CodeBarreVersion", SqlDbType.VarChar) With {.Value = FillParameter(CInt(_CodeBarreVersion))},
            New SqlParameter("@TitreArticleFacultatif", SqlDbType.VarChar) With {.Value = FillParameter(_TitreArticleFacultatif)},
            New SqlParameter("@CdTypeCotisTrfAtm", SqlDbType.Int) With {.Value = FillParameter(_CdTypeCotisTrfAtm)},
            New SqlParameter("@CdOrganismePrest", SqlDbType.VarChar) With {.Value = FillParameter(_CdOrganismePrest)},
            New SqlParameter("@ForcerDateValeur", SqlDbType.Bit) With {.Value = FillParameter(_ForcerDateValeur)},
            New SqlParameter("@DateValeurForcee", SqlDbType.Date) With {.Value = FillParameter(_DateValeurForcee)},
            New SqlParameter("@UseDtMiseFact", SqlDbType.Bit) With {.Value = FillParameter(_UtiliserDateMiseFacturation)},
            New SqlParameter("@AvecCaisseCoupDurVolaille", SqlDbType.Bit) With {.Value = FillParameter(_AvecCaisseCoupDurVolaille)},
            New SqlParameter("@AvecFactMouvements", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactMouvements)},
            New SqlParameter("@AvecFactBouclesNaisBov", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesNaisBov)},
            New SqlParameter("@AvecFactBouclesR2", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesR2)},
            New SqlParameter("@AvecFactBouclesN98", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesN98)},
            New SqlParameter("@AvecFactBouclesR2Conv", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesR2Conv)},
            New SqlParameter("@AvecFactVeauxCPB", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactVeauxCPB)})
        ' Every field is sent whatever the mode. The null-conditional ?. on the reference fields
        ' passes Nothing to FillParameter when a reference is unset. _Campagne is dereferenced
        ' directly, so it needs the campaign that OnValidating requires. The barcode enumeration
        ' is cast to Integer for @CodeBarreVersion. ProcessEntityWithUpdateResults turns the query
        ' result into the Boolean save result.
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

    ''' <summary>
    ''' Runs once the parent row exists, so its key can reach children created while it was new.
    ''' Reading Articles and DetailsCoupDurVolaille here loads them if they were never accessed.
    ''' Each child not marked Deleted gets Me as its parent and is saved on its own. The first save
    ''' that returns False ends the method with False, without saving the remaining children or
    ''' calling the base.
    ''' </summary>
    Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
        'Tante que l'entité principale n'est pas en base, toute modification des ses dépendances mets à jour l'entité principale (DirtyParentEntity = True)

        'articles
        For Each typeCotisArticleItem As TypeCotisationArticle In Me.Articles
            If typeCotisArticleItem.DataState <> DataState.Deleted Then
                ' Re-assigning the parent is what gives articles created without one, such as
                ' those built in CreateTypeCotisationPourTransfertAtm, their TypeCotisation before
                ' they are saved.
                typeCotisArticleItem.TypeCotisation = Me
                If Not typeCotisArticleItem.SaveToDatabase() Then Return False
            End If
        Next

        'details des volailles pour les cotisations "Caisse coup dur - Volailles"
        For Each detailCoupDurVolailleItem As TypeCotisationCoupDurVolailleDetail In Me.DetailsCoupDurVolaille
            ' The same pass for the poultry details, reached only after every article saved
            ' successfully.
            If detailCoupDurVolailleItem.DataState <> DataState.Deleted Then
                detailCoupDurVolailleItem.TypeCotisation = Me
                If Not detailCoupDurVolailleItem.SaveToDatabase() Then Return False
            End If
        Next

        ' The base step runs only after all children succeeded.
        Return MyBase.DependanceUpdateAfterAdding
    End Function

    ''' <summary>
    ''' Before the parent row is updated, each collection is saved as a whole, but only when it is
    ''' loaded, present and reports IsDirty. Testing the _Loaded_ flag first keeps a parent update
    ''' from triggering a database load of children through the getter.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
        'articles
        If _Loaded_Articles AndAlso Me.Articles IsNot Nothing AndAlso Me.Articles.IsDirty Then
            If Not Me.Articles.SaveToDatabase Then Return False
        End If

        'details des volailles pour les cotisations "Caisse coup dur - Volailles"
        If _Loaded_DetailsCoupDurVolaille AndAlso Me.DetailsCoupDurVolaille IsNot Nothing AndAlso Me.DetailsCoupDurVolaille.IsDirty Then
            If Not Me.DetailsCoupDurVolaille.SaveToDatabase Then Return False
        End If

        Return MyBase.DependanceUpdateBeforeModifying
    End Function

    ''' <summary>
    ''' Unlike the modify step, there is no loaded-flag test, so reading Articles or
    ''' DetailsCoupDurVolaille loads them if needed. A failed collection save returns False before
    ''' the base step runs.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
        'articles
        If Me.Articles IsNot Nothing AndAlso Me.Articles.IsDirty Then
            If Not Me.Articles.SaveToDatabase Then Return False
        End If

        'details des volailles pour les cotisations "Caisse coup dur - Volailles"
        If Me.DetailsCoupDurVolaille IsNot Nothing AndAlso Me.DetailsCoupDurVolaille.IsDirty Then
            If Not Me.DetailsCoupDurVolaille.SaveToDatabase Then Return False
        End If

        Return MyBase.DependanceUpdateBeforeDeleting
    End Function

    ''' <summary>
    ''' Runs the base checks, then the rules below in a fixed order. The first failing rule shows
    ''' one warning, sets e.Validated to False and exits, so each attempt reports a single problem.
    ''' The order matters: the species null test must come before the Select Case on _Espece.ValRef,
    ''' which would otherwise dereference Nothing.
    ''' </summary>
    Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))

        MyBase.OnValidating(e)

        If _Campagne Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La campagne de ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        ' CodeOrganisme is read through the property that forwards to the base.
        If String.IsNullOrEmpty(CodeOrganisme) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code organisme propiétaire de ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        ' CodeOrganismePrestation becomes empty whenever its setter receives an unknown code, so
        ' this check also catches rejected codes.
        If String.IsNullOrEmpty(CodeOrganismePrestation) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code organisme de prestation de ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        If _Espece Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'espèce concernée par ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        If String.IsNullOrEmpty(_Libelle) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libelle de ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        If _ModeSelection Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le mode de selection pour ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        If _DepartementSelection Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le département sélectionné pour ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        If _SousTypeCotisation Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le sous-type pour ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        ' The optional-article flag and its title must agree both ways: the flag requires a title,
        ' and a title without the flag is refused. The AvecArticleFacultatif setter clears the
        ' title when the flag goes off, so the second case comes from setting the title directly.
        If String.IsNullOrEmpty(_TitreArticleFacultatif) And _AvecArticleFacultatif Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le titre du groupe d'articles facultatifs de ce type de cotisation est obligatoire si des articles facultatifs sont présents !")
            e.Validated = False
            Exit Sub
        End If

        If (Not String.IsNullOrEmpty(_TitreArticleFacultatif)) And (Not _AvecArticleFacultatif) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le titre du groupe d'articles facultatifs de ce type de cotisation ne doit être renseigné que si des articles facultatifs sont présents !")
            e.Validated = False
            Exit Sub
        End If

        ' Species rules. For "BO" a bovine limit of 0 means not set, and the two limits must be
        ' given together. Min 10/Max 0 fails the first test and Min 0/Max 5 the second. Min -1/Max
        ' -1 passes both and fails the negative test; Min 20/Max 10 fails the last. Any code other
        ' than the three listed is refused under the non-valid-entry title.
        Select Case _Espece.ValRef
            Case "BO"
                If (_MinNbBovins <> 0) And (_MaxNbBovins = 0) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le nombre maximun de bovins doit aussi être renseigné si le nombre minimum est renseigné pour ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf (_MinNbBovins = 0) And (_MaxNbBovins <> 0) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le nombre minimum de bovins doit aussi être renseigné si le nombre maximum est renseigné pour ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf (_MinNbBovins < 0) Or (_MaxNbBovins < 0) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le nombre minimum ou maximum de bovins ne doit pas être négatif pour ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf (_MinNbBovins <> 0) And (_MaxNbBovins <> 0) And (_MinNbBovins > _MaxNbBovins) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le nombre minimum de bovins ne peut être supérieur au maximum de bovins pour ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                End If
            ' For "OC" the search date must be set; MinValue is what a NULL column loads as and
            ' what a new entity starts with.
            Case "OC"
                If _DtRechActifOC = DateTime.MinValue Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Pour une cotisation Ovine/Caprine, une date de recherche des cheptels actifs doit être définie !")
                    e.Validated = False
                    Exit Sub
                End If
            ' For "VO" AvecDetailVolaille must be on; the article rules further down then also
            ' require a matching article.
            Case "VO"
                If Not _AvecDetailVolaille Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Pour une cotisation Volaille, l'utilisation du <Détail volaille> est obligatoire !")
                    e.Validated = False
                    Exit Sub
                End If
            Case Else
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "L'espèce <{0}> n'est pas reconnue !", _Espece.ValRef)
                e.Validated = False
                Exit Sub
        End Select

        ' 0 is both the default and what the Prestation setter stores for Nothing, so it means no
        ' prestation.
        If _CdPrestation = 0 Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La prestation rattachée à ce type de cotisation est obligatoire !")
            e.Validated = False
            Exit Sub
        End If

        ' A companion value needs its option: a positive franchise or rate requires the flag. The
        ' AvecRemboursementN98 and AvecRemiseNotifElectronique setters reset the value to 0 when
        ' the flag goes off, which keeps these two rules met after property edits.
        If Not _AvecRemboursementN98 And _FranchiseRemboursementN98 > 0 Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecRemboursementN98' activée si une franchise de remboursement N98 est définie !")
            e.Validated = False
            Exit Sub
        End If

        If Not _AvecRemiseNotifElectronique And _TauxMinRemiseNotifElectronique > 0 Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecRemiseNotifElectronique' activée si un taux de remise pour notification électronique est défini !")
            e.Validated = False
            Exit Sub
        End If

        ' Article rules are skipped for an entity marked Deleted, whose collections Delete has
        ' just emptied. In any other state at least one article is required, and reading Articles
        ' here loads it if needed.
        If Me.DataState <> DataState.Deleted Then
            If Me.Articles.Count = 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Au moins un article doit être défini pour ce type de cotisation !")
                e.Validated = False
                Exit Sub
            Else
                ' Each CodeTarifArticle may appear only once: HashSet.Contains catches the second
                ' occurrence. For example, codes 12, 7, 12 fail on the third article.
                Dim dicTarifArtForCheck As New HashSet(Of Integer)
                For Each cotisArtItem In Me.Articles
                    If dicTarifArtForCheck.Contains(cotisArtItem.CodeTarifArticle) Then
                        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Pour un même type de cotisation, chaque article doit faire référence à un tarif différent !")
                        e.Validated = False
                        Exit Sub
                    Else
                        dicTarifArtForCheck.Add(cotisArtItem.CodeTarifArticle)
                    End If
                Next
                ' Flag and article consistency. For most options the flag and the presence of a
                ' matching article must agree both ways, so a flag without an article and an
                ' article without its flag both fail. Only the first mismatch in this ElseIf chain
                ' is reported.
                If Not _AvecRemiseNotifElectronique And Me.Articles.HasRemiseNotificationElectronique Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecRemiseNotifElectronique' activée étant donné qu'un article de remise pour notification électronique est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecRemiseNotifElectronique And Not Me.Articles.HasRemiseNotificationElectronique Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de remise pour notification électronique doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecRemboursementN98 And Me.Articles.HasRemboursementBouclesN98 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecRemboursementN98' activée étant donné qu'un article de remboursement N98 est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecRemboursementN98 And Not Me.Articles.HasRemboursementBouclesN98 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de remboursement N98 doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecForfaitNotifElec And Me.Articles.HasForfaitNotificationElectronique Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecForfaitNotifElec' activée étant donné qu'un article de forfait notification électronique est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecForfaitNotifElec And Not Me.Articles.HasForfaitNotificationElectronique Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de forfait notification électronique doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecCotisationCPB And Me.Articles.HasCotisationCpb Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecCotisationCPB' activée étant donné qu'un article de cotisation C.P.B est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecCotisationCPB And Not Me.Articles.HasCotisationCpb Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de cotistion C.P.B doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecDocCircOC And Me.Articles.HasDocumentCirculationOC Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecDocumentCirculationOC' activée étant donné qu'un article de facturation de document de circulation Ovin/Caprin est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecDocCircOC And Not Me.Articles.HasDocumentCirculationOC Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de facturation de document de circulation Ovin/Caprin doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecForfaitElevageVolaille And Me.Articles.HasForfaitElevageVolaille Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecForfaitElevageVolaille' activée étant donné qu'un article de forfait élevage volailles est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecForfaitElevageVolaille And Not Me.Articles.HasForfaitElevageVolaille Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de forfait élevage volailles doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecDetailVolaille And Me.Articles.HasDetailVolaille Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecDetailVolaille' activée étant donné qu'un article de C.V.O volailles est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecDetailVolaille And Not Me.Articles.HasDetailVolaille Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de C.V.O volailles doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecFactBouclesN10 And Me.Articles.HasFactBouclesN10 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecFactBouclesN10' activée étant donné qu'un article de facturation de boucles N10 est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesN10 And Not Me.Articles.HasFactBouclesN10 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un ou plusieurs articles de facturation de boucles N10 doivent être définis car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecFactBouclesR2Elec And Me.Articles.HasFactBouclesR2Elec Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecFactBouclesR2Elec' activée étant donné qu'un article de facturation de boucle R2 électronique est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesR2Elec And Not Me.Articles.HasFactBouclesR2Elec Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un ou plusieurs articles de facturation de boucle R2 électronique doivent être définis car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecArticleFacultatif And Me.Articles.HasArticleFacultatif Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecArticleFacultatif' activée étant donné qu'un article de facturation facultatif est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecArticleFacultatif And Not Me.Articles.HasArticleFacultatif Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de facturation facultatif doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub

                ElseIf Not _AvecCaisseCoupDurVolaille And Me.Articles.HasFactCaisseCoupDurVolailles Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecCaisseCoupDurVolaille' activée étant donné qu'un article de facturation de 'Caisse Coup Dur - Volailles' est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecCaisseCoupDurVolaille And Not Me.Articles.HasFactCaisseCoupDurVolailles Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de 'Caisse Coup Dur - Volailles' doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecCaisseCoupDurVolaille And Me.DetailsCoupDurVolaille.Count = 0 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Au moins un type de volaille pour 'Caisse Coup Dur - Volailles' doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecFactMouvements And Me.Articles.HasFactMouvements Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecFactMouvements' activée étant donné qu'un article de facturation de 'Mouvement' est défini !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactMouvements And Not Me.Articles.HasFactMouvements Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de 'Facturation Mouvements' doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesNaisBov And Not Me.Articles.HasFactBouclesNaisBovin Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un ou plusieurs articles de facturation de boucles bovines de naissance doivent être définis car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesR2 And Not Me.Articles.HasFactBouclesR2 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un ou plusieurs articles de facturation de boucles bovines de rebouclage doivent être définis car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesN98 And Not Me.Articles.HasFactBouclesN98 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un ou plusieurs articles de facturation de boucles N98 doivent être définis car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesR2Conv And Not Me.Articles.HasFactBouclesR2Conv Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un ou plusieurs articles de facturation de boucles R2 conventionnelles doivent être définis car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesNaisBov And (_AvecFactBouclesN10 Or _AvecFactBouclesN98) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La facturation de toutes les boucles de naissance bovines ne peut être activée conjointement à une facturation des boucles N10 et/ou N98 !")
                    e.Validated = False
                    Exit Sub
                ElseIf _AvecFactBouclesR2 And (_AvecFactBouclesR2Conv Or _AvecFactBouclesR2Elec) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La facturation de toutes les boucles de rebouclage R2 ne peut être activée conjointement à une facturation des boucles R2 conventionnelles et/ou électroniques !")
                    e.Validated = False
                    Exit Sub
                ElseIf Not _AvecFactVeauxCPB And Me.Articles.HasFactVeauxCPB Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation doit avoir l'option 'AvecFactVeauxCPB' activée étant donné qu'un article de facturation de 'Veaux soumis à la CPB' est défini !")
                    e.Validated = False
                ElseIf _AvecFactVeauxCPB And Not Me.Articles.HasFactVeauxCPB Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un article de facturation de veaux soumis à la CPB doit être défini car cette option est activée dans les paramètres généraux de ce type de cotisation !")
                    e.Validated = False
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Refuses deletion when IsUsed finds rows referring to this type, which takes a database query
    ''' on every call; the message shows the primary key. Otherwise both child collections are
    ''' emptied and the base Delete decides the result.
    ''' </summary>
    Public Overrides Function Delete() As Boolean
        If Me.EstUtilise Then
            UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le type de cotisation '{0}' ne peut être supprimé car il y a des élements qui y sont rattachés !", Me.DatabasePrimaryKeyValue)
            Return False
        Else

            ' With DeleteOnListRemove set, Clear marks every article and poultry detail for deletion
            ' instead of only detaching it. DependanceUpdateBeforeDeleting then saves those
            ' deletions before MyBase.Delete removes the parent.
            Me.Articles.DeleteOnListRemove = True
            Me.Articles.Clear()
            Me.DetailsCoupDurVolaille.DeleteOnListRemove = True
            Me.DetailsCoupDurVolaille.Clear()
            Return MyBase.Delete()

        End If
    End Function

#Region " BaseLordarenEntity implementation "

    ''' <summary>
    ''' The business identity is the numeric id as an invariant-culture string, so it reads the same
    ''' under any current culture.
    ''' </summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            Return Me.IdTypeCotisation.ToNumberInvariantString
        End Get
    End Property

    ''' <summary>
    ''' A fixed label naming the kind of business entity, the same for every instance.
    ''' </summary>
    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Type de cotisation"
        End Get
    End Property

#End Region

#Region " Propriétés "

    ''' <summary>
    ''' Converts the base key with CInt. CreateTypeCotisationPourTransfertAtm reads it right after a
    ''' save to get the new id.
    ''' </summary>
    Public ReadOnly Property IdTypeCotisation() As Integer
        Get
            Return CInt(MyBase.DatabasePrimaryKeyValue)
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the two-digit notation, or String.Empty with no campaign, so callers and
    ''' the setter's comparison never get Nothing.
    ''' </summary>
    Public Property CodeCampagne() As String
        Get
            If Me.Campagne IsNot Nothing Then
                Return _Campagne.Notation2Chiffres
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            ' Setting the same two-digit code again does nothing. Otherwise a new Annee is built
            ' from the value prefixed with "20", as in Load, and set through Campagne, so its
            ' notifications are raised.
            If Not Me.CodeCampagne.Equals(value) Then
                Me.Campagne = New Annee("20" & value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The four-digit form of the campaign, used for example in the labels built by
    ''' CreateTypeCotisationPourTransfertAtm; empty with no campaign.
    ''' </summary>
    Public ReadOnly Property LibelleCampagne As String
        Get
            If Me.Campagne IsNot Nothing Then
                Return _Campagne.Notation4Chiffres
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' The setter pattern used throughout this class: compare with Object.Equals, raise
    ''' OnPropertyChanging, assign, then raise OnPropertyChanged. The calls list the derived
    ''' properties, here CodeCampagne and LibelleCampagne, so bound views refresh them too.
    ''' Assigning an equal value raises nothing.
    ''' </summary>
    Public Property Campagne() As Annee
        Get
            Return _Campagne
        End Get
        Set(value As Annee)
            If Not Object.Equals(_Campagne, value) Then
                Me.OnPropertyChanging("Campagne", "CodeCampagne", "LibelleCampagne")
                _Campagne = value
                Me.OnPropertyChanged("Campagne", "CodeCampagne", "LibelleCampagne")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Organisme with a plain pass-through, so it reads and writes exactly as the
    ''' base member does; TypeAdresseFacturation and CreateTypeCotisationPourTransfertAtm use it.
    ''' </summary>
    Public Shadows Property Organisme As Organisme
        Get
            Return MyBase.Organisme
        End Get
        Set(value As Organisme)
            MyBase.Organisme = value
        End Set
    End Property

    ''' <summary>
    ''' The same pass-through for the base CodeOrganisme; FillEntityFromDataRow and the save both go
    ''' through it.
    ''' </summary>
    Public Shadows Property CodeOrganisme As String
        Get
            Return MyBase.CodeOrganisme
        End Get
        Set(value As String)
            MyBase.CodeOrganisme = value
        End Set
    End Property

    ''' <summary>
    ''' The setter does nothing for an unchanged code. A code missing from the species dictionary is
    ''' ignored without a message, keeping the previous species. A known code goes through Espece,
    ''' which raises the notifications.
    ''' </summary>
    Public Property CodeEspece As String
        Get
            If _Espece IsNot Nothing Then
                Return _Espece.ValRef
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            If Not Me.CodeEspece.Equals(value) Then
                Dim dicEspece As CotisationEspeceDictionary = CotisationEspeceDictionary.NewInstance
                If dicEspece.ContainsKey(value) Then Me.Espece = dicEspece.Item(value)
            End If
        End Set
    End Property

    Public ReadOnly Property LibelleEspece As String
        Get
            If _Espece IsNot Nothing Then
                Return _Espece.LibRef
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Notifies CodeEspece and LibelleEspece as well, since both are read from the referenced
    ''' object.
    ''' </summary>
    Public Property Espece() As RefFacturationDivers
        Get
            Return _Espece
        End Get
        Set(value As RefFacturationDivers)
            If Not Object.Equals(_Espece, value) Then
                Me.OnPropertyChanging("Espece", "CodeEspece", "LibelleEspece")
                _Espece = value
                Me.OnPropertyChanged("Espece", "CodeEspece", "LibelleEspece")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts a code only when Prestation.GetPrestation finds it, so an unknown id is
    ''' dropped without a message and the old value stays. This property and Prestation both notify
    ''' under the names Prestation and CodePrestation.
    ''' </summary>
    Public Property CodePrestation() As Integer
        Get
            Return _CdPrestation
        End Get
        Set(value As Integer)
            If Not Object.Equals(_CdPrestation, value) AndAlso (Prestation.GetPrestation(value) IsNot Nothing) Then
                Me.OnPropertyChanging("Prestation", "CodePrestation")
                _CdPrestation = value
                Me.OnPropertyChanged("Prestation", "CodePrestation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter looks the prestation up on every read. The setter stores IdPrestation, or 0 for
    ''' Nothing, which OnValidating treats as missing.
    ''' </summary>
    Public Property Prestation As Prestation
        Get
            Return Prestation.GetPrestation(_CdPrestation)
        End Get
        Set(value As Prestation)
            Dim newIdPrestation As Integer = If(value Is Nothing, 0, value.IdPrestation)
            If Not Object.Equals(_CdPrestation, newIdPrestation) Then
                Me.OnPropertyChanging("Prestation", "CodePrestation")
                _CdPrestation = newIdPrestation
                Me.OnPropertyChanged("Prestation", "CodePrestation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs the usage query on every read; Delete relies on it.
    ''' </summary>
    Public ReadOnly Property EstUtilise() As Boolean
        Get
            Return IsUsed(Me)
        End Get
    End Property

    ''' <summary>
    ''' The first read triggers LoadRelatedArticles. Later reads return the same collection until a
    ''' fill clears _Loaded_Articles.
    ''' </summary>
    Public ReadOnly Property Articles As TypeCotisationArticleCollection
        Get
            Me.LoadRelatedArticles()
            Return _Articles
        End Get
    End Property

    Public Property TauxMinRemiseNotifElectronique() As Integer
        Get
            Return _TauxMinRemiseNotifElectronique
        End Get
        Set(value As Integer)
            If Not Object.Equals(_TauxMinRemiseNotifElectronique, value) Then
                Me.OnPropertyChanging("TauxMinRemiseNotifElectronique")
                _TauxMinRemiseNotifElectronique = value
                Me.OnPropertyChanged("TauxMinRemiseNotifElectronique")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turning the option off also sets TauxMinRemiseNotifElectronique to 0 through its property,
    ''' between this property's changing and changed notifications, so the rate raises its own
    ''' notifications too. Turning it on leaves the rate as it was.
    ''' </summary>
    Public Property AvecRemiseNotifElectronique() As Boolean
        Get
            Return _AvecRemiseNotifElectronique
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecRemiseNotifElectronique, value) Then
                Me.OnPropertyChanging("AvecRemiseNotifElectronique")
                _AvecRemiseNotifElectronique = value
                If Not _AvecRemiseNotifElectronique Then Me.TauxMinRemiseNotifElectronique = 0
                Me.OnPropertyChanged("AvecRemiseNotifElectronique")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both limit setters also notify HasLimiteNombreBovins, which depends on the pair.
    ''' </summary>
    Public Property MinimumNombreBovins() As Decimal
        Get
            Return _MinNbBovins
        End Get
        Set(value As Decimal)
            If Not Object.Equals(_MinNbBovins, value) Then
                Me.OnPropertyChanging("MinimumNombreBovins", "HasLimiteNombreBovins")
                _MinNbBovins = value
                Me.OnPropertyChanged("MinimumNombreBovins", "HasLimiteNombreBovins")
            End If
        End Set
    End Property

    Public Property MaximumNombreBovins() As Decimal
        Get
            Return _MaxNbBovins
        End Get
        Set(value As Decimal)
            If Not Object.Equals(_MaxNbBovins, value) Then
                Me.OnPropertyChanging("MaximumNombreBovins", "HasLimiteNombreBovins")
                _MaxNbBovins = value
                Me.OnPropertyChanged("MaximumNombreBovins", "HasLimiteNombreBovins")
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when both limits are non-zero: Min 10/Max 50 gives True, Min 10/Max 0 gives False.
    ''' OnValidating refuses half-set limits for species "BO".
    ''' </summary>
    Public ReadOnly Property HasLimiteNombreBovins() As Boolean
        Get
            Return (_MinNbBovins <> 0) And (_MaxNbBovins <> 0)
        End Get
    End Property

    Public Property Libelle() As String
        Get
            Return _Libelle
        End Get
        Set(value As String)
            If Not Object.Equals(_Libelle, value) Then
                Me.OnPropertyChanging("Libelle")
                _Libelle = value
                Me.OnPropertyChanged("Libelle")
            End If
        End Set
    End Property

    ''' <summary>
    ''' As with the species code, an unchanged or unknown selection-mode code leaves ModeSelection
    ''' untouched.
    ''' </summary>
    Public Property CodeModeSelection() As String
        Get
            If _ModeSelection IsNot Nothing Then
                Return _ModeSelection.ValRef
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            If Not Me.CodeModeSelection.Equals(value) Then
                Dim dicModeSelection As CotisationModeSelectionDictionary = CotisationModeSelectionDictionary.NewInstance
                If dicModeSelection.ContainsKey(value) Then Me.ModeSelection = dicModeSelection.Item(value)
            End If
        End Set
    End Property

    Public Property ModeSelection() As RefFacturationDivers
        Get
            Return _ModeSelection
        End Get
        Set(value As RefFacturationDivers)
            If Not Object.Equals(_ModeSelection, value) Then
                Me.OnPropertyChanging("ModeSelection", "CodeModeSelection", "LibelleModeSelection")
                _ModeSelection = value
                Me.OnPropertyChanged("ModeSelection", "CodeModeSelection", "LibelleModeSelection")
            End If
        End Set
    End Property

    Public ReadOnly Property LibelleModeSelection As String
        Get
            If _ModeSelection IsNot Nothing Then
                Return _ModeSelection.LibRef
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Nothing is turned into String.Empty before comparing, so Equals and the dictionary lookup
    ''' always get a string. The selection changes only when the dictionary holds the given code.
    ''' </summary>
    Public Property CodeDepartementSelection() As String
        Get
            If _DepartementSelection IsNot Nothing Then
                Return _DepartementSelection.ValRef
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then value = String.Empty
            If Not Me.CodeDepartementSelection.Equals(value) Then
                Dim dicDeptCotis As CotisationDeptSelectionDictionary = CotisationDeptSelectionDictionary.NewInstance
                If dicDeptCotis.ContainsKey(value) Then Me.DepartementSelection = dicDeptCotis.Item(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies DepartementSelectionEnum too, since it is derived from the code.
    ''' </summary>
    Public Property DepartementSelection() As RefFacturationDivers
        Get
            Return _DepartementSelection
        End Get
        Set(value As RefFacturationDivers)
            If Not Object.Equals(_DepartementSelection, value) Then
                Me.OnPropertyChanging("DepartementSelection", "CodeDepartementSelection", "LibelleDepartementSelection", "DepartementSelectionEnum")
                _DepartementSelection = value
                Me.OnPropertyChanged("DepartementSelection", "CodeDepartementSelection", "LibelleDepartementSelection", "DepartementSelectionEnum")
            End If
        End Set
    End Property

    Public ReadOnly Property LibelleDepartementSelection As String
        Get
            If _DepartementSelection IsNot Nothing Then
                Return _DepartementSelection.LibRef
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Maps the selection code to Departement: "67", "68", "AL" and "TD" give the four members
    ''' listed. With no selection or any other code it returns Nothing, which for an enumeration is
    ''' its zero value. Load(an, ...) applies the reverse mapping.
    ''' </summary>
    Public ReadOnly Property DepartementSelectionEnum As Departement
        Get
            If _DepartementSelection Is Nothing Then
                Return Nothing
            Else
                Select Case _DepartementSelection.ValRef
                    Case "67"
                        Return Departement.BAS_RHIN
                    Case "68"
                        Return Departement.HAUT_RHIN
                    Case "AL"
                        Return Departement.ALSACE
                    Case "TD"
                        Return Departement.TOUS_DEPT_SAUF_MSL
                    Case Else
                        Return Nothing
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' The same normalisation of Nothing to String.Empty as CodeDepartementSelection, then a lookup
    ''' that changes the sub-type only for a known code.
    ''' </summary>
    Public Property CodeSousTypeCotisation() As String
        Get
            If _SousTypeCotisation IsNot Nothing Then
                Return _SousTypeCotisation.ValRef
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then value = String.Empty
            If Not Me.CodeSousTypeCotisation.Equals(value) Then
                Dim dicCotisSousTyp As CotisationSousTypeDictionary = CotisationSousTypeDictionary.NewInstance
                If dicCotisSousTyp.ContainsKey(value) Then Me.SousTypeCotisation = dicCotisSousTyp.Item(value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies CompatibleEdition as well, since it is derived from the sub-type code.
    ''' </summary>
    Public Property SousTypeCotisation() As RefFacturationDivers
        Get
            Return _SousTypeCotisation
        End Get
        Set(value As RefFacturationDivers)
            If Not Object.Equals(_SousTypeCotisation, value) Then
                Me.OnPropertyChanging("SousTypeCotisation", "CodeSousTypeCotisation", "CompatibleEdition")
                _SousTypeCotisation = value
                Me.OnPropertyChanged("SousTypeCotisation", "CodeSousTypeCotisation", "CompatibleEdition")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the sub-type code to the document edition it suits. Codes not listed, including the
    ''' empty code when no sub-type is set, give TypeDocEdit.NonDefini.
    ''' </summary>
    Public ReadOnly Property CompatibleEdition As TypeDocEdit
        Get
            Select Case Me.CodeSousTypeCotisation
                Case "COBG" : Return TypeDocEdit.AppelCotisationBovin
                Case "COBO" : Return TypeDocEdit.AppelCotisationBovin
                Case "FOGD" : Return TypeDocEdit.AppelCotisationBovin
                Case "FOIP" : Return TypeDocEdit.AppelCotisationBovin
                Case "GDS" : Return TypeDocEdit.AppelCotisationBovin
                Case "IPG" : Return TypeDocEdit.AppelCotisationBovin
                Case "COOC" : Return TypeDocEdit.AppelCotisationOC
                Case "COOG" : Return TypeDocEdit.AppelCotisationOC
                Case "COVC" : Return TypeDocEdit.AppelCotisationVolaille
                Case "COVL" : Return TypeDocEdit.AppelCotisationVolaille
                Case "COVO" : Return TypeDocEdit.AppelCotisationVolaille
                Case Else : Return TypeDocEdit.NonDefini
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Turning reimbursement off resets FranchiseRemboursementN98 to 0 through its property,
    ''' keeping the franchise rule of OnValidating met.
    ''' </summary>
    Public Property AvecRemboursementN98() As Boolean
        Get
            Return _AvecRemboursementN98
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecRemboursementN98, value) Then
                Me.OnPropertyChanging("AvecRemboursementN98")
                _AvecRemboursementN98 = value
                If Not _AvecRemboursementN98 Then Me.FranchiseRemboursementN98 = 0
                Me.OnPropertyChanged("AvecRemboursementN98")
            End If
        End Set
    End Property

    Public Property FranchiseRemboursementN98() As Integer
        Get
            Return _FranchiseRemboursementN98
        End Get
        Set(value As Integer)
            If Not Object.Equals(_FranchiseRemboursementN98, value) Then
                Me.OnPropertyChanging("FranchiseRemboursementN98")
                _FranchiseRemboursementN98 = value
                Me.OnPropertyChanged("FranchiseRemboursementN98")
            End If
        End Set
    End Property

    ''' <summary>
    ''' MinValue means not set; see the "OC" rule in OnValidating.
    ''' </summary>
    Public Property DateRechercheActifOC() As Date
        Get
            Return _DtRechActifOC
        End Get
        Set(value As Date)
            If Not Object.Equals(_DtRechActifOC, value) Then
                Me.OnPropertyChanging("DateRechercheActifOC")
                _DtRechActifOC = value
                Me.OnPropertyChanged("DateRechercheActifOC")
            End If
        End Set
    End Property

    Public Property OnlyActifsDateJourTraitement() As Boolean
        Get
            Return _OnlyActifsDtJour
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_OnlyActifsDtJour, value) Then
                Me.OnPropertyChanging("OnlyActifsDateJourTraitement")
                _OnlyActifsDtJour = value
                Me.OnPropertyChanged("OnlyActifsDateJourTraitement")
            End If
        End Set
    End Property

    Public Property AvecForfaitNotificationElectronique() As Boolean
        Get
            Return _AvecForfaitNotifElec
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecForfaitNotifElec, value) Then
                Me.OnPropertyChanging("AvecForfaitNotificationElectronique")
                _AvecForfaitNotifElec = value
                Me.OnPropertyChanged("AvecForfaitNotificationElectronique")
            End If
        End Set
    End Property

    Public Property AvecCotisationCpb() As Boolean
        Get
            Return _AvecCotisationCPB
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecCotisationCPB, value) Then
                Me.OnPropertyChanging("AvecCotisationCpb")
                _AvecCotisationCPB = value
                Me.OnPropertyChanged("AvecCotisationCpb")
            End If
        End Set
    End Property

    Public Property AvecDocumentCirculationOC() As Boolean
        Get
            Return _AvecDocCircOC
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecDocCircOC, value) Then
                Me.OnPropertyChanging("AvecDocumentCirculationOC")
                _AvecDocCircOC = value
                Me.OnPropertyChanged("AvecDocumentCirculationOC")
            End If
        End Set
    End Property

    Public Property AvecForfaitElevageVolaille() As Boolean
        Get
            Return _AvecForfaitElevageVolaille
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecForfaitElevageVolaille, value) Then
                Me.OnPropertyChanging("AvecForfaitElevageVolaille")
                _AvecForfaitElevageVolaille = value
                Me.OnPropertyChanged("AvecForfaitElevageVolaille")
            End If
        End Set
    End Property

    Public Property AvecDetailVolaille() As Boolean
        Get
            Return _AvecDetailVolaille
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecDetailVolaille, value) Then
                Me.OnPropertyChanging("AvecDetailVolaille")
                _AvecDetailVolaille = value
                Me.OnPropertyChanged("AvecDetailVolaille")
            End If
        End Set
    End Property

    Public Property AvecFactBouclesN10() As Boolean
        Get
            Return _AvecFactBouclesN10
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactBouclesN10, value) Then
                Me.OnPropertyChanging("AvecFactBouclesN10")
                _AvecFactBouclesN10 = value
                Me.OnPropertyChanged("AvecFactBouclesN10")
            End If
        End Set
    End Property

    Public Property AvecFactBouclesR2Elec() As Boolean
        Get
            Return _AvecFactBouclesR2Elec
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactBouclesR2Elec, value) Then
                Me.OnPropertyChanging("AvecFactBouclesR2Elec")
                _AvecFactBouclesR2Elec = value
                Me.OnPropertyChanged("AvecFactBouclesR2Elec")
            End If
        End Set
    End Property

    Public Property NombreBovinsArrondi() As Boolean
        Get
            Return _NbBovinsArrondi
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_NbBovinsArrondi, value) Then
                Me.OnPropertyChanging("NombreBovinsArrondi")
                _NbBovinsArrondi = value
                Me.OnPropertyChanged("NombreBovinsArrondi")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changing the flag recomputes the barcode version between the changing and changed
    ''' notifications, and both name CodeBarreVersion. Turning the flag off then clears
    ''' TitreArticleFacultatif through its property, after this property's changed notification, so
    ''' the title raises its own pair.
    ''' </summary>
    Public Property AvecArticleFacultatif() As Boolean
        Get
            Return _AvecArticleFacultatif
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecArticleFacultatif, value) Then
                Me.OnPropertyChanging("AvecArticleFacultatif", "CodeBarreVersion")
                _AvecArticleFacultatif = value
                Me.MajCodeBarreVersion()
                Me.OnPropertyChanged("AvecArticleFacultatif", "CodeBarreVersion")
                If Not _AvecArticleFacultatif Then Me.TitreArticleFacultatif = String.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read-only. After loading, only MajCodeBarreVersion changes it, based on the optional-article
    ''' flag.
    ''' </summary>
    Public ReadOnly Property CodeBarreVersion As CodeBarreCotisationVersion
        Get
            Return _CodeBarreVersion
        End Get
    End Property

    Public Property TitreArticleFacultatif() As String
        Get
            Return _TitreArticleFacultatif
        End Get
        Set(value As String)
            If Not Object.Equals(_TitreArticleFacultatif, value) Then
                Me.OnPropertyChanging("TitreArticleFacultatif")
                _TitreArticleFacultatif = value
                Me.OnPropertyChanged("TitreArticleFacultatif")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Non-zero means a linked transfer type exists. HasTransfertAtm is notified as well because it
    ''' is derived from this code.
    ''' </summary>
    Public Property CodeTypeCotisationTransfertAtm() As Integer
        Get
            Return _CdTypeCotisTrfAtm
        End Get
        Set(value As Integer)
            If Not Object.Equals(_CdTypeCotisTrfAtm, value) Then
                Me.OnPropertyChanging("CodeTypeCotisationTransfertAtm", "HasTransfertAtm")
                _CdTypeCotisTrfAtm = value
                Me.OnPropertyChanged("CodeTypeCotisationTransfertAtm", "HasTransfertAtm")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any non-zero code counts, such as the id stored by CreateTypeCotisationPourTransfertAtm.
    ''' </summary>
    Public ReadOnly Property HasTransfertAtm As Boolean
        Get
            Return Not Me.CodeTypeCotisationTransfertAtm = 0
        End Get
    End Property

    ''' <summary>
    ''' Checks existence first and returns Nothing for an unknown or empty code instead of passing
    ''' it to GetOrganisme.
    ''' </summary>
    Public ReadOnly Property OrganismePrestation As Organisme
        Get
            If Not Organisme.OrganismeExists(_CdOrganismePrest) Then
                Return Nothing
            Else
                Return Organisme.GetOrganisme(_CdOrganismePrest)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A non-empty code unknown to Organisme is replaced by String.Empty before the comparison. The
    ''' field therefore holds a known code, an empty string, or Nothing when Nothing was assigned,
    ''' and OnValidating rejects the last two.
    ''' </summary>
    Public Property CodeOrganismePrestation As String
        Get
            Return _CdOrganismePrest
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) And Not Organisme.OrganismeExists(value) Then
                value = String.Empty
            End If
            If Not Object.Equals(_CdOrganismePrest, value) Then
                Me.OnPropertyChanging("OrganismePrestation", "CodeOrganismePrestation")
                _CdOrganismePrest = value
                Me.OnPropertyChanged("OrganismePrestation", "CodeOrganismePrestation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' ForcerDateValeur and DateValeurForcee are independent here. Turning forcing off does not
    ''' clear the date, and OnValidating has no rule linking them.
    ''' </summary>
    Public Property ForcerDateValeur() As Boolean
        Get
            Return _ForcerDateValeur
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_ForcerDateValeur, value) Then
                Me.OnPropertyChanging("ForcerDateValeur")
                _ForcerDateValeur = value
                Me.OnPropertyChanged("ForcerDateValeur")
            End If
        End Set
    End Property

    ''' <summary>
    ''' DateOnly field, sent as SqlDbType.Date on save.
    ''' </summary>
    Public Property DateValeurForcee() As DateOnly
        Get
            Return _DateValeurForcee
        End Get
        Set(value As DateOnly)
            If Not Object.Equals(_DateValeurForcee, value) Then
                Me.OnPropertyChanging("DateValeurForcee")
                _DateValeurForcee = value
                Me.OnPropertyChanged("DateValeurForcee")
            End If
        End Set
    End Property

    Public Property UtiliserDateMiseFacturation() As Boolean
        Get
            Return _UtiliserDateMiseFacturation
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_UtiliserDateMiseFacturation, value) Then
                Me.OnPropertyChanging("UtiliserDateMiseFacturation")
                _UtiliserDateMiseFacturation = value
                Me.OnPropertyChanged("UtiliserDateMiseFacturation")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from the owning organisation. No organisation, or one whose EstGds is False, gives
    ''' Detenteur; EstGds True gives OrganismeGestionnaire.
    ''' </summary>
    Public ReadOnly Property TypeAdresseFacturation As CotisTypeAdresseFact
        Get
            If Me.Organisme Is Nothing Then
                Return CotisTypeAdresseFact.Detenteur
            Else
                Select Case Me.Organisme.EstGds
                    Case True : Return CotisTypeAdresseFact.OrganismeGestionnaire
                    Case Else : Return CotisTypeAdresseFact.Detenteur
                End Select
            End If
        End Get
    End Property

    Public Property AvecCaisseCoupDurVolaille() As Boolean
        Get
            Return _AvecCaisseCoupDurVolaille
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecCaisseCoupDurVolaille, value) Then
                Me.OnPropertyChanging("AvecCaisseCoupDurVolaille")
                _AvecCaisseCoupDurVolaille = value
                Me.OnPropertyChanged("AvecCaisseCoupDurVolaille")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded lazily like Articles, through LoadRelatedCoupDurVolailleDetails.
    ''' </summary>
    Public ReadOnly Property DetailsCoupDurVolaille As TypeCotisationCoupDurVolailleDetailCollection
        Get
            Me.LoadRelatedCoupDurVolailleDetails()
            Return _DetailsCoupDurVolaille
        End Get
    End Property

    Public Property AvecFactMouvements() As Boolean
        Get
            Return _AvecFactMouvements
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactMouvements, value) Then
                Me.OnPropertyChanging("AvecFactMouvements")
                _AvecFactMouvements = value
                Me.OnPropertyChanged("AvecFactMouvements")
            End If
        End Set
    End Property

    ''' <summary>
    ''' OnValidating refuses this option together with AvecFactBouclesN10 or AvecFactBouclesN98; the
    ''' setter itself does not adjust them.
    ''' </summary>
    Public Property AvecFactBouclesNaisBovin() As Boolean
        Get
            Return _AvecFactBouclesNaisBov
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactBouclesNaisBov, value) Then
                Me.OnPropertyChanging("AvecFactBouclesNaisBovin")
                _AvecFactBouclesNaisBov = value
                Me.OnPropertyChanged("AvecFactBouclesNaisBovin")
            End If
        End Set
    End Property

    ''' <summary>
    ''' OnValidating refuses this option together with AvecFactBouclesR2Conv or
    ''' AvecFactBouclesR2Elec; the setter itself does not adjust them.
    ''' </summary>
    Public Property AvecFactBouclesR2() As Boolean
        Get
            Return _AvecFactBouclesR2
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactBouclesR2, value) Then
                Me.OnPropertyChanging("AvecFactBouclesR2")
                _AvecFactBouclesR2 = value
                Me.OnPropertyChanged("AvecFactBouclesR2")
            End If
        End Set
    End Property

    Public Property AvecFactBouclesN98() As Boolean
        Get
            Return _AvecFactBouclesN98
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactBouclesN98, value) Then
                Me.OnPropertyChanging("AvecFactBouclesN98")
                _AvecFactBouclesN98 = value
                Me.OnPropertyChanged("AvecFactBouclesN98")
            End If
        End Set
    End Property

    Public Property AvecFactBouclesR2Conv() As Boolean
        Get
            Return _AvecFactBouclesR2Conv
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactBouclesR2Conv, value) Then
                Me.OnPropertyChanging("AvecFactBouclesR2Conv")
                _AvecFactBouclesR2Conv = value
                Me.OnPropertyChanged("AvecFactBouclesR2Conv")
            End If
        End Set
    End Property

    Public Property AvecFactVeauxCPB() As Boolean
        Get
            Return _AvecFactVeauxCPB
        End Get
        Set(value As Boolean)
            If Not Object.Equals(_AvecFactVeauxCPB, value) Then
                Me.OnPropertyChanging("AvecFactVeauxCPB")
                _AvecFactVeauxCPB = value
                Me.OnPropertyChanged("AvecFactVeauxCPB")
            End If
        End Set
    End Property

#End Region

#Region " Membres "

    ''' <summary>
    ''' Créer une nouvelle instance de TypeCotisationArticle avec son parent TypeCotisation déjà renseigné
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewArticle() As TypeCotisationArticle
        ' The child receives this instance through its constructor, so it has its parent before it
        ' is added to Articles.
        Return New TypeCotisationArticle(Me)
    End Function

    ''' <summary>
    ''' Créer une nouvelle instance de TypeCotisationCoupDurVolailleDetail avec son parent TypeCotisation déjà renseigné
    ''' </summary>
    ''' <returns></returns>
    Public Function NewDetailCoupDurVolaille() As TypeCotisationCoupDurVolailleDetail
        Return New TypeCotisationCoupDurVolailleDetail(Me)
    End Function

    ''' <summary>
    ''' Permet de charger la collection _Articles si elle ne l'est pas encore
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadRelatedArticles()
        ' Replaces the field with the collection loaded for this entity. The handler is first
        ' removed from any previous collection, so the old one stops forwarding ListChanged here
        ' and the new one is not wired twice. A Nothing result from Load becomes a new empty
        ' collection, so callers get a collection rather than Nothing. The flag is set last.
        If Not _Loaded_Articles Then
            If _Articles IsNot Nothing Then RemoveHandler _Articles.ListChanged, AddressOf HandleSubCollectionsListChanged
            _Articles = TypeCotisationArticleCollection.Load(Me)
            If _Articles Is Nothing Then _Articles = TypeCotisationArticleCollection.NewInstance
            AddHandler _Articles.ListChanged, AddressOf HandleSubCollectionsListChanged

            _Loaded_Articles = True
        End If
    End Sub

    ''' <summary>
    ''' Permet de charger la collection _DetailsCoupDurVolaille si elle ne l'est pas encore
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadRelatedCoupDurVolailleDetails()
        ' The same load-and-rewire sequence as LoadRelatedArticles, for the poultry detail
        ' collection.
        If Not _Loaded_DetailsCoupDurVolaille Then
            If _DetailsCoupDurVolaille IsNot Nothing Then RemoveHandler _DetailsCoupDurVolaille.ListChanged, AddressOf HandleSubCollectionsListChanged
            _DetailsCoupDurVolaille = TypeCotisationCoupDurVolailleDetailCollection.Load(Me)
            If _DetailsCoupDurVolaille Is Nothing Then _DetailsCoupDurVolaille = TypeCotisationCoupDurVolailleDetailCollection.NewInstance
            AddHandler _DetailsCoupDurVolaille.ListChanged, AddressOf HandleSubCollectionsListChanged

            _Loaded_DetailsCoupDurVolaille = True
        End If
    End Sub

    ''' <summary>
    ''' Mise à jour de la version du code barre à utiliser en fonction de certains paramètres
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub MajCodeBarreVersion()

        ' NoVersion is left as is. Any other version follows the flag: True gives
        ' AvecArticleFacultatif and False gives SansArticleFacultatif. Notifications are raised
        ' only when the version actually changes.
        If _CodeBarreVersion <> CodeBarreCotisationVersion.NoVersion Then
            Dim newVersion As CodeBarreCotisationVersion = If(_AvecArticleFacultatif, CodeBarreCotisationVersion.AvecArticleFacultatif, CodeBarreCotisationVersion.SansArticleFacultatif)

            If Not Object.Equals(_CodeBarreVersion, newVersion) Then
                Me.OnPropertyChanging("CodeBarreVersion")
                _CodeBarreVersion = newVersion
                Me.OnPropertyChanged("CodeBarreVersion")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Créer et insère en base le type de cotisation associé au type de cotisation courant pour le transfert ATM
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateTypeCotisationPourTransfertAtm() As Boolean
        ' Refuses when a transfer type is already linked, so this method never creates a second
        ' one for the same source type.
        If Me.HasTransfertAtm Then
            UserMessage.MessageCritical("Erreur Transfert ATM", "La création d'un type de cotisation associé au type de cotisation n°{0} pour le transfert ATM ne peut se faire car ce type de cotisation a déjà un transfert associé.", Me.IdTypeCotisation)
            Return False
        End If

        'création du type de cotisation
        Dim typeCotisTempo As New TypeCotisation
        ' The new type copies the campaign, species, selection settings, sub-type and OC search
        ' options, and takes this type's owner as its prestation organisation. Its own owner is
        ' the organisation fetched by code. Every optional feature is turned off. The label is set
        ' only for species codes "BO" and "OC"; with any other code it stays empty, and
        ' OnValidating refuses the save.
        With typeCotisTempo
            .CodeCampagne = Me.CodeCampagne
            .Espece = Me.Espece
            .Organisme = Lordaren.InterServices.Objets.Organisme.GetOrganisme("ATMRU") 'organisme utilisé pour le transfert ATM
            .CodeOrganismePrestation = Me.CodeOrganisme
            .Prestation = Me.Prestation
            If Me.CodeEspece = "BO" Then
                .Libelle = "Transfert C.V.O Bovins " & Me.LibelleCampagne
            ElseIf Me.CodeEspece = "OC" Then
                .Libelle = "Transfert C.V.O Ovins/Caprins " & Me.LibelleCampagne
            End If
            .TauxMinRemiseNotifElectronique = 0
            .AvecRemiseNotifElectronique = False
            .MinimumNombreBovins = 0
            .MaximumNombreBovins = 0
            .ModeSelection = Me.ModeSelection
            .DepartementSelection = Me.DepartementSelection
            .SousTypeCotisation = Me.SousTypeCotisation
            .AvecRemboursementN98 = False
            .FranchiseRemboursementN98 = 0
            .DateRechercheActifOC = Me.DateRechercheActifOC
            .OnlyActifsDateJourTraitement = Me.OnlyActifsDateJourTraitement
            .AvecForfaitNotificationElectronique = False
            .AvecCotisationCpb = False
            .AvecDocumentCirculationOC = False
            .AvecForfaitElevageVolaille = False
            .AvecDetailVolaille = False
            .AvecFactBouclesN10 = False
            .AvecFactBouclesR2Elec = False
            .NombreBovinsArrondi = False
            .AvecArticleFacultatif = False
            .TitreArticleFacultatif = String.Empty
        End With

        ' Only articles whose ModeDecompteEstCvo is True are copied, as new articles without a
        ' parent; DependanceUpdateAfterAdding assigns the new type as their parent when it saves
        ' them.
        For Each artItem In Me.Articles
            If artItem.ModeDecompteEstCvo Then
                Dim envArtItem As New TypeCotisationArticle
                envArtItem.ModeDecompte = artItem.ModeDecompte
                envArtItem.TarifArticle = artItem.TarifArticle
                envArtItem.QuantiteFixe = artItem.QuantiteFixe
                envArtItem.Facultatif = artItem.Facultatif
                envArtItem.FacultatifActiveDefaut = artItem.FacultatifActiveDefaut
                typeCotisTempo.Articles.Add(envArtItem)
            End If
        Next

        ' The new type must be saved first, because its IdTypeCotisation exists only after the
        ' save and becomes this type's CodeTypeCotisationTransfertAtm. If that save fails, nothing
        ' is linked and False is returned.
        If Not typeCotisTempo.SaveToDatabase Then Return False

        'mise à jour du type de cotisation courant
        Me.CodeTypeCotisationTransfertAtm = typeCotisTempo.IdTypeCotisation
        ' Saves this type with the link through MyBase.SaveToDatabase. If this second save fails,
        ' the new type remains in the database, and this instance keeps the link in memory only.
        If Not MyBase.SaveToDatabase Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Forwards changes in either child collection as a property change on the parent, named after
    ''' the collection. Changes that GetElementIsProcessingMajSync flags go through
    ''' OnPropertyChangedWithKeepDatastate instead of OnPropertyChanged.
    ''' </summary>
    Private Sub HandleSubCollectionsListChanged(sender As Object, e As ListChangedEventArgs)
        Dim isSynchroMaj As Boolean = UpdatableDataEntity.GetElementIsProcessingMajSync(e)

        If sender Is _Articles Then
            If isSynchroMaj Then
                Me.OnPropertyChangedWithKeepDatastate("Articles")
            Else
                Me.OnPropertyChanged("Articles")
            End If
        End If

        If sender Is _DetailsCoupDurVolaille Then
            If isSynchroMaj Then
                Me.OnPropertyChangedWithKeepDatastate("DetailsCoupDurVolaille")
            Else
                Me.OnPropertyChanged("DetailsCoupDurVolaille")
            End If
        End If
    End Sub

#End Region

#Region " Load "

    ''' <summary>
    ''' Shared single-row read by id through the stored procedure, used by Load(id) and by
    ''' ReloadDataRow.
    ''' </summary>
    Private Shared Function ReadData(idTypeCotis As Integer) As DataRow
        Const SQL_SELECT As String = "dbo.sp_get_FAC_TYPE_COTISATION_Id"
        Const PARAM_ID As String = "@IdTypeCotisation"

        Return CType(NewInterServicesDataWorker.NewInstance, SqlServerWorker).GetDataRow(CommandType.StoredProcedure, SQL_SELECT, New SqlParameter() {New SqlParameter(PARAM_ID, idTypeCotis)})
    End Function

    ''' <summary>
    ''' Private: outside code reaches it through GetTypeCotisation and TypeCotisationExists, which
    ''' cache the result. Returns Nothing when no row comes back.
    ''' </summary>
    Private Shared Function Load(idTypeCotis As Integer) As TypeCotisation
        Dim dRow As DataRow = ReadData(idTypeCotis)
        If dRow IsNot Nothing Then
            Return New TypeCotisation(dRow, 1)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds the type for a campaign, species, owner, department and sub-type. The department is
    ''' turned into its selection code, the reverse of DepartementSelectionEnum, and any other value
    ''' sends "%". Only the campaign is checked for Nothing; the strings go to the procedure as
    ''' given. The result is not added to the shared cache.
    ''' </summary>
    Public Shared Function Load(an As Annee, espece As String, cdOrganisme As String,
                                dept As Departement, sousTypeCotisation As String) As TypeCotisation

        ArgumentNullException.ThrowIfNull(an, NameOf(an))

        Dim deptSelect As String
        Select Case dept
            Case Departement.BAS_RHIN : deptSelect = "67"
            Case Departement.HAUT_RHIN : deptSelect = "68"
            Case Departement.ALSACE : deptSelect = "AL"
            Case Departement.TOUS_DEPT_SAUF_MSL : deptSelect = "TD"
            Case Else : deptSelect = "%"
        End Select

        Const SQL_SELECT As String = "dbo.sp_get_FAC_TYPE_COTISATION"
        Const PARAM_ANNEE As String = "@CdCampagne"
        Const PARAM_ESPECE As String = "@Espece"
        Const PARAM_CDORGAN As String = "@CdOrganisme"
        Const PARAM_DEPT As String = "@DepartementSelection"
        Const PARAM_SOUSTYPE As String = "@SousTypeCotisation"

        Dim dRow As DataRow = CType(NewInterServicesDataWorker.NewInstance, SqlServerWorker).GetDataRow(CommandType.StoredProcedure, SQL_SELECT, New SqlParameter() {
            New SqlParameter(PARAM_ANNEE, an.Notation2Chiffres),
            New SqlParameter(PARAM_ESPECE, espece),
            New SqlParameter(PARAM_CDORGAN, cdOrganisme),
            New SqlParameter(PARAM_DEPT, deptSelect),
            New SqlParameter(PARAM_SOUSTYPE, sousTypeCotisation)})
        If dRow IsNot Nothing Then
            Return New TypeCotisation(dRow, 1)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The scalar returned by the procedure is converted with CInt and compared with 0, so any
    ''' count above 0 means the type is in use.
    ''' </summary>
    Public Shared Function IsUsed(typeCotis As TypeCotisation) As Boolean
        ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

        Const sqlSELECT As String = "dbo.sp_getused_FAC_TYPE_COTISATION"
        Const prmCDTYPECOTIS As String = "@CdTypeCotisation"

        Return CInt(CType(NewInterServicesDataWorker.NewInstance, SqlServerWorker).ExecuteScalar(CommandType.StoredProcedure, sqlSELECT, New SqlParameter() {New SqlParameter(prmCDTYPECOTIS, typeCotis.IdTypeCotisation)})) > 0

    End Function

#End Region

#Region "Dictionnary"

    ''' <summary>
    ''' Shared cache of loaded types by id, created on first use through Dictionary and dropped by
    ''' ResetDictionary; every caller shares it.
    ''' </summary>
    Private Shared _DicTypeCotisation As TypeCotisationDictionary
    Private Shared ReadOnly Property Dictionary As TypeCotisationDictionary
        Get
            If _DicTypeCotisation Is Nothing Then
                _DicTypeCotisation = New TypeCotisationDictionary
            End If
            Return _DicTypeCotisation
        End Get
    End Property

    ''' <summary>
    ''' Checks the cache first and loads from the database once on a miss. Ids that do not exist are
    ''' not cached, so each lookup of a missing id queries again. The returned instance is the
    ''' cached one, so changes made to it are seen by every later lookup.
    ''' </summary>
    Public Shared Function GetTypeCotisation(idTypeCotis As Integer) As TypeCotisation
        If Dictionary.ContainsKey(idTypeCotis) Then
            Return Dictionary.Item(idTypeCotis)
        Else
            UpdateDictionary(idTypeCotis)
            If Dictionary.ContainsKey(idTypeCotis) Then
                Return Dictionary.Item(idTypeCotis)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same load-on-miss path as GetTypeCotisation, so checking existence also caches a
    ''' type that is found.
    ''' </summary>
    Public Shared Function TypeCotisationExists(idTypeCotis As Integer) As Boolean
        If Dictionary.ContainsKey(idTypeCotis) Then
            Return True
        Else
            UpdateDictionary(idTypeCotis)
            Return Dictionary.ContainsKey(idTypeCotis)
        End If
    End Function

    ''' <summary>
    ''' Adds only a type that was found. Both callers have just seen the id absent, so Add does not
    ''' meet a duplicate key.
    ''' </summary>
    Private Shared Sub UpdateDictionary(idTypeCotis As Integer)
        Dim loadType As TypeCotisation = Load(idTypeCotis)
        If loadType IsNot Nothing Then
            Dictionary.Add(idTypeCotis, loadType)
        End If
    End Sub

    ''' <summary>
    ''' Drops the whole cache; the next access to Dictionary creates an empty one, and types reload
    ''' on demand.
    ''' </summary>
    Public Shared Sub ResetDictionary()
        _DicTypeCotisation = Nothing
    End Sub

    ''' <summary>
    ''' Removes one id if the cache exists and holds it. Otherwise nothing happens, and the cache is
    ''' not created.
    ''' </summary>
    Private Shared Sub ResetDictionary(idTypeCotis As Integer)
        If _DicTypeCotisation IsNot Nothing AndAlso _DicTypeCotisation.ContainsKey(idTypeCotis) Then
            _DicTypeCotisation.Remove(idTypeCotis)
        End If
    End Sub

    ''' <summary>
    ''' Serializable Dictionary subclass keyed by type id; its serialization constructor and
    ''' GetObjectData only forward to Dictionary(Of Integer, TypeCotisation).
    ''' </summary>
    <Serializable()>
    Private NotInheritable Class TypeCotisationDictionary : Inherits Dictionary(Of Integer, TypeCotisation)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Constructeur pour la sérialisation
        ''' </summary>
        ''' <param name="info"></param>
        ''' <param name="context"></param>
        ''' <remarks></remarks>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Permet de serialiser l'objet
        ''' </summary>
        ''' <param name="info"></param>
        ''' <param name="context"></param>
        ''' <remarks></remarks>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

    End Class

#End Region

#Region " Fields "

    ''' <summary>
    ''' Nothing until set or loaded. OnValidating requires it, and the save dereferences it without
    ''' a null test.
    ''' </summary>
    Private _Campagne As Annee
    Private _Espece As RefFacturationDivers

    ''' <summary>
    ''' Id de la prestation utilisée pour la factu des cotisations
    ''' </summary>
    Private _CdPrestation As Integer

    ''' <summary>
    ''' A False _Loaded_ flag makes the next property read load that collection from the database.
    ''' Each fill clears both flags, and serialization carries them with their collections.
    ''' </summary>
    Private _Loaded_Articles As Boolean
    Private _Articles As TypeCotisationArticleCollection
    Private _Loaded_DetailsCoupDurVolaille As Boolean
    Private _DetailsCoupDurVolaille As TypeCotisationCoupDurVolailleDetailCollection

    ''' <summary>
    ''' Minimum rate for the electronic notification discount; 0 when the option is off, kept so by
    ''' the AvecRemiseNotifElectronique setter and OnValidating.
    ''' </summary>
    Private _TauxMinRemiseNotifElectronique As Integer
    ''' <summary>
    ''' Détermine si on a ou non une remise pour notification électronique pour la cotisation.
    ''' </summary>
    Private _AvecRemiseNotifElectronique As Boolean

    ''' <summary>
    ''' 0 on either limit means not set, and a NULL column loads as 0.
    ''' </summary>
    Private _MinNbBovins As Decimal
    Private _MaxNbBovins As Decimal
    Private _Libelle As String
    Private _ModeSelection As RefFacturationDivers
    Private _DepartementSelection As RefFacturationDivers
    Private _SousTypeCotisation As RefFacturationDivers
    Private _AvecRemboursementN98 As Boolean
    ''' <summary>
    ''' 0 when reimbursement is off, kept so by the AvecRemboursementN98 setter.
    ''' </summary>
    Private _FranchiseRemboursementN98 As Integer
    ''' <summary>
    ''' DateTime.MinValue when no search date is set.
    ''' </summary>
    Private _DtRechActifOC As Date
    Private _OnlyActifsDtJour As Boolean
    Private _AvecForfaitNotifElec As Boolean

    Private _AvecCotisationCPB As Boolean
    Private _AvecDocCircOC As Boolean   'Ovin/Caprin
    Private _AvecForfaitElevageVolaille As Boolean
    Private _AvecDetailVolaille As Boolean

    Private _AvecFactBouclesN10 As Boolean
    Private _AvecFactBouclesR2Elec As Boolean
    Private _NbBovinsArrondi As Boolean
    Private _AvecArticleFacultatif As Boolean
    ''' <summary>
    ''' Recomputed by MajCodeBarreVersion from _AvecArticleFacultatif, except when it is NoVersion.
    ''' </summary>
    Private _CodeBarreVersion As CodeBarreCotisationVersion
    Private _TitreArticleFacultatif As String

    ''' <summary>
    ''' Id of the linked transfer type; 0 means none.
    ''' </summary>
    Private _CdTypeCotisTrfAtm As Integer

    ''' <summary>
    ''' Prestation organisation code, limited by its setter to a known code, an empty string or
    ''' Nothing.
    ''' </summary>
    Private _CdOrganismePrest As String

    Private _ForcerDateValeur As Boolean
    ''' <summary>
    ''' Kept independently of _ForcerDateValeur; read through DateOnlyHelper.FromDB and sent as
    ''' SqlDbType.Date.
    ''' </summary>
    Private _DateValeurForcee As DateOnly
    Private _UtiliserDateMiseFacturation As Boolean

    Private _AvecCaisseCoupDurVolaille As Boolean

    Private _AvecFactMouvements As Boolean
    Private _AvecFactBouclesNaisBov As Boolean
    Private _AvecFactBouclesR2 As Boolean
    Private _AvecFactBouclesN98 As Boolean
    Private _AvecFactBouclesR2Conv As Boolean
    Private _AvecFactVeauxCPB As Boolean

#End Region

End Class

End Namespace
