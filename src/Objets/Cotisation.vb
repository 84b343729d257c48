' Holds one livestock contribution record for a holder and a campaign year, and carries it through
' a binary stream. Stored figures sit beside working state that is never saved in the database.
' The stored figures are UBE values, animal and tag counts, and flags choosing which parts are
' billed. The working state is related objects each paired with a Loaded flag, invoice links,
' cancellation data, HT amounts, article dictionaries, progress flags and totals. The holder
' properties read the related Tiers and fall back to empty strings, and the debt-transfer
' properties present the record as a piece of type Cotisation. InternalSerializeOwnedData writes
' base data and then these fields in one fixed order, and InternalDeserializeOwnedData reads them
' back in exactly that order with matching types before reattaching the article dictionary events.
Option Explicit On

Imports System.ComponentModel
Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Objets.Modules.Cotisations
Imports Lordaren.InterServices.Objets
Imports GallaTor.FastSerializer
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core

Namespace Objets

    <Serializable>
    Partial Public Class Cotisation
        Inherits BaseLordarenUpdatableDataEntity
        Implements ITiersInformation
        Implements ICopyable(Of Cotisation)
        Implements IFactureEntity
        Implements IElementTransfertDetteAtm
        Implements IScinderCvo

#Region "Donnees de la Cotisation"
        'Sauvegardées dans la bd des cotisations-trt
#Region "UBE"
#Region "Valeurs d'UBE"
        ''' <summary>
        ''' Per-category UBE coefficients; the type-based constructor fills them through InitUbe
        ''' once the year is set, while the protected parameterless constructor never calls InitUbe,
        ''' so there they start at zero.
        ''' </summary>
        Private _ValeurUbeVache As Decimal
        Private _ValeurUbeAutreBovin As Decimal
        Private _ValeurUbeOvinRepro As Decimal
        Private _ValeurUbeOvinEngrais As Decimal
        Private _ValeurUbeCaprinRepro As Decimal
        Private _ValeurUbeCaprinEngrais As Decimal
#End Region
#End Region

        ''' <summary>
        ''' May be Nothing; IdentifiantTiers then returns an empty string instead of reading Numero.
        ''' </summary>
        Private _NumeroTiers As IdentifiantTiers
        Private _Annee As Annee
        ''' <summary>
        ''' Copied from TypeCotisation.IdTypeCotisation by the type-based constructor and carried in
        ''' the stream as an optimized Int32.
        ''' </summary>
        Private _CdTypeCotisation As Integer
        Private _TypeFacture As String
        Private _RefTypeFacture As RefFacturationDivers
        ''' <summary>
        ''' Set to today by both creating constructors; DatePiece reports the record date through
        ''' DateCreation.
        ''' </summary>
        Private _DtCreation As DateOnly
        Private _Commentaire As String
        Private _Categorie As String
        Private _AdhNotifElectronique As Boolean
        ''' <summary>
        ''' Rempli pour les OC
        ''' </summary>
        Private _SecteurCL As String
        'Activite
        Private _DtEditLivreBovin As DateTime
        Private _NbBovins As Decimal
        ''' <summary>
        ''' Byte, so the page count is limited to 0 through 255; it is written with plain Write and
        ''' read with ReadByte, so changing its type means changing both calls together.
        ''' </summary>
        Private _NbPagesLivreBovin As Byte
        'BPU
        Private _NbMvtPapier As Integer
        ''' <summary>
        ''' Movement counts split into paper, electronic and ignored; each travels as an optimized
        ''' Int32.
        ''' </summary>
        Private _NbMvtElectronique As Integer
        Private _NbMvtIgnore As Integer
        'CVO
        Private _AvecRemise As Boolean
        Private _QuantiteRemise As Decimal
        Private _AvecRemiseNotifElectronique As Boolean
        Private _AvecPartASDA As Boolean
        Private _AvecPartGDS As Boolean
        Private _AvecPartFDSEA As Boolean
        Private _AvecPartEDE As Boolean 'Non utilisé?
        Private _AvecPartCaisseSolidarite As Boolean 'Old caisse de solidarité
        Private _AvecRemboursementN98 As Boolean
        'BPA (N98)
        Private _NbTotalN98 As Decimal
        ''' <summary>
        ''' Kept as a Decimal like the total above it; both are written with WriteOptimized and read
        ''' with ReadOptimizedDecimal.
        ''' </summary>
        Private _NbRemboursementN98 As Decimal
        'Info Diverses
        Private _AvecCvoBovins As Boolean
        Private _UbeVache As Decimal
        Private _UbeAutreBovins As Decimal
        Private _AvecForfaitBovins As Boolean
        Private _AvecNbBovins As Boolean
        Private _AvecForfaitOC As Boolean
        Private _AvecForfaitCvoOC As Boolean
        Private _AvecCvoOvins As Boolean
        Private _AvecCvoCaprins As Boolean
        Private _AnneeRecensementOC As Annee
        Private _OvinsLaitReproducteurs As Decimal
        Private _OvinsViandeReproducteurs As Decimal
        Private _CaprinsLaitReproducteurs As Decimal
        Private _CaprinsViandeReproducteurs As Decimal
        Private _OvinsEngraissesAnneePassee As Decimal
        Private _CaprinsEngraissesAnneePassee As Decimal
        'Activite Facturation Elevage Bovin
        Private _DtValeur As DateOnly
        Private _ModeNbBovins As String
        'Adherent
        Private _AvecAboNotifElec As Boolean
        Private _EstAboEstElevageBovin As Boolean
        Private _EstAboEstElevageOvin As Boolean
        Private _EstAboSiteNeutreBovin As Boolean
        Private _EstAboSiteNeutreOvin As Boolean
        Private _EstAboFTP As Boolean
        Private _AvecAboCPB As Boolean
        'Utilisé à partir de la campagne 2023
        Private _AvecDocCircOC As Boolean
        ''' <summary>
        ''' Count paired with the flag above; an optimized Int32 in the stream.
        ''' </summary>
        Private _NbDocCircOC As Integer
        'Utilisé à partir de la campagne 2024
        Private _CdTransfertDetteAtm As Integer
        'Utilisé à partir de la campagne 2026
        Private _AvecForfaitElevageBovin As Boolean
        Private _AvecForfaitElevageBovinGDS As Boolean
        Private _AvecForfaitElevageVolaille As Boolean
        Private _AvecCvoVolaille As Boolean
        Private _AvecPartCaisseSolidarite2 As Boolean
        'Pour la campagne 2026 on arrête d'utiliser ces infos de boucles provenant de la Plateforme
        Private _AvecFactBouclesN10 As Boolean
        ''' <summary>
        ''' Int16 counts, range -32768 through 32767, written with WriteOptimized and read with
        ''' ReadOptimizedInt16; widening one of them requires changing the writer and reader calls
        ''' at the same position.
        ''' </summary>
        Private _NbBouclesN10HDX As Int16
        Private _NbBouclesN10FDX As Int16
        Private _AvecFactBouclesR2Elec As Boolean
        Private _NbBouclesR2HDX As Int16
        Private _NbBouclesR2FDX As Int16
        ''' <summary>
        ''' Integer codes carried as optimized Int32 values, next to a string code written with
        ''' WriteOptimized.
        ''' </summary>
        Private _CdComplCotisTrfAtm As Integer
        Private _CdOrganismePrest As String
        Private _AvecForfaitCvoBovins As Boolean
        Private _AvecPartGdsAsdaRech As Boolean
        Private _AvecPartFMSE As Boolean
        Private _AvecPartCaisseCoupDur As Boolean
        Private _AvecForfaitElevageOcGds As Boolean
        Private _AvecPartGdsOC As Boolean
        Private _AvecPartFmseOC As Boolean
        Private _AvecNewForfaitCvoOC As Boolean
        Private _OvinsLaitNesAnneePassee As Decimal
        Private _OvinsViandeNesAnneePassee As Decimal
        Private _CaprinsLaitNesAnneePassee As Decimal
        Private _CaprinsViandeNesAnneePassee As Decimal
        Private _AvecCvoOvinsCaprins As Boolean
        Private _AvecPartAsdaVerte As Boolean
        Private _AvecPartAsdaJaune As Boolean
        Private _AvecPartAsdaVerteJaune As Boolean
        Private _AvecCaisseCoupDurVolaille As Boolean
        Private _NbCaisseCoupDurVolaille As Decimal
        'Informations provenant de la plateforme
        Private _AvecFactMouvements As Boolean
        Private _DtMinAboNotifBovin As DateOnly   'date du premier abonnement anterieur à l'annee de cotisation en notifElec (pour facturation CPB?)
        Private _AvecFactBouclesNaisBov As Boolean
        Private _AvecFactBouclesR2 As Boolean
        Private _AvecFactBouclesN98 As Boolean
        Private _NbBouclesN98 As Int16
        Private _AvecFactBouclesR2Conv As Boolean
        Private _NbBouclesR2Conv As Int16
        Private _AvecFactVeauxCpb As Boolean
        ''' <summary>
        ''' Tag and calf counts here are Int16 like the other tag counts, each preceded in the
        ''' stream by its Boolean flag.
        ''' </summary>
        Private _NbVeauxCpb As Int16

#End Region

#Region "Infos de Saisie (Non sauvegardées)"
        'BilanCvo
        Private _Loaded_BilanCvo As Boolean
        ''' <summary>
        ''' Cache for the CVO balance, paired with its Loaded flag; both are serialized, so a copy
        ''' restored from the stream keeps what the original had already loaded instead of starting
        ''' empty.
        ''' </summary>
        Private _BilanCvo As BilanCvoCotisation
        'Bordereau de transfert dette
        Private _Loaded_BordereauTransDetteATM As Boolean
        ''' <summary>
        ''' Debt-transfer slip cache with its Loaded flag, serialized the same way as the balance.
        ''' </summary>
        Private _BordereauTransDetteATM As BordereauTransDetteAtm
        'Cotisation de transfert ATM
        Private _Loaded_CotisationTrfATM As Boolean
        ''' <summary>
        ''' Another Cotisation instance held by this one; when present it is written into the same
        ''' stream through WriteObject, so the stream nests a second record.
        ''' </summary>
        Private _CotisationTrfATM As Cotisation
        'Détail des volailles
        Private _Loaded_DetailVolailles As Boolean
        ''' <summary>
        ''' Poultry detail collection with its Loaded flag; written through WriteObject, so it may
        ''' be Nothing.
        ''' </summary>
        Private _DetailVolailles As DetailCotisationVolailleCollection
        'Tiers
        Private _Loaded_Tiers As Boolean
        ''' <summary>
        ''' The ITiersInformation properties read the holder through the Tiers property, and return
        ''' String.Empty when that yields Nothing.
        ''' </summary>
        Private _Tiers As Tiers
#End Region

#Region "Infos facture"
        ''' <summary>
        ''' Invoice code plus the cached invoice and its address; the code is an optimized Int32,
        ''' and the two objects go through WriteObject, so either may be Nothing.
        ''' </summary>
        Private _CdFacture As Integer
        Private _Loaded_Facture As Boolean
        Private _Facture As Facture
        Private _FactureAdresse As Adresse
#End Region

#Region "Annulation"
        ''' <summary>
        ''' Cancellation state; its date, reason and user are serialized together with it.
        ''' </summary>
        Private _Annule As Boolean
        Private _DtAnnulation As DateTime
        Private _MotifAnnulation As String
        Private _UserAnnulation As String
#End Region

#Region "Montants HT"
        'montants des différents CVO pour l'année
        Private _Loaded_MontantsCvoHT As Boolean
        ''' <summary>
        ''' HT CVO amounts split into flat-rate, cattle, sheep and goat parts, all four preceded in
        ''' the stream by the single Loaded flag above them.
        ''' </summary>
        Private _MontantCvoForfaitHT As Decimal
        Private _MontantCvoBovinHT As Decimal
        Private _MontantCvoOvinHT As Decimal
        Private _MontantCvoCaprinHT As Decimal
#End Region

#Region "Articles"
        ''' <summary>
        ''' On deserialization only the full dictionary gets its events reconnected and the
        ''' CotisationArticleUpdated handler attached; the optional-articles dictionary is restored
        ''' without handlers.
        ''' </summary>
        Private _DicArticlesTous As CotisationArticleDictionary
        Private _DicArticlesFacultatifs As CotisationArticleDictionary
        ''' <summary>
        ''' Serialized with the object, so a restored copy keeps the lock state it had when written.
        ''' </summary>
        Private _LockRegenererFacture As Boolean

#Region "Evaluation Cotisation Validee"
        'utile pour attendre la fin de la proc principale avant de mettre une propriété à jour
        Private _CotisationValidee As Boolean
        Private _EvaluationCotisationValidee_EnCours As Boolean

        ''' <summary>
        ''' Progress and lock flags for the article update; like the validation flags above, they
        ''' are serialized, so a copy taken during an update carries them as True.
        ''' </summary>
        Private _MajArticlesEnCours As Boolean
        Private _Lock_MajArticles As Boolean

#Region "Totaux"
        ''' <summary>
        ''' Totals for all articles, for all without optional ones, and for optional ones alone;
        ''' each goes through WriteObject and may be Nothing.
        ''' </summary>
        Private _TotalComplet As Total
        Private _TotalSansFacultatif As Total
        Private _TotalFacultatifSeul As Total
#End Region
#End Region
#End Region

        ''' <summary>
        ''' False in both creating constructors; written as the last stored field, just before the
        ''' working-state block.
        ''' </summary>
        Private _ModeSpecial As Boolean


#Region "Propriétés"

#Region "Propriétés de l'interface ITiersInformation"
        Public ReadOnly Property DenominationTiers As String Implements ITiersInformation.DenominationTiers
            Get
                ' Returns an empty string rather than Nothing when no holder is available, so
                ' callers can display or concatenate the value without a null check.
                If Not Tiers Is Nothing Then
                    Return Tiers.DenominationTiers
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers As String Implements ITiersInformation.DenominationCourteTiers
            Get
                If Not Tiers Is Nothing Then
                    Return Tiers.DenominationCourteTiers
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property CommuneTiers As String Implements ITiersInformation.CommuneTiers
            Get
                If Not Tiers Is Nothing Then
                    Return Tiers.Commune
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property IdentifiantTiers As String Implements ITiersInformation.IdentifiantTiers
            Get
                ' No holder number gives an empty string, like the three properties above.
                If _NumeroTiers Is Nothing Then Return String.Empty
                Return _NumeroTiers.Numero
            End Get
        End Property
#End Region

#Region "Propriétés de l'interface IElementTransfertDetteAtm"
        ''' <summary>
        ''' Fixed value, so transfer code handling mixed pieces can recognise this one as a
        ''' contribution; LibelleTypePiece supplies the matching display text.
        ''' </summary>
        Public ReadOnly Property TypePiece As TypeBilanCvo Implements IElementTransfertDetteAtm.TypePiece
            Get
                Return TypeBilanCvo.Cotisation
            End Get
        End Property

        Public ReadOnly Property LibelleTypePiece As String Implements IElementTransfertDetteAtm.LibelleTypePiece
            Get
                Return "Cotisation"
            End Get
        End Property

        Public ReadOnly Property DatePiece As DateOnly Implements IElementTransfertDetteAtm.DatePiece
            Get
                ' The piece date is the record date held by this object, not a date taken from the
                ' invoice.
                Return Me.DateCreation
            End Get
        End Property

        Public ReadOnly Property LibellePiece As String Implements IElementTransfertDetteAtm.LibellePiece
            Get
                ' The label is the complete invoice order-number text.
                Return Me.FactureLibelleNumeroOrdreComplet
            End Get
        End Property
#End Region

#End Region

#Region "Constructeur"
        ''' <summary>
        ''' Constructeur utilisé pour instancier un objet Cotisation.
        ''' </summary>
        ''' <remarks>This Constructor is used when creating a new object.</remarks>
        Protected Sub New()
            ' The same four authorization rules are passed by the three constructors that take no
            ' SerializationInfo, so access rights do not depend on how the object was created.
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire)

            'Instantiation des objets FillContent
            _DtCreation = DateOnlyHelper.Now
            _ModeSpecial = False

        End Sub


        ''' <summary>
        ''' Constructeur utilisé pour instancier un objet Cotisation à partir d'un type de cotisation.
        ''' </summary>
        ''' <param name="typeCotis"></param>
        ''' <remarks>This Constructor is used when creating a new object.</remarks>
        Public Sub New(ByVal typeCotis As TypeCotisation)
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire)
            ' Runs after the base constructor, which Visual Basic requires to come first; a
            ' Nothing type throws ArgumentNullException before any of its members is read.
            ArgumentNullException.ThrowIfNull(typeCotis, NameOf(typeCotis))

            'Instantiation des objets FillContent
            _CdTypeCotisation = typeCotis.IdTypeCotisation
            _CdTypeCotisation = typeCotis.IdTypeCotisation
            ' The campaign year comes from the contribution type.
            _Annee = typeCotis.Campagne
            _DtCreation = DateOnlyHelper.Now
            _ModeSpecial = False

            ' Called after the year is set; of the constructors here, only this one initialises
            ' the UBE values.
            InitUbe()

        End Sub

        ''' <summary>
        ''' Builds from a data row: the row and its position go to the base constructor, and this
        ''' constructor assigns nothing itself, so the creation date and _ModeSpecial are not
        ''' defaulted here.
        ''' </summary>
        Protected Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Administrateur, RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire, RegleAutorisationEntite.Gestionnaire, dRow, rowPosition)
        End Sub

#End Region

#Region "Destructor"
        'Voir la classe BaseLordarenUpdatableDataEntity

#End Region

#Region "Constructeur de copie"
#End Region

#Region "Serialization"
        ''' <summary>
        ''' Standard .NET serialization constructor; it only forwards to the base, since the fields
        ''' of this class travel through the owned-data methods below.
        ''' </summary>
        Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Adds nothing to the base output; the fields of this class are written by
        ''' InternalSerializeOwnedData.
        ''' </summary>
        <System.Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Writes the owned fields in a fixed sequence that InternalDeserializeOwnedData reads
        ''' back, so any field added, removed, reordered or retyped here must be changed identically
        ''' there.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

            ' Base data goes first, and the reader also restores base data first, so both sides
            ' line up before the fields of this class.
            MyBase.InternalSerializeOwnedData(writer, context)

            'Values types are serialized first
            writer.WriteOptimized(_ValeurUbeVache)
            writer.WriteOptimized(_ValeurUbeAutreBovin)
            writer.WriteOptimized(_ValeurUbeOvinRepro)
            writer.WriteOptimized(_ValeurUbeOvinEngrais)
            writer.WriteOptimized(_ValeurUbeCaprinRepro)
            writer.WriteOptimized(_ValeurUbeCaprinEngrais)
            ' Reference values go through WriteObject, which accepts Nothing; strings use
            ' WriteOptimized and Booleans plain Write.
            writer.WriteObject(_NumeroTiers)
            writer.WriteObject(_Annee)
            writer.WriteOptimized(_CdTypeCotisation)
            writer.WriteOptimized(_TypeFacture)
            writer.WriteObject(_RefTypeFacture)
            writer.WriteOptimized(_DtCreation)
            writer.WriteOptimized(_Commentaire)
            writer.WriteOptimized(_Categorie)
            ' Booleans use plain Write and come back with ReadBoolean at the same position.
            writer.Write(_AdhNotifElectronique)
            writer.WriteOptimized(_SecteurCL)
            writer.WriteOptimized(_DtEditLivreBovin)
            writer.WriteOptimized(_NbBovins)
            writer.Write(_NbPagesLivreBovin)
            writer.WriteOptimized(_NbMvtPapier)
            writer.WriteOptimized(_NbMvtElectronique)
            writer.WriteOptimized(_NbMvtIgnore)
            writer.Write(_AvecRemise)
            writer.WriteOptimized(_QuantiteRemise)
            writer.Write(_AvecRemiseNotifElectronique)
            writer.Write(_AvecPartASDA)
            writer.Write(_AvecPartGDS)
            writer.Write(_AvecPartFDSEA)
            writer.Write(_AvecPartEDE)
            writer.Write(_AvecPartCaisseSolidarite)
            writer.Write(_AvecRemboursementN98)
            writer.WriteOptimized(_NbTotalN98)
            writer.WriteOptimized(_NbRemboursementN98)
            writer.Write(_AvecCvoBovins)
            writer.WriteOptimized(_UbeVache)
            writer.WriteOptimized(_UbeAutreBovins)
            writer.Write(_AvecForfaitBovins)
            writer.Write(_AvecNbBovins)
            writer.Write(_AvecForfaitOC)
            writer.Write(_AvecForfaitCvoOC)
            writer.Write(_AvecCvoOvins)
            writer.Write(_AvecCvoCaprins)
            writer.WriteObject(_AnneeRecensementOC)
            writer.WriteOptimized(_OvinsLaitReproducteurs)
            writer.WriteOptimized(_OvinsViandeReproducteurs)
            writer.WriteOptimized(_CaprinsLaitReproducteurs)
            writer.WriteOptimized(_CaprinsViandeReproducteurs)
            writer.WriteOptimized(_OvinsEngraissesAnneePassee)
            writer.WriteOptimized(_CaprinsEngraissesAnneePassee)
            writer.WriteOptimized(_DtValeur)
            writer.WriteOptimized(_ModeNbBovins)
            writer.Write(_AvecAboNotifElec)
            writer.Write(_EstAboEstElevageBovin)
            writer.Write(_EstAboEstElevageOvin)
            writer.Write(_EstAboSiteNeutreBovin)
            writer.Write(_EstAboSiteNeutreOvin)
            writer.Write(_EstAboFTP)
            writer.Write(_AvecAboCPB)
            writer.Write(_AvecDocCircOC)
            writer.WriteOptimized(_NbDocCircOC)
            writer.WriteOptimized(_CdTransfertDetteAtm)
            writer.Write(_AvecForfaitElevageBovin)
            writer.Write(_AvecForfaitElevageBovinGDS)
            writer.Write(_AvecForfaitElevageVolaille)
            writer.Write(_AvecCvoVolaille)
            writer.Write(_AvecPartCaisseSolidarite2)
            writer.Write(_AvecFactBouclesN10)
            writer.WriteOptimized(_NbBouclesN10HDX)
            writer.WriteOptimized(_NbBouclesN10FDX)
            writer.Write(_AvecFactBouclesR2Elec)
            writer.WriteOptimized(_NbBouclesR2HDX)
            writer.WriteOptimized(_NbBouclesR2FDX)
            writer.WriteOptimized(_CdComplCotisTrfAtm)
            writer.WriteOptimized(_CdOrganismePrest)
            writer.Write(_AvecForfaitCvoBovins)
            writer.Write(_AvecPartGdsAsdaRech)
            writer.Write(_AvecPartFMSE)
            writer.Write(_AvecPartCaisseCoupDur)
            writer.Write(_AvecForfaitElevageOcGds)
            writer.Write(_AvecPartGdsOC)
            writer.Write(_AvecPartFmseOC)
            writer.Write(_AvecNewForfaitCvoOC)
            writer.WriteOptimized(_OvinsLaitNesAnneePassee)
            writer.WriteOptimized(_OvinsViandeNesAnneePassee)
            writer.WriteOptimized(_CaprinsLaitNesAnneePassee)
            writer.WriteOptimized(_CaprinsViandeNesAnneePassee)
            writer.Write(_AvecCvoOvinsCaprins)
            writer.Write(_AvecPartAsdaVerte)
            writer.Write(_AvecPartAsdaJaune)
            writer.Write(_AvecPartAsdaVerteJaune)
            writer.Write(_AvecCaisseCoupDurVolaille)
            writer.WriteOptimized(_NbCaisseCoupDurVolaille)
            writer.Write(_AvecFactMouvements)
            writer.WriteOptimized(_DtMinAboNotifBovin)
            writer.Write(_AvecFactBouclesNaisBov)
            writer.Write(_AvecFactBouclesR2)
            writer.Write(_AvecFactBouclesN98)
            writer.WriteOptimized(_NbBouclesN98)
            writer.Write(_AvecFactBouclesR2Conv)
            writer.WriteOptimized(_NbBouclesR2Conv)
            writer.Write(_AvecFactVeauxCpb)
            writer.WriteOptimized(_NbVeauxCpb)
            ' Last of the stored fields; the working-state block follows.
            writer.Write(_ModeSpecial)

            'Infos de Saisie (Non sauvegardées)
            writer.Write(_Loaded_BilanCvo)
            ' Each cached object follows its Loaded flag in the stream, and the reader restores
            ' them in the same pairs.
            writer.WriteObject(_BilanCvo)
            writer.Write(_Loaded_BordereauTransDetteATM)
            writer.WriteObject(_BordereauTransDetteATM)
            writer.Write(_Loaded_CotisationTrfATM)
            writer.WriteObject(_CotisationTrfATM)
            writer.Write(_Loaded_DetailVolailles)
            writer.WriteObject(_DetailVolailles)
            writer.Write(_Loaded_Tiers)
            writer.WriteObject(_Tiers)

            'Infos Facture
            writer.WriteOptimized(_CdFacture)
            ' The invoice flag and objects follow the invoice code, in the order the reader
            ' expects.
            writer.Write(_Loaded_Facture)
            writer.WriteObject(_Facture)
            writer.WriteObject(_FactureAdresse)

            'Annulation
            writer.Write(_Annule)
            ' DateTime written optimized and read back with ReadOptimizedDateTime.
            writer.WriteOptimized(_DtAnnulation)
            writer.WriteOptimized(_MotifAnnulation)
            writer.WriteOptimized(_UserAnnulation)

            'Montants HT
            writer.Write(_Loaded_MontantsCvoHT)
            writer.WriteOptimized(_MontantCvoForfaitHT)
            writer.WriteOptimized(_MontantCvoBovinHT)
            writer.WriteOptimized(_MontantCvoOvinHT)
            writer.WriteOptimized(_MontantCvoCaprinHT)

            ' The dictionaries are written without their event handlers; the reader reattaches
            ' them for the full dictionary.
            writer.WriteObject(_DicArticlesTous)
            writer.WriteObject(_DicArticlesFacultatifs)
            writer.Write(_LockRegenererFacture)
            ' Validation and progress flags are written as they stand at the moment of
            ' serialization.
            writer.Write(_CotisationValidee)
            writer.Write(_EvaluationCotisationValidee_EnCours)

            writer.Write(_MajArticlesEnCours)
            writer.Write(_Lock_MajArticles)

            'Totaux
            writer.WriteObject(_TotalComplet)
            ' The totals close the data of this class in the stream.
            writer.WriteObject(_TotalSansFacultatif)
            writer.WriteObject(_TotalFacultatifSeul)

        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ' A Nothing reader throws ArgumentNullException before any base data is read.
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

            ' Base data must be consumed first, because the writer put it before the fields of
            ' this class.
            MyBase.InternalDeserializeOwnedData(reader, context)

            'Value types are restored first then reference types to ensure proper 
            'assumption in event handlers
            With reader
                ' Each call must match the writer call at the same position: an optimized Decimal
                ' read here answers WriteOptimized of a Decimal field, and one mismatch shifts
                ' every value read after it.
                _ValeurUbeVache = .ReadOptimizedDecimal
                _ValeurUbeAutreBovin = .ReadOptimizedDecimal
                _ValeurUbeOvinRepro = .ReadOptimizedDecimal
                _ValeurUbeOvinEngrais = .ReadOptimizedDecimal
                _ValeurUbeCaprinRepro = .ReadOptimizedDecimal
                _ValeurUbeCaprinEngrais = .ReadOptimizedDecimal
                ' ReadObject returns Object; with Option Strict off, the assignment converts at
                ' run time and throws InvalidCastException if the stream holds another type.
                _NumeroTiers = .ReadObject
                _Annee = .ReadObject
                _CdTypeCotisation = .ReadOptimizedInt32
                _TypeFacture = .ReadOptimizedString
                _RefTypeFacture = .ReadObject
                _DtCreation = .ReadOptimizedDateOnly
                _Commentaire = .ReadOptimizedString
                _Categorie = .ReadOptimizedString
                _AdhNotifElectronique = .ReadBoolean
                _SecteurCL = .ReadOptimizedString
                _DtEditLivreBovin = .ReadOptimizedDateTime
                _NbBovins = .ReadOptimizedDecimal
                ' Answers the plain Write of the Byte page count.
                _NbPagesLivreBovin = .ReadByte
                _NbMvtPapier = .ReadOptimizedInt32
                _NbMvtElectronique = .ReadOptimizedInt32
                _NbMvtIgnore = .ReadOptimizedInt32
                _AvecRemise = .ReadBoolean
                _QuantiteRemise = .ReadOptimizedDecimal
                _AvecRemiseNotifElectronique = .ReadBoolean
                _AvecPartASDA = .ReadBoolean
                _AvecPartGDS = .ReadBoolean
                _AvecPartFDSEA = .ReadBoolean
                _AvecPartEDE = .ReadBoolean
                _AvecPartCaisseSolidarite = .ReadBoolean
                _AvecRemboursementN98 = .ReadBoolean
                _NbTotalN98 = .ReadOptimizedDecimal
                _NbRemboursementN98 = .ReadOptimizedDecimal
                _AvecCvoBovins = .ReadBoolean
                _UbeVache = .ReadOptimizedDecimal
                _UbeAutreBovins = .ReadOptimizedDecimal
                _AvecForfaitBovins = .ReadBoolean
                _AvecNbBovins = .ReadBoolean
                _AvecForfaitOC = .ReadBoolean
                _AvecForfaitCvoOC = .ReadBoolean
                _AvecCvoOvins = .ReadBoolean
                _AvecCvoCaprins = .ReadBoolean
                _AnneeRecensementOC = .ReadObject
                _OvinsLaitReproducteurs = .ReadOptimizedDecimal
                _OvinsViandeReproducteurs = .ReadOptimizedDecimal
                _CaprinsLaitReproducteurs = .ReadOptimizedDecimal
                _CaprinsViandeReproducteurs = .ReadOptimizedDecimal
                _OvinsEngraissesAnneePassee = .ReadOptimizedDecimal
                _CaprinsEngraissesAnneePassee = .ReadOptimizedDecimal
                _DtValeur = .ReadOptimizedDateOnly
                _ModeNbBovins = .ReadOptimizedString
                _AvecAboNotifElec = .ReadBoolean
                _EstAboEstElevageBovin = .ReadBoolean
                _EstAboEstElevageOvin = .ReadBoolean
                _EstAboSiteNeutreBovin = .ReadBoolean
                _EstAboSiteNeutreOvin = .ReadBoolean
                _EstAboFTP = .ReadBoolean
                _AvecAboCPB = .ReadBoolean
                _AvecDocCircOC = .ReadBoolean
                _NbDocCircOC = .ReadOptimizedInt32
                _CdTransfertDetteAtm = .ReadOptimizedInt32
                _AvecForfaitElevageBovin = .ReadBoolean
                _AvecForfaitElevageBovinGDS = .ReadBoolean
                _AvecForfaitElevageVolaille = .ReadBoolean
                _AvecCvoVolaille = .ReadBoolean
                _AvecPartCaisseSolidarite2 = .ReadBoolean
                _AvecFactBouclesN10 = .ReadBoolean
                ' Reads the Int16 tag counts with the optimized Int16 call that matches
                ' WriteOptimized on Int16 fields.
                _NbBouclesN10HDX = .ReadOptimizedInt16
                _NbBouclesN10FDX = .ReadOptimizedInt16
                _AvecFactBouclesR2Elec = .ReadBoolean
                _NbBouclesR2HDX = .ReadOptimizedInt16
                _NbBouclesR2FDX = .ReadOptimizedInt16
                _CdComplCotisTrfAtm = .ReadOptimizedInt32
                _CdOrganismePrest = .ReadOptimizedString
                _AvecForfaitCvoBovins = .ReadBoolean
                _AvecPartGdsAsdaRech = .ReadBoolean
                _AvecPartFMSE = .ReadBoolean
                _AvecPartCaisseCoupDur = .ReadBoolean
                _AvecForfaitElevageOcGds = .ReadBoolean
                _AvecPartGdsOC = .ReadBoolean
                _AvecPartFmseOC = .ReadBoolean
                _AvecNewForfaitCvoOC = .ReadBoolean
                _OvinsLaitNesAnneePassee = .ReadOptimizedDecimal
                _OvinsViandeNesAnneePassee = .ReadOptimizedDecimal
                _CaprinsLaitNesAnneePassee = .ReadOptimizedDecimal
                _CaprinsViandeNesAnneePassee = .ReadOptimizedDecimal
                _AvecCvoOvinsCaprins = .ReadBoolean
                _AvecPartAsdaVerte = .ReadBoolean
                _AvecPartAsdaJaune = .ReadBoolean
                _AvecPartAsdaVerteJaune = .ReadBoolean
                _AvecCaisseCoupDurVolaille = .ReadBoolean
                _NbCaisseCoupDurVolaille = .ReadOptimizedDecimal
                _AvecFactMouvements = .ReadBoolean
                _DtMinAboNotifBovin = .ReadOptimizedDateOnly
                _AvecFactBouclesNaisBov = .ReadBoolean
                _AvecFactBouclesR2 = .ReadBoolean
                _AvecFactBouclesN98 = .ReadBoolean
                _NbBouclesN98 = .ReadOptimizedInt16
                _AvecFactBouclesR2Conv = .ReadBoolean
                _NbBouclesR2Conv = .ReadOptimizedInt16
                _AvecFactVeauxCpb = .ReadBoolean
                _NbVeauxCpb = .ReadOptimizedInt16
                ' Last stored field; the working-state block is read next.
                _ModeSpecial = .ReadBoolean

                'Infos de Saisie (Non sauvegardées)
                _Loaded_BilanCvo = .ReadBoolean
                ' Restores the cached objects with their Loaded flags, so the restored object
                ' holds the same caches and flags as the one written.
                _BilanCvo = .ReadObject
                _Loaded_BordereauTransDetteATM = .ReadBoolean
                _BordereauTransDetteATM = .ReadObject
                _Loaded_CotisationTrfATM = .ReadBoolean
                ' The nested Cotisation comes back from the same stream through ReadObject and may
                ' be Nothing.
                _CotisationTrfATM = .ReadObject
                _Loaded_DetailVolailles = .ReadBoolean
                _DetailVolailles = .ReadObject
                _Loaded_Tiers = .ReadBoolean
                _Tiers = .ReadObject

                'infos facture
                _CdFacture = .ReadOptimizedInt32
                _Loaded_Facture = .ReadBoolean
                _Facture = .ReadObject
                _FactureAdresse = .ReadObject

                'annulation
                _Annule = .ReadBoolean
                _DtAnnulation = .ReadOptimizedDateTime
                _MotifAnnulation = .ReadOptimizedString
                _UserAnnulation = .ReadOptimizedString

                'Montants HT
                _Loaded_MontantsCvoHT = .ReadBoolean
                _MontantCvoForfaitHT = .ReadOptimizedDecimal
                _MontantCvoBovinHT = .ReadOptimizedDecimal
                _MontantCvoOvinHT = .ReadOptimizedDecimal
                _MontantCvoCaprinHT = .ReadOptimizedDecimal

                _DicArticlesTous = .ReadObject
                ' The handlers attached to the article dictionary are not carried by the stream,
                ' so they are reconnected right after reading, when the stream holds a dictionary.
                If Not _DicArticlesTous Is Nothing Then
                    _DicArticlesTous.ReconnectEvents()
                    ' The handler is attached after ReconnectEvents, so updates raised by the full
                    ' dictionary reach HandleCotisationArticleUpdated on this instance.
                    AddHandler _DicArticlesTous.CotisationArticleUpdated, AddressOf HandleCotisationArticleUpdated
                End If
                ' Restored without reconnecting events or attaching a handler.
                _DicArticlesFacultatifs = .ReadObject
                _LockRegenererFacture = .ReadBoolean
                ' These flags come back with the values they had when written, including any
                ' in-progress state.
                _CotisationValidee = .ReadBoolean
                _EvaluationCotisationValidee_EnCours = .ReadBoolean

                _MajArticlesEnCours = .ReadBoolean
                _Lock_MajArticles = .ReadBoolean

                'Totaux
                _TotalComplet = .ReadObject
                ' Totals are read last, matching their place at the end of the writer.
                _TotalSansFacultatif = .ReadObject
                _TotalFacultatifSeul = .ReadObject

            End With

        End Sub
#End Region

    End Class

End Namespace
