Imports GallaTor.Objets.References
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Bilan de C.V.O enregistré d'une pièce (facture, cotisation, bordereau, bordereau de transfert
    ''' de dette A.T.M, détail de bordereau A.T.M) : la pièce (type et code externe), sa description
    ''' (date, libellé, campagne) et ses montants de C.V.O par catégorie et par espèce, relevés sur la
    ''' pièce au moment de sa construction ou de son intégration.
    ''' </summary>
    ''' <remarks>
    ''' Les bilans sont stockés derrière la vue V_FAC_BILAN_CVO : une ligne par pièce, clé (TypePiece,
    ''' CodeExterne), colonnes Cvo{Catégorie}HT/Tva/Ttc/Ube/NbPieces et le détail par espèce dans
    ''' la colonne Especes ("B=ht;tva;ttc;ube;nb|O=..."). Ils s'enregistrent par dbo.Action_FAC_BILAN_CVO.
    ''' </remarks>
    <Serializable()>
    Public MustInherit Class BaseBilanCvo
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
        Implements IEntityCvo

#Region "Constantes"

        ''' <summary>
        ''' Catégories de C.V.O, dans l'ordre des colonnes et de la sérialisation.
        ''' </summary>
        Protected Shared ReadOnly CategoriesCvo As String() = {"Bovin", "ForfaitBovin", "Ovin", "Caprin", "OvinCaprin", "ForfaitOC", "Equin", "Volaille", "Total"}

#End Region

#Region "Champs"

        ' Aucun initialiseur de champ : le constructeur de base remplit l'entité depuis la ligne de
        ' données avant que les initialiseurs ne s'exécutent.
        Private _TypePiece As TypeBilanCvo
        ''' <summary>
        ''' Together with _TypePiece this is the key that ReadBilanRow and ReloadDataRow use to find
        ''' the stored bilan. It is not IdBilanCvo, which is the database primary key.
        ''' </summary>
        Private _CodeExterne As Integer
        Private _LibelleTypePiece As String
        Private _DatePiece As DateOnly
        Private _LibellePiece As String
        Private _Campagne As Annee
        ''' <summary>
        ''' Holds one MontantCvo per entry of CategoriesCvo, keyed ordinally. InitMontants creates
        ''' all nine keys, so indexing by any category name always finds a value.
        ''' </summary>
        Private _Montants As Dictionary(Of String, MontantCvo)
        ''' <summary>
        ''' Per-species detail keyed by species code, as supplied by ITotauxCvo.EspeceDictionary.
        ''' Its text form, built by EspecesToText, is what gets saved, serialized and compared.
        ''' </summary>
        Private _Especes As EspeceCvoDictionary

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Bilan d'une pièce, relevé sur ses totaux de C.V.O.
        ''' </summary>
        Protected Sub New(typePiece As TypeBilanCvo, codeExterne As Integer, libelleTypePiece As String,
                          datePiece As DateOnly, libellePiece As String, campagne As Annee, totaux As ITotauxCvo)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule)
            ' Fills every category with a zero amount before AppliquerPiece runs. If the piece
            ' matches the field defaults, AppliquerPiece returns early and the bilan keeps these
            ' zeros.
            InitMontants()
            ' AppliquerPiece compares against the field defaults and assigns copies of the piece's
            ' description and totals.
            AppliquerPiece(typePiece, codeExterne, libelleTypePiece, datePiece, libellePiece, campagne, totaux)
        End Sub

        ''' <summary>
        ''' Bilan d'un bordereau de transfert de dette A.T.M : la somme des bilans de ses cotisations.
        ''' </summary>
        Protected Sub New(bord As BordereauTransDetteAtm)
            ' CodeDe is evaluated first, so a Nothing bordereau raises ArgumentNullException
            ' before bord.LibelleTypePiece is read. The helpers are Shared because arguments to
            ' Me.New are evaluated before the instance exists.
            Me.New(TypeBilanCvo.BordereauTransfertDetteAtm, CodeDe(bord), bord.LibelleTypePiece, bord.DatePiece,
                   bord.LibellePiece, bord.Campagne, TotauxDe(bord))
        End Sub

        ''' <summary>
        ''' Bilan lu depuis la source de données.
        ''' </summary>
        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            ' The base constructor fills the entity from dRow through FillEntityFromDataRow, which
            ' calls InitMontants itself.
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       dRow, rowPosition)
            ' Only acts if the base fill left the dictionaries unset. It guarantees that
            ' GetMontant and the serializer always find the nine categories.
            If _Montants Is Nothing Then InitMontants()
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Checks the bordereau for Nothing for the chained constructor; TotauxDe checks again
        ''' because it is also called from IntegrerModificationParent.
        ''' </summary>
        Private Shared Function CodeDe(bord As BordereauTransDetteAtm) As Integer
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            Return bord.IdBordereauTransDetteAtm
        End Function

        Private Shared Function TotauxDe(bord As BordereauTransDetteAtm) As ITotauxCvo
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            ' With no cotisations this yields Nothing. AppliquerPiece then records a zero amount
            ' in every category and an empty species detail.
            Return If(bord.Cotisations Is Nothing, Nothing, bord.Cotisations.BilanCvo)
        End Function

        ''' <summary>
        ''' Resets amounts and species to empty, but only replaces the labels when they are Nothing.
        ''' Callers that read new data overwrite the labels themselves.
        ''' </summary>
        Private Sub InitMontants()
            _Montants = New Dictionary(Of String, MontantCvo)(StringComparer.Ordinal)
            For Each cat As String In CategoriesCvo
                _Montants.Add(cat, New MontantCvo())
            Next
            _Especes = New EspeceCvoDictionary()
            If _LibelleTypePiece Is Nothing Then _LibelleTypePiece = String.Empty
            If _LibellePiece Is Nothing Then _LibellePiece = String.Empty
        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>
        ''' The write order must stay exactly that of InternalDeserializeOwnedData: base data, type,
        ''' code, labels, date, campaign, the nine category texts, then the species text.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            ' The enum is written as its Int32 value and cast back on reading.
            writer.WriteOptimized(CInt(_TypePiece))
            writer.WriteOptimized(_CodeExterne)
            writer.WriteOptimized(If(_LibelleTypePiece, String.Empty))
            ' DateOnly.MinValue has DayNumber 0, so "no date" round-trips through FromDayNumber
            ' unchanged.
            writer.WriteOptimized(_DatePiece.DayNumber)
            writer.WriteOptimized(If(_LibellePiece, String.Empty))
            writer.WriteObject(_Campagne)
            ' Amounts are written as five-field text in CategoriesCvo order. Reordering or adding
            ' a category changes the stream layout, so older streams would be read into the wrong
            ' categories.
            For Each cat As String In CategoriesCvo
                writer.WriteOptimized(MontantsToText(_Montants(cat)))
            Next
            writer.WriteOptimized(EspecesToText(_Especes))
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            ' Creates every category key before the loop assigns them, and gives an empty species
            ' detail should the stream hold empty text.
            InitMontants()
            With reader
                _TypePiece = CType(.ReadOptimizedInt32(), TypeBilanCvo)
                _CodeExterne = .ReadOptimizedInt32()
                _LibelleTypePiece = .ReadOptimizedString()
                _DatePiece = DateOnly.FromDayNumber(.ReadOptimizedInt32())
                _LibellePiece = .ReadOptimizedString()
                _Campagne = CType(.ReadObject(), Annee)
                For Each cat As String In CategoriesCvo
                    ' Empty text gives a zero amount; otherwise the five fields are parsed in
                    ' invariant culture.
                    _Montants(cat) = TextToMontant(.ReadOptimizedString())
                Next
                _Especes = TextToEspeces(.ReadOptimizedString())
            End With
        End Sub

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                ' Saves go through the inter-services worker, the same one ReadBilanRow uses for
                ' reading.
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Relit le bilan de la pièce par la procédure de lecture de son type.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' Reloading looks the bilan up by piece type and code, not by IdBilanCvo.
                Return ReadBilanRow(_TypePiece, _CodeExterne)
            End Get
        End Property

        ''' <summary>
        ''' Ligne du bilan d'une pièce (Nothing s'il n'est pas enregistré).
        ''' </summary>
        Protected Shared Function ReadBilanRow(typePiece As TypeBilanCvo, codeExterne As Integer) As DataRow
            Dim procName As String
            Dim paramName As String
            ' Maps each bilan type to its read procedure and the name of the parameter carrying
            ' the piece code.
            Select Case typePiece
                Case TypeBilanCvo.Facture
                    procName = "dbo.sp_get_V_FAC_BILAN_CVO_Facture" : paramName = "@CdFacture"
                Case TypeBilanCvo.Cotisation
                    procName = "dbo.sp_get_V_FAC_BILAN_CVO_ComplementCotisation" : paramName = "@CdComplCotisation"
                Case TypeBilanCvo.BordereauTransfertDetteAtm
                    procName = "dbo.sp_get_V_FAC_BILAN_CVO_TransfertDetteAtm" : paramName = "@CdTransfertDetteAtm"
                Case TypeBilanCvo.Bordereau
                    procName = "dbo.sp_get_V_FAC_BILAN_CVO_Bordereau" : paramName = "@CdBordereau"
                Case TypeBilanCvo.BordereauAtmDetail
                    procName = "dbo.sp_get_V_FAC_BILAN_CVO_BordereauAtmDetail" : paramName = "@CdBordereauAtmDetail"
                Case Else
                    ' Any other type returns Nothing without querying, like a bilan that is not
                    ' stored.
                    Return Nothing
            End Select
            ' Only one parameter is sent: the piece code, as an Int32.
            Return NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, procName, New SqlParameter(paramName, codeExterne))
        End Function

        ''' <summary>
        ''' Colonnes : IdBilanCvo, TypePiece, CodeExterne, LibelleTypePiece, DatePiece, LibellePiece,
        ''' Campagne (année, nullable), Cvo{Catégorie}HT/Tva/Ttc/Ube/NbPieces, Especes (nullable).
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' Starts from empty amounts and species so every column read below lands on a fresh
            ' dictionary.
            InitMontants()
            ' This key is sent back as @IdBilanCvo when the bilan is updated or deleted.
            Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdBilanCvo")))
            _TypePiece = CType(CInt(dRow("TypePiece")), TypeBilanCvo)
            _CodeExterne = CInt(dRow("CodeExterne"))
            _LibelleTypePiece = dRow("LibelleTypePiece").ToString()
            _DatePiece = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DatePiece")
            _LibellePiece = dRow("LibellePiece").ToString()
            ' A null or blank Campagne column gives Nothing; otherwise the text is passed to
            ' Annee.
            _Campagne = If(dRow.IsNull("Campagne") OrElse String.IsNullOrWhiteSpace(dRow("Campagne").ToString()), Nothing, New Annee(dRow("Campagne").ToString()))
            For Each cat As String In CategoriesCvo
                Dim mt As New MontantCvo()
                ' Column names are built from the category name: "Bovin" reads CvoBovinHT,
                ' CvoBovinTva, CvoBovinTtc, CvoBovinUbe and CvoBovinNbPieces. Each must be
                ' non-null, since CDec and CInt reject DBNull.
                mt.HT = CDec(dRow("Cvo" & cat & "HT"))
                mt.Tva = CDec(dRow("Cvo" & cat & "Tva"))
                mt.Ttc = CDec(dRow("Cvo" & cat & "Ttc"))
                mt.TotalUbe = CDec(dRow("Cvo" & cat & "Ube"))
                mt.SetNombrePieces(CInt(dRow("Cvo" & cat & "NbPieces")))
                _Montants(cat) = mt
            Next
            ' A null Especes column becomes an empty detail.
            _Especes = TextToEspeces(If(dRow.IsNull("Especes"), String.Empty, dRow("Especes").ToString()))
        End Sub

        ''' <summary>
        ''' Enregistre le bilan par dbo.Action_FAC_BILAN_CVO (@MODE A, U ou D).
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim pars As New List(Of SqlParameter)
            pars.Add(New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)})
            ' Mode A, or a bilan without a key yet, sends NULL; otherwise the stored key
            ' identifies the row to update or delete.
            pars.Add(New SqlParameter("@IdBilanCvo", SqlDbType.Int) With {.Value = If(mode = "A" OrElse DatabasePrimaryKeyValue Is Nothing, CObj(DBNull.Value), DatabasePrimaryKeyValue)})
            pars.Add(New SqlParameter("@TypePiece", SqlDbType.Int) With {.Value = CInt(_TypePiece)})
            pars.Add(New SqlParameter("@CodeExterne", SqlDbType.Int) With {.Value = _CodeExterne})
            pars.Add(New SqlParameter("@LibelleTypePiece", SqlDbType.VarChar, 100) With {.Value = If(_LibelleTypePiece, String.Empty)})
            ' DateOnly.MinValue stands for "no date" and is sent as NULL.
            pars.Add(New SqlParameter("@DatePiece", SqlDbType.Date) With {.Value = If(_DatePiece = DateOnly.MinValue, CObj(DBNull.Value), CObj(_DatePiece))})
            pars.Add(New SqlParameter("@LibellePiece", SqlDbType.VarChar, 100) With {.Value = If(_LibellePiece, String.Empty)})
            ' The campaign is sent in its four-digit notation, or NULL when absent.
            pars.Add(New SqlParameter("@Campagne", SqlDbType.VarChar, 4) With {.Value = If(_Campagne Is Nothing, CObj(DBNull.Value), CObj(_Campagne.Notation4Chiffres))})
            ' Parameter names mirror the column names read in FillEntityFromDataRow. The 8 header
            ' parameters, 9 × 5 = 45 amount parameters and the species text give 54 parameters in
            ' all.
            For Each cat As String In CategoriesCvo
                Dim mt As MontantCvo = _Montants(cat)
                pars.Add(New SqlParameter("@Cvo" & cat & "HT", SqlDbType.Decimal) With {.Value = mt.HT})
                pars.Add(New SqlParameter("@Cvo" & cat & "Tva", SqlDbType.Decimal) With {.Value = mt.Tva})
                pars.Add(New SqlParameter("@Cvo" & cat & "Ttc", SqlDbType.Decimal) With {.Value = mt.Ttc})
                pars.Add(New SqlParameter("@Cvo" & cat & "Ube", SqlDbType.Decimal) With {.Value = mt.TotalUbe})
                pars.Add(New SqlParameter("@Cvo" & cat & "NbPieces", SqlDbType.Int) With {.Value = mt.NombrePieces})
            Next
            ' An empty detail is sent as an empty string rather than NULL; entries are sorted by
            ' key.
            pars.Add(New SqlParameter("@Especes", SqlDbType.VarChar, 2000) With {.Value = EspecesToText(_Especes)})

            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_BILAN_CVO", pars.ToArray())
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Bilan C.V.O"
            End Get
        End Property

#End Region

#Region "Intégration des modifications de la pièce"

        ''' <summary>
        ''' Relève la description et les totaux de la pièce. Le bilan n'est marqué modifié que si
        ''' quelque chose change.
        ''' </summary>
        Protected Sub AppliquerPiece(typePiece As TypeBilanCvo, codeExterne As Integer, libelleTypePiece As String,
                                     datePiece As DateOnly, libellePiece As String, campagne As Annee, totaux As ITotauxCvo)
            If _Montants Is Nothing Then InitMontants()

            ' The new values are built as copies so later changes to the piece's totals do not
            ' alter the bilan. Nothing is assigned until the comparison below is done.
            Dim nouveaux As New Dictionary(Of String, MontantCvo)(StringComparer.Ordinal)
            For Each cat As String In CategoriesCvo
                ' "Total" comes from the Case Else branch of MontantDe. With totaux Nothing, every
                ' category becomes a zero MontantCvo through CopieMontant(Nothing).
                nouveaux.Add(cat, CopieMontant(If(totaux Is Nothing, Nothing, MontantDe(totaux, cat))))
            Next
            Dim nouvellesEspeces As New EspeceCvoDictionary()
            If totaux IsNot Nothing AndAlso totaux.EspeceDictionary IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, MontantCvo) In totaux.EspeceDictionary
                    ' Species with a Nothing amount are left out of the new detail.
                    If kv.Value IsNot Nothing Then nouvellesEspeces.Add(kv.Key, CopieMontant(kv.Value))
                Next
            End If

            ' Labels are compared after turning Nothing into an empty string, the same
            ' normalization applied when they are stored. Species are compared through their
            ' sorted text, so insertion order does not count.
            Dim changed As Boolean = _TypePiece <> typePiece OrElse _CodeExterne <> codeExterne OrElse
                                     Not String.Equals(_LibelleTypePiece, If(libelleTypePiece, String.Empty), StringComparison.Ordinal) OrElse
                                     _DatePiece <> datePiece OrElse
                                     Not String.Equals(_LibellePiece, If(libellePiece, String.Empty), StringComparison.Ordinal) OrElse
                                     Not Object.Equals(_Campagne, campagne) OrElse
                                     Not String.Equals(EspecesToText(_Especes), EspecesToText(nouvellesEspeces), StringComparison.Ordinal)
            ' Amounts are compared only when the description is unchanged, as text of their five
            ' fields. Because Decimal text keeps its scale, 1.5 and 1.50 compare as different.
            If Not changed Then
                For Each cat As String In CategoriesCvo
                    If Not String.Equals(MontantsToText(_Montants(cat)), MontantsToText(nouveaux(cat)), StringComparison.Ordinal) Then
                        changed = True
                        Exit For
                    End If
                Next
            End If
            ' An unchanged piece raises no notification and leaves the bilan unmodified.
            If Not changed Then Return

            ' Names each public property whose value can change here; the same list is raised
            ' before and after the assignment.
            Dim props As String() = {"TypePiece", "LibelleTypePiece", "DatePiece", "LibellePiece", "Campagne", "HasCvo",
                                     "CvoBovin", "CvoForfaitBovin", "CvoOvin", "CvoCaprin", "CvoOvinCaprin", "CvoForfaitOC",
                                     "CvoEquin", "CvoVolaille", "CvoTotal", "CvoNombreEspeces", "EspeceDictionary"}
            OnPropertyChanging(props)
            _TypePiece = typePiece
            _CodeExterne = codeExterne
            _LibelleTypePiece = If(libelleTypePiece, String.Empty)
            _DatePiece = datePiece
            _LibellePiece = If(libellePiece, String.Empty)
            _Campagne = campagne
            ' The dictionaries are replaced wholesale by the copies built above rather than
            ' updated in place.
            _Montants = nouveaux
            _Especes = nouvellesEspeces
            OnPropertyChanged(props)
        End Sub

        ''' <summary>
        ''' Intègre les modifications d'un bordereau de transfert de dette A.T.M (ses cotisations).
        ''' </summary>
        Protected Overloads Sub IntegrerModificationParent(bord As BordereauTransDetteAtm)
            ArgumentNullException.ThrowIfNull(bord, NameOf(bord))
            ' Uses the same inputs as the bordereau constructor. Re-integrating after its
            ' cotisations change marks the bilan modified only if the totals or description
            ' differ.
            AppliquerPiece(TypeBilanCvo.BordereauTransfertDetteAtm, bord.IdBordereauTransDetteAtm, bord.LibelleTypePiece,
                           bord.DatePiece, bord.LibellePiece, bord.Campagne, TotauxDe(bord))
        End Sub

        Private Shared Function MontantDe(totaux As ITotauxCvo, categorie As String) As MontantCvo
            ' "Total" and any name not listed fall through to CvoTotal.
            Select Case categorie
                Case "Bovin" : Return totaux.CvoBovin
                Case "ForfaitBovin" : Return totaux.CvoForfaitBovin
                Case "Ovin" : Return totaux.CvoOvin
                Case "Caprin" : Return totaux.CvoCaprin
                Case "OvinCaprin" : Return totaux.CvoOvinCaprin
                Case "ForfaitOC" : Return totaux.CvoForfaitOC
                Case "Equin" : Return totaux.CvoEquin
                Case "Volaille" : Return totaux.CvoVolaille
                Case Else : Return totaux.CvoTotal
            End Select
        End Function

        Private Shared Function CopieMontant(mt As MontantCvo) As MontantCvo
            ' Nothing yields a zero amount so callers never store a null category.
            If mt Is Nothing Then Return New MontantCvo()
            Dim copie As New MontantCvo()
            copie.HT = mt.HT
            copie.Tva = mt.Tva
            copie.Ttc = mt.Ttc
            copie.TotalUbe = mt.TotalUbe
            ' The piece count is copied through SetNombrePieces, like the other four values.
            copie.SetNombrePieces(mt.NombrePieces)
            Return copie
        End Function

        Private Shared Function MontantsToText(mt As MontantCvo) As String
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            If mt Is Nothing Then mt = New MontantCvo()
            ' Gives five fields joined by ";" in invariant culture. For example, HT 27.00, Tva
            ' 5.40, Ttc 32.40, Ube 3 and 1 piece give "27.00;5.40;32.40;3;1". Nothing is written
            ' as a zero amount.
            Return String.Format(ci, "{0};{1};{2};{3};{4}", mt.HT, mt.Tva, mt.Ttc, mt.TotalUbe, mt.NombrePieces)
        End Function

        Private Shared Function TextToMontant(text As String) As MontantCvo
            Dim mt As New MontantCvo()
            If String.IsNullOrEmpty(text) Then Return mt
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            ' Expects the five fields in the order MontantsToText writes them.
            Dim parts As String() = text.Split(";"c)
            mt.HT = Decimal.Parse(parts(0), ci)
            mt.Tva = Decimal.Parse(parts(1), ci)
            mt.Ttc = Decimal.Parse(parts(2), ci)
            mt.TotalUbe = Decimal.Parse(parts(3), ci)
            mt.SetNombrePieces(Integer.Parse(parts(4), ci))
            Return mt
        End Function

        Private Shared Function EspecesToText(especes As EspeceCvoDictionary) As String
            If especes Is Nothing OrElse especes.Count = 0 Then Return String.Empty
            ' Entries are sorted by key, so {O, B} and {B, O} both give "B=...|O=...".
            Return String.Join("|", From kv In especes Order By kv.Key Select kv.Key & "=" & MontantsToText(kv.Value))
        End Function

        Private Shared Function TextToEspeces(text As String) As EspeceCvoDictionary
            Dim dic As New EspeceCvoDictionary()
            If String.IsNullOrEmpty(text) Then Return dic
            For Each item As String In text.Split("|"c)
                Dim pos As Integer = item.IndexOf("="c)
                ' Items with no "=", or with an empty key before it, are skipped.
                If pos <= 0 Then Continue For
                ' Splitting at the first "=" keeps the amount text whole. A repeated key keeps its
                ' last amount, because the indexer overwrites.
                dic(item.Substring(0, pos)) = TextToMontant(item.Substring(pos + 1))
            Next
            Return dic
        End Function

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' Code de la pièce du bilan (identifiant de la facture, de la cotisation, du bordereau...).
        ''' </summary>
        Protected ReadOnly Property CodeExterne As Integer
            Get
                Return _CodeExterne
            End Get
        End Property

        Public ReadOnly Property TypePiece As TypeBilanCvo Implements IEntityCvo.TypePiece
            Get
                Return _TypePiece
            End Get
        End Property

        Public ReadOnly Property LibelleTypePiece As String Implements IEntityCvo.LibelleTypePiece
            Get
                Return _LibelleTypePiece
            End Get
        End Property

        Public ReadOnly Property DatePiece As DateOnly Implements IEntityCvo.DatePiece
            Get
                Return _DatePiece
            End Get
        End Property

        Public ReadOnly Property LibellePiece As String Implements IEntityCvo.LibellePiece
            Get
                Return _LibellePiece
            End Get
        End Property

        ''' <summary>
        ''' Campagne (année) de la pièce.
        ''' </summary>
        Public ReadOnly Property Campagne As Annee
            Get
                Return _Campagne
            End Get
        End Property

        Public ReadOnly Property HasCvo As Boolean Implements ITotauxCvo.HasCvo
            Get
                ' Presence of C.V.O is judged on the total category only, not on the species
                ' detail.
                Return CvoTotal.HasValue
            End Get
        End Property

        Private Function GetMontant(categorie As String) As MontantCvo
            ' Guards instances whose dictionaries were never initialized. The category must be one
            ' of CategoriesCvo, or the indexer throws KeyNotFoundException.
            If _Montants Is Nothing Then InitMontants()
            Return _Montants(categorie)
        End Function

        Public ReadOnly Property CvoBovin As MontantCvo Implements ITotauxCvo.CvoBovin
            Get
                ' The category getters return the stored MontantCvo itself, not a copy, unlike
                ' EspeceDictionary.
                Return GetMontant("Bovin")
            End Get
        End Property

        Public ReadOnly Property CvoForfaitBovin As MontantCvo Implements ITotauxCvo.CvoForfaitBovin
            Get
                Return GetMontant("ForfaitBovin")
            End Get
        End Property

        Public ReadOnly Property CvoOvin As MontantCvo Implements ITotauxCvo.CvoOvin
            Get
                Return GetMontant("Ovin")
            End Get
        End Property

        Public ReadOnly Property CvoCaprin As MontantCvo Implements ITotauxCvo.CvoCaprin
            Get
                Return GetMontant("Caprin")
            End Get
        End Property

        Public ReadOnly Property CvoOvinCaprin As MontantCvo Implements ITotauxCvo.CvoOvinCaprin
            Get
                Return GetMontant("OvinCaprin")
            End Get
        End Property

        Public ReadOnly Property CvoForfaitOC As MontantCvo Implements ITotauxCvo.CvoForfaitOC
            Get
                Return GetMontant("ForfaitOC")
            End Get
        End Property

        Public ReadOnly Property CvoEquin As MontantCvo Implements ITotauxCvo.CvoEquin
            Get
                Return GetMontant("Equin")
            End Get
        End Property

        Public ReadOnly Property CvoVolaille As MontantCvo Implements ITotauxCvo.CvoVolaille
            Get
                Return GetMontant("Volaille")
            End Get
        End Property

        Public ReadOnly Property CvoTotal As MontantCvo Implements ITotauxCvo.CvoTotal
            Get
                Return GetMontant("Total")
            End Get
        End Property

        ''' <summary>
        ''' Nombre d'espèces du détail ayant un montant de C.V.O.
        ''' </summary>
        Public ReadOnly Property CvoNombreEspeces As Integer Implements ITotauxCvo.CvoNombreEspeces
            Get
                If _Especes Is Nothing Then Return 0
                ' Entries that are Nothing or have no value are not counted.
                Return _Especes.Values.Where(Function(m) m IsNot Nothing AndAlso m.HasValue).Count()
            End Get
        End Property

        ''' <summary>
        ''' Copie du détail par espèce (les appelants peuvent la modifier sans toucher au bilan).
        ''' </summary>
        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements ITotauxCvo.EspeceDictionary
            Get
                ' Each amount is copied through CopieMontant, so changing the returned dictionary
                ' or its amounts leaves _Especes untouched.
                Dim copie As New EspeceCvoDictionary()
                If _Especes IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, MontantCvo) In _Especes
                        copie.Add(kv.Key, CopieMontant(kv.Value))
                    Next
                End If
                Return copie
            End Get
        End Property

#End Region

    End Class

End Namespace
