Imports Lordaren.Data.Helpers
Imports Lordaren.Core.Entities
Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Commandes
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports System.ComponentModel
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.UI
Imports GallaTor.UI.Core
Imports GallaTor.Domain.Entities
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient
Imports GallaTor.Extensions


Namespace Objets

    Partial Public Class Facture : Inherits BaseLordarenUpdatableDataEntity : Implements ITiersInformation : Implements ICopyable(Of Facture) : Implements IUpdatableAdresse : Implements IFactureEntity : Implements IElementBordereauAtm
#Region "Membres"

        ''' <summary>
        ''' Raises the changing notifications for every address-related property before the stored
        ''' address is replaced, and the changed notifications after it. The list covers the postal
        ''' fields, the contact fields and all the formatted forms built from them, so one call
        ''' refreshes every bound view together. Listeners to the changing event still see the old
        ''' values, because the replacement happens between the two calls.
        ''' </summary>
        Public Sub SetCompleteAdresse(adr As IAdresse) Implements IUpdatableAdresse.SetCompleteAdresse
            OnPropertyChanging("Destinataire1", "Destinataire2", "ComplementAdresse", "AdresseVoie", "DistributionSpeciale", "CodePostal", "Commune", "CodePostalCommune", "Pays",
                "AdresseCompleteFormatted", "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted", "AdresseCompleteAvecPaysTelFaxFormatted",
                "Telephone1", "Telephone1Formatted", "Telephone2", "Telephone2Formatted", "Fax", "FaxFormatted", "Mail", "NomContact")
            _MyAdresse.SetCompleteAdresse(adr)
            OnPropertyChanged("Destinataire1", "Destinataire2", "ComplementAdresse", "AdresseVoie", "DistributionSpeciale", "CodePostal", "Commune", "CodePostalCommune", "Pays",
                "AdresseCompleteFormatted", "AdresseCompleteAvecPaysFormatted", "AdresseCompleteTelFaxFormatted", "AdresseCompleteAvecPaysTelFaxFormatted",
                "Telephone1", "Telephone1Formatted", "Telephone2", "Telephone2Formatted", "Fax", "FaxFormatted", "Mail", "NomContact")
        End Sub

        Public ReadOnly Property AdresseCompleteAvecPaysTelFaxFormatted As String Implements IAdresse.AdresseCompleteAvecPaysTelFaxFormatted
            Get
                Return _MyAdresse.AdresseCompleteAvecPaysTelFaxFormatted
            End Get
        End Property
        ''' <summary>
        ''' Reads and writes pass through the embedded _MyAdresse, so the invoice holds no separate
        ''' copy of the contact name.
        ''' </summary>
        Public Property NomContact As String Implements IUpdatableAdresse.NomContact
            Get
                Return _MyAdresse.NomContact
            End Get
            Set(value As String)
                ' The shared Equals compares by value and treats two Nothing values as equal, so
                ' assigning the same name again raises no notifications.
                If Not Equals(_MyAdresse.NomContact, value) Then
                    OnPropertyChanging("NomContact")
                    _MyAdresse.SetNomContact(value)
                    OnPropertyChanged("NomContact")
                End If
            End Set
        End Property
        ''' <summary>
        ''' The formatting is done by the embedded address object. This property only exposes its
        ''' result.
        ''' </summary>
        Public ReadOnly Property TelephonesFormatted As String Implements IAdresse.TelephonesFormatted
            Get
                Return _MyAdresse.TelephonesFormatted
            End Get
        End Property
        ''' <summary>
        ''' The formatted phone and fax text comes from _MyAdresse, like the other formatted address
        ''' properties.
        ''' </summary>
        Public ReadOnly Property TelephonesFaxFormatted As String Implements IAdresse.TelephonesFaxFormatted
            Get
                Return _MyAdresse.TelephonesFaxFormatted
            End Get
        End Property
        ''' <summary>
        ''' The comparison is made entirely by the embedded address, so it sees exactly the fields
        ''' that SetCompleteAdresse and the loader put there.
        ''' </summary>
        Public Function CompareAdresse(otherAdresse As IAdresse) As Boolean Implements IAdresse.CompareAdresse
            Return _MyAdresse.CompareAdresse(otherAdresse)
        End Function

        ''' <summary>
        ''' These private explicit implementations are reachable only through an IAdresse reference.
        ''' They forward to _MyAdresse, so interface callers read the same stored address that is
        ''' written to the database.
        ''' </summary>
        Private ReadOnly Property IAdresse_Destinataire1 As String Implements IAdresse.Destinataire1
            Get
                Return _MyAdresse.Destinataire1
            End Get
        End Property
        Private ReadOnly Property IAdresse_Destinataire2 As String Implements IAdresse.Destinataire2
            Get
                Return _MyAdresse.Destinataire2
            End Get
        End Property
        Private ReadOnly Property IAdresse_ComplementAdresse As String Implements IAdresse.ComplementAdresse
            Get
                Return _MyAdresse.ComplementAdresse
            End Get
        End Property
        Private ReadOnly Property IAdresse_AdresseVoie As String Implements IAdresse.AdresseVoie
            Get
                Return _MyAdresse.AdresseVoie
            End Get
        End Property
        Private ReadOnly Property IAdresse_DistributionSpeciale As String Implements IAdresse.DistributionSpeciale
            Get
                Return _MyAdresse.DistributionSpeciale
            End Get
        End Property
        Private ReadOnly Property IAdresse_CodePostal As String Implements IAdresse.CodePostal
            Get
                Return _MyAdresse.CodePostal
            End Get
        End Property
        Private ReadOnly Property IAdresse_Commune As String Implements IAdresse.Commune
            Get
                Return _MyAdresse.Commune
            End Get
        End Property
        Private ReadOnly Property IAdresse_Pays As String Implements IAdresse.Pays
            Get
                Return _MyAdresse.Pays
            End Get
        End Property
        ''' <summary>
        ''' Telephone, fax and mail are not filled from the invoice row when it loads. They hold
        ''' only what SetCompleteAdresse copied in, or the defaults of a new Adresse.
        ''' </summary>
        Private ReadOnly Property IAdresse_Telephone1 As String Implements IAdresse.Telephone1
            Get
                Return _MyAdresse.Telephone1
            End Get
        End Property
        Private ReadOnly Property IAdresse_Telephone2 As String Implements IAdresse.Telephone2
            Get
                Return _MyAdresse.Telephone2
            End Get
        End Property
        Private ReadOnly Property IAdresse_Fax As String Implements IAdresse.Fax
            Get
                Return _MyAdresse.Fax
            End Get
        End Property
        Private ReadOnly Property IAdresse_Mail As String Implements IAdresse.Mail
            Get
                Return _MyAdresse.Mail
            End Get
        End Property
        ''' <summary>
        ''' This returns the same value as the public NomContact, for callers that hold the object
        ''' as a read-only IAdresse.
        ''' </summary>
        Private ReadOnly Property IAdresse_NomContact As String Implements IAdresse.NomContact
            Get
                Return _MyAdresse.NomContact
            End Get
        End Property

        ''' <summary>
        ''' The piece type is fixed to Facture for every instance, so a bordereau listing can tell
        ''' invoices apart from other kinds of pieces.
        ''' </summary>
        Public ReadOnly Property TypePiece As TypeBilanCvo Implements IElementBordereauAtm.TypePiece
            Get
                Return TypeBilanCvo.Facture
            End Get
        End Property
        Public ReadOnly Property LibelleTypePiece As String Implements IElementBordereauAtm.LibelleTypePiece
            Get
                Return "Facture"
            End Get
        End Property
        ''' <summary>
        ''' The date is chosen the same way as LibellePiece. An invoice with a title uses the title
        ''' date, and one without a title falls back to its creation date.
        ''' </summary>
        Public ReadOnly Property DatePiece As DateOnly Implements IElementBordereauAtm.DatePiece
            Get
                Return If(HasTitre, DateTitre, DateCreation)
            End Get
        End Property
        ''' <summary>
        ''' With a title, the label is the full title number. Without one, it is the full order
        ''' number, so the label and DatePiece always describe the same reference.
        ''' </summary>
        Public ReadOnly Property LibellePiece As String Implements IElementBordereauAtm.LibellePiece
            Get
                Return If(HasTitre, LibelleNumeroTitreComplet, LibelleNumeroOrdreComplet)
            End Get
        End Property
        ''' <summary>
        ''' The invoice keeps no CVO flag of its own. The answer comes entirely from the bilan.
        ''' </summary>
        Public ReadOnly Property HasCvo As Boolean Implements IElementBordereauAtm.HasCvo
            Get
                Return BilanCvo.HasCvo
            End Get
        End Property
        ''' <summary>
        ''' Propri�t� inutilis�e car pas de cvo pour chaque esp�ce pour une facture, uniquement un montant global. Pour les factures rattach�es aux titres MUSE, chaque esp�ce 
        ''' de cvo est renseign�e dans le bilan des cvo
        ''' </summary> 
        Public ReadOnly Property CvoBovin As MontantCvo
            Get
                ' Each species amount below is read straight from BilanCvo. The invoice stores
                ' none of these values.
                Return BilanCvo.CvoBovin
            End Get
        End Property
        Public ReadOnly Property CvoForfaitBovin As MontantCvo
            Get
                Return BilanCvo.CvoForfaitBovin
            End Get
        End Property
        Public ReadOnly Property CvoOvin As MontantCvo
            Get
                Return BilanCvo.CvoOvin
            End Get
        End Property
        Public ReadOnly Property CvoCaprin As MontantCvo
            Get
                Return BilanCvo.CvoCaprin
            End Get
        End Property
        Public ReadOnly Property CvoOvinCaprin As MontantCvo
            Get
                Return BilanCvo.CvoOvinCaprin
            End Get
        End Property
        Public ReadOnly Property CvoForfaitOC As MontantCvo
            Get
                Return BilanCvo.CvoForfaitOC
            End Get
        End Property
        Public ReadOnly Property CvoEquin As MontantCvo
            Get
                Return BilanCvo.CvoEquin
            End Get
        End Property
        Public ReadOnly Property CvoVolaille As MontantCvo
            Get
                Return BilanCvo.CvoVolaille
            End Get
        End Property
        ''' <summary>
        ''' The total comes from the bilan. It is not summed here from the species properties above.
        ''' </summary>
        Public ReadOnly Property CvoTotal As MontantCvo
            Get
                Return BilanCvo.CvoTotal
            End Get
        End Property
        ''' <summary>
        ''' The species count and the dictionary below are also taken from the bilan as they stand.
        ''' </summary>
        Public ReadOnly Property CvoNombreEspeces As Integer
            Get
                Return BilanCvo.CvoNombreEspeces
            End Get
        End Property
        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary
            Get
                Return BilanCvo.EspeceDictionary
            End Get
        End Property
        ''' <summary>
        ''' A missing bordereau code loads as 0, so any positive code counts as already transferred.
        ''' OnValidating uses this flag to refuse an amount still left to pay.
        ''' </summary>
        Public ReadOnly Property EstReverseAtm As Boolean
            Get
                Return _CdBordereauATM > 0
            End Get
        End Property
        ''' <summary>
        ''' Throws ArgumentNullException for a missing bordereau. Passing Nothing is kept for
        ''' OterReversementAtm, which uses it to remove the link through the same MajReversementATM
        ''' routine.
        ''' </summary>
        Public Function ReverserAtm(bord As BordereauAtm) As Boolean
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            Return MajReversementATM(bord)
        End Function
        ''' <summary>
        ''' Shares MajReversementATM with ReverserAtm. Nothing as the bordereau means the transfer
        ''' is removed.
        ''' </summary>
        Public Function OterReversementAtm() As Boolean
            Return MajReversementATM(Nothing)
        End Function
        ''' <summary>
        ''' Exposes the invoice year under a second name. No value is computed.
        ''' </summary>
        Public ReadOnly Property Campagne As Annee
            Get
                Return Annee
            End Get
        End Property

#End Region
#Region "Methodes"

        ''' <summary>
        ''' The base class gets a fresh row through this property, always looked up by the current
        ''' IdFacture.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(IdFacture)
            End Get
        End Property
        ''' <summary>
        ''' Each read of this property creates a new data worker. It is not cached between saves.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Sends only the status and the computed figures to the statistics procedure: gross,
        ''' discount, net, reduction and total amounts (each as HT, TVA and TTC), the amount paid,
        ''' the amount remaining, the article and payment counts, and the last payment date. The
        ''' invoice's own columns are left alone. On success the row is read back and _stats rebuilt
        ''' from it, so the cached statistics match what the database now holds. On failure _stats
        ''' is unchanged and False is returned.
        ''' </summary>
        Private Function SaveOnlyStatistiqueToDatabase() As Boolean
            Dim param_idFact As New SqlParameter("@IdFacture", SqlDbType.Int) With {.Value = FillParameter(IdFacture)}
            Dim param_statut As New SqlParameter("@Statut", SqlDbType.VarChar, 2) With {.Value = FillParameter(Statut)}
            Dim param_brut_ht As New SqlParameter("@BrutHT", SqlDbType.Decimal) With {.Value = Brut.HT}
            Dim param_brut_Tva As New SqlParameter("@BrutTVA", SqlDbType.Decimal) With {.Value = Brut.Tva}
            Dim param_brut_ttc As New SqlParameter("@BrutTTC", SqlDbType.Decimal) With {.Value = Brut.Ttc}
            Dim param_rem_ht As New SqlParameter("@RemiseHT", SqlDbType.Decimal) With {.Value = Remise.HT}
            Dim param_rem_Tva As New SqlParameter("@RemiseTVA", SqlDbType.Decimal) With {.Value = Remise.Tva}
            Dim param_rem_ttc As New SqlParameter("@RemiseTTC", SqlDbType.Decimal) With {.Value = Remise.Ttc}
            Dim param_net_ht As New SqlParameter("@NetHT", SqlDbType.Decimal) With {.Value = Net.HT}
            Dim param_net_Tva As New SqlParameter("@NetTVA", SqlDbType.Decimal) With {.Value = Net.Tva}
            Dim param_net_ttc As New SqlParameter("@NetTTC", SqlDbType.Decimal) With {.Value = Net.Ttc}
            Dim param_totalPaye As New SqlParameter("@TotalPaye", SqlDbType.Decimal) With {.Value = TotalPaye}
            Dim param_restepayer As New SqlParameter("@ResteAPayer", SqlDbType.Decimal) With {.Value = RestePayer}
            Dim param_NbArts As New SqlParameter("@NbArticles", SqlDbType.Int) With {.Value = NombreArticles}
            Dim param_NbPaiements As New SqlParameter("@NbPaiements", SqlDbType.Int) With {.Value = NombrePaiements}
            Dim param_DerPaiement As New SqlParameter("@DerniereDatePaiement", SqlDbType.DateTime) With {.Value = FillParameter(DerniereDatePaiement)}
            Dim param_dimHT As New SqlParameter("@DiminutionHT", SqlDbType.Decimal) With {.Value = Diminution.HT}
            Dim param_dimTVA As New SqlParameter("@DiminutionTVA", SqlDbType.Decimal) With {.Value = Diminution.Tva}
            Dim param_dimTTC As New SqlParameter("@DiminutionTTC", SqlDbType.Decimal) With {.Value = Diminution.Ttc}
            Dim param_TotHT As New SqlParameter("@TotalHT", SqlDbType.Decimal) With {.Value = Total.HT}
            Dim param_TotTVA As New SqlParameter("@TotalTVA", SqlDbType.Decimal) With {.Value = Total.Tva}
            Dim param_TotTTC As New SqlParameter("@TotalTTC", SqlDbType.Decimal) With {.Value = Total.Ttc}
            ' The parameters are passed by name to a stored procedure, so their order in this call
            ' does not have to follow the procedure's own order.
            Dim res As DbResult = ExecuteNonQuery(CommandType.StoredProcedure,
                                                  "dbo.Action_FAC_FACTURE_MajStatistiques",
                                                  param_idFact, param_statut, param_brut_ht, param_brut_Tva, param_brut_ttc, param_rem_ht, param_rem_Tva, param_rem_ttc,
                                                  param_net_ht, param_net_Tva, param_net_ttc, param_totalPaye, param_restepayer, param_NbArts, param_NbPaiements, param_DerPaiement,
                                                  param_dimHT, param_dimTVA, param_dimTTC, param_TotHT, param_TotTVA, param_TotTTC)
            If res.Success Then
                ' The stats are rebuilt from a fresh read of the row, not from the values just
                ' sent. Any figure the procedure changes or adds is therefore picked up.
                _stats = New StatsFacture(ReadData(IdFacture), EstHorsLimite)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Copies one invoice row into the fields. A nullable code column becomes 0, a nullable
        ''' text column becomes an empty string, and a nullable date column becomes Nothing when the
        ''' column is NULL. The rest of the class treats 0 as "not linked". Afterwards every
        ''' lazy-load flag is cleared, the stats are built from the same row and MajLibelleDivers
        ''' runs last, once every field is set.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The key is set before anything else, so later steps that look up related data by
            ' IdFacture use this row's ID.
            SetObjectDatabasePrimaryKeyValue(CInt(dRow("IDFacture")))
            Dim _TypeTiers As TypeTiersEnum = CType(dRow("TypeTiers"), TypeTiersEnum)
            ' A holder number is attached only for a tiers of type Detenteur whose NumDetenteur
            ' column is not NULL, and it is trimmed. For example, type Detenteur with NumDetenteur
            ' "0123 " gives the three-part identifier with "0123". Any other case uses the
            ' two-part identifier.
            _NumeroTiers = If(_TypeTiers = TypeTiersEnum.Detenteur And Not dRow.IsNull("NumDetenteur"),
                New IdentifiantTiers(dRow("NumeroTiers").ToString, _TypeTiers, dRow("NumDetenteur").ToString.Trim),
                New IdentifiantTiers(dRow("NumeroTiers").ToString, _TypeTiers))
            _TypeFacture = dRow("TypeFacture").ToString
            _CdPrestation = CInt(dRow("CdPrestation"))
            ' The year is built from the text of the column. On save, Notation2Chiffres writes it
            ' back in two-digit form.
            _Annee = New Annee(dRow("Annee").ToString)
            _NumOrdre = CShort(dRow("NumOrdre"))
            CodeOrganisme = dRow("CdOrganisme").ToString
            _DtCreation = DateOnlyHelper.FromDB(dRow, "DtCreation")
            _UserCreation = dRow("UserCreation").ToString
            _OrigineCreation = dRow("OrigineCreation").ToString
            _DtMiseEnFact = DateOnlyHelper.FromDB(dRow, "DtMiseEnFact")
            ' A NULL billing-request code becomes 0. OnValidating asks for the billing and
            ' payment-limit dates only when this code is not 0.
            _CdDemFacturation = If(Not dRow.IsNull("CdDemandeFact"), CInt(dRow("CdDemandeFact")), 0)
            _DtLimitePaiement = DateOnlyHelper.FromDB(dRow, "DtLimitePaiement")
            _Annule = CBool(dRow("Annule"))
            ' DtAnnulation and DtRealisationPrestation are read with CDate. The other dates go
            ' through DateOnlyHelper.FromDB.
            _DtAnnulation = If(Not dRow.IsNull("DtAnnulation"), CDate(dRow("DtAnnulation")), Nothing)
            _MotifAnnulation = If(Not dRow.IsNull("MotifAnnulation"), dRow("MotifAnnulation").ToString, String.Empty)
            _UserAnnulation = If(Not dRow.IsNull("UserAnnulation"), dRow("UserAnnulation").ToString, String.Empty)
            _SectCL = If(Not dRow.IsNull("SectCL"), dRow("SectCL").ToString, String.Empty)
            _CdCommande = If(Not dRow.IsNull("CdCommande"), CInt(dRow("CdCommande")), 0)
            _CdLotPaiements = If(Not dRow.IsNull("CdLotPaiements"), CInt(dRow("CdLotPaiements")), 0)
            ' The 0S literal keeps both branches of If typed as Short, matching the SmallInt
            ' column.
            _OrdreLotPaiements = If(Not dRow.IsNull("OrdreLotPaiements"), CShort(dRow("OrdreLotPaiements")), 0S)
            _AnneeMoisCL = If(Not dRow.IsNull("MoisCL"), dRow("MoisCL").ToString.Trim, String.Empty)
            _Observations = If(Not dRow.IsNull("Observations"), dRow("Observations").ToString.Trim, String.Empty)
            _CdComplementCotisation = If(Not dRow.IsNull("CdComplCotisation"), CInt(dRow("CdComplCotisation")), 0)
            _DtValeur = DateOnlyHelper.FromDB(dRow, "DtValeur")
            _DtRealisationPrestation = If(Not dRow.IsNull("DtRealisationPrestation"), CDate(dRow("DtRealisationPrestation")), Nothing)
            ' A NULL here loads as 0, which makes EstReverseAtm False.
            _CdBordereauATM = If(Not dRow.IsNull("CdBordereauATM"), CInt(dRow("CdBordereauATM")), 0)
            _CdMuseTitre = If(Not dRow.IsNull("CdMuseTitre"), CInt(dRow("CdMuseTitre")), 0)
            ' TauxRemise, Annule and the other columns read without an IsNull check are expected
            ' to hold a value. A NULL in them would make the conversion throw.
            _TauxRemise = CDec(dRow("TauxRemise"))
            _OctagriUserCreation = If(Not dRow.IsNull("OctagriUserCreation"), dRow("OctagriUserCreation").ToString, String.Empty)
            ' A new Adresse is created on every load, and only its eight postal fields are set
            ' from the row. Address data from before the reload is not carried over.
            _MyAdresse = New Adresse() : With _MyAdresse
                .SetDestinataire1(dRow("Destinataire1").ToString)
                .SetDestinataire2(dRow("Destinataire2").ToString)
                .SetComplementAdresse(dRow("ComplAdresse").ToString)
                .SetAdresseVoie(dRow("AdresseVoie").ToString)
                .SetDistributionSpeciale(dRow("DistribSpeciale").ToString)
                .SetCodePostal(dRow("CPostal").ToString)
                .SetCommune(dRow("Commune").ToString)
                .SetPays(dRow("Pays").ToString)
            End With
            ' Clearing these flags makes each related collection or object load again from the
            ' database on next use. DependanceUpdateBeforeModifying checks the flags, so after a
            ' reload it will not save collections that belonged to the previous state.
            _Loaded_Articles = False
            _Loaded_Diminutions = False
            _Loaded_Paiements = False
            _Loaded_Tiers = False
            _Loaded_LotPaiements = False
            _Loaded_Commande = False
            _Loaded_ComplementCotisation = False
            _Loaded_DemandeFacturation = False
            _Loaded_Editions = False
            _Loaded_MuseDiminutionsRecette = False
            _Loaded_CommandesOctagri = False
            ' The stats come from the same row as the fields, so totals and status agree with the
            ' data just loaded.
            _stats = New StatsFacture(dRow, EstHorsLimite)
            MajLibelleDivers()
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_FACTURE",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IDFacture", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New SqlParameter("@TypeTiers", SqlDbType.Int) With {.Value = FillParameter(CInt(_NumeroTiers.TypeTiers))},
                New SqlParameter("@NumeroTiers", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.Numero)},
                New SqlParameter("@NumDetenteur", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.NumeroDetenteur)},
                New SqlParameter("@TypeFacture", SqlDbType.VarChar) With {.Value = FillParameter(_TypeFacture)},
                New SqlParameter("@CdPrestation", SqlDbType.Int) With {.Value = FillParameter(_CdPrestation)},
                New SqlParameter("@Annee", SqlDbType.VarChar) With {.Value = FillParameter(_Annee.Notation2Chiffres)},
                New SqlParameter("@NumOrdre", SqlDbType.SmallInt) With {.Value = FillParameter(_NumOrdre)},
                New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
                New SqlParameter("@DtCreation", SqlDbType.Date) With {.Value = FillParameter(_DtCreation)},
                New SqlParameter("@UserCreation", SqlDbType.VarChar) With {.Value = FillParameter(_UserCreation)},
                New SqlParameter("@OrigineCreation", SqlDbType.VarChar) With {.Value = FillParameter(_OrigineCreation)},
                New SqlParameter("@DtMiseEnFact", SqlDbType.Date) With {.Value = FillParameter(_DtMiseEnFact)},
                New SqlParameter("@CdDemandeFact", SqlDbType.Int) With {.Value = FillParameter(_CdDemFacturation)},
                New SqlParameter("@DtLimitePaiement", SqlDbType.Date) With {.Value = FillParameter(_DtLimitePaiement)},
                New SqlParameter("@Annule", SqlDbType.Bit) With {.Value = FillParameter(_Annule)},
                New SqlParameter("@DtAnnulation", SqlDbType.DateTime) With {.Value = FillParameter(_DtAnnulation)},
                New SqlParameter("@MotifAnnulation", SqlDbType.VarChar) With {.Value = FillParameter(_MotifAnnulation)},
                New SqlParameter("@UserAnnulation", SqlDbType.VarChar) With {.Value = FillParameter(_UserAnnulation)},
                New SqlParameter("@SectCL", SqlDbType.VarChar) With {.Value = FillParameter(_SectCL)},
                New SqlParameter("@CdCommande", SqlDbType.Int) With {.Value = FillParameter(_CdCommande)},
                New SqlParameter("@CdLotPaiements", SqlDbType.Int) With {.Value = FillParameter(_CdLotPaiements)},
                New SqlParameter("@OrdreLotPaiements", SqlDbType.SmallInt) With {.Value = FillParameter(_OrdreLotPaiements)},
                New SqlParameter("@MoisCL", SqlDbType.VarChar) With {.Value = FillParameter(_AnneeMoisCL)},
                New SqlParameter("@Observations", SqlDbType.VarChar) With {.Value = FillParameter(_Observations)},
                New SqlParameter("@CdComplCotisation", SqlDbType.Int) With {.Value = FillParameter(_CdComplementCotisation)},
                New SqlParameter("@DtValeur", SqlDbType.Date) With {.Value = FillParameter(_DtValeur)},
                New SqlParameter("@DtRealisationPrestation", SqlDbType.DateTime) With {.Value = FillParameter(_DtRealisationPrestation)},
                New SqlParameter("@CdBordereauATM", SqlDbType.Int) With {.Value = FillParameter(_CdBordereauATM)},
                New SqlParameter("@CdMuseTitre", SqlDbType.Int) With {.Value = FillParameter(_CdMuseTitre)},
                New SqlParameter("@TauxRemise", SqlDbType.Decimal) With {.Value = FillParameter(_TauxRemise)},
                New SqlParameter("@OctagriUserCreation", SqlDbType.VarChar) With {.Value = FillParameter(_OctagriUserCreation)},
                New SqlParameter("@Destinataire1", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.Destinataire1)},
                New SqlParameter("@Destinataire2", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.Destinataire2)},
                New SqlParameter("@ComplAdresse", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.ComplementAdresse)},
                New SqlParameter("@AdresseVoie", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.AdresseVoie)},
                New SqlParameter("@DistribSpeciale", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.DistributionSpeciale)},
                New SqlParameter("@CPostal", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.CodePostal)},
                New SqlParameter("@Commune", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.Commune)},
                New SqlParameter("@Pays", SqlDbType.VarChar) With {.Value = FillParameter(_MyAdresse.Pays)})
            ' If the base class rejects the update results, the add-only read-back and statistics
            ' steps below are skipped.
            If Not ProcessEntityWithUpdateResults(queryResult) Then Return False
            ' The procedure numbers a new invoice within its organisation and year: the number is read back, and the
            ' statistics of the new row (status, totals) are written now that it has its key.
            If mode = "A" Then
                ' ReadData uses IdFacture, which by this point holds the key returned for the new
                ' row.
                Dim dRow As DataRow = ReadData(IdFacture)
                ' If the row cannot be read back, _NumOrdre keeps its value from before the save.
                If dRow IsNot Nothing Then _NumOrdre = CShort(dRow("NumOrdre"))
                If Not SaveOnlyStatistiqueToDatabase() Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' After an insert, each article, reduction and payment not marked Deleted gets the new
        ''' invoice key and is saved one by one, in that order. The first failure returns False at
        ''' once, and the later children stay unsaved. The CVO bilan is then rebuilt from the
        ''' invoice as it now stands, with its saved lines. It is written only when it actually
        ''' carries CVO.
        ''' </summary>
        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            For Each i In Articles
                If i.DataState <> DataState.Deleted Then
                    i.CodeFacture = IdFacture
                    If i.SaveToDatabase() = False Then Return False
                End If
            Next
            For Each i In Diminutions
                If i.DataState <> DataState.Deleted Then
                    i.CodeFacture = IdFacture
                    If i.SaveToDatabase() = False Then Return False
                End If
            Next
            For Each i In Paiements
                If i.DataState <> DataState.Deleted Then
                    i.CodeFacture = IdFacture
                    If i.SaveToDatabase() = False Then Return False
                End If
            Next
            ' The bilan is built only after the children are saved, so it is computed from this
            ' invoice and its saved lines.
            _BilanCvo = New BilanCvoFacture(Me)
            If _BilanCvo.HasCvo Then
                If Not _BilanCvo.SaveToDatabase() Then Return False
            End If
            Return MyBase.DependanceUpdateAfterAdding()
        End Function
        ''' <summary>
        ''' A collection is saved only if its loaded flag is set, it exists and it is dirty, so a
        ''' collection that was never fetched is not touched. Articles are saved first, then
        ''' reductions, then payments, then the bilan. Only articles get the invoice key written
        ''' here, on every line not marked Deleted.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            If _Loaded_Articles AndAlso Articles IsNot Nothing AndAlso Articles.IsDirty Then
                For Each i In Articles.Where(Function(a) a.DataState <> DataState.Deleted) : i.CodeFacture = IdFacture : Next
                If Not Articles.SaveToDatabase() Then Return False
            End If
            If _Loaded_Diminutions AndAlso Diminutions IsNot Nothing AndAlso Diminutions.IsDirty Then
                If Not Diminutions.SaveToDatabase() Then Return False
            End If
            If _Loaded_Paiements AndAlso Paiements IsNot Nothing AndAlso Paiements.IsDirty Then
                If Not Paiements.SaveToDatabase() Then Return False
            End If
            ' A bilan without CVO has Delete called on it before the save. A bilan with CVO is
            ' only saved. Either way SaveToDatabase runs, and its failure stops the update.
            If BilanCvo IsNot Nothing Then
                If Not BilanCvo.HasCvo Then
                    If Not BilanCvo.Delete() Then Return False
                End If
                If Not BilanCvo.SaveToDatabase() Then Return False
            End If
            Return MyBase.DependanceUpdateBeforeModifying()
        End Function
        ''' <summary>
        ''' Before the invoice row is deleted, any dirty payments, articles and reductions are
        ''' written out, in that order, so that changes such as DeleteAll markings reach the
        ''' database first. The bilan is written only when it is dirty and marked Deleted, which is
        ''' the state Delete may put it in.
        ''' </summary>
        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            If Paiements IsNot Nothing Then
                If Paiements.IsDirty Then
                    If Not Paiements.SaveToDatabase() Then Return False
                End If
            End If
            If Articles IsNot Nothing Then
                If Articles.IsDirty Then
                    If Not Articles.SaveToDatabase() Then Return False
                End If
            End If
            If Diminutions IsNot Nothing Then
                If Diminutions.IsDirty Then
                    If Not Diminutions.SaveToDatabase() Then Return False
                End If
            End If
            If BilanCvo IsNot Nothing AndAlso BilanCvo.IsDirty Then
                If BilanCvo.DataState = DataState.Deleted Then
                    If Not BilanCvo.SaveToDatabase() Then Return False
                End If
            End If
            Return MyBase.DependanceUpdateBeforeDeleting()
        End Function
        ''' <summary>
        ''' Base validation runs first. The checks then go in a fixed order: year, type, prestation,
        ''' organisme, tiers, holder number, stats, billing-request dates, MUSE title, ATM transfer,
        ''' payment lot and authorisation. The first failure shows its message, sets Validated to
        ''' False and stops, so the user sees one problem at a time.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnValidating(e)
            If _Annee Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'ann�e de la facture n'est pas d�fini !")
                e.Validated = False : Exit Sub
            End If
            If String.IsNullOrEmpty(_TypeFacture) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de la facture n'est pas d�fini !")
                e.Validated = False : Exit Sub
            End If
            If Me.Prestation Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de prestation n'est pas d�fini !")
                e.Validated = False : Exit Sub
            End If
            If Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme �metteur de la facture n'est pas d�fini !")
                e.Validated = False : Exit Sub
            End If
            If Tiers Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le tiers n'est pas d�fini !")
                e.Validated = False : Exit Sub
            End If
            ' A Detenteur tiers with an empty holder number is rejected. Other tiers types do not
            ' need one.
            If _NumeroTiers.TypeTiers = TypeTiersEnum.Detenteur And String.IsNullOrEmpty(_NumeroTiers.NumeroDetenteur) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un num�ro de d�tenteur doit �tre associ� � un tiers de type cheptel !")
                e.Validated = False : Exit Sub
            End If
            ' _stats.Validate gets the whole invoice. No message is shown here when it fails.
            If _stats.Validate(Me) = False Then
                e.Validated = False : Exit Sub
            End If
            ' The two date checks apply only when the invoice is linked to a billing request.
            ' Comparing with Nothing tests for the default DateOnly.
            If _CdDemFacturation <> 0 Then
                If _DtMiseEnFact = Nothing Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une date de mise en facturation est obligatoire lorsqu'une facture est rattach� � une demande de facturation !")
                    e.Validated = False : Exit Sub
                End If
                If _DtLimitePaiement = Nothing Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une date limite de paiement est obligatoire lorsqu'une facture est rattach� � une demande de facturation !")
                    e.Validated = False : Exit Sub
                End If
            End If
            ' Once a title copy has been printed (DateEditionCopieTitre is set), the invoice must
            ' keep its title. An invoice with no title and a set copy date is refused.
            If Not HasTitre And DateEditionCopieTitre <> Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La r�f�rence au titre MUSE ne peut �tre supprim�e car il y a eu une �dition de copie de titre suite � l'enregistrement de ce titre MUSE !")
                e.Validated = False : Exit Sub
            End If
            ' An invoice transferred to ATM may have nothing left to pay. For example, a
            ' transferred invoice with RestePayer 12.50 is refused with a critical message showing
            ' the amount.
            If EstReverseAtm And RestePayer > 0 Then
                UserMessage.MessageCritical(WarnTitleSaisieNonValide, "Il n'est pas possible d'avoir une facture avec {0:C2} restant � payer car cette facture est d�j� revers�e � l'ATM !", RestePayer)
                e.Validated = False : Exit Sub
            End If
            ' The lot code and the order within the lot must both be set or both be 0. Code 5 with
            ' order 0 fails the second test, and code 0 with order 3 fails the first.
            If _CdLotPaiements <> 0 Or _OrdreLotPaiements <> 0 Then
                If _CdLotPaiements = 0 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'ordre de classement dans un lot de paiements doit �tre accompagn� du code du lot rattach� !")
                    e.Validated = False
                    Exit Sub
                End If
                If _OrdreLotPaiements = 0 Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le rattachement � un lot de paiements doit �tre accompagn�e de son ordre de classement!")
                    e.Validated = False
                    Exit Sub
                End If
            End If
            ' When the authorisation check fails, Reload discards the pending edits by reading the
            ' row again before the save is refused.
            If Not CheckAutorisationWhileValidation() Then
                Reload()
                e.Validated = False
                Exit Sub
            End If
        End Sub
        ''' <summary>
        ''' Checks in turn the links that forbid deletion: order, contribution complement, payments,
        ''' editions, billing request, payment lot and MUSE title. The first blocking link shows a
        ''' message and returns False. Only when none applies are the articles cleared, a stored
        ''' bilan deleted, and the base Delete run.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' The invariant format puts the invoice ID into the title of every refusal message,
            ' for example "[ID: 42]".
            Dim title As String = "Facture - Suppression non autoris�e [ID: {0}]".ToFormatInvariant(IdFacture)
            If CodeCommande <> 0 Then
                UserMessage.MessageWarning(title, "La suppression de cette facture n'est pas autoris�e car elle est rattach�e � une commande !")
                Return False
            End If
            If CodeComplementCotisation <> 0 Then ' 19/08/2021 Nothing permettait la suppression si une seule facture de re�u portant le num�ro du compl�ment de cotisation
                UserMessage.MessageWarning(title, "La suppression de cette facture n'est pas autoris�e car elle est rattach�e � un compl�ment de cotisation !")
                Return False
            End If
            ' Any entry in Paiements blocks deletion here, so callers that remove the payments
            ' must do so before this check.
            If Paiements.Count > 0 Then
                UserMessage.MessageWarning(title, "La suppression de cette facture n'est pas autoris�e car elle poss�de des paiements !")
                Return False
            End If
            If EditHistos IsNot Nothing AndAlso EditHistos.Count > 0 Then
                UserMessage.MessageWarning(title, "La suppression de cette facture n'est pas autoris�e car elle poss�de des �ditions rattach�es !")
                Return False
            End If
            If CodeDemandeFacturation <> 0 Then
                UserMessage.MessageWarning(title, "La suppression de cette facture n'est pas autoris�e car elle a fait l'objet d'une demande de facturation par la comptabilit� !")
                Return False
            End If
            If CodeLotPaiements <> 0 Then
                UserMessage.MessageWarning(title, "La suppression de ce re�u n'est pas autoris�e car il fait partie d'un lot de paiement !")
                Return False
            End If
            If HasTitre Then
                UserMessage.MessageWarning(title, "La suppression de cette facture n'est pas autoris�e car elle est rattach�e � un titre �mis par le service comptable !")
                Return False
            End If
            ' On efface les enregistrements dans la table "articles" (si oui il s'agit d'une seule commande)
            Articles.Clear()
            ' on supprime le bilan CVO si besoin...
            If BilanCvo IsNot Nothing Then
                ' A bilan still in the Added state has never been written, so there is no stored
                ' row to delete.
                If BilanCvo.DataState <> DataState.Added Then
                    If Not BilanCvo.Delete() Then Return False
                End If
            End If
            Return MyBase.Delete()
        End Function

        ''' <summary>
        ''' Only the order the invoice is linked to may delete it. A missing order, an unlinked
        ''' invoice or a different order ID returns False with nothing changed. The link is cleared
        ''' before Delete runs, so Delete's order check no longer blocks. Payments, articles and
        ''' reductions are marked for deletion first, and the related editions must load, before
        ''' Delete's remaining checks apply.
        ''' </summary>
        Friend Function DeleteWithCommande(cde As Commande) As Boolean
            If cde Is Nothing Then Return False
            If _CdCommande = 0 Then Return False
            If cde.IdCommande <> _CdCommande Then Return False
            _CdCommande = 0
            Paiements.DeleteAll()
            Articles.DeleteAll()
            Diminutions.DeleteAll()
            If Not LoadRelatedEditionsForDelete() Then Return False
            Return Delete()
        End Function

#End Region
    End Class

End Namespace
