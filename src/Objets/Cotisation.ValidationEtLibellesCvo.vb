' Validates a Cotisation before it is saved, guards its deletion against the linked invoice,
' supplies its business identity, and exposes display strings for each CVO block plus several
' properties that raise change notifications. OnValidating runs the base rules first, then an
' ordered chain of checks that stops at the first failure with a user warning and e.Validated =
' False. For a saved object its last check also regenerates the linked invoice, so validating has
' a side effect. Delete refuses or delegates to the linked Facture before removing poultry details
' and the BilanCvo, and only then calls the base delete. Setters compare with the stored value
' first and raise changing and changed notifications around the update, sometimes re-initialising
' dependent data in between.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Xml.Serialization
Imports Lordaren.ComptabiliteClients.Comptabilite
Imports Lordaren.Core.Constantes
Imports Lordaren.Core.Entities
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Geo.v2.Core
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.UI.Core
Imports GallaTor.Windows.UI
Imports GallaTor.Xml.Serialization

Namespace Objets

    Partial Public Class Cotisation
        Inherits BaseLordarenUpdatableDataEntity
        Implements ITiersInformation, ICopyable(Of Cotisation), IFactureEntity, IElementTransfertDetteAtm, IScinderCvo

#Region "6. M�thodes Validating, Validated, Delete"

        ''' <summary>
        ''' Each rule below ends with Exit Sub after setting e.Validated to False, so at most one
        ''' warning is shown per validation and the order of the checks decides which one the user
        ''' sees. Later checks can rely on the non-null references that earlier checks guarantee.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)

            ' Throws before any base validation runs, so the base rules never see a null argument.
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            ' Validation de base (les r�gles personnalis�es de l'objet doivent donc
            ' s'ex�cuter apr�s ce traitement)
            MyBase.OnValidating(e)

            ' Tiers is tested, but the holder-number rule then reads the _NumeroTiers field
            ' directly. Both operands of the And are evaluated, since VB And does not
            ' short-circuit.
            If Not Tiers Is Nothing Then
                ' A tiers of type Cheptel with a null or empty NumeroDetenteur is rejected; other
                ' tiers types pass this rule whatever their holder number.
                If _NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel And String.IsNullOrEmpty(_NumeroTiers.NumeroDetenteur) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un num�ro de d�tenteur doit �tre associ� � un tiers de type cheptel !")
                    e.Validated = False
                    Exit Sub
                End If
            Else
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le tiers n'est pas d�fini !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucune ann�e de d�finie, alors sortie du traitement
            If _Annee Is Nothing Then
                ' Reached when no Annee object is set; CodeAnnee and LibelleAnnee would both
                ' return an empty string in this state.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'ann�e de la cotisation n'est pas d�fini !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucun organisme de d�fini, alors sortie du traitement
            If Organisme Is Nothing Then
                ' Organisme is the shadowed pass-through to the base class, so this tests the
                ' value stored by MyBase.Organisme.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme �metteur de la cotisation n'est pas d�fini !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucun organisme de prestation de d�fini, alors sortie du traitement
            If OrganismePrestation Is Nothing Then
                ' This null check must stay ahead of the HasComptabilite test below.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme de prestation de la cotisation n'est pas d�fini !")
                e.Validated = False
                Exit Sub
            End If

            If OrganismePrestation IsNot Nothing Then
                If Not OrganismePrestation.HasComptabilite Then
                    ' The organisme exists here but fails HasComptabilite, so the message uses the
                    ' "non valide" title rather than the "incomplete" one.
                    UserMessage.MessageWarning(WarnTitleSaisieNonValide, "L'organisme de prestation rattach� � cette cotisation n'est pas valide car il n'a pas de comptabilit� d�finie !")
                    e.Validated = False
                    Exit Sub
                End If
            End If

            ' Si aucun type de facture d�fini, alors sortie du traitement
            If String.IsNullOrEmpty(_TypeFacture) Then
                ' The TypeFacture setter stores an empty string for "R" and for any code missing
                ' from TypeFactureDictionary, so such values are rejected here.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de facture de la cotisation n'est pas d�fini !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucun type de cotisation d�fini, alors sortie du traitement
            If TypeCotisation Is Nothing Then
                ' TypeCotisation must be non-null from here on: the bovine rules below read
                ' TypeCotisation.CodeEspece inside non-short-circuit And expressions, which would
                ' fail on a null reference.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de la cotisation n'est pas d�fini !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucune prestation d�finie, alors sortie du traitement
            If Prestation Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La prestation de cette cotisation n'est pas d�finie !")
                e.Validated = False
                Exit Sub
            End If

            ' Date de cr�ation non renseign�e
            If _DtCreation = Nothing Then
                ' _DtCreation = Nothing compares against the default DateOnly value, so an unset
                ' creation date is the minimum date rather than a null.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de cr�ation de la cotisation n'est pas d�finie !")
                e.Validated = False
                Exit Sub
            End If

            ' Date de valeur non renseign�e
            If _DtValeur = Nothing Then
                ' Same default-value test as the creation date, applied to the value date.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de valeur de la cotisation n'est pas d�finie !")
                e.Validated = False
                Exit Sub
            End If

            ' The value date may equal the creation date but not be later. For example, creation
            ' on the 10th and value on the 11th is rejected, while both on the 10th passes.
            If _DtValeur > _DtCreation Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de valeur de la cotisation ne peut pas �tre sup�rieure � la date de saisie !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucune date d'�dition du livre des bovins, aucun nombre de pages et un livre des bovins est demand�, alors sortie du traitement
            If ((_NbBovins = 0 Or _DtEditLivreBovin = Nothing Or _NbPagesLivreBovin = 0) And TypeCotisation.CodeEspece = "BO" And _AvecNbBovins = True And _ModeNbBovins = "LB") Then
                ' Reached only for a species code "BO", _AvecNbBovins True and mode "LB"; then a
                ' zero bovine count, an unset edit date or a zero page count each fails. With mode
                ' "LB", 40 bovines, a set date and 0 pages, the rule fails on the page count
                ' alone.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Les informations concernant le livre des bovins de cette cotisation bovine sont incompl�tes ou non valides !")
                e.Validated = False
                Exit Sub
            End If

            ' Si aucune date d'�dition du suivi qualite APCA , aucun nombre de pages et un suivi debovins est demand�, alors sortie du traitement
            If (_NbBovins = 0 And TypeCotisation.CodeEspece = "BO" And _AvecNbBovins = True And _ModeNbBovins = "SQ") Then
                ' In mode "SQ" only the bovine count is required, so an unset edit date or a zero
                ' page count does not fail here.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Les informations concernant le Suivi Qualit� APCA utilis� pour cette cotisation bovine sont incompl�tes ou non valides !")
                e.Validated = False
                Exit Sub
            End If

            ' With the electronic notification package on, at least one of the five service flags
            ' must be True. The package with only _EstAboFTP True passes; with all five False it
            ' fails.
            If _AvecAboNotifElec = True And _EstAboEstElevageBovin = False _
            And _EstAboEstElevageOvin = False And _EstAboSiteNeutreBovin = False _
            And _EstAboSiteNeutreOvin = False And _EstAboFTP = False Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Auncun type de service de notification �lectronique n'est d�fini pour cette cotisation avec forfait notification �lectronique !")
                e.Validated = False
                Exit Sub
            End If

            ' A requested exceptional discount with a zero quantity is rejected; the sign of a
            ' non-zero quantity is not checked.
            If _AvecRemise = True And _QuantiteRemise = 0 Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� de remise n'est d�finie pour cette cotisation avec remise exceptionelle !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise le forfait correction des origines carne ovine caprine, alors le nombre de doc de circulation est obligatoire
            If _AvecDocCircOC And _NbDocCircOC = 0 Then
                ' A requested ovine/caprine circulation document charge needs a non-zero document
                ' count.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucun nombre de documents de circulation saisis n'est d�fini pour cette cotisation avec facturation des documents de circulation ovins/caprins !")
                e.Validated = False
                Exit Sub
            End If


            ' Si on utilise la caisse coup dur volaille, alors la quantit� est obligatoire
            If _AvecCaisseCoupDurVolaille And _NbCaisseCoupDurVolaille = 0 Then
                ' The Coup Dur Volaille fund requires a non-zero quantity when its flag is set.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Caisse Coup Dur Volaille' n'est d�finie pour cette cotisation avec caisse 'Coup Dur Volaille' !")
                e.Validated = False
                Exit Sub
            End If


            ' Si on utilise le forfait mouvement papier, alors le nombre n'est pas vide
            If _AvecFactMouvements = True And _NbMvtPapier = 0 Then
                ' Paper movement billing requires a non-zero _NbMvtPapier.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. mouvements papier' n'est d�finie pour cette cotisation avec facturation des mouvements !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise les boucles de naissance bovines, alors on doit avoir au moins une boucle de naissance d'indiqu�e
            If _AvecFactBouclesNaisBov = True And Me.NombreBouclesNaissanceBovins = 0 Then
                ' The check goes through the NombreBouclesNaissanceBovins property rather than a
                ' single field, so it follows whatever total that property computes.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. boucles de naissance (N98 et N10)' n'est d�finie pour cette cotisation avec facturation des boucles de naissance (N98 + N10) !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise les boucles N10, alors on doit avoir au moins une boucle d'indiqu�e
            If _AvecFactBouclesN10 = True And (_NbBouclesN10FDX + Me.NombreBouclesN10Hdx = 0) Then
                ' Only the sum of FDX and HDX is checked: 0 FDX plus 3 HDX gives 3 and passes,
                ' while 0 plus 0 fails.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. boucles N10 (HDX + FDX)' n'est d�finie pour cette cotisation avec facturation des boucles N10 !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise les N98, alors on doit avoir au moins une boucle d'indiqu�e
            If _AvecFactBouclesN98 = True And _NbBouclesN98 = 0 Then
                ' N98 tags are checked on their own field only.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. boucles N98' n'est d�finie pour cette cotisation avec facturation des boucles N98 !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise les boucles conventionnelles, alors on doit avoir 
            ' au moins une boucle conventionnelle d'indiqu�e
            If _AvecFactBouclesR2 = True And Me.NombreBouclesR2 = 0 Then
                ' NombreBouclesR2 is the combined R2 total used for the overall R2 billing flag,
                ' separate from the electronic and conventional checks that follow.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. boucles R2 (conv. et �lec.)' n'est d�finie pour cette cotisation avec facturation des boucles R2 (conv. et �lec) !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise les boucles �lectroniques, alors on doit avoir 
            ' au moins une boucle �lectronique d'indiqu�e
            If _AvecFactBouclesR2Elec = True And (_NbBouclesR2FDX + Me.NombreBouclesR2Hdx = 0) Then
                ' As for N10, only the FDX field plus the HDX property total is tested, so either
                ' kind alone satisfies the rule.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. boucles R2 (HDX + FDX)' n'est d�finie pour cette cotisation avec facturation des boucles R2 �lectroniques !")
                e.Validated = False
                Exit Sub
            End If

            ' Si on utilise les boucles conventionnelles, alors on doit avoir 
            ' au moins une boucle conventionnelle d'indiqu�e
            If _AvecFactBouclesR2Conv = True And _NbBouclesR2Conv = 0 Then
                ' Conventional R2 billing is checked against its own count, so a zero here fails
                ' even when electronic R2 tags are present.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Aucune quantit� 'Nb. boucles R2 conventionnelles' n'est d�finie pour cette cotisation avec facturation des boucles R2 conventionnelles !")
                e.Validated = False
                Exit Sub
            End If

            ' Si l'objet est sauvegard�, alors on v�rifie que la synchronisation va bien se d�rouler
            If Me.DataState = GallaTor.Objets.Core.DataState.Saved Then
                ' VB If(...) evaluates only the chosen branch, so exactly one regeneration routine
                ' runs: InternalRegenererFacture(False, True) in special mode, RegenererFacture
                ' otherwise. The call is made whenever the object is Saved, even when
                ' _LockRegenererFacture is True; the lock only suppresses the warning. There is no
                ' Exit Sub here because this is the last rule.
                If Not If(_ModeSpecial, InternalRegenererFacture(False, True), RegenererFacture()) And Not _LockRegenererFacture Then
                    UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La synchronisation de la facture rattach�e ne s'est pas d�roul�e correctement !")
                    e.Validated = False
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns False without calling the base delete when the linked invoice refuses, when the
        ''' poultry detail cannot be cleared, or when the BilanCvo delete fails. The steps run in
        ''' that order, and a False from any step stops the steps after it.
        ''' </summary>
        Public Overrides Function Delete() As Boolean

            Dim titre As String
            ' The ID shown in the title comes from the primary key through IdComplementCotisation,
            ' formatted invariantly.
            titre = "ComplementCotisation - Suppression non autoris�e [ID: {0}]".ToFormatInvariant(IdComplementCotisation)

            ' Si la cotisation est int�gr�e dans une facture, alors on retourne false
            If _Facture IsNot Nothing Then
                ' Once the CVO debt has been transferred to the ATM, deletion is refused before
                ' the invoice is asked to do anything.
                If Me.HasDetteCvoTransfereAtm Then
                    UserMessage.MessageWarning(titre, "La suppression de cette cotisation n'est pas autoris�e car la C.V.O a �t� transf�r�e � l'A.T.M !")
                    ' R�g�n�ration du chargement de la facture
                    _Loaded_Facture = False
                    ' Clearing _Loaded_Facture before LoadRelatedFacture forces the invoice to be
                    ' read again instead of reusing the object already held in memory.
                    Me.LoadRelatedFacture()
                    Delete = False
                    Exit Function
                ElseIf Not _Facture.DeleteWithComplementCotisation(Me) Then
                    UserMessage.MessageWarning(titre, "La suppression de cette cotisation n'est pas autoris�e car il est associ� � des �l�ments de facturation non supprimables !")
                    ' R�g�n�ration du chargement de la facture
                    _Loaded_Facture = False
                    Me.LoadRelatedFacture()
                    Delete = False
                    Exit Function
                End If
            End If

            ' Gestion du d�tail des volailles
            If DetailVolailles IsNot Nothing Then
                ' Poultry details are deleted as a whole collection before the cotisation itself.
                If Not DetailVolailles.DeleteAll Then
                    Return False
                End If
            End If

            ' AndAlso short-circuits, so a BilanCvo whose DataState is Undefined is skipped and
            ' Delete is called only on one in another state. DirectCast throws
            ' InvalidCastException if BilanCvo is not an UpdatableDataEntity.
            If BilanCvo IsNot Nothing AndAlso DirectCast(BilanCvo, UpdatableDataEntity).DataState <> GallaTor.Objets.Core.DataState.Undefined AndAlso Not DirectCast(BilanCvo, UpdatableDataEntity).Delete Then
                Return False
            End If

            ' Appel du traitement de base
            Return MyBase.Delete()

        End Function


#End Region


#Region "11. D�finition de l'identit� m�tier"

        ''' <summary>
        ''' The business identity is the technical primary key as an invariant number string, so it
        ''' has no meaning until the entity has a key.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                Return IdComplementCotisation.ToNumberInvariantString
            End Get
        End Property

        ''' <summary>
        ''' A constant type name, paired with IdentiteEntiteMetier to identify the entity.
        ''' </summary>
        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Cotisation"
            End Get
        End Property


#End Region


#Region "16. D�finition du binding pour les libell�s de la CVO bovin"

        ''' <summary>
        ''' Every CVO display property follows the same rule: an empty string when the block is
        ''' Nothing, otherwise the value formatted. HT, Tva and Ttc are currency with 2 decimals,
        ''' NombrePieces is fixed with 0 decimals, and TotalUbe is a number with 2 decimals.
        ''' </summary>
        Public ReadOnly Property LibelleCvoBovinHT() As String
            Get
                If CvoBovin IsNot Nothing Then
                    ' ToCurrencyString(2) formats the pre-tax amount with two decimals.
                    Return CvoBovin.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoBovinTva() As String
            Get
                If CvoBovin IsNot Nothing Then
                    Return CvoBovin.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoBovinTtc() As String
            Get
                If CvoBovin IsNot Nothing Then
                    Return CvoBovin.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoBovinNombrePieces() As String
            Get
                If CvoBovin IsNot Nothing Then
                    ' A piece count is whole, so it is formatted with zero decimals.
                    Return CvoBovin.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoBovinUbe() As String
            Get
                If CvoBovin IsNot Nothing Then
                    ' UBE totals can be fractional and keep two decimals; they use the number
                    ' format, not the currency format.
                    Return CvoBovin.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property


#End Region

#Region "17. D�finition du binding pour les libell�s de la CVO forfait bovin"

        ''' <summary>
        ''' The flat-rate bovine block has its own CvoForfaitBovin object, so it can be empty while
        ''' CvoBovin is filled, and the reverse.
        ''' </summary>
        Public ReadOnly Property LibelleCvoForfaitBovinHT() As String
            Get
                If CvoForfaitBovin IsNot Nothing Then
                    Return CvoForfaitBovin.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitBovinTva() As String
            Get
                If CvoForfaitBovin IsNot Nothing Then
                    Return CvoForfaitBovin.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitBovinTtc() As String
            Get
                If CvoForfaitBovin IsNot Nothing Then
                    Return CvoForfaitBovin.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitBovinNombrePieces() As String
            Get
                If CvoForfaitBovin IsNot Nothing Then
                    Return CvoForfaitBovin.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitBovinUbe() As String
            Get
                If CvoForfaitBovin IsNot Nothing Then
                    Return CvoForfaitBovin.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "18. D�finition du binding pour les libell�s de la CVO Ovin"

        ''' <summary>
        ''' The ovine block applies the same null-to-empty and formatting rules to CvoOvin.
        ''' </summary>
        Public ReadOnly Property LibelleCvoOvinHT() As String
            Get
                If CvoOvin IsNot Nothing Then
                    Return CvoOvin.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinTva() As String
            Get
                If CvoOvin IsNot Nothing Then
                    Return CvoOvin.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinTtc() As String
            Get
                If CvoOvin IsNot Nothing Then
                    Return CvoOvin.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinNombrePieces() As String
            Get
                If CvoOvin IsNot Nothing Then
                    Return CvoOvin.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinUbe() As String
            Get
                If CvoOvin IsNot Nothing Then
                    Return CvoOvin.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "19. D�finition du binding pour les libell�s de la CVO Caprin"

        ''' <summary>
        ''' The caprine block applies the same rules to CvoCaprin.
        ''' </summary>
        Public ReadOnly Property LibelleCvoCaprinHT() As String
            Get
                If CvoCaprin IsNot Nothing Then
                    Return CvoCaprin.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoCaprinTva() As String
            Get
                If CvoCaprin IsNot Nothing Then
                    Return CvoCaprin.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoCaprinTtc() As String
            Get
                If CvoCaprin IsNot Nothing Then
                    Return CvoCaprin.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoCaprinNombrePieces() As String
            Get
                If CvoCaprin IsNot Nothing Then
                    Return CvoCaprin.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoCaprinUbe() As String
            Get
                If CvoCaprin IsNot Nothing Then
                    Return CvoCaprin.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' The flat-rate ovine/caprine block reads CvoForfaitOC, separate from the per-species
        ''' caprine object above.
        ''' </summary>
        Public ReadOnly Property LibelleCvoForfaitOCHT() As String
            Get
                If CvoForfaitOC IsNot Nothing Then
                    Return CvoForfaitOC.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitOCTva() As String
            Get
                If CvoForfaitOC IsNot Nothing Then
                    Return CvoForfaitOC.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitOCTtc() As String
            Get
                If CvoForfaitOC IsNot Nothing Then
                    Return CvoForfaitOC.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitOCNombrePieces() As String
            Get
                If CvoForfaitOC IsNot Nothing Then
                    Return CvoForfaitOC.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoForfaitOCUbe() As String
            Get
                If CvoForfaitOC IsNot Nothing Then
                    Return CvoForfaitOC.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "20. D�finition du binding pour les libell�s de la CVO OvinCaprin"

        ''' <summary>
        ''' The combined ovine/caprine block reads CvoOvinCaprin, distinct from both per-species
        ''' blocks and from the flat-rate OC block.
        ''' </summary>
        Public ReadOnly Property LibelleCvoOvinCaprinHT() As String
            Get
                If CvoOvinCaprin IsNot Nothing Then
                    Return CvoOvinCaprin.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinCaprinTva() As String
            Get
                If CvoOvinCaprin IsNot Nothing Then
                    Return CvoOvinCaprin.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinCaprinTtc() As String
            Get
                If CvoOvinCaprin IsNot Nothing Then
                    Return CvoOvinCaprin.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinCaprinNombrePieces() As String
            Get
                If CvoOvinCaprin IsNot Nothing Then
                    Return CvoOvinCaprin.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoOvinCaprinUbe() As String
            Get
                If CvoOvinCaprin IsNot Nothing Then
                    Return CvoOvinCaprin.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property
#End Region

#Region "21. D�finition du binding pour les libell�s de la CVO Equin"

        ''' <summary>
        ''' The equine block applies the same rules to CvoEquin.
        ''' </summary>
        Public ReadOnly Property LibelleCvoEquinHT() As String
            Get
                If CvoEquin IsNot Nothing Then
                    Return CvoEquin.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoEquinTva() As String
            Get
                If CvoEquin IsNot Nothing Then
                    Return CvoEquin.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoEquinTtc() As String
            Get
                If CvoEquin IsNot Nothing Then
                    Return CvoEquin.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoEquinNombrePieces() As String
            Get
                If CvoEquin IsNot Nothing Then
                    Return CvoEquin.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoEquinUbe() As String
            Get
                If CvoEquin IsNot Nothing Then
                    Return CvoEquin.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "22. D�finition du binding pour les libell�s de la CVO Volaille"

        ''' <summary>
        ''' The poultry block applies the same rules to CvoVolaille.
        ''' </summary>
        Public ReadOnly Property LibelleCvoVolailleHT() As String
            Get
                If CvoVolaille IsNot Nothing Then
                    Return CvoVolaille.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoVolailleTva() As String
            Get
                If CvoVolaille IsNot Nothing Then
                    Return CvoVolaille.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoVolailleTtc() As String
            Get
                If CvoVolaille IsNot Nothing Then
                    Return CvoVolaille.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoVolailleNombrePieces() As String
            Get
                If CvoVolaille IsNot Nothing Then
                    Return CvoVolaille.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoVolailleUbe() As String
            Get
                If CvoVolaille IsNot Nothing Then
                    Return CvoVolaille.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "24. D�finition du binding pour les libell�s de la CVO Totale"

        ''' <summary>
        ''' The total block shows whatever CvoTotal holds; these properties do not add up the
        ''' species blocks.
        ''' </summary>
        Public ReadOnly Property LibelleCvoTotalHT() As String
            Get
                If CvoTotal IsNot Nothing Then
                    Return CvoTotal.HT.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoTotalTva() As String
            Get
                If CvoTotal IsNot Nothing Then
                    Return CvoTotal.Tva.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoTotalTtc() As String
            Get
                If CvoTotal IsNot Nothing Then
                    Return CvoTotal.Ttc.ToCurrencyString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoTotalNombrePieces() As String
            Get
                If CvoTotal IsNot Nothing Then
                    Return CvoTotal.NombrePieces.ToNumberFixedString(0)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleCvoTotalUbe() As String
            Get
                If CvoTotal IsNot Nothing Then
                    Return CvoTotal.TotalUbe.ToNumberString(2)
                Else
                    Return String.Empty
                End If
            End Get
        End Property

#End Region

#Region "25. D�finition du binding pour le montant de la CVO forfait"

        Public ReadOnly Property LibelleMontantCvoForfaitHT() As String
            Get
                ' MontantCvoForfaitHT is formatted without any null test, so unlike the block
                ' properties this one never returns an empty string.
                Return MontantCvoForfaitHT.ToCurrencyString(2)
            End Get
        End Property

#End Region

#Region "28. Propri�t�s ajout�e depuis puis r�cup�rer dans cotisation m�tier (devant disparaitre)"

        ''' <summary>
        ''' Valeur de l'U.B.E associ�e � la cotisation pour une vache
        ''' </summary>
        ''' <remarks>Cette valeur est affect�e via l'assembleur de cotisation</remarks>
        Public ReadOnly Property ValeurUbeVache() As Decimal
            Get
                ' These six UBE values are read-only here and only return their backing fields;
                ' the Annee setters call InitUbe after a year change.
                Return _ValeurUbeVache
            End Get
        End Property

        ''' <summary>
        ''' Valeur de l'U.B.E associ�e � la cotisation pour un autre bovin
        ''' </summary>
        ''' <remarks>Cette valeur est affect�e via l'assembleur de cotisation</remarks>
        Public ReadOnly Property ValeurUbeAutreBovin() As Decimal
            Get
                Return _ValeurUbeAutreBovin
            End Get
        End Property

        ''' <summary>
        ''' Valeur de l'U.B.E associ�e � la cotisation pour un ovin repro
        ''' </summary>
        ''' <remarks>Cette valeur est affect�e via l'assembleur de cotisation</remarks>
        Public ReadOnly Property ValeurUbeOvinRepro() As Decimal
            Get
                Return _ValeurUbeOvinRepro
            End Get
        End Property

        ''' <summary>
        ''' Valeur de l'U.B.E associ�e � la cotisation pour un ovin engraisement
        ''' </summary>
        ''' <remarks>Cette valeur est affect�e via l'assembleur de cotisation</remarks>
        Public ReadOnly Property ValeurUbeOvinEngrais() As Decimal
            Get
                Return _ValeurUbeOvinEngrais
            End Get
        End Property

        ''' <summary>
        ''' Valeur de l'U.B.E associ�e � la cotisation pour un caprin repro
        ''' </summary>
        ''' <remarks>Cette valeur est affect�e via l'assembleur de cotisation</remarks>
        Public ReadOnly Property ValeurUbeCaprinRepro() As Decimal
            Get
                Return _ValeurUbeCaprinRepro
            End Get
        End Property

        ''' <summary>
        ''' Valeur de l'U.B.E associ�e � la cotisation pour un caprin engraisement
        ''' </summary>
        ''' <remarks>Cette valeur est affect�e via l'assembleur de cotisation</remarks>
        Public ReadOnly Property ValeurUbeCaprinEngrais() As Decimal
            Get
                Return _ValeurUbeCaprinEngrais
            End Get
        End Property

#End Region

        ' Identifiant du complement de cotisation (identifiant technique de sauvegarde)
        Public ReadOnly Property IdComplementCotisation() As Integer
            Get
                ' If DatabasePrimaryKeyValue is Nothing, CInt yields 0; CInt throws if the value
                ' cannot be converted to an Integer.
                Return CInt(DatabasePrimaryKeyValue)
            End Get
        End Property

        ' Num�ro de tiers
        Public Property NumeroTiers() As IdentifiantTiers Implements IFactureEntity.NumeroTiers
            Get
                Return _NumeroTiers
            End Get
            Set(value As IdentifiantTiers)
                ' The notification lists every dependent property name, including Tiers, so bound
                ' address, name and department displays refresh along with the number.
                If Not Object.Equals(_NumeroTiers, value) Then
                    OnPropertyChanging("Tiers", "NumeroTiers", "AdresseCourrierFormatted", "AdresseFacturationFormatted", "DenominationTiers", "DenominationCourteTiers", "CommuneTiers", "IdentifiantTiers", "Departement")
                    ' After the new number is stored, the _Loaded_Tiers flag below marks the
                    ' cached Tiers as not loaded, so the one tied to the old number is not kept.
                    _NumeroTiers = value
                    ' Gestion du chargement de l'objet t�moin du tiers 
                    _Loaded_Tiers = False
                    OnPropertyChanged("Tiers", "NumeroTiers", "AdresseCourrierFormatted", "AdresseFacturationFormatted", "DenominationTiers", "DenominationCourteTiers", "CommuneTiers", "IdentifiantTiers", "Departement")
                End If
            End Set
        End Property

        ' Ann�e de r�ference
        Public Property Annee() As Annee
            Get
                Return _Annee
            End Get
            Set(value As Annee)
                ' Object.Equals tests the Annee references or their Equals override; an identical
                ' object skips both notifications and InitUbe.
                If Not Object.Equals(_Annee, value) Then
                    OnPropertyChanging("Annee", "CodeAnnee", "LibelleAnnee")
                    _Annee = value
                    ' InitUbe runs between changing and changed, so UBE values tied to the year
                    ' are re-initialised before listeners are told the year has changed.
                    InitUbe()
                    OnPropertyChanged("Annee", "CodeAnnee", "LibelleAnnee")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Code de l'ann�e de r�f�rence (notation 2 chiffres), notation standard
        ''' </summary>
        ''' <value>
        ''' Si une valeur est d�finie : "98", "99", "00"...
        ''' </value>
        ''' <returns>
        ''' Si une d�finition existe : "98", "99", "00"...
        ''' </returns>
        Public Property CodeAnnee() As String
            Get
                ' Like LibelleAnnee, returns an empty string when no year is set.
                Return If(_Annee Is Nothing, String.Empty, _Annee.Notation2Chiffres)
            End Get
            Set(value As String)
                ' The current code is compared through its two-digit notation, with an empty
                ' string standing in for no year, so setting an empty code when no year is set
                ' changes nothing.
                If Not Object.Equals(If(_Annee Is Nothing, String.Empty, _Annee.Notation2Chiffres), value) Then
                    OnPropertyChanging("Annee", "CodeAnnee", "LibelleAnnee")
                    ' Any other value builds a new Annee from the given string, then
                    ' re-initialises the UBE values as the Annee setter does.
                    _Annee = New Annee(value)
                    InitUbe()
                    OnPropertyChanged("Annee", "CodeAnnee", "LibelleAnnee")
                End If
            End Set
        End Property

        Public ReadOnly Property LibelleAnnee() As String
            Get
                If Not _Annee Is Nothing Then
                    ' The display label uses the four-digit notation, while CodeAnnee uses the
                    ' two-digit one.
                    Return _Annee.Notation4Chiffres
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ' Organisme metier individuel
        Public Shadows Property Organisme() As Lordaren.InterServices.Objets.Organisme
            Get
                ' Shadows hides the base member by name: callers typed as this class get this
                ' property, which only forwards to MyBase.Organisme in both directions.
                Return MyBase.Organisme
            End Get
            Set(value As Lordaren.InterServices.Objets.Organisme)
                MyBase.Organisme = value
            End Set
        End Property

        Public Shadows Property CodeOrganisme() As String
            Get
                Return MyBase.CodeOrganisme
            End Get
            Set(value As String)
                ' Forwards to the base code, so Organisme and CodeOrganisme keep the behaviour of
                ' the base class.
                MyBase.CodeOrganisme = value
            End Set
        End Property

        ' Id du type de cotisation
        Public ReadOnly Property CodeTypeCotisation() As Integer
            Get
                ' Read-only exposure of _CdTypeCotisation; this file has no setter for the code.
                Return _CdTypeCotisation
            End Get
        End Property

        ' Type de facture
        Public Property TypeFacture() As String Implements IFactureEntity.TypeFacture
            Get
                Return _TypeFacture
            End Get
            Set(value As String)
                ' The comparison uses the incoming value before it is normalised, so the
                ' notifications are raised even when normalisation leads back to the stored value.
                If Not Object.Equals(_TypeFacture, value) Then
                    OnPropertyChanging("TypeFacture", "LibelleTypeFacture", "EstFacture", "EstRecu", "EstPrelevement", "EstGratuit", "EstOctagri")

                    ' Si r�ception, alors la valeur est vide
                    If value = "R" Then
                        ' A receipt code "R" is stored as an empty string, which then takes the
                        ' branch that clears the reference.
                        value = String.Empty
                    End If

                    ' Non-empty codes are accepted only if TypeFactureDictionary contains them,
                    ' and the matching reference supplies LibelleTypeFacture.
                    If Not String.IsNullOrEmpty(value) Then
                        Dim dictionary As DictionarySpecialized.TypeFactureDictionary
                        dictionary = DictionarySpecialized.TypeFactureDictionary.NewInstance

                        If dictionary.ContainsKey(value) Then
                            _RefTypeFacture = dictionary(value)
                            _TypeFacture = value
                        Else
                            ' An unknown code is not kept: both the reference and the stored code
                            ' are cleared, so OnValidating later rejects the empty type.
                            _RefTypeFacture = Nothing
                            _TypeFacture = String.Empty
                        End If

                    Else
                        _RefTypeFacture = Nothing
                        _TypeFacture = String.Empty
                    End If

                    ' Condition de mise � jour du type de pi�ce des articles
                    If _DicArticlesTous IsNot Nothing Then
                        ' The articles dictionary receives the normalised code, so their piece
                        ' type follows the stored value, not the raw input.
                        _DicArticlesTous.UpdateTypePiece(_TypeFacture)
                    End If

                    OnPropertyChanged("TypeFacture", "LibelleTypeFacture", "EstFacture", "EstRecu", "EstPrelevement", "EstGratuit", "EstOctagri")
                End If
            End Set
        End Property

        ' Libell� du type de facture
        Public ReadOnly Property LibelleTypeFacture() As String
            Get
                ' The label comes from the dictionary reference set by the TypeFacture setter, so
                ' it is empty whenever the code was cleared.
                If _RefTypeFacture IsNot Nothing Then
                    Return _RefTypeFacture.LibRef
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ' Propri�t� de type facture
        Public ReadOnly Property EstFacture() As Boolean Implements IFactureEntity.EstFacture
            Get
                ' Each Est* property compares the stored single-letter code: "F" invoice, "R"
                ' receipt, "P" direct debit, "G" free, "O" Octagri. At most one of them is True at
                ' a time.
                Return _TypeFacture = "F"
            End Get
        End Property

        ' Propri�t� de type r�ception
        Public ReadOnly Property EstRecu() As Boolean Implements IFactureEntity.EstRecu
            Get
                Return _TypeFacture = "R"
            End Get
        End Property

        ' Propri�t� de type pr�l�vement
        Public ReadOnly Property EstPrelevement() As Boolean Implements IFactureEntity.EstPrelevement
            Get
                Return _TypeFacture = "P"
            End Get
        End Property

        ' Propri�t� de type gratuit
        Public ReadOnly Property EstGratuit() As Boolean Implements IFactureEntity.EstGratuit
            Get
                Return _TypeFacture = "G"
            End Get
        End Property

        ' Propri�t� de type octagri ;-)
        Public ReadOnly Property EstOctagri() As Boolean Implements IFactureEntity.EstOctagri
            Get
                Return _TypeFacture = "O"
            End Get
        End Property

        ' Date de cr�ation de la cotisation
        Public ReadOnly Property DateCreation() As DateOnly
            Get
                ' Read-only in this file; OnValidating requires it to be set and not earlier than
                ' the value date.
                Return _DtCreation
            End Get
        End Property

        ' Commentaire
        Public Property Commentaire() As String
            Get
                Return _Commentaire
            End Get
            Set(value As String)
                ' Object.Equals treats Nothing and an empty string as different, so switching
                ' between them raises notifications.
                If Not Object.Equals(_Commentaire, value) Then
                    OnPropertyChanging("Commentaire")
                    _Commentaire = value

                    OnPropertyChanged("Commentaire")
                End If
            End Set
        End Property

        ' Acc�s au livre des bovins
        Public Property Categorie() As String
            Get
                Return _Categorie
            End Get
            Set(value As String)
                ' Besides the notifications, a change of category triggers an article update.
                If Not Object.Equals(_Categorie, value) Then
                    OnPropertyChanging("Categorie")
                    _Categorie = value

                    ' After the changed notification, MajArticleFromCotisation is called with the
                    ' livre des bovins (LB...) and Suivi Qualité (SQ...) article codes, so those
                    ' articles are updated for the new category.
                    OnPropertyChanged("Categorie")

                    ' Mise � jour d'articles
                    MajArticleFromCotisation("LB", "LBCL", "LBHC", "LBRE", "LBAS", "LBGD", "LBFD", "LBCS", "SQ", "SQAS", "SQGD", "SQFD", "SQRE")
                End If
            End Set
        End Property

        Public Property AdherantNotificationElectronique() As Boolean
            Get
                Return _AdhNotifElectronique
            End Get
            Set(value As Boolean)
                ' Object.Equals on the two Booleans returns True when they are equal, so setting
                ' the same value raises no notification.
                If Not Object.Equals(_AdhNotifElectronique, value) Then
                    OnPropertyChanging("AdherantNotificationElectronique")
                    _AdhNotifElectronique = value

                    OnPropertyChanged("AdherantNotificationElectronique")
                End If
            End Set
        End Property

    End Class

End Namespace
