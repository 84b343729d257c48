Imports GallaTor
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Core.Entities
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports Lordaren.Data
Imports Lordaren.Facturation.Data.CotisationUpdater
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.Facturation.Data
Imports Microsoft.Data.SqlClient

Namespace Objets
Partial Public Class Cotisation
    Inherits BaseLordarenUpdatableDataEntity
    Implements ITiersInformation, ICopyable(Of Cotisation)
    Implements IFactureEntity
    Implements IElementTransfertDetteAtm
    Implements IScinderCvo


#Region " PROPRIETES "


#Region " Cvo "

    ''' <summary>
    ''' Every C.V.O figure from here to EspeceDictionary is read through BilanCvo. They all change
    ''' together whenever that summary is replaced, for example by DependanceUpdateAfterAdding after
    ''' the invoice is saved.
    ''' </summary>
    Public ReadOnly Property HasCvo As Boolean
        Get
            Return Me.BilanCvo.HasCvo
        End Get
    End Property
    Public ReadOnly Property CvoBovin As MontantCvo
        Get
            Return Me.BilanCvo.CvoBovin
        End Get
    End Property
    Public ReadOnly Property CvoForfaitBovin As MontantCvo
        Get
            Return Me.BilanCvo.CvoForfaitBovin
        End Get
    End Property
    Public ReadOnly Property CvoOvin As MontantCvo
        Get
            Return Me.BilanCvo.CvoOvin
        End Get
    End Property
    Public ReadOnly Property CvoCaprin() As MontantCvo
        Get
            Return Me.BilanCvo.CvoCaprin
        End Get
    End Property
    ''' <summary>
    ''' Read from BilanCvo as its own figure. The code here does not add CvoOvin and CvoCaprin to
    ''' obtain it.
    ''' </summary>
    Public ReadOnly Property CvoOvinCaprin() As MontantCvo
        Get
            Return Me.BilanCvo.CvoOvinCaprin
        End Get
    End Property

    Public ReadOnly Property CvoForfaitOC As MontantCvo
        Get
            Return Me.BilanCvo.CvoForfaitOC
        End Get
    End Property

    Public ReadOnly Property CvoEquin As MontantCvo
        Get
            Return Me.BilanCvo.CvoEquin
        End Get

    End Property

    Public ReadOnly Property CvoVolaille As MontantCvo
        Get
            Return Me.BilanCvo.CvoVolaille
        End Get
    End Property
    ''' <summary>
    ''' CvoTotal feeds LibelleInfoMontantHorsCvo, which subtracts its Ttc from TotalTtc.
    ''' </summary>
    Public ReadOnly Property CvoTotal As MontantCvo
        Get
            Return Me.BilanCvo.CvoTotal
        End Get
    End Property

    ''' <summary>
    ''' The species count is whatever BilanCvo computes; nothing here filters or recounts it.
    ''' </summary>
    Public ReadOnly Property CvoNombreEspeces As Integer
        Get
            Return Me.BilanCvo.CvoNombreEspeces
        End Get
    End Property

    Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary
        Get
            Return Me.BilanCvo.EspeceDictionary
        End Get
    End Property

    Public ReadOnly Property HasCvoRetiree As Boolean
        Get
            ' Any nonzero code counts as a C.V.O withdrawal, whether or not the linked
            ' subscription can be loaded.
            Return Me.CodeCotisationTransfertAtm <> 0
        End Get
    End Property

    Public ReadOnly Property DateCvoRetiree As DateOnly
        Get
            ' Without a transfer, or when the transfer subscription cannot be loaded, this returns
            ' the default DateOnly value.
            If (Not Me.HasCvoRetiree) Then Return Nothing
            ' The transfer subscription decides between the real creation date and the default
            ' DateOnly value returned below.
            If (Me.CotisationTransfertAtm IsNot Nothing) Then
                Return Me.CotisationTransfertAtm.DateCreation
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gives one of three texts: empty without a withdrawal, a dated text when the transfer
    ''' subscription loads, and an undated text when it does not.
    ''' </summary>
    Public ReadOnly Property LibelleInfoCvoRetiree As String
        Get
            If (Not Me.HasCvoRetiree) Then Return String.Empty
            If (Me.CotisationTransfertAtm IsNot Nothing) Then
                ' The date comes from DateCvoRetiree, which reads the same transfer subscription's
                ' DateCreation, so the label and that property show the same day.
                Return "C.V.O retirée le {0}".ToFormatInvariant(Me.DateCvoRetiree.ToShortDateString)
            End If

            Return "C.V.O retirée"
        End Get
    End Property

    ''' <summary>
    ''' The amounts come from the transfer subscription's own C.V.O summary, not from this
    ''' subscription's BilanCvo.
    ''' </summary>
    Public ReadOnly Property LibelleInfoMontantCvoRetiree As String
        Get
            If (Not Me.HasCvoRetiree) Then
                Return String.Empty
            End If
            Dim bilanCvo = Me.CotisationTransfertAtm?.BilanCvo
            ' A withdrawal code whose subscription or summary cannot be loaded yields a marker
            ' text rather than an exception.
            If (bilanCvo Is Nothing) Then Return "## ERROR ##"
            ' Each amount is shown with two decimals. For example, HT 100, Tva 20 and Ttc 120 give
            ' "Montant C.V.O : 100.00 € HT + 20.00 € TVA = 120.00 € TTC", with the separators set
            ' by the formatting culture.
            Return "Montant C.V.O : {0:N2} € HT + {1:N2} € TVA = {2:N2} € TTC".ToFormat(bilanCvo.CvoTotal.HT, bilanCvo.CvoTotal.Tva,
                                                                                       bilanCvo.CvoTotal.Ttc)
        End Get
    End Property

#End Region

#Region " C.V.O Transférée à l'A.T.M "


    Public ReadOnly Property HasDetteCvoTransfereAtm As Boolean
        Get
            ' Any nonzero bordereau code counts as a debt transfer, even if the bordereau itself
            ' cannot be loaded.
            Return Me.CodeBordereauTransDetteAtm <> 0
        End Get
    End Property

    Public ReadOnly Property LibelleInfoTransfertDetteAtm As String
        Get
            If (Not Me.HasDetteCvoTransfereAtm) Then Return String.Empty
            ' When the bordereau cannot be loaded, the label is shown without its date.
            If (Me.BordereauTransDetteAtm IsNot Nothing) Then
                Return "C.V.O : Dette tranférée à l'A.T.M le {0}".ToFormatInvariant(Me.BordereauTransDetteAtm.DateCreation.ToShortDateString)
            End If

            Return "C.V.O : Dette tranférée à l'A.T.M"
        End Get
    End Property

#End Region

    Public ReadOnly Property Campagne As Annee
        Get
            Return Me._Annee
        End Get
    End Property


    Public ReadOnly Property CanScinderCvo As Boolean Implements IScinderCvo.CanScinderCvo
        Get
            ' True exactly when MotifRefusScinderCvo finds no reason to refuse.
            Return String.IsNullOrEmpty(Me.MotifRefusScinderCvo)
        End Get
    End Property

    Public ReadOnly Property MotifRefusScinderCvo As String Implements IScinderCvo.MotifRefusScinderCvo
        Get
            ' The checks run in order and the first matching reason is returned, so a subscription
            ' linked to ATMRU is refused on that ground even if it has no C.V.O.
            If (Me.CodeOrganisme = "ATMRU") Then Return "Cette cotisation à rattachée à 'ATM Rumninants'."
            ' HasCvo comes from BilanCvo, so a subscription whose summary holds no C.V.O is
            ' refused here.
            If (Not Me.HasCvo) Then Return "Cette cotisation n'a pas de CIE."
            ' A nonzero bordereau code refuses the split, whether or not the bordereau itself can
            ' be loaded.
            If (Me.HasDetteCvoTransfereAtm) Then Return "La CIE de cette cotisation a déjà été transférée à l'ATM."
            ' An unvalidated subscription is refused only for years up to 2022. From 2023 on,
            ' validation is not required.
            If (Me.CotisationValidee = False And Me.Annee <= 2022) Then Return "Cette cotisation n'étant pas validée, il n'est pas possible d'en retirer la CIE."
            ' A zero balance is tested before the partial-payment check, so a fully paid
            ' subscription gets this message and not the partial one.
            If (Me.FactureRestePayer = 0) Then Return "Cette cotisation étant totalement payée, il n'est pas possible d'en retirer la CIE."
            ' A split needs the invoice to be wholly unpaid. For example, with a total of 120.00
            ' and 120.00 still due, the split is allowed. With 80.00 still due, it is refused and
            ' the remaining 80.00 is shown in the message.
            If (Me.TotalTtc <> Me.FactureRestePayer) Then Return "Cette cotisation étant partiellement payée (reste {0:C2}), il n'est pas possible de retirer la CIE.".ToFormat(Me.FactureRestePayer)

            ' An empty string is what CanScinderCvo reads as permission to split.
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property LibelleInfoMontantHorsCvo As String Implements IScinderCvo.LibelleInfoMontantHorsCvo
        Get
            ' This subtracts the C.V.O total TTC from the subscription total. For example, 150.00
            ' - 30.00 gives 120.00.
            Dim montantCotisationHorsCvo As Decimal = Me.TotalTtc - Me.CvoTotal.Ttc
            ' The difference is computed before this check, so CvoTotal is read even for a
            ' subscription without C.V.O, and the result is then discarded.
            If (Not Me.HasCvo) Then
                Return String.Empty
            End If

            Return "Montant cotisation hors C.V.O : {0:N2} € TTC".ToFormatInvariant(montantCotisationHorsCvo)
        End Get
    End Property

#End Region


#Region " METHODES PUBLIQUES "

    ''' <summary>
    ''' A Nothing bordereau is rejected with an exception, because OterTransfertDetteCvoAtm passes
    ''' Nothing to the same MajTransfertDetteATM to remove the transfer. Without this check, a
    ''' missing bordereau would remove the transfer instead of setting it.
    ''' </summary>
    Public Function TransfererDetteCvoAtm(bord As BordereauTransDetteAtm) As Boolean Implements IElementTransfertDetteAtm.TransfererDetteCvoAtm
        ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
        ' The Boolean comes straight from MajTransfertDetteATM; nothing else is updated here.
        Return MajTransfertDetteATM(bord)
    End Function

    ''' <summary>
    ''' Returns whatever MajTransfertDetteATM reports for the removal.
    ''' </summary>
    Public Function OterTransfertDetteCvoAtm() As Boolean Implements IElementTransfertDetteAtm.OterTransfertDetteCvoAtm
        ' Uses the same update path as TransfererDetteCvoAtm, with Nothing in place of a
        ' bordereau.
        Return MajTransfertDetteATM(Nothing)
    End Function


    ''' <summary>
    ''' Splits the C.V.O into its own subscription. Every failure returns False, and the transaction
    ''' is committed only after the reload, the save and the invoice update have all succeeded.
    ''' </summary>
    Public Function ScinderCvo() As Boolean Implements IScinderCvo.ScinderCvo

        ' The refusal checks run before any transaction is opened, so a refused split starts no
        ' database work.
        If (Not Me.CanScinderCvo) Then Return False
        ' The type is needed below to check for and create the transfer type. Without it the split
        ' returns False before any transaction is opened.
        If (Me.TypeCotisation Is Nothing) Then Return False

        ' From here on, each failure return first rolls back transId, so a split that fails part
        ' way is never committed.
        Dim worker = NewInterServicesDataWorker.NewInstance
        ' The identifier returned here must be passed to every later RollbackTransaction or
        ' CommitTransaction call on this worker.
        Dim transId = worker.BeginTransaction

        ' Read before the type and the subscription are changed, and written to the invoice's
        ' Observations once the split is saved.
        Dim typeCotisationOctagriCleRdoFirstArticle = Me.Facture.OctagriCleRdoFirstArticle
        ' A type without a transfer counterpart gets one created first. If that creation fails,
        ' the split is rolled back and returns False before the subscription is touched.
        If (Not Me.TypeCotisation.HasTransfertAtm) Then
            If (Not Me.TypeCotisation.CreateTypeCotisationPourTransfertAtm) Then
                worker.RollbackTransaction(transId)
                Return False
            End If
            ' Runs only when a transfer type was created just now.
            TypeCotisation.ResetDictionary
        End If

        ' Creates the subscription that receives the C.V.O. On failure, the transaction is rolled
        ' back and False is returned, so Reload and the save below never run.
        If (Not Me.CreateCotisationPourTransfertAtm) Then
            worker.RollbackTransaction(transId)
            Return False
        End If

        ' Reload picks up the rows written by the split, and totals are recomputed from them
        ' before saving. The Changing/Changed pair lets anything bound to CanScinderCvo
        ' re-evaluate it, because the split changes its result.
        Me.OnPropertyChanging("CanScinderCvo")
        Me.Reload()
        Me.RecalculTotaux()
        Me.OnPropertyChanged("CanScinderCvo")

        ' Saves this subscription with the totals recomputed above. A failed save rolls back and
        ' returns False before the invoice's Observations are written.
        If (Not Me.SaveToDatabase) Then
            worker.RollbackTransaction(transId)
            Return False
        End If

        ' A Nothing value is stored as an empty string, not as NULL.
        If (Not worker.ExecuteNonQuery(CommandType.Text, "UPDATE dbo.FAC_FACTURE SET Observations=@Observations WHERE IdFacture=@IdFacture;",
                                       New SqlParameter("@Observations", If(typeCotisationOctagriCleRdoFirstArticle, String.Empty)),
                                       New SqlParameter("@IdFacture", Me.Facture.IdFacture)).Success) Then
            ' The Observations update must report Success. Otherwise the transaction is rolled
            ' back and False is returned, even though the save above has already run.
            worker.RollbackTransaction(transId)
            Return False
        End If

        ' Reached only when every step above succeeded, and this is the only commit of the split.
        worker.CommitTransaction(transId)
        Return True
    End Function

#End Region


#Region " ICopyable "

    ''' <summary>
    ''' CopyCore builds the copy, and the cast gives it the Cotisation type that ICopyable requires.
    ''' </summary>
    Public Function Copy() As Cotisation Implements ICopyable(Of Cotisation).Copy
        Return CType(Me.CopyCore, Cotisation)
    End Function

#End Region

#Region " DataEntity "

    ''' <summary>
    ''' Reloads by the current IdComplementCotisation. A Reload, as in ScinderCvo, therefore reads
    ''' the same row again with whatever has been written to it since.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
        Get
            Return Me.ReadData(Me.IdComplementCotisation)
        End Get
    End Property

    Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
        Get
            ' Each access returns a new worker instance.
            Return NewInterServicesDataWorker.NewInstance
        End Get
    End Property

    ''' <summary>
    ''' Maps the row's columns onto the fields that InternalSaveEntityToDatabase writes back. NULLs
    ''' become empty strings, zeros, Date.MinValue or Nothing. It then clears the lazy-load flags,
    ''' resets the special mode and runs MajArticleFromCotisation.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(dRow As System.Data.DataRow, rowPosition As Integer)
        ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

        ' The IdComplCotisation column becomes the database key, which is sent back as
        ' @IdComplCotisation to the action procedure.
        Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdComplCotisation")))

        ' The integer is cast straight to TypeTiersEnum, and that value also decides below whether
        ' the holder number is kept.
        Dim typeTiers = CType(CInt(dRow("TypeTiers")), TypeTiersEnum)
        ' The holder number is used only for CGA tiers and only when the column is not NULL. It is
        ' trimmed before use.
        Me._NumeroTiers = If(typeTiers = TypeTiersEnum.CGA And Not dRow.IsNull("NumDetenteur"),
                  New IdentifiantTiers(dRow("NumeroTiers").ToString, typeTiers, dRow("NumDetenteur").ToString.Trim),
                  New IdentifiantTiers(dRow("NumeroTiers").ToString, typeTiers)
                )

        ' The database stores a two-digit year, so "23" gives the year 2023.
        Me._Annee = New Annee("20" & dRow("CdAnnee").ToString)


        ' Kept as read, without trimming, and MotifRefusScinderCvo compares it to "ATMRU" exactly.
        ' A NULL column reads as an empty string through DBNull.ToString.
        Me.CodeOrganisme = dRow("CdOrganisme").ToString
        Me._CdTypeCotisation = CInt(dRow("CdTypeCotisation"))

        'Le RefTypeCotisation est déterminé "Later" est cela peut prendre 2 - 3 mn, aussi, on va mettre les valeurs de _TypeFact et _RefTypeFact directement
        Me._TypeFacture = dRow("TypeFacture").ToString

        Dim dictRefTypeFacture = TypeFactureDictionary.NewInstance
        ' The reference is looked up in TypeFactureDictionary by the untrimmed TypeFacture text,
        ' so it is set during the fill rather than resolved later.
        Me._RefTypeFacture = dictRefTypeFacture(Me._TypeFacture)

        Me._DtCreation = DateOnlyHelper.FromDB(dRow, "DtCreation")
        ' NULL comment, category and sector columns become empty strings, so code reading these
        ' fields need not test for Nothing.
        Me._Commentaire = If(dRow.IsNull("Commentaire"), String.Empty, dRow("Commentaire").ToString)
        Me._Categorie = If(dRow.IsNull("Categorie"), String.Empty, dRow("Categorie").ToString)
        Me._AdhNotifElectronique = CBool(dRow("AdhNotifElectronique"))
        Me._SecteurCL = If(dRow.IsNull("SectCL"), String.Empty, dRow("SectCL").ToString)
        ' A NULL edit date becomes Date.MinValue, and NULL counts below become 0. Code reading
        ' these fields cannot tell a missing value from a real zero.
        Me._DtEditLivreBovin = If(dRow.IsNull("DtEditLivreBovin"), Date.MinValue, CDate(dRow("DtEditLivreBovin")))
        Me._NbBovins = If(dRow.IsNull("NbBovins"), 0, CDec(dRow("NbBovins")))
        ' CByte accepts 0 to 255, so a larger page count in the row throws OverflowException
        ' during the fill.
        Me._NbPagesLivreBovin = If(dRow.IsNull("NbPagesLivreBovin"), 0, CByte(dRow("NbPagesLivreBovin")))
        Me._NbMvtPapier = If(dRow.IsNull("NbMvtPapier"), 0, CInt(dRow("NbMvtPapier")))
        Me._NbMvtElectronique = If(dRow.IsNull("NbMvtElectronique"), 0, CInt(dRow("NbMvtElectronique")))
        Me._NbMvtIgnore = If(dRow.IsNull("NbMvtIgnore"), 0, CInt(dRow("NbMvtIgnore")))
        ' Bit columns such as this one are converted with CBool and no NULL test. A NULL in any of
        ' them makes the fill throw InvalidCastException.
        Me._AvecRemise = CBool(dRow("AvecRemise"))
        Me._QuantiteRemise = If(dRow.IsNull("QuantiteRemise"), 0, CDec(dRow("QuantiteRemise")))
        Me._AvecRemiseNotifElectronique = CBool(dRow("AvecRemiseNotifElectronique"))
        Me._AvecPartASDA = CBool(dRow("AvecPartASDA"))
        Me._AvecPartGDS = CBool(dRow("AvecPartGDS"))
        Me._AvecPartFDSEA = CBool(dRow("AvecPartFDSEA"))
        Me._AvecPartEDE = CBool(dRow("AvecPartEDE"))
        Me._AvecPartCaisseSolidarite = CBool(dRow("AvecPartCaisseSolidarite"))
        Me._AvecRemboursementN98 = CBool(dRow("AvecRemboursementN98"))
        Me._NbTotalN98 = If(dRow.IsNull("NbTotalN98"), 0, CDec(dRow("NbTotalN98")))
        Me._NbRemboursementN98 = If(dRow.IsNull("NbRemboursementN98"), 0, CDec(dRow("NbRemboursementN98")))
        Me._AvecCvoBovins = CBool(dRow("AvecCvoBovins"))
        Me._UbeVache = If(dRow.IsNull("UbeVache"), 0, CDec(dRow("UbeVache")))
        Me._UbeAutreBovins = If(dRow.IsNull("UbeAutreBovins"), 0, CDec(dRow("UbeAutreBovins")))
        Me._AvecForfaitBovins = CBool(dRow("AvecForfaitBovins"))
        Me._AvecNbBovins = CBool(dRow("AvecNbBovins"))
        Me._AvecForfaitOC = CBool(dRow("AvecForfaitOC"))
        Me._AvecForfaitCvoOC = CBool(dRow("AvecForfaitCvoOC"))
        Me._AvecCvoOvins = CBool(dRow("AvecCvoOvins"))
        Me._AvecCvoCaprins = CBool(dRow("AvecCvoCaprins"))
        ' A NULL census year leaves the field as Nothing rather than a default year.
        Me._AnneeRecensementOC = If(dRow.IsNull("AnneeRecensementOC"), Nothing, New Annee(dRow("AnneeRecensementOC").ToString))
        Me._OvinsLaitReproducteurs = If(dRow.IsNull("OvinsLaitReproducteurs"), 0, CDec(dRow("OvinsLaitReproducteurs")))
        Me._OvinsViandeReproducteurs = If(dRow.IsNull("OvinsViandeReproducteurs"), 0, CDec(dRow("OvinsViandeReproducteurs")))
        Me._CaprinsLaitReproducteurs = If(dRow.IsNull("CaprinsLaitReproducteurs"), 0, CDec(dRow("CaprinsLaitReproducteurs")))
        Me._CaprinsViandeReproducteurs = If(dRow.IsNull("CaprinsViandeReproducteurs"), 0, CDec(dRow("CaprinsViandeReproducteurs")))
        Me._OvinsEngraissesAnneePassee = If(dRow.IsNull("OvinsEngraissesAnneePassee"), 0, CDec(dRow("OvinsEngraissesAnneePassee")))
        Me._CaprinsEngraissesAnneePassee = If(dRow.IsNull("CaprinsEngraissesAnneePassee"), 0, CDec(dRow("CaprinsEngraissesAnneePassee")))
        Me._DtValeur = DateOnlyHelper.FromDB(dRow, "DtValeur")
        Me._ModeNbBovins = If(dRow.IsNull("ModeNbBovins"), String.Empty, dRow("ModeNbBovins").ToString.Trim)
        Me._AvecAboNotifElec = CBool(dRow("AvecAboNotifElec"))
        Me._EstAboEstElevageBovin = CBool(dRow("EstAboEstElevageBovin"))
        Me._EstAboEstElevageOvin = CBool(dRow("EstAboEstElevageOvin"))
        Me._EstAboSiteNeutreBovin = CBool(dRow("EstAboSiteNeutreBovin"))
        Me._EstAboSiteNeutreOvin = CBool(dRow("EstAboSiteNeutreOvin"))
        Me._EstAboFTP = CBool(dRow("EstAboFTP"))
        Me._AvecAboCPB = CBool(dRow("AvecAboCPB"))
        Me._AvecDocCircOC = CBool(dRow("AvecDocCircOC"))
        Me._NbDocCircOC = If(dRow.IsNull("NbDocCircOC"), 0, CInt(dRow("NbDocCircOC")))
        ' A NULL transfer code becomes 0 here, and that 0 is what InternalSaveEntityToDatabase
        ' sends back as @CdTransfertDetteAtm.
        Me._CdTransfertDetteAtm = If(dRow.IsNull("CdTransfertDetteAtm"), 0, CInt(dRow("CdTransfertDetteAtm")))
        Me._AvecForfaitElevageBovin = CBool(dRow("AvecForfaitElevageBovin"))
        Me._AvecForfaitElevageBovinGDS = CBool(dRow("AvecForfaitElevageBovinGDS"))
        Me._AvecForfaitElevageVolaille = CBool(dRow("AvecForfaitElevageVolaille"))
        Me._AvecCvoVolaille = CBool(dRow("AvecCvoVolaille"))
        Me._AvecPartCaisseSolidarite2 = CBool(dRow("AvecPartCaisseSolidarite2"))
        Me._AvecFactBouclesN10 = CBool(dRow("AvecFactBouclesN10"))
        ' Buckle counts are Short, so stored values must lie between -32768 and 32767 or CShort
        ' throws OverflowException.
        Me._NbBouclesN10HDX = If(dRow.IsNull("NbBouclesN10HDX"), CShort(0), CShort(dRow("NbBouclesN10HDX")))
        Me._NbBouclesN10FDX = If(dRow.IsNull("NbBouclesN10FDX"), CShort(0), CShort(dRow("NbBouclesN10FDX")))
        Me._AvecFactBouclesR2Elec = CBool(dRow("AvecFactBouclesR2Elec"))
        Me._NbBouclesR2HDX = If(dRow.IsNull("NbBouclesR2HDX"), CShort(0), CShort(dRow("NbBouclesR2HDX")))
        Me._NbBouclesR2FDX = If(dRow.IsNull("NbBouclesR2FDX"), CShort(0), CShort(dRow("NbBouclesR2FDX")))
        ' A NULL code for the linked transfer subscription becomes 0, and that 0 is saved back as
        ' @CdComplCotisTrfAtm.
        Me._CdComplCotisTrfAtm = If(dRow.IsNull("CdComplCotisTrfAtm"), 0, CInt(dRow("CdComplCotisTrfAtm")))
        ' Like CdOrganisme, this column has no NULL test, so a NULL reads as an empty string
        ' through DBNull.ToString.
        Me._CdOrganismePrest = dRow("CdOrganismePrest").ToString
        Me._AvecForfaitCvoBovins = CBool(dRow("AvecForfaitCvoBovins"))
        Me._AvecPartGdsAsdaRech = CBool(dRow("AvecPartGdsAsdaRech"))
        Me._AvecPartFMSE = CBool(dRow("AvecPartFMSE"))
        Me._AvecPartCaisseCoupDur = CBool(dRow("AvecPartCaisseCoupDur"))
        Me._AvecForfaitElevageOcGds = CBool(dRow("AvecForfaitElevageOcGds"))
        Me._AvecPartGdsOC = CBool(dRow("AvecPartGdsOC"))
        Me._AvecPartFmseOC = CBool(dRow("AvecPartFmseOC"))
        Me._AvecNewForfaitCvoOC = CBool(dRow("AvecNewForfaitCvoOC"))
        Me._OvinsLaitNesAnneePassee = If(dRow.IsNull("OvinsLaitNesAnneePassee"), 0, CDec(dRow("OvinsLaitNesAnneePassee")))
        Me._OvinsViandeNesAnneePassee = If(dRow.IsNull("OvinsViandeNesAnneePassee"), 0, CDec(dRow("OvinsViandeNesAnneePassee")))
        Me._CaprinsLaitNesAnneePassee = If(dRow.IsNull("CaprinsLaitNesAnneePassee"), 0, CDec(dRow("CaprinsLaitNesAnneePassee")))
        Me._CaprinsViandeNesAnneePassee = If(dRow.IsNull("CaprinsViandeNesAnneePassee"), 0, CDec(dRow("CaprinsViandeNesAnneePassee")))
        Me._AvecCvoOvinsCaprins = CBool(dRow("AvecCvoOvinsCaprins"))
        Me._AvecPartAsdaVerte = CBool(dRow("AvecPartAsdaVerte"))
        Me._AvecPartAsdaJaune = CBool(dRow("AvecPartAsdaJaune"))
        Me._AvecPartAsdaVerteJaune = CBool(dRow("AvecPartAsdaVerteJaune"))
        Me._AvecCaisseCoupDurVolaille = CBool(dRow("AvecCaisseCoupDurVolaille"))
        Me._NbCaisseCoupDurVolaille = If(dRow.IsNull("NbCaisseCoupDurVolaille"), 0, CDec(dRow("NbCaisseCoupDurVolaille")))
        Me._AvecFactMouvements = CBool(dRow("AvecFactMouvements"))
        Me._DtMinAboNotifBovin = DateOnlyHelper.FromDB(dRow, "DtMinAboNotifBovin")
        Me._AvecFactBouclesNaisBov = CBool(dRow("AvecFactBouclesNaisBov"))
        Me._AvecFactBouclesR2 = CBool(dRow("AvecFactBouclesR2"))
        Me._AvecFactBouclesN98 = CBool(dRow("AvecFactBouclesN98"))
        Me._NbBouclesN98 = If(dRow.IsNull("NbBouclesN98"), CShort(0), CShort(dRow("NbBouclesN98")))
        Me._AvecFactBouclesR2Conv = CBool(dRow("AvecFactBouclesR2Conv"))
        Me._NbBouclesR2Conv = If(dRow.IsNull("NbBouclesR2Conv"), CShort(0), CShort(dRow("NbBouclesR2Conv")))
        Me._AvecFactVeauxCpb = CBool(dRow("AvecFactVeauxCPB"))
        Me._NbVeauxCpb = If(dRow.IsNull("NbVeauxCPB"), CShort(0), CShort(dRow("NbVeauxCPB")))

        ' These flags are cleared on every fill, so related objects loaded lazily are fetched
        ' again for the newly read row and not kept from an earlier one.
        Me._Loaded_BordereauTransDetteATM = False
        Me._Loaded_CotisationTrfATM = False
        Me._Loaded_DetailVolailles = False
        Me._Loaded_Tiers = False
        Me._Loaded_Facture = False
        Me._Loaded_MontantsCvoHT = False

        ' Reset on each fill, so a reloaded subscription always starts outside the special mode.
        Me._ModeSpecial = False

        'Unique pour la phase de migration 2013/2014
        Me.MajArticleFromCotisation()

    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_COMPL_COTISATION",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IdComplCotisation", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@TypeTiers", SqlDbType.Int) With {.Value = FillParameter(CInt(_NumeroTiers.TypeTiers))},
            New SqlParameter("@NumeroTiers", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.Numero)},
            New SqlParameter("@NumDetenteur", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.NumeroDetenteur)},
            New SqlParameter("@CdAnnee", SqlDbType.VarChar) With {.Value = FillParameter(_Annee.Notation2Chiffres)},
            New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
            New SqlParameter("@CdTypeCotisation", SqlDbType.Int) With {.Value = FillParameter(_CdTypeCotisation)},
            New SqlParameter("@TypeFacture", SqlDbType.VarChar) With {.Value = FillParameter(_TypeFacture)},
            New SqlParameter("@DtCreation", SqlDbType.Date) With {.Value = FillParameter(_DtCreation)},
            New SqlParameter("@Commentaire", SqlDbType.VarChar) With {.Value = FillParameter(_Commentaire)},
            New SqlParameter("@Categorie", SqlDbType.VarChar) With {.Value = FillParameter(_Categorie)},
            New SqlParameter("@AdhNotifElectronique", SqlDbType.Bit) With {.Value = FillParameter(_AdhNotifElectronique)},
            New SqlParameter("@SectCL", SqlDbType.VarChar) With {.Value = FillParameter(_SecteurCL)},
            New SqlParameter("@DtEditLivreBovin", SqlDbType.DateTime) With {.Value = FillParameter(_DtEditLivreBovin)},
            New SqlParameter("@NbBovins", SqlDbType.Decimal) With {.Value = FillParameter(_NbBovins)},
            New SqlParameter("@NbPagesLivreBovin", SqlDbType.TinyInt) With {.Value = FillParameter(_NbPagesLivreBovin)},
            New SqlParameter("@NbMvtPapier", SqlDbType.Int) With {.Value = FillParameter(_NbMvtPapier)},
            New SqlParameter("@NbMvtElectronique", SqlDbType.Int) With {.Value = FillParameter(_NbMvtElectronique)},
            New SqlParameter("@NbMvtIgnore", SqlDbType.Int) With {.Value = FillParameter(_NbMvtIgnore)},
            New SqlParameter("@AvecRemise", SqlDbType.Bit) With {.Value = FillParameter(_AvecRemise)},
            New SqlParameter("@QuantiteRemise", SqlDbType.Decimal) With {.Value = FillParameter(_QuantiteRemise)},
            New SqlParameter("@AvecRemiseNotifElectronique", SqlDbType.Bit) With {.Value = FillParameter(_AvecRemiseNotifElectronique)},
            New SqlParameter("@AvecPartASDA", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartASDA)},
            New SqlParameter("@AvecPartGDS", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartGDS)},
            New SqlParameter("@AvecPartFDSEA", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartFDSEA)},
            New SqlParameter("@AvecPartEDE", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartEDE)},
            New SqlParameter("@AvecPartCaisseSolidarite", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartCaisseSolidarite)},
            New SqlParameter("@AvecRemboursementN98", SqlDbType.Bit) With {.Value = FillParameter(_AvecRemboursementN98)},
            New SqlParameter("@NbTotalN98", SqlDbType.Decimal) With {.Value = FillParameter(_NbTotalN98)},
            New SqlParameter("@NbRemboursementN98", SqlDbType.Decimal) With {.Value = FillParameter(_NbRemboursementN98)},
            New SqlParameter("@AvecCvoBovins", SqlDbType.Bit) With {.Value = FillParameter(_AvecCvoBovins)},
            New SqlParameter("@UbeVache", SqlDbType.Decimal) With {.Value = FillParameter(_UbeVache)},
            New SqlParameter("@UbeAutreBovins", SqlDbType.Decimal) With {.Value = FillParameter(_UbeAutreBovins)},
            New SqlParameter("@AvecForfaitBovins", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitBovins)},
            New SqlParameter("@AvecNbBovins", SqlDbType.Bit) With {.Value = FillParameter(_AvecNbBovins)},
            New SqlParameter("@AvecForfaitOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitOC)},
            New SqlParameter("@AvecForfaitCvoOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitCvoOC)},
            New SqlParameter("@AvecCvoOvins", SqlDbType.Bit) With {.Value = FillParameter(_AvecCvoOvins)},
            New SqlParameter("@AvecCvoCaprins", SqlDbType.Bit) With {.Value = FillParameter(_AvecCvoCaprins)},
            New SqlParameter("@AnneeRecensementOC", SqlDbType.VarChar) With {.Value = FillParameter(_AnneeRecensementOC?.Notation4Chiffres)},
            New SqlParameter("@OvinsLaitReproducteurs", SqlDbType.Decimal) With {.Value = FillParameter(_OvinsLaitReproducteurs)},
            New SqlParameter("@OvinsViandeReproducteurs", SqlDbType.Decimal) With {.Value = FillParameter(_OvinsViandeReproducteurs)},
            New SqlParameter("@CaprinsLaitReproducteurs", SqlDbType.Decimal) With {.Value = FillParameter(_CaprinsLaitReproducteurs)},
            New SqlParameter("@CaprinsViandeReproducteurs", SqlDbType.Decimal) With {.Value = FillParameter(_CaprinsViandeReproducteurs)},
            New SqlParameter("@OvinsEngraissesAnneePassee", SqlDbType.Decimal) With {.Value = FillParameter(_OvinsEngraissesAnneePassee)},
            New SqlParameter("@CaprinsEngraissesAnneePassee", SqlDbType.Decimal) With {.Value = FillParameter(_CaprinsEngraissesAnneePassee)},
            New SqlParameter("@DtValeur", SqlDbType.Date) With {.Value = FillParameter(_DtValeur)},
            New SqlParameter("@ModeNbBovins", SqlDbType.VarChar) With {.Value = FillParameter(_ModeNbBovins)},
            New SqlParameter("@AvecAboNotifElec", SqlDbType.Bit) With {.Value = FillParameter(_AvecAboNotifElec)},
            New SqlParameter("@EstAboEstElevageBovin", SqlDbType.Bit) With {.Value = FillParameter(_EstAboEstElevageBovin)},
            New SqlParameter("@EstAboEstElevageOvin", SqlDbType.Bit) With {.Value = FillParameter(_EstAboEstElevageOvin)},
            New SqlParameter("@EstAboSiteNeutreBovin", SqlDbType.Bit) With {.Value = FillParameter(_EstAboSiteNeutreBovin)},
            New SqlParameter("@EstAboSiteNeutreOvin", SqlDbType.Bit) With {.Value = FillParameter(_EstAboSiteNeutreOvin)},
            New SqlParameter("@EstAboFTP", SqlDbType.Bit) With {.Value = FillParameter(_EstAboFTP)},
            New SqlParameter("@AvecAboCPB", SqlDbType.Bit) With {.Value = FillParameter(_AvecAboCPB)},
            New SqlParameter("@AvecDocCircOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecDocCircOC)},
            New SqlParameter("@NbDocCircOC", SqlDbType.Int) With {.Value = FillParameter(_NbDocCircOC)},
            New SqlParameter("@CdTransfertDetteAtm", SqlDbType.Int) With {.Value = FillParameter(_CdTransfertDetteAtm)},
            New SqlParameter("@AvecForfaitElevageBovin", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitElevageBovin)},
            New SqlParameter("@AvecForfaitElevageBovinGDS", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitElevageBovinGDS)},
            New SqlParameter("@AvecForfaitElevageVolaille", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitElevageVolaille)},
            New SqlParameter("@AvecCvoVolaille", SqlDbType.Bit) With {.Value = FillParameter(_AvecCvoVolaille)},
            New SqlParameter("@AvecPartCaisseSolidarite2", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartCaisseSolidarite2)},
            New SqlParameter("@AvecFactBouclesN10", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesN10)},
            New SqlParameter("@NbBouclesN10HDX", SqlDbType.SmallInt) With {.Value = FillParameter(_NbBouclesN10HDX)},
            New SqlParameter("@NbBouclesN10FDX", SqlDbType.SmallInt) With {.Value = FillParameter(_NbBouclesN10FDX)},
            New SqlParameter("@AvecFactBouclesR2Elec", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesR2Elec)},
            New SqlParameter("@NbBouclesR2HDX", SqlDbType.SmallInt) With {.Value = FillParameter(_NbBouclesR2HDX)},
            New SqlParameter("@NbBouclesR2FDX", SqlDbType.SmallInt) With {.Value = FillParameter(_NbBouclesR2FDX)},
            New SqlParameter("@CdComplCotisTrfAtm", SqlDbType.Int) With {.Value = FillParameter(_CdComplCotisTrfAtm)},
            New SqlParameter("@CdOrganismePrest", SqlDbType.VarChar) With {.Value = FillParameter(_CdOrganismePrest)},
            New SqlParameter("@AvecForfaitCvoBovins", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitCvoBovins)},
            New SqlParameter("@AvecPartGdsAsdaRech", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartGdsAsdaRech)},
            New SqlParameter("@AvecPartFMSE", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartFMSE)},
            New SqlParameter("@AvecPartCaisseCoupDur", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartCaisseCoupDur)},
            New SqlParameter("@AvecForfaitElevageOcGds", SqlDbType.Bit) With {.Value = FillParameter(_AvecForfaitElevageOcGds)},
            New SqlParameter("@AvecPartGdsOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartGdsOC)},
            New SqlParameter("@AvecPartFmseOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartFmseOC)},
            New SqlParameter("@AvecNewForfaitCvoOC", SqlDbType.Bit) With {.Value = FillParameter(_AvecNewForfaitCvoOC)},
            New SqlParameter("@OvinsLaitNesAnneePassee", SqlDbType.Decimal) With {.Value = FillParameter(_OvinsLaitNesAnneePassee)},
            New SqlParameter("@OvinsViandeNesAnneePassee", SqlDbType.Decimal) With {.Value = FillParameter(_OvinsViandeNesAnneePassee)},
            New SqlParameter("@CaprinsLaitNesAnneePassee", SqlDbType.Decimal) With {.Value = FillParameter(_CaprinsLaitNesAnneePassee)},
            New SqlParameter("@CaprinsViandeNesAnneePassee", SqlDbType.Decimal) With {.Value = FillParameter(_CaprinsViandeNesAnneePassee)},
            New SqlParameter("@AvecCvoOvinsCaprins", SqlDbType.Bit) With {.Value = FillParameter(_AvecCvoOvinsCaprins)},
            New SqlParameter("@AvecPartAsdaVerte", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartAsdaVerte)},
            New SqlParameter("@AvecPartAsdaJaune", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartAsdaJaune)},
            New SqlParameter("@AvecPartAsdaVerteJaune", SqlDbType.Bit) With {.Value = FillParameter(_AvecPartAsdaVerteJaune)},
            New SqlParameter("@AvecCaisseCoupDurVolaille", SqlDbType.Bit) With {.Value = FillParameter(_AvecCaisseCoupDurVolaille)},
            New SqlParameter("@NbCaisseCoupDurVolaille", SqlDbType.Decimal) With {.Value = FillParameter(_NbCaisseCoupDurVolaille)},
            New SqlParameter("@AvecFactMouvements", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactMouvements)},
            New SqlParameter("@DtMinAboNotifBovin", SqlDbType.Date) With {.Value = FillParameter(_DtMinAboNotifBovin)},
            New SqlParameter("@AvecFactBouclesNaisBov", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesNaisBov)},
            New SqlParameter("@AvecFactBouclesR2", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesR2)},
            New SqlParameter("@AvecFactBouclesN98", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesN98)},
            New SqlParameter("@NbBouclesN98", SqlDbType.SmallInt) With {.Value = FillParameter(_NbBouclesN98)},
            New SqlParameter("@AvecFactBouclesR2Conv", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactBouclesR2Conv)},
            New SqlParameter("@NbBouclesR2Conv", SqlDbType.SmallInt) With {.Value = FillParameter(_NbBouclesR2Conv)},
            New SqlParameter("@AvecFactVeauxCPB", SqlDbType.Bit) With {.Value = FillParameter(_AvecFactVeauxCpb)},
            New SqlParameter("@NbVeauxCPB", SqlDbType.SmallInt) With {.Value = FillParameter(_NbVeauxCpb)})
        ' The parameters mirror the columns read in FillEntityFromDataRow, so a column added to
        ' one must be added to the other. The census year is sent with four digits and is Nothing
        ' when unset, while the campaign is sent with two. ProcessEntityWithUpdateResults turns
        ' the query result into the returned Boolean.
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

    ''' <summary>
    ''' Runs after the insert in a fixed order: regenerate and save the invoice, rebuild and save
    ''' the C.V.O summary, then save the poultry details. The first False stops the chain and skips
    ''' the base call.
    ''' </summary>
    Protected Overrides Function DependanceUpdateAfterAdding() As Boolean


        ' The invoice must be regenerated successfully before it is saved.
        If (Not Me.RegenererFacture) Then Return False

        ' A Nothing invoice counts as a failure after an add, whereas
        ' DependanceUpdateBeforeModifying and DependanceUpdateBeforeDeleting skip it.
        If (Me.Facture Is Nothing) Then Return False
        If (Not Me.Facture.SaveToDatabase()) Then Return False

        ' The C.V.O summary is rebuilt after the invoice is saved. It is written only when there
        ' is C.V.O, so a subscription without levy gets no summary row.
        Me._BilanCvo = New BilanCvoCotisation(Me)
        If (Me._BilanCvo.HasCvo AndAlso Not Me._BilanCvo.SaveToDatabase()) Then Return False

        ' Details marked deleted are skipped. The others take the key of the row just inserted
        ' before they are saved.
        For Each detail In Me.DetailVolailles
            If (detail.DataState = DataState.Deleted) Then Continue For
            detail.CodeCotisation = Me.IdComplementCotisation
            ' A detail that fails to save stops the loop at once, and the details already saved
            ' keep the new key.
            If (Not detail.SaveToDatabase()) Then Return False
        Next

        ' The base step runs only after every dependant above has been saved.
        Return MyBase.DependanceUpdateAfterAdding()
    End Function

    ''' <summary>
    ''' Before an update, the invoice is regenerated and saved, the C.V.O summary is deleted or
    ''' saved, and then changed poultry details are saved. Any False stops the chain before the base
    ''' step.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean

        ' The result is not checked here. The invoice is saved with whatever this call leaves in
        ' place.
        Me.RegenererFacture()

        ' A Nothing invoice is skipped here instead of counting as a failure.
        If (Me.Facture IsNot Nothing AndAlso Not Me.Facture.SaveToDatabase) Then Return False

        ' Only an existing summary is handled, and no new summary is built here, unlike after an
        ' add.
        If (Me.BilanCvo IsNot Nothing) Then
            ' A summary with no C.V.O is deleted first, and is then passed through SaveToDatabase
            ' like the others.
            If (Not Me.BilanCvo.HasCvo AndAlso Not Me.BilanCvo.Delete) Then Return False
            ' Every non-Nothing summary reaches this save, including one deleted just above. For
            ' example, a summary whose HasCvo has become False is deleted and then saved in that
            ' state.
            If (Not Me.BilanCvo.SaveToDatabase) Then Return False
        End If

        ' Poultry details are saved only if they were loaded and changed. Details never loaded are
        ' left untouched.
        If (Me._Loaded_DetailVolailles AndAlso Me.DetailVolailles IsNot Nothing AndAlso Me.DetailVolailles.IsDirty AndAlso Not Me.DetailVolailles.SaveToDatabase) Then Return False

        Return MyBase.DependanceUpdateBeforeModifying
    End Function

    ''' <summary>
    ''' Before the row is deleted, the invoice is saved, then a summary marked deleted, then changed
    ''' poultry details. The base delete runs only if all of these succeed.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean

        ' As on update, a Nothing invoice is not a failure here.
        If (Me.Facture IsNot Nothing AndAlso Not Me.Facture.SaveToDatabase) Then Return False
        ' The summary is saved before the delete only when it has itself been marked deleted and
        ' is dirty.
        If (Me.BilanCvo IsNot Nothing AndAlso Me.BilanCvo.IsDirty AndAlso Me.BilanCvo.DataState = DataState.Deleted AndAlso Not Me.BilanCvo.SaveToDatabase) Then Return False


        'Si le détail d'une volaille a été supprimé, il faut le signaler sinon problèmes dans la gestion
        If (Me.DetailVolailles IsNot Nothing AndAlso Me.DetailVolailles.IsDirty AndAlso Not Me.DetailVolailles.SaveToDatabase) Then Return False

        ' Reached only when the invoice, summary and detail saves above have not returned False.
        Return MyBase.DependanceUpdateBeforeDeleting()
    End Function
#End Region


End Class
End Namespace
#Enable Warning BC42105, BC42106, BC42107, BC42109, BC42349, BC42353, BC42359 ' Function 'xxx' ne retourne pas de valeur dans tous les chemins de code.
