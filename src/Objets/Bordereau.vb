Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Table/Vue : FAC_BORDEREAU
    '''CLE : IdBordereau INT
    '''Colonnes : IdBordereau, CdOrganisme, AnneeCompta ('YY'), NumOrdre, DtEmission, DtValidation,
    '''           CdTypeValidation, CdTypeCotisation, ModeTri, CdBordereauATM
    '''
    '''</remarks>
    '''<summary>
    ''' Bordereau de paiements : regroupe les paiements validés d'un même type de validation
    ''' (chèque, espèces, ...) pour un type de cotisation. Ses factures sont celles de ses
    ''' paiements ; ses totaux sont calculés depuis les deux collections.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class Bordereau
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of Bordereau)
        Implements ITotauxCvo
        Implements IExportableFacturation
        Implements IReversementCvo

#Region "Constructeurs"

        ''' <summary>
        ''' Constructeur pour nouveau bordereau, daté du jour et complet.
        ''' </summary>
        Public Sub New()
            ' The base receives Grantee followed by NeedEditor three times. The DataRow
            ' constructor passes the same four rules, so new and loaded bordereaux have the same
            ' authorization set.
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor)
            ' The emission date defaults to today. OnValidating rejects DateOnly.MinValue, so
            ' without this default a new bordereau would fail validation until a date is entered.
            _DtEmission = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
            ' By the ModeTri summary, "O" sorts invoices by Octagri code at printing. NewPartiel
            ' copies this value into sample bordereaux, so they print in the same order.
            _ModeTri = "O"
            ' Only NewPartiel changes this afterwards, setting Partiel. Every bordereau built
            ' through the public constructors stays Complet.
            _ModeCreation = ModeBordereau.Complet
        End Sub

        ''' <summary>
        ''' Constructeur pour un nouveau bordereau des paiements validés d'un type de validation
        ''' pour un type de cotisation. Les paiements candidats (validés, sans bordereau) sont
        ''' chargés et repris dans le bordereau.
        ''' </summary>
        Public Sub New(typCot As TypeCotisation, typeValidation As String, anneeCompta As GallaTor.Objets.References.Annee)
            ' Chaining to the parameterless constructor first sets the emission date, the sort
            ' mode "O" and the Complet mode. The assignments below only fill in the cotisation
            ' context.
            Me.New()
            ArgumentNullException.ThrowIfNull(typCot, NameOf(typCot))
            ArgumentNullException.ThrowIfNull(anneeCompta, NameOf(anneeCompta))
            ' The organisme is taken from the cotisation type. This makes
            ' LibelleNumeroBordereauComplet and the comptabilité checks in OnValidating depend on
            ' that type's organisme.
            Me.Organisme = typCot.Organisme
            _AnneeCompta = anneeCompta
            _CdTypeValidation = typeValidation
            ' The code and the object are set together and the loaded flag is raised. The
            ' TypeCotisation getter then returns typCot directly instead of fetching it again by
            ' code.
            _CdTypeCotisation = typCot.IdTypeCotisation
            _TypeCotisation = typCot
            _Loaded_TypeCotisation = True
            ' Per the constructor summary, this loads the validated payments that have no
            ' bordereau for this validation type and cotisation type. A Nothing result is
            ' tolerated and gives an empty bordereau, which OnValidating then rejects for lacking
            ' a payment.
            Dim candidats As PaiementCollection = PaiementCollection.Load(typeValidation, typCot)
            ' The candidates are copied into a fresh collection rather than kept as loaded. The
            ' bordereau therefore owns its own list, and the ListChanged handler is attached to
            ' that list only.
            _Paiements = PaiementCollection.NewInstance()
            If candidats IsNot Nothing Then
                For Each p As Paiement In candidats
                    _Paiements.Add(p)
                Next
            End If
            ' The handler is attached after the copy loop. The initial adds therefore raise no
            ' Paiements/NombrePaiements notifications and do not invalidate totals already marked
            ' as unloaded.
            AddHandler _Paiements.ListChanged, AddressOf HandleSubCollectionsListChanged
            ' The payments are flagged as loaded so the Paiements getter does not replace them.
            ' Because IdBordereau is still 0, LoadRelatedPaiements would otherwise swap them for
            ' an empty collection.
            _Loaded_Paiements = True
            ' The factures are left unloaded on purpose. At first read, LoadRelatedFactures finds
            ' no id and builds them from the payments copied above. Note that the payments'
            ' CodeBordereau is only set later, in DependanceUpdateAfterAdding.
            _Loaded_Factures = False
        End Sub

        ''' <summary>
        ''' Used only by Load. The base constructor fills the fields from the row through
        ''' FillEntityFromDataRow.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, dRow, rowPosition)
            ' A bordereau read from the base is always complete; only NewPartiel produces Partiel
            ' ones.
            _ModeCreation = ModeBordereau.Complet
        End Sub

        ''' <summary>
        ''' This constructor exists for standard .NET deserialization. The owned fields are restored
        ''' by InternalDeserializeOwnedData.
        ''' </summary>
        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>
        ''' The override adds nothing and defers to the base. It is kept so the class carries the
        ''' SecurityCritical attribute expected on GetObjectData.
        ''' </summary>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' L'ordre d'écriture doit rester celui de InternalDeserializeOwnedData.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ' The base data is written first, and InternalDeserializeOwnedData reads it back first
            ' as well. Any field added here must be inserted at the same position in both methods,
            ' or every later field is read shifted.
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                .WriteObject(_AnneeCompta)
                .WriteOptimized(_NumOrdre)
                .WriteOptimized(_DtEmission)
                .WriteOptimized(_DtValidation)
                .WriteOptimized(_CdTypeValidation)
                .WriteOptimized(_CdTypeCotisation)
                .WriteOptimized(_ModeTri)
                .WriteOptimized(_CdBordereauAtm)
                ' The enum is written as an Int32 and cast back with CType when reading.
                ' Reordering ModeBordereau members would therefore change the meaning of streams
                ' written earlier.
                .WriteOptimized(CInt(_ModeCreation))
                ' Each loaded flag is written just before its collection or totals. A reader then
                ' knows whether a Nothing or stale value is meant to be reloaded. _TypeCotisation
                ' and its flag are not part of this stream.
                .Write(_Loaded_Paiements)
                .WriteObject(_Paiements)
                .Write(_Loaded_Factures)
                .WriteObject(_Factures)
                .Write(_Loaded_Totaux)
                ' The cached totals travel with their flag. When _Loaded_Totaux is True, the
                ' deserialized object returns them without touching the payments or factures.
                .WriteOptimized(_MontantTotal)
                .WriteOptimized(_TotalHT)
                .WriteOptimized(_TotalTva)
                .WriteOptimized(_TotalTtc)
            End With
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            ' Reads must mirror InternalSerializeOwnedData exactly in order and type. For example,
            ' _NumOrdre is written as a Short and read as ReadOptimizedInt16, while
            ' _CdBordereauAtm is written as an Integer and read as ReadOptimizedInt32.
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _AnneeCompta = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
                _NumOrdre = .ReadOptimizedInt16
                _DtEmission = .ReadOptimizedDateOnly
                _DtValidation = .ReadOptimizedDateOnly
                _CdTypeValidation = .ReadOptimizedString
                _CdTypeCotisation = .ReadOptimizedInt32
                _ModeTri = .ReadOptimizedString
                _CdBordereauAtm = .ReadOptimizedInt32
                _ModeCreation = CType(.ReadOptimizedInt32, ModeBordereau)
                _Loaded_Paiements = .ReadBoolean
                ' The collection is restored without reattaching HandleSubCollectionsListChanged.
                ' Only LoadRelatedPaiements and the cotisation constructor attach that handler.
                _Paiements = DirectCast(.ReadObject(), PaiementCollection)
                _Loaded_Factures = .ReadBoolean
                _Factures = DirectCast(.ReadObject(), FactureCollection)
                _Loaded_Totaux = .ReadBoolean
                _MontantTotal = .ReadOptimizedDecimal
                _TotalHT = .ReadOptimizedDecimal
                _TotalTva = .ReadOptimizedDecimal
                _TotalTtc = .ReadOptimizedDecimal
            End With
        End Sub

#End Region

#Region "Copie"

        Public Function Copy() As Bordereau Implements ICopyable(Of Bordereau).Copy
            ' The copy comes from the base CopyCore and is cast back. The sample and remainder
            ' fields are NonSerialized, so whether they survive depends on how CopyCore duplicates
            ' the object.
            Return DirectCast(MyBase.CopyCore(), Bordereau)
        End Function

#End Region

#Region "Champs privés"

        Private _AnneeCompta As GallaTor.Objets.References.Annee
        Private _NumOrdre As Short
        Private _DtEmission As DateOnly
        Private _DtValidation As DateOnly
        Private _CdTypeValidation As String
        Private _CdTypeCotisation As Integer
        Private _ModeTri As String
        Private _CdBordereauAtm As Integer
        Private _ModeCreation As ModeBordereau

        Private _Loaded_TypeCotisation As Boolean
        Private _TypeCotisation As TypeCotisation

        Private _Loaded_Paiements As Boolean
        Private _Paiements As PaiementCollection

        Private _Loaded_Factures As Boolean
        Private _Factures As FactureCollection

        Private _Loaded_Totaux As Boolean
        Private _MontantTotal As Decimal
        Private _TotalHT As Decimal
        Private _TotalTva As Decimal
        Private _TotalTtc As Decimal

        ''' <summary>Echantillon / reste construits par BuildEchantillon (non sérialisés).</summary>
        <NonSerialized()> Private _Echantillon As Bordereau
        ''' <summary>
        ''' These three fields are filled together by BuildEchantillon and reset together at its
        ''' start. HasEchantillon depends only on _Echantillon.
        ''' </summary>
        <NonSerialized()> Private _Reste As Bordereau
        <NonSerialized()> Private _NbEchantillon As Integer

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' The base uses this to reread the row by primary key through the same stored
                ' procedure as Load.
                Return ReadData(Me.IdBordereau)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                ' A new worker instance is returned on each access rather than a shared one.
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key is set before anything else, so IdBordereau is valid for the rest of the row
            ' mapping and for later lazy loads.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdBordereau")))
            CodeOrganisme = dRow("CdOrganisme").ToString.Trim
            ' The stored two-character year, e.g. "24", is trimmed and wrapped in an Annee.
            ' InternalSaveEntityToDatabase writes it back through Notation2Chiffres.
            _AnneeCompta = New GallaTor.Objets.References.Annee(dRow("AnneeCompta").ToString.Trim)
            _NumOrdre = CShort(dRow("NumOrdre"))
            _DtEmission = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtEmission")
            _DtValidation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtValidation")
            ' Nullable columns map to neutral values: an empty string for text and 0 for codes.
            ' The rest of the class treats 0 as "none", as in EstReverseAtm, the TypeCotisation
            ' lookup and the DBNull mapping when saving.
            _CdTypeValidation = If(dRow.IsNull("CdTypeValidation"), String.Empty, dRow("CdTypeValidation").ToString.Trim)
            _CdTypeCotisation = If(dRow.IsNull("CdTypeCotisation"), 0, CInt(dRow("CdTypeCotisation")))
            _ModeTri = If(dRow.IsNull("ModeTri"), String.Empty, dRow("ModeTri").ToString.Trim)
            _CdBordereauAtm = If(dRow.IsNull("CdBordereauATM"), 0, CInt(dRow("CdBordereauATM")))
            ' Les éléments liés sont relus à la prochaine lecture.
            _Loaded_TypeCotisation = False
            ' Clearing the flags makes the next read of Paiements, Factures or a total reload from
            ' this row's id. Without this, a reload would keep lists that belonged to the previous
            ' state.
            _Loaded_Paiements = False
            _Loaded_Factures = False
            _Loaded_Totaux = False
        End Sub

        ''' <summary>
        ''' Ajout, modification ou suppression par dbo.Action_FAC_BORDEREAU (@MODE A, U ou D). Sur un
        ''' ajout, la procédure renvoie le nouvel identifiant ; le numéro d'ordre est attribué par
        ''' la base quand il vaut 0.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' One procedure serves all three modes. The mode character and every column are always
            ' sent, so the procedure decides which ones to use.
            Dim parMode As New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)}
            Dim parId As New SqlParameter("@IdBordereau", SqlDbType.Int) With {.Value = FillParameter(IdBordereau)}
            Dim parOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5) With {.Value = FillParameter(CodeOrganisme)}
            ' A missing year is sent as DBNull rather than through FillParameter, because the
            ' value sent is the Annee's 2-digit notation, not the object.
            Dim parAnnee As New SqlParameter("@AnneeCompta", SqlDbType.Char, 2) With {.Value = If(_AnneeCompta Is Nothing, DBNull.Value, CObj(_AnneeCompta.Notation2Chiffres))}
            ' _NumOrdre is sent as is, including 0. Per the summary, 0 asks the base to assign the
            ' number on an add.
            Dim parNum As New SqlParameter("@NumOrdre", SqlDbType.SmallInt) With {.Value = _NumOrdre}
            Dim parEmission As New SqlParameter("@DtEmission", SqlDbType.DateTime) With {.Value = FillParameter(_DtEmission)}
            Dim parValidation As New SqlParameter("@DtValidation", SqlDbType.DateTime) With {.Value = FillParameter(_DtValidation)}
            Dim parTypeValid As New SqlParameter("@CdTypeValidation", SqlDbType.VarChar, 4) With {.Value = FillParameter(_CdTypeValidation)}
            ' Codes of 0 or less are sent as NULL. This matches FillEntityFromDataRow, which reads
            ' a NULL back as 0, so the value round-trips. The same applies to the ATM code below.
            Dim parTypeCot As New SqlParameter("@CdTypeCotisation", SqlDbType.Int) With {.Value = If(_CdTypeCotisation > 0, CObj(_CdTypeCotisation), DBNull.Value)}
            Dim parTri As New SqlParameter("@ModeTri", SqlDbType.Char, 1) With {.Value = FillParameter(_ModeTri)}
            Dim parAtm As New SqlParameter("@CdBordereauATM", SqlDbType.Int) With {.Value = If(_CdBordereauAtm > 0, CObj(_CdBordereauAtm), DBNull.Value)}

            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_BORDEREAU",
                                              parMode, parId, parOrga, parAnnee, parNum, parEmission, parValidation,
                                              parTypeValid, parTypeCot, parTri, parAtm)

            ' The base interprets the procedure result. Per the summary, an add returns the new
            ' identifier, which the base is expected to store before IdBordereau is read below.
            Dim result As Boolean = ProcessEntityWithUpdateResults(queryResult)
            ' Le numéro est attribué par la base à l'ajout : il est relu de la ligne créée.
            If result AndAlso mode = "A" AndAlso _NumOrdre = 0 Then
                Dim dRow As DataRow = ReadData(Me.IdBordereau)
                If dRow IsNot Nothing AndAlso Not dRow.IsNull("NumOrdre") Then
                    ' The KeepDatastate variant is used for the notification, because the value
                    ' comes from the base and is not a user edit.
                    OnPropertyChanging(NameOf(NumeroOrdre))
                    _NumOrdre = CShort(dRow("NumOrdre"))
                    OnPropertyChangedWithKeepDatastate(NameOf(NumeroOrdre))
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Une fois la ligne ajoutée (et son identifiant connu), chaque paiement repris dans le
        ''' bordereau lui est rattaché et enregistré. Le premier échec fait échouer l'ajout.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            ' Only payments held in memory are attached. This is the path that gives payments
            ' taken over by the cotisation constructor their bordereau id, since the id did not
            ' exist when they were added.
            If _Loaded_Paiements AndAlso _Paiements IsNot Nothing Then
                For Each p As Paiement In _Paiements
                    ' A payment already carrying this id is not saved again. With three payments
                    ' of which one was already attached, two saves are made, and the first one
                    ' that fails stops the loop and the add.
                    If p.CodeBordereau <> Me.IdBordereau Then
                        p.CodeBordereau = Me.IdBordereau
                        If Not p.SaveToDatabase() Then Return False
                    End If
                Next
                ' Once the payments point to the saved bordereau, factures and totals are reread.
                ' LoadRelatedFactures now goes through FactureCollection.Load, and MontantTotal
                ' filters on the real id.
                _Loaded_Factures = False
                _Loaded_Totaux = False
            End If
            Return MyBase.DependanceUpdateAfterAdding
        End Function

        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' Seuls les paiements déjà chargés et modifiés sont enregistrés.
            If _Loaded_Paiements AndAlso _Paiements IsNot Nothing AndAlso _Paiements.IsDirty Then
                ' The collection saves its own dirty items. This covers payments detached by
                ' RetirerPaiement, whose CodeBordereau was set to 0 while they stayed in the list.
                If Not _Paiements.SaveToDatabase() Then Return False
            End If
            Return MyBase.DependanceUpdateBeforeModifying
        End Function

        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            ' Les paiements libérés par Delete sont enregistrés avant la suppression de la ligne.
            If Me.Paiements IsNot Nothing AndAlso Me.Paiements.IsDirty Then
                ' Unlike the modify path, this reads the Paiements property, so unloaded payments
                ' are loaded before the dirty check. Delete has normally loaded them already while
                ' detaching them.
                If Not Me.Paiements.SaveToDatabase() Then Return False
            End If
            Return MyBase.DependanceUpdateBeforeDeleting
        End Function

        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            ' The base validation runs first. The checks below only add failures: they set
            ' Validated to False but never set it back to True.
            MyBase.OnValidating(e)

            ' Une seule règle en échec est signalée à la fois, dans cet ordre.
            If Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme émetteur de ce bordereau est obligatoire !")
                e.Validated = False
            ElseIf Organisme.HasComptabilite = False Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "L'organisme rattaché à ce bordereau n'est pas valide car il n'a pas de comptabilité définie !")
                e.Validated = False
            ElseIf _AnneeCompta Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année comptable de ce bordereau est obligatoire !")
                e.Validated = False
            ElseIf _DtEmission = DateOnly.MinValue Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date d'émission de ce bordereau est obligatoire !")
                e.Validated = False
            ElseIf String.IsNullOrEmpty(_CdTypeValidation) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de paiement de ce bordereau est obligatoire !")
                e.Validated = False
            ElseIf _CdTypeCotisation <= 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de cotisation de ce bordereau est obligatoire !")
                e.Validated = False
            ElseIf HasValidation AndAlso _DtValidation < _DtEmission Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de validation de ce bordereau ne peut être antérieure à sa date d'émission !")
                e.Validated = False
            ElseIf Me.DataState <> DataState.Ready AndAlso NombrePaiements = 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un bordereau doit comporter au moins un paiement !")
                e.Validated = False
            End If
        End Sub

        ''' <summary>
        ''' Refusée pour un bordereau validé ou reversé ATM. Sinon les paiements sont détachés du
        ''' bordereau (enregistrés avant la suppression de la ligne).
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' Both refusals come before any payment is touched, so a refused deletion leaves the
            ' payments unchanged.
            If HasValidation Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le bordereau '{0}' ne peut être supprimé car il est validé !", LibelleNumeroBordereauComplet)
                Return False
            End If
            If _CdBordereauAtm <> 0 Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le bordereau '{0}' ne peut être supprimé car il est reversé dans un bordereau ATM !", LibelleNumeroBordereauComplet)
                Return False
            End If
            If Me.Paiements IsNot Nothing Then
                ' Setting the code to 0 marks each payment as dirty.
                ' DependanceUpdateBeforeDeleting then saves them before the row is removed, so the
                ' payments become free for another bordereau.
                For Each p As Paiement In Me.Paiements
                    p.CodeBordereau = 0
                Next
            End If
            Return MyBase.Delete
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The id is formatted invariantly, so the business identity does not depend on the
                ' current culture.
                Return Me.IdBordereau.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Bordereau"
            End Get
        End Property

#End Region

#Region "Propriétés"

        Public ReadOnly Property IdBordereau As Integer
            Get
                Return CInt(MyBase.DatabasePrimaryKeyValue)
            End Get
        End Property

        Public Property AnneeComptable As GallaTor.Objets.References.Annee
            Get
                Return _AnneeCompta
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                ' The complete number includes the 2-digit year. Changing the year therefore also
                ' notifies LibelleNumeroBordereauComplet.
                If Not Equals(_AnneeCompta, value) Then
                    OnPropertyChanging(NameOf(AnneeComptable), NameOf(LibelleNumeroBordereauComplet))
                    _AnneeCompta = value
                    OnPropertyChanged(NameOf(AnneeComptable), NameOf(LibelleNumeroBordereauComplet))
                End If
            End Set
        End Property

        ''' <summary>
        ''' La campagne (année) des cotisations du bordereau : celle de son type de cotisation,
        ''' à défaut l'année comptable.
        ''' </summary>
        Public ReadOnly Property AnneeCampagne As GallaTor.Objets.References.Annee
            Get
                ' The campagne of the cotisation type takes priority over the year. If the type is
                ' missing or has no campagne, the accounting year is used. Reading this can
                ' trigger the lazy load of TypeCotisation.
                If Me.TypeCotisation IsNot Nothing AndAlso Me.TypeCotisation.Campagne IsNot Nothing Then
                    Return Me.TypeCotisation.Campagne
                End If
                Return _AnneeCompta
            End Get
        End Property

        Public ReadOnly Property NumeroOrdre As Short
            Get
                Return _NumOrdre
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroOrdre As String
            Get
                ' Un numéro 0 n'est pas encore attribué.
                If _NumOrdre <> 0 Then Return _NumOrdre.ToNumberFixedString(3)
                Return "N/A"
            End Get
        End Property

        ''' <summary>
        ''' Numéro complet : "BO" + numéro d'ordre + "-" + code comptabilité + année sur 2 chiffres,
        ''' "N/A" quand un des éléments manque.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroBordereauComplet As String
            Get
                ' All four parts are required. For example, a bordereau that is not saved yet
                ' still has _NumOrdre 0 and shows "N/A" even with an organisme and a year.
                ' Otherwise the pieces are combined as BO, then LibelleNumeroOrdre, "-", the
                ' comptabilité code and the 2-digit year.
                If Me.Organisme IsNot Nothing AndAlso Me.Organisme.HasComptabilite AndAlso _AnneeCompta IsNot Nothing AndAlso _NumOrdre <> 0 Then
                    Return "BO{0}-{1}{2}".ToFormatInvariant(LibelleNumeroOrdre, Me.Organisme.CodeComptabilite, _AnneeCompta.Notation2Chiffres)
                End If
                Return "N/A"
            End Get
        End Property

        Public Property DateEmission As DateOnly
            Get
                Return _DtEmission
            End Get
            Set(value As DateOnly)
                If Not Equals(_DtEmission, value) Then
                    OnPropertyChanging(NameOf(DateEmission))
                    _DtEmission = value
                    OnPropertyChanged(NameOf(DateEmission))
                End If
            End Set
        End Property

        Public ReadOnly Property DateValidation As DateOnly
            Get
                Return _DtValidation
            End Get
        End Property

        Public ReadOnly Property HasValidation As Boolean
            Get
                ' DateOnly.MinValue stands for "not validated". MajValidation uses it to remove a
                ' validation, and FillEntityFromDataRow is expected to produce it for a NULL
                ' column.
                Return _DtValidation <> DateOnly.MinValue
            End Get
        End Property

        ''' <summary>
        ''' Code du type de validation des paiements du bordereau (type de paiement).
        ''' </summary>
        Public Property CodeTypeValidation As String
            Get
                Return _CdTypeValidation
            End Get
            Set(value As String)
                If Not Equals(_CdTypeValidation, value) Then
                    ' The displayed type label depends on this code, so it is notified together
                    ' with it.
                    OnPropertyChanging(NameOf(CodeTypeValidation), NameOf(LibelleTypeBordereau))
                    _CdTypeValidation = value
                    OnPropertyChanged(NameOf(CodeTypeValidation), NameOf(LibelleTypeBordereau))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Libellé du type de paiement du bordereau, lu dans le dictionnaire des types de paiement.
        ''' </summary>
        Public ReadOnly Property LibelleTypeBordereau As String
            Get
                If String.IsNullOrEmpty(_CdTypeValidation) Then Return String.Empty
                ' A dictionary instance is obtained on each read. A code missing from it is
                ' returned as is, so an unknown code still shows something instead of an empty
                ' label.
                Dim dico As TypePaiementDictionary = TypePaiementDictionary.NewInstance()
                If dico.ContainsKey(_CdTypeValidation) Then Return dico(_CdTypeValidation).LibRef
                Return _CdTypeValidation
            End Get
        End Property

        Public Property CodeTypeCotisation As Integer
            Get
                Return _CdTypeCotisation
            End Get
            Set(value As Integer)
                If Not Equals(_CdTypeCotisation, value) Then
                    OnPropertyChanging(NameOf(CodeTypeCotisation), NameOf(TypeCotisation), NameOf(LibelleTypeCotisation))
                    _CdTypeCotisation = value
                    ' Lowering the flag makes the next TypeCotisation read look up the new code.
                    ' Without this, the object set by the cotisation constructor or an earlier
                    ' read would keep being returned.
                    _Loaded_TypeCotisation = False
                    OnPropertyChanged(NameOf(CodeTypeCotisation), NameOf(TypeCotisation), NameOf(LibelleTypeCotisation))
                End If
            End Set
        End Property

        Public ReadOnly Property TypeCotisation As TypeCotisation
            Get
                If Not _Loaded_TypeCotisation Then
                    ' Codes of 0 or less give Nothing without a lookup. The flag is raised in both
                    ' cases, so a missing type is not searched again until the code changes.
                    _TypeCotisation = If(_CdTypeCotisation > 0, Global.Lordaren.Facturation.Objets.TypeCotisation.GetTypeCotisation(_CdTypeCotisation), Nothing)
                    _Loaded_TypeCotisation = True
                End If
                Return _TypeCotisation
            End Get
        End Property

        Public ReadOnly Property LibelleTypeCotisation As String
            Get
                If Me.TypeCotisation Is Nothing Then Return String.Empty
                Return Me.TypeCotisation.Libelle
            End Get
        End Property

        ''' <summary>
        ''' Mode de tri des factures à l'impression : C (n° de tiers), O (code Octagri),
        ''' V (date de validation) ; toute autre valeur trie par n° d'ordre.
        ''' </summary>
        Public Property ModeTri As String
            Get
                Return _ModeTri
            End Get
            Set(value As String)
                If Not Equals(_ModeTri, value) Then
                    OnPropertyChanging(NameOf(ModeTri))
                    _ModeTri = value
                    OnPropertyChanged(NameOf(ModeTri))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Complet pour un bordereau de la base, Partiel pour un échantillon construit par
        ''' BuildEchantillon.
        ''' </summary>
        Friend ReadOnly Property ModeCreationBordereau As ModeBordereau
            Get
                Return _ModeCreation
            End Get
        End Property

        Public Property CodeBordereauAtm As Integer
            Get
                Return _CdBordereauAtm
            End Get
            Set(value As Integer)
                If Not Equals(_CdBordereauAtm, value) Then
                    ' EstReverseAtm is computed from this code, so both are notified together.
                    ' ReverserAtm and OterReversementAtm go through this setter rather than the
                    ' field for that reason.
                    OnPropertyChanging(NameOf(CodeBordereauAtm), NameOf(EstReverseAtm))
                    _CdBordereauAtm = value
                    OnPropertyChanged(NameOf(CodeBordereauAtm), NameOf(EstReverseAtm))
                End If
            End Set
        End Property

        Public ReadOnly Property EstReverseAtm As Boolean Implements IReversementCvo.EstReverseAtm
            Get
                Return _CdBordereauAtm <> 0
            End Get
        End Property

        ''' <summary>
        ''' La campagne C.V.O du bordereau (celle de son type de cotisation).
        ''' </summary>
        Private ReadOnly Property CampagneReversement As GallaTor.Objets.References.Annee Implements IReversementCvo.Campagne
            Get
                Return Me.AnneeCampagne
            End Get
        End Property

        ''' <summary>
        ''' Reverse le bordereau dans un bordereau ATM (non enregistré). Refusé pour un bordereau non
        ''' validé, sans C.V.O ou déjà reversé dans un autre bordereau ATM.
        ''' </summary>
        Public Function ReverserAtm(bord As BordereauAtm) As Boolean Implements IReversementCvo.ReverserAtm
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            ' All three refusals share this title, which carries the bordereau id, so the message
            ' identifies the bordereau involved.
            Dim msgBase As String = "Bordereau - Donnée incohérente [ID: {0}]".ToFormatInvariant(Me.IdBordereau)
            If Not HasValidation Then
                UserMessage.MessageCritical(msgBase, "Ce bordereau ne peut être reversé car il n'est pas validé.")
                Return False
            ElseIf Not HasCvo Then
                UserMessage.MessageCritical(msgBase, "Ce bordereau ne peut être reversé car il ne comporte pas de C.V.O.")
                Return False
            ElseIf _CdBordereauAtm <> 0 AndAlso _CdBordereauAtm <> bord.IdBordereauAtm Then
                UserMessage.MessageCritical(msgBase, "Ce bordereau ne peut être reversé car il appartient déjà à un autre bordereau de reversement ATM.")
                Return False
            End If
            Me.CodeBordereauAtm = bord.IdBordereauAtm
            Return True
        End Function

        ''' <summary>
        ''' Ote le bordereau de son bordereau ATM (non enregistré) ; refusé si ce dernier est validé.
        ''' </summary>
        Public Function OterReversementAtm() As Boolean Implements IReversementCvo.OterReversementAtm
            If _CdBordereauAtm = 0 Then Return True
            ' The ATM bordereau is loaded only to check its validation. If it cannot be found, the
            ' link is removed anyway.
            Dim bordAtm As BordereauAtm = Objets.BordereauAtm.Load(_CdBordereauAtm)
            If bordAtm IsNot Nothing AndAlso bordAtm.HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Ce bordereau ne peut être ôté du bordereau ATM '{0}' car celui-ci est validé !", bordAtm.LibelleNumeroBordereauAtmComplet)
                Return False
            End If
            Me.CodeBordereauAtm = 0
            Return True
        End Function

        Public ReadOnly Property Paiements As PaiementCollection
            Get
                ' Every read goes through the loader, which returns immediately once loaded.
                ' Callers always receive a collection, never Nothing, as long as loading has run.
                LoadRelatedPaiements()
                Return _Paiements
            End Get
        End Property

        Public ReadOnly Property NombrePaiements As Integer
            Get
                If Me.Paiements Is Nothing Then Return 0
                Return Me.Paiements.Count
            End Get
        End Property

        ''' <summary>
        ''' Les factures du bordereau : lues en base pour un bordereau enregistré, sinon celles des
        ''' paiements repris.
        ''' </summary>
        Public ReadOnly Property Factures As FactureCollection
            Get
                ' For a bordereau not yet saved, this builds the list from the payments. Adding or
                ' removing a payment lowers the flag, so the list is rebuilt at the next read.
                LoadRelatedFactures()
                Return _Factures
            End Get
        End Property

        Public ReadOnly Property NombreFactures As Integer
            Get
                If Me.Factures Is Nothing Then Return 0
                Return Me.Factures.Count
            End Get
        End Property

        ''' <summary>Somme des montants payés des paiements du bordereau.</summary>
        Public ReadOnly Property MontantTotal As Decimal
            Get
                ' All four totals share one flag and one computation. Reading any of them fills
                ' them all.
                LoadRelatedTotaux()
                Return _MontantTotal
            End Get
        End Property

        Public ReadOnly Property TotalHT As Decimal
            Get
                LoadRelatedTotaux()
                Return _TotalHT
            End Get
        End Property

        Public ReadOnly Property TotalTva As Decimal
            Get
                LoadRelatedTotaux()
                Return _TotalTva
            End Get
        End Property

        Public ReadOnly Property TotalTtc As Decimal
            Get
                LoadRelatedTotaux()
                Return _TotalTtc
            End Get
        End Property

        ''' <summary>Bilan CVO des factures du bordereau, recalculé à chaque lecture.</summary>
        Public ReadOnly Property BilanCvo As ITotauxCvo
            Get
                ' Nothing is cached here. Each read asks the facture collection for a new bilan,
                ' so it reflects the current factures.
                If Me.Factures Is Nothing Then Return New TotalCvo()
                Return Me.Factures.BilanCvo
            End Get
        End Property

#End Region

#Region "ITotauxCvo"

        Public ReadOnly Property HasCvo As Boolean Implements ITotauxCvo.HasCvo
            Get
                ' Each ITotauxCvo member reads BilanCvo again. Reading every member therefore
                ' computes the bilan from the factures once per member, always on the same
                ' factures.
                Return BilanCvo.HasCvo
            End Get
        End Property

        Public ReadOnly Property CvoBovin As MontantCvo Implements ITotauxCvo.CvoBovin
            Get
                Return BilanCvo.CvoBovin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitBovin As MontantCvo Implements ITotauxCvo.CvoForfaitBovin
            Get
                Return BilanCvo.CvoForfaitBovin
            End Get
        End Property

        Public ReadOnly Property CvoOvin As MontantCvo Implements ITotauxCvo.CvoOvin
            Get
                Return BilanCvo.CvoOvin
            End Get
        End Property

        Public ReadOnly Property CvoCaprin As MontantCvo Implements ITotauxCvo.CvoCaprin
            Get
                Return BilanCvo.CvoCaprin
            End Get
        End Property

        Public ReadOnly Property CvoOvinCaprin As MontantCvo Implements ITotauxCvo.CvoOvinCaprin
            Get
                Return BilanCvo.CvoOvinCaprin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitOC As MontantCvo Implements ITotauxCvo.CvoForfaitOC
            Get
                Return BilanCvo.CvoForfaitOC
            End Get
        End Property

        Public ReadOnly Property CvoEquin As MontantCvo Implements ITotauxCvo.CvoEquin
            Get
                Return BilanCvo.CvoEquin
            End Get
        End Property

        Public ReadOnly Property CvoVolaille As MontantCvo Implements ITotauxCvo.CvoVolaille
            Get
                Return BilanCvo.CvoVolaille
            End Get
        End Property

        Public ReadOnly Property CvoTotal As MontantCvo Implements ITotauxCvo.CvoTotal
            Get
                Return BilanCvo.CvoTotal
            End Get
        End Property

        Public ReadOnly Property CvoNombreEspeces As Integer Implements ITotauxCvo.CvoNombreEspeces
            Get
                Return BilanCvo.CvoNombreEspeces
            End Get
        End Property

        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements ITotauxCvo.EspeceDictionary
            Get
                Return BilanCvo.EspeceDictionary
            End Get
        End Property

#End Region

#Region "IExportableFacturation"

        Friend ReadOnly Property TypeBaseLot As TypeLotExportFacturation Implements IExportableFacturation.TypeBaseLot
            Get
                Return TypeLotExportFacturation.Bordereau
            End Get
        End Property

        Friend ReadOnly Property ComptabiliteLot As Comptabilite Implements IExportableFacturation.ComptabiliteLot
            Get
                Return Me.Comptabilite
            End Get
        End Property

        Friend ReadOnly Property AnneeComptableLot As GallaTor.Objets.References.Annee Implements IExportableFacturation.AnneeComptable
            Get
                Return _AnneeCompta
            End Get
        End Property

        Friend ReadOnly Property TypeFactureLot As String Implements IExportableFacturation.TypeFactureLot
            Get
                ' Les factures d'un bordereau sont des factures de cotisation.
                Return "F"
            End Get
        End Property

        Friend ReadOnly Property LibelleTypeLot As String Implements IExportableFacturation.LibelleTypeLot
            Get
                Return Me.LibelleTypeBordereau
            End Get
        End Property

        Friend ReadOnly Property Titre As String Implements IExportableFacturation.Titre
            Get
                Return Me.LibelleTypeCotisation
            End Get
        End Property

        Friend ReadOnly Property FacturesLot As FactureCollection Implements IExportableFacturation.FacturesLot
            Get
                Return Me.Factures
            End Get
        End Property

        Friend ReadOnly Property DateLotMuse As DateOnly Implements IExportableFacturation.DateLotMuse
            Get
                Return _DtEmission
            End Get
        End Property

        Friend ReadOnly Property LibelleCompletLot As String Implements IExportableFacturation.LibelleCompletLot
            Get
                Return Me.LibelleNumeroBordereauComplet
            End Get
        End Property

        ''' <summary>
        ''' Le préfixe Octagri commun aux catégories de prestation des factures ; vide sans
        ''' facture. Des préfixes différents dans un même bordereau sont refusés.
        ''' </summary>
        Friend Function GivePrefixeOctagriLot() As String Implements IExportableFacturation.GivePrefixeOctagriLot
            If Me.Factures Is Nothing OrElse Me.Factures.Count = 0 Then Return String.Empty
            ' Factures without a prestation or category are ignored. For example, prefixes P, P
            ' and none give "P"; only none gives an empty string; P and Q throw.
            Dim prefixes As List(Of String) = (From f As Facture In Me.Factures
                                               Where f.Prestation IsNot Nothing AndAlso f.Prestation.Categorie IsNot Nothing
                                               Select f.Prestation.Categorie.PrefixeCategorieOctagri Distinct).ToList()
            If prefixes.Count = 0 Then Return String.Empty
            If prefixes.Count = 1 Then Return prefixes(0)
            ' An exception is used instead of a user message, so a mixed bordereau stops the
            ' export that asked for its prefix.
            Throw New InvalidOperationException("Les factures du bordereau '{0}' relèvent de plusieurs préfixes Octagri ({1}).".ToFormatInvariant(LibelleNumeroBordereauComplet, String.Join(", ", prefixes)))
        End Function

        Friend ReadOnly Property OrganismeLot As Organisme Implements IExportableFacturation.OrganismeLot
            Get
                Return Me.Organisme
            End Get
        End Property

        Public ReadOnly Property Echantillon As IExportableFacturation Implements IExportableFacturation.Echantillon
            Get
                Return _Echantillon
            End Get
        End Property

        Friend ReadOnly Property ResteEchantillon As IExportableFacturation Implements IExportableFacturation.ResteEchantillon
            Get
                Return _Reste
            End Get
        End Property

        Friend ReadOnly Property NombreEchantillon As Integer Implements IExportableFacturation.NombreEchantillon
            Get
                Return _NbEchantillon
            End Get
        End Property

        Friend ReadOnly Property HasEchantillon As Boolean Implements IExportableFacturation.HasEchantillon
            Get
                Return _Echantillon IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Sépare les factures en un échantillon des nbEchantillon premiers tiers (ordre des
        ''' numéros de tiers) et un reste ; un tiers n'est jamais coupé en deux. Sans reste, aucun
        ''' échantillon n'est gardé.
        ''' </summary>
        Friend Sub BuildEchantillon(nbEchantillon As Integer) Implements IExportableFacturation.BuildEchantillon
            ' Previous results are cleared first. Any early return below therefore leaves no
            ' sample, and HasEchantillon is False.
            _Echantillon = Nothing
            _Reste = Nothing
            _NbEchantillon = 0
            If nbEchantillon <= 0 OrElse Me.Factures Is Nothing Then Return

            ' Factures are grouped by their full tiers number, and the groups are sorted by that
            ' key. A tiers' factures therefore always land on the same side.
            Dim groupes = (From f As Facture In Me.Factures
                           Group f By cle = f.NumeroTiersComplet Into g = Group
                           Order By cle).ToList()
            ' A sample is kept only if some tiers remain for the rest. For example, with 4 tiers a
            ' request for 4 or more returns with no sample, while a request for 2 gives the first
            ' 2 tiers as the sample and the other 2 as the rest.
            If groupes.Count <= nbEchantillon Then Return

            Dim echant As FactureCollection = FactureCollection.NewInstance()
            Dim reste As FactureCollection = FactureCollection.NewInstance()
            For i As Integer = 0 To groupes.Count - 1
                For Each f As Facture In groupes(i).g
                    ' The index counts tiers, not factures. With nbEchantillon 1 and a first tiers
                    ' owning 3 factures, the sample holds 3 factures.
                    If i < nbEchantillon Then echant.Add(f) Else reste.Add(f)
                Next
            Next

            _Echantillon = Me.NewPartiel(echant)
            _Reste = Me.NewPartiel(reste)
            ' The requested count is stored only when both partial bordereaux were built.
            _NbEchantillon = nbEchantillon
        End Sub

        ''' <summary>
        ''' Un bordereau partiel reprend l'en-tête de celui-ci et ne tient que les factures données.
        ''' </summary>
        Private Function NewPartiel(factures As FactureCollection) As Bordereau
            Dim b As New Bordereau()
            ' The header fields are copied between the lock and the unlock, which use the same
            ' Guid. The partial bordereau is built directly, without going through the property
            ' setters that track edits.
            Dim lockGuid As Guid = b.LockDateStateValue
            b.Organisme = Me.Organisme
            b._AnneeCompta = _AnneeCompta
            b._NumOrdre = _NumOrdre
            b._DtEmission = _DtEmission
            b._DtValidation = _DtValidation
            b._CdTypeValidation = _CdTypeValidation
            b._CdTypeCotisation = _CdTypeCotisation
            b._ModeTri = _ModeTri
            b._CdBordereauAtm = _CdBordereauAtm
            ' The factures are given and flagged as loaded. Without the flag, the partial
            ' bordereau would reload from its own id, which is 0, and rebuild from the payments.
            b._Factures = factures
            b._Loaded_Factures = True
            ' Only the payments of the partial bordereau's own factures are kept, matched on
            ' CodeFacture. Its MontantTotal (counted for all payments when the id is 0) therefore
            ' covers the same factures as its HT/TVA totals.
            Dim ids As New HashSet(Of Integer)(From f As Facture In factures Select f.IdFacture)
            b._Paiements = PaiementCollection.NewInstance()
            If Me.Paiements IsNot Nothing Then
                For Each p As Paiement In Me.Paiements
                    If ids.Contains(p.CodeFacture) Then b._Paiements.Add(p)
                Next
            End If
            b._Loaded_Paiements = True
            ' The Partiel mode marks the result as a sample or remainder for ModeCreationBordereau
            ' readers.
            b._ModeCreation = ModeBordereau.Partiel
            b.UnlockDataStateValue(lockGuid)
            Return b
        End Function

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Reprend un paiement validé dans le bordereau (non enregistré).
        ''' </summary>
        Public Function AjouterPaiement(p As Paiement) As Boolean
            ArgumentNullException.ThrowIfNull(p, NameOf(p))
            If HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'ajouter un paiement au bordereau '{0}' car il est validé !", LibelleNumeroBordereauComplet)
                Return False
            End If
            If Not p.HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Seul un paiement validé peut être repris dans un bordereau !")
                Return False
            End If
            ' A payment with no bordereau, or already in this one, passes. A saved payment linked
            ' to another bordereau is refused.
            If p.HasBordereau AndAlso p.CodeBordereau <> Me.IdBordereau Then
                UserMessage.MessageCritical("Action interdite", "Ce paiement est déjà repris dans le bordereau '{0}' !", p.LibelleBordereau)
                Return False
            End If
            ' Adding a payment that is already in the list is accepted without changes, so a
            ' duplicate add does not count it twice.
            If Me.Paiements.Contains(p) Then Return True
            ' Before the first save, IdBordereau is 0 and the code is left alone.
            ' DependanceUpdateAfterAdding sets it once the id exists.
            If Me.IdBordereau > 0 Then p.CodeBordereau = Me.IdBordereau
            Me.Paiements.Add(p)
            ' The factures and totals are invalidated, so NombreFactures and the totals include
            ' the new payment at the next read.
            _Loaded_Factures = False
            _Loaded_Totaux = False
            Return True
        End Function

        ''' <summary>
        ''' Retire un paiement du bordereau (il redevient disponible ; non enregistré).
        ''' </summary>
        Public Function RetirerPaiement(p As Paiement) As Boolean
            ArgumentNullException.ThrowIfNull(p, NameOf(p))
            If HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible de retirer un paiement du bordereau '{0}' car il est validé !", LibelleNumeroBordereauComplet)
                Return False
            End If
            If Me.IdBordereau <= 0 Then
                ' Bordereau pas encore enregistré : le paiement sort simplement de la liste (sans
                ' être supprimé de la base).
                Dim bSupprimer As Boolean = Me.Paiements.DeleteOnListRemove
                Me.Paiements.DeleteOnListRemove = False
                Me.Paiements.Remove(p)
                Me.Paiements.DeleteOnListRemove = bSupprimer
            Else
                ' Le paiement reste dans la liste jusqu'à l'enregistrement, qui le détache.
                p.CodeBordereau = 0
            End If
            _Loaded_Factures = False
            _Loaded_Totaux = False
            Return True
        End Function

        ''' <summary>
        ''' Valide le bordereau à la date du jour (enregistrement compris).
        ''' </summary>
        Public Function ValiderBordereau() As Boolean
            If HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'enregistrer la validation du bordereau car celui-ci est déjà validé !")
                Return False
            End If
            ' The validation date is today. MajValidation saves right away and puts the old value
            ' back if the save fails.
            Return MajValidation(GallaTor.TimeDateHelpers.DateOnlyHelper.Now)
        End Function

        ''' <summary>
        ''' Ote la validation du bordereau (enregistrement compris) ; refusé une fois reversé ATM.
        ''' </summary>
        Public Function OterValidationBordereau() As Boolean
            If Not HasValidation Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'ôter la validation du bordereau car celui-ci n'est pas validé !")
                Return False
            End If
            ' Once reversed into an ATM bordereau, the validation stays. This matches ReverserAtm,
            ' which requires a validated bordereau.
            If EstReverseAtm Then
                UserMessage.MessageCritical("Action interdite", "Il n'est pas possible d'ôter la validation du bordereau car celui-ci est reversé dans un bordereau ATM !")
                Return False
            End If
            Return MajValidation(DateOnly.MinValue)
        End Function

        Private Function MajValidation(dt As DateOnly) As Boolean
            ' The previous date is kept so that a failed save restores it. For example, validating
            ' with a save that fails leaves HasValidation False, as before the call.
            Dim ancienne As DateOnly = _DtValidation
            OnPropertyChanging(NameOf(DateValidation), NameOf(HasValidation))
            _DtValidation = dt
            OnPropertyChanged(NameOf(DateValidation), NameOf(HasValidation))
            ' The save goes through the base SaveToDatabase, which runs OnValidating. The new date
            ' is therefore checked against the emission date before being stored.
            If MyBase.SaveToDatabase() Then Return True
            OnPropertyChanging(NameOf(DateValidation), NameOf(HasValidation))
            _DtValidation = ancienne
            OnPropertyChanged(NameOf(DateValidation), NameOf(HasValidation))
            Return False
        End Function

        ''' <summary>
        ''' Relit les paiements et les factures puis recalcule les totaux.
        ''' </summary>
        Public Function CalculerTotaux() As Boolean
            ' For a saved bordereau, payments and factures are reread from the base. An unsaved
            ' bordereau keeps its in-memory payments, since reloading by id 0 would empty them.
            If Me.IdBordereau > 0 Then
                _Loaded_Paiements = False
                _Loaded_Factures = False
            End If
            _Loaded_Totaux = False
            LoadRelatedTotaux()
            ' The result is always True. Failures during loading surface as exceptions, not as a
            ' False return.
            Return True
        End Function

#End Region

#Region "Chargement des éléments liés"

        Private Sub LoadRelatedPaiements()
            If _Loaded_Paiements Then Return
            ' The handler is detached from the old collection before it is replaced. Otherwise a
            ' discarded list could still invalidate totals and raise notifications.
            If _Paiements IsNot Nothing Then RemoveHandler _Paiements.ListChanged, AddressOf HandleSubCollectionsListChanged
            ' An unsaved bordereau gets an empty collection. A Nothing result from Load is also
            ' replaced, so the Paiements getter does not return Nothing after loading.
            _Paiements = If(Me.IdBordereau > 0, PaiementCollection.Load(Me), Nothing)
            If _Paiements Is Nothing Then _Paiements = PaiementCollection.NewInstance()
            AddHandler _Paiements.ListChanged, AddressOf HandleSubCollectionsListChanged
            _Loaded_Paiements = True
            ' The totals depend on the payments, so a new list invalidates them.
            _Loaded_Totaux = False
        End Sub

        Private Sub LoadRelatedFactures()
            If _Loaded_Factures Then Return
            Dim col As FactureCollection = Nothing
            ' A saved bordereau first tries the factures recorded in the base.
            If Me.IdBordereau > 0 Then col = FactureCollection.Load(Me)
            ' The payments are used when nothing was loaded, or when the base returns nothing for
            ' a bordereau still in New state.
            If col Is Nothing OrElse (col.Count = 0 AndAlso Me.DataState = DataState.[New]) Then
                ' Bordereau pas encore enregistré : les factures sont celles des paiements repris.
                col = FactureCollection.NewInstance()
                Dim vus As New HashSet(Of Integer)
                For Each p As Paiement In Me.Paiements
                    ' HashSet.Add returns False for a facture id already seen. Three payments on
                    ' two factures therefore give two factures, and each facture is counted once
                    ' in the totals.
                    If p.Facture IsNot Nothing AndAlso vus.Add(p.CodeFacture) Then col.Add(p.Facture)
                Next
            End If
            _Factures = col
            _Loaded_Factures = True
            _Loaded_Totaux = False
        End Sub

        Private Sub LoadRelatedTotaux()
            If _Loaded_Totaux Then Return
            ' The four totals are notified as a group before and after being recalculated. The
            ' KeepDatastate variant is used at the end, because this is computed data, not an
            ' edit.
            OnPropertyChanging(NameOf(MontantTotal), NameOf(TotalHT), NameOf(TotalTva), NameOf(TotalTtc))
            _MontantTotal = 0D
            _TotalHT = 0D
            _TotalTva = 0D
            _TotalTtc = 0D
            If Me.Paiements IsNot Nothing Then
                For Each p As Paiement In Me.Paiements
                    ' After saving, a payment counts only if it is still attached to this
                    ' bordereau. Before saving (id 0 or less), every listed payment counts. For
                    ' example, paid amounts of 100 and 50 with the second one detached give 100
                    ' once saved.
                    If p.CodeBordereau = Me.IdBordereau OrElse Me.IdBordereau <= 0 Then _MontantTotal += p.MontantPaye
                Next
            End If
            If Me.Factures IsNot Nothing Then
                For Each f As Facture In Me.Factures
                    ' The HT, TVA and TTC totals are taken from the factures' Total, not from the
                    ' payments. They can therefore differ from MontantTotal when a facture is
                    ' partly paid.
                    _TotalHT += f.Total.HT
                    _TotalTva += f.Total.Tva
                    _TotalTtc += f.Total.Ttc
                Next
            End If
            _Loaded_Totaux = True
            OnPropertyChangedWithKeepDatastate(NameOf(MontantTotal), NameOf(TotalHT), NameOf(TotalTva), NameOf(TotalTtc))
        End Sub

        Private Sub HandleSubCollectionsListChanged(sender As Object, e As ComponentModel.ListChangedEventArgs)
            ' Only changes to the current payment list matter here. The totals are invalidated,
            ' and the kind of notification depends on whether the change comes from a synchronised
            ' update.
            If sender Is _Paiements Then
                _Loaded_Totaux = False
                If GetElementIsProcessingMajSync(e) Then
                    OnPropertyChangedWithKeepDatastate(NameOf(Paiements), NameOf(NombrePaiements))
                Else
                    OnPropertyChanged(NameOf(Paiements), NameOf(NombrePaiements))
                End If
            End If
        End Sub

#End Region

#Region "Connexion à la base de données"

        Private Shared Function ReadData(idBordereau As Integer) As DataRow
            ' A new worker is created for each read, and the id is passed to the procedure as its
            ' only parameter.
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_BORDEREAU_Id",
                                                                                     New SqlParameter("@IdBordereau", idBordereau))
        End Function

        ''' <summary>
        ''' Un code de 0 ou moins renvoie Nothing sans requête ; une ligne absente aussi.
        ''' </summary>
        Public Shared Function Load(cdBordereau As Integer) As Bordereau
            ' A code of 0 or less is returned as Nothing without a request. The same happens when
            ' the row is missing.
            If cdBordereau <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadData(cdBordereau)
            If dRow Is Nothing Then Return Nothing
            Return New Bordereau(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
