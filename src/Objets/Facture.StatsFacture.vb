' Extends the invoice entity with four groups of members: period filtering of diminutions, a
' past-due evaluation used for reminders, a nested statistics object, and shared loaders and
' database checks. GetPaiementDiminutionPeriode walks either the invoice's own diminutions and
' payments or those of its Cotes, then follows each payment to the invoice it was recovered on.
' StatsFacture keeps two parallel sets of figures: a snapshot read from the database row, and a
' working copy that its properties expose. Both sets travel through a hand-ordered fast
' serializer. The Load overloads each run one stored procedure and turn the returned row into a
' Facture, or return Nothing when no row comes back.
Imports Lordaren.Serialization
Imports Microsoft.Data.SqlClient
Imports Lordaren.InterServices.Objets
Imports System.Security
Imports GallaTor
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports GallaTor.TimeDateHelpers
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.Facturation.Objets
Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Lordaren.Facturation.Editions
Imports GallaTor.Extensions

Namespace Objets

    Partial Public Class Facture
        Inherits BaseLordarenUpdatableDataEntity
        Implements ITiersInformation, ICopyable(Of Facture), IUpdatableAdresse, IFactureEntity, IElementBordereauAtm

#Region "Consolidation"

        ''' <summary>
        ''' Gathers the diminutions that count for the period dtDebut..dtFin (bounds included).
        ''' Cancelled and settled diminutions are left out, and so are those tied to a rappel other
        ''' than rappelCoti. A consolidated invoice reads its diminutions and payments through its Cotes, not
        ''' its own lists.
        ''' </summary>
        Public Function GetPaiementDiminutionPeriode(ByVal dtDebut As Date, ByVal dtFin As Date, ByVal rappelCoti As BilanCvoCotisation) As IEnumerable(Of Diminution)

            Dim query As IEnumerable(Of Diminution)

            ' Collects direct diminutions first and then those found on recovering invoices, so
            ' the result may combine both sources.
            Dim dims = New List(Of Diminution)

            Dim getDims As IEnumerable(Of Diminution)
            Dim getPaiements As IEnumerable(Of Paiement)
            ' A consolidated invoice flattens every Cote's lists. Diminutions are filtered by
            ' DateValeur within the inclusive bounds, and payments are filtered by their bank
            ' value date.
            If Me.IsConsolidee Then
                getDims = From Cote In Me.Cotes From Diminution In Cote.Diminutions Where Diminution.DateValeur.IsBetweenIncluded(dtDebut, dtFin) Where Diminution.Statut <> Enums.EtatPaiementDimFact.Annule Where Diminution.Statut <> Enums.EtatPaiementDimFact.Solde Where Diminution.RappelCoti Is Nothing OrElse Diminution.RappelCoti Is rappelCoti Select Diminution
                getPaiements = From Cote In Me.Cotes From Paiement In Cote.Paiements Where Paiement.DateValeurBancaire.IsBetweenIncluded(dtDebut, dtFin) Select Paiement
            Else
                getDims = From Diminution In Me.Diminutions Where Diminution.DateValeur.IsBetweenIncluded(dtDebut, dtFin) Where Diminution.Statut <> Enums.EtatPaiementDimFact.Annule Where Diminution.Statut <> Enums.EtatPaiementDimFact.Solde Where Diminution.RappelCoti Is Nothing OrElse Diminution.RappelCoti Is rappelCoti
                getPaiements = From Paiement In Me.Paiements Where Paiement.DateValeurBancaire.IsBetweenIncluded(dtDebut, dtFin)
            End If
            dims.AddRange(getDims)
            ' Each payment in the period is traced to the invoice that recovered it. Diminutions
            ' there that settle this exact payment are then added.
            If getPaiements IsNot Nothing AndAlso getPaiements.Any() Then
                For Each paiement In getPaiements
                    ' A payment with no destination invoice contributes nothing further.
                    Dim factureRecuperatrice = RecuperationParComplementCotisationInfo.GetFactureDestinationOfPaiement(factureRecup:=Me, paiement:=paiement)
                    If factureRecuperatrice IsNot Nothing Then
                        ' Only an upper date bound applies here, so a recovering diminution dated
                        ' before dtDebut is still kept. The match on PaiementToSolde is by
                        ' reference (Is), not by value.
                        Dim [dim] = From Diminution In factureRecuperatrice.Diminutions Where Diminution.DateValeur <= dtFin Where Diminution.Statut <> Enums.EtatPaiementDimFact.Annule Where Diminution.Statut <> Enums.EtatPaiementDimFact.Solde Where Diminution.RappelCoti Is Nothing OrElse Diminution.RappelCoti Is rappelCoti Where Diminution.PaiementToSolde Is paiement
                        dims.AddRange([dim])
                    End If
                Next
            End If
            ' Materialises the combined list so the final filter below runs over a fixed snapshot
            ' rather than re-running the source queries.
            query = dims.ToList()

            ' With a rappel given, the result keeps diminutions with no rappel plus those tied to
            ' that exact rappel. For example, a diminution linked to another rappel is excluded.
            If rappelCoti IsNot Nothing Then
                query = From Diminution In query Where Diminution.RappelCoti Is Nothing OrElse Diminution.RappelCoti Is rappelCoti
            Else
                ' With rappelCoti Nothing, only diminutions attached to no rappel at all remain.
                query = From Diminution In query Where Diminution.RappelCoti Is Nothing
            End If

            Return query
        End Function

        ''' <summary>
        ''' Returns the earliest edition timestamp when asked for First and the latest for any other
        ''' TypeDateFind value. An empty collection yields Nothing, which for Date is the default
        ''' value 01/01/0001 00:00.
        ''' </summary>
        Private Shared Function GetDateEdition(ByVal eTypeDate As TypeDateFind, ByVal editViews As EditHistoViewFactCollection) As Date

            If eTypeDate = TypeDateFind.First Then
                Dim dtEditions = From ed In editViews Order By ed.DateHeureEdition
                Return If(dtEditions.Any(), dtEditions(0).DateHeureEdition, Nothing)
            Else
                Dim dtEditions = From ed In editViews Order By ed.DateHeureEdition Descending
                Return If(dtEditions.Any(), dtEditions(0).DateHeureEdition, Nothing)
            End If

        End Function

#End Region

#Region "Relances"

        ''' <summary>
        ''' Decides whether an invoice counts as past its payment limit. A missing organisme is
        ''' never past due. Non-EDE organismes compare the limit date with today. EDE organismes
        ''' depend on a recent MUSE title, then on an Octagri order, and are otherwise never past
        ''' due.
        ''' </summary>
        Friend Shared Function EvaluerHorsLimite(ByVal org As Organisme, ByVal typFact As String, ByVal dtLimitePaiement As DateOnly, ByVal hasCommandeOctagri As Boolean, ByVal hasTitreMuse As Boolean, ByVal dtTitreMuse As DateOnly) As Boolean

            If org Is Nothing Then
                Return False
            Else

                If org.EstEde Then

                    If hasTitreMuse Then

                        'Pour les EDE, les factures des CRPC sont réglables...
                        If TitreMuse.CheckIfTitreRecent(typFact, dtTitreMuse) Then
                            'ou pendant 1 mois à partir de la création du titre
                            Return If((dtLimitePaiement <> Nothing) AndAlso ((dtTitreMuse.DayNumber - dtLimitePaiement.DayNumber) >= 30), True, False)
                        Else
                            ' A title that is not recent makes the invoice past due whatever its
                            ' limit date.
                            Return True
                        End If

                    ElseIf hasCommandeOctagri Then
                        ' The limit must be set and strictly earlier than today, so an invoice
                        ' whose limit is today is not yet past due. Both operands of And are
                        ' always evaluated.
                        Return (dtLimitePaiement <> Nothing) And (dtLimitePaiement < DateOnlyHelper.Now)
                    Else
                        Return False
                    End If

                Else
                    'Sinon à partir de la date limite de paiement
                    Return (dtLimitePaiement <> Nothing) And (dtLimitePaiement < DateOnlyHelper.Now)
                End If

            End If

        End Function

        ''' <summary>
        ''' Event payload carrying a mutable SaveResult flag back to whoever raised
        ''' NeedSaveToDatabase. It starts False, so a handler that does not set it leaves a failure
        ''' result.
        ''' </summary>
        <DebuggerStepThrough()>
        Private NotInheritable Class NeedSaveToDatabaseEventArgs
            Inherits EventArgs

            Public Property SaveResult As Boolean = False

        End Class
#End Region


#Region "Non-modifiable stats"

        <Serializable()>
        Partial Private NotInheritable Class StatsFacture : Inherits SerializablePropertyTrackingObject


#Region "ns member(s) : DB"

            ''' <summary>
            ''' Values as read from the database row. Apart from _DbAjustementSuiteTitre, they are
            ''' only set by the constructors and by deserialization and are kept alongside the
            ''' working values below.
            ''' </summary>
            Private _IdFacture As Integer
            Private _DbStatut As String
            Private _DbBrut As Montant
            Private _DbRemise As Montant
            Private _DbNet As Montant
            Private _DbAjustementSuiteTitre As Decimal
            Private _DbTotalPaye As Decimal
            Private _DbResteAPayer As Decimal
            Private _DbNbArticles As Integer
            Private _DbNbPaiements As Integer
            Private _DbDerniereDatePaiement As DateOnly
            Private _DbDiminution As Montant
            Private _DbTotal As Montant

#End Region

#Region "ModifiableStats"

            ''' <summary>
            ''' Working values returned by the public properties. The DataRow constructor seeds them
            ''' from the _Db fields.
            ''' </summary>
            Private _Statut As String
            Private _Brut As Montant
            Private _Remise As Montant
            Private _Net As Montant
            Private _MontantTotal As Decimal
            Private _TotalPaye As Decimal
            Private _ResteAPayer As Decimal
            Private _NbArticles As Integer
            Private _NbPaiements As Integer
            Private _DerniereDatePaiement As DateOnly
            Private _Diminution As Montant
            Private _Total As Montant

            ''' <summary>
            ''' Built from _Statut and a past-due flag. It supplies Etat, the status labels and
            ''' EstImpaye.
            ''' </summary>
            Private _StatutFacture As StatutFacture
#End Region

#Region "State"

            ''' <summary>
            ''' Guard and tracking flags. Both constructors reset them to False and an empty Guid,
            ''' and the serializer carries them unchanged.
            ''' </summary>
            Private _Evaluate_EnCours As Boolean
            Private _DetermineStatut_EnCours As Boolean
            Private _IsDirty As Boolean
            Private _SavingLock As Guid

#End Region

#Region "Events"

            ''' <summary>
            ''' Raised through OnNeedToSaveDatabase. Subscribers receive the stats object as sender
            ''' and may set SaveResult on the arguments.
            ''' </summary>
            Public Event NeedSaveToDatabase As EventHandler(Of NeedSaveToDatabaseEventArgs)

            Private Sub OnNeedToSaveDatabase(ByVal e As NeedSaveToDatabaseEventArgs)
                RaiseEvent NeedSaveToDatabase(Me, e)
            End Sub

#End Region

#Region "Constructors"

            ''' <summary>
            ''' Blank statistics: status "ND", empty amounts, zero counts and a default date in both
            ''' sets. The StatutFacture is built as not past due.
            ''' </summary>
            Public Sub New()
                MyBase.New()

                Me._DbStatut = "ND"
                Me._DbBrut = New Montant
                Me._DbRemise = New Montant
                Me._DbNet = New Montant
                Me._DbAjustementSuiteTitre = Decimal.Zero
                Me._DbTotalPaye = Decimal.Zero
                Me._DbResteAPayer = Decimal.Zero
                Me._DbNbArticles = 0
                Me._DbNbPaiements = 0
                Me._DbDerniereDatePaiement = Nothing
                Me._DbDiminution = New Montant
                Me._DbTotal = New Montant

                Me._Statut = "ND"
                Me._Brut = New Montant
                Me._Remise = New Montant
                Me._Net = New Montant
                Me._MontantTotal = Decimal.Zero
                Me._TotalPaye = Decimal.Zero
                Me._ResteAPayer = Decimal.Zero
                Me._NbArticles = 0
                Me._NbPaiements = 0
                Me._DerniereDatePaiement = Nothing
                Me._Diminution = New Montant
                Me._Total = New Montant

                Me._StatutFacture = New StatutFacture(_Statut, False)

                Me._Evaluate_EnCours = False
                Me._DetermineStatut_EnCours = False
                Me._IsDirty = False
                Me._SavingLock = Guid.Empty
            End Sub

            ''' <summary>
            ''' Loads both value sets from one invoice row. A null row throws ArgumentNullException.
            ''' Only AjustementSuiteTitre may be NULL (it becomes zero). Other numeric columns go
            ''' through CInt/CDec, which raise InvalidCastException on DBNull.
            ''' </summary>
            Public Sub New(ByVal dRow As DataRow, ByVal bEstHorsLimite As Boolean)
                MyBase.New()

                ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

                Me._DbBrut = New Montant
                Me._DbRemise = New Montant
                Me._DbNet = New Montant
                Me._DbDiminution = New Montant
                Me._DbTotal = New Montant

                Me._IdFacture = CInt(dRow("IdFacture"))
                Me._DbStatut = dRow("Statut").ToString()

                Me._DbBrut.HT = CDec(dRow("BrutHT"))
                Me._DbBrut.Tva = CDec(dRow("BrutTVA"))
                Me._DbBrut.Ttc = CDec(dRow("BrutTTC"))
                Me._DbRemise.HT = CDec(dRow("RemiseHT"))
                Me._DbRemise.Tva = CDec(dRow("RemiseTVA"))
                Me._DbRemise.Ttc = CDec(dRow("RemiseTTC"))
                Me._DbNet.HT = CDec(dRow("NetHT"))
                Me._DbNet.Tva = CDec(dRow("NetTVA"))
                Me._DbNet.Ttc = CDec(dRow("NetTTC"))

                Me._DbAjustementSuiteTitre = If(Not dRow.IsNull("AjustementSuiteTitre"), CDec(dRow("AjustementSuiteTitre")), Decimal.Zero)
                Me._DbTotalPaye = CDec(dRow("TotalPaye"))
                Me._DbResteAPayer = CDec(dRow("ResteAPayer"))
                Me._DbNbArticles = CInt(dRow("NbArticles"))
                Me._DbNbPaiements = CInt(dRow("NbPaiements"))
                Me._DbDerniereDatePaiement = DateOnlyHelper.FromDB(dRow, "DerniereDatePaiement")

                Me._DbDiminution.HT = CDec(dRow("DiminutionHT"))
                Me._DbDiminution.Tva = CDec(dRow("DiminutionTVA"))
                Me._DbDiminution.Ttc = CDec(dRow("DiminutionTTC"))

                Me._DbTotal.HT = CDec(dRow("TotalHT"))
                Me._DbTotal.Tva = CDec(dRow("TotalTVA"))
                Me._DbTotal.Ttc = CDec(dRow("TotalTTC"))

                Me._Statut = _DbStatut
                Me._Brut = _DbBrut
                Me._Remise = _DbRemise
                Me._Net = _DbNet
                ' Total due is net TTC minus diminution TTC plus the title adjustment. Example:
                ' 120.00 - 20.00 + 5.00 = 105.00. It is computed once here from the _Db values.
                Me._MontantTotal = _DbNet.Ttc - _DbDiminution.Ttc + Me._DbAjustementSuiteTitre
                Me._TotalPaye = _DbTotalPaye
                Me._ResteAPayer = _DbResteAPayer
                Me._NbArticles = _DbNbArticles
                Me._NbPaiements = _DbNbPaiements
                Me._DerniereDatePaiement = _DbDerniereDatePaiement

                Me._Diminution = _DbDiminution
                Me._Total = _DbTotal

                Me._Evaluate_EnCours = False
                Me._DetermineStatut_EnCours = False
                Me._IsDirty = False
                Me._SavingLock = Guid.Empty

                ' Created last so that it sees the final _Statut together with the caller's
                ' past-due decision.
                Me._StatutFacture = New StatutFacture(Me._Statut, bEstHorsLimite)
            End Sub

            ''' <summary>
            ''' Sets no fields itself; the field values are restored by
            ''' InternalDeserializeOwnedData.
            ''' </summary>
            Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                MyBase.New(info, context)
            End Sub

            <SecurityCritical()>
            Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
                MyBase.GetObjectData(info, context)
            End Sub

#End Region

#Region "Serialization"

            ''' <summary>
            ''' Write order is a contract: snapshot fields, then working fields, then StatutFacture,
            ''' then the four state values. InternalDeserializeOwnedData must read in exactly this
            ''' order and with matching types, so any new field goes into both methods at the same
            ''' position.
            ''' </summary>
            Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
                ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

                MyBase.InternalSerializeOwnedData(writer, context)

                writer.WriteOptimized(Me._IdFacture)
                writer.WriteOptimized(Me._DbStatut)
                writer.WriteObject(Me._DbBrut)
                writer.WriteObject(Me._DbRemise)
                writer.WriteObject(Me._DbNet)
                writer.WriteOptimized(Me._DbAjustementSuiteTitre)
                writer.WriteOptimized(Me._DbTotalPaye)
                writer.WriteOptimized(Me._DbResteAPayer)
                writer.WriteOptimized(Me._DbNbArticles)
                writer.WriteOptimized(Me._DbNbPaiements)
                writer.WriteOptimized(Me._DbDerniereDatePaiement)

                writer.WriteObject(Me._DbDiminution)
                writer.WriteObject(Me._DbTotal)

                writer.WriteOptimized(Me._Statut)
                writer.WriteObject(Me._Brut)
                writer.WriteObject(Me._Remise)
                writer.WriteObject(Me._Net)
                writer.WriteOptimized(Me._MontantTotal)
                writer.WriteOptimized(Me._TotalPaye)
                writer.WriteOptimized(Me._ResteAPayer)
                writer.WriteOptimized(Me._NbArticles)
                writer.WriteOptimized(Me._NbPaiements)
                writer.WriteOptimized(Me._DerniereDatePaiement)

                writer.WriteObject(Me._Diminution)
                writer.WriteObject(Me._Total)
                writer.WriteObject(Me._StatutFacture)

                ' Booleans and the Guid use plain Write and are read back with ReadBoolean and
                ' ReadGuid, not the optimized readers.
                writer.Write(Me._Evaluate_EnCours)
                writer.Write(Me._DetermineStatut_EnCours)
                writer.Write(Me._IsDirty)
                writer.Write(Me._SavingLock)
            End Sub

            ''' <summary>
            ''' Mirrors InternalSerializeOwnedData field for field. A type mismatch or a change in
            ''' order would misread every value after it.
            ''' </summary>
            Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
                ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

                MyBase.InternalDeserializeOwnedData(reader, context)

                With reader

                    Me._IdFacture = .ReadOptimizedInt32
                    Me._DbStatut = .ReadOptimizedString
                    Me._DbBrut = CType(.ReadObject(), Montant)
                    Me._DbRemise = CType(.ReadObject(), Montant)
                    Me._DbNet = CType(.ReadObject(), Montant)
                    Me._DbAjustementSuiteTitre = .ReadOptimizedDecimal
                    Me._DbTotalPaye = .ReadOptimizedDecimal
                    Me._DbResteAPayer = .ReadOptimizedDecimal
                    Me._DbNbArticles = .ReadOptimizedInt32
                    Me._DbNbPaiements = .ReadOptimizedInt32
                    Me._DbDerniereDatePaiement = .ReadOptimizedDateOnly

                    Me._DbDiminution = CType(.ReadObject(), Montant)
                    Me._DbTotal = CType(.ReadObject(), Montant)

                    Me._Statut = .ReadOptimizedString
                    Me._Brut = CType(.ReadObject(), Montant)
                    Me._Remise = CType(.ReadObject(), Montant)
                    Me._Net = CType(.ReadObject(), Montant)
                    Me._MontantTotal = .ReadOptimizedDecimal
                    Me._TotalPaye = .ReadOptimizedDecimal
                    Me._ResteAPayer = .ReadOptimizedDecimal
                    Me._NbArticles = .ReadOptimizedInt32
                    Me._NbPaiements = .ReadOptimizedInt32
                    Me._DerniereDatePaiement = .ReadOptimizedDateOnly

                    Me._Diminution = CType(.ReadObject(), Montant)
                    Me._Total = CType(.ReadObject(), Montant)

                    ' ReadObject can yield Nothing. The properties below handle that case by
                    ' falling back to defaults.
                    Me._StatutFacture = CType(.ReadObject(), StatutFacture)

                    Me._Evaluate_EnCours = .ReadBoolean
                    Me._DetermineStatut_EnCours = .ReadBoolean
                    Me._IsDirty = .ReadBoolean
                    Me._SavingLock = .ReadGuid
                End With
            End Sub

#End Region

#Region "Properties"

            Public ReadOnly Property Statut As String
                Get
                    Return Me._Statut
                End Get
            End Property

            ''' <summary>
            ''' Reports NonDefini when no StatutFacture is present, rather than throwing.
            ''' </summary>
            Public ReadOnly Property Etat As EtatFacture
                Get
                    If Me._StatutFacture Is Nothing Then
                        Return EtatFacture.NonDefini
                    Else
                        Return Me._StatutFacture.Etat
                    End If
                End Get
            End Property

            Public ReadOnly Property LibelleStatutCourt As String
                Get
                    If Me._StatutFacture Is Nothing Then
                        Return String.Empty
                    Else
                        Return Me._StatutFacture.LibelleStatutCourt
                    End If
                End Get
            End Property

            Public ReadOnly Property LibelleStatutLong As String
                Get
                    If Me._StatutFacture Is Nothing Then
                        Return String.Empty
                    Else
                        Return Me._StatutFacture.LibelleStatutLong
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Without a StatutFacture the invoice is reported as not unpaid.
            ''' </summary>
            Public ReadOnly Property EstImpaye As Boolean
                Get
                    If Me._StatutFacture Is Nothing Then
                        Return False
                    Else
                        Return Me._StatutFacture.EstImpaye
                    End If
                End Get
            End Property

            Public ReadOnly Property Brut As Montant
                Get
                    Return Me._Brut
                End Get
            End Property

            Public ReadOnly Property Remise As Montant
                Get
                    Return Me._Remise
                End Get
            End Property

            Public ReadOnly Property Net As Montant
                Get
                    Return Me._Net
                End Get
            End Property

            ''' <summary>
            ''' Rounded on read to two decimals using Decimal.Round's default midpoint-to-even rule:
            ''' 10.125 gives 10.12 and 10.135 gives 10.14. The stored value keeps its full
            ''' precision.
            ''' </summary>
            Public ReadOnly Property MontantTotal As Decimal
                Get
                    Return Decimal.Round(Me._MontantTotal, 2)
                End Get
            End Property

            Public ReadOnly Property TotalPaye As Decimal
                Get
                    Return Decimal.Round(Me._TotalPaye, 2)
                End Get
            End Property

            Public ReadOnly Property RestePayer As Decimal
                Get
                    Return Decimal.Round(Me._ResteAPayer, 2)
                End Get
            End Property

            ''' <summary>
            ''' Reads and writes the database snapshot field directly, rounding on both sides.
            ''' Setting it does not recompute _MontantTotal, which was derived in the constructor.
            ''' </summary>
            Public Property AjustementSuiteTitre As Decimal
                Get
                    Return Decimal.Round(Me._DbAjustementSuiteTitre, 2)
                End Get
                Set(value As Decimal)
                    Me._DbAjustementSuiteTitre = Decimal.Round(value, 2)
                End Set
            End Property

            Public ReadOnly Property NombreArticles As Integer
                Get
                    Return Me._NbArticles
                End Get
            End Property

            Public ReadOnly Property NombrePaiements As Integer
                Get
                    Return Me._NbPaiements
                End Get
            End Property

            Public ReadOnly Property DerniereDatePaiement As DateOnly
                Get
                    Return Me._DerniereDatePaiement
                End Get
            End Property

            Public ReadOnly Property Diminution As Montant
                Get
                    Return Me._Diminution
                End Get
            End Property

            Public ReadOnly Property Total As Montant
                Get
                    Return Me._Total
                End Get
            End Property

#End Region

#Region "Validation"

            ''' <summary>
            ''' Returns False and shows a warning when the amount paid plus the title adjustment
            ''' exceeds the total due. Example: total 100.00, paid 98.00, adjustment 3.00 gives
            ''' 101.00 &gt; 100.00, so the warning is shown. The fact argument only supplies the id
            ''' for the caption, and a null fact throws.
            ''' </summary>
            Public Function Validate(ByVal fact As Facture) As Boolean
                Dim sCaption As String = ("Facture - Saisie non valide [ID: {0}]").ToFormatInvariant(fact.IdFacture)

                ' TotalPaye is rounded, but the adjustment is taken from the raw field here.
                Dim totalAPayerAvecAjustement As Decimal = Me.TotalPaye + Me._DbAjustementSuiteTitre
                If totalAPayerAvecAjustement > Me.MontantTotal Then
                    UserMessage.MessageWarning(sCaption, "Le montant payé ({0:C2}) ne peut être supérieur au montant total de la facture ({1:C2}) !", totalAPayerAvecAjustement, Me.MontantTotal)
                    Return False
                End If
                Return True
            End Function

#End Region

        End Class

#End Region

#Region "Fonctions"

        ''' <summary>
        ''' Fetches one invoice row by id through a stored procedure. The result may be Nothing,
        ''' which each caller checks.
        ''' </summary>
        Protected Shared Function ReadData(ByVal idFacture As Integer) As DataRow

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim dRow As DataRow
            Dim oParams As SqlParameter() = {
                New SqlParameter("@IdFacture", idFacture)
            }

            dRow = dbWorker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_FACTURE_Id", oParams)

            Return dRow

        End Function

        ''' <summary>
        ''' A non-positive id returns Nothing without touching the database. A missing row also
        ''' gives Nothing. Otherwise the entity is built in GlobalFields mode.
        ''' </summary>
        Public Shared Function Load(ByVal idFacture As Integer) As Facture

            If idFacture <= 0 Then
                Return Nothing
            End If

            Dim dRow As DataRow = ReadData(idFacture)

            If dRow Is Nothing Then Return Nothing

            Return New Facture(dRow, InitizationMode.GlobalFields)

        End Function

        ''' <summary>
        ''' A null order throws, while a non-positive order id returns Nothing without a query.
        ''' Otherwise this follows the same row-to-entity path as Load by id.
        ''' </summary>
        Public Shared Function Load(ByVal cde As Commande) As Facture

            ArgumentNullException.ThrowIfNull(cde, NameOf(cde))
            If cde.IdCommande <= 0 Then
                Return Nothing
            End If

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim dRow As DataRow
            Dim oParams As SqlParameter() = {
                New SqlParameter("@CdCommande", cde.IdCommande)
            }

            dRow = dbWorker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_FACTURE_Cde", oParams)

            If dRow Is Nothing Then Return Nothing

            Return New Facture(dRow, InitizationMode.GlobalFields)
        End Function

        ''' <summary>
        ''' Looks the invoice up by the contribution complement id. A null argument throws, and a
        ''' non-positive id yields Nothing.
        ''' </summary>
        Public Shared Function Load(ByVal cotis As Cotisation) As Facture

            ArgumentNullException.ThrowIfNull(cotis, NameOf(cotis))
            If cotis.IdComplementCotisation <= 0 Then
                Return Nothing
            End If

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim dRow As DataRow
            Dim oParams As SqlParameter() = {
                New SqlParameter("@CdComplCotisation", cotis.IdComplementCotisation)
            }

            dRow = dbWorker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_FACTURE_ComplCotisation", oParams)

            If dRow Is Nothing Then Return Nothing

            Return New Facture(dRow, InitizationMode.GlobalFields)

        End Function

        ''' <summary>
        ''' Looks the invoice up by order number, year and organisme. All three are required, but
        ''' the strings are not checked for content before the query.
        ''' </summary>
        Public Shared Function Load(ByVal sNumFact As String, ByVal cdAnnee As String, ByVal orga As Organisme) As Facture

            ArgumentNullException.ThrowIfNull(sNumFact, NameOf(sNumFact))
            ArgumentNullException.ThrowIfNull(cdAnnee, NameOf(cdAnnee))
            ArgumentNullException.ThrowIfNull(orga, NameOf(orga))

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim dRow As DataRow
            Dim oParams As SqlParameter() = {
                New SqlParameter("@NumOrdre", sNumFact),
                New SqlParameter("@Annee", cdAnnee),
                New SqlParameter("@CdOrganisme", orga.IdOrganisme)
            }

            dRow = dbWorker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_FACTURE_NumAnneeOrganisme", oParams)

            If dRow Is Nothing Then
                Return Nothing
            End If

            Return New Facture(dRow, InitizationMode.GlobalFields)

        End Function

        ''' <summary>
        ''' Finds the invoice linked to an ATM transfer contribution by its CodeCotisation. Codes of
        ''' zero or less give Nothing.
        ''' </summary>
        Public Shared Function LoadFromTrfAtm(ByVal cotis As BilanCvoCotisation) As Facture

            ArgumentNullException.ThrowIfNull(cotis, NameOf(cotis))
            If cotis.CodeCotisation <= 0 Then
                Return Nothing
            End If

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim dRow As DataRow
            Dim oParams As SqlParameter() = {
                New SqlParameter("@CdComplCotisTrfAtm", cotis.CodeCotisation)
            }

            dRow = dbWorker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_FACTURE_ComplCotisationAtm", oParams)

            If dRow Is Nothing Then Return Nothing

            Return New Facture(dRow, InitizationMode.GlobalFields)

        End Function

        ''' <summary>
        ''' Returns False without a query when the title year is missing or the title number is
        ''' zero. Otherwise the stored procedure receives the year in two-digit notation, the number
        ''' and the invoice id, and a scalar above zero means True.
        ''' </summary>
        Public Shared Function TitreExists(ByVal fact As Facture) As Boolean

            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            If fact.AnneeTitre Is Nothing Then
                Return False
            End If
            If fact.NumeroTitre = 0 Then
                Return False
            End If

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim oParams As SqlParameter() = {
                New SqlParameter("@CdAnneeTitre", fact.AnneeTitre.Notation2Chiffres),
                New SqlParameter("@NumTitre", fact.NumeroTitre),
                New SqlParameter("@IdFacture", fact.IdFacture)
            }

            Return CInt(dbWorker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_FACTURE_NumTitre", oParams)) > 0

        End Function

        ''' <summary>
        ''' Returns False without a query when there is no payment batch object or the order within
        ''' it is zero. The query itself passes CodeLotPaiements, not the batch object.
        ''' </summary>
        Public Shared Function OrdreDansLotPaiementsExists(ByVal fact As Facture) As Boolean

            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            If fact.LotPaiements Is Nothing Then
                Return False
            End If
            If fact.OrdreLotPaiements = 0 Then
                Return False
            End If

            Dim dbWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim oParams As SqlParameter() = {
                New SqlParameter("@CdLotPaiements", fact.CodeLotPaiements),
                New SqlParameter("@OrdreLotPaiements", fact.OrdreLotPaiements),
                New SqlParameter("@IdFacture", fact.IdFacture)
            }

            Return CInt(dbWorker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_FACTURE_OrdrePourLotPaiements", oParams)) > 0

        End Function

        ''' <summary>
        ''' Convenience overload that always saves after a change.
        ''' </summary>
        Friend Shared Function MettrePrelevementAuto(ByRef factEntity As IFactureEntity) As Boolean
            Return MettrePrelevementAuto(factEntity, True)
        End Function

        ''' <summary>
        ''' Switches the invoice between direct debit ("P") and ordinary invoice ("F") according to
        ''' the direct-debit adhesions active at its value date. Receipts, free invoices and Octagri
        ''' invoices are left alone. The return value is True only when the type changed.
        ''' </summary>
        Friend Shared Function MettrePrelevementAuto(ByRef factEntity As IFactureEntity, ByVal bSave As Boolean) As Boolean

            ' Or evaluates all three flags even when the first is already True.
            If factEntity.EstRecu Or factEntity.EstGratuit Or factEntity.EstOctagri Then
                Return False
            End If

            Dim nbAdhPrelAuto As Integer = AdhesionPrelAuto.GetCount(
                factEntity.NumeroTiers,
                factEntity.Prestation.Categorie,
                factEntity.DateValeur,
                True)

            ' Example: one active adhesion on an "F" invoice makes it "P". No adhesion on a "P"
            ' invoice makes it "F". Any other combination is left unchanged and returns False
            ' before totals are touched.
            If nbAdhPrelAuto > 0 And factEntity.EstFacture Then
                factEntity.TypeFacture = "P"
            ElseIf nbAdhPrelAuto = 0 And factEntity.EstPrelevement Then
                factEntity.TypeFacture = "F"
            Else
                Return False
            End If

            ' Totals are recalculated after the type change and before the optional save, so a
            ' saved record carries figures that match its new type.
            factEntity.RecalculTotaux()

            If bSave Then
                factEntity.SaveToDatabase()
            End If

            Return True

        End Function

#End Region

    End Class

End Namespace
