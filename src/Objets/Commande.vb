' Represents one order row, read through a stored procedure and saved through another, with its
' related articles, customer (Tiers), order lot, invoice (Facture), editions and totals loaded
' lazily on first read. Each lazy value sits behind a _Loaded_ flag: its loader fills it and
' raises notifications, and setters reset the flag when the value it depends on changes. Edits to
' invoice type, discount rate, value date, service or the article list run RecalculTotaux, which
' pushes discount rates into the articles and recomputes totals and counts. Adding an order saves
' its invoice, then its articles under the new key. Validation may ask the user to switch the type
' between "F" and "P", and CommandeValidee, derived from lot, editions and invoice state, blocks
' deletion and skips article saves on update.
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.Core.Entities
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.Facturation.Objets.ModeleCommande
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.DependencyInjection
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Security

Namespace Objets

    ''' <summary>
    ''' Fields are grouped as stored columns, derived capacity flags, re-entrancy guards, and pairs
    ''' of a lazy-load flag with its cached value; all of them, caches included, go through the
    ''' optimised serialization below.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Commande
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
        Implements ITiersInformation, ICopyable(Of Commande)
        Implements IFactureEntity

#Region "Champs privés"

        ''' <summary>
        ''' Order number within its year; zero until the save procedure assigns one on an add, and
        ''' shown as "N/A" while zero.
        ''' </summary>
        Private _NumCommande As Short
        ''' <summary>
        ''' Order year; saved as its two-digit notation and compared with 2020 in
        ''' MajCaracteristiquesPrestation.
        ''' </summary>
        Private _Annee As Annee
        ''' <summary>
        ''' Customer identifier; LoadRelatedTiers may replace it with the identifier of the customer
        ''' it finds, or set it to Nothing when none is found.
        ''' </summary>
        Private _NumeroTiers As IdentifiantTiers
        ''' <summary>
        ''' Creation date, set to today by the public constructor; validation requires the value
        ''' date not to be later than it.
        ''' </summary>
        Private _DtCreation As DateOnly
        ''' <summary>
        ''' Manufacturer code; an empty string means none, and a non-empty code whose reference is
        ''' Nothing fails validation.
        ''' </summary>
        Private _CdFabricant As String
        ''' <summary>
        ''' Reference resolved from the manufacturer code through FabricantDictionary; Nothing when
        ''' the code is empty or unknown.
        ''' </summary>
        Private _RefCdFabricant As RefFacturationDivers
        ''' <summary>
        ''' One-letter type code tested by the Est* properties ("F", "R", "P", "G", "O"); it also
        ''' decides the payment fields and the article discount.
        ''' </summary>
        Private _TypeFacture As String
        ''' <summary>
        ''' Reference resolved from the type code; Nothing for an empty or unknown code, which
        ''' validation rejects.
        ''' </summary>
        Private _RefTypeFacture As RefFacturationDivers
        ''' <summary>
        ''' Payment type; kept only while the type is "R", and cleared by the TypeFacture setter for
        ''' any other type.
        ''' </summary>
        Private _TypePaiement As String
        ''' <summary>
        ''' Reference resolved from the payment type through TypePaiementDictionary.
        ''' </summary>
        Private _RefTypePaiement As RefFacturationDivers
        ''' <summary>
        ''' Payment detail text; cleared with the payment type when the type leaves "R".
        ''' </summary>
        Private _DetailPaiement As String
        Private _Commentaire As String

        ''' <summary>
        ''' Order lot key; 0 means no lot, and any other value makes CommandeValidee true.
        ''' </summary>
        Private _CdLotCommandes As Integer
        ''' <summary>
        ''' Service key; 0 when no service is set, and Prestation resolves it again on every read.
        ''' </summary>
        Private _CdPrestation As Integer

        ''' <summary>
        ''' Capacity flags derived from the service category and year by
        ''' MajCaracteristiquesPrestation; they are not columns.
        ''' </summary>
        Private _CanHaveCarnets As Boolean
        Private _CanHaveFeuillets As Boolean
        Private _CanHaveBouclesR97OC As Boolean

        ''' <summary>
        ''' Accounting year and two-character month, stored together as one six-character column
        ''' such as "202403"; month "00" means no month and is saved as null.
        ''' </summary>
        Private _AnneeCL As Annee
        Private _MoisCL As String
        Private _SecteurCL As String
        ''' <summary>
        ''' Value date; validation requires it set and not after the creation date.
        ''' </summary>
        Private _DtValeur As DateOnly
        ''' <summary>
        ''' Service date, Date.MinValue when the column is null; the setter keeps only the date
        ''' part.
        ''' </summary>
        Private _DtRealisationPrestation As DateTime
        ''' <summary>
        ''' Order form identifier, combined with the organisation code to look up the form model in
        ''' the catalogue.
        ''' </summary>
        Private _BonCommandeUid As String

        ''' <summary>
        ''' Discount as a fraction; TauxRemiseForUser shows it as a percentage.
        ''' </summary>
        Private _TauxRemise As Decimal

        ''' <summary>
        ''' Re-entrancy guards: set while statistics or the validated state are being computed, so
        ''' nested calls triggered by loads and list events return at once.
        ''' </summary>
        Private _CalculStatistiques_EnCours As Boolean
        Private _EvaluationCommandeValidee_EnCours As Boolean

        ''' <summary>
        ''' Each _Loaded_ flag marks its paired cache as current; setters and FillEntityFromDataRow
        ''' reset the flag so the next read reloads.
        ''' </summary>
        Private _Loaded_Articles As Boolean
        Private _CdeArticles As CdeArticleCollection
        Private _Loaded_Tiers As Boolean
        Private _Tiers As Lordaren.InterServices.Objets.Tiers
        Private _Loaded_Lot As Boolean
        Private _Lot As LotCde

        ''' <summary>
        ''' Invoice key and cancellation fields mirror the loaded invoice; LoadRelatedFacture copies
        ''' them in or resets them when there is no invoice.
        ''' </summary>
        Private _CdFacture As Integer
        Private _Loaded_Facture As Boolean
        Private _Facture As Facture
        ''' <summary>
        ''' Cancellation state is edited locally through the FactureAnnule properties after being
        ''' copied from the invoice.
        ''' </summary>
        Private _Annule As Boolean
        Private _DtAnnulation As DateTime
        Private _MotifAnnulation As String
        Private _UserAnnulation As String

        ''' <summary>
        ''' All editions linked to the order, the manufacturer-form subset sorted by descending
        ''' rank, and the date of the highest-ranked one.
        ''' </summary>
        Private _Loaded_Editions As Boolean
        Private _EditViews As EditHistoViewFactCollection
        Private _EditionsBonFabricant As EditHistoViewFactCollection
        Private _DtEditBonFabricant As DateTime

        ''' <summary>
        ''' Cached statistics, filled by LoadRelatedStatistiques from the articles that have a
        ''' tariff.
        ''' </summary>
        Private _Loaded_Statistiques As Boolean
        Private _Total As Montant
        Private _NbArticles As Integer
        Private _NbCarnets As Decimal
        Private _NbFeuillets As Decimal
        Private _HasBouclesR97OC As Boolean
        Private _NbCarnets2012 As Decimal

        ''' <summary>
        ''' Cached validated state, recomputed by EvaluateCommandeValidee on each read of
        ''' CommandeValidee.
        ''' </summary>
        Private _CommandeValidee As Boolean

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Builds a new unsaved order; the base receives the same four authorization rules as the
        ''' other constructors.
        ''' </summary>
        Public Sub New()
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.SupprimableSiOrgaEnCours,
                       Lordaren.Core.Objets.RegleAutorisationEntite.NonModifiable,
                       Lordaren.Core.Objets.RegleAutorisationEntite.NonModifiable,
                       Lordaren.Core.Objets.RegleAutorisationEntite.NonModifiable)
            ' Both dates start as today, so the rule that the value date must not follow the
            ' creation date holds from the start.
            _DtCreation = DateOnlyHelper.Now
            _DtValeur = DateOnlyHelper.Now
            ' "00" marks no accounting month; AnneeMoisCL then reads empty and the save sends
            ' null.
            _MoisCL = "00"
            _TypeFacture = String.Empty
            _TypePaiement = String.Empty
            _CdFabricant = String.Empty
            _TauxRemise = 0
            ' The total starts empty before the first recalculation fills it.
            _Total = New Montant()
            ' Runs the same recomputation as after an edit, so the statistics fields and loaded
            ' flag start in a computed state rather than unset.
            RecalculTotaux()
        End Sub

        ''' <summary>
        ''' Row constructor used by the shared Load functions, always with row position 1.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.SupprimableSiOrgaEnCours,
                       Lordaren.Core.Objets.RegleAutorisationEntite.NonModifiable,
                       Lordaren.Core.Objets.RegleAutorisationEntite.NonModifiable,
                       Lordaren.Core.Objets.RegleAutorisationEntite.NonModifiable,
                       dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Constructeur de désérialisation
        ''' </summary>
        ''' <param name="info"></param>
        ''' <param name="context"></param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' Deserialization constructor; the state is restored through the base.
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Sérialisation
        ''' </summary>
        ''' <param name="info"></param>
        ''' <param name="context"></param>
        <SecurityCritical>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Adds nothing to the base data; the fields travel through InternalSerializeOwnedData
            ' instead.
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Sérialisation optimisée"

        ''' <summary>
        ''' Writes the base data, then every field in a fixed order; InternalDeserializeOwnedData
        ''' must read the same fields in the same order with matching types, so a new field has to
        ''' be added at the same place in both.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, "writer")

            MyBase.InternalSerializeOwnedData(writer, context)
            ' Short written optimised, read back with ReadOptimizedInt16; changing the field's
            ' type means changing both calls.
            writer.WriteOptimized(_NumCommande)
            writer.WriteObject(_Annee)
            writer.WriteObject(_NumeroTiers)
            writer.WriteOptimized(_DtCreation)
            writer.WriteOptimized(_CdFabricant)
            writer.WriteObject(_RefCdFabricant)
            writer.WriteOptimized(_TypeFacture)
            writer.WriteObject(_RefTypeFacture)
            writer.WriteOptimized(_TypePaiement)
            writer.WriteObject(_RefTypePaiement)
            writer.WriteOptimized(_DetailPaiement)
            writer.WriteOptimized(_Commentaire)
            writer.WriteOptimized(_CdLotCommandes)
            writer.WriteOptimized(_CdPrestation)
            ' Booleans use plain Write and are read back with ReadBoolean.
            writer.Write(_CanHaveCarnets)
            writer.Write(_CanHaveFeuillets)
            writer.Write(_CanHaveBouclesR97OC)
            writer.WriteObject(_AnneeCL)
            writer.WriteOptimized(_MoisCL)
            writer.WriteOptimized(_SecteurCL)
            writer.WriteOptimized(_DtValeur)
            writer.WriteOptimized(_DtRealisationPrestation)
            writer.WriteOptimized(_BonCommandeUid)
            writer.WriteOptimized(_TauxRemise)
            ' The guard flags are written too, so an object copied mid-computation keeps its guard
            ' state.
            writer.Write(_CalculStatistiques_EnCours)
            writer.Write(_EvaluationCommandeValidee_EnCours)
            ' Each loaded flag is written just before its cache, so a deserialized copy keeps
            ' already loaded related data and does not reload it.
            writer.Write(_Loaded_Articles)
            writer.WriteObject(_CdeArticles)
            writer.Write(_Loaded_Tiers)
            writer.WriteObject(_Tiers)
            writer.Write(_Loaded_Lot)
            writer.WriteObject(_Lot)
            writer.WriteOptimized(_CdFacture)
            writer.Write(_Loaded_Facture)
            writer.WriteObject(_Facture)
            writer.Write(_Annule)
            writer.WriteOptimized(_DtAnnulation)
            writer.WriteOptimized(_MotifAnnulation)
            writer.WriteOptimized(_UserAnnulation)
            writer.Write(_Loaded_Editions)
            writer.WriteObject(_EditViews)
            writer.WriteObject(_EditionsBonFabricant)
            writer.WriteOptimized(_DtEditBonFabricant)
            writer.Write(_Loaded_Statistiques)
            ' Totals and counts are written as they are, together with their loaded flag.
            writer.WriteObject(_Total)
            writer.WriteOptimized(_NbArticles)
            writer.WriteOptimized(_NbCarnets)
            writer.WriteOptimized(_NbFeuillets)
            writer.Write(_HasBouclesR97OC)
            writer.WriteOptimized(_NbCarnets2012)
            writer.Write(_CommandeValidee)
        End Sub

        ''' <summary>
        ''' Mirror of InternalSerializeOwnedData: the read order and types must match the write
        ''' order field by field, or every later field is misread.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, "reader")

            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' Int16 read matches WriteOptimized of a Short; the object reads are cast back to
                ' the field type.
                _NumCommande = .ReadOptimizedInt16
                _Annee = CType(.ReadObject, Annee)
                _NumeroTiers = CType(.ReadObject, IdentifiantTiers)
                _DtCreation = .ReadOptimizedDateOnly
                _CdFabricant = .ReadOptimizedString
                _RefCdFabricant = CType(.ReadObject, RefFacturationDivers)
                _TypeFacture = .ReadOptimizedString
                _RefTypeFacture = CType(.ReadObject, RefFacturationDivers)
                _TypePaiement = .ReadOptimizedString
                _RefTypePaiement = CType(.ReadObject, RefFacturationDivers)
                _DetailPaiement = .ReadOptimizedString
                _Commentaire = .ReadOptimizedString
                _CdLotCommandes = .ReadOptimizedInt32
                _CdPrestation = .ReadOptimizedInt32
                _CanHaveCarnets = .ReadBoolean
                _CanHaveFeuillets = .ReadBoolean
                _CanHaveBouclesR97OC = .ReadBoolean
                _AnneeCL = CType(.ReadObject, Annee)
                _MoisCL = .ReadOptimizedString
                _SecteurCL = .ReadOptimizedString
                _DtValeur = .ReadOptimizedDateOnly
                _DtRealisationPrestation = .ReadOptimizedDateTime
                _BonCommandeUid = .ReadOptimizedString
                _TauxRemise = .ReadOptimizedDecimal
                _CalculStatistiques_EnCours = .ReadBoolean
                _EvaluationCommandeValidee_EnCours = .ReadBoolean
                _Loaded_Articles = .ReadBoolean
                ' Restored collections are assigned straight to the fields; the ListChanged
                ' handler added by LoadRelatedArticles is not attached here.
                _CdeArticles = CType(.ReadObject, CdeArticleCollection)
                _Loaded_Tiers = .ReadBoolean
                _Tiers = CType(.ReadObject, Lordaren.InterServices.Objets.Tiers)
                _Loaded_Lot = .ReadBoolean
                _Lot = CType(.ReadObject, LotCde)
                _CdFacture = .ReadOptimizedInt32
                _Loaded_Facture = .ReadBoolean
                _Facture = CType(.ReadObject, Facture)
                _Annule = .ReadBoolean
                _DtAnnulation = .ReadOptimizedDateTime
                _MotifAnnulation = .ReadOptimizedString
                _UserAnnulation = .ReadOptimizedString
                _Loaded_Editions = .ReadBoolean
                _EditViews = CType(.ReadObject, EditHistoViewFactCollection)
                _EditionsBonFabricant = CType(.ReadObject, EditHistoViewFactCollection)
                _DtEditBonFabricant = .ReadOptimizedDateTime
                _Loaded_Statistiques = .ReadBoolean
                _Total = CType(.ReadObject, Montant)
                _NbArticles = .ReadOptimizedInt32
                _NbCarnets = .ReadOptimizedDecimal
                _NbFeuillets = .ReadOptimizedDecimal
                _HasBouclesR97OC = .ReadBoolean
                _NbCarnets2012 = .ReadOptimizedDecimal
                _CommandeValidee = .ReadBoolean
            End With
        End Sub

#End Region

#Region "Implémentation ICopyable"

        ''' <summary>
        ''' Returns the base copy cast to Commande.
        ''' </summary>
        Public Function Copy() As Commande Implements ICopyable(Of Commande).Copy
            Return CType(CopyCore(), Commande)
        End Function

#End Region

#Region "Implémentation ITiersInformation"

        ''' <summary>
        ''' Reading Tiers may load the customer on first access; an empty string is returned when
        ''' none is found.
        ''' </summary>
        Public ReadOnly Property DenominationTiers As String Implements ITiersInformation.DenominationTiers
            Get
                If Tiers IsNot Nothing Then Return Tiers.DenominationTiers
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers As String Implements ITiersInformation.DenominationCourteTiers
            Get
                If Tiers IsNot Nothing Then Return Tiers.DenominationCourteTiers
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Maps to the customer's Commune property.
        ''' </summary>
        Public ReadOnly Property CommuneTiers As String Implements ITiersInformation.CommuneTiers
            Get
                If Tiers IsNot Nothing Then Return Tiers.Commune
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Returns only the number part of the identifier, without type or holder.
        ''' </summary>
        Public ReadOnly Property IdentifiantTiers As String Implements ITiersInformation.IdentifiantTiers
            Get
                ' Loading the customer can reset NumeroTiers to Nothing, which gives an empty
                ' string.
                If _NumeroTiers Is Nothing Then Return String.Empty
                Return _NumeroTiers.Numero
            End Get
        End Property

#End Region

#Region "Implémentation BaseUpdatableDataEntity"

        ''' <summary>
        ''' Reloads by the current key with the same procedure as Load.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(IdCommande)
            End Get
        End Property

        ''' <summary>
        ''' A new worker instance is returned on each call.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' Maps the row to fields: nullable columns fall back to empty strings, 0 or Date.MinValue;
        ''' codes are resolved to references through their dictionaries; every lazy flag is reset so
        ''' related data reloads for the new row; the capacity flags are recomputed last.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, "dRow")
            ' The key is set first, so IdCommande is valid for any later use during loading.
            SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdCommande")))
            _NumCommande = CType(dRow("NumCommande"), Short)
            _Annee = New Annee(dRow("CdAnnee").ToString)
            _CdPrestation = CType(dRow("CdPrestation"), Integer)
            ' The holder number is read only for the Cheptel type with a non-null column, and is
            ' trimmed; other types get an identifier without a holder.
            Dim numTiersTypeTiers As TypeTiersEnum = CType(dRow("TypeTiers"), TypeTiersEnum)
            If numTiersTypeTiers = TypeTiersEnum.Cheptel And Not dRow.IsNull("NumDetenteur") Then
                _NumeroTiers = New IdentifiantTiers(dRow("NumeroTiers").ToString, numTiersTypeTiers, dRow("NumDetenteur").ToString.Trim)
            Else
                _NumeroTiers = New IdentifiantTiers(dRow("NumeroTiers").ToString, numTiersTypeTiers)
            End If
            _DtCreation = DateOnlyHelper.FromDB(dRow, "DtCreation")
            If Not dRow.IsNull("CdFabricant") Then
                _CdFabricant = dRow("CdFabricant").ToString
                ' A fresh dictionary instance is taken here, as in the setters, and the code is
                ' looked up directly.
                Dim fabricantDico As FabricantDictionary = FabricantDictionary.NewInstance
                _RefCdFabricant = fabricantDico.Item(_CdFabricant)
            Else
                _CdFabricant = String.Empty
                _RefCdFabricant = Nothing
            End If
            ' Read without a null check, unlike the other optional columns.
            _TypeFacture = dRow("TypeFacture").ToString
            Dim factureTypeDico As TypeFactureDictionary = TypeFactureDictionary.NewInstance
            _RefTypeFacture = factureTypeDico.Item(_TypeFacture)
            If Not dRow.IsNull("TypePaiement") Then
                _TypePaiement = dRow("TypePaiement").ToString
                Dim factureTypePaiementDico As TypePaiementDictionary = TypePaiementDictionary.NewInstance
                _RefTypePaiement = factureTypePaiementDico.Item(_TypePaiement)
            Else
                _TypePaiement = String.Empty
                _RefTypePaiement = Nothing
            End If
            _DetailPaiement = If(Not dRow.IsNull("DetailPaiement"), dRow("DetailPaiement").ToString, String.Empty)
            _Commentaire = If(Not dRow.IsNull("Commentaire"), dRow("Commentaire").ToString, String.Empty)
            ' The organisation code goes to the base through the shadowed property.
            CodeOrganisme = dRow("CdOrganisme").ToString
            ' A null lot becomes 0, which means no lot everywhere else in the class.
            _CdLotCommandes = If(Not dRow.IsNull("CdLotCommandes"), CType(dRow("CdLotCommandes"), Integer), 0)
            If Not dRow.IsNull("MoisCL") Then
                ' Splits the six-character year-month: "202403" gives year "2024" and month "03";
                ' any other length, or a null column, falls back to the order year with month
                ' "00".
                Dim _TempMoisClAnneeMoisCL As String = dRow("MoisCL").ToString.Trim
                If _TempMoisClAnneeMoisCL.Length = 6 Then
                    _AnneeCL = New Annee(_TempMoisClAnneeMoisCL.Substring(0, 4))
                    _MoisCL = _TempMoisClAnneeMoisCL.Substring(4, 2)
                Else
                    _AnneeCL = Annee
                    _MoisCL = "00"
                End If
            Else
                _AnneeCL = Annee
                _MoisCL = "00"
            End If
            _SecteurCL = If(Not dRow.IsNull("SectCL"), dRow("SectCL").ToString, String.Empty)
            _DtValeur = DateOnlyHelper.FromDB(dRow, "DtValeur")
            ' Null service date becomes Date.MinValue.
            _DtRealisationPrestation = If(Not dRow.IsNull("DtRealisationPrestation"), CType(dRow("DtRealisationPrestation"), DateTime), Date.MinValue)
            _BonCommandeUid = If(Not dRow.IsNull("BonCommandeUid"), dRow("BonCommandeUid").ToString, String.Empty)
            ' Read without a null check; the column is expected to hold a value.
            _TauxRemise = CDec(dRow("TauxRemise"))

            ' All caches are marked stale, so the next read of each related property reloads it
            ' for this row.
            _Loaded_Articles = False
            _Loaded_Tiers = False
            _Loaded_Lot = False
            _Loaded_Facture = False
            _Loaded_Editions = False
            _Loaded_Statistiques = False
            ' Needed because _CdPrestation was set directly, bypassing the Prestation setter that
            ' normally runs this.
            MajCaracteristiquesPrestation()
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_CDE_COMMANDE",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdCommande", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New SqlParameter("@NumCommande", SqlDbType.SmallInt) With {.Value = FillParameter(_NumCommande)},
                New SqlParameter("@CdAnnee", SqlDbType.VarChar) With {.Value = FillParameter(_Annee.Notation2Chiffres)},
                New SqlParameter("@CdPrestation", SqlDbType.Int) With {.Value = FillParameter(_CdPrestation)},
                New SqlParameter("@TypeTiers", SqlDbType.VarChar) With {.Value = FillParameter(CInt(_NumeroTiers.TypeTiers))},
                New SqlParameter("@NumeroTiers", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.Numero)},
                New SqlParameter("@NumDetenteur", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.NumeroDetenteur)},
                New SqlParameter("@DtCreation", SqlDbType.Date) With {.Value = FillParameter(_DtCreation)},
                New SqlParameter("@CdFabricant", SqlDbType.VarChar) With {.Value = FillParameter(_CdFabricant)},
                New SqlParameter("@TypeFacture", SqlDbType.VarChar) With {.Value = FillParameter(_TypeFacture)},
                New SqlParameter("@TypePaiement", SqlDbType.VarChar) With {.Value = FillParameter(_TypePaiement)},
                New SqlParameter("@DetailPaiement", SqlDbType.VarChar) With {.Value = FillParameter(_DetailPaiement)},
                New SqlParameter("@Commentaire", SqlDbType.VarChar) With {.Value = FillParameter(_Commentaire)},
                New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
                New SqlParameter("@CdLotCommandes", SqlDbType.Int) With {.Value = FillParameter(_CdLotCommandes)},
                New SqlParameter("@MoisCL", SqlDbType.VarChar) With {.Value = FillParameter(If(_MoisCL = "00", Nothing, _AnneeCL.Notation4Chiffres & _MoisCL))},
                New SqlParameter("@SectCL", SqlDbType.VarChar) With {.Value = FillParameter(_SecteurCL)},
                New SqlParameter("@DtValeur", SqlDbType.Date) With {.Value = FillParameter(_DtValeur)},
                New SqlParameter("@DtRealisationPrestation", SqlDbType.VarChar) With {.Value = FillParameter(_DtRealisationPrestation)},
                New SqlParameter("@BonCommandeUid", SqlDbType.VarChar) With {.Value = FillParameter(_BonCommandeUid)},
                New SqlParameter("@TauxRemise", SqlDbType.Decimal) With {.Value = FillParameter(_TauxRemise)})
            ' Stops when the base rejects the procedure's result, before the number is read back.
            If Not ProcessEntityWithUpdateResults(queryResult) Then Return False
            ' A new order is numbered by the procedure (next number of its year): the number is read back.
            If mode = "A" Then
                ' Re-reads the row to get the number the procedure assigned; if the row is not
                ' found the number stays 0 and LibelleNumeroCommande reads "N/A".
                Dim dRow As DataRow = ReadData(IdCommande)
                If dRow IsNot Nothing Then _NumCommande = CShort(dRow("NumCommande"))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs once the new key exists: regenerates and saves the invoice, then stamps each
        ''' article not marked deleted with the new key and saves it; the first failure returns
        ''' False before the base step.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            If Not RegenererFacture() Then Return False
            ' RegenererFacture can return True only with a loaded invoice, but the invoice is
            ' checked again before the cast.
            If Me.Facture Is Nothing Then Return False
            If Not CType(Me.Facture, UpdatableDataEntity).SaveToDatabase Then Return False

            ' Reading Articles loads the collection if it is not loaded yet.
            For Each _cdeArt As CdeArticle In Me.Articles
                If CType(_cdeArt, UpdatableDataEntity).DataState <> GallaTor.Objets.Core.DataState.Supprime Then
                    ' Articles created before the first save have no order key; it is set here
                    ' just before each one is saved.
                    _cdeArt.CodeCommande = IdCommande

                    If Not CType(_cdeArt, UpdatableDataEntity).SaveToDatabase Then
                        Return False
                    End If

                End If
            Next

            Return MyBase.DependanceUpdateAfterAdding()
        End Function

        ''' <summary>
        ''' Before an update the invoice is regenerated, but a failed regeneration does not stop the
        ''' update; only a failing invoice save does.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            RegenererFacture()

            If Me.Facture IsNot Nothing AndAlso Not CType(Me.Facture, UpdatableDataEntity).SaveToDatabase Then Return False

            'On ne va pas enregistrer les articles si la commande est validée car à ce stade le paiement à pu être réceptionné
            If _Loaded_Articles And Not Me.CommandeValidee Then
                ' Only a dirty collection is saved.
                If Me.Articles IsNot Nothing AndAlso Me.Articles.IsDirty Then
                    If Not Me.Articles.SaveToDatabase Then Return False
                End If
            End If

            Return MyBase.DependanceUpdateBeforeModifying()
        End Function

        ''' <summary>
        ''' Before deletion, saves the invoice and the article collection when it is dirty; unlike
        ''' the update path, reading Articles here loads them if needed, and the validated state is
        ''' not checked.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean

            If Me.Facture IsNot Nothing AndAlso Not CType(Me.Facture, UpdatableDataEntity).SaveToDatabase Then Return False

            If Me.Articles IsNot Nothing AndAlso Me.Articles.IsDirty Then
                If Not Me.Articles.SaveToDatabase Then Return False
            End If

            Return MyBase.DependanceUpdateBeforeDeleting
        End Function

        ''' <summary>
        ''' Runs the checks in order; the first failure shows a warning, sets Validated to False and
        ''' exits, so later checks can rely on earlier ones (for example Tiers being set before its
        ''' identifier is read). Passing orders may have their type changed by
        ''' ConfirmFacturationType and are then put through the authorization check.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, "e")
            MyBase.OnValidating(e)

            If _Annee Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année de la commande n'est pas définie !")
                e.Validated = False
                Exit Sub
            End If

            If String.IsNullOrEmpty(_TypeFacture) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de facture n'est pas défini !")
                e.Validated = False
                Exit Sub
            End If

            ' Type "R" requires a payment type; other types have theirs cleared by the TypeFacture
            ' setter.
            If _TypeFacture = "R" AndAlso String.IsNullOrEmpty(_TypePaiement) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de paiement n'est pas défini pour un facturation de type <Reçu> !")
                e.Validated = False
                Exit Sub
            End If

            ' Prestation is looked up from the service code on each read.
            If Me.Prestation Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de commande n'est pas défini !")
                e.Validated = False
                Exit Sub
            End If

            ' Reading Tiers may load the customer, and a failed load sets NumeroTiers to Nothing.
            If Tiers Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le tiers qui passe commande n'est pas défini !")
                e.Validated = False
                Exit Sub
            End If

            ' A Cheptel customer must carry a holder number in the identifier of the customer that
            ' was loaded.
            If Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel And String.IsNullOrEmpty(Tiers.NumeroTiers.NumeroDetenteur) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un numéro de détenteur doit être associé à un tiers de type cheptel !")
                e.Validated = False
                Exit Sub
            End If

            ' Comparing with Nothing tests for the default DateOnly value.
            If _DtCreation = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de saisie de la commande n'est pas définie !")
                e.Validated = False
                Exit Sub
            End If

            If _DtValeur = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de valeur de la commande n'est pas définie !")
                e.Validated = False
                Exit Sub
            End If

            ' Example: created on the 10th with a value date of the 12th is rejected; the same day
            ' passes.
            If _DtValeur > _DtCreation Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de valeur de la commande ne peut pas être supérieur à la date de saisie !")
                e.Validated = False
                Exit Sub
            End If

            ' The organisation comes from the base through the shadowed property.
            If Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme gérant la commande n'est pas défini !")
                e.Validated = False
                Exit Sub
            End If

            ' The organisation must also have accounting, which BuildNumeroCommandeComplet needs
            ' as well.
            If Organisme IsNot Nothing AndAlso Not Organisme.HasComptabilite Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "L'organisme rattaché à cette commande n'est pas valide car il n'a pas de comptabilité définie !")
                e.Validated = False
                Exit Sub
            End If

            ' A non-empty code whose reference could not be resolved fails here, as do the two
            ' checks below for the other codes.
            If Not String.IsNullOrEmpty(_CdFabricant) And _RefCdFabricant Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le code référence du fabriquant '{0}' n'est pas valide car il n'existe pas dans la table de référence !", _CdFabricant)
                e.Validated = False
                Exit Sub
            End If

            If Not String.IsNullOrEmpty(_TypeFacture) And _RefTypeFacture Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le type de facture '{0}' n'est pas valide car il n'existe pas dans la table de référence !", _TypeFacture)
                e.Validated = False
                Exit Sub
            End If

            If Not String.IsNullOrEmpty(_TypePaiement) And _RefTypePaiement Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le type de paiement '{0}' n'est pas valide car il n'existe pas dans la table de référence !", _TypePaiement)
                e.Validated = False
                Exit Sub
            End If

            ' Skipped when the invoice is cancelled; otherwise the type may change through the
            ' TypeFacture setter, which resets payment fields and recalculates.
            If Not Me.FactureAnnule Then TypeFacture = ConfirmFacturationType(_TypeFacture)

            ' On refusal, Reload discards the pending edits before validation is reported as
            ' failed.
            If Not CheckAutorisationWhileValidation() Then
                Reload()
                e.Validated = False
            End If

        End Sub

        ''' <summary>
        ''' Refuses when the order is validated, or when its invoice refuses to be deleted with it;
        ''' otherwise marks all articles for deletion and hands over to the base.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            Dim msgTitle As String = "Commande - Suppression non autorisée [ID: {0}]".ToFormatInvariant(IdCommande)

            If Me.CommandeValidee Then
                UserMessage.MessageWarning(msgTitle, "La suppression de cette commande n'est pas autorisée car elle a été validée !")
                Return False
            End If

            ' _Facture is tested directly, so an invoice that was never loaded is not consulted
            ' here.
            If _Facture IsNot Nothing AndAlso Not _Facture.DeleteWithCommande(Me) Then
                UserMessage.MessageWarning(msgTitle, "La suppression de cette commande n'est pas autorisée car elle est associée à des éléments de facturation non supprimables !")
                ' The invoice is reloaded so its cached state and the cancellation fields match
                ' the database after the refused deletion.
                _Loaded_Facture = False
                LoadRelatedFacture()
                Return False
            End If

            Articles.DeleteAll()
            Return MyBase.Delete()
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The key, written in invariant format, identifies the order.
                Return IdCommande.ToNumberInvariantString
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Commande"
            End Get
        End Property

#End Region

#Region "Propriétés Publiques"

#Region "Informations de base"

        ''' <summary>
        ''' LoadRelatedFacture and RegenererFacture treat 0 as an order not yet saved.
        ''' </summary>
        Public ReadOnly Property IdCommande As Integer
            Get
                Return CInt(Me.DatabasePrimaryKeyValue)
            End Get
        End Property

        Public ReadOnly Property NumeroCommande As Short
            Get
                Return _NumCommande
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroCommande As String
            Get
                ' "N/A" when the number is 0; otherwise the number at a fixed width of five.
                Return BuildNumeroCommande(_NumCommande)
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroCommandeComplet As String
            Get
                ' Example: number 42, accounting code "X", year notation "24" gives "C00042-X24".
                Return BuildNumeroCommandeComplet(Organisme, _Annee, _NumCommande)
            End Get
        End Property

        ''' <summary>
        ''' Setting the year raises notifications for the year and its two derived notations.
        ''' </summary>
        Public Property Annee As Annee
            Get
                Return _Annee
            End Get
            Set(value As Annee)
                If Not Equals(_Annee, value) Then
                    OnPropertyChanging("Annee", "CodeAnnee", "LibelleAnnee")
                    _Annee = value
                    OnPropertyChanged("Annee", "CodeAnnee", "LibelleAnnee")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Année sur 2 chiffres (xx de 00 à 99)
        ''' </summary>
        Public Property CodeAnnee As String
            Get
                ' A Nothing year reads as an empty string, as the setter compares it.
                If _Annee Is Nothing Then Return String.Empty
                Return _Annee.Notation2Chiffres
            End Get
            Set(value As String)
                ' A Nothing year compares as an empty string, matching the getter.
                If Not Equals(If(_Annee Is Nothing, String.Empty, _Annee.Notation2Chiffres), value) Then
                    OnPropertyChanging("Annee", "CodeAnnee", "LibelleAnnee")
                    ' A new Annee is built from the two-digit text.
                    _Annee = New Annee(value)
                    OnPropertyChanged("Annee", "CodeAnnee", "LibelleAnnee")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Année sur 4 chiffres (xxxx de 1900 à today)
        ''' </summary>
        ''' <remarks>Sert à représenter l'année comptable</remarks>
        Public ReadOnly Property LibelleAnnee As String
            Get
                ' Four-digit notation, empty when no year is set.
                If _Annee IsNot Nothing Then Return _Annee.Notation4Chiffres
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Changing the identifier clears _Loaded_Tiers, so the next Tiers read reloads the
        ''' customer; every dependent name is notified.
        ''' </summary>
        Public Property NumeroTiers As IdentifiantTiers Implements IFactureEntity.NumeroTiers
            Get
                Return _NumeroTiers
            End Get
            Set(value As IdentifiantTiers)
                If Not Equals(_NumeroTiers, value) Then
                    OnPropertyChanging("Tiers", "NumeroTiers",
                                       "AdresseCourrierFormatted", "AdresseFacturationFormatted",
                                       "CiviliteTiers", "NomTiers", "NomCompletTiers", "CommuneTiers", "IdentifiantTiers",
                                       "Departement")
                    _NumeroTiers = value
                    _Loaded_Tiers = False
                    OnPropertyChanged("Tiers", "NumeroTiers",
                                      "AdresseCourrierFormatted", "AdresseFacturationFormatted",
                                      "CiviliteTiers", "NomTiers", "NomCompletTiers", "CommuneTiers", "IdentifiantTiers",
                                      "Departement")
                End If
            End Set
        End Property

        Public ReadOnly Property DateCreation As DateOnly
            Get
                Return _DtCreation
            End Get
        End Property

        Public Property DateValeur As DateOnly Implements IFactureEntity.DateValeur
            Get
                ' Both branches return the stored value, which is the default DateOnly when unset.
                If Not _DtValeur = Nothing Then Return _DtValeur
                Return Nothing
            End Get
            Set(value As DateOnly)
                ' A changed value date is stored, notified and followed by a recalculation of
                ' totals.
                If Not Equals(_DtValeur, value) Then
                    OnPropertyChanging("DateValeur")
                    _DtValeur = If(value = Nothing, Nothing, value)
                    OnPropertyChanged("DateValeur")
                    RecalculTotaux()
                End If
            End Set
        End Property

        ''' <summary>
        ''' An unknown code is kept with a Nothing reference, which validation then rejects; an
        ''' empty code clears the reference.
        ''' </summary>
        Public Property CodeFabricant As String
            Get
                Return _CdFabricant
            End Get
            Set(value As String)
                If Not Equals(_CdFabricant, value) Then
                    OnPropertyChanging("CodeFabricant", "LibelleCodeFabricant")
                    _CdFabricant = value
                    If Not String.IsNullOrEmpty(value) Then
                        Dim DicFac As FabricantDictionary = FabricantDictionary.NewInstance
                        ' ContainsKey is checked first, so an unknown code yields Nothing.
                        _RefCdFabricant = If(DicFac.ContainsKey(value), DicFac.Item(value), Nothing)
                    Else
                        _RefCdFabricant = Nothing
                    End If
                    OnPropertyChanged("CodeFabricant", "LibelleCodeFabricant")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Libellé du code Fabricant
        ''' </summary>
        ''' <remarks>Pour une utilisation lié en binding</remarks>
        Public ReadOnly Property LibelleCodeFabricant As String
            Get
                If _RefCdFabricant IsNot Nothing Then Return _RefCdFabricant.LibRef
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Changing the type resets or defaults the payment fields, re-resolves the type reference,
        ''' then updates article discounts and totals. Example: going from "R" to "F" empties the
        ''' payment type, its reference and the detail.
        ''' </summary>
        Public Property TypeFacture As String Implements IFactureEntity.TypeFacture
            Get
                Return _TypeFacture
            End Get
            Set(value As String)
                If Not Equals(_TypeFacture, value) Then
                    OnPropertyChanging("TypeFacture", "LibelleTypeFacture",
                                       "TypePaiement", "LibelleTypePaiement",
                                       "DetailPaiement",
                                       "EstFacture", "EstRecu", "EstPrelevement", "EstGratuit", "EstOctagri")
                    _TypeFacture = value
                    ' Payment fields belong to type "R" only and are cleared for any other value.
                    If value <> "R" Then
                        _TypePaiement = String.Empty
                        _RefTypePaiement = Nothing
                        _DetailPaiement = String.Empty
                    Else
                        ' Switching to "R" with no payment type yet defaults it to "C", resolved
                        ' through the dictionary; an existing payment type is kept.
                        If String.IsNullOrEmpty(_TypePaiement) Then
                            _TypePaiement = "C"
                            Dim dico As TypePaiementDictionary = TypePaiementDictionary.NewInstance
                            _RefTypePaiement = If(dico.ContainsKey(_TypePaiement), dico.Item(_TypePaiement), Nothing)
                        End If
                    End If

                    'par précaution si donnée corrompu
                    If Not String.IsNullOrEmpty(value) Then
                        ' Unknown codes leave the reference Nothing, which validation then
                        ' rejects.
                        Dim dico As TypeFactureDictionary = TypeFactureDictionary.NewInstance
                        _RefTypeFacture = If(dico.ContainsKey(value), dico.Item(value), Nothing)
                    Else
                        _RefTypeFacture = Nothing
                    End If

                    OnPropertyChanged("TypeFacture", "LibelleTypeFacture",
                                      "TypePaiement", "LibelleTypePaiement",
                                      "DetailPaiement",
                                      "EstFacture", "EstRecu", "EstPrelevement", "EstGratuit", "EstOctagri")
                    ' Discounts are refreshed because type "P" adds the service's automatic-debit
                    ' rate to remisable articles.
                    MajArticleWithRemise()
                    RecalculTotaux()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Libellé du type de facturation
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Pour une utilisation liée en binding</remarks>
        Public ReadOnly Property LibelleTypeFacture As String
            Get
                If _RefTypeFacture IsNot Nothing Then Return _RefTypeFacture.LibRef
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property EstFacture As Boolean Implements IFactureEntity.EstFacture
            Get
                ' Each Est* property compares the one code: at most one is true, and none is for
                ' other codes or an empty type.
                Return _TypeFacture = "F"
            End Get
        End Property

        Public ReadOnly Property EstRecu As Boolean Implements IFactureEntity.EstRecu
            Get
                Return _TypeFacture = "R"
            End Get
        End Property

        Public ReadOnly Property EstPrelevement As Boolean Implements IFactureEntity.EstPrelevement
            Get
                Return _TypeFacture = "P"
            End Get
        End Property

        Public ReadOnly Property EstGratuit As Boolean Implements IFactureEntity.EstGratuit
            Get
                Return _TypeFacture = "G"
            End Get
        End Property

        Public ReadOnly Property EstOctagri As Boolean Implements IFactureEntity.EstOctagri
            Get
                Return _TypeFacture = "O"
            End Get
        End Property

        ''' <summary>
        ''' Resolves the reference before any comparison, then notifies the code and the label
        ''' separately, so the label updates even when the code is unchanged but its resolution
        ''' differs.
        ''' </summary>
        Public Property TypePaiement As String
            Get
                Return _TypePaiement
            End Get
            Set(value As String)
                Dim newRefFacturationDivers As RefFacturationDivers
                If Not String.IsNullOrEmpty(value) Then
                    Dim dico As TypePaiementDictionary = TypePaiementDictionary.NewInstance
                    ' Unknown or empty codes give a Nothing reference.
                    newRefFacturationDivers = If(dico.ContainsKey(value), dico.Item(value), Nothing)
                Else
                    newRefFacturationDivers = Nothing
                End If

                If Not Equals(_TypePaiement, value) Then
                    OnPropertyChanging("TypePaiement")
                    _TypePaiement = value
                    OnPropertyChanged("TypePaiement")
                End If

                If Not Equals(_RefTypePaiement, newRefFacturationDivers) Then
                    OnPropertyChanging("LibelleTypePaiement")
                    _RefTypePaiement = newRefFacturationDivers
                    OnPropertyChanged("LibelleTypePaiement")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Libellé du type de paiement
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Pour une utilisation liée en binding</remarks>
        Public ReadOnly Property LibelleTypePaiement As String
            Get
                If _RefTypePaiement IsNot Nothing Then Return _RefTypePaiement.LibRef
                Return String.Empty
            End Get
        End Property

        Public Property DetailPaiement As String
            Get
                Return _DetailPaiement
            End Get
            Set(value As String)
                If Not Equals(_DetailPaiement, value) Then
                    OnPropertyChanging("DetailPaiement")
                    _DetailPaiement = value
                    OnPropertyChanged("DetailPaiement")
                End If
            End Set
        End Property

        Public Property Commentaire As String
            Get
                Return _Commentaire
            End Get
            Set(value As String)
                If Not Equals(_Commentaire, value) Then
                    OnPropertyChanging("Commentaire")
                    _Commentaire = value
                    OnPropertyChanged("Commentaire")
                End If
            End Set
        End Property

        Public Shadows Property Organisme As Lordaren.InterServices.Objets.Organisme
            Get
                ' Re-exposes the base organisation under this class's name.
                Return MyBase.Organisme
            End Get
            Set(value As Lordaren.InterServices.Objets.Organisme)
                MyBase.Organisme = value
            End Set
        End Property

        Public Shadows Property CodeOrganisme As String
            Get
                ' Re-exposes the base organisation code; FillEntityFromDataRow sets it through
                ' here.
                Return MyBase.CodeOrganisme
            End Get
            Set(value As String)
                MyBase.CodeOrganisme = value
            End Set
        End Property

        ''' <summary>
        ''' Changing the lot drops the cached lot so it reloads; CommandeValidee is re-evaluated on
        ''' its next read.
        ''' </summary>
        Public Property CodeLotCommandes As Integer
            Get
                Return _CdLotCommandes
            End Get
            Set(value As Integer)
                If Not Equals(_CdLotCommandes, value) Then
                    OnPropertyChanging("CodeLotCommandes")
                    _CdLotCommandes = value
                    _Loaded_Lot = False
                    _Lot = Nothing
                    OnPropertyChanged("CodeLotCommandes")
                End If
            End Set
        End Property

        Public ReadOnly Property CodePrestation As Integer
            Get
                Return _CdPrestation
            End Get
        End Property

        Public Property Prestation As Prestation Implements IFactureEntity.Prestation
            Get
                ' Looked up from the code on every read, not cached.
                Return Lordaren.Facturation.Objets.Prestation.GetPrestation(_CdPrestation)
            End Get
            Set(value As Prestation)
                ' A Nothing service stores 0.
                Dim newCodePresta As Integer = If(value Is Nothing, 0, value.IdPrestation)
                If Not Equals(_CdPrestation, newCodePresta) Then
                    OnPropertyChanging("Prestation", "CodePrestation",
                                       "TypePrestation", "LibelleTypePrestation",
                                       "CodeCategoriePrestation")
                    _CdPrestation = newCodePresta
                    OnPropertyChanged("Prestation", "CodePrestation",
                                      "TypePrestation", "LibelleTypePrestation",
                                      "CodeCategoriePrestation")

                    ' Articles get new discount rates because the automatic-debit rate comes from
                    ' the service, and the capacity flags follow the new category.
                    MajArticleWithRemise()
                    MajCaracteristiquesPrestation()

                End If
            End Set
        End Property

        Public ReadOnly Property TypePrestation As String
            Get
                ' The service is read once into a local to avoid repeated lookups.
                Dim p As Prestation = Prestation
                If p IsNot Nothing Then Return p.CodePrestation
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property LibelleTypePrestation As String
            Get
                Dim p As Prestation = Prestation
                If p IsNot Nothing Then Return p.LibellePrestation
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property CodeCategoriePrestation As String
            Get
                Dim p As Prestation = Prestation
                If p IsNot Nothing Then Return p.CodeCategorie
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property CanHaveCarnets As Boolean
            Get
                ' Capacity flags are read-only here; they change only through
                ' MajCaracteristiquesPrestation.
                Return _CanHaveCarnets
            End Get
        End Property

        Public ReadOnly Property CanHaveFeuillets As Boolean
            Get
                Return _CanHaveFeuillets
            End Get
        End Property

        Public ReadOnly Property CanHaveBouclesR97OC As Boolean
            Get
                Return _CanHaveBouclesR97OC
            End Get
        End Property

        Public Property AnneeCL As Annee
            Get
                ' Falls back to the order year and keeps it, so later reads return the same
                ' object.
                If _AnneeCL Is Nothing Then _AnneeCL = _Annee
                Return _AnneeCL
            End Get
            Set(value As Annee)
                If Not Equals(_AnneeCL, value) Then
                    OnPropertyChanging("AnneeCL", "MoisCL", "AnneeMoisCL")
                    _AnneeCL = value
                    OnPropertyChanged("AnneeCL", "MoisCL", "AnneeMoisCL")
                End If
            End Set
        End Property

        Public Property MoisCL As String
            Get
                Return _MoisCL
            End Get
            Set(value As String)
                ' Normalises the month: Nothing, an empty string or any length other than two
                ' becomes "00"; "3" becomes "00", "03" is kept, and no range check is made.
                If String.IsNullOrEmpty(value) OrElse Not value.Length = 2 Then value = "00"
                If Not Equals(_MoisCL, value) Then
                    OnPropertyChanging("AnneeCL", "MoisCL", "AnneeMoisCL")
                    _MoisCL = value
                    OnPropertyChanged("AnneeCL", "MoisCL", "AnneeMoisCL")
                End If
            End Set
        End Property

        Public ReadOnly Property AnneeMoisCL As String
            Get
                If _AnneeCL Is Nothing Then _AnneeCL = Annee
                ' Example: year 2024 with month "03" gives "202403", the same form
                ' FillEntityFromDataRow splits; month "00" gives an empty string.
                If _AnneeCL IsNot Nothing And _MoisCL.Length = 2 And _MoisCL <> "00" Then Return _AnneeCL.Notation4Chiffres & _MoisCL
                Return String.Empty
            End Get
        End Property

        Public Property SecteurCL As String
            Get
                Return _SecteurCL
            End Get
            Set(value As String)
                If Not Equals(_SecteurCL, value) Then
                    OnPropertyChanging("SecteurCL")
                    _SecteurCL = value
                    OnPropertyChanged("SecteurCL")
                End If
            End Set
        End Property

        Public Property DateRealisationPrestation As DateTime
            Get
                Return _DtRealisationPrestation
            End Get
            Set(value As DateTime)
                ' Only the date part is compared and stored, so changing the time alone raises no
                ' notification.
                If Not Equals(_DtRealisationPrestation.Date, value.Date) Then
                    OnPropertyChanging("DateRealisationPrestation")
                    _DtRealisationPrestation = value.Date
                    OnPropertyChanged("DateRealisationPrestation")
                End If
            End Set
        End Property

        Public Property BonCommandeUid As String
            Get
                Return _BonCommandeUid
            End Get
            Set(value As String)
                If Not Equals(_BonCommandeUid, value) Then
                    ' The order form model and the combined key depend on this identifier and are
                    ' notified with it.
                    OnPropertyChanging("BonCommandeUid", "ModeleBonCommande", "BonCommandeOrganismeUid")
                    _BonCommandeUid = value
                    OnPropertyChanged("BonCommandeUid", "ModeleBonCommande", "BonCommandeOrganismeUid")
                End If
            End Set
        End Property

        Public ReadOnly Property BonCommandeOrganismeUid As String
            Get
                ' Joins the organisation code and the form identifier with "*": "A1" and "B7" give
                ' "A1*B7"; empty if either is empty.
                If Not (String.IsNullOrEmpty(CodeOrganisme) Or String.IsNullOrEmpty(BonCommandeUid)) Then Return CodeOrganisme & "*" & BonCommandeUid
                Return String.Empty
            End Get
        End Property

#End Region

#Region "Pricing"

        Public Property TauxRemise As Decimal
            Get
                Return _TauxRemise
            End Get
            Set(value As Decimal)
                ' Totals are recalculated before the change is notified, so listeners read the
                ' updated totals.
                If Not Equals(_TauxRemise, value) Then
                    OnPropertyChanging("TauxRemise", "TauxRemiseForUser")
                    _TauxRemise = value
                    RecalculTotaux()
                    OnPropertyChanged("TauxRemise", "TauxRemiseForUser")
                End If
            End Set
        End Property

        Public Property TauxRemiseForUser As Decimal
            Get
                ' Percentage view of the fraction: 0.05 reads as 5.
                Return TauxRemise * 100
            End Get
            Set(value As Decimal)
                If Not Equals(TauxRemiseForUser, value) Then
                    OnPropertyChanging("TauxRemise", "TauxRemiseForUser")
                    ' Goes through TauxRemise, so the recalculation runs once there.
                    TauxRemise = value / 100
                    OnPropertyChanged("TauxRemise", "TauxRemiseForUser")
                End If
            End Set
        End Property

#End Region

#Region "Articles associés"

        Public ReadOnly Property Articles As CdeArticleCollection
            Get
                ' Loads the collection on first read; after a load it is an empty collection
                ' rather than Nothing.
                LoadRelatedArticles()
                Return _CdeArticles
            End Get
        End Property

#End Region

#Region "Tiers associés"

        Public ReadOnly Property Tiers As Lordaren.InterServices.Objets.Tiers Implements IFactureEntity.Tiers
            Get
                ' Loads the customer on first read; the load may rewrite NumeroTiers.
                LoadRelatedTiers()
                Return _Tiers
            End Get
        End Property

        Public ReadOnly Property AdresseCourrierFormatted As String
            Get
                ' Empty when there is no customer or no mail address.
                If Tiers IsNot Nothing AndAlso Tiers.AdresseCourrier IsNot Nothing Then
                    Return Tiers.AdresseCourrier.AdresseCompleteFormatted
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property AdresseFacturationFormatted As String
            Get
                ' Empty when there is no customer or no billing address.
                If Tiers IsNot Nothing AndAlso Tiers.AdresseFacturation IsNot Nothing Then
                    Return Tiers.AdresseFacturation.AdresseCompleteFormatted
                End If
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property Departement As Departement
            Get
                ' Derived from the identifier alone, without loading the customer, and only for
                ' the Cheptel type.
                If _NumeroTiers IsNot Nothing AndAlso _NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
                    Return _NumeroTiers.ToDepartement
                End If

                Return Nothing
            End Get
        End Property

#End Region

#Region "FacLotCommandes associés"

        Public ReadOnly Property LotCommandes As LotCde
            Get
                ' Loads the lot from the lot code on first read.
                LoadRelatedLot()
                Return _Lot
            End Get
        End Property

        Public ReadOnly Property LibelleNumLotCommandes As String
            Get
                ' Empty when no lot is loaded.
                If LotCommandes IsNot Nothing Then Return LotCommandes.LibelleNumeroLotComplet
                Return String.Empty
            End Get
        End Property

#End Region

#Region "Facture associée"

        Public ReadOnly Property Facture As Facture
            Get
                ' Loads the invoice on first read; an unsaved order has none.
                LoadRelatedFacture()
                Return _Facture
            End Get
        End Property

        Public Property FactureAnnule As Boolean
            Get
                ' Loading first makes the cancellation fields come from the invoice before they
                ' are returned.
                LoadRelatedFacture()
                Return _Annule
            End Get
            Set(value As Boolean)
                ' The invoice is loaded before the change; otherwise a later first load would copy
                ' the invoice's values over the ones set here.
                LoadRelatedFacture()
                If Not Equals(_Annule, value) Then
                    OnPropertyChanging("FactureAnnule", "FactureDateAnnulation", "FactureUserAnnulation", "FactureMotifAnnulation")
                    ' Setting true stamps the current time, the user's short name cut to ten
                    ' characters in upper case, and an empty reason; setting false clears all
                    ' three.
                    If value = True Then
                        _DtAnnulation = DateTime.Now()
                        _UserAnnulation = CurrentUser.NomCourt.ToTruncated(10).ToUpperInvariant
                        _MotifAnnulation = String.Empty
                    Else
                        _DtAnnulation = Nothing
                        _UserAnnulation = String.Empty
                        _MotifAnnulation = String.Empty
                    End If
                    _Annule = value
                    OnPropertyChanged("FactureAnnule", "FactureDateAnnulation", "FactureUserAnnulation", "FactureMotifAnnulation")
                End If
            End Set
        End Property

        Public Property FactureDateAnnulation As DateTime
            Get
                LoadRelatedFacture()
                Return _DtAnnulation
            End Get
            Set(value As DateTime)
                ' Loaded first for the same reason as in the FactureAnnule setter.
                LoadRelatedFacture()
                If Not Equals(_DtAnnulation, value) Then
                    OnPropertyChanging("FactureDateAnnulation")
                    _DtAnnulation = value
                    OnPropertyChanged("FactureDateAnnulation")
                End If
            End Set
        End Property

        Public Property FactureMotifAnnulation As String
            Get
                LoadRelatedFacture()
                Return _MotifAnnulation
            End Get
            Set(value As String)
                ' Loaded first so the invoice's reason does not later overwrite this one.
                LoadRelatedFacture()
                If Not Equals(_MotifAnnulation, value) Then
                    OnPropertyChanging("FactureMotifAnnulation")
                    _MotifAnnulation = value
                    OnPropertyChanged("FactureMotifAnnulation")
                End If
            End Set
        End Property

        Public Property FactureUserAnnulation As String
            Get
                LoadRelatedFacture()
                Return _UserAnnulation
            End Get
            Set(value As String)
                ' Loaded first so the invoice's user does not later overwrite this one.
                LoadRelatedFacture()
                If Not Equals(_UserAnnulation, value) Then
                    OnPropertyChanging("FactureUserAnnulation")
                    _UserAnnulation = value
                    OnPropertyChanged("FactureUserAnnulation")
                End If
            End Set
        End Property

        Public ReadOnly Property CodeFacture As Integer
            Get
                ' 0 when no invoice exists.
                LoadRelatedFacture()
                Return _CdFacture
            End Get
        End Property

#End Region

#Region "Editions"

        ''' <summary>
        ''' Edition properties delegate to the invoice; without an invoice they give Nothing, False
        ''' or an empty string.
        ''' </summary>
        Public ReadOnly Property EditionRecu As EditHistoFact
            Get
                LoadRelatedFacture()
                If _Facture Is Nothing Then Return Nothing
                Return _Facture.EditionRecu
            End Get
        End Property

        Public ReadOnly Property HasEditionRecu As Boolean
            Get
                LoadRelatedFacture()
                Return _Facture IsNot Nothing AndAlso _Facture.HasEditionRecu
            End Get
        End Property

        Public ReadOnly Property DateEditionRecu As Date
            Get
                LoadRelatedFacture()
                ' Without an invoice, returns the default Date.
                If _Facture Is Nothing Then Return Nothing
                Return _Facture.DateEditionRecu
            End Get
        End Property

        <SortTypeAttribute(SortType.StringLogical)>
        Public ReadOnly Property LibelleDateEditionRecu As String
            Get
                LoadRelatedFacture()
                If _Facture Is Nothing Then Return String.Empty
                Return _Facture.LibelleDateEditionRecu
            End Get
        End Property

        Public ReadOnly Property CanEditRecu As Boolean
            Get
                LoadRelatedFacture()
                ' True only with an invoice of receipt type that has no receipt edition yet.
                Return _Facture IsNot Nothing AndAlso _Facture.EstRecu AndAlso Not _Facture.HasEditionRecu
            End Get
        End Property

        Public ReadOnly Property EditionLettreAnomalie As EditHistoFact
            Get
                LoadRelatedFacture()
                If _Facture Is Nothing Then Return Nothing
                Return _Facture.EditionLettreAnomalie
            End Get
        End Property

        Public ReadOnly Property HasEditionLettreAnomalie As Boolean
            Get
                LoadRelatedFacture()
                Return _Facture IsNot Nothing AndAlso _Facture.HasEditionLettreAnomalie
            End Get
        End Property

        Public ReadOnly Property DateEditionLettreAnomalie As Date
            Get
                LoadRelatedFacture()
                If _Facture Is Nothing Then Return Nothing
                Return _Facture.DateEditionLettreAnomalie
            End Get
        End Property

        <SortTypeAttribute(SortType.StringLogical)>
        Public ReadOnly Property LibelleDateEditionLettreAnomalie As String
            Get
                LoadRelatedFacture()
                If _Facture Is Nothing Then Return String.Empty
                Return _Facture.LibelleDateEditionLettreAnomalie
            End Get
        End Property

        Public ReadOnly Property Editions As EditHistoViewFactCollection
            Get
                ' Loads the order's editions on first read.
                LoadRelatedEditions()
                Return _EditViews
            End Get
        End Property

        Public ReadOnly Property HasEditions As Boolean
            Get
                ' Reading Editions loads them if needed; Nothing counts as no editions.
                Return Me.Editions IsNot Nothing AndAlso Me.Editions.Count > 0
            End Get
        End Property

        Public ReadOnly Property EditionsBonFabricant As EditHistoViewFactCollection
            Get
                LoadRelatedEditions()
                Return _EditionsBonFabricant
            End Get
        End Property

        Public ReadOnly Property HasEditionsBonFabricant As Boolean
            Get
                LoadRelatedEditions()
                ' Handles a Nothing subset, which arises when the edition load returned Nothing.
                Return _EditionsBonFabricant IsNot Nothing AndAlso _EditionsBonFabricant.Count > 0
            End Get
        End Property

        Public ReadOnly Property DateEditionBonFabricant As DateTime
            Get
                LoadRelatedEditions()
                ' Date of the highest-ranked manufacturer form edition, or the default date when
                ' there is none.
                Return _DtEditBonFabricant
            End Get
        End Property

        Public ReadOnly Property LibelleDateEditionBonFabricant As String
            Get
                LoadRelatedEditions()
                ' The default date set when there is no edition equals Date.MinValue and reads as
                ' empty.
                If _DtEditBonFabricant = Date.MinValue Then Return String.Empty
                Return _DtEditBonFabricant.ToShortDateString
            End Get
        End Property

        ''' <summary>
        ''' Indique qu'il est possible d'éditer le bon de commande pour le fabriquant si la commande n'a pas été déjà éditée
        ''' </summary>
        Public ReadOnly Property CanEditBonCommandeFabricant As Boolean
            Get
                ' Also requires a manufacturer code; with a code this is the opposite of
                ' CanReeditBonCommandeFabricant, and without one both are false.
                Return Not String.IsNullOrEmpty(_CdFabricant) And Not Me.HasEditionsBonFabricant
            End Get
        End Property

        ''' <summary>
        ''' Indique qu'il est possible de réditer le bon de commande pour le fabriquant si la commande a déjà étée éditée
        ''' </summary>
        Public ReadOnly Property CanReeditBonCommandeFabricant As Boolean
            Get
                Return Not String.IsNullOrEmpty(_CdFabricant) And Me.HasEditionsBonFabricant
            End Get
        End Property

#End Region

#Region "Statistiques"

        Public ReadOnly Property TotalHT As Decimal
            Get
                ' Totals are computed on first read and after any recalculation.
                LoadRelatedStatistiques()
                Return _Total.HT
            End Get
        End Property

        Public ReadOnly Property TotalTva As Decimal
            Get
                LoadRelatedStatistiques()
                Return _Total.Tva
            End Get
        End Property

        Public ReadOnly Property TotalTtc As Decimal
            Get
                LoadRelatedStatistiques()
                Return _Total.Ttc
            End Get
        End Property

        Public ReadOnly Property NombreArticles As Integer
            Get
                LoadRelatedStatistiques()
                Return _NbArticles
            End Get
        End Property

        Public ReadOnly Property NombreCarnets As Decimal
            Get
                LoadRelatedStatistiques()
                Return _NbCarnets
            End Get
        End Property

        Public ReadOnly Property NombreFeuillets As Decimal
            Get
                LoadRelatedStatistiques()
                Return _NbFeuillets
            End Get
        End Property

        Public ReadOnly Property LibelleNombreFeuillets As String
            Get
                ' Empty for zero or negative counts.
                If _NbFeuillets <= 0 Then Return String.Empty
                Return _NbFeuillets.ToNumberString()
            End Get
        End Property

        Public ReadOnly Property NombreCarnets2012 As Decimal
            Get
                LoadRelatedStatistiques()
                Return _NbCarnets2012
            End Get
        End Property

        Public ReadOnly Property LibelleNombreCarnets As String
            Get
                ' Reading the two counts computes the statistics if needed.
                Dim nbCarnetsAnciens As Decimal = NombreCarnets
                Dim nbCarnets2012 As Decimal = NombreCarnets2012

                ' Examples: 3 and 0 give "3 anc."; 0 and 5 give "5"; 3 and 5 give both on two
                ' lines with the "anc." count first.
                If nbCarnetsAnciens = 0 And nbCarnets2012 = 0 Then
                    Return String.Empty
                ElseIf nbCarnetsAnciens > 0 And nbCarnets2012 = 0 Then
                    Return nbCarnetsAnciens.ToNumberString() & " anc."
                ElseIf nbCarnetsAnciens = 0 And nbCarnets2012 > 0 Then
                    Return nbCarnets2012.ToNumberString()
                Else
                    Return ("{0:N0} anc." & vbNewLine & "{1:N0}").ToFormatInvariant(nbCarnetsAnciens, nbCarnets2012)
                End If
            End Get
        End Property

        Public ReadOnly Property AvecBouclesR97OC As Boolean
            Get
                LoadRelatedStatistiques()
                Return _HasBouclesR97OC
            End Get
        End Property

        Public ReadOnly Property LibelleAvecBouclesR97OC As String
            Get
                ' "R" when at least one "BC_1997" article has a count above zero.
                If AvecBouclesR97OC Then
                    Return "R"
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "État de la commande"

        Public ReadOnly Property CommandeValidee As Boolean
            Get
                ' Re-evaluated on every read; the guard makes nested reads during evaluation
                ' return the cached value.
                EvaluateCommandeValidee()
                Return _CommandeValidee
            End Get
        End Property

#End Region

        Public ReadOnly Property ModeleBonCommande As BonCommande
            Get
                ' Tries the model stored under the organisation-and-identifier key first; when
                ' there is no identifier or no model under that key, falls back to the catalogue
                ' model for the service, year and value date.
                Dim modele As BonCommande = Nothing
                If Not String.IsNullOrEmpty(BonCommandeUid) Then
                    Dim listeModeles As CatalogueBonCommande = CatalogueBonCommande.NewInstance
                    modele = listeModeles.GetBon(BonCommandeOrganismeUid)
                End If
                Return If(modele, CatalogueBonCommande.NewInstance.GetBon(Prestation, Annee, DateValeur))
            End Get
        End Property

#End Region

#Region "Methodes Publiques"

        ''' <summary>
        ''' Forces every lazy load, including the invoice's own editions, then the statistics and
        ''' the validated state.
        ''' </summary>
        Public Sub LoadAllRelated()
            LoadRelatedArticles()
            LoadRelatedEditions()
            LoadRelatedLot()
            LoadRelatedFacture()
            ' The invoice is already loaded at this point, so Facture returns the cached value.
            If Facture IsNot Nothing Then Facture.LoadRelatedEditions()
            LoadRelatedTiers()
            LoadRelatedStatistiques()
            EvaluateCommandeValidee()
        End Sub

#Region "Gestion des chargements différés (Lazy load) des entités assiociées"

        ''' <summary>
        ''' Replaces the article collection: the handler is removed from the old collection, so it
        ''' no longer triggers recalculations, and attached to the new one; an empty collection is
        ''' used when Load returns Nothing.
        ''' </summary>
        Private Sub LoadRelatedArticles()
            If Not _Loaded_Articles Then
                OnPropertyChanging("Articles")
                ' The cast to BindingList reaches the ListChanged event.
                If _CdeArticles IsNot Nothing Then RemoveHandler CType(_CdeArticles, BindingList(Of CdeArticle)).ListChanged, AddressOf HandleSubCollectionsListChanged
                _CdeArticles = CdeArticleCollection.Load(Me)
                If _CdeArticles Is Nothing Then _CdeArticles = CdeArticleCollection.NewInstance
                AddHandler CType(_CdeArticles, BindingList(Of CdeArticle)).ListChanged, AddressOf HandleSubCollectionsListChanged
                _Loaded_Articles = True
                ' Lazy loads notify with the KeepDatastate variant, whereas user setters use
                ' OnPropertyChanged.
                OnPropertyChangedWithKeepDatastate("Articles")
            End If
        End Sub

        ''' <summary>
        ''' Resolves the customer from the identifier. Nothing stays Nothing; an invalid identifier
        ''' gives Nothing and exits without touching the identifier; a Cheptel tries by value date,
        ''' then by exact holder, then by number and type with a warning; other types load by number
        ''' and type. The identifier is then cleared or aligned with what was found.
        ''' </summary>
        Private Sub LoadRelatedTiers()
            If Not _Loaded_Tiers Then
                OnPropertyChanging("Tiers", "AdresseCourrierFormatted", "AdresseFacturationFormatted",
                                   "CiviliteTiers", "NomTiers", "NomCompletTiers", "CommuneTiers", "IdentifiantTiers",
                                   "Departement")

                ' The loader comes from the service provider, and is requested even when it ends
                ' up unused.
                Dim _loader As ITiersLoader = Services.GetRequiredService(Of ITiersLoader)()
                If _NumeroTiers Is Nothing Then
                    _Tiers = Nothing
                ElseIf Not _NumeroTiers.IsValid Then
                    _Tiers = Nothing
                    _Loaded_Tiers = True
                    OnPropertyChangedWithKeepDatastate("Tiers", "AdresseCourrierFormatted", "AdresseFacturationFormatted",
                                                       "CiviliteTiers", "NomTiers", "NomCompletTiers", "CommuneTiers", "IdentifiantTiers",
                                                       "Departement")
                    Exit Sub
                Else
                    'Toute la complexité provient du fait qu'une commande peut etre associée à une identifiant de cheptel
                    'Mais cet identifiant peut etre : en cours ou historique, avec ou sans détenteur
                    If _NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
                        'Recherche sur base de l'année de valeur et du détenteur
                        Dim _tempTiers As Lordaren.InterServices.Objets.Tiers
                        ' First attempt: the identifier as at the order's value date.
                        _tempTiers = _loader.LoadTiers(_NumeroTiers, _DtValeur)
                        ' Retries with the exact holder when nothing was found or the holder
                        ' differs: an order with holder "H1" that gets a customer with holder "H2"
                        ' reloads with "H1".
                        If _tempTiers Is Nothing OrElse _tempTiers.NumeroTiers.NumeroDetenteur <> _NumeroTiers.NumeroDetenteur Then
                            _Tiers = _loader.LoadTiers(New IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers, _NumeroTiers.NumeroDetenteur))
                        Else
                            _Tiers = _tempTiers
                        End If

                        If _Tiers Is Nothing Then
                            UserMessage.MessageWarning("Cheptel non actif à la date de commande !",
                                                       "Le cheptel {0} n'est plus actif à la date de la commande n°{1}, à savoir le {2}. C'est le dernier tiers connu qui va être chargé !",
                                                       _NumeroTiers.ToString, IdCommande, _DtValeur.ToShortDateString)
                            ' Last attempt drops the holder, loading the last known customer for
                            ' the number and type.
                            _Tiers = _loader.LoadTiers(New IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))
                        End If
                    Else
                        ' Non-Cheptel customers are loaded by number and type only.
                        _Tiers = _loader.LoadTiers(New IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))
                    End If
                End If

                ' No customer found: the identifier is cleared, which IdentifiantTiers then reads
                ' as an empty string.
                If _Tiers Is Nothing Then
                    'Le tier du service de facturation semble ne plus ou pas exister on annule donc le numéro si besoin
                    If Not Equals(_NumeroTiers, Nothing) Then
                        OnPropertyChanging("NumeroTiers")
                        _NumeroTiers = Nothing
                        OnPropertyChanged("NumeroTiers")
                    End If
                ElseIf Not Equals(_NumeroTiers, _Tiers.NumeroTiers) Then
                    'Le tier du service de facturation est retrouvé ...
                    'mais pourrait ne pas avoir le même numéroTiers qui serait d'actualité
                    'on met à jour le numéro de tiers de la commande en fonction ...
                    OnPropertyChanging("NumeroTiers")
                    ' The order adopts the identifier of the customer found, such as a different
                    ' holder.
                    _NumeroTiers = _Tiers.NumeroTiers
                    OnPropertyChanged("NumeroTiers")
                End If
                _Loaded_Tiers = True
                OnPropertyChangedWithKeepDatastate("Tiers", "AdresseCourrierFormatted", "AdresseFacturationFormatted",
                                                   "CiviliteTiers", "NomTiers", "NomCompletTiers", "CommuneTiers", "IdentifiantTiers",
                                                   "Departement")
            End If
        End Sub

        Private Sub LoadRelatedLot()
            If Not _Loaded_Lot Then
                OnPropertyChanging("LotCommandes", "LibelleNumLotCommandes")
                ' Loads the lot for the current lot code, 0 included.
                _Lot = LotCde.Load(_CdLotCommandes)
                _Loaded_Lot = True
                OnPropertyChangedWithKeepDatastate("LotCommandes", "LibelleNumLotCommandes")
            End If
        End Sub

        Private Sub LoadRelatedFacture()
            If Not _Loaded_Facture Then
                OnPropertyChanging("Facture", "CodeFacture",
                                   "FactureAnnule", "FactureDateAnnulation", "FactureMotifAnnulation", "FactureUserAnnulation",
                                   "EditionRecu", "HasEditionRecu", "DateEditionRecu", "LibelleDateEditionRecu", "CanEditRecu",
                                   "EditionLettreAnomalie", "HasEditionLettreAnomalie", "DateEditionLettreAnomalie", "LibelleDateEditionLettreAnomalie")
                ' An unsaved order (key 0) gets no invoice without any database call.
                _Facture = If(IdCommande = 0,
                              Nothing,
                              Lordaren.Facturation.Objets.Facture.Load(Me)
                              )
                ' Cancellation fields and the invoice key are reset when there is no invoice, or
                ' else copied from it.
                If _Facture Is Nothing Then
                    _CdFacture = 0
                    _Annule = False
                    _DtAnnulation = Nothing
                    _MotifAnnulation = String.Empty
                    _UserAnnulation = String.Empty
                Else
                    _CdFacture = _Facture.IdFacture
                    _Annule = _Facture.Annule
                    _DtAnnulation = _Facture.DateAnnulation
                    _MotifAnnulation = _Facture.MotifAnnulation
                    _UserAnnulation = _Facture.UserAnnulation
                End If
                _Loaded_Facture = True
                OnPropertyChangedWithKeepDatastate("Facture", "CodeFacture",
                                                   "FactureAnnule", "FactureDateAnnulation", "FactureMotifAnnulation", "FactureUserAnnulation",
                                                   "EditionRecu", "HasEditionRecu", "DateEditionRecu", "LibelleDateEditionRecu", "CanEditRecu",
                                                   "EditionLettreAnomalie", "HasEditionLettreAnomalie", "DateEditionLettreAnomalie", "LibelleDateEditionLettreAnomalie")
            End If
        End Sub

        ''' <summary>
        ''' Forces a reload of the editions on the next step by clearing the flag first.
        ''' </summary>
        Public Sub ReloadRelatedEditions()
            _Loaded_Editions = False
            LoadRelatedEditions()
        End Sub

        ''' <summary>
        ''' Loads every edition linked to the order, then keeps the manufacturer-form editions
        ''' sorted by descending rank, whose first element gives the edition date.
        ''' </summary>
        Private Sub LoadRelatedEditions()
            If Not _Loaded_Editions Then
                OnPropertyChanging("Editions", "HasEditions",
                                   "EditionsBonFabricant", "HasEditionsBonFabricant", "DateEditionBonFabricant", "LibelleDateEditionBonFabricant", "CanEditBonCommandeFabricant")
                ' Editions are linked by order key and the Commande link kind.
                Dim lienEdition As New EditLinkedObjectFact(IdCommande, LinkedObject.Commande)
                _EditViews = EditHistoViewFactCollection.Load(lienEdition)
                If _EditViews Is Nothing Then
                    _EditionsBonFabricant = Nothing
                    _DtEditBonFabricant = Nothing
                Else
                    'on éxamine s'il y a un bon de commande fabricant
                    Dim qryEditBonFabr As IOrderedEnumerable(Of EditHistoViewFact) _
                    = From ed As EditHistoViewFact In _EditViews
                      Where ed.Modele.TypeDocument = TypeDocEdit.BonCommandeFabricant
                      Order By ed.Rang Descending
                    ' Example: ranks 1, 2 and 3 give the date of rank 3, the first element after
                    ' the descending sort.
                    If qryEditBonFabr.Any Then
                        _EditionsBonFabricant = EditHistoViewFactCollection.NewInstance(qryEditBonFabr)
                        _DtEditBonFabricant = _EditionsBonFabricant(0).DateHeureEdition
                    Else
                        _EditionsBonFabricant = EditHistoViewFactCollection.NewInstance        'et non NOTHING car bond dans a ce stade _EditionsBonFabricant.Count à 0 et non un NullReferenceException
                        _DtEditBonFabricant = Nothing
                    End If
                End If
                _Loaded_Editions = True
                OnPropertyChangedWithKeepDatastate("Editions", "HasEditions",
                                                   "EditionsBonFabricant", "HasEditionsBonFabricant", "DateEditionBonFabricant", "LibelleDateEditionBonFabricant", "CanEditBonCommandeFabricant")
            End If
        End Sub

        ''' <summary>
        ''' Recomputes totals and counts from the articles. The guard is set first because reading
        ''' Articles and updating articles can raise list events that call RecalculTotaux, which
        ''' returns at once while the guard is set.
        ''' </summary>
        Private Sub LoadRelatedStatistiques()
            If Not _Loaded_Statistiques AndAlso Not _CalculStatistiques_EnCours Then
                _CalculStatistiques_EnCours = True
                OnPropertyChanging("TotalHT", "TotalTva", "TotalTtc",
                                   "NombreArticles",
                                   "NombreCarnets", "LibelleNombreCarnets",
                                   "NombreCarnets2012", "NombreFeuillets", "LibelleNombreFeuillets",
                                   "AvecBouclesR97OC", "LibelleAvecBouclesR97OC")

                ' Counters restart from zero, so the result reflects only the current articles.
                _Total = New Montant
                _NbArticles = 0
                _NbCarnets = 0
                _NbFeuillets = 0
                _NbCarnets2012 = 0
                _HasBouclesR97OC = False

                ' Articles without a tariff are skipped: they add nothing to the total or to the
                ' article count.
                If Articles IsNot Nothing Then
                    For Each Art As CdeArticle In Articles
                        'l'article ne contient normalement pas de réference au commande donc pour les calculs seulement ...
                        'paramétrage des données puis remise à l'état sale initiale (à true)
                        If Art.TarifArticle IsNot Nothing Then
                            ' Parent data is pushed inside a lock, so setting the creation date
                            ' and type on the article does not change this order's data state.
                            Dim lockKey As Guid = LockDateStateValue()
                            Art.SetParentElements(_DtCreation, _TypeFacture)
                            UnlockDataStateValue(lockKey)

                            ' NombreArticles counts article lines, not quantities: two lines of 4
                            ' and 6 give 2.
                            _Total.Add(Art.Net)
                            _NbArticles += 1
                            ' Counts add the element count per reference: two "OC_CARNET" lines of
                            ' 4 and 6 give 10.
                            If Art.TarifArticle.CodeReference = "OC_CARNET" Then _NbCarnets += Art.NombreElement
                            If Art.TarifArticle.CodeReference = "FEUILLETS" Then _NbFeuillets += Art.NombreElement
                            ' The three references add into the same counter.
                            If Art.TarifArticle.CodeReference = "OC_CARN_A4" Or Art.TarifArticle.CodeReference = "CARNET_10" Or Art.TarifArticle.CodeReference = "CARNET_10A" Then _NbCarnets2012 += Art.NombreElement
                            If Art.TarifArticle.CodeReference = "BC_1997" AndAlso Art.NombreElement > 0 Then _HasBouclesR97OC = True

                        End If
                    Next

                End If
                ' The guard is cleared and the cache marked loaded before notification, so
                ' listeners reading totals get cached values.
                _CalculStatistiques_EnCours = False
                _Loaded_Statistiques = True
                OnPropertyChangedWithKeepDatastate("TotalHT", "TotalTva", "TotalTtc",
                                                   "NombreArticles",
                                                   "NombreCarnets", "LibelleNombreCarnets",
                                                   "NombreCarnets2012", "NombreFeuillets", "LibelleNombreFeuillets",
                                                   "AvecBouclesR97OC", "LibelleAvecBouclesR97OC")
            End If
        End Sub

        ''' <summary>
        ''' Decides whether the order is validated. The checks run in order: a lot code, then order
        ''' editions, then invoice conditions depending on type; an order in the Invalide state is
        ''' never validated. Reading HasEditions and Facture can trigger their lazy loads.
        ''' </summary>
        Private Sub EvaluateCommandeValidee()
            If Not _EvaluationCommandeValidee_EnCours Then
                Dim newValue As Boolean
                If Not Me.DataState = GallaTor.Objets.Core.DataState.Invalide Then
                    _EvaluationCommandeValidee_EnCours = True

                    'On ne peut plus modifier une commande quand elle a été facturé collectivement ou qu'elle a faite l'objet d'une Edi.
                    'FAC_LOTC_LOT_COMMANDES : CdLotPaiements is not null

                    If CodeLotCommandes <> 0 Then
                        ' Any non-zero lot code is enough.
                        newValue = True
                    ElseIf HasEditions Then
                        newValue = True
                    ElseIf Facture IsNot Nothing Then
                        ' Outside "R", an invoice with a billing request validates the order; for
                        ' "R" the payment lot counts instead. Example: type "R" with request 5,
                        ' payment lot 0 and no editions stays not validated.
                        If TypeFacture <> "R" And Facture.CodeDemandeFacturation <> 0 Then
                            newValue = True
                        ElseIf TypeFacture = "R" And Facture.CodeLotPaiements <> 0 Then
                            newValue = True
                        ElseIf Facture.HasEditions Then
                            ' Invoice editions validate the order whatever its type.
                            newValue = True
                        End If
                    End If
                End If

                ' Notifies only on an actual change, using the KeepDatastate variant.
                If Not Equals(_CommandeValidee, newValue) Then
                    OnPropertyChanging("CommandeValidee")
                    _CommandeValidee = newValue
                    OnPropertyChangedWithKeepDatastate("CommandeValidee")
                End If

                ' The guard is cleared on every call it entered, including in the Invalide state.
                _EvaluationCommandeValidee_EnCours = False
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Regénère si necéssaire la facture associée à la commande.
        ''' </summary>
        ''' <returns>True si succés, sinon false</returns>
        ''' <remarks>Doit être appelé après ajout ou modification de commande</remarks>
        Public Function RegenererFacture() As Boolean
            ' Refuses for an unsaved order or one in the Invalide state.
            If IdCommande = 0 Or Me.DataState = GallaTor.Objets.Core.DataState.Invalide Then Return False

            'si la demande existe déjà on conserve seulement les paiements corrects de type autre que "Z"
            LoadRelatedFacture()
            If _Facture IsNot Nothing Then
                'FAC_FACT_FACTURES 
                For Each p As Paiement In _Facture.Paiements
                    ' An existing invoice is rebuilt only if every payment has an incident or is
                    ' of type "Z"; one clean payment of another type returns False and leaves the
                    ' invoice as it is.
                    If Not (p.HasIncidentPaiement Or p.CodeTypePaiement = "Z") Then Return False
                Next
            Else
                'FAC_FACT_FACTURES : = Create new facture
                _Facture = New Facture
            End If

            'Remplissage de la facture
            If Not _Facture.LoadFactureFromCommande(Me) Then Return False

            ' Saves the filled invoice before reloading it.
            If Not CType(_Facture, UpdatableDataEntity).SaveToDatabase() Then Return False

            ' Reloads from the database so the invoice and the mirrored cancellation fields
            ' reflect what was saved; the result says whether that reload found it.
            _Loaded_Facture = False
            LoadRelatedFacture()
            Return (_Facture IsNot Nothing)

        End Function

        ''' <summary>
        ''' Skipped while statistics are being computed, which stops recursion from article events;
        ''' otherwise marks statistics stale, updates article discounts and recomputes.
        ''' </summary>
        Public Sub RecalculTotaux() Implements IFactureEntity.RecalculTotaux
            If Not _CalculStatistiques_EnCours Then
                _Loaded_Statistiques = False
                MajArticleWithRemise()
                LoadRelatedStatistiques()
            End If
        End Sub

        ''' <summary>
        ''' Détermine si la commande doit être payée via un prélèvement automatique
        ''' </summary>
        ''' <returns>True, si paiement type prélèvement.</returns>
        Public Function DeterminerPrelevementAuto() As Boolean Implements IFactureEntity.DeterminerPrelevementAuto

            ' Delegates the decision to the invoice class, passing this order.
            Return Lordaren.Facturation.Objets.Facture.MettrePrelevementAuto(Me)

        End Function

#End Region

#Region "Methodes privées"

        ''' <summary>
        ''' Sets each article's discount: remisable articles of a type "P" order get the service's
        ''' automatic-debit rate plus the order rate, here 0.02 plus 0.05 gives 0.07; all others get
        ''' the order rate. Does nothing without a service, and loads the articles otherwise.
        ''' </summary>
        Private Sub MajArticleWithRemise()
            If Prestation IsNot Nothing Then
                For Each art As CdeArticle In Articles
                    art.TauxRemise = If(art.TarifArticleRemisable And _TypeFacture = "P",
                                        Prestation.TauxRemisePrelAuto + TauxRemise,
                                        TauxRemise
                                       )
                Next
            End If
        End Sub

        ''' <summary>
        ''' Mise à jour des caractéristiques liées à la prestation
        ''' </summary>
        ''' <remarks>Fait à chaque fois que la prestation est mise à jour</remarks>
        Private Sub MajCaracteristiquesPrestation()
            ' Notifies before and after, since the flags change in place.
            OnPropertyChanging("CanHaveCarnets", "CanHaveFeuillets", "CanHaveBouclesR97OC")
            If Prestation Is Nothing Then
                _CanHaveCarnets = False
                _CanHaveFeuillets = False
                _CanHaveBouclesR97OC = False
            Else
                Select Case Prestation.CodeCategorie
                    Case "OVCAP", "IPGOC"
                        '58 - Obligation vaccinale PPCByA / Obligation vaccinale PPC
                        '50 - Obligation d'identification PPC
                        _CanHaveCarnets = True
                        ' Example: year 2019 allows loops and not sheets; 2020 and later allow
                        ' sheets and not loops.
                        _CanHaveFeuillets = (Annee >= 2020)
                        _CanHaveBouclesR97OC = (Annee < 2020)
                    Case "PORCS", "IPGPO"
                        '68  Certificat de provenance Porcs / Passeports porcins 
                        '59  Inscription BDNPA Porcs 
                        _CanHaveCarnets = True
                        _CanHaveFeuillets = False
                        _CanHaveBouclesR97OC = False

                    ' Any other category, or no service, clears all three flags.
                    Case Else
                        _CanHaveCarnets = False
                        _CanHaveFeuillets = False
                        _CanHaveBouclesR97OC = False
                End Select
            End If
            OnPropertyChangedWithKeepDatastate("CanHaveCarnets", "CanHaveFeuillets", "CanHaveBouclesR97OC")
        End Sub

        ''' <summary>
        ''' Returns the type to keep after validation. "R", "O" and "G" pass unchanged, as does any
        ''' type once the order is validated. Otherwise automatic-debit memberships for the
        ''' customer, service category and value date decide: "F" with a membership asks the user,
        ''' and every other type becomes "P" with a membership or "F" with a warning without one.
        ''' </summary>
        Private Function ConfirmFacturationType(newType As String) As String
            If newType = "R" Then Return newType
            If newType = "O" Then Return newType 'Commande OCTAGRI
            If newType = "G" Then Return newType 'Commande Gratuite

            'Si déjà valider on ne change plus
            If Me.CommandeValidee Then Return newType

            ' Validation has already checked the service, so Prestation is set here.
            Dim countAdhesionPrelAuto As Integer = AdhesionPrelAuto.GetCount(NumeroTiers, Prestation.Categorie, _DtValeur, True)
            If newType = "F" Then
                'Gestion uniquement du prelèvement directement pour la facturation, ce n'est pas utile pour le reçu car doit etre payé comptant à la caisse
                If countAdhesionPrelAuto > 0 Then
                    Dim Prel As UserMessageResponse = UserMessage.MessageQuestion(MessageQuestionType.YesNo, "Prélèvement automatique possible.",
                                                                                  "Cette commande/prestation est notée en facturation alors qu'un prélèvement automatique est possible." & Environment.NewLine &
                                                                                  "Voulez-vous passer cette commande/prestation en prélèvement automatique ?")
                    ' Yes gives "P", any other answer keeps "F".
                    Return If(Prel = UserMessageResponse.Yes, "P", "F")
                Else

                    Return "F"
                End If
            Else
                'Rappel : idem procedure stockée dans dts sp_AdhesionPrelevAuto_CodeOrganisme_Cde
                'SELECT COUNT (NumeroTiers)
                '    FROM  dbo.FAcc_AdhesionPrelevAuto_APA
                '    WHERE NumeroTiers = @NumeroTiers
                '    AND   CodeCategoriePrestation =
                '          (SELECT CategoriePrestation
                '          FROM dbo.FAC_CATPRES_CATEGORIE_PRESTATION
                '          WHERE CodePrestation = @CodePrestation)
                '    AND   DateDebut <= @Annee
                '    AND   (DateFin >= @Annee OR DateFin IS NULL)
                '
                'Si pas de correspondance raise error
                'RAISERROR ('Commande impossible : Tiers non présent sur la table FACC_AdhésionPrelevAuto !',16,1)

                If countAdhesionPrelAuto = 0 Then
                    ' No membership: the user is warned and the order falls back to "F".
                    UserMessage.MessageWarning("Prélèvement automatique impossible.",
                        "Cette commande/prestation est notée en prélèvement alors qu'aucun prélèvement automatique n'est enregistré pour cette catégorie." & Environment.NewLine &
                        "Cette commande/prestation sera mise d'office à facturer.")
                    Return "F"
                End If

                Return "P"
            End If
        End Function

        ''' <summary>
        ''' Reacts only to the articles collection: recalculates totals, then notifies Articles with
        ''' the KeepDatastate variant when the event is flagged as coming from save synchronisation,
        ''' and with the plain variant otherwise.
        ''' </summary>
        Private Sub HandleSubCollectionsListChanged(sender As Object, e As ListChangedEventArgs)
            Dim isUpdateFromSaving As Boolean = UpdatableDataEntity.GetElementIsProcessingMajSync(e)

            If sender Is _CdeArticles Then
                RecalculTotaux()
                If isUpdateFromSaving Then
                    OnPropertyChangedWithKeepDatastate("Articles")
                Else
                    OnPropertyChanged("Articles")
                End If
                Exit Sub
            End If

        End Sub

#End Region

#Region "Methodes SharedS"

        Public Shared Function BuildNumeroCommande(numCommande As Short) As String
            ' "N/A" for 0; otherwise the number at a fixed width of five.
            If numCommande = 0 Then Return "N/A"
            Return numCommande.ToNumberFixedString(5)
        End Function

        Public Shared Function BuildNumeroCommandeComplet(org As Lordaren.InterServices.Objets.Organisme,
                                                          an As Annee,
                                                          numCommande As Short) As String
            ' Any missing part gives "N/A": no organisation, an organisation without accounting,
            ' no year or number 0.
            If org Is Nothing OrElse Not org.HasComptabilite Then Return "N/A"
            If an Is Nothing Then Return "N/A"
            If numCommande = 0 Then Return "N/A"
            Return "C{0:D5}-{1}{2}".ToFormatInvariant(numCommande, org.CodeComptabilite, an.Notation2Chiffres)
        End Function

#End Region

#Region "ChampsdeRequetage et ReadData"

        ''' <summary>
        ''' Shared by Load, ReloadDataRow and the re-read after an add; returns the row for the key.
        ''' </summary>
        Private Shared Function ReadData(idCommande As Integer) As DataRow
            Return Lordaren.Data.NewInterServicesDataWorker _
                   .NewInstance _
                   .GetDataRow(CommandType.StoredProcedure,
                               "dbo.sp_get_FAC_CDE_COMMANDE_Id",
                               New SqlParameter("@IdCommande", idCommande)
                              )
        End Function

#End Region

#Region "Methods Shared"

        Public Shared Function Load(idCommande As Integer) As Commande
            ' Zero or negative keys return Nothing without a database call; a missing row also
            ' gives Nothing.
            If idCommande <= 0 Then Return Nothing

            Dim dRow As DataRow = ReadData(idCommande)
            Return If(dRow Is Nothing, Nothing, New Commande(dRow, 1))
        End Function

        Public Shared Function Load(iNumCommande As Short, cdAnnee As String, orga As Lordaren.InterServices.Objets.Organisme) As Commande

            ' The organisation is required, since its accounting code is part of the lookup.
            ArgumentNullException.ThrowIfNull(orga, "orga")

            Dim dRow As DataRow = Lordaren.Data.NewInterServicesDataWorker _
                         .NewInstance _
                         .GetDataRow(CommandType.StoredProcedure,
                                     "dbo.sp_get_FAC_CDE_COMMANDE_Num",
                                     New SqlParameter("@NumCommande", iNumCommande),
                                     New SqlParameter("@CdAnnee", cdAnnee),
                                     New SqlParameter("@CodeComptabilite", orga.CodeComptabilite)
                                    )
            ' Nothing when no row matches the number, year code and accounting code; the save path
            ' writes CdAnnee as the two-digit notation.
            If dRow IsNot Nothing Then Return New Commande(dRow, 1)
            Return Nothing

        End Function

#End Region

    End Class

End Namespace
