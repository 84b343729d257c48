' Handles an invoice's billing state: putting it into billing or taking it out, linking or
' removing a billing request, attaching it to a payment lot, and rebuilding the invoice from an
' order. Business refusals show a critical message through UICtl.UserMessage.MessageCritical and
' return False. Missing setup data (CVO parameters, organisation prefix, user Octagri identifier)
' throws InvalidOperationException instead. Each field write is bracketed by
' OnPropertyChanging/OnPropertyChanged and done only when the value differs. Request and lot
' updates end by asking _stats to redetermine the status, and billing updates end by recomputing
' totals.
Imports ADONET = System.Data
Imports LordarenCore = Lordaren.Core
Imports LordarenServices = Lordaren.InterServices.Objets
Imports LordarenProgs = Lordaren.Progs.Objets
Imports CoreObjets = GallaTor.Objets.Core
Imports RefObjets = GallaTor.Objets.References
Imports UICtl = GallaTor.UI.Core
Imports Xten = GallaTor.Extensions
Imports Xthd = GallaTor.TimeDateHelpers
Imports GallaTor.Extensions
'
Namespace Objets

    Partial Public Class Facture
        Inherits LordarenCore.Objets.BaseLordarenUpdatableDataEntity

        ''' <summary>
        ''' Status helper for this invoice, excluded from serialization. MajDemandeFacturation and
        ''' MajRattachementLotPaiements call DetermineStatut on it after each accepted change, and
        ''' LoadFactureFromCommande locks its stats saving while lines are rebuilt, so it must be
        ''' set before those methods run.
        ''' </summary>
        <NonSerialized>
        Private WithEvents _stats As StatsFacture

        '
#Region "MADB Facture"

        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : DtMiseEnFact)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : CdDemFact)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : DtLimitePaiement)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : TypeFacture)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : NuCommande)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : NuLotPaie)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : OrdreLotPaie)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : DtEcriture)
        '*****************************************************************************
        '*****************************************************************************
        ' Valeur provenant de la base de donn�es (champ : OrefactOrg)
        '*****************************************************************************

#End Region
        '
#Region "MADB d�coulant CA67 - Commande"

        '*****************************************************************************
        ' Objet CA67 sous-jacent charg� � la demande
        ' au travers des valeurs provenant de la base de donn�es
        ' et issues d'un objet en relation avec lequel il est "enfant"
        '*****************************************************************************

#End Region
        '
#Region "MADB d�coulant CA67 - Demande de facturation"

        '*****************************************************************************
        ' Objet CA67 sous-jacent charg� � la demande
        ' au travers des valeurs provenant de la base de donn�es
        '*****************************************************************************
#End Region
        '
#Region "MADB d�coulant CA67 - Lot de paiements"

        '*****************************************************************************
        ' Objet CA67 sous-jacent charg� � la demande
        ' au travers des valeurs provenant de la base de donn�es
        '*****************************************************************************
        '*****************************************************************************
        ' Objet CA67 sous-jacent charg� � la demande au travers
        ' des valeurs provenant de la base de donn�es
        '*****************************************************************************
        <NonSerialized>
        Private _LotPaiements As LotPaiements

#End Region
        '
        '
        '
#Region "MADB Propri�t�s et m�thodes priv�es"
        '

        Private Overloads Function MajMiseFacturation(
               dtMiseFact As DateOnly, dtLimite As DateOnly,
               octCleRdo As String,
               octUserCreation As String,
               pCvo As ParamCvo) As Boolean

            ' A dtMiseFact of DateOnly.MinValue means removing the billing date; any other value
            ' means setting it. Removal is refused while the invoice has payments or a title.
            ' Setting is refused when there are no articles, when the invoice is cancelled, or
            ' when the date is before the value date. For an Octagri invoice, it is also refused
            ' when the RDO key or the Octagri creation user is empty.
            Dim strMessage As String

            ' Si suppression de la mise en facturation ...
            If dtMiseFact = DateOnly.MinValue Then

                ' Si possibilit� de supprimer la mise en facturation ...
                If Not HasPaiements Then
                    ' The empty Then branch is the accepted path: removal goes on only when there
                    ' is neither a payment nor a title.
                    If Not HasTitre Then
                    Else
                        strMessage = "Facture - Donn�e non modifiable [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                        UICtl.UserMessage.MessageCritical(strMessage, "La date de mise en facturation ne peut �tre supprim�e car la facture a d�j� fait l'objet d'une �mission d'un titre par la Chambre d'Agriculture.")
                        Return False
                    End If
                Else
                    strMessage = "Facture - Donn�e non modifiable [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "La date de mise en facturation ne peut �tre supprim�e car la facture poss�de un paiement.")
                    Return False
                End If

            Else
                ' Si possibilit� de mettre en facturation ...
                If NombreArticles <> 0 Then

                    If Not Annule Then
                        ' The comparison is strict, so a billing date equal to the value date is
                        ' accepted; one day earlier is refused.
                        If dtMiseFact < _DtValeur Then

                            strMessage = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                            UICtl.UserMessage.MessageCritical(strMessage,
                                                              "La date de mise en facturation ({0}) ne peut �tre inf�rieure � la date de valeur de la facture ({1}).",
                                                              dtMiseFact.ToShortDateString(), _DtValeur.ToShortDateString())
                            Return False

                        ElseIf EstOctagri And String.IsNullOrEmpty(octCleRdo) Then
                            ' VB's And evaluates both operands, so EstOctagri and the key test
                            ' both run, but only their combination decides the refusal.
                            strMessage = "Facture - Donn�e manquante [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                            UICtl.UserMessage.MessageCritical(strMessage, "Un cl� RDO doit �tre d�finie pour la mise en facturation d'une facture de type 'Octagri'.")
                            Return False
                        ElseIf EstOctagri And String.IsNullOrEmpty(octUserCreation) Then
                            strMessage = "Facture - Donn�e manquante [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                            UICtl.UserMessage.MessageCritical(strMessage, "Un nom d'utilisateur de cr�ation au format Octagri doit �tre d�fini pour la mise en facturation d'une facture de type 'Octagri'.")
                            Return False

                        End If
                    Else
                        strMessage = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                        UICtl.UserMessage.MessageCritical(strMessage, "La facture ne peut pas �tre mise en facturation car elle est annul�e.")
                        Return False

                    End If
                Else
                    strMessage = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "La facture ne peut pas �tre mise en facturation car elle ne poss�de aucun article.")
                    Return False

                End If

            End If

            ' Mise en facturation
            If dtLimite <> DateOnly.MinValue And dtLimite < dtMiseFact Then

                ' A MinValue limit means no payment deadline and skips this check. On the removal
                ' path dtMiseFact is MinValue, so no limit can be below it and this refusal can
                ' only occur when a billing date is being set.
                strMessage = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                UICtl.UserMessage.MessageCritical(strMessage,
                                                  "La date limite de paiement ({0}) ne peut �tre inf�rieure � la date de mise en facturation ({1}).",
                                                  dtLimite.ToShortDateString(), dtMiseFact.ToShortDateString())
                Return False

            Else
                ' AdhesionPrelevement is announced as changing together with the date, but its
                ' change is then raised through OnPropertyChangedWithKeepDatastate rather than
                ' OnPropertyChanged.
                If _DtMiseEnFact <> dtMiseFact Then
                    OnPropertyChanging(NameOf(DateMiseFacturation), NameOf(EstMiseFacturation), NameOf(AdhesionPrelevement))
                    _DtMiseEnFact = dtMiseFact
                    OnPropertyChanged(NameOf(DateMiseFacturation), NameOf(EstMiseFacturation))
                    OnPropertyChangedWithKeepDatastate(NameOf(AdhesionPrelevement))
                End If
                If _DtLimitePaiement <> dtLimite Then
                    OnPropertyChanging(NameOf(DateLimitePaiement), NameOf(EstHorsLimite))
                    _DtLimitePaiement = dtLimite
                    OnPropertyChanged(NameOf(DateLimitePaiement), NameOf(EstHorsLimite))
                End If
                ' Object.Equals accepts Nothing on either side. Nothing and an empty string count
                ' as different here, so switching between them still raises the notifications.
                If Not Object.Equals(_OctagriUserCreation, octUserCreation) Then
                    OnPropertyChanging(NameOf(OctagriUserCreation))
                    _OctagriUserCreation = octUserCreation
                    OnPropertyChanged(NameOf(OctagriUserCreation))
                End If

                ' Mise � jour de la mise en facturation des articles
                MajMiseFacturationArticles(dtMiseFact, octCleRdo, pCvo)
                ' Calcul des totaux
                RecalculTotaux()

                ' Article keys and totals are refreshed even when none of the three fields
                ' changed, so calling again with the same values still reapplies the RDO key to
                ' every article.
                Return True

            End If

        End Function

        ''' <summary>
        ''' An empty or Nothing key clears the RDO key on every article. Otherwise each article
        ''' receives the key, with the CVO suffix appended for CVO articles once the billing date
        ''' reaches the Qualiac start date. For example, key "K" with suffix "S" gives "KS" on such
        ''' articles and "K" on the others.
        ''' </summary>
        Private Sub MajMiseFacturationArticles(dtMiseFact As DateOnly, octCleRdo As String, pCvo As ParamCvo)

            If String.IsNullOrEmpty(octCleRdo) Then
                ' La facture n'est pas mise en facturation
                ' La cl� des articles est vid�e
                For Each art In Articles
                    art.OctagriCleRdo = String.Empty
                Next

            Else
                Dim strErrMsg As String

                ' Affectation de la cl� Octagri des articles
                ' En pr�sence de CIE, il y a un traitement diff�rent
                If HasCvo Then
                    ' The CVO parameters are only checked when the invoice itself has CVO. Any gap
                    ' throws instead of returning False, because the key cannot be built without
                    ' the suffix and start date.
                    strErrMsg = "Facture n�{0}  : ".ToFormatInvariant(IdFacture)

                    If pCvo Is Nothing Then
                        Throw New InvalidOperationException(strErrMsg & "Pour cette facture avec CIE, les param�tres g�n�raux de CIE doivent �tre d�finis.")

                    ElseIf String.IsNullOrEmpty(pCvo.SuffixeFactCie) Then
                        Throw New InvalidOperationException(strErrMsg & "Pour cette facture avec CIE, le suffixe de la cl� RDO lorsqu'il y a de la CIE n'a pas �t� d�fini dans les param�tres g�n�raux.")

                    ElseIf pCvo.DateDebutQualiac = DateOnly.MinValue Then
                        Throw New InvalidOperationException(strErrMsg & "Pour cette facture avec CIE, la date de d�marrage de Qualiac lorsqu'il y a de la CIE n'a pas �t� d�finie dans les param�tres g�n�raux.")

                    End If
                End If

                For Each art In Articles
                    ' AndAlso keeps pCvo from being read for articles without CVO. The date test
                    ' is inclusive, so billing exactly on DateDebutQualiac already takes the
                    ' suffix.
                    If art.HasCvo AndAlso dtMiseFact >= pCvo.DateDebutQualiac Then
                        ' si article avec CIE et facture mise en facturation en Qualiac
                        art.OctagriCleRdo = octCleRdo & pCvo.SuffixeFactCie
                    Else
                        ' si article sans CIE ou facture non mise en facturation en Qualiac
                        art.OctagriCleRdo = octCleRdo
                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' Builds the key as prefix, tiers text with all spaces removed, creation date as yyyyMMdd
        ''' and creation time as HHmmss, joined by underscores. For example, prefix "P" and tiers "A
        ''' B" give "P_AB_" followed by the date, "_" and the time. It throws when the organisation
        ''' has no Octagri service prefix.
        ''' </summary>
        Private Function DetermineOctagriCleRdo() As String

            Dim strErrMsg As String = "Facture n�{0}  : ".ToFormatInvariant(IdFacture)

            If (String.IsNullOrEmpty(Organisme.PrefixeServiceOctagri)) Then
                Throw New InvalidOperationException(strErrMsg & "Pour l'organisme '{0}', aucun prefixe de service OCTAGRI n'est param�tr�.".ToFormatInvariant(Organisme.IdOrganisme))
            End If

            Return "{0}_{1}_{2}_{3}".ToFormatInvariant(Organisme.PrefixeServiceOctagri, Tiers.ToString().Replace(" ", ""), DateCreationWithTime.ToString("yyyyMMdd"), DateCreationWithTime.ToString("HHmmss"))

        End Function

        ''' <summary>
        ''' Looks up the creating user under a fixed domain prefix followed by UserCreation and
        ''' returns that user's Octagri identifier. It throws when the user cannot be loaded or has
        ''' no identifier, so it never returns an empty value.
        ''' </summary>
        Private Function DetermineOctagriUserCreation() As String

            Dim strErrMsg As String = "Facture n�{0}  : ".ToFormatInvariant(IdFacture)
            Dim registeredUser As LordarenProgs.Security.RegisteredUser

            registeredUser = LordarenProgs.Security.RegisteredUser.GetUser("TELLARIO\" & UserCreation)
            If registeredUser Is Nothing Then
                Throw New InvalidOperationException(strErrMsg & "Impossible de charger les informations de l'utilisateur '{0}' qui a cr�� cette facture.".ToFormatInvariant(UserCreation))

            ElseIf String.IsNullOrEmpty(registeredUser.IdentifiantOctagri) Then
                Throw New InvalidOperationException(strErrMsg & "Aucun identifiant Octagri n'est d�fini au niveau de l'utilisateur '{0} (ID : {1})' qui a cr�� cette facture.".ToFormatInvariant(UserCreation, registeredUser.IdUser))

            Else
                Return registeredUser.IdentifiantOctagri

            End If

        End Function

        ''' <summary>
        ''' Delegates to MettrePrelevementAuto with this invoice to satisfy the IFactureEntity
        ''' contract.
        ''' </summary>
        Public Function DeterminerPrelevementAuto() As Boolean Implements IFactureEntity.DeterminerPrelevementAuto
            Return MettrePrelevementAuto(Me)
        End Function

        ''' <summary>
        ''' A request whose TypeFacture differs from the invoice's returns False without any
        ''' message, unlike the other refusals in this file, so callers must handle that case
        ''' themselves.
        ''' </summary>
        Public Function DemanderFacturationCA67(demFact As DemandeFacturation, pCvo As ParamCvo) As Boolean

            ArgumentNullException.ThrowIfNull(demFact, NameOf(demFact))

            If _TypeFacture <> demFact.TypeFacture Then
                Return False
            Else
                Return MajDemandeFacturation(demFact.IdDemandeFacturation, TypeMajDemFact.Creation, pCvo)
            End If

        End Function

        ''' <summary>
        ''' Passes 0 as the request code and no CVO parameters. The Annulation path of
        ''' MajDemandeFacturation only reaches MettreFacturation indirectly through
        ''' OterMiseFacturation.
        ''' </summary>
        Public Function OterDemandeFacturationCA67() As Boolean

            Return MajDemandeFacturation(0, TypeMajDemFact.Annulation, Nothing)

        End Function

        ''' <summary>
        ''' Cancelling is refused when the invoice has a title or Octagri orders. Creating is
        ''' refused when there are no articles, when the invoice is cancelled, or when it is a
        ''' contribution complement that is not yet in billing. Only after these checks does it set
        ''' dates, store the request code and recompute the status.
        ''' </summary>
        Private Function MajDemandeFacturation(cdDemFacturation As Integer, maj As TypeMajDemFact, pCvo As ParamCvo) As Boolean

            Dim dtMiseFact As DateOnly
            Dim dtLimite As DateOnly

            If maj = TypeMajDemFact.Annulation Then
                If Not HasTitre Then
                    If Not HasCommandesOctagri Then
                    Else
                        Dim strMessage As String = "Facture - Donn�e non modifiable [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                        UICtl.UserMessage.MessageCritical(strMessage, "La demande de facturation ne peut �tre supprim�e car la facture poss�de un commande Octagri.")
                        Return False
                    End If
                Else
                    Dim strMessage As String = "Facture - Donn�e non modifiable [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "La demande de facturation ne peut �tre supprim�e car la facture poss�de un titre.")
                    Return False
                End If
            Else

                If NombreArticles <> 0 Then
                    If Not Annule Then
                        ' Passes when the invoice is not a contribution complement or is already
                        ' in billing. Only an unbilled complement falls to the Else branch.
                        If Not HasComplementCotisation Or EstMiseFacturation Then
                        Else
                            Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                            UICtl.UserMessage.MessageCritical(strMessage, "La demande de facturation ne peut �tre rattach�e � cette cotisation car elle n'est pas mise en facturation.")
                            Return False
                        End If
                    Else
                        Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                        UICtl.UserMessage.MessageCritical(strMessage, "La demande de facturation ne peut �tre rattach�e � cette facture car elle est annul�e.")
                        Return False
                    End If
                Else
                    Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "La demande de facturation ne peut �tre rattach�e � cette facture car elle ne poss�de aucun article.")
                    Return False
                End If

            End If

            ' Gestion de la mise en facturation
            If maj = TypeMajDemFact.Creation AndAlso Not HasComplementCotisation Then
                ' La facture n'est pas li�e � une cotisation
                dtMiseFact = Xthd.DateOnlyHelper.Now
                ' Type "P" gets a two-month payment deadline and every other type gets one month.
                ' AddMonths clamps to the month's last day, so billing on the 31st gives the 30th
                ' or the end of February when the target month is shorter.
                If _TypeFacture = "P" Then
                    dtLimite = DateOnly.FromDateTime(Date.Now.AddMonths(2))
                Else
                    dtLimite = DateOnly.FromDateTime(Date.Now.AddMonths(1))
                End If
                ' Mise en facturation
                MettreFacturation(dtMiseFact, dtLimite, pCvo)
            End If

            ' Rattachement LDC
            If _CdDemFacturation <> cdDemFacturation Then
                ' The property name is passed as a literal here. _Loaded_DemandeFacturation is
                ' cleared so the cached request no longer counts as loaded for the new code.
                OnPropertyChanging("CodeDemandeFacturation")
                _CdDemFacturation = cdDemFacturation
                _Loaded_DemandeFacturation = False
                OnPropertyChanged("CodeDemandeFacturation")
            End If

            ' A contribution complement keeps its billing date when its request is removed. Only
            ' other invoices are taken out of billing, and this happens after the request code has
            ' been cleared.
            If maj = TypeMajDemFact.Annulation AndAlso HasComplementCotisation = False Then
                ' Niveau facture
                ' Annulation d'une demande de facturation d'une 'ligne non cotisation'
                OterMiseFacturation()
            End If

            ' Status is recomputed after every accepted call, even when the request code did not
            ' change.
            _stats.DetermineStatut(Me)
            Return True

        End Function

        ''' <summary>
        ''' The order within the lot is only stored when the lot itself changes; see
        ''' MajRattachementLotPaiements.
        ''' </summary>
        Public Function RattacherLotPaiements(lot As LotPaiements, ordreDansLot As Short) As Boolean

            ArgumentNullException.ThrowIfNull(lot, NameOf(lot))

            Return MajRattachementLotPaiements(lot, ordreDansLot)

        End Function

        ''' <summary>
        ''' Detaching passes Nothing and order 0, which skips all validation, so detaching is never
        ''' refused.
        ''' </summary>
        Public Function OterRattachementLotPaiements() As Boolean

            Return MajRattachementLotPaiements(Nothing, 0)

        End Function

        ''' <summary>
        ''' Attaching requires a receipt with articles that is not cancelled and not a contribution
        ''' complement. When detaching, the code, the cached lot and the order are reset together.
        ''' The lot is marked loaded in both cases so the cached value, including Nothing, is taken
        ''' as current.
        ''' </summary>
        Private Function MajRattachementLotPaiements(lot As LotPaiements, ordreDansLot As Short) As Boolean

            If lot IsNot Nothing Then
                ' The empty Then branch is the accepted case; only a non-receipt is refused here.
                If EstRecu Then
                Else
                    Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "Ce facture ne peut �tre mise en lot de paiement car il ne s'agit pas d'un re�u.")
                    Return False
                End If
                If NombreArticles = 0 Then
                    Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "Ce re�u ne peut �tre mis en lot de paiement car il ne poss�de aucun article.")
                    Return False
                End If
                If Annule Then
                    Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "Ce re�u ne peut �tre mis en lot de paiement car il est annul�.")
                    Return False
                End If
                If HasComplementCotisation Then
                    Dim strMessage As String = "Facture - Donn�e incoh�rente [ID: {0}]".ToFormatInvariant(IdFacture.ToNumberInvariantString)
                    UICtl.UserMessage.MessageCritical(strMessage, "Ce re�u ne peut �tre mis en lot de paiement car il s'agit d'une cotisation.")
                    Return False
                End If
            End If

            If lot Is Nothing Then
                If _CdLotPaiements <> 0 Then
                    OnPropertyChanging(NameOf(CodeLotPaiements),
                                       NameOf(LotPaiements), NameOf(OrdreLotPaiements))
                    _CdLotPaiements = 0
                    _LotPaiements = Nothing
                    _OrdreLotPaiements = 0
                    _Loaded_LotPaiements = True
                    OnPropertyChanged(NameOf(CodeLotPaiements),
                                      NameOf(LotPaiements), NameOf(OrdreLotPaiements))
                End If
            Else
                ' Only the lot id is compared, so re-attaching to the same lot with a different
                ' ordreDansLot leaves the stored order and the notifications untouched.
                If _CdLotPaiements <> lot.IdLotPaiements Then
                    OnPropertyChanging(NameOf(CodeLotPaiements),
                                       NameOf(LotPaiements), NameOf(OrdreLotPaiements))
                    _LotPaiements = lot
                    _CdLotPaiements = lot.IdLotPaiements
                    _OrdreLotPaiements = ordreDansLot
                    _Loaded_LotPaiements = True
                    OnPropertyChanged(NameOf(CodeLotPaiements),
                                      NameOf(LotPaiements), NameOf(OrdreLotPaiements))
                End If
            End If

            ' The status is recomputed even when nothing changed.
            _stats.DetermineStatut(Me)
            Return True

        End Function

        ''' <summary>
        ''' Returns False without touching the invoice when the order or its year, tiers,
        ''' organisation or article list is missing. Otherwise it copies header, address and
        ''' cancellation data from the order, replaces all articles and payments, and sets or
        ''' removes billing depending on the invoice type.
        ''' </summary>
        Friend Function LoadFactureFromCommande(cde As Commande) As Boolean

            If cde Is Nothing Then
                Return False
            End If
            If cde.Annee Is Nothing Then
                Return False
            End If
            If cde.Tiers Is Nothing Then
                Return False
            End If
            If cde.Organisme Is Nothing Then
                Return False
            End If
            If cde.Articles Is Nothing Then
                Return False
            End If

            ' List change events and stats saving stay locked while lines and payments are
            ' rebuilt, and are unlocked before the final totals. An exception thrown in between
            ' still unlocks them.
            Dim varLockArticles As Guid = Articles.LockListChangedEvent
            ' Each lock returns a Guid token that must be given back to the matching Unlock call
            ' in the Finally block.
            Dim varLockPaiement As Guid = Paiements.LockListChangedEvent
            Dim varLockStatsSaving As Guid = _stats.LockStatsSaving
            Try

                Me.NumeroTiers = cde.NumeroTiers
                Me.Prestation = cde.Prestation
                Me.Annee = cde.Annee
                With cde.Tiers
                    Me.Destinataire1 = .Destinataire1
                    Me.Destinataire2 = .Destinataire2
                    Me.ComplementAdresse = .ComplementAdresse
                    Me.AdresseVoie = .AdresseVoie
                    Me.DistributionSpeciale = .DistributionSpeciale
                    Me.CodePostal = .CodePostal
                    Me.Commune = .Commune
                    Me.Pays = .Pays
                End With
                Me.Annule = cde.FactureAnnule
                Me.DateAnnulation = cde.FactureDateAnnulation
                Me.UserAnnulation = cde.FactureUserAnnulation
                Me.MotifAnnulation = cde.FactureMotifAnnulation
                Me.Organisme = cde.Organisme
                ' "C" marks the invoice as created from an order.
                Me.OrigineCreation = "C"
                Me.SetDateValeur(cde.DateValeur)
                Me.TypeFacture = cde.TypeFacture
                Me.AnneeMoisCL = cde.AnneeMoisCL
                Me.SecteurCL = cde.SecteurCL
                Me.Observations = cde.Commentaire
                Me.DateRealisationPrestation = cde.DateRealisationPrestation
                Me.TauxRemise = cde.TauxRemise

                ' Only the order code is stored; clearing the loaded flag makes the Commande
                ' property no longer count the cached order as current.
                _CdCommande = cde.IdCommande
                _Loaded_Commande = False

                ' DeleteOnListRemove is set before Clear so the existing lines and payments are
                ' removed through the list's delete handling, not just dropped from memory.
                Articles.DeleteOnListRemove() = True
                Articles.Clear()
                Paiements.DeleteOnListRemove() = True
                Paiements.Clear()
                ' An invoice with no id yet (IdFacture equal to 0, since Nothing is 0 for an
                ' Integer) gives its new lines and payment the code -1.
                Dim idFactureUpdated As Integer = -1
                If Me.IdFacture <> Nothing Then
                    idFactureUpdated = Me.IdFacture
                End If
                For Each art In cde.Articles
                    ' Order lines with a zero quantity are skipped, so the invoice can end up with
                    ' fewer articles than the order.
                    If art.NombreElement <> 0 Then
                        Dim facArt As Article
                        facArt = New Article()
                        facArt.CodeFacture = idFactureUpdated
                        facArt.NombreElement = art.NombreElement
                        facArt.TarifArticle = art.TarifArticle
                        facArt.Observations = art.Observations
                        facArt.TauxRemise = art.TauxRemise
                        Articles.Add(facArt)
                    End If
                Next

                ' For types "R" and "G", totals are computed first so MontantTotal is available
                ' for the automatic payment. The invoice is put into billing at the order's value
                ' date, and one automatic payment for the full total is added. That payment uses
                ' the order's payment type for "R" and "X" for "G".
                If cde.TypeFacture = "R" Or cde.TypeFacture = "G" Then
                    ' R�cup�re les articles de la commande et cr�e le paiement correspondant au r�glement direct
                    Me.RecalculTotaux()
                    ' les montants saisis sur la commande n'ont pas vocation � alimenter le montant du paiement
                    Me.MettreFacturation(cde.DateValeur, Nothing, Nothing)
                    Dim paie As Paiement
                    paie = New Paiement()
                    paie.CodeFacture = idFactureUpdated
                    paie.DatePaiement = cde.DateValeur
                    paie.MontantPaye = Me.MontantTotal
                    paie.CodeTypePaiement = If(cde.TypeFacture = "R", cde.TypePaiement, "X")
                    paie.Detail = cde.DetailPaiement
                    paie.EstAutomatique = True
                    paie.Origine = "SERV"
                    Paiements.Add(paie)
                Else
                    ' si facture personnalis�e -> Pas de r�glement direct
                    If Not Me.HasDemandeFacturation Then
                        Me.OterMiseFacturation()
                    End If
                End If

            Finally
                ' Runs even when an exception is thrown, so the lists and stats saving are never
                ' left locked.
                Articles.UnlockListChangedEvent(varLockArticles)
                Paiements.UnlockListChangedEvent(varLockPaiement)
                _stats.UnlockStatsSaving(varLockStatsSaving)
            End Try

            ' Totals are recomputed after unlocking so the final values go through the normal
            ' change events and stats saving.
            Me.RecalculTotaux()

            Return True

        End Function
        '
#End Region
        '

    End Class

End Namespace
