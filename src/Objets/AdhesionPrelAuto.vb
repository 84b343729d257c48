' Models one automatic direct-debit authorization: a tiers, a service category within an
' organisme, a validity period, and French RIB bank details with the IBAN and BIC. Entities are
' read from stored procedures by the shared Load functions and the private DataRow constructor.
' They are saved through one stored procedure whose mode selects the action. Property setters
' raise change notifications around each write, and editing any RIB part rebuilds the IBAN from
' all four parts. The tiers is loaded lazily through a service and cached behind a flag that the
' tiers setter and row loading reset. OnValidating checks required fields, RIB lengths and
' checksum, date rules against today and the tiers' activity, and overlap with other
' authorizations.
Option Explicit On
Option Infer Off
Option Strict On

#Region " Imports "

Imports System.Data
Imports System.Runtime.Serialization

Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.DependencyInjection

Imports GallaTor.Common
Imports GallaTor.Data
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.UI.Core

Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Core.Data
Imports Lordaren.Core.Entities
Imports Lordaren.Core.Objets
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets

#End Region

Namespace Objets

  ''' <summary>
  ''' Autorisation de pr�l�vement automatique 
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class AdhesionPrelAuto : Inherits BaseLordarenUpdatableDataEntity : Implements ICopyable(Of AdhesionPrelAuto)

#Region " B�n�ficiaire "

#Region " Propri�t�s (V)  -  Serialisables "

    ''' <summary>
    ''' Tiers identifier. The NumeroTiers getter overwrites it with the loaded tiers' identifier, so
    ''' once read it matches _Tiers.
    ''' </summary>
    Private _NumeroTiers As IdentifiantTiers
    Private _CdCategoriePrest As String
    ''' <summary>
    ''' DateOnly.MinValue means "not set" in both dates. A missing start fails validation, and a
    ''' missing end makes EstActif True.
    ''' </summary>
    Private _DtDebAutorisation As DateOnly
    Private _DtFinAutorisation As DateOnly
    ''' <summary>
    ''' The four RIB parts are stored trimmed by their setters. CalculeIban reads them directly to
    ''' rebuild _Iban.
    ''' </summary>
    Private _CodeBanque As String
    Private _CodeGuichet As String
    Private _NumCompte As String
    Private _CleRib As String
    Private _NomBanque As String
    Private _Observations As String
    ''' <summary>
    ''' Normally derived from the RIB by CalculeIban, but it can also be assigned directly through
    ''' the Iban setter or copied from a model.
    ''' </summary>
    Private _Iban As String
    Private _Bic As String

#End Region

#Region " Propri�t�s  -  Non serialisables "

    ''' <summary>
    ''' True once LoadTiers has run for the current _NumeroTiers, even when no tiers was found, so a
    ''' missing tiers is not looked up again. The NumeroTiers setter and FillEntityFromDataRow set
    ''' it back to False.
    ''' </summary>
    Private _LoadedTiers As Boolean
    ''' <summary>
    ''' Cached result of the tiers lookup. It is serialized with its flag, so a deserialized
    ''' instance keeps it without a new lookup.
    ''' </summary>
    Private _Tiers As Tiers

#End Region

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Cr�er une autorisation de pr�l�vement automatique 
    ''' </summary>
    Public Sub New()

      ' Every constructor passes these same four rule values to the base class. The string fields
      ' are then set to empty so that validation and RibComplet see empty strings, not Nothing, on
      ' a new entity.
      MyBase.New(RegleAutorisationEntite.SupprimerSeulementSansChildren, _
                 RegleAutorisationEntite.ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies, _
                 RegleAutorisationEntite.ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies, _
                 RegleAutorisationEntite.ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies)

      _CodeBanque = String.Empty
      _CodeGuichet = String.Empty
      _NumCompte = String.Empty
      _CleRib = String.Empty
      _NomBanque = String.Empty
      _Observations = String.Empty
      _Iban = String.Empty
      _Bic = String.Empty
      IsModele = False

    End Sub

#End Region

#Region " Constructeurs additionels "

    ''' <summary>
    ''' Cr�er une autorisation de pr�l�vement automatique 
    ''' </summary>
    ''' <param name="dRow">Datarow des Donn�es</param>
    ''' <param name="rowPosition">Indice de lignes pour cette Datarow</param>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)

      ' Called only by the two Load functions, which both pass row position 1.
      MyBase.New(RegleAutorisationEntite.SupprimerSeulementSansChildren, _
                 RegleAutorisationEntite.ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies, _
                 RegleAutorisationEntite.ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies, _
                 RegleAutorisationEntite.ModifierSansRestrictionMaisCreerNouveauSiPresenceFichiersLies, _
                 dRow, rowPosition)

    End Sub

    ''' <summary>
    ''' Cr�er une autorisation de pr�l�vement automatique 
    ''' </summary>
    ''' <param name="orga">Organisme de la demande</param>
    Public Sub New(ByVal orga As Organisme)

      ' The parameterless constructor runs first so the defaults exist before the argument check.
      ' The organisme is set on the base because this class exposes Organisme read-only.
      Me.New()

      ArgumentNullException.ThrowIfNull(orga, "orga")

      MyBase.Organisme = orga

    End Sub

    ''' <summary>
    ''' Cr�er une autorisation de pr�l�vement automatique 
    ''' </summary>
    ''' <param name="orga">Organisme de r�f�rence de la Nature de pr�station</param>
    ''' <param name="cat">Cat�gorie de prestation de la demande</param>
    Public Sub New(ByVal orga As Organisme, ByVal cat As CategoriePrestation)

      Me.New()

      ArgumentNullException.ThrowIfNull(orga, "orga")
      ArgumentNullException.ThrowIfNull(cat, "cat")

      MyBase.Organisme = orga
      ' Only the category's Id is kept. CategoriePrestation resolves the object again from the
      ' organisme and this code on each read.
      _CdCategoriePrest = cat.IdCategorie

    End Sub

    ''' <summary>
    ''' Cr�er une autorisation de pr�l�vement automatique 
    ''' </summary>
    ''' <param name="orga">Organisme de r�f�rence de la Nature de pr�station</param>
    ''' <param name="cat">Cat�gorie de prestation de la demande</param>
    ''' <param name="numeroTiers">Num�ro de tiers concern�</param>
    Public Sub New(ByVal orga As Organisme, ByVal cat As CategoriePrestation, ByVal numeroTiers As IdentifiantTiers)

      Me.New(orga, cat)

      ' Assigned through the NumeroTiers setter, so the tiers cache is reset and change
      ' notifications are raised.
      Me.NumeroTiers = numeroTiers

    End Sub

    ''' <summary>
    ''' Cr�er une autorisation de pr�l�vement automatique 
    ''' </summary>
    ''' <param name="modele">Modele pour pr�-charger les donn�es de l'instance</param>
    ''' <param name="cat">Cat�gorie de prestation de la demande</param>
    Public Sub New(ByVal modele As AdhesionPrelAuto, ByVal cat As CategoriePrestation)

      Me.New()

      ArgumentNullException.ThrowIfNull(modele, "modele")
      ArgumentNullException.ThrowIfNull(cat, "cat")

      ' Fields are copied directly, so no notifications are raised and the model's IBAN is taken
      ' as is rather than recomputed. The category comes from cat, not from the model. Reading
      ' modele.NumeroTiers loads the model's tiers and refreshes its identifier field first.
      MyBase.Organisme = modele.Organisme
      _NumeroTiers = modele.NumeroTiers

      _CdCategoriePrest = cat.IdCategorie
      _DtDebAutorisation = modele.DateDebutAutorisation
      _DtFinAutorisation = modele.DateFinAutorisation
      _CodeBanque = modele.CodeBanque
      _CodeGuichet = modele.CodeGuichet
      _NumCompte = modele.NumCompte
      _CleRib = modele.CleRib
      _NomBanque = modele.NomBanque
      _Observations = modele.Observations
      _Iban = modele.Iban
      _Bic = modele.Bic

    End Sub

#End Region

#Region " ISerializable, FastSerialization "

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      ' Adds nothing of its own. The fields of this class are written by
      ' InternalSerializeOwnedData.
      MyBase.GetObjectData(info, context)
    End Sub

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Writes the base data first, then each field in a fixed order that
    ''' InternalDeserializeOwnedData reads back exactly. Adding, removing or reordering a field must
    ''' be done in both methods, or later values are read into the wrong fields.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

      ArgumentNullException.ThrowIfNull(writer, "writer")

      MyBase.InternalSerializeOwnedData(writer, context)

      writer.WriteObject(_NumeroTiers)
      writer.WriteOptimized(_CdCategoriePrest)
      writer.WriteOptimized(_DtDebAutorisation)
      writer.WriteOptimized(_DtFinAutorisation)
      writer.WriteOptimized(_CodeBanque)
      writer.WriteOptimized(_CodeGuichet)
      writer.WriteOptimized(_NumCompte)
      writer.WriteOptimized(_CleRib)
      writer.WriteOptimized(_NomBanque)
      writer.WriteOptimized(_Observations)
      writer.WriteOptimized(_Iban)
      writer.WriteOptimized(_Bic)

      ' IsModele, the loaded flag and the cached tiers are included, so a deserialized instance
      ' keeps its template mark and does not reload the tiers.
      writer.Write(IsModele)

      writer.Write(_LoadedTiers)
      writer.WriteObject(_Tiers)

    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)

      ArgumentNullException.ThrowIfNull(reader, "reader")

      MyBase.InternalDeserializeOwnedData(reader, context)

      With reader
        ' Reads in exactly the order written. The two dates use the DateOnly reader that pairs
        ' with WriteOptimized on a DateOnly.
        _NumeroTiers = DirectCast(.ReadObject(), IdentifiantTiers)
        _CdCategoriePrest = .ReadOptimizedString
        _DtDebAutorisation = .ReadOptimizedDateOnly
        _DtFinAutorisation = .ReadOptimizedDateOnly
        _CodeBanque = .ReadOptimizedString
        _CodeGuichet = .ReadOptimizedString
        _NumCompte = .ReadOptimizedString
        _CleRib = .ReadOptimizedString
        _NomBanque = .ReadOptimizedString
        _Observations = .ReadOptimizedString
        _Iban = .ReadOptimizedString
        _Bic = .ReadOptimizedString

        IsModele = .ReadBoolean

        _LoadedTiers = .ReadBoolean
        _Tiers = DirectCast(.ReadObject, Tiers)

      End With

    End Sub

#End Region

#Region " ICloneable "

    ''' <summary>
    ''' Effectue une copy d'une instance
    ''' </summary>
    Public Shadows Function Copy() As AdhesionPrelAuto Implements ICopyable(Of AdhesionPrelAuto).Copy
      ' Returns the base CopyCore result cast to this type. Shadows hides the base Copy so callers
      ' get the typed result.
      Return DirectCast(MyBase.CopyCore, AdhesionPrelAuto)
    End Function

#End Region

#Region " Lecture / �criture base de donn�es "

    ''' <summary>
    ''' Charger les donn�es en cas de potentiel concurrence d'acc�s entre utilisateurs
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        ' R�cup�rer les infos les plus r�centes pour la fiche
        Return AdhesionPrelAuto.ReadData(IdAdhesion)
      End Get
    End Property

    ''' <summary>
    ''' Each access returns a new data worker instance used for saves.
    ''' </summary>
    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return NewInterServicesDataWorker.NewInstance
      End Get
    End Property

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow,
                                                  ByVal rowPosition As Integer)

      ArgumentNullException.ThrowIfNull(dRow, "dRow")

      Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdAdhesion")))

      ' The stored integer is cast to TypeTiersEnum. A Cheptel row with a non-null NumDetenteur
      ' gets the three-argument identifier with the trimmed holder number; every other row gets
      ' one without it. `And` evaluates both sides, so IsNull is checked on every row.
      Dim tiersTypeTiers As TypeTiersEnum = CType(CInt(dRow("TypeTiers")), TypeTiersEnum)
      _NumeroTiers = If(
        tiersTypeTiers = TypeTiersEnum.Cheptel And Not dRow.IsNull("NumDetenteur"),
        New IdentifiantTiers(dRow("NumeroTiers").ToString, tiersTypeTiers, dRow("NumDetenteur").ToString.Trim),
        New IdentifiantTiers(dRow("NumeroTiers").ToString, tiersTypeTiers))

      MyBase.CodeOrganisme = dRow("CdOrganisme").ToString

      _CdCategoriePrest = dRow("CdCatPrest").ToString
      _DtDebAutorisation = DateOnlyHelper.FromDB(dRow, "DtDebutAutorisation")
      _DtFinAutorisation = DateOnlyHelper.FromDB(dRow, "DtFinAutorisation")
      ' Trimmed so fixed-width column padding does not break the exact RIB lengths checked in
      ' OnValidating. A DBNull value yields an empty string through ToString, and Observations
      ' tests for null explicitly to the same effect.
      _CodeBanque = dRow("CodeBanque").ToString.Trim
      _CodeGuichet = dRow("CodeGuichet").ToString.Trim
      _NumCompte = dRow("NumCompte").ToString.Trim
      _CleRib = dRow("CleRib").ToString.Trim
      _NomBanque = dRow("NomBanque").ToString.Trim
      _Observations = If(Not dRow.IsNull("Observations"), dRow("Observations").ToString.Trim, String.Empty)
      _Iban = dRow("Iban").ToString.Trim
      _Bic = dRow("Bic").ToString.Trim

      ' Makes the next Tiers access look the tiers up again from the identifier just read.
      _LoadedTiers = False

    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_ADH_PREL_AUTO",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IdAdhesion", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@TypeTiers", SqlDbType.Int) With {.Value = FillParameter(CInt(_NumeroTiers.TypeTiers))},
            New SqlParameter("@NumeroTiers", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.Numero)},
            New SqlParameter("@NumDetenteur", SqlDbType.VarChar) With {.Value = FillParameter(_NumeroTiers.NumeroDetenteur)},
            New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
            New SqlParameter("@CdCatPrest", SqlDbType.VarChar) With {.Value = FillParameter(_CdCategoriePrest)},
            New SqlParameter("@DtDebutAutorisation", SqlDbType.Date) With {.Value = FillParameter(_DtDebAutorisation)},
            New SqlParameter("@DtFinAutorisation", SqlDbType.Date) With {.Value = FillParameter(_DtFinAutorisation)},
            New SqlParameter("@CodeBanque", SqlDbType.VarChar) With {.Value = FillParameter(_CodeBanque)},
            New SqlParameter("@CodeGuichet", SqlDbType.VarChar) With {.Value = FillParameter(_CodeGuichet)},
            New SqlParameter("@NumCompte", SqlDbType.VarChar) With {.Value = FillParameter(_NumCompte)},
            New SqlParameter("@CleRib", SqlDbType.VarChar) With {.Value = FillParameter(_CleRib)},
            New SqlParameter("@NomBanque", SqlDbType.VarChar) With {.Value = FillParameter(_NomBanque)},
            New SqlParameter("@Observations", SqlDbType.VarChar) With {.Value = FillParameter(_Observations)},
            New SqlParameter("@Iban", SqlDbType.VarChar) With {.Value = FillParameter(_Iban)},
            New SqlParameter("@Bic", SqlDbType.VarChar) With {.Value = FillParameter(_Bic)})
        ' The query result goes to ProcessEntityWithUpdateResults, whose Boolean becomes the
        ' outcome of the save. IsModele and the cached tiers are not among the saved columns.
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

    ''' <summary>
    ''' Runs after the base validation, and deletions skip every check. Otherwise the checks run in
    ''' a fixed order and stop at the first failure. That failure shows a warning, sets Validated to
    ''' False and returns, so the user sees one problem per attempt.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

      ArgumentNullException.ThrowIfNull(e, "e")

      MyBase.OnValidating(e)

      If Me.DataState = GallaTor.Objets.Core.DataState.Deleting Then

        ' Pas de validation

      Else

        ' The tiers must be found from the identifier. A Cheptel tiers also needs a holder number.
        If Tiers Is Nothing OrElse Tiers.NumeroTiers Is Nothing Then

          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le tiers de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return

        ElseIf (Tiers.NumeroTiers.TypeTiers = TypeTiersEnum.Cheptel And String.IsNullOrEmpty(Tiers.NumeroTiers.NumeroDetenteur)) Then

          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le num�ro de d�tenteur de cette autorisation de pr�l�vement automatique est obligatoire dans le cadre d'un cheptel !")
          e.Validated = False
          Return

        ElseIf Me.CategoriePrestation Is Nothing Then

          ' The category is resolved from the organisme and the stored code, so a missing
          ' organisme and an unknown code both fail here.
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le cat�gorie de prestation de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return

        ElseIf String.IsNullOrEmpty(_CodeBanque) Then
          ' Each RIB part is checked first for presence, then for exact length: 5 for the bank
          ' code, 5 for the branch code, 11 for the account number and 2 for the key. Only when
          ' all four pass does FinanceHelper.CheckRib verify the parts together.
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le code banque du Rib de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf _CodeBanque.Length <> 5 Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le code banque du Rib de cette autorisation de pr�l�vement automatique doit �tre constitu� de 5 caract�res !")
          e.Validated = False
          Return
        ElseIf String.IsNullOrEmpty(_CodeGuichet) Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le code guichet du Rib de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf _CodeGuichet.Length <> 5 Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le code guichet du Rib de cette autorisation de pr�l�vement automatique doit �tre constitu� de 5 caract�res !")
          e.Validated = False
          Return
        ElseIf String.IsNullOrEmpty(_NumCompte) Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le num�ro de compte du Rib de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf _NumCompte.Length <> 11 Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le num�ro de compte du Rib de cette autorisation de pr�l�vement automatique doit �tre constitu� de 11 caract�res !")
          e.Validated = False
          Return
        ElseIf String.IsNullOrEmpty(_CleRib) Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "La cl� du Rib de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf _CleRib.Length <> 2 Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "La cl� du Rib de cette autorisation de pr�l�vement automatique doit �tre constitu�e de 2 caract�res !")
          e.Validated = False
          Return
        ElseIf Not (FinanceHelper.CheckRib(_CodeBanque, _CodeGuichet, _NumCompte, _CleRib)) Then
          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "Le Rib de cette autorisation de pr�l�vement automatique n'est pas valide !" & System.Environment.NewLine & "V�rifiez le chiffres que vous avez saisi.")
          e.Validated = False
          Return
        ElseIf String.IsNullOrEmpty(_NomBanque) Then
          ' Bank name, IBAN and BIC only need to be non-empty; their format is not checked here.
          ' Editing a RIB part leaves the IBAN empty when conversion fails, so such a failure is
          ' reported by the IBAN check.
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le nom de la banque du Rib de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf String.IsNullOrEmpty(_Iban) Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "L'IBAN de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf String.IsNullOrEmpty(_Bic) Then
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Le BIC de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return
        ElseIf _DtDebAutorisation = DateOnly.MinValue Then

          ' The start date is required and may not be after today. A set end date must be after
          ' the start and not after today. For example, a start and end on the same day fail the
          ' third check, and an end later than today fails the fourth.
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "La date de d�but de validit� de cette autorisation de pr�l�vement automatique est obligatoire !")
          e.Validated = False
          Return

        ElseIf _DtDebAutorisation <> DateOnly.MinValue AndAlso _DtDebAutorisation > DateOnlyHelper.Now Then

          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "La date de d�but de validit� de cette autorisation ne peut �tre sup�rieure � la date du jour !")
          e.Validated = False
          Return

        ElseIf Not _DtFinAutorisation = DateOnly.MinValue AndAlso _DtFinAutorisation <= _DtDebAutorisation Then

          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "La date de fin de validit� de cette autorisation de pr�l�vement automatique ne peut �tre inf�rieure ou �gale � la date de d�but de validit� !")
          e.Validated = False
          Return

        ElseIf Not _DtFinAutorisation = DateOnly.MinValue AndAlso _DtFinAutorisation > DateOnlyHelper.Now Then

          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "La date de fin de validit� de cette autorisation ne peut �tre sup�rieure � la date du jour !")
          e.Validated = False
          Return

        ElseIf _DtDebAutorisation < Tiers.DateDebutActivite Then
          ' The period must fit the tiers' activity. The start may not precede the tiers' start
          ' date, and when the tiers has an end date, the authorization's end may not go past it.
          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "La date de d�but de validit� ({0}) de cette autorisation de pr�l�vement automatique ne peut �tre inf�rieure � la date de d�but d'activit� du tiers rattach� ({1}) !",
                                                    _DtDebAutorisation.ToShortDateString, _
                                                    Tiers.DateDebutActivite.ToShortDateString)
          e.Validated = False
          Return

        ElseIf _DtFinAutorisation = DateOnly.MinValue AndAlso _
               ((Not Tiers.DateFinActivite = DateOnly.MinValue) And Me.IsDirty) Then

          ' When the tiers has an activity end but this authorization has none, an end date is
          ' demanded only while IsDirty is True. An unedited entity therefore passes this check.
          UserMessage.MessageWarning(WarnTitleSaisieIncomplete, _
                                     "Une date de fin de validit� doit �tre inscrite pour cette autorisation de pr�l�vement automatique car le tiers rattach� est en fin d'activit� au {0} !", _
                                     Tiers.DateFinActivite.ToShortDateString)
          e.Validated = False
          Return

        ElseIf _DtFinAutorisation > Tiers.DateFinActivite And Not Tiers.DateFinActivite = DateOnly.MinValue Then

          ' An unset end is DateOnly.MinValue and is never greater than the tiers' end, so only a
          ' set end can fail here.
          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "La date de fin de validit� ({0}) de cette autorisation de pr�l�vement automatique ne peut �tre sup�rieur � la date de fin d'activit� du tiers rattach� ({1}) !",
                                                    _DtFinAutorisation.ToShortDateString, _
                                                    Tiers.DateFinActivite.ToShortDateString)
          e.Validated = False
          Return

        ElseIf EstChevauchement(Me) Then

          ' The overlap query is the last check, so it runs only after every other rule has
          ' passed.
          UserMessage.MessageWarning(WarnTitleSaisieNonValide, _
                                     "La p�riode de validit� de cette autorisation de pr�l�vement automatique est incompatible avec les autres p�riodes de ce type d'autorisation de pr�l�vement automatique !")
          e.Validated = False
          Return

        End If

      End If

    End Sub

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' The database Id, formatted with the invariant-number helper, identifies this entity to
        ' the base class.
        Return IdAdhesion.ToNumberInvariantString
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Adh�sion au pr�l�vement automatique"
      End Get
    End Property

#End Region

#Region " B�n�ficiaire "

#Region " Propri�t�s  -  Serialisables "

    Public ReadOnly Property IdAdhesion As Integer
      Get
        Return CInt(Me.DatabasePrimaryKeyValue)
      End Get
    End Property

    Public ReadOnly Property TiersUniqueId As String
      Get
        ' Empty when no tiers is found. SetDataFromModele and IsSameGroupe compare tiers by this
        ' value.
        Return If(Tiers Is Nothing, String.Empty, Tiers.TiersUniqueId)
      End Get
    End Property

    Public Property NumeroTiers As IdentifiantTiers
      Get
        ' Reading loads the tiers and copies its identifier back into the field. If no tiers is
        ' found, the field becomes Nothing, so the value read back can differ from the one
        ' assigned.
        _NumeroTiers = Tiers?.NumeroTiers
        Return _NumeroTiers
      End Get
      Set(value As IdentifiantTiers)
        ' Compares with the field, not the getter, so no tiers load happens here. On a change the
        ' cache is dropped and the flag reset, so the next Tiers read loads the new tiers. The
        ' dependent display properties are named in both notifications.
        If Not Object.Equals(_NumeroTiers, value) Then
          OnPropertyChanging("NumeroTiers", "Tiers", "TiersUniqueId", "CodeOctagri", _
                             "NumeroDetenteur",
                             "Denomination",
                             "FormattedNumeroTiers")
          _LoadedTiers = False
          _Tiers = Nothing
          _NumeroTiers = value
          OnPropertyChanged("NumeroTiers", "Tiers", "TiersUniqueId", "CodeOctagri", _
                            "NumeroDetenteur",
                            "Denomination",
                            "FormattedNumeroTiers")
        End If
      End Set
    End Property

#End Region

    Public ReadOnly Property Tiers As Tiers
      Get
        ' The lookup happens only on the first read after a reset; see LoadTiers.
        Me.LoadTiers()
        Return _Tiers
      End Get
    End Property

    Public ReadOnly Property CodeOctagri As String
      Get
        Return If(Tiers Is Nothing, String.Empty, Tiers.CodeOctagri)
      End Get
    End Property

    Public ReadOnly Property NumeroDetenteur As String
      Get
        ' Goes through the NumeroTiers getter, which loads the tiers. It therefore returns empty
        ' when the tiers cannot be found, even if an identifier was assigned.
        Return If(NumeroTiers Is Nothing, String.Empty, NumeroTiers.NumeroDetenteur)
      End Get
    End Property

    Public ReadOnly Property Denomination As String
      Get
        Return If(Tiers Is Nothing, String.Empty, Tiers.Denomination)
      End Get
    End Property

    Public ReadOnly Property FormattedNumeroTiers As String
      Get
        Return If(Tiers Is Nothing, String.Empty, Tiers.FormattedNumeroTiers)
      End Get
    End Property

    Public ReadOnly Property CodeOrganisme As String
      Get
        Return MyBase.CodeOrganisme
      End Get
    End Property

    Public ReadOnly Property Organisme As Organisme
      Get
        Return MyBase.Organisme
      End Get
    End Property

    Public ReadOnly Property CodeCategoriePrestation As String
      Get
        Return _CdCategoriePrest
      End Get
    End Property

    Public Property CategoriePrestation As CategoriePrestation
      Get
        ' Resolved anew on each read from the organisme and the stored code. It is Nothing when
        ' there is no organisme.
        Return If(Me.Organisme Is Nothing, Nothing, CategoriePrestation.GetCategoriePrestation(Me.Organisme, _CdCategoriePrest))
      End Get
      Set(value As CategoriePrestation)

        ' Categories are compared by TextIdentifier, with Nothing taken as an empty string, so
        ' assigning an equal category raises no notifications.
        If Not Object.Equals(If(Me.CategoriePrestation Is Nothing, String.Empty, Me.CategoriePrestation.TextIdentifier),
                             If(value Is Nothing, String.Empty, value.TextIdentifier)) Then

          Me.OnPropertyChanging(New String() {"CodeCategoriePrestation", "CategoriePrestation", _
                                              "LibelleCategoriePrestation"})

          If value Is Nothing Then

            ' Clearing the category also clears the organisme code. Setting a category takes the
            ' organisme code from it, so the entity follows the category's organisme.
            MyBase.CodeOrganisme = String.Empty
            _CdCategoriePrest = String.Empty

          Else

            MyBase.CodeOrganisme = value.CodeOrganisme
            _CdCategoriePrest = value.IdCategorie

          End If

          Me.OnPropertyChanged(New String() {"CodeCategoriePrestation", "CategoriePrestation", _
                                             "LibelleCategoriePrestation"})

        End If

      End Set
    End Property

    Public ReadOnly Property LibelleCategoriePrestation As String
      Get
        ' Resolved once into a local to avoid a second lookup.
        Dim cat As CategoriePrestation = Me.CategoriePrestation
        Return If(cat Is Nothing, String.Empty, cat.LibelleCategorie)
      End Get
    End Property

    Public Property DateDebutAutorisation As DateOnly
      Get
        Return If(_DtDebAutorisation = DateOnly.MinValue, DateOnly.MinValue, _DtDebAutorisation)
      End Get
      Set(value As DateOnly)

        ' Object.Equals boxes both DateOnly values and compares them by value.
        If Not Object.Equals(_DtDebAutorisation, value) Then

          Me.OnPropertyChanging(New String() {"DateDebutAutorisation"})

          _DtDebAutorisation = value

          Me.OnPropertyChanged(New String() {"DateDebutAutorisation"})

        End If

      End Set
    End Property

    Public Property DateFinAutorisation As DateOnly
      Get
        Return If(_DtFinAutorisation = DateOnly.MinValue, DateOnly.MinValue, _DtFinAutorisation)
      End Get
      Set(value As DateOnly)

        If Not Object.Equals(_DtFinAutorisation, value) Then

          ' EstActif is derived from the end date, so its notification is raised along with it.
          Me.OnPropertyChanging(New String() {"DateFinAutorisation", "EstActif"})

          _DtFinAutorisation = value

          Me.OnPropertyChanged(New String() {"DateFinAutorisation", "EstActif"})

        End If

      End Set
    End Property

    Public Property CodeBanque As String
      Get
        Return _CodeBanque
      End Get
      Set(value As String)

        ' The change test uses the untrimmed input, so a value that differs only by surrounding
        ' spaces still counts as a change and stores the same trimmed value. After storing,
        ' CalculeIban rebuilds the IBAN, and the Iban setter raises its own notifications inside
        ' this pair.
        If Not Object.Equals(_CodeBanque, value) Then

          Me.OnPropertyChanging(New String() {"CodeBanque", "RibComplet", "Iban", "IbanFormatted"})

          If Not value Is Nothing Then
            value = value.Trim()
          End If

          _CodeBanque = value

          CalculeIban()

          Me.OnPropertyChanged(New String() {"CodeBanque", "RibComplet", "Iban", "IbanFormatted"})

        End If

      End Set
    End Property

    Public Property CodeGuichet As String
      Get
        Return _CodeGuichet
      End Get
      Set(value As String)

        If Not Object.Equals(_CodeGuichet, value) Then

          ' Follows the same steps as CodeBanque: trim, store, then recompute the IBAN.
          Me.OnPropertyChanging(New String() {"CodeGuichet", "RibComplet", "Iban", "IbanFormatted"})

          If Not value Is Nothing Then
            value = value.Trim()
          End If

          _CodeGuichet = value

          CalculeIban()

          Me.OnPropertyChanged(New String() {"CodeGuichet", "RibComplet", "Iban", "IbanFormatted"})

        End If

      End Set
    End Property

    Public Property NumCompte As String
      Get
        Return _NumCompte
      End Get
      Set(value As String)

        If Not Object.Equals(_NumCompte, value) Then

          Me.OnPropertyChanging(New String() {"NumCompte", "RibComplet", "Iban", "IbanFormatted"})

          If Not value Is Nothing Then
            value = value.Trim()
          End If

          _NumCompte = value

          CalculeIban()

          Me.OnPropertyChanged(New String() {"NumCompte", "RibComplet", "Iban", "IbanFormatted"})

        End If

      End Set
    End Property

    Public Property CleRib As String
      Get
        Return _CleRib
      End Get
      Set(value As String)

        If Not Object.Equals(_CleRib, value) Then

          Me.OnPropertyChanging(New String() {"CleRib", "RibComplet", "Iban", "IbanFormatted"})

          If Not value Is Nothing Then
            value = value.Trim()
          End If

          _CleRib = value

          CalculeIban()

          Me.OnPropertyChanged(New String() {"CleRib", "RibComplet", "Iban", "IbanFormatted"})

        End If

      End Set
    End Property

    Public Property NomBanque As String
      Get
        Return _NomBanque
      End Get
      Set(value As String)

        If Not Object.Equals(_NomBanque, value) Then

          ' Trimmed like the RIB parts, but it has no effect on the IBAN.
          Me.OnPropertyChanging(New String() {"NomBanque"})

          If Not value Is Nothing Then
            value = value.Trim()
          End If

          _NomBanque = value

          Me.OnPropertyChanged(New String() {"NomBanque"})

        End If

      End Set
    End Property

    Public Property Observations As String
      Get
        Return _Observations
      End Get
      Set(value As String)

        If Not Object.Equals(_Observations, value) Then

          ' Observations, Iban and Bic are stored as given, without trimming.
          Me.OnPropertyChanging(New String() {"Observations"})

          _Observations = value

          Me.OnPropertyChanged(New String() {"Observations"})

        End If

      End Set
    End Property

    Public Property Iban As String
      Get
        Return _Iban
      End Get
      Set(value As String)

        If Not Object.Equals(_Iban, value) Then

          ' Direct assignment bypasses the RIB, so the IBAN can disagree with RibComplet until a
          ' RIB part changes again.
          Me.OnPropertyChanging(New String() {"Iban", "IbanFormatted"})

          _Iban = value

          Me.OnPropertyChanged(New String() {"Iban", "IbanFormatted"})

        End If

      End Set
    End Property

    Public ReadOnly Property IbanFormatted As String
      Get

        ' Splits the IBAN into blocks of four separated by spaces. For example, "ABCDEFGHIJ"
        ' becomes "ABCD EFGH IJ". For "ABCDEFGH", the trailing space after the last full block is
        ' removed by Trim.
        If String.IsNullOrEmpty(_Iban) Then
          Return String.Empty
        Else

          Dim iban As New System.Text.StringBuilder
          Dim ibanPartiel As New System.Text.StringBuilder

          For Each c As Char In _Iban.ToCharArray
            ibanPartiel.Append(c)
            If ibanPartiel.Length = 4 Then
              iban.Append(ibanPartiel.ToString & " ")
              ibanPartiel.Clear()
            End If
          Next

          iban.Append(ibanPartiel)

          Return iban.ToString.Trim

        End If

      End Get
    End Property

    Public Property Bic As String
      Get
        Return _Bic
      End Get
      Set(value As String)

        If Not Object.Equals(_Bic, value) Then

          Me.OnPropertyChanging(New String() {"Bic"})

          _Bic = value

          Me.OnPropertyChanged(New String() {"Bic"})

        End If

      End Set
    End Property

    Public ReadOnly Property RibComplet As String
      Get

        ' Empty unless all four parts are present with trimmed lengths 5, 5, 11 and 2; then they
        ' are joined by single spaces. For example, "12345", "67890", "12345678901" and "23" give
        ' a 26-character string. CalculeIban uses this as its gate, so an incomplete RIB clears
        ' the IBAN.
        If String.IsNullOrEmpty(_CodeBanque) Then
          Return String.Empty
        ElseIf String.IsNullOrEmpty(_CodeGuichet) Then
          Return String.Empty
        ElseIf String.IsNullOrEmpty(_NumCompte) Then
          Return String.Empty
        ElseIf String.IsNullOrEmpty(_CleRib) Then
          Return String.Empty
        ElseIf Not _CodeBanque.Trim.Length = 5 Then
          Return String.Empty
        ElseIf Not _CodeGuichet.Trim.Length = 5 Then
          Return String.Empty
        ElseIf Not _NumCompte.Trim.Length = 11 Then
          Return String.Empty
        ElseIf Not _CleRib.Trim.Length = 2 Then
          Return String.Empty
        Else
          Return _CodeBanque & " " & _CodeGuichet & " " & _NumCompte & " " & _CleRib
        End If

      End Get
    End Property

    Public ReadOnly Property EstActif As Boolean
      Get
        ' True exactly when no end date is set. The date itself is not compared with today.
        Return _DtFinAutorisation = DateOnly.MinValue
      End Get
    End Property

    ''' <summary>
    ''' Template mark. The constructor sets it to False, and it is serialized but not written by
    ''' InternalSaveEntityToDatabase.
    ''' </summary>
    Public Property IsModele As Boolean

    Public ReadOnly Property RibSepaMuse As RibMuse
      Get

        ' `Or` evaluates both sides, so Tiers is loaded even when Comptabilite is Nothing. Nothing
        ' is returned if either is missing. Otherwise the account record is loaded for this tiers
        ' and IBAN with the "PR" payment mode code.
        If Comptabilite Is Nothing Or Tiers Is Nothing Then
          Return Nothing
        Else
          Return RibMuse.LoadForInitSepa(Comptabilite, Tiers, Iban, "PR")
        End If

      End Get
    End Property

    Private Sub LoadTiers()
      ' Resolves ITiersLoader from the service provider only when an identifier exists. The flag
      ' is set in both branches, so a failed lookup stays cached as Nothing until the identifier
      ' changes or a row is reloaded.
      If Not _LoadedTiers Then
        If _NumeroTiers Is Nothing Then
          _Tiers = Nothing
        Else
          Dim tiersLoader As ITiersLoader = Services.GetRequiredService(Of ITiersLoader)()
          _Tiers = (tiersLoader.LoadTiers(_NumeroTiers))
        End If
        _LoadedTiers = True
      End If
    End Sub

    Public Function GetLigneRibMuse() As String
      ' Uses 1 as the account sequence number.
      Return GetLigneRibMuse(1)
    End Function

    ''' <summary>
    ''' Builds one fixed-width export line from constant codes, the tiers code, the sequence number,
    ''' the RIB parts, the bank name, the tiers' short name and blank filler. Each field goes
    ''' through ToLimitedString or ToNumberFixedString with its width, and the widths add up to 190
    ''' characters. The empty Append calls add nothing, so fields follow one another with no
    ''' separator.
    ''' </summary>
    Public Function GetLigneRibMuse(numRib As Integer) As String

      Dim ligneCommune As New Text.StringBuilder
      ligneCommune.Append("00001".ToLimitedString(5))
      ligneCommune.Append("")
      ligneCommune.Append("M".ToLimitedString(1))
      ligneCommune.Append("")
      ligneCommune.Append(CodeOctagri.ToLimitedString(15))
      ligneCommune.Append("")
      ligneCommune.Append(numRib.ToNumberFixedString(4))
      ligneCommune.Append("")
      ' Actif
      ligneCommune.Append("A".ToLimitedString(1))
      ligneCommune.Append("")
      ' Valide
      ligneCommune.Append("R".ToLimitedString(1))
      ligneCommune.Append("")
      ' Mode R�glement : Pr�l�vement automatique
      ligneCommune.Append("PR".ToLimitedString(2))
      ligneCommune.Append("")
      ' TOA Sans objet
      ligneCommune.Append("000".ToLimitedString(3))
      ligneCommune.Append("")
      'Cl� tiers dans la localit�
      ligneCommune.Append("00".ToLimitedString(2))
      ligneCommune.Append("")
      ' Code banque et guichet
      ligneCommune.Append(_CodeBanque.ToLimitedString(5))
      ligneCommune.Append("")
      ligneCommune.Append(_CodeGuichet.ToLimitedString(5))
      ligneCommune.Append("")
      ligneCommune.Append(_NomBanque.ToLimitedString(30))
      ligneCommune.Append("")
      ligneCommune.Append(_NumCompte.ToLimitedString(11))
      ligneCommune.Append("")
      ligneCommune.Append(_CleRib.ToLimitedString(2))
      ' The short name is read from Tiers without a null check, so a missing tiers raises
      ' NullReferenceException at the next field.
      ligneCommune.Append("")

      ' D�nomination
      ligneCommune.Append(Tiers.DenominationCourte.ToLimitedString(30))
      ligneCommune.Append("")

      ' Adresse signature 
      ligneCommune.Append(" "c, 60)
      ligneCommune.Append("")

      ' Pays CEE / Non CEE
      ligneCommune.Append(" "c, 1)
      ligneCommune.Append("")

      ' Rue et code postal repr�sentant
      ligneCommune.Append(" "c, 6)
      ligneCommune.Append("")

      ' Soeur repr�sentant
      ligneCommune.Append(" "c, 6)
      ligneCommune.Append("")

      Return ligneCommune.ToString

    End Function

    Public Sub ClearData()
      ' Clears through the setters, so notifications fire and the tiers cache is reset. Emptying
      ' the RIB parts already clears the IBAN before it is set to empty explicitly. Category and
      ' organisme are left unchanged.
      Me.NumeroTiers = Nothing
      Me.DateDebutAutorisation = DateOnly.MinValue
      Me.DateFinAutorisation = DateOnly.MinValue
      Me.CodeBanque = String.Empty
      Me.CodeGuichet = String.Empty
      Me.NumCompte = String.Empty
      Me.CleRib = String.Empty
      Me.NomBanque = String.Empty
      Me.Observations = String.Empty
      Me.Iban = String.Empty
      Me.Bic = String.Empty
    End Sub

#End Region

    Public Sub SetDataFromModele(modele As AdhesionPrelAuto)

      ArgumentNullException.ThrowIfNull(modele, "modele")

      With modele
        ' The tiers is reassigned only when it differs, because assigning would drop the current
        ' tiers cache. The RIB parts are set before Iban, so the IBAN recomputed by their setters
        ' is then replaced by the model's own IBAN. Category and organisme are not copied.
        If TiersUniqueId <> .TiersUniqueId Then
          Me.NumeroTiers = .NumeroTiers
        End If
        Me.DateDebutAutorisation = .DateDebutAutorisation
        Me.DateFinAutorisation = .DateFinAutorisation
        Me.CodeBanque = .CodeBanque
        Me.CodeGuichet = .CodeGuichet
        Me.NumCompte = .NumCompte
        Me.CleRib = .CleRib
        Me.NomBanque = .NomBanque
        Me.Observations = .Observations
        Me.Iban = .Iban
        Me.Bic = .Bic
      End With
    End Sub

    ''' <summary>
    ''' Two authorizations match when tiers, both dates, all RIB parts, bank name, IBAN and BIC are
    ''' equal. Observations, category, organisme and Id are ignored. The string `&lt;&gt;`
    ''' comparison treats Nothing and an empty string as equal.
    ''' </summary>
    Public Function IsSameGroupe(other As AdhesionPrelAuto) As Boolean

      ArgumentNullException.ThrowIfNull(other, "other")

      With other
        If TiersUniqueId <> .TiersUniqueId Then
          Return False
        End If
        If Me.DateDebutAutorisation <> .DateDebutAutorisation Then
          Return False
        End If
        If Me.DateFinAutorisation <> .DateFinAutorisation Then
          Return False
        End If
        If Me.CodeBanque <> .CodeBanque Then
          Return False
        End If
        If Me.CodeGuichet <> .CodeGuichet Then
          Return False
        End If
        If Me.NumCompte <> .NumCompte Then
          Return False
        End If
        If Me.CleRib <> .CleRib Then
          Return False
        End If
        If Me.NomBanque <> .NomBanque Then
          Return False
        End If
        If Me.Iban <> .Iban Then
          Return False
        End If
        If Me.Bic <> .Bic Then
          Return False
        End If
      End With

      Return True

    End Function

#Region " SqlParameters "

    Public Sub CalculeIban()
      ' Clears the IBAN while the RIB is incomplete and converts it otherwise. An
      ' InvalidOperationException from the conversion leaves the IBAN empty and shows a critical
      ' message. Other exceptions propagate to the setter that called this method.
      If String.IsNullOrEmpty(Me.RibComplet) Then
        Me.Iban = String.Empty
      Else
        Try
          Me.Iban = FinanceHelper.ConvertirRibVersIban(_CodeBanque, _CodeGuichet, _NumCompte, _CleRib)
        Catch ex As InvalidOperationException
          Me.Iban = String.Empty
          UserMessage.MessageCritical("Erreur de conversion RIB en IBAN", ex.Message)
        End Try
      End If
    End Sub

#End Region

#Region " Lecture "

    Private Shared Function ReadData(idAdhesion As Integer) As DataRow

      ' Reads one row by Id. ReloadDataRow also uses it to fetch the current stored state.
      Dim params() As SqlParameter = {New SqlParameter("@IdAdhesion", idAdhesion)}
      Dim dRow As DataRow = NewInterServicesDataWorker.NewInstance.
                                                    GetDataRow(CommandType.StoredProcedure,
                                                               "dbo.sp_get_FAC_ADH_PREL_AUTO_Id",
                                                               params)
      Return dRow

    End Function

    Public Shared Function Load(idAdhesion As Integer) As AdhesionPrelAuto

      ' A non-positive Id returns Nothing without a query, and a missing row also gives Nothing.
      If idAdhesion <= 0 Then
        Return Nothing
      End If

      Dim dRow As DataRow = ReadData(idAdhesion)

      Return If(dRow Is Nothing, Nothing, New AdhesionPrelAuto(dRow, 1))

    End Function

    Public Shared Function Load(numeroTiers As IdentifiantTiers, _
                                catPrest As CategoriePrestation, _
                                dt As DateOnly) As AdhesionPrelAuto

      ArgumentNullException.ThrowIfNull(numeroTiers, "numeroTiers")
      ArgumentNullException.ThrowIfNull(catPrest, "catPrest")

      ' An unset search date is rejected as a null argument.
      If dt = DateOnly.MinValue Then
        Throw New ArgumentNullException("dt")
      End If

      Dim pNumDetenteur As New SqlParameter("@NumDetenteur", SqlDbType.VarChar, 12)
      ' The holder number is sent only for a Cheptel tiers that has one; otherwise the parameter
      ' is DBNull. For example, a non-Cheptel tiers that carries a holder number still sends
      ' DBNull.
      If String.IsNullOrEmpty(numeroTiers.NumeroDetenteur) Or
         Not numeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
        pNumDetenteur.Value = DBNull.Value
      ElseIf String.IsNullOrEmpty(numeroTiers.NumeroDetenteur) And
             numeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
        Throw New InvalidOperationException("Pour un identifiant de tiers de type <Cheptel>, le num�ro de d�tenteur doit �tre renseign� pour la recherche d'autorisations de pr�l�vement.")
      Else
        pNumDetenteur.Value = numeroTiers.NumeroDetenteur
      End If

      ' Searches by tiers, the category's organisme and Id, and the date. It builds an entity from
      ' the returned row, or returns Nothing when no row comes back.
      Dim params() As SqlParameter = {
        New SqlParameter("@TypeTiers", numeroTiers.TypeTiers),
        New SqlParameter("@NumeroTiers", numeroTiers.Numero),
        pNumDetenteur,
        New SqlParameter("@CdOrganisme", catPrest.CodeOrganisme),
        New SqlParameter("@CdCatPrest", catPrest.IdCategorie),
        New SqlParameter("@DtRecherche", dt)
      }

      Dim dRow As DataRow = NewInterServicesDataWorker.NewInstance.
                                                    GetDataRow(CommandType.StoredProcedure,
                                                               "dbo.sp_get_FAC_ADH_PREL_AUTO_TiersOrgaCatDt",
                                                               params)

      If dRow Is Nothing Then
        Return Nothing
      Else
        Return New AdhesionPrelAuto(dRow, 1)
      End If

    End Function

    ''' <summary>
    ''' Takes the same parameters as the date search plus includeSpecialAll. A Nothing scalar is
    ''' reported as 0.
    ''' </summary>
    Public Shared Function GetCount(numeroTiers As IdentifiantTiers, _
                                    catPrest As CategoriePrestation, _
                                    dt As DateOnly, _
                                    includeSpecialAll As Boolean) As Integer

      ArgumentNullException.ThrowIfNull(numeroTiers, "numeroTiers")
      ArgumentNullException.ThrowIfNull(catPrest, "catPrest")

      If dt = DateOnly.MinValue Then
        Throw New ArgumentNullException("dt")
      End If

      Dim pNumDetenteur As New SqlParameter("@NumDetenteur", SqlDbType.VarChar, 12)
      If String.IsNullOrEmpty(numeroTiers.NumeroDetenteur) Or
         Not numeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
        pNumDetenteur.Value = DBNull.Value
      ElseIf String.IsNullOrEmpty(numeroTiers.NumeroDetenteur) And
             numeroTiers.TypeTiers = TypeTiersEnum.Cheptel Then
        Throw New InvalidOperationException("Pour un identifiant de tiers de type <Cheptel>, le num�ro de d�tenteur doit �tre renseign� pour la recherche d'autorisations de pr�l�vement.")
      Else
        pNumDetenteur.Value = numeroTiers.NumeroDetenteur
      End If

      Dim params() As SqlParameter = {
        New SqlParameter("@TypeTiers", numeroTiers.TypeTiers),
        New SqlParameter("@NumeroTiers", numeroTiers.Numero),
        pNumDetenteur,
        New SqlParameter("@CdOrganisme", catPrest.CodeOrganisme),
        New SqlParameter("@CdCatPrest", catPrest.IdCategorie),
        New SqlParameter("@DtRecherche", dt),
        New SqlParameter("@IncludeSpecial_ALL", includeSpecialAll)
      }

      Dim count As Object = NewInterServicesDataWorker.NewInstance.
                                                           ExecuteScalar(CommandType.StoredProcedure,
                                                                         "dbo.sp_getCount_FAC_ADH_PREL_AUTO_TiersOrgaCatDt",
                                                                         params)
      If count Is Nothing Then
        Return 0
      Else
        Return DirectCast(count, Integer)
      End If

    End Function

    ''' <summary>
    ''' Sends the entity's Id, tiers, organisme, category and period to the overlap procedure as
    ''' typed parameters. Reading NumeroTiers loads the tiers and dereferences it, so the tiers must
    ''' exist; OnValidating checks this before calling.
    ''' </summary>
    Public Shared Function EstChevauchement(adhPrelAuto As AdhesionPrelAuto) As Boolean

      ArgumentNullException.ThrowIfNull(adhPrelAuto, "adhPrelAuto")

      ' Param�tres    
      Dim P_ID_ADHESION As SqlParameter = New SqlParameter("@IdAdhesion", SqlDbType.Int)
      Dim P_TYPE_TIERS As SqlParameter = New SqlParameter("@TypeTiers", SqlDbType.Int)
      Dim P_NUM_TIERS As SqlParameter = New SqlParameter("@NumeroTiers", SqlDbType.VarChar, 16)
      Dim P_ORGANISME As SqlParameter = New SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
      Dim P_CAT_PREST As SqlParameter = New SqlParameter("@CdCatPrest", SqlDbType.VarChar, 5)
      Dim P_DEBUT_VALIDITE As SqlParameter = New SqlParameter("@DtDebAutorisation", SqlDbType.DateTime)
      Dim P_FIN_VALIDITE As SqlParameter = New SqlParameter("@DtFinAutorisation", SqlDbType.DateTime)
      Dim db As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance

      P_ID_ADHESION.Value = SqlServerWorker.FillParameter(adhPrelAuto.IdAdhesion)
      P_TYPE_TIERS.Value = SqlServerWorker.FillParameter(CInt(adhPrelAuto.NumeroTiers.TypeTiers))
      P_NUM_TIERS.Value = SqlServerWorker.FillParameter(adhPrelAuto.NumeroTiers.Numero)
      P_ORGANISME.Value = SqlServerWorker.FillParameter(adhPrelAuto.CodeOrganisme)
      P_CAT_PREST.Value = SqlServerWorker.FillParameter(adhPrelAuto.CodeCategoriePrestation)
      P_DEBUT_VALIDITE.Value = SqlServerWorker.FillParameter(adhPrelAuto.DateDebutAutorisation)
      P_FIN_VALIDITE.Value = SqlServerWorker.FillParameter(adhPrelAuto.DateFinAutorisation)

      Dim count As Object = db.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_FAC_ADH_PREL_AUTO", _
                                             P_ID_ADHESION, P_TYPE_TIERS, P_NUM_TIERS, P_ORGANISME, P_CAT_PREST, _
                                             P_DEBUT_VALIDITE, P_FIN_VALIDITE)

      ' A positive count means an overlap. CInt of Nothing is 0, so an empty scalar gives False.
      Return If(CInt(count) > 0, True, False)

    End Function

#End Region

  End Class

End Namespace
