' Facture is a serializable entity holding one billing record: an embedded postal address, a payer
' identifier, creation and cancellation data, edition history entries and a set of related
' objects. The default constructor stamps the creation date and user and creates an empty address
' and stats object. The DataRow and deserialization constructors leave that work to the base
' class. InternalSerializeOwnedData and InternalDeserializeOwnedData write and read the owned
' fields in one fixed order, and deserialization re-attaches change handlers to three of the
' collections. The address properties forward to the single Adresse instance and raise change
' notifications, including for the formatted properties that depend on the edited part.
Imports System.Runtime.Serialization

Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.UI.Core
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports GallaTor.FastSerializer
Imports GallaTor.Windows.Printing

Imports Lordaren.Core
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Octagri.Objets

Imports Lordaren.Facturation.Editions


Namespace Objets

    <Serializable()>
    Partial Public Class Facture
        Inherits BaseLordarenUpdatableDataEntity
        Implements ITiersInformation
        Implements ICopyable(Of Facture)
        Implements IUpdatableAdresse
        Implements IFactureEntity
        Implements IElementBordereauAtm

#Region " Constructeurs "

        ''' <summary>
        ''' Constructeur part default
        ''' </summary>
        Public Sub New()
            ' The same RegleAutorisationEntite.Tresorerie value is passed for all four
            ' authorization rules of the base entity, so this type uses one rule for each slot.
            MyBase.New(RegleAutorisationEntite.Tresorerie, RegleAutorisationEntite.Tresorerie, RegleAutorisationEntite.Tresorerie, RegleAutorisationEntite.Tresorerie)

            ' A new instance is stamped with the current date as a DateOnly value, not a DateTime.
            _DtCreation = DateOnlyHelper.Now
            ' ToTruncated(10) runs before ToUpperInvariant, so the stored creator is the truncated
            ' short name in upper case, independent of the current culture.
            _UserCreation = CurrentUser.NomCourt.ToTruncated(10).ToUpperInvariant()
            ' The address properties below dereference _MyAdresse with no null check, so a freshly
            ' created instance needs an empty Adresse here.
            _MyAdresse = New Adresse()
            ' Only this constructor creates the stats object. The other two constructors get
            ' _stats from the base class or from the serialized stream.
            _stats = New StatsFacture()
        End Sub

        ''' <summary>
        ''' Instanciation à partir d'une DataRow
        ''' </summary>
        Protected Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ' Same four authorization rules as the default constructor. The row and its position
            ' go to the base class, and this constructor does not itself set creation date, user,
            ' address or stats.
            MyBase.New(RegleAutorisationEntite.Tresorerie, RegleAutorisationEntite.Tresorerie, RegleAutorisationEntite.Tresorerie, RegleAutorisationEntite.Tresorerie, dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Standard ISerializable deserialization constructor. All restoration is delegated to the
        ''' base, which pairs with the delegating GetObjectData below.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " Interface ISerializable "

        ''' <summary>
        ''' SecurityCritical matches the attribute that ISerializable.GetObjectData carries in the
        ''' .NET Framework, so the override keeps the same security level.
        ''' </summary>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Only base data goes through the SerializationInfo path. The fields owned by this
            ' class are carried by InternalSerializeOwnedData instead.
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Interface StrongFastSerializer "

        ''' <summary>
        ''' The write order here is a contract with InternalDeserializeOwnedData: each value must be
        ''' read back with the matching typed read at the same position. Adding, removing or
        ''' reordering a field on one side only would shift every later read.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ' A null writer fails at once with the parameter name, before the base class writes
            ' anything.
            If writer Is Nothing Then Throw New ArgumentNullException("writer")

            ' Base-class data is written first, and the reader also calls the base first, so both
            ' streams begin with the same block.
            MyBase.InternalSerializeOwnedData(writer, context)

            ' Reference-typed members go through WriteObject, which the reader undoes with
            ' ReadObject plus DirectCast. Strings, dates and numbers use WriteOptimized, paired
            ' with a specific ReadOptimized method.
            writer.WriteObject(_MyAdresse)
            writer.WriteObject(_NumeroTiers)
            writer.WriteObject(_Annee)
            ' _NumOrdre is Int16, so the reader must use ReadOptimizedInt16, not the Int32 variant
            ' used for the Cd fields.
            writer.WriteOptimized(_NumOrdre)
            writer.WriteOptimized(_DtCreation)
            writer.WriteOptimized(_UserCreation)
            writer.WriteOptimized(_OrigineCreation)
            writer.WriteOptimized(_DtMiseEnFact)
            writer.WriteOptimized(_CdDemFacturation)
            writer.WriteOptimized(_DtLimitePaiement)
            ' The Boolean uses plain Write, matched by ReadBoolean in the reader.
            writer.Write(_Annule)
            ' _DtAnnulation is a DateTime, unlike the DateOnly creation and due dates around it,
            ' so it is read back with ReadOptimizedDateTime.
            writer.WriteOptimized(_DtAnnulation)
            writer.WriteOptimized(_MotifAnnulation)
            writer.WriteOptimized(_UserAnnulation)
            writer.WriteOptimized(_SectCL)
            writer.WriteOptimized(_CdPrestation)
            ' The six edition history entries are written in a fixed order (appel cotisation,
            ' reçu, avis prélèvement, lettre anomalie, copie titre, lettre abandon CVO), and the
            ' reader assigns them back in that same order.
            writer.WriteObject(_EditionAppelCotisation)
            writer.WriteObject(_EditionRecu)
            writer.WriteObject(_EditionAvisPrelevement)
            writer.WriteObject(_EditionLettreAnomalie)
            writer.WriteObject(_EditionCopieTitre)
            writer.WriteObject(_EditionLettreAbandonCvo)
            writer.WriteOptimized(_LibOrganismeNomCourt)
            writer.WriteOptimized(_LibOrganismeNomLong)
            writer.WriteOptimized(_LibOrigineCreation)
            writer.WriteOptimized(_TypeFacture)
            writer.WriteOptimized(_LibTypeFacture)
            writer.WriteOptimized(_CdCommande)
            writer.WriteOptimized(_CdLotPaiements)
            writer.WriteOptimized(_OrdreLotPaiements)
            writer.WriteOptimized(_AnneeMoisCL)
            writer.WriteObject(_AdhesionPrelAuto)
            writer.WriteOptimized(_Observations)
            writer.WriteOptimized(_CdComplementCotisation)
            writer.WriteOptimized(_DtValeur)
            ' _DtRealisationPrestation is also a DateTime, written between the DateOnly _DtValeur
            ' and the Int32 _CdBordereauATM.
            writer.WriteOptimized(_DtRealisationPrestation)
            writer.WriteOptimized(_CdBordereauATM)
            writer.WriteOptimized(_CdMuseTitre)
            ' The discount rate is a Decimal and must be read with ReadOptimizedDecimal.
            writer.WriteOptimized(_TauxRemise)
            writer.WriteOptimized(_OctagriUserCreation)

            ' After the stats object, related data follows as pairs: a Boolean _Loaded_ flag, then
            ' the object it goes with. Both values are written whether or not the object is
            ' Nothing.
            writer.WriteObject(_stats)
            writer.Write(_Loaded_Articles)
            writer.WriteObject(_Articles)
            writer.Write(_Loaded_GroupesTva)
            writer.WriteObject(_GroupesTva)
            writer.Write(_Loaded_Diminutions)
            writer.WriteObject(_Diminutions)
            writer.Write(_Loaded_BilanCvo)
            writer.WriteObject(_BilanCvo)
            writer.Write(_Loaded_Paiements)
            writer.WriteObject(_Paiements)
            writer.Write(_Loaded_Tiers)
            writer.WriteObject(_Tiers)
            ' _TiersNotActif is a standalone Boolean between the Tiers pair and the LotPaiements
            ' pair, and the reader expects it at exactly this position.
            writer.Write(_TiersNotActif)
            writer.Write(_Loaded_LotPaiements)
            writer.WriteObject(_LotPaiements)
            writer.Write(_Loaded_Commande)
            writer.WriteObject(_Commande)
            writer.Write(_Loaded_ComplementCotisation)
            writer.WriteObject(_ComplementCotisation)
            writer.Write(_Loaded_DemandeFacturation)
            writer.WriteObject(_DemandeFacturation)
            writer.Write(_Loaded_Bordereau)
            writer.WriteObject(_Bordereau)
            writer.Write(_Loaded_MuseTitre)
            writer.WriteObject(_MuseTitre)
            ' One _Loaded_Editions flag is followed by two collections, the view collection and
            ' then the history collection.
            writer.Write(_Loaded_Editions)
            writer.WriteObject(_EditViews)
            writer.WriteObject(_EditHistos)
            ' The _Loaded_MuseDiminutionsRecette flag is followed by four values: the collection,
            ' its lettrage string, a single CVO Liquidation and that entry's lettrage string.
            writer.Write(_Loaded_MuseDiminutionsRecette)
            writer.WriteObject(_MuseDiminutionsRecette)
            writer.WriteOptimized(_LettrageMuseDiminutionsRecette)
            writer.WriteObject(_MuseDiminutionRecetteCVO)
            writer.WriteOptimized(_LettrageMuseDiminutionRecetteCVO)
            ' The Octagri orders pair is followed by their amount, which has no flag of its own.
            ' The amount is the last value in the stream.
            writer.Write(_Loaded_CommandesOctagri)
            writer.WriteObject(_CommandesOctagri)
            writer.WriteObject(_MontantCommandesOctagri)
        End Sub

        ''' <summary>
        ''' Mirrors InternalSerializeOwnedData value for value. Each ReadOptimized method has to
        ''' match the type the writer used at that position.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ' Same guard as the writer: a null reader fails before the base class reads anything.
            If reader Is Nothing Then Throw New ArgumentNullException("reader")

            MyBase.InternalDeserializeOwnedData(reader, context)

            ' The With block is not used for member access, because every call below names reader
            ' explicitly.
            With reader
                ' DirectCast lets a Nothing from ReadObject pass through, but throws
                ' InvalidCastException if the stream holds an object of another type at this
                ' position.
                _MyAdresse = DirectCast(reader.ReadObject(), Adresse)
                _NumeroTiers = DirectCast(reader.ReadObject(), InterServices.Objets.IdentifiantTiers)
                _Annee = DirectCast(reader.ReadObject(), Annee)
                _NumOrdre = reader.ReadOptimizedInt16()
                _DtCreation = reader.ReadOptimizedDateOnly()
                _UserCreation = reader.ReadOptimizedString()
                _OrigineCreation = reader.ReadOptimizedString()
                _DtMiseEnFact = reader.ReadOptimizedDateOnly()
                _CdDemFacturation = reader.ReadOptimizedInt32()
                _DtLimitePaiement = reader.ReadOptimizedDateOnly()
                ' Plain Boolean, written with Write, not WriteOptimized.
                _Annule = reader.ReadBoolean()
                ' Read as DateTime because _DtAnnulation was written as a DateTime.
                _DtAnnulation = reader.ReadOptimizedDateTime()
                _MotifAnnulation = reader.ReadOptimizedString()
                _UserAnnulation = reader.ReadOptimizedString()
                _SectCL = reader.ReadOptimizedString()
                _CdPrestation = reader.ReadOptimizedInt32()
                ' The six EditHistoFact entries come back in the order they were written, so each
                ' field gets its own entry.
                _EditionAppelCotisation = DirectCast(reader.ReadObject(), EditHistoFact)
                _EditionRecu = DirectCast(reader.ReadObject(), EditHistoFact)
                _EditionAvisPrelevement = DirectCast(reader.ReadObject(), EditHistoFact)
                _EditionLettreAnomalie = DirectCast(reader.ReadObject(), EditHistoFact)
                _EditionCopieTitre = DirectCast(reader.ReadObject(), EditHistoFact)
                _EditionLettreAbandonCvo = DirectCast(reader.ReadObject(), EditHistoFact)
                _LibOrganismeNomCourt = reader.ReadOptimizedString()
                _LibOrganismeNomLong = reader.ReadOptimizedString()
                _LibOrigineCreation = reader.ReadOptimizedString()
                _TypeFacture = reader.ReadOptimizedString()
                _LibTypeFacture = reader.ReadOptimizedString()
                _CdCommande = reader.ReadOptimizedInt32()
                _CdLotPaiements = reader.ReadOptimizedInt32()
                _OrdreLotPaiements = reader.ReadOptimizedInt16()
                _AnneeMoisCL = reader.ReadOptimizedString()
                _AdhesionPrelAuto = DirectCast(reader.ReadObject(), AdhesionPrelAuto)
                _Observations = reader.ReadOptimizedString()
                _CdComplementCotisation = reader.ReadOptimizedInt32()
                _DtValeur = reader.ReadOptimizedDateOnly()
                _DtRealisationPrestation = reader.ReadOptimizedDateTime()
                _CdBordereauATM = reader.ReadOptimizedInt32()
                _CdMuseTitre = reader.ReadOptimizedInt32()
                _TauxRemise = reader.ReadOptimizedDecimal()
                _OctagriUserCreation = reader.ReadOptimizedString()

                ' ReadObject called without parentheses is the same method call as ReadObject()
                ' above.
                _stats = DirectCast(reader.ReadObject, StatsFacture)
                _Loaded_Articles = reader.ReadBoolean()
                _Articles = DirectCast(reader.ReadObject, ArticleCollection)
                ' Event subscriptions are not part of the stream. The ListChanged handler has to
                ' be attached again here for a deserialized collection to be observed, and a
                ' Nothing collection is simply left without one.
                If Not _Articles Is Nothing Then
                    AddHandler _Articles.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                End If
                _Loaded_GroupesTva = reader.ReadBoolean()
                _GroupesTva = DirectCast(reader.ReadObject, GroupeTvaDictionary)
                _Loaded_Diminutions = reader.ReadBoolean()
                _Diminutions = DirectCast(reader.ReadObject, DiminutionCollection)
                ' Diminutions get the same handler as Articles, so changes to either list reach
                ' HandleSubCollectionsListChanged.
                If Not _Diminutions Is Nothing Then
                    AddHandler _Diminutions.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                End If
                _Loaded_BilanCvo = reader.ReadBoolean()
                _BilanCvo = DirectCast(reader.ReadObject, BilanCvoFacture)
                _Loaded_Paiements = reader.ReadBoolean()
                _Paiements = DirectCast(reader.ReadObject, PaiementCollection)
                ' Paiements is the third and last collection re-wired here. GroupesTva, the
                ' edition collections, the Liquidation collection and the Octagri orders get no
                ' handler in this method.
                If Not _Paiements Is Nothing Then
                    AddHandler _Paiements.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                End If
                _Loaded_Tiers = reader.ReadBoolean()
                _Tiers = DirectCast(reader.ReadObject, InterServices.Objets.Tiers)
                ' Read between the Tiers pair and the LotPaiements pair, matching the writer's
                ' position for this flag.
                _TiersNotActif = reader.ReadBoolean()
                _Loaded_LotPaiements = reader.ReadBoolean()
                _LotPaiements = DirectCast(reader.ReadObject, LotPaiements)
                _Loaded_Commande = reader.ReadBoolean()
                _Commande = DirectCast(reader.ReadObject, Commande)
                _Loaded_ComplementCotisation = reader.ReadBoolean()
                _ComplementCotisation = DirectCast(reader.ReadObject, Cotisation)
                _Loaded_DemandeFacturation = reader.ReadBoolean()
                _DemandeFacturation = DirectCast(reader.ReadObject, DemandeFacturation)
                _Loaded_Bordereau = reader.ReadBoolean()
                _Bordereau = DirectCast(reader.ReadObject, Bordereau)
                _Loaded_MuseTitre = reader.ReadBoolean()
                _MuseTitre = DirectCast(reader.ReadObject, TitreMuse)
                ' One flag is read, followed by both edition collections, in the same order as
                ' written.
                _Loaded_Editions = reader.ReadBoolean()
                _EditViews = DirectCast(reader.ReadObject, EditHistoViewFactCollection)
                _EditHistos = DirectCast(reader.ReadObject, EditHistoFactCollection)
                _Loaded_MuseDiminutionsRecette = reader.ReadBoolean()
                _MuseDiminutionsRecette = DirectCast(reader.ReadObject, LiquidationCollection)
                ' The lettrage strings sit between the Liquidation collection and the single CVO
                ' Liquidation, in the same order as written.
                _LettrageMuseDiminutionsRecette = reader.ReadOptimizedString()
                _MuseDiminutionRecetteCVO = DirectCast(reader.ReadObject, Liquidation)
                _LettrageMuseDiminutionRecetteCVO = reader.ReadOptimizedString()
                _Loaded_CommandesOctagri = reader.ReadBoolean()
                _CommandesOctagri = DirectCast(reader.ReadObject, CommandeOctagriCollection)
                ' The amount is the final value. A stream that ends early fails on this read or on
                ' an earlier one.
                _MontantCommandesOctagri = DirectCast(reader.ReadObject, Montant)
            End With
        End Sub

#End Region

#Region " Interface ITiersInformation "

        ''' <summary>
        ''' Dénomination ITiersInformation
        ''' </summary>
        Public ReadOnly Property DenominationTiers As String Implements ITiersInformation.DenominationTiers
            Get
                ' Uses the first recipient line of the embedded address as the tiers denomination.
                Return _MyAdresse.Destinataire1
            End Get
        End Property

        ''' <summary>
        ''' Dénomination courte ITiersInformation
        ''' </summary>
        Public ReadOnly Property DenominationCourteTiers As String Implements ITiersInformation.DenominationCourteTiers
            Get
                ' Returns the same Destinataire1 line as DenominationTiers, so the short and full
                ' denominations are always equal for this type.
                Return _MyAdresse.Destinataire1
            End Get
        End Property

        ''' <summary>
        ''' Commune ITiersInformation
        ''' </summary>
        Public ReadOnly Property CommuneTiers As String Implements ITiersInformation.CommuneTiers
            Get
                ' The commune comes from the embedded address, not from the related Tiers object.
                Return _MyAdresse.Commune
            End Get
        End Property

        ''' <summary>
        ''' NumeroTiers ITiersInformation
        ''' </summary>
        Public ReadOnly Property IdentifiantTiers As String Implements ITiersInformation.IdentifiantTiers
            Get
                ' No payer number gives an empty string.
                If _NumeroTiers Is Nothing Then Return String.Empty
                ' Returns only the Numero part of the identifier.
                Return _NumeroTiers.Numero
            End Get
        End Property

#End Region

#Region " Interface ICopyable "

        ''' <summary>
        ''' Overloads hides the base Copy with a strongly typed one. It relies on CopyCore returning
        ''' a Facture, otherwise the DirectCast throws InvalidCastException.
        ''' </summary>
        Public Overloads Function Copy() As Facture Implements ICopyable(Of Facture).Copy
            Return DirectCast(CopyCore(), Facture)
        End Function

#End Region

#Region " Interface IUpdatableAdresse "

        ''' <summary>
        ''' Every settable address property follows one pattern: compare with Object.Equals, raise
        ''' changing, call the Adresse setter, raise changed. Reading and writing both go through
        ''' the single _MyAdresse instance.
        ''' </summary>
        Public Property Destinataire1 As String Implements IUpdatableAdresse.Destinataire1
            Get
                Return _MyAdresse.Destinataire1
            End Get
            Set(ByVal value As String)
                ' Object.Equals handles Nothing on either side, so setting Nothing over Nothing,
                ' or assigning the current text again, raises no notification at all.
                If Not Object.Equals(_MyAdresse.Destinataire1, value) Then
                    ' Changing is raised for the edited property and for the four composite
                    ' formatted properties whose text includes it, before anything is modified.
                    OnPropertyChanging("Destinataire1", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    ' The value is stored through the Adresse's own setter, so whatever rules
                    ' SetDestinataire1 applies decide what Destinataire1 then returns.
                    _MyAdresse.SetDestinataire1(value)
                    ' Changed lists the same names as the changing call, so subscribers get a
                    ' matched before and after pair for each name.
                    OnPropertyChanged("Destinataire1", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property Destinataire2 As String Implements IUpdatableAdresse.Destinataire2
            Get
                Return _MyAdresse.Destinataire2
            End Get
            Set(ByVal value As String)
                ' Same compare, notify, set, notify pattern as Destinataire1, applied to the
                ' second recipient line.
                If Not Object.Equals(_MyAdresse.Destinataire2, value) Then
                    OnPropertyChanging("Destinataire2", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetDestinataire2(value)
                    OnPropertyChanged("Destinataire2", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property ComplementAdresse As String Implements IUpdatableAdresse.ComplementAdresse
            Get
                Return _MyAdresse.ComplementAdresse
            End Get
            Set(ByVal value As String)
                ' No notification is raised when the complement is unchanged, Nothing included.
                If Not Object.Equals(_MyAdresse.ComplementAdresse, value) Then
                    OnPropertyChanging("ComplementAdresse", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetComplementAdresse(value)
                    OnPropertyChanged("ComplementAdresse", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property AdresseVoie As String Implements IUpdatableAdresse.AdresseVoie
            Get
                Return _MyAdresse.AdresseVoie
            End Get
            Set(ByVal value As String)
                ' The street line dependents are the same four composite formatted properties.
                If Not Object.Equals(_MyAdresse.AdresseVoie, value) Then
                    OnPropertyChanging("AdresseVoie", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetAdresseVoie(value)
                    OnPropertyChanged("AdresseVoie", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property DistributionSpeciale As String Implements IUpdatableAdresse.DistributionSpeciale
            Get
                Return _MyAdresse.DistributionSpeciale
            End Get
            Set(ByVal value As String)
                ' Same pattern for the special distribution line.
                If Not Object.Equals(_MyAdresse.DistributionSpeciale, value) Then
                    OnPropertyChanging("DistributionSpeciale", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetDistributionSpeciale(value)
                    OnPropertyChanged("DistributionSpeciale", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property CodePostal As String Implements IUpdatableAdresse.CodePostal
            Get
                Return _MyAdresse.CodePostal
            End Get
            Set(ByVal value As String)
                ' The notification names CodePostal and the four composite properties, but not
                ' CodePostalCommune.
                If Not Object.Equals(_MyAdresse.CodePostal, value) Then
                    OnPropertyChanging("CodePostal", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetCodePostal(value)
                    OnPropertyChanged("CodePostal", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property Commune As String Implements IUpdatableAdresse.Commune
            Get
                Return _MyAdresse.Commune
            End Get
            Set(ByVal value As String)
                ' The notification names Commune and the four composite properties, but not
                ' CodePostalCommune.
                If Not Object.Equals(_MyAdresse.Commune, value) Then
                    OnPropertyChanging("Commune", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetCommune(value)
                    OnPropertyChanged("Commune", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Read-only. It is computed by the Adresse and has no setter here.
        ''' </summary>
        Public ReadOnly Property CodePostalCommune As String Implements IUpdatableAdresse.CodePostalCommune
            Get
                Return _MyAdresse.CodePostalCommune
            End Get
        End Property

        Public Property Pays As String Implements IUpdatableAdresse.Pays
            Get
                Return _MyAdresse.Pays
            End Get
            Set(ByVal value As String)
                ' A change of country is announced for the composite properties as well, including
                ' the variants without the country.
                If Not Object.Equals(_MyAdresse.Pays, value) Then
                    OnPropertyChanging("Pays", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                    _MyAdresse.SetPays(value)
                    OnPropertyChanged("Pays", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted")
                End If
            End Set
        End Property

        Public Property Telephone1 As String Implements IUpdatableAdresse.Telephone1
            Get
                Return _MyAdresse.Telephone1
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_MyAdresse.Telephone1, value) Then
                    ' Phone changes also cover Telephone1Formatted and the two combined phone
                    ' strings, TelephonesFormatted and TelephonesFaxFormatted, in addition to the
                    ' four composite properties.
                    OnPropertyChanging("Telephone1", "Telephone1Formatted", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted", "TelephonesFormatted", "TelephonesFaxFormatted")
                    _MyAdresse.SetTelephone1(value)
                    OnPropertyChanged("Telephone1", "Telephone1Formatted", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted", "TelephonesFormatted", "TelephonesFaxFormatted")
                End If
            End Set
        End Property

        Public ReadOnly Property Telephone1Formatted As String Implements IUpdatableAdresse.Telephone1Formatted
            Get
                Return _MyAdresse.Telephone1Formatted
            End Get
        End Property

        Public Property Telephone2 As String Implements IUpdatableAdresse.Telephone2
            Get
                Return _MyAdresse.Telephone2
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_MyAdresse.Telephone2, value) Then
                    ' Telephone2 uses the same dependent list as Telephone1, with its own
                    ' Telephone2Formatted in place of Telephone1Formatted.
                    OnPropertyChanging("Telephone2", "Telephone2Formatted", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted", "TelephonesFormatted", "TelephonesFaxFormatted")
                    _MyAdresse.SetTelephone2(value)
                    OnPropertyChanged("Telephone2", "Telephone2Formatted", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted", "TelephonesFormatted", "TelephonesFaxFormatted")
                End If
            End Set
        End Property

        Public ReadOnly Property Telephone2Formatted As String Implements IUpdatableAdresse.Telephone2Formatted
            Get
                Return _MyAdresse.Telephone2Formatted
            End Get
        End Property

        Public Property Fax As String Implements IUpdatableAdresse.Fax
            Get
                Return _MyAdresse.Fax
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_MyAdresse.Fax, value) Then
                    ' Fax lists FaxFormatted and TelephonesFaxFormatted but not
                    ' TelephonesFormatted, so only the combined string that includes the fax is
                    ' announced.
                    OnPropertyChanging("Fax", "FaxFormatted", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted", "TelephonesFaxFormatted")
                    _MyAdresse.SetFax(value)
                    OnPropertyChanged("Fax", "FaxFormatted", "AdresseCompleteFormatted",
                        "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted",
                        "AdresseCompleteAvecPaysTelFaxFormatted", "TelephonesFaxFormatted")
                End If
            End Set
        End Property

        Public ReadOnly Property FaxFormatted As String Implements IUpdatableAdresse.FaxFormatted
            Get
                Return _MyAdresse.FaxFormatted
            End Get
        End Property

        Public Property Mail() As String Implements IUpdatableAdresse.Mail
            Get
                Return _MyAdresse.Mail
            End Get
            Set(ByVal value As String)
                ' Mail raises notifications for Mail alone. No formatted property is included in
                ' its list.
                If Not Object.Equals(_MyAdresse.Mail, value) Then
                    OnPropertyChanging("Mail")
                    _MyAdresse.SetMail(value)
                    OnPropertyChanged("Mail")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The formatted read-only properties pass the Adresse's computed text straight through and
        ''' hold no cache on this object.
        ''' </summary>
        Public ReadOnly Property AdresseSeuleFormatted As String Implements GallaTor.Objets.Core.IUpdatableAdresse.AdresseSeuleFormatted
            Get
                Return _MyAdresse.AdresseSeuleFormatted
            End Get
        End Property

        Public ReadOnly Property AdresseCompleteFormatted As String Implements GallaTor.Objets.Core.IUpdatableAdresse.AdresseCompleteFormatted
            Get
                Return _MyAdresse.AdresseCompleteFormatted
            End Get
        End Property

        Public ReadOnly Property AdresseCompleteAvecPaysFormatted As String Implements GallaTor.Objets.Core.IUpdatableAdresse.AdresseCompleteAvecPaysFormatted
            Get
                Return _MyAdresse.AdresseCompleteAvecPaysFormatted
            End Get
        End Property

        Public ReadOnly Property AdresseCompleteTelFaxFormatted As String Implements GallaTor.Objets.Core.IUpdatableAdresse.AdresseCompleteTelFaxFormatted
            Get
                Return _MyAdresse.AdresseCompleteTelFaxFormatted
            End Get
        End Property

#End Region

#Region " Variables privées "

        ''' <summary>
        ''' Backing store for all IUpdatableAdresse members and for three of the four
        ''' ITiersInformation members. Getters and setters dereference it directly, and
        ''' deserialization reads it back from the stream.
        ''' </summary>
        Private _MyAdresse As GallaTor.Objets.Core.Adresse

        ''' <summary>
        ''' Serialized with WriteObject, so it may be Nothing, in which case IdentifiantTiers
        ''' returns an empty string.
        ''' </summary>
        Private _NumeroTiers As InterServices.Objets.IdentifiantTiers
        Private _Annee As GallaTor.Objets.References.Annee
        ''' <summary>
        ''' Int16, unlike the Int32 Cd fields, and read back with ReadOptimizedInt16.
        ''' </summary>
        Private _NumOrdre As Int16
        ''' <summary>
        ''' Set to today's date by the default constructor.
        ''' </summary>
        Private _DtCreation As DateOnly
        ''' <summary>
        ''' Set by the default constructor from the current user's short name, truncated to 10 and
        ''' upper-cased.
        ''' </summary>
        Private _UserCreation As String
        Private _OrigineCreation As String
        Private _DtMiseEnFact As DateOnly

        Private _CdDemFacturation As Int32

        Private _DtLimitePaiement As DateOnly

        ''' <summary>
        ''' Cancellation group: the flag, a DateTime stamp, the reason text and the user, serialized
        ''' one after another in this order.
        ''' </summary>
        Private _Annule As Boolean
        Private _DtAnnulation As DateTime
        Private _MotifAnnulation As String
        Private _UserAnnulation As String

        Private _SectCL As String
        Private _CdPrestation As Int32

        ''' <summary>
        ''' Six separate edition history entries, each serialized with WriteObject in the declared
        ''' order.
        ''' </summary>
        Private _EditionAppelCotisation As EditHistoFact
        Private _EditionRecu As EditHistoFact
        Private _EditionAvisPrelevement As EditHistoFact
        Private _EditionLettreAnomalie As EditHistoFact
        Private _EditionCopieTitre As EditHistoFact
        Private _EditionLettreAbandonCvo As EditHistoFact

        Private _LibOrganismeNomCourt As String
        Private _LibOrganismeNomLong As String
        Private _LibOrigineCreation As String
        Private _TypeFacture As String
        Private _LibTypeFacture As String

        Private _CdCommande As Int32
        Private _CdLotPaiements As Int32
        ''' <summary>
        ''' Int16 like _NumOrdre, read with ReadOptimizedInt16.
        ''' </summary>
        Private _OrdreLotPaiements As Int16
        Private _AnneeMoisCL As String
        Private _AdhesionPrelAuto As AdhesionPrelAuto
        Private _Observations As String
        Private _CdComplementCotisation As Int32
        Private _DtValeur As DateOnly
        Private _DtRealisationPrestation As DateTime

        Private _CdBordereauATM As Int32
        Private _CdMuseTitre As Int32

        ''' <summary>
        ''' Decimal rate, serialized with the optimized Decimal writer.
        ''' </summary>
        Private _TauxRemise As Decimal
        Private _OctagriUserCreation As String

        ''' <summary>
        ''' From here on the fields come mostly in flag and object pairs, and the serializer writes
        ''' each pair as a Boolean followed by the object.
        ''' </summary>
        Private _Loaded_Articles As Boolean
        ''' <summary>
        ''' A deserialized, non-Nothing instance gets HandleSubCollectionsListChanged attached to
        ''' ListChanged.
        ''' </summary>
        Private _Articles As ArticleCollection
        Private _Loaded_GroupesTva As Boolean
        Private _GroupesTva As GroupeTvaDictionary
        Private _Loaded_Diminutions As Boolean
        Private _Diminutions As DiminutionCollection
        Private _Loaded_BilanCvo As Boolean
        Private _BilanCvo As BilanCvoFacture
        Private _Loaded_Paiements As Boolean
        Private _Paiements As PaiementCollection
        Private _Loaded_Tiers As Boolean
        Private _Tiers As InterServices.Objets.Tiers
        ''' <summary>
        ''' Standalone Boolean with no related object, serialized just after the Tiers pair.
        ''' </summary>
        Private _TiersNotActif As Boolean
        Private _Loaded_LotPaiements As Boolean
        Private _Loaded_Commande As Boolean
        Private _Commande As Commande
        Private _Loaded_ComplementCotisation As Boolean
        Private _ComplementCotisation As Cotisation
        Private _Loaded_DemandeFacturation As Boolean
        Private _DemandeFacturation As DemandeFacturation
        Private _Loaded_Bordereau As Boolean
        Private _Bordereau As Bordereau
        Private _Loaded_MuseTitre As Boolean
        Private _MuseTitre As TitreMuse

        ''' <summary>
        ''' A single flag covers both edition collections below.
        ''' </summary>
        Private _Loaded_Editions As Boolean
        Private _EditViews As EditHistoViewFactCollection
        Private _EditHistos As EditHistoFactCollection

        ''' <summary>
        ''' One flag covers the Liquidation collection, the single CVO Liquidation and both lettrage
        ''' strings.
        ''' </summary>
        Private _Loaded_MuseDiminutionsRecette As Boolean
        Private _MuseDiminutionsRecette As LiquidationCollection
        Private _LettrageMuseDiminutionsRecette As String
        Private _MuseDiminutionRecetteCVO As Liquidation
        Private _LettrageMuseDiminutionRecetteCVO As String

        Private _Loaded_CommandesOctagri As Boolean
        Private _CommandesOctagri As CommandeOctagriCollection
        ''' <summary>
        ''' Serialized last, after the Octagri orders, and not preceded by a flag.
        ''' </summary>
        Private _MontantCommandesOctagri As Montant

#End Region

    End Class

End Namespace
