Imports System.Globalization
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.References
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Colonnes Muse d'une ligne de reste (fichier d'export des restes à payer de Muse et table
    '''FAC_MUSE_RESTE) : Etablissement, Comptabilite, Exercice, CodeJournal, NumBrouillard,
    '''MoisComptable, LibelleEcriture, CompteImpute, LibelleCompte, Lettrage, NatureTiers,
    '''CodeTiers, RaisonSociale, DtEcriture, Debit, Credit, NiveauRelance, DtDerniereRelance,
    '''CommentaireRelance, Observations (les quatre dernières sont facultatives).
    '''
    '''</remarks>
    '''<summary>
    ''' Base d'une ligne d'état des restes à payer Muse : la ligne importée du fichier Muse
    ''' (ResteMuseImport) et la ligne enregistrée, rattachée à un titre (ResteMuse).
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseResteMuse
        Inherits BaseLordarenUpdatableDataEntity

#Region "Attributs"

        ''' <summary>
        ''' Lordaren accounting code, trimmed. It is changed only through InternalCodeComptabilite,
        ''' which also clears the cached _Comptabilite. It is separate from _ComptabiliteMuse, the
        ''' code Muse uses.
        ''' </summary>
        Private _CdComptabilite As String
        ''' <summary>
        ''' Cache filled on demand by InternalComptabilite. It is reset after a row fill, after
        ''' deserialisation and whenever the code changes, so it never outlives the code it was
        ''' resolved from.
        ''' </summary>
        <NonSerialized()> Private _Comptabilite As Comptabilite

        Private _Etablissement As String
        ''' <summary>
        ''' Filled from the Muse column "Comptabilite". FillEntityFromDataRow never sets
        ''' _CdComptabilite.
        ''' </summary>
        Private _ComptabiliteMuse As String
        Private _Exercice As Integer
        ''' <summary>
        ''' 0 when the column is missing or not an integer. MuseAnneeTitre, IdentifiantTitre and the
        ''' save all treat 0 or less as "no exercise".
        ''' </summary>
        Private _CodeJournal As String
        Private _NumBrouillard As String
        Private _MoisComptable As String
        Private _LibelleEcriture As String
        Private _CompteImpute As String
        Private _LibelleCompte As String
        Private _Lettrage As String
        Private _NatureTiers As String
        Private _CodeTiers As String
        Private _RaisonSociale As String
        ''' <summary>
        ''' Date.MinValue stands for "no date", here and in _DtDerniereRelance. Both are saved as
        ''' NULL.
        ''' </summary>
        Private _DtEcriture As Date
        ''' <summary>
        ''' 0 when missing or unparsable, as is _Credit. MuseSolde subtracts one from the other.
        ''' </summary>
        Private _Debit As Decimal
        Private _Credit As Decimal
        Private _NiveauRelance As Integer
        Private _DtDerniereRelance As Date
        Private _CommentaireRelance As String
        Private _Observations As String

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Nouvelle ligne. entityType est le type concret (vérifié contre l'instance).
        ''' </summary>
        Protected Sub New(entityType As Type)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor)
            ' Runs after the base constructor. In the row constructor that means the row has
            ' already been read when a mismatched type throws.
            CheckEntityType(entityType)
        End Sub

        ''' <summary>
        ''' Ligne lue d'une table (base ou fichier importé).
        ''' </summary>
        Protected Sub New(entityType As Type, dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, dRow, rowPosition)
            CheckEntityType(entityType)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private Sub CheckEntityType(entityType As Type)
            ' A Nothing entityType skips the check. IsInstanceOfType also accepts an instance of a
            ' class derived from entityType.
            If entityType IsNot Nothing AndAlso Not entityType.IsInstanceOfType(Me) Then
                Throw New ArgumentException("Le type d'entité '{0}' ne correspond pas à l'instance '{1}'.".ToFormatInvariant(entityType.FullName, Me.GetType().FullName), NameOf(entityType))
            End If
        End Sub

#End Region

#Region "Sérialisation"

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' L'ordre d'écriture doit rester celui de InternalDeserializeOwnedData.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                ' Same order as InternalDeserializeOwnedData; a change on only one side misreads
                ' every field that follows it.
                .WriteOptimized(_CdComptabilite)
                .WriteOptimized(_Etablissement)
                .WriteOptimized(_ComptabiliteMuse)
                ' Serialised as an integer, although the save sends it to the database as text.
                .WriteOptimized(_Exercice)
                .WriteOptimized(_CodeJournal)
                .WriteOptimized(_NumBrouillard)
                .WriteOptimized(_MoisComptable)
                .WriteOptimized(_LibelleEcriture)
                .WriteOptimized(_CompteImpute)
                .WriteOptimized(_LibelleCompte)
                .WriteOptimized(_Lettrage)
                .WriteOptimized(_NatureTiers)
                .WriteOptimized(_CodeTiers)
                .WriteOptimized(_RaisonSociale)
                .WriteOptimized(_DtEcriture)
                .WriteOptimized(_Debit)
                .WriteOptimized(_Credit)
                .WriteOptimized(_NiveauRelance)
                .WriteOptimized(_DtDerniereRelance)
                .WriteOptimized(_CommentaireRelance)
                .WriteOptimized(_Observations)
            End With
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _CdComptabilite = .ReadOptimizedString
                _Etablissement = .ReadOptimizedString
                _ComptabiliteMuse = .ReadOptimizedString
                _Exercice = .ReadOptimizedInt32
                _CodeJournal = .ReadOptimizedString
                _NumBrouillard = .ReadOptimizedString
                _MoisComptable = .ReadOptimizedString
                _LibelleEcriture = .ReadOptimizedString
                _CompteImpute = .ReadOptimizedString
                _LibelleCompte = .ReadOptimizedString
                _Lettrage = .ReadOptimizedString
                _NatureTiers = .ReadOptimizedString
                _CodeTiers = .ReadOptimizedString
                _RaisonSociale = .ReadOptimizedString
                _DtEcriture = .ReadOptimizedDateTime
                _Debit = .ReadOptimizedDecimal
                _Credit = .ReadOptimizedDecimal
                _NiveauRelance = .ReadOptimizedInt32
                _DtDerniereRelance = .ReadOptimizedDateTime
                _CommentaireRelance = .ReadOptimizedString
                _Observations = .ReadOptimizedString
            End With
            ' Clears the non-serialised cache so that InternalComptabilite resolves it again from
            ' the restored code.
            _Comptabilite = Nothing
        End Sub

#End Region

#Region "Lecture / enregistrement"

        ''' <summary>
        ''' Lit les colonnes Muse de la ligne. Les colonnes facultatives absentes ou nulles restent
        ''' vides ; les montants et dates acceptent aussi bien des valeurs typées que le texte du
        ''' fichier Muse (montants au point décimal, dates jour/mois/année).
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' ColText returns an empty string for a missing or NULL column, and trimmed text
            ' otherwise. So text fields are never Nothing after a row fill.
            _Etablissement = ColText(dRow, "Etablissement")
            _ComptabiliteMuse = ColText(dRow, "Comptabilite")
            ' Parsed from the column text. A typed 2023 or the text "2023" gives 2023, while blank
            ' text or "20X3" gives 0.
            _Exercice = ToInt(ColText(dRow, "Exercice"))
            _CodeJournal = ColText(dRow, "CodeJournal")
            _NumBrouillard = ColText(dRow, "NumBrouillard")
            _MoisComptable = ColText(dRow, "MoisComptable")
            _LibelleEcriture = ColText(dRow, "LibelleEcriture")
            _CompteImpute = ColText(dRow, "CompteImpute")
            _LibelleCompte = ColText(dRow, "LibelleCompte")
            _Lettrage = ColText(dRow, "Lettrage")
            _NatureTiers = ColText(dRow, "NatureTiers")
            _CodeTiers = ColText(dRow, "CodeTiers")
            _RaisonSociale = ColText(dRow, "RaisonSociale")
            ' ToDate accepts typed dates as well as Muse text dates, and falls back to
            ' Date.MinValue.
            _DtEcriture = ToDate(dRow, "DtEcriture")
            ' ToDec accepts typed numbers as well as text in the table's culture, the invariant
            ' culture or fr-FR, and falls back to 0.
            _Debit = ToDec(dRow, "Debit")
            _Credit = ToDec(dRow, "Credit")
            _NiveauRelance = ToInt(ColText(dRow, "NiveauRelance"))
            _DtDerniereRelance = ToDate(dRow, "DtDerniereRelance")
            _CommentaireRelance = ColText(dRow, "CommentaireRelance")
            _Observations = ColText(dRow, "Observations")
            ' A fresh fill may carry a different accounting context, so the cached Comptabilite is
            ' dropped.
            _Comptabilite = Nothing
        End Sub

        ''' <summary>
        ''' Ajout, modification ou suppression de la ligne par dbo.Action_FAC_MUSE_RESTE (@MODE A, U
        ''' ou D), avec le titre de la ligne (ResteMuse.CodeMuseTitre) et toutes ses colonnes Muse.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim cdTitre As Integer = 0
            ' Only a ResteMuse has a title code. Any other derived line, such as an import line,
            ' sends @CdMuseTitre as 0.
            Dim reste As ResteMuse = TryCast(Me, ResteMuse)
            If reste IsNot Nothing Then cdTitre = reste.CodeMuseTitre

            ' Builds a VarChar parameter of the given size whose value goes through FillParameter,
            ' like the other text columns.
            Dim txt = Function(name As String, size As Integer, value As String) New SqlParameter(name, SqlDbType.VarChar, size) With {.Value = FillParameter(value)}
            ' Text sizes follow the procedure parameters, for example 3 for @CdComptabilite, 4 for
            ' @Exercice and 100 for @RaisonSociale. @IdMuseReste uses 0 while the entity has no
            ' key.
            Dim params As SqlParameter() = {
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdMuseReste", SqlDbType.Int) With {.Value = FillParameter(CInt(If(Me.DatabasePrimaryKeyValue, 0)))},
                New SqlParameter("@CdMuseTitre", SqlDbType.Int) With {.Value = cdTitre},
                txt("@CdComptabilite", 3, _CdComptabilite),
                txt("@Etablissement", 10, _Etablissement),
                txt("@Comptabilite", 10, _ComptabiliteMuse),
                txt("@Exercice", 4, If(_Exercice > 0, _Exercice.ToString(CultureInfo.InvariantCulture), String.Empty)),
                txt("@CodeJournal", 10, _CodeJournal),
                txt("@NumBrouillard", 20, _NumBrouillard),
                txt("@MoisComptable", 10, _MoisComptable),
                txt("@LibelleEcriture", 50, _LibelleEcriture),
                txt("@CompteImpute", 20, _CompteImpute),
                txt("@LibelleCompte", 50, _LibelleCompte),
                txt("@Lettrage", 30, _Lettrage),
                txt("@NatureTiers", 10, _NatureTiers),
                txt("@CodeTiers", 20, _CodeTiers),
                txt("@RaisonSociale", 100, _RaisonSociale),
                New SqlParameter("@DtEcriture", SqlDbType.DateTime) With {.Value = If(_DtEcriture = Date.MinValue, DBNull.Value, CObj(_DtEcriture))},
                New SqlParameter("@Debit", SqlDbType.Decimal) With {.Value = _Debit},
                New SqlParameter("@Credit", SqlDbType.Decimal) With {.Value = _Credit},
                New SqlParameter("@NiveauRelance", SqlDbType.Int) With {.Value = _NiveauRelance},
                New SqlParameter("@DtDerniereRelance", SqlDbType.DateTime) With {.Value = If(_DtDerniereRelance = Date.MinValue, DBNull.Value, CObj(_DtDerniereRelance))},
                txt("@CommentaireRelance", 255, _CommentaireRelance),
                txt("@Observations", 255, _Observations)
            }

            ' The procedure outcome goes through ProcessEntityWithUpdateResults, and its Boolean
            ' is the save result.
            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_MUSE_RESTE", params)
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        ''' <summary>
        ''' Reprend toutes les valeurs Muse d'une ligne importée (et sa comptabilité si elle en a une).
        ''' </summary>
        Public Sub IntegrerResteMuse(resteImport As ResteMuseImport)
            ArgumentNullException.ThrowIfNull(resteImport, NameOf(resteImport))
            ' Typing the import line as BaseResteMuse lets this class read its private fields
            ' directly, without going through the read-only properties.
            Dim source As BaseResteMuse = resteImport
            ' Names of the properties whose values are about to change. IdentifiantTitre is listed
            ' because it is computed from the lettrage, exercise, establishment and Muse
            ' accounting being copied.
            Dim champs As String() = {"MuseEtablissement", "MuseComptabilite", "MuseAnneeTitre", "MuseCodeJournal", "MuseNumeroBrouillard",
                                      "MuseMoisComptable", "MuseLibelleEcriture", "MuseCompteImpute", "MuseLibelleCompte", "MuseLettrage",
                                      "MuseNatureTiers", "MuseCodeTiers", "MuseRaisonSociale", "MuseDateEcriture", "MuseMontantDebit",
                                      "MuseMontantCredit", "MuseNiveauRelance", "MuseDateDerniereRelance", "MuseCommentaireRelance",
                                      "MuseObservations", "IdentifiantTitre"}
            ' A single changing/changed pair surrounds all twenty field copies, so listeners never
            ' see a half-copied line.
            OnPropertyChanging(champs)
            _Etablissement = source._Etablissement
            _ComptabiliteMuse = source._ComptabiliteMuse
            _Exercice = source._Exercice
            _CodeJournal = source._CodeJournal
            _NumBrouillard = source._NumBrouillard
            _MoisComptable = source._MoisComptable
            _LibelleEcriture = source._LibelleEcriture
            _CompteImpute = source._CompteImpute
            _LibelleCompte = source._LibelleCompte
            _Lettrage = source._Lettrage
            _NatureTiers = source._NatureTiers
            _CodeTiers = source._CodeTiers
            _RaisonSociale = source._RaisonSociale
            _DtEcriture = source._DtEcriture
            _Debit = source._Debit
            _Credit = source._Credit
            _NiveauRelance = source._NiveauRelance
            _DtDerniereRelance = source._DtDerniereRelance
            _CommentaireRelance = source._CommentaireRelance
            _Observations = source._Observations
            OnPropertyChanged(champs)
            ' Goes through InternalCodeComptabilite, so the change is announced and the cache is
            ' cleared. An import line with no code keeps the current code unchanged.
            If Not String.IsNullOrEmpty(source._CdComptabilite) Then Me.InternalCodeComptabilite = source._CdComptabilite
        End Sub

#End Region

#Region "Comptabilité"

        ''' <summary>
        ''' Code de la comptabilité Lordaren de la ligne.
        ''' </summary>
        Protected Property InternalCodeComptabilite As String
            Get
                Return _CdComptabilite
            End Get
            Set(value As String)
                ' Nothing becomes empty and the value is trimmed. An ordinal comparison with the
                ' current code then skips both the assignment and the notifications when nothing
                ' changes.
                value = If(value, String.Empty).Trim()
                If String.Equals(_CdComptabilite, value, StringComparison.Ordinal) Then Return
                OnPropertyChanging("CodeComptabilite", "Comptabilite")
                _CdComptabilite = value
                ' Dropping the cache makes the next InternalComptabilite read resolve the new
                ' code.
                _Comptabilite = Nothing
                OnPropertyChanged("CodeComptabilite", "Comptabilite")
            End Set
        End Property

        ''' <summary>
        ''' La comptabilité Lordaren de la ligne (Nothing si le code est vide ou inconnu).
        ''' </summary>
        Protected ReadOnly Property InternalComptabilite As Comptabilite
            Get
                ' Resolved only for a non-empty code that ComptabiliteExists accepts. An unknown
                ' code leaves Nothing and is checked again on every read.
                If _Comptabilite Is Nothing AndAlso Not String.IsNullOrEmpty(_CdComptabilite) AndAlso Lordaren.InterServices.Objets.Comptabilite.ComptabiliteExists(_CdComptabilite) Then
                    _Comptabilite = Lordaren.InterServices.Objets.Comptabilite.GetComptabilite(_CdComptabilite)
                End If
                Return _Comptabilite
            End Get
        End Property

#End Region

#Region "Colonnes Muse"

        Public ReadOnly Property MuseEtablissement As String
            Get
                Return _Etablissement
            End Get
        End Property

        ''' <summary>Code de la comptabilité dans Muse (COCOMP).</summary>
        Public ReadOnly Property MuseComptabilite As String
            Get
                Return _ComptabiliteMuse
            End Get
        End Property

        ''' <summary>Exercice du titre (Nothing si la ligne n'en porte pas).</summary>
        Public ReadOnly Property MuseAnneeTitre As Annee
            Get
                ' Nothing when the exercise is 0 or negative, which covers a missing or unparsable
                ' column.
                If _Exercice <= 0 Then Return Nothing
                Return New Annee(_Exercice)
            End Get
        End Property

        Public ReadOnly Property MuseCodeJournal As String
            Get
                Return _CodeJournal
            End Get
        End Property

        Public ReadOnly Property MuseNumeroBrouillard As String
            Get
                Return _NumBrouillard
            End Get
        End Property

        Public ReadOnly Property MuseMoisComptable As String
            Get
                Return _MoisComptable
            End Get
        End Property

        Public ReadOnly Property MuseLibelleEcriture As String
            Get
                Return _LibelleEcriture
            End Get
        End Property

        Public ReadOnly Property MuseCompteImpute As String
            Get
                Return _CompteImpute
            End Get
        End Property

        Public ReadOnly Property MuseLibelleCompte As String
            Get
                Return _LibelleCompte
            End Get
        End Property

        ''' <summary>Clé de lettrage du titre dans Muse.</summary>
        Public ReadOnly Property MuseLettrage As String
            Get
                Return _Lettrage
            End Get
        End Property

        Public ReadOnly Property MuseNatureTiers As String
            Get
                Return _NatureTiers
            End Get
        End Property

        Public ReadOnly Property MuseCodeTiers As String
            Get
                Return _CodeTiers
            End Get
        End Property

        Public ReadOnly Property MuseRaisonSociale As String
            Get
                Return _RaisonSociale
            End Get
        End Property

        Public ReadOnly Property MuseDateEcriture As Date
            Get
                Return _DtEcriture
            End Get
        End Property

        Public ReadOnly Property MuseMontantDebit As Decimal
            Get
                Return _Debit
            End Get
        End Property

        Public ReadOnly Property MuseMontantCredit As Decimal
            Get
                Return _Credit
            End Get
        End Property

        ''' <summary>Reste à payer de la ligne : débit moins crédit.</summary>
        Public ReadOnly Property MuseSolde As Decimal
            Get
                ' For example, debit 120.50 and credit 20.50 give 100.00. The result is negative
                ' when the credit is larger.
                Return _Debit - _Credit
            End Get
        End Property

        Public ReadOnly Property MuseNiveauRelance As Integer
            Get
                Return _NiveauRelance
            End Get
        End Property

        ''' <summary>Date de la dernière relance (Nothing si aucune).</summary>
        Public ReadOnly Property MuseDateDerniereRelance As Date
            Get
                ' Date.MinValue when there is no reminder date, which is the value Nothing takes
                ' for a Date.
                Return _DtDerniereRelance
            End Get
        End Property

        Public ReadOnly Property MuseCommentaireRelance As String
            Get
                Return _CommentaireRelance
            End Get
        End Property

        Public ReadOnly Property MuseObservations As String
            Get
                Return _Observations
            End Get
        End Property

        ''' <summary>
        ''' Identifiant du titre Muse de la ligne, tiré de sa clé de lettrage : type de liquidation,
        ''' exercice sur 4 chiffres, "M" et numéro de mandat (à défaut, le reste de la clé est pris
        ''' comme numéro de mandat). Nothing sans lettrage ou sans exercice. La comptabilité est
        ''' celle de la ligne, à défaut celle de même code que la comptabilité Muse ; sans l'une ni
        ''' l'autre, Nothing.
        ''' </summary>
        Public ReadOnly Property IdentifiantTitre As Lordaren.ComptaMuse.Objets.IdentifiantTitreMuse
            Get
                ' Without a lettrage key or a positive exercise, no title can be derived.
                If String.IsNullOrEmpty(_Lettrage) OrElse _Exercice <= 0 Then Return Nothing
                ' The exercise is padded to four digits, so exercise 5 is searched as "0005".
                Dim ex As String = _Exercice.ToString("0000", CultureInfo.InvariantCulture)
                ' Takes the first occurrence of the year in the key. For exercise 2023 and the key
                ' "ABC2023M00125", pos is 3.
                Dim pos As Integer = _Lettrage.IndexOf(ex, StringComparison.Ordinal)
                ' A key that does not contain the exercise year yields no title.
                If pos < 0 Then Return Nothing
                ' Everything before the year becomes the liquidation type, for example "ABC".
                Dim typeLiquidation As String = _Lettrage.Substring(0, pos)
                Dim suite As String = _Lettrage.Substring(pos + ex.Length)
                ' A leading "M" is dropped: "M00125" gives "00125". Without it the rest is kept
                ' whole, so "ABC2023125" gives "125".
                Dim numeroMandat As String = If(suite.StartsWith("M", StringComparison.Ordinal), suite.Substring(1), suite)

                ' The file gives the Muse codes of the accounting: its Lordaren accounting is the one Muse keeps them for.
                Dim compta As Comptabilite = If(Me.InternalComptabilite,
                    Lordaren.ComptaMuse.Objets.IdentifiantTitreMuse.ComptabiliteDe(_Etablissement, _ComptabiliteMuse))
                ' Sans comptabilité Lordaren, le titre ne peut être recherché.
                If compta Is Nothing Then Return Nothing
                ' Besides the pieces extracted above, the whole lettrage key is passed as the last
                ' argument.
                Return New Lordaren.ComptaMuse.Objets.IdentifiantTitreMuse(compta, _Etablissement, _ComptabiliteMuse, typeLiquidation,
                                                                           New Annee(_Exercice), String.Empty, String.Empty, numeroMandat, _Lettrage)
            End Get
        End Property

#End Region

#Region "Conversions"

        ''' <summary>
        ''' Shared by every text column. It trims the value and returns an empty string for a
        ''' missing or NULL column.
        ''' </summary>
        Private Shared Function ColText(dRow As DataRow, col As String) As String
            If Not dRow.Table.Columns.Contains(col) OrElse dRow.IsNull(col) Then Return String.Empty
            Return dRow(col).ToString().Trim()
        End Function

        ''' <summary>
        ''' Returns 0 for empty or invalid text. NumberStyles.Integer allows surrounding spaces and
        ''' a leading sign, so "-3" gives -3, which callers then treat as no exercise.
        ''' </summary>
        Private Shared Function ToInt(s As String) As Integer
            Dim v As Integer
            If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, v) Then Return v
            Return 0
        End Function

        Private Shared Function ToDec(dRow As DataRow, col As String) As Decimal
            If Not dRow.Table.Columns.Contains(col) OrElse dRow.IsNull(col) Then Return 0D
            Dim o As Object = dRow(col)
            ' Decimal, Double, Single and Integer values are converted directly. Any other type,
            ' such as Long or String, goes through its text.
            If TypeOf o Is Decimal OrElse TypeOf o Is Double OrElse TypeOf o Is Single OrElse TypeOf o Is Integer Then Return Convert.ToDecimal(o, CultureInfo.InvariantCulture)
            Dim s As String = o.ToString().Trim()
            Dim v As Decimal
            ' Un montant écrit dans une colonne texte de la table l'a été avec la culture de la table.
            If dRow.Table.Locale IsNot Nothing AndAlso Decimal.TryParse(s, NumberStyles.Number, dRow.Table.Locale, v) Then Return v
            If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then Return v
            ' Last attempt, with French number formatting. Text that no culture accepts gives 0.
            If Decimal.TryParse(s, NumberStyles.Number, CultureInfo.GetCultureInfo("fr-FR"), v) Then Return v
            Return 0D
        End Function

        ''' <summary>
        ''' Returns Date.MinValue for a missing, NULL or blank column, as well as for text no format
        ''' accepts.
        ''' </summary>
        Private Shared Function ToDate(dRow As DataRow, col As String) As Date
            If Not dRow.Table.Columns.Contains(col) OrElse dRow.IsNull(col) Then Return Date.MinValue
            Dim o As Object = dRow(col)
            If TypeOf o Is Date Then Return CDate(o)
            ' A DateOnly becomes that day at midnight.
            If TypeOf o Is DateOnly Then Return DirectCast(o, DateOnly).ToDateTime(TimeOnly.MinValue)
            Dim s As String = o.ToString().Trim()
            If s.Length = 0 Then Return Date.MinValue
            Dim d As Date
            ' Exact formats come first, day before month in the slash forms, plus ISO and compact
            ' year-first forms, with or without time. Only text none of them accepts falls through
            ' to the general fr-FR parse.
            Dim formats As String() = {"dd/MM/yyyy", "d/M/yyyy", "dd/MM/yy", "yyyy-MM-dd", "yyyyMMdd", "dd/MM/yyyy HH:mm:ss", "yyyy-MM-dd HH:mm:ss"}
            If Date.TryParseExact(s, formats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, CultureInfo.GetCultureInfo("fr-FR"), DateTimeStyles.None, d) Then Return d
            Return Date.MinValue
        End Function

#End Region

    End Class

End Namespace
