' Recomputes an invoice's summary figures and derives a two-letter status code from them, then
' saves the figures when they differ from the last saved values. Evaluate resets every
' accumulator, sums the active articles, reductions and payments, works out the remaining amount,
' and then calls DetermineStatut, CheckIfDirty and CheckSave in that order. DetermineStatut can
' also be called on its own, and it then runs the dirty check and the save itself. Re-entry flags
' keep each routine from running inside itself. A Guid taken with LockStatsSaving holds off saving
' until UnlockStatsSaving receives the same Guid.
#Region "Imports"

#End Region

Namespace Objets
    Partial Public Class Facture
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
        Implements GallaTor.UI.Core.ITiersInformation,
                   GallaTor.Objets.Core.ICopyable(Of Facture), GallaTor.Objets.Core.IUpdatableAdresse,
                   IFactureEntity,
                   IElementBordereauAtm

#Region "Types"
        ''' <summary>
        ''' Statistiques sur la facture
        ''' </summary>
        ''' <remarks></remarks>
        Partial Private NotInheritable Class StatsFacture
            Inherits GallaTor.Objets.Core.SerializablePropertyTrackingObject

#Region "Variables"
            '-----------------------------------------
            '-----------------------------------------
#End Region 'Variables

#Region "Functions & Subs"
            ''' <summary>
            ''' Rebuilds every statistic from scratch on each call, so the result never depends on
            ''' earlier values, only on the invoice's current active collections and the saved
            ''' adjustment amount.
            ''' </summary>
            Public Sub Evaluate(fact As Facture)
                ' A call made while an evaluation is already running does nothing, so a nested
                ' request cannot restart the sums halfway through.
                If Not Me._Evaluate_EnCours Then
                    Me._Evaluate_EnCours = True
                    Try

                        ' While the invoice is saving its data, nothing is recalculated and the
                        ' guard flag is simply cleared.
                        If Not fact.IsDataSaving Then
                            Dim myLock As Guid

                            ArgumentNullException.ThrowIfNull(fact)

                            ' The Changing notifications for all the figures are raised here,
                            ' before any field is touched, and are matched by the Changed
                            ' notifications raised once the figures are final.
                            Me.OnPropertyChanging("GroupesTva",
                                                  "Brut",
                                                  "Remise",
                                                  "Net",
                                                  "MontantTotal",
                                                  "AjustementSuiteTitre",
                                                  "TotalPaye",
                                                  "RestePayer",
                                                  "NombreArticles",
                                                  "NombrePaiements",
                                                  "DerniereDatePaiement",
                                                  "Diminution",
                                                  "Total")
                            'Brut, Remise, Net
                            Me._Brut = New Montant       'ça arrive que _Brut soit à nothing (protection)
                            ' Fresh zero amounts replace the previous ones so that the loops below
                            ' accumulate from zero.
                            Me._Remise = New Montant
                            Me._Net = New Montant
                            'MontantTotal
                            Me._MontantTotal = 0
                            'Total payé
                            Me._TotalPaye = 0
                            'Reste à payer
                            Me._ResteAPayer = 0
                            'NombreArticles
                            Me._NbArticles = 0
                            'NombrePaiements
                            Me._NbPaiements = 0
                            'DerniereDatePaiement
                            Me._DerniereDatePaiement = Nothing
                            'Diminution
                            Me._Diminution = New Montant
                            'Total
                            Me._Total = New Montant

                            If fact.Articles IsNot Nothing Then
                                ' List-changed events are suspended while the items are walked.
                                ' The returned Guid is the key that must be handed back to unlock
                                ' them.
                                myLock = fact.Articles.LockListChangedEvent()
                                ' Only ActiveItems are counted. Each article first receives the
                                ' invoice's creation date and type, and only then are its amounts
                                ' read.
                                For Each art As Article In fact.Articles.ActiveItems
                                    art.SetParentElements(fact.DateCreation, fact.TypeFacture)

                                    'Brut, Remise, Net
                                    Me._Brut += art.Brut
                                    ' The Brut, Remise and Net amounts are accumulated separately
                                    ' with the Montant addition operator, and NombreArticles
                                    ' counts the active lines.
                                    Me._Remise += art.Remise
                                    Me._Net += art.Net

                                    'NombreArticles
                                    Me._NbArticles += 1
                                Next
                                fact.Articles.UnlockListChangedEvent(myLock)
                            End If


                            ' Reductions are summed the same way, by their Total, into a single
                            ' Diminution amount.
                            If fact.Diminutions IsNot Nothing Then
                                myLock = fact.Diminutions.LockListChangedEvent()
                                For Each dim1 As Diminution In fact.Diminutions.ActiveItems
                                    'Diminution
                                    Me._Diminution += dim1.Total
                                Next
                                ' After this step, Total is Net minus Diminution, and MontantTotal
                                ' is Total.Ttc plus the saved adjustment amount. For example, a
                                ' Total TTC of 100 with an adjustment of 5 gives a MontantTotal of
                                ' 105.
                                fact.Diminutions.UnlockListChangedEvent(myLock)
                            End If

                            'Total
                            Me._Total = Me._Net - Me._Diminution

                            'MontantTotal
                            Me._MontantTotal = Me._Total.Ttc + Me._DbAjustementSuiteTitre

                            'Total payé
                            'NombrePaiements
                            'DerniereDatePaiement
                            '06/09/2021 => On oublie totalement les report d'avoir
                            If fact.Paiements IsNot Nothing Then
                                myLock = fact.Paiements.LockListChangedEvent()
                                For Each pai As Paiement In fact.Paiements.ActiveItems
                                    ' A payment with an incident, or one that is itself a
                                    ' reduction payment, adds nothing to the amount paid, the
                                    ' payment count or the last payment date.
                                    If Not pai.HasIncidentPaiement AndAlso Not pai.IsPaiementDiminution Then
                                        'Total payé
                                        Me._TotalPaye += pai.MontantPaye

                                        'NombrePaiements
                                        Me._NbPaiements += 1

                                        'DateDernierePaiement
                                        If Me._DerniereDatePaiement = Nothing Then
                                            ' The first payment that is counted sets the date,
                                            ' because no date has been recorded yet.
                                            Me._DerniereDatePaiement = pai.DatePaiement
                                        ElseIf Me._DerniereDatePaiement < pai.DatePaiement Then
                                            ' After that, only a later payment date replaces the
                                            ' stored one, so the field ends up holding the most
                                            ' recent counted payment.
                                            Me._DerniereDatePaiement = pai.DatePaiement
                                        End If

                                    End If
                                Next
                                fact.Paiements.UnlockListChangedEvent(myLock)
                            End If

                            'Reste à payer
                            If fact.ModeArrondiArticle = Objets.ModeArrondiArticle.Arrondi Then
                                ' In rounding mode both amounts are rounded to cents before the
                                ' subtraction, and Math.Round rounds a midpoint to the even cent.
                                ' A MontantTotal of 105.004 with 105.00 paid gives 105.00 - 105.00
                                ' = 0, so the invoice counts as settled in DetermineStatut.
                                Me._ResteAPayer = Math.Round(Me._MontantTotal, 2) - Math.Round(Me._TotalPaye, 2)
                            Else
                                ' Without rounding, the raw difference is kept. In the same case
                                ' 0.004 remains, and the invoice is not treated as settled.
                                Me._ResteAPayer = Me._MontantTotal - Me._TotalPaye
                            End If


                            'Statut
                            Me.DetermineStatut(fact)

                            ' The dirty check must run before CheckSave, which saves only when the
                            ' figures are dirty. DetermineStatut skipped both steps above because
                            ' the evaluation flag was still set.
                            Me.CheckIfDirty()
                            Me.CheckSave(fact)

                            ' The flag is cleared before the Changed notifications are raised, so
                            ' a handler that calls Evaluate again gets a full recalculation
                            ' instead of being ignored.
                            Me._Evaluate_EnCours = False
                            Me.OnPropertyChanged("GroupesTva",
                                                 "Brut",
                                                 "Remise",
                                                 "Net",
                                                 "MontantTotal",
                                                 "AjustementSuiteTitre",
                                                 "TotalPaye",
                                                 "RestePayer",
                                                 "NombreArticles",
                                                 "NombrePaiements",
                                                 "DerniereDatePaiement",
                                                 "Diminution",
                                                 "Total")
                        Else
                            ' This is the saving case: no figures change and no notifications are
                            ' raised.
                            Me._Evaluate_EnCours = False
                        End If
                    Catch
                        ' The flag is cleared on failure so that later calls are not blocked for
                        ' good, and the exception is rethrown unchanged.
                        Me._Evaluate_EnCours = False
                        Throw
                    End Try
                End If
            End Sub


            ''' <summary>
            ''' Détermine le statut de la facture
            ''' </summary>
            ''' <param name="fact"></param>
            ''' <remarks></remarks>
            Public Sub DetermineStatut(fact As Facture)
                ' Like Evaluate, this does nothing when it is called while it is already running.
                If Not Me._DetermineStatut_EnCours Then
                    Me._DetermineStatut_EnCours = True

                    Dim myStatut As String
                    Dim hasTotalPaye As Boolean
                    Dim resteNul As Boolean
                    Dim estHorsLimite As Boolean

                    ArgumentNullException.ThrowIfNull(fact)

                    estHorsLimite = fact.EstHorsLimite

                    ' The branches are checked in order and the first match wins. Cancellation
                    ' wins over everything, then an invoice with no article lines, then a zero net
                    ' TTC, then an invoice not yet put into billing, then the OCTAGRI case. The
                    ' net TTC here is the invoice's own Net, not the figure accumulated in these
                    ' statistics.
                    If fact.Annule Then
                        'Facture annulée
                        myStatut = "AN"
                    ElseIf fact.Articles.Count = 0 Then
                        'La facture ne comprend aucune ligne d'article
                        '=> Si présence d'une CVO retirée => Cette facture pourrait rester vide
                        If fact.HasCvoRetiree Then
                            ' An empty invoice gets AC when it has a withdrawn CVO, and NV
                            ' otherwise.
                            myStatut = "AC"
                        Else
                            myStatut = "NV"
                        End If
                    ElseIf fact.Net.Ttc = 0 Then
                        'Court-circuit quand 0
                        myStatut = "PG"
                    ElseIf fact.DateMiseFacturation = Nothing Then
                        'Facture non mise en facturation
                        myStatut = "AF"
                    ElseIf fact.EstOctagri And Not fact.HasCommandesOctagri Then
                        'Facture OCTAGRI (hors web service)
                        If Not fact.ArticlesHasCleRdoOctagri Then
                            ' An OCTAGRI invoice without web-service orders stays AO until its
                            ' articles carry the RDO key.
                            myStatut = "AO"
                        Else
                            ' XO applies only when a billing request exists and that request has a
                            ' transmission. Any other case stays AO.
                            If fact.HasDemandeFacturation AndAlso fact.DemandeFacturation.HasTransmission Then
                                myStatut = "XO"     '26/09/2023 => Le montant total est transmis mais la demande de facturation est toujours existante
                            Else
                                myStatut = "AO"
                            End If
                        End If
                    Else
                        ' Both values come from the last run of Evaluate. When this method is
                        ' called on its own, they may predate any change to the collections.
                        resteNul = Me._ResteAPayer = 0
                        hasTotalPaye = Me._TotalPaye > 0

                        ' A transferred CVO debt takes priority over the direct-debit and title
                        ' cases: DP when nothing remains to pay, DT otherwise.
                        If fact.HasDetteCvoTransfereAtm Then    '24/09/2024 => Cas montant dérisoire transféré
                            If resteNul Then
                                myStatut = "DP"             'Montant payé par le tiers (soldé avec un transfert atm)
                            Else
                                myStatut = "DT"             'Dette transférée
                            End If
                        Else
                            ' For a direct debit, PA means nothing remains. Otherwise a payment
                            ' incident gives PX or PJ, and no incident gives PR or PT, the first
                            ' of each pair being used when an accounting reminder exists.
                            If fact.EstPrelevement Then
                                If resteNul Then
                                    myStatut = "PA"
                                ElseIf fact.HasIncidentPaiement Then
                                    If fact.HasRelanceCompta Then
                                        myStatut = "PX"
                                    Else
                                        myStatut = "PJ"
                                    End If
                                Else
                                    If fact.HasRelanceCompta Then
                                        myStatut = "PR"
                                    Else
                                        myStatut = "PT"
                                    End If
                                End If
                            ElseIf fact.HasTitre Then
                                'Présence d'un avis de paiement ou d'un titre
                                If resteNul Then
                                    ' The title branch mirrors the direct-debit one for the
                                    ' settled and incident cases, with CX and CJ in place of PX
                                    ' and PJ.
                                    myStatut = "PA"
                                ElseIf fact.HasIncidentPaiement Then
                                    If fact.HasRelanceCompta Then
                                        myStatut = "CX"
                                    Else
                                        myStatut = "CJ"
                                    End If
                                Else
                                    ' With no incident, the code depends on the reminder and on
                                    ' whether anything has been paid. For example, 40 paid out of
                                    ' 100 with no reminder gives TP, and nothing paid with a
                                    ' reminder gives TR.
                                    If fact.HasRelanceCompta Then
                                        If hasTotalPaye Then
                                            myStatut = "TL"
                                        Else
                                            myStatut = "TR"
                                        End If
                                    Else
                                        If hasTotalPaye Then
                                            myStatut = "TP"
                                        Else
                                            myStatut = "TI"
                                        End If
                                    End If
                                End If
                            Else
                                ' The Count check guarantees that index 0 exists before
                                ' Paiements(0) is read below. Any other arrangement of payments
                                ' and reductions falls to the default AT.
                                If fact.HasPaiementsWithoutDiminutions AndAlso fact.Paiements.Count = 1 Then
                                    'Présence d'un seul paiement et aucune diminution 
                                    If fact.Paiements(0).HasValidation Then
                                        ' A validated payment gives PA once it has been paid, and
                                        ' VA while it is only validated.
                                        If fact.Paiements(0).HasPaiement Then
                                            myStatut = "PA"
                                        Else
                                            myStatut = "VA"
                                        End If
                                    Else
                                        ' An unvalidated single payment gives PA only when nothing
                                        ' remains to pay, and PP otherwise.
                                        If resteNul Then
                                            myStatut = "PA"
                                        Else
                                            myStatut = "PP"
                                        End If
                                    End If
                                Else
                                    'Statut par défaut !
                                    '=> Les diminutions des sous-produits ne sont pas créés donc peut-être promis ...
                                    myStatut = "AT"
                                End If
                            End If
                        End If

                    End If

                    ' The status object is rebuilt on every call, even when the code itself is
                    ' unchanged, so its out-of-limit flag always follows the invoice.
                    Me._StatutFacture = New StatutFacture(myStatut, fact.EstHorsLimite)
                    ' Notifications for the status-related properties are raised only when the
                    ' code actually changes.
                    If myStatut <> Me._Statut Then
                        Me.OnPropertyChanging("Statut",
                                              "Etat",
                                              "LibelleStatutCourt",
                                              "LibelleStatutLong",
                                              "EstImpaye")
                        Me._Statut = myStatut
                        Me.OnPropertyChanged("Statut",
                                             "Etat",
                                             "LibelleStatutCourt",
                                             "LibelleStatutLong",
                                             "EstImpaye")
                    End If

                    ' When this method runs inside Evaluate, the dirty check and the save are left
                    ' to Evaluate, so they happen once, after all the figures are final.
                    Me._DetermineStatut_EnCours = False
                    If Not Me._Evaluate_EnCours Then
                        Me.CheckIfDirty()
                        Me.CheckSave(fact)
                    End If

                End If              'Not Me._DetermineStatut_EnCours

            End Sub

            ''' <summary>
            ''' Compares each current figure with the copy saved after the last successful save, and
            ''' any single difference marks the statistics dirty. MontantTotal and
            ''' AjustementSuiteTitre are not part of the comparison.
            ''' </summary>
            Private Sub CheckIfDirty()
                Dim isDirty As Boolean
                If Me.Statut = Me._DbStatut AndAlso
                   Me.Brut = Me._DbBrut AndAlso
                   Me.Remise = Me._DbRemise AndAlso
                   Me.Net = Me._DbNet AndAlso
                   Me.TotalPaye = Me._DbTotalPaye AndAlso
                   Me.RestePayer = Me._DbResteAPayer AndAlso
                   Me.NombreArticles = Me._DbNbArticles AndAlso
                   Me.NombrePaiements = Me._DbNbPaiements AndAlso
                   Me.DerniereDatePaiement = Me._DbDerniereDatePaiement AndAlso
                   Me.Diminution = Me._DbDiminution AndAlso
                   Me.Total = Me._DbTotal Then

                    isDirty = False
                Else
                    isDirty = True
                End If
                ' IsDirty notifications are raised only when the flag flips.
                If isDirty <> Me._IsDirty Then
                    Me.OnPropertyChanging("IsDirty")
                    Me._IsDirty = isDirty
                    Me.OnPropertyChanged("IsDirty")
                End If
            End Sub

            Private Sub CheckSave(fact As Facture)
                ' Saving requires three things: no saving lock held, an invoice identifier above
                ' zero and dirty figures. An invoice whose identifier is still 0 is never saved
                ' from here.
                If Me._SavingLock = Nothing AndAlso Me._IdFacture > 0 AndAlso Me._IsDirty Then
                    ' Nothing is saved unless Validate accepts the statistics for this invoice.
                    If Me.Validate(fact) Then
                        Dim args As New NeedSaveToDatabaseEventArgs

                        ' The actual write is left to whoever handles the event, which reports
                        ' success through SaveResult.
                        Me.OnNeedToSaveDatabase(args)
                        If args.SaveResult Then
                            ' The saved copies are refreshed only after a successful write. A
                            ' failed save leaves the figures dirty, so a later check tries again.
                            Me.MajDbValues()
                        End If
                    End If
                End If
            End Sub

            Private Sub MajDbValues()
                Me._DbStatut = Me.Statut
                Me._DbBrut = Me.Brut
                Me._DbRemise = Me.Remise
                Me._DbNet = Me.Net
                Me._DbTotalPaye = Me.TotalPaye
                Me._DbResteAPayer = Me.RestePayer
                Me._DbNbArticles = Me.NombreArticles
                Me._DbNbPaiements = Me.NombrePaiements
                Me._DbDerniereDatePaiement = Me.DerniereDatePaiement
                Me._DbDiminution = Me.Diminution
                Me._DbTotal = Me.Total

                ' MontantTotal is recomputed from the current Total and the saved adjustment,
                ' using the same formula as Evaluate.
                Me._MontantTotal = Me.Total.Ttc + Me._DbAjustementSuiteTitre

                ' The dirty flag is cleared here without any notification, unlike in CheckIfDirty.
                Me._IsDirty = False

            End Sub

            ''' <summary>
            ''' Only one lock can be held at a time. A second request gets an empty Guid, which the
            ''' caller must check before relying on the lock.
            ''' </summary>
            Public Function LockStatsSaving() As Guid
                If Me._SavingLock = Nothing Then
                    Me._SavingLock = Guid.NewGuid()
                    LockStatsSaving = Me._SavingLock
                Else
                    LockStatsSaving = Nothing
                End If
            End Function

            Public Sub UnlockStatsSaving(ByVal lock As Guid)
                ' Only the non-empty Guid that matches the held lock releases it, so the empty
                ' Guid returned by a refused lock request can never unlock someone else's lock.
                If lock <> Nothing AndAlso lock = Me._SavingLock Then
                    Me._SavingLock = Nothing
                End If
            End Sub
#End Region

        End Class

        Protected Friend Enum TypeDateFind
            First
            Last
        End Enum

        Private Enum TypeMajDemFact
            Creation
            Annulation
        End Enum
#End Region

    End Class
End Namespace
