' Wraps one invoice row read from the SQL view V_FAC_VISU_FACTURE as a read-only entity. The
' shared Load overloads and ReloadDataRow run stored procedures that return a DataRow, and
' FillEntityFromDataRow copies its columns into private fields. Those fields back simple getters,
' formatted labels and lookups that load related objects on each access. The related Octagri
' orders are loaded lazily and cached behind a flag. The fast serializer writes and reads every
' field, the cache flag included, so a deserialized copy keeps its cached orders.
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Extensions.DependencyInjection


Namespace Objets

  ''' <summary>
  ''' Objet donnees lié à la vue SQL V_FAC_VISU_FACTURE, représentant une fiche de facturation
  ''' </summary>
  <Serializable()>
  Public Class VisuFacture
    Inherits Lordaren.Core.Objets.BaseLordarenDataEntity
    Implements GallaTor.Objets.Core.ICopyable(Of VisuFacture)

#Region " Champs "

    Private _DtCreation As DateOnly
    Private _DtValeur As DateOnly
    Private _CdCommande As Integer
    Private _CdComplementCotisation As Integer
    Private _NumeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers
    Private _TypeFacture As String
    Private _NumOrdre As Int16
    Private _Annee As GallaTor.Objets.References.Annee
    Private _CdPrestation As Integer
    Private _Statut As String
    Private _TotalTtc As Decimal
    Private _TotalPaye As Decimal
    Private _ResteAPayer As Decimal
    Private _CdDemandeFact As Integer
    Private _DtMiseEnFact As DateOnly
    Private _DtLimitePaiement As DateOnly
    Private _Annule As Boolean
    Private _AnneeMoisCL As String
    Private _NumTitre As Integer
    Private _DtTitre As DateOnly
    Private _StatutFact As Facturation.Objets.StatutFacture

    ''' <summary>
    ''' Indicates if the collection was loaded
    ''' </summary>
    Private _Loaded_CommandesOctagri As Boolean
    ''' <summary>
    ''' Liste des commandes liées à la facture Lordaren
    ''' </summary>
    Private _CommandesOctagri As Octagri.Objets.CommandeOctagriCollection

#End Region 'Champs

#Region " Constructeurs "

    ' ReSharper disable EmptyConstructor
    Protected Sub New(dRow As DataRow, rowPosition As Integer)
      ' Load passes row position 1 and asks the base for the read-only authorization rule, because
      ' this entity is never written back.
      MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Lecture, dRow, rowPosition)
    End Sub
    'End New
    ' ReSharper restore EmptyConstructor

#End Region 'Constructeurs

#Region " Constructeurs de sérialisation et Méthodes de sérialisation "

    Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
      ' Keeps standard .NET serialization working by delegating it to the base entity.
      MyBase.New(info, context)
    End Sub
    'End New

    <System.Security.SecurityCritical>
    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub
    'End GetObjectData

    Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
      If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))

      ' The base data goes first, and each field then follows in a fixed order.
      ' InternalDeserializeOwnedData reads the fields back in exactly this order with matching
      ' reader methods, so any field added, removed or moved must change in both methods.
      MyBase.InternalSerializeOwnedData(writer, context)
      writer.WriteOptimized(_DtCreation)
      writer.WriteOptimized(_DtValeur)
      writer.WriteOptimized(_CdCommande)
      writer.WriteOptimized(_CdComplementCotisation)
      writer.WriteObject(_NumeroTiers)
      writer.WriteOptimized(_TypeFacture)
      writer.WriteOptimized(_NumOrdre)
      writer.WriteObject(_Annee)
      writer.WriteOptimized(_CdPrestation)
      writer.WriteOptimized(_Statut)
      writer.WriteOptimized(_TotalTtc)
      writer.WriteOptimized(_TotalPaye)
      writer.WriteOptimized(_ResteAPayer)
      writer.WriteOptimized(_CdDemandeFact)
      writer.WriteOptimized(_DtMiseEnFact)
      writer.WriteOptimized(_DtLimitePaiement)
      writer.Write(_Annule)
      writer.WriteOptimized(_AnneeMoisCL)
      writer.WriteOptimized(_NumTitre)
      writer.WriteOptimized(_DtTitre)
      writer.WriteObject(_StatutFact)
      ' The loaded flag is written with the collection, so a deserialized copy does not query the
      ' orders again.
      writer.Write(_Loaded_CommandesOctagri)
      writer.WriteObject(_CommandesOctagri)
    End Sub
    'End InternalSerializeOwnedData

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
      If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))

      ' The read calls must mirror InternalSerializeOwnedData one for one. For example, the
      ' Boolean written with Write for _Annule is read back with ReadBoolean, and every
      ' WriteOptimized Int32 is read with ReadOptimizedInt32.
      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        _DtCreation = .ReadOptimizedDateOnly()
        _DtValeur = .ReadOptimizedDateOnly()
        _CdCommande = .ReadOptimizedInt32()
        _CdComplementCotisation = .ReadOptimizedInt32()
        _NumeroTiers = DirectCast(.ReadObject(), Lordaren.InterServices.Objets.IdentifiantTiers)
        _TypeFacture = .ReadOptimizedString()
        _NumOrdre = .ReadOptimizedInt16()
        _Annee = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
        _CdPrestation = .ReadOptimizedInt32()
        _Statut = .ReadOptimizedString()
        _TotalTtc = .ReadOptimizedDecimal()
        _TotalPaye = .ReadOptimizedDecimal()
        _ResteAPayer = .ReadOptimizedDecimal()
        _CdDemandeFact = .ReadOptimizedInt32()
        _DtMiseEnFact = .ReadOptimizedDateOnly()
        _DtLimitePaiement = .ReadOptimizedDateOnly()
        _Annule = .ReadBoolean()
        _AnneeMoisCL = .ReadOptimizedString()
        _NumTitre = .ReadOptimizedInt32()
        _DtTitre = .ReadOptimizedDateOnly()
        _StatutFact = DirectCast(.ReadObject(), Facturation.Objets.StatutFacture)
        _Loaded_CommandesOctagri = .ReadBoolean()
        _CommandesOctagri = DirectCast(.ReadObject(), Lordaren.Octagri.Objets.CommandeOctagriCollection)
      End With
    End Sub
    'End InternalDeserializeOwnedData

#End Region 'Constructeurs de sérialisation et Méthodes de sérialisation

#Region " ICloneable / ICopyable / IComparable  "

    Public Overloads Function Copy() As VisuFacture Implements GallaTor.Objets.Core.ICopyable(Of VisuFacture).Copy
      ' CopyCore returns an object of the base type, so the cast gives callers a typed copy.
      Return CType(Me.CopyCore(), VisuFacture)
    End Function
    'End Copy

#End Region 'ICloneable

#Region " DataEntity & Load "

    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
      Get
        ' Reloading runs the same stored procedure as Load(Integer), keyed by the primary key that
        ' is already set.
        Return ReadData(IdFacture)
      End Get
    End Property

    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
      ' The primary key is set first, because IdFacture, and through it the lazy order loading,
      ' reads DatabasePrimaryKeyValue.
      If dRow Is Nothing Then Throw New ArgumentNullException(NameOf(dRow))

      ' Base
      MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdFacture")))
      _DtCreation = DateOnlyHelper.FromDB(dRow, "DtCreation")
      _DtValeur = DateOnlyHelper.FromDB(dRow, "DtValeur")
      ' A null code becomes 0, and HasCommande, HasCotisation, HasDemandeFacturation and HasTitre
      ' all test for a value above 0. Because of this, 0 always means "none".
      _CdCommande = If(dRow.IsNull("CdCommande"), 0, CInt(dRow("CdCommande")))
      _CdComplementCotisation = If(dRow.IsNull("CdComplCotisation"), 0, CInt(dRow("CdComplCotisation")))
      Dim tiersType As Lordaren.Core.Entities.TypeTiersEnum = CType(CInt(dRow("TypeTiers")), Lordaren.Core.Entities.TypeTiersEnum)
      ' An Exploitation tiers with a non-null NumDetenteur gets the three-part identifier with the
      ' holder number trimmed. Every other row gets the two-part identifier. VB's And evaluates
      ' both operands, but IsNull is harmless to evaluate.
      _NumeroTiers = If(tiersType = Lordaren.Core.Entities.TypeTiersEnum.Exploitation And Not dRow.IsNull("NumDetenteur"), New Lordaren.InterServices.Objets.IdentifiantTiers(dRow("NumeroTiers").ToString(), tiersType, dRow("NumDetenteur").ToString.Trim), New Lordaren.InterServices.Objets.IdentifiantTiers(dRow("NumeroTiers").ToString(), tiersType))
      ' CodeOrganisme is set on the base before the status is computed below, because
      ' EstHorsLimite reads Organisme.
      MyBase.CodeOrganisme = dRow("CdOrganisme").ToString
      _TypeFacture = dRow("TypeFacture").ToString
      _NumOrdre = CShort(dRow("NumOrdre"))
      _Annee = New GallaTor.Objets.References.Annee(dRow("Annee").ToString)
      _CdPrestation = CInt(dRow("CdPrestation"))
      _Statut = dRow("Statut").ToString
      _TotalTtc = CDec(dRow("TotalTTC"))
      _TotalPaye = CDec(dRow("TotalPaye"))
      _ResteAPayer = CDec(dRow("ResteAPayer"))
      _CdDemandeFact = If(dRow.IsNull("CdDemandeFact"), 0, CInt(dRow("CdDemandeFact")))
      _DtMiseEnFact = DateOnlyHelper.FromDB(dRow, "DtMiseEnFact")
      _DtLimitePaiement = DateOnlyHelper.FromDB(dRow, "DtLimitePaiement")
      _Annule = CBool(dRow("Annule"))
      ' A null month becomes String.Empty, which LibelleAnneeMoisCL treats as "no label".
      _AnneeMoisCL = If(Not dRow.IsNull("MoisCL"), dRow("MoisCL").ToString.Trim, String.Empty)
      _NumTitre = If(dRow.IsNull("NumTitre"), 0, CInt(dRow("NumTitre")))
      _DtTitre = DateOnlyHelper.FromDB(dRow, "DtTitre")

      ' calcul des statistiques
      _StatutFact = New StatutFacture(_Statut, EstHorsLimite)

      ' The status was computed just above from EstHorsLimite. That read HasCommandesOctagri,
      ' which already queried the orders once during the fill. Clearing the flag here makes the
      ' next read of CommandesOctagri or HasCommandesOctagri query the database again.
      _Loaded_CommandesOctagri = False

    End Sub
    'End FillEntityFromDataRow

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' The business identity is the invoice id written as an invariant number string.
        Return IdFacture.ToNumberInvariantString
      End Get
    End Property
    'End IdentiteEntiteMetier

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "VisuFacture"
      End Get
    End Property
    'End TypeEntiteMetier

#End Region 'DataEntity

#Region " Propriétés "

    Public ReadOnly Property IdFacture As Integer
      Get
        ' The primary key is stored as an object on the base, so it is converted back to Integer
        ' here.
        Return CInt(DatabasePrimaryKeyValue)
      End Get
    End Property
    'End Get IdFacture

    Public ReadOnly Property DateCreation As DateOnly
      Get
        Return _DtCreation
      End Get
    End Property
    'End Get DateCreation

    Public ReadOnly Property DateValeur As DateOnly
      Get
        Return _DtValeur
      End Get
    End Property
    'End Get DateValeur

    Public ReadOnly Property CodeCommande As Integer
      Get
        Return _CdCommande
      End Get
    End Property
    'End Get CodeCommande

    Public ReadOnly Property CodeComplementCotisation As Integer
      Get
        Return _CdComplementCotisation
      End Get
    End Property
    'End CodeComplementCotisation

    Public ReadOnly Property NumeroTiers As Lordaren.InterServices.Objets.IdentifiantTiers
      Get
        Return _NumeroTiers
      End Get
    End Property
    'End Get NumeroTiers

    Public ReadOnly Property NumeroTiersComplet As String
      Get
        ' Relies on IdentifiantTiers.ToString for the full tiers number, so _NumeroTiers must be
        ' set.
        Return _NumeroTiers.ToString()
      End Get
    End Property
    'End Get NumeroTiersComplet

    Public Shadows ReadOnly Property Organisme() As Lordaren.InterServices.Objets.Organisme
      Get
        ' Shadows the base member to expose the same value publicly.
        Return MyBase.Organisme
      End Get
    End Property
    'End Get Organisme

    Public Shadows ReadOnly Property CodeOrganisme As String
      Get
        Return MyBase.CodeOrganisme
      End Get
    End Property
    'End Get CodeOrganisme

    Public ReadOnly Property TypeFacture As String
      Get
        Return _TypeFacture
      End Get
    End Property
    'End TypeFacture

    Public ReadOnly Property LibelleTypeFacture As String
      Get
        ' An empty type returns an empty label without touching the type dictionary. Otherwise the
        ' label is looked up by the raw type code.
        Return If(String.IsNullOrEmpty(_TypeFacture), String.Empty, Lordaren.Facturation.Objets.DictionarySpecialized.TypeFactureDictionary.NewInstance.Item(_TypeFacture).LibRef)
      End Get
    End Property
    'End LibelleTypeFacture

    Public ReadOnly Property NumeroOrdre As Int16
      Get
        Return _NumOrdre
      End Get
    End Property
    'End NumeroOrdre

    Public ReadOnly Property LibelleNumeroOrdre As String
      Get
        ' An order number of 0 shows as "N/A". Any other number is formatted with
        ' ToNumberFixedString(4).
        Return If(_NumOrdre = 0, "N/A", _NumOrdre.ToNumberFixedString(4))
      End Get
    End Property
    'End LibelleNumeroOrdre

    Public ReadOnly Property LibelleNumeroOrdreComplet As String
      Get
        ' Builds the order number, a dash, the organisme's accounting code and the two-digit year.
        ' If the order number is 0, or the organisme or the year is missing, it returns "N/A"
        ' instead.
        Return If(_NumOrdre = 0 Or Organisme Is Nothing Or _Annee Is Nothing, "N/A", _NumOrdre.ToNumberFixedString(4) & "-" & Organisme.CodeComptabilite & _Annee.Notation2Chiffres)
      End Get
    End Property
    'End LibelleNumeroOrdreComplet

    Public ReadOnly Property CodeAnnee As String
      Get
        ' Unlike LibelleAnnee, this getter does not check _Annee for Nothing.
        Return _Annee.Notation2Chiffres
      End Get
    End Property
    'End Get CodeAnnee

    Public ReadOnly Property Annee() As GallaTor.Objets.References.Annee
      Get
        Return _Annee
      End Get
    End Property
    'End Get Annee

    Public ReadOnly Property LibelleAnnee() As String
      Get
        Return If(_Annee Is Nothing, String.Empty, _Annee.Notation4Chiffres)
      End Get
    End Property
    'End LibelleAnnee

    Public ReadOnly Property CodePrestation As Integer
      Get
        Return _CdPrestation
      End Get
    End Property
    'End CodePrestation

    Public ReadOnly Property TypePrestation As String
      Get
        Dim presta = Prestation
        ' Prestation loads the prestation on every read, so the value is held in a local and
        ' looked up only once.
        Return If(presta Is Nothing, String.Empty, presta.CodePrestation)
      End Get
    End Property
    'End TypePrestation

    Public ReadOnly Property LibelleTypePrestation As String
      Get
        Dim p = Prestation
        If p Is Nothing Then Return String.Empty

        ' For the organisme "ATMRU" only, the prestation label gets the prefix "ATM - ".
        If Me.CodeOrganisme <> "ATMRU" Then
          Return p.LibellePrestation
        Else
          Return "ATM - {0}".ToFormatInvariant(p.LibellePrestation)
        End If
      End Get
    End Property
    'End LibelleTypePrestation

    Public ReadOnly Property CodeCategoriePrestation As String
      Get
        Dim presta = Prestation
        Return If(presta Is Nothing, String.Empty, presta.CodeCategorie)
      End Get
    End Property
    'End CodeCategoriePrestation

    Public ReadOnly Property Statut As String
      Get
        Return _Statut
      End Get
    End Property
    'End Statut

    Public ReadOnly Property Etat() As EtatFacture
      Get
        ' Etat, the two status labels and EstImpaye all read _StatutFact. When it is Nothing they
        ' fall back to NonDefini, an empty string or False.
        Return If(_StatutFact Is Nothing, EtatFacture.NonDefini, _StatutFact.Etat)
      End Get
    End Property
    'End Etat

    Public ReadOnly Property LibelleStatutCourt() As String
      Get
        Return If(_StatutFact Is Nothing, String.Empty, _StatutFact.LibelleStatutCourt)
      End Get
    End Property
    'End LibelleStatutCourt

    Public ReadOnly Property LibelleStatutLong() As String
      Get
        Return If(_StatutFact Is Nothing, String.Empty, _StatutFact.LibelleStatutLong)
      End Get
    End Property
    'End LibelleStatutLong

    Public ReadOnly Property EstImpaye As Boolean
      Get
        Return If(_StatutFact Is Nothing, False, _StatutFact.EstImpaye)
      End Get
    End Property
    'End Get EstImpaye

    Public ReadOnly Property TotalTtc As Decimal
      Get
        Return _TotalTtc
      End Get
    End Property
    'End Get TotalTtc

    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.Currency)>
    Public ReadOnly Property LibelleTotalTtc As String
      Get
        ' The three amount labels are currency strings with 2 decimals. The SortType.Currency
        ' attribute marks them to be sorted as amounts, not as text.
        Return _TotalTtc.ToCurrencyString(2)
      End Get
    End Property
    'End Get LibelleTotalTtc

    Public ReadOnly Property TotalPaye As Decimal
      Get
        Return _TotalPaye
      End Get
    End Property
    'End Get TotalPaye

    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.Currency)>
    Public ReadOnly Property LibelleTotalPaye As String
      Get
        Return _TotalPaye.ToCurrencyString(2)
      End Get
    End Property
    'End Get LibelleTotalPaye

    Public ReadOnly Property ResteAPayer As Decimal
      Get
        Return _ResteAPayer
      End Get
    End Property
    'End Get ResteAPayer

    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.Currency)>
    Public ReadOnly Property LibelleResteAPayer As String
      Get
        Return _ResteAPayer.ToCurrencyString(2)
      End Get
    End Property
    'End Get LibelleResteAPayer

    Public ReadOnly Property CodeDemandeFacturation As Integer
      Get
        Return _CdDemandeFact
      End Get
    End Property
    'End Get CodeDemandeFacturation

    Public ReadOnly Property DateMiseFacturation As DateOnly
      Get
        Return _DtMiseEnFact
      End Get
    End Property
    'End DateMiseFacturation

    Public ReadOnly Property HasDemandeFacturation As Boolean
      Get
        ' Any positive billing request code counts as a billing request.
        Return _CdDemandeFact > 0
      End Get
    End Property
    'End HasDemandeFacturation

    Public ReadOnly Property DateLimitePaiement As DateOnly
      Get
        Return _DtLimitePaiement
      End Get
    End Property
    'End Get DateLimitePaiement

    Public ReadOnly Property EstHorsLimite As Boolean
      Get
        ' Facture.EvaluerHorsLimite decides whether the payment limit is exceeded. Reading
        ' HasCommandesOctagri as an argument triggers the lazy order load, so this property can
        ' query the database.
        Return Lordaren.Facturation.Objets.Facture.EvaluerHorsLimite(Me.Organisme, _TypeFacture, DateLimitePaiement, HasCommandesOctagri, HasTitre, DateTitre)
      End Get
    End Property
    'End Get EstHorsLimite

    Public ReadOnly Property Annule As Boolean
      Get
        Return _Annule
      End Get
    End Property
    'End Get Annule

    Public ReadOnly Property AnneeMoisCL As String
      Get
        Return _AnneeMoisCL
      End Get
    End Property
    'End Get AnneeMoisCL

    Public ReadOnly Property LibelleAnneeMoisCL As String
      Get
        If String.IsNullOrEmpty(_AnneeMoisCL) Then Return String.Empty

        ' _AnneeMoisCL must hold at least six characters: four for the year, then two for the
        ' month code. For example, "202403" gives the year "2024" and the month code "03".
        Dim annee As New GallaTor.Objets.References.Annee(_AnneeMoisCL.Substring(0, 4))
        Dim codMois As String = _AnneeMoisCL.Substring(4, 2)

        ' The month dictionary covering every billing period is used, so every month code can be
        ' found whatever the invoice's period type.
        Dim moisRef = Facturation.Objets.DictionarySpecialized.MoisCLDictionary.NewInstance(Facturation.Objets.TypePeriodeFacturation.ToutesPeriodes)

        If moisRef.ContainsKey(codMois) Then
          ' The result is the month label, a space and the four-digit year. A month code missing
          ' from the dictionary gives an empty string.
          Return "{0} {1}".ToFormatInvariant(moisRef.Item(codMois).LibRef, annee.Notation4Chiffres)
        End If

        Return String.Empty
      End Get
    End Property
    'End Get LibelleAnneeMoisCL

    Public ReadOnly Property DateTitre As DateOnly
      Get
        Return _DtTitre
      End Get
    End Property
    'End Get DateTitre

    <GallaTor.Objets.Core.SortTypeAttribute(GallaTor.Objets.Core.SortType.ShortDate)>
    Public ReadOnly Property LibelleDateTitre As String
      Get
        ' The default DateOnly value means no title date, and it shows as an empty string.
        Return If(_DtTitre = Nothing, String.Empty, _DtTitre.ToShortDateString)
      End Get
    End Property
    'End Get LibelleDateTitre

    Public ReadOnly Property HasTitre As Boolean
      Get
        Return _NumTitre > 0
      End Get
    End Property
    'End Get HasTitre

    Public ReadOnly Property NumeroTitre As Integer
      Get
        Return _NumTitre
      End Get
    End Property
    'End Get NumeroTitre

    Public ReadOnly Property LibelleNumeroTitre As String
      Get
        ' The title number shows only when it is positive, formatted with ToNumberFixedString(7).
        Return If(HasTitre, NumeroTitre.ToNumberFixedString(7), String.Empty)
      End Get
    End Property
    'End Get LibelleNumeroTitre

    Public ReadOnly Property Tiers As Lordaren.InterServices.Objets.Tiers
      Get
        ' A missing or invalid identifier gives Nothing without asking the tiers loader.
        If _NumeroTiers Is Nothing Then Return Nothing

        If Not _NumeroTiers.IsValid Then Return Nothing

        ' The loader comes from the dependency injection container. GetRequiredService throws if
        ' no ITiersLoader is registered.
        Dim tiersLoader = Services.GetRequiredService(Of Lordaren.InterServices.Objets.ITiersLoader)

        If _NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.Exploitation Then

          ' Coordonnée au moment de la facture
          Dim ti = tiersLoader.LoadTiers(_NumeroTiers, _DtValeur)

          ' The dated load gives the tiers's details as they were on the value date. It is kept
          ' only when it exists and has the invoice's holder number. Otherwise the undated
          ' three-part identifier is tried.
          If ti Is Nothing OrElse ti.NumeroTiers.NumeroDetenteur <> _NumeroTiers.NumeroDetenteur Then
            ti = tiersLoader.LoadTiers(New Lordaren.InterServices.Objets.IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers, _NumeroTiers.NumeroDetenteur))
          End If

          ' If neither three-part load finds a tiers, the load falls back to the two-part
          ' identifier without the holder number.
          Return If(ti, tiersLoader.LoadTiers(New Lordaren.InterServices.Objets.IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers)))
        Else
          ' Tiers other than Exploitation are always loaded undated by number and type.
          Return tiersLoader.LoadTiers(New Lordaren.InterServices.Objets.IdentifiantTiers(_NumeroTiers.Numero, _NumeroTiers.TypeTiers))
        End If

      End Get
    End Property
    'End Tiers

    Public ReadOnly Property Facture As Facturation.Objets.Facture
      Get
        ' Nothing is cached here, so each read loads the full invoice again by its id.
        Return Facturation.Objets.Facture.Load(IdFacture)
      End Get
    End Property
    'End Facture

    Public ReadOnly Property Commande As Facturation.Objets.Commande
      Get
        ' Returns Nothing without a query when there is no order code. Otherwise each read calls
        ' Commande.Load again.
        Return If(Not HasCommande, Nothing, Facturation.Objets.Commande.Load(_CdCommande))
      End Get
    End Property
    'End Commande

    Public ReadOnly Property HasCommande As Boolean
      Get
        Return _CdCommande > 0
      End Get
    End Property
    'End HasCommande

    Public ReadOnly Property ComplementCotisation As Facturation.Objets.Cotisation
      Get
        ' Works like Commande, keyed by the contribution supplement code.
        Return If(Not HasCotisation, Nothing, Facturation.Objets.Cotisation.Load(_CdComplementCotisation))
      End Get
    End Property
    'End ComplementCotisation

    Public ReadOnly Property HasCotisation As Boolean
      Get
        Return _CdComplementCotisation > 0
      End Get
    End Property
    'End HasCotisation

    Public ReadOnly Property Prestation As Facturation.Objets.Prestation
      Get
        ' Codes of 0 or below give Nothing. Any other code is fetched through GetPrestation on
        ' each read.
        Return If(_CdPrestation <= 0, Nothing, Facturation.Objets.Prestation.GetPrestation(_CdPrestation))
      End Get
    End Property
    'End Prestation

    Public ReadOnly Property IsIpg As Boolean
      Get
        ' Reads Prestation twice: once for the null test and once for IsIpg.
        Return If(Prestation Is Nothing, False, Prestation.IsIpg)
      End Get
    End Property
    'End Get IsIpg

    Public ReadOnly Property CommandesOctagri As Octagri.Objets.CommandeOctagriCollection
      Get
        LoadRelatedCommandesOctagri()
        Return _CommandesOctagri
      End Get
    End Property
    'End Get CommandesOctagri

    Public ReadOnly Property HasCommandesOctagri As Boolean
      Get
        LoadRelatedCommandesOctagri()
        ' An empty collection and a Nothing collection both count as "no Octagri orders".
        Return Not _CommandesOctagri Is Nothing AndAlso _CommandesOctagri.Count > 0
      End Get
    End Property
    'End Get HasCommandesOctagri

    Public ReadOnly Property ModeleBon() As IBonPublipostage
      Get
        ' An order takes precedence over a contribution supplement. Each check re-reads the
        ' property, so the chosen object is loaded twice.
        If Me.Commande IsNot Nothing Then
          Return Me.Commande.ModeleBonCommande
        ElseIf Me.ComplementCotisation IsNot Nothing Then
          Return Me.ComplementCotisation.ModeleBonCotisation
        Else
          Return Nothing
        End If
      End Get
    End Property
    'End ModeleBon

#End Region 'Propriétés

#Region " Méthodes "

    Private Sub LoadRelatedCommandesOctagri()
      ' The flag makes the load run at most once until FillEntityFromDataRow clears it.
      If _Loaded_CommandesOctagri Then Return

      ' An unsaved invoice (id 0) is marked as loaded with no collection, so no query is sent for
      ' it.
      If IdFacture = 0 Then
        _Loaded_CommandesOctagri = True
        _CommandesOctagri = Nothing
        Return
      End If

      ' The change notifications surround the assignment, so bound views refresh both
      ' CommandesOctagri and HasCommandesOctagri.
      OnPropertyChanging("CommandesOctagri", "HasCommandesOctagri")

      _CommandesOctagri = Lordaren.Octagri.Objets.CommandeOctagriCollection.LoadFacture(IdFacture)

      ' The flag is set only after the load returns, so an exception leaves it unset and the next
      ' read tries again.
      _Loaded_CommandesOctagri = True

      OnPropertyChanged("CommandesOctagri", "HasCommandesOctagri")
    End Sub
    'End LoadRelatedCommandesOctagri

#End Region 'Méthodes

#Region " Déclaration Lecture/Ecriture MSSQL "

    Protected Shared Function ReadData(ByVal idFacture As Integer) As DataRow

      Dim worker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
      ' Reads one view row through the stored procedure, keyed by @IdFacture.
      Return worker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_V_FAC_VISU_FACTURE", {New Microsoft.Data.SqlClient.SqlParameter("@IdFacture", idFacture)})

    End Function
    'End ReadData

    Public Shared Function Load(idFacture As Integer) As VisuFacture

      ' An id of 0 or below returns Nothing without a database call.
      If idFacture <= 0 Then Return Nothing

      Dim dRow = ReadData(idFacture)
      ' A missing row gives Nothing instead of an empty entity.
      Return If(dRow Is Nothing, Nothing, New VisuFacture(dRow, 1))

    End Function
    'End Load

    Public Shared Function Load(ByVal numFact As Int16, cdAnnee As String, orga As Lordaren.InterServices.Objets.Organisme) As VisuFacture

      If cdAnnee Is Nothing Then Throw New ArgumentNullException(NameOf(cdAnnee))
      If orga Is Nothing Then Throw New ArgumentNullException(NameOf(orga))
      ' A negative order number returns Nothing, but 0 is still queried. A null year or organisme
      ' throws before this check.
      If numFact < 0 Then Return Nothing

      Dim worker = Lordaren.Data.NewInterServicesDataWorker.NewInstance()
      ' The organisme goes to the procedure as its IdOrganisme, passed in the @CdOrganisme
      ' parameter.
      Dim dRow = worker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_V_FAC_VISU_FACTURE_NumAnneeOrganisme", {New Microsoft.Data.SqlClient.SqlParameter("@NumOrdre", numFact), New Microsoft.Data.SqlClient.SqlParameter("@Annee", cdAnnee), New Microsoft.Data.SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme)})
      Return If(dRow Is Nothing, Nothing, New VisuFacture(dRow, 1))
    End Function
    'End Load

#End Region 'Déclaration Lecture/Ecriture MSSQL

  End Class
  'End VisuFacture

End Namespace
