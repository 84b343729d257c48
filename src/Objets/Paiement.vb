Imports System.Runtime.Serialization
Imports System.Security
Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.Text
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Enregistrement de paiement saisi sur une facture adhérent.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class Paiement
        Inherits SqlServerUpdatableDataEntity
        Implements ICopyable(Of Paiement)

#Region " Champs "
        ''' <summary>
        ''' [FAC_PAIEMENT].[CdFacture]
        ''' </summary>
        Private _CdFacture As Integer

        ''' <summary>
        ''' [FAC_PAIEMENT].[DtPaiement]
        ''' </summary>
        Private _DtPaiement As DateOnly

        ''' <summary>
        ''' [FAC_PAIEMENT].[MontantPaye]
        ''' </summary>
        Private _MontantPaye As Decimal

        ''' <summary>
        ''' [FAC_PAIEMENT].[CdTypePaiement]
        ''' </summary>
        Private _CdTypePaiement As String

        ''' <summary>
        ''' [FAC_TYPE_PAIEMENT].[LibCourt]
        ''' </summary>
        Private _LibTypePaiement As String

        ''' <summary>
        ''' [FAC_PAIEMENT].[DtValidation]
        ''' </summary>
        Private _DtValidation As Date

        ''' <summary>
        ''' [FAC_PAIEMENT].[CdTypeValidation]
        ''' </summary>
        Private _CdTypeValidation As String

        ''' <summary>
        ''' [FAC_TYPE_PAIEMENT].[LibCourt]
        ''' </summary>
        Private _LibTypeValidation As String

        ''' <summary>
        ''' [FAC_PAIEMENT].[CdBordereau]
        ''' </summary>
        Private _CdBordereau As Integer

        ''' <summary>
        ''' [FAC_PAIEMENT].[Detail]
        ''' </summary>
        Private _Detail As String

        ''' <summary>
        ''' [FAC_PAIEMENT].[EstAutomatique]
        ''' </summary>
        Private _EstAutomatique As Boolean

        ''' <summary>
        ''' [FAC_PAIEMENT].[Origine]
        ''' </summary>
        Private _Origine As String

        ''' <summary>
        ''' [FAC_PAIEMENT].[DtConstatIncidentPaiement]
        ''' </summary>
        Private _DtConstatIncidentPaiement As DateOnly

        ''' <summary>
        ''' Booleen indiquant que les données de <see cref="Facture"/> sont chargées.
        ''' </summary>
        Private _Loaded_Facture As Boolean

        ''' <summary>
        ''' La <see cref="Facture"/> objet donnant lieu à paiement.
        ''' </summary>
        Private _Facture As Facture

        ''' <summary>
        ''' Booleen indiquant que les données de <see cref="FactureArticles"/> sont chargées.
        ''' </summary>
        Private _Loaded_FactureArticles As Boolean

        ''' <summary>
        ''' La collection d'<see cref="Article"/> facturés.
        ''' </summary>
        Private _FactureArticles As ArticleCollection

        ''' <summary>
        ''' Booleen indiquant que les données de <see cref="Bordereau"/> sont chargées.
        ''' </summary>
        Private _Loaded_Bordereau As Boolean

        ''' <summary>
        ''' Le <see cref="Bordereau"/> justificatif.
        ''' </summary>
        Private _Bordereau As Bordereau
#End Region

#Region " New"

        ''' <summary>
        ''' Pour l'instance de l'objet <see cref="Paiement"/>. Utilisé par <see cref="SqlServerUpdatableDataEntity.CopyCore()"/>.
        ''' </summary>
        Public Sub New()
            ' À ne pas utiliser directement. Utiliser New() avec des paramètres pour le remplissage automatique, sans passer par CopyTo()
        End Sub

        ''' <summary>
        ''' Crée une nouvelle instance d'objet en le remplissant d'une ligne de données valide issue, en principe, de la base de données.
        ''' </summary>
        ''' <param name="dRow">La ligne de données à rapatrier (doit être non nulle).</param>
        ''' <param name="rowPosition">Le numéro d'ordre de position de la ligne dans le jeu de données.</param>
        ''' <remarks>La <paramref name="rowPosition"/> doit pouvoir être a minima égale à "1" (évite les valeurs nulles ou négatives ...).</remarks>
        Private Sub New(ByVal dRow As DataRow, rowPosition As Integer)

            ' l'implémentation est portée par la classe de base
            MyBase.New(dRow, rowPosition)

        End Sub

        ''' <summary>
        ''' Constructeur "technique" permetant la sérialisation binaire/réseau de l'objet.
        ''' </summary>
        ''' <param name="info">Les informations de sérialisation.</param>
        ''' <param name="context"> Le context de sérialisation.</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' Rebuilds the entity from serialization data through the base class only; this class
            ' reads nothing of its own here.
            MyBase.New(info, context)
        End Sub
#End Region

#Region " Sérialisation "

        ''' <summary>
        ''' Sérialiser les données de l'objet via .NET BinaryFormatter ou SoapFormatter.
        ''' </summary>
        ''' <param name="info">Les informations de sérialisation.</param>
        ''' <param name="context">Le "context" de sérialisation.</param>
        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Only the base data goes into the binary/SOAP payload; this class adds nothing here.
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Introduction à la sérialisation "Fast" des données de l'objet.
        ''' </summary>
        ''' <param name="writer">Le "writer" linéaire qui enregistrera la sérialisation</param>
        ''' <param name="context">Le "context" pour la sérialisation</param>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)

            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

            ' Base data must be written first, because InternalDeserializeOwnedData reads the base
            ' part before this class's fields and both streams are positional.
            MyBase.InternalSerializeOwnedData(writer, context)

            ' les données de cet entité
            writer.WriteOptimized(_CdFacture)
            ' InternalDeserializeOwnedData reads these values back in exactly this order and with
            ' matching types. Adding, removing or moving a field here needs the same change there,
            ' or every value that follows is misread.
            writer.WriteOptimized(_DtPaiement)
            writer.WriteOptimized(_MontantPaye)
            writer.WriteOptimized(_CdTypePaiement)
            writer.WriteOptimized(_LibTypePaiement)
            writer.WriteOptimized(_DtValidation)
            writer.WriteOptimized(_CdTypeValidation)
            writer.WriteOptimized(_LibTypeValidation)
            writer.WriteOptimized(_CdBordereau)
            writer.WriteOptimized(_Detail)
            ' This flag uses plain Write, not WriteOptimized, so the reader must read it with
            ' ReadBoolean.
            writer.Write(_EstAutomatique)
            writer.WriteOptimized(_Origine)
            writer.WriteOptimized(_DtConstatIncidentPaiement)

            ' les données des entités liées
            writer.Write(_Loaded_Facture)
            ' Each related object follows its loaded flag. A deserialized copy therefore keeps its
            ' cached Facture, articles and Bordereau without querying the database again.
            writer.WriteObject(_Facture)
            writer.Write(_Loaded_FactureArticles)
            writer.WriteObject(_FactureArticles)
            writer.Write(_Loaded_Bordereau)
            writer.WriteObject(_Bordereau)

        End Sub

        ''' <summary>
        ''' Introduction à la désérialisation "Fast" des données de l'objet.
        ''' </summary>
        ''' <param name="reader">Le "reader" linéaire qui restituera la sérialisation</param>
        ''' <param name="context">Le "context" pour la sérialisation</param>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)

            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

            ' Must run before this class's fields are read, mirroring the order in
            ' InternalSerializeOwnedData.
            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader
                ' les données de cet entité
                _CdFacture = .ReadOptimizedInt32()
                _DtPaiement = .ReadOptimizedDateOnly()
                _MontantPaye = .ReadOptimizedDecimal()
                _CdTypePaiement = .ReadOptimizedString()
                _LibTypePaiement = .ReadOptimizedString()
                _DtValidation = .ReadOptimizedDateTime()
                _CdTypeValidation = .ReadOptimizedString()
                _LibTypeValidation = .ReadOptimizedString()
                _CdBordereau = .ReadOptimizedInt32()
                _Detail = .ReadOptimizedString()
                _EstAutomatique = .ReadBoolean()
                _Origine = .ReadOptimizedString()
                _DtConstatIncidentPaiement = .ReadOptimizedDateOnly()

                ' les données des entités liées
                _Loaded_Facture = .ReadBoolean()
                ' DirectCast fails if the stream holds another type at this position, which is
                ' what happens when writer and reader order drift apart.
                _Facture = DirectCast(.ReadObject(), Facture)
                _Loaded_FactureArticles = .ReadBoolean()
                _FactureArticles = DirectCast(.ReadObject(), ArticleCollection)
                _Loaded_Bordereau = .ReadBoolean()
                _Bordereau = DirectCast(.ReadObject(), Bordereau)
            End With

        End Sub

#End Region

#Region " Copy "
        ''' <summary>
        ''' Réalise une duplication de l'objet courant.
        ''' </summary>
        ''' <returns>Un nouvel objet dupliqué de l'objet courant.</returns>
        ''' <remarks>Utilisation de la logique "Clone" de DotNet au travers d'un "Deep Copy".</remarks>
        Public Shadows Function Copy() As Paiement Implements ICopyable(Of Paiement).Copy

            ' The cast gives a typed Paiement. Shadows hides the base Copy, so a call through a
            ' base-class reference does not reach this method.
            Return DirectCast(MyBase.CopyCore(), Paiement)

        End Function
#End Region

#Region " Fonctionnalité(s) de l'objet SqlServerUpdatableDataEntity "

        ''' <summary>
        ''' <see cref="IUpdatableDataEntity.ReloadDataRow">Cf. Interface</see>.
        ''' </summary>
        ''' <exception cref="InvalidOperationException">Si l'entité n'est pas chargée (i.e. non valide).</exception>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow

            Get
                ' Re-reads by the current IdPaiement, so the entity must already hold a primary
                ' key.
                Return ReadData(Me.IdPaiement)
            End Get

        End Property

        ''' <summary>
        ''' <see cref="IUpdatableDataEntity.UpdateDataWorker">Cf. Interface</see>.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker

            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get

        End Property

        ''' <summary>
        ''' Remplir l'objet depuis une ligne de données.
        ''' </summary>
        ''' <param name="dRow">La ligne de données (doit être non nulle).</param>
        ''' <param name="rowPosition">Le numéro d'ordre de position de la ligne dans le jeu de données.</param>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)

            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' Change notifications for HasValidation and HasBordereau bracket the whole refill,
            ' because the new row can change both.
            OnPropertyChanging(NameOf(Me.HasValidation),
                               NameOf(Me.HasBordereau))

            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IDPaiement")))

            _CdFacture = CInt(dRow("CdFacture"))
            _DtPaiement = DateOnlyHelper.FromDB(dRow, "DtPaiement")
            _MontantPaye = CDec(dRow("MontantPaye"))
            _CdTypePaiement = If(dRow.IsNull("CdTypePaiement"), String.Empty, dRow("CdTypePaiement").ToString())
            ' A null DtValidation becomes Nothing, i.e. the default Date (01/01/0001).
            ' HasValidation and OnValidating treat that default as "not validated".
            _DtValidation = If(dRow.IsNull("DtValidation"), Nothing, CDate(dRow("DtValidation")))
            _CdTypeValidation = If(dRow.IsNull("CdTypeValidation"), String.Empty, dRow("CdTypeValidation").ToString())
            ' A null slip code is stored as 0, which HasBordereau and the validation rules read as
            ' "no slip".
            _CdBordereau = If(dRow.IsNull("CdBordereau"), 0, CInt(dRow("CdBordereau")))
            _Detail = If(dRow.IsNull("Detail"), String.Empty, dRow("Detail").ToString())
            _EstAutomatique = CBool(dRow("EstAutomatique"))
            ' There is no null test here. A DBNull value becomes an empty string, which
            ' OnValidating then rejects.
            _Origine = dRow("Origine").ToString()
            _DtConstatIncidentPaiement = DateOnlyHelper.FromDB(dRow, "DtConstatIncidentPaiement")

            ' Charger / maj des variables de structure
            MajLibellePaiement()

            ' Invalider les données liées
            _Loaded_Facture = False
            ' With the flags cleared, the next access to Facture, FactureArticles or Bordereau
            ' reloads them from the codes just read. The previously cached objects stay until
            ' then.
            _Loaded_FactureArticles = False
            _Loaded_Bordereau = False
            OnPropertyChanged(NameOf(Me.HasValidation),
                              NameOf(Me.HasBordereau))

        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_PAIEMENT",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IDPaiement", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New SqlParameter("@CdFacture", SqlDbType.Int) With {.Value = FillParameter(_CdFacture)},
                New SqlParameter("@DtPaiement", SqlDbType.Date) With {.Value = FillParameter(_DtPaiement)},
                New SqlParameter("@MontantPaye", SqlDbType.Decimal) With {.Value = FillParameter(_MontantPaye)},
                New SqlParameter("@CdTypePaiement", SqlDbType.VarChar) With {.Value = FillParameter(_CdTypePaiement)},
                New SqlParameter("@DtValidation", SqlDbType.DateTime) With {.Value = FillParameter(_DtValidation)},
                New SqlParameter("@CdTypeValidation", SqlDbType.VarChar) With {.Value = FillParameter(_CdTypeValidation)},
                New SqlParameter("@CdBordereau", SqlDbType.Int) With {.Value = FillParameter(_CdBordereau)},
                New SqlParameter("@Detail", SqlDbType.VarChar) With {.Value = FillParameter(_Detail)},
                New SqlParameter("@EstAutomatique", SqlDbType.Bit) With {.Value = FillParameter(_EstAutomatique)},
                New SqlParameter("@Origine", SqlDbType.VarChar) With {.Value = FillParameter(_Origine)},
                New SqlParameter("@DtConstatIncidentPaiement", SqlDbType.Date) With {.Value = FillParameter(_DtConstatIncidentPaiement)})
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        ''' <summary>
        ''' Valider l'objet <see cref="Paiement"/> avant enregistrement.
        ''' </summary>
        ''' <param name="e">La classe d'arguments de l'événement.</param>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnValidating(e)

            ' Présence de la facture mère
            If _CdFacture = 0 Then
                ' Checks stop at the first failure. The user sees one warning per save attempt,
                ' and each later rule can assume the earlier ones passed.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code de la facture rattachée est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' Montant à encaisser non nul
            If _MontantPaye = 0 Then
                ' Zero is refused here, so the sign checks further down only ever see a non-zero
                ' amount.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le montant payé doit être différent de zéro !")
                e.Validated = False
                Exit Sub
            End If

            ' Provenance du paiement
            If String.IsNullOrEmpty(_Origine) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'origine du paiement doit être renseignée !")
                e.Validated = False
                Exit Sub
            End If

            ' Cohérence "Date - Type" de Paiement / de Validation
            If _DtValidation = Nothing Then ' cas d'un paiement non validé

                ' An unvalidated payment needs its own date and type. Once it is validated, the
                ' rules below no longer require these two fields.
                If _DtPaiement = Nothing Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de paiement est obligatoire !")
                    e.Validated = False
                    Exit Sub
                End If

                If String.IsNullOrEmpty(_CdTypePaiement) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le type de paiement est obligatoire !")
                    e.Validated = False
                    Exit Sub
                End If

            Else ' cas d'un paiement validé

                If String.IsNullOrEmpty(_CdTypeValidation) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un type de validation est obligatoire !")
                    e.Validated = False
                    Exit Sub
                End If

            End If

            ' Cohérence "Date - Type" de Paiement / de Validation
            If Not String.IsNullOrEmpty(_CdTypeValidation) AndAlso _DtValidation = Nothing Then
                ' This covers the reverse of the block above: a validation type entered without a
                ' validation date.
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une date de validation est obligatoire !")
                e.Validated = False
                Exit Sub
            End If

            ' Dans le cas d'un bordereau, champs obligatoires
            If _CdBordereau <> 0 Then

                ' Date de validation
                If _DtValidation = Nothing Then
                    ' Attaching a payment to a slip requires it to be validated, with both a
                    ' validation date and a validation type.
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une date de validation est obligatoire !")
                    e.Validated = False
                    Exit Sub
                ElseIf String.IsNullOrEmpty(_CdTypeValidation) Then
                    UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un type de validation est obligatoire !")
                    e.Validated = False
                    Exit Sub
                End If

            End If

            ' Sens du paiement différent suivant son type
            If CodeTypePaiement = "Z" Then ' Paiement de diminution

                ' "Z" is the reduction type, the same test as IsPaiementDiminution. Since zero is
                ' already refused, the amount must be strictly negative: -12.50 passes, 12.50
                ' fails.
                If _MontantPaye > 0 Then
                    UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le montant d'un paiement de diminution doit être inférieur à zéro !")
                    e.Validated = False
                    Exit Sub
                End If

            Else ' paiement réel d'une cotisation

                ' Every other type, including an empty one on a validated payment, must be
                ' strictly positive.
                If _MontantPaye < 0 Then
                    UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le montant d'un paiement doit être supérieur à zéro !")
                    e.Validated = False
                    Exit Sub
                End If

            End If

            ' Une date d'incident de paiement ne s'applique que pour le mode de paiement "SERV"
            If Origine <> "SERV" And _DtConstatIncidentPaiement <> Nothing Then
                ' This check does not Exit Sub, but it is the last rule, so the outcome is the
                ' same.
                UserMessage.MessageWarning(WarnTitleSaisieNonValide,
                                           "Seul un paiement de type 'SERV' peut comporter une date d'incident de paiement !")
                e.Validated = False
            End If

        End Sub

#End Region

#Region " Propriétés "

        ''' <summary>
        ''' <see cref="IEntity.IdentiteEntiteMetier">Cf. Interface</see>.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return Me.IdPaiement.ToNumberInvariantString()
            End Get
        End Property

        ''' <summary>
        ''' <see cref="IEntity.TypeEntiteMetier">Cf. Interface</see>.
        ''' </summary>
        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Paiement"
            End Get
        End Property

#Region " [FAC_PAIEMENT] "
        ''' <summary>
        ''' [FAC_PAIEMENT].[IDPaiement]
        ''' </summary>
        Public ReadOnly Property IdPaiement As Integer

            Get
                ' The primary key is held by the base class and is set in FillEntityFromDataRow.
                Return CInt(Me.DatabasePrimaryKeyValue)
            End Get

        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[CDFacture].
        ''' </summary>
        Public Property CodeFacture As Integer
            Get
                Return _CdFacture
            End Get
            Set(value As Integer)
                If Not Equals(_CdFacture, value) Then
                    OnPropertyChanging(NameOf(Me.CodeFacture))
                    _CdFacture = value
                    ' Both the Facture and its articles are loaded from _CdFacture, so both caches
                    ' are dropped. Without this, the previous invoice would still be returned.
                    InvalidateLoadedFacture()
                    ' objets "enfants"
                    _Loaded_FactureArticles = False
                    _FactureArticles = Nothing
                    OnPropertyChanged(NameOf(Me.CodeFacture))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[DtPaiement].
        ''' </summary>
        Public Property DatePaiement As DateOnly
            Get
                Return _DtPaiement
            End Get
            Set(value As DateOnly)
                If Not Equals(_DtPaiement, value) Then
                    OnPropertyChanging(NameOf(Me.DatePaiement),
                                       NameOf(Me.HasPaiement))
                    _DtPaiement = value
                    OnPropertyChanged(NameOf(Me.DatePaiement),
                                      NameOf(Me.HasPaiement))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[MontantPaye].
        ''' </summary>
        Public Property MontantPaye As Decimal
            Get
                Return _MontantPaye
            End Get
            Set(value As Decimal)
                If Not Equals(_MontantPaye, value) Then
                    OnPropertyChanging(NameOf(Me.MontantPaye))
                    _MontantPaye = value
                    OnPropertyChanged(NameOf(Me.MontantPaye))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[CdTypePaiement].
        ''' </summary>
        Public Property CodeTypePaiement As String
            Get
                Return _CdTypePaiement
            End Get
            Set(value As String)
                If Not Equals(_CdTypePaiement, value) Then
                    OnPropertyChanging(NameOf(Me.CodeTypePaiement))
                    ' The labels are refreshed after the change is signalled. MajLibellePaiement
                    ' raises its own notifications for the two label properties.
                    _CdTypePaiement = value
                    OnPropertyChanged(NameOf(Me.CodeTypePaiement))
                    ' dictionaries
                    MajLibellePaiement
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[DtValidation].
        ''' </summary>
        Public Property DateValidation As Date
            Get
                Return _DtValidation
            End Get
            Set(value As Date)
                If Not Equals(_DtValidation, value) Then
                    OnPropertyChanging(NameOf(Me.DateValidation),
                                       NameOf(Me.HasValidation))
                    ' HasValidation is derived from this date, so it is notified together with it.
                    _DtValidation = value
                    OnPropertyChanged(NameOf(Me.DateValidation),
                                      NameOf(Me.HasValidation))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[CdTypeValidation].
        ''' </summary>
        Public Property CodeTypeValidation As String
            Get
                Return _CdTypeValidation
            End Get
            Set(value As String)
                If Not Equals(_CdTypeValidation, value) Then
                    OnPropertyChanging(NameOf(Me.CodeTypeValidation))
                    _CdTypeValidation = value
                    OnPropertyChanged(NameOf(Me.CodeTypeValidation))
                    ' dictionaries
                    MajLibellePaiement()
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[CdBordereau].
        ''' </summary>
        Public Property CodeBordereau As Integer
            Get
                Return _CdBordereau
            End Get
            Set(value As Integer)
                If Not Equals(_CdBordereau, value) Then
                    OnPropertyChanging(NameOf(Me.CodeBordereau),
                                       NameOf(Me.HasBordereau))
                    _CdBordereau = value
                    ' objets "enfants"
                    _Loaded_Bordereau = False
                    ' The slip cache depends on _CdBordereau and is dropped so the next access
                    ' loads the new slip. Setting 0 leads LoadRelatedBordereau to call
                    ' Bordereau.Load(0).
                    _Bordereau = Nothing
                    OnPropertyChanged(NameOf(Me.CodeBordereau),
                                      NameOf(Me.HasBordereau))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[Detail].
        ''' </summary>
        Public Property Detail As String
            Get
                Return _Detail
            End Get
            Set(value As String)
                If Not Equals(_Detail, value) Then
                    OnPropertyChanging(NameOf(Me.Detail))
                    _Detail = value
                    OnPropertyChanged(NameOf(Me.Detail))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[EstAutomatique].
        ''' </summary>
        Public Property EstAutomatique As Boolean
            Get
                Return _EstAutomatique
            End Get
            Set(value As Boolean)
                If Not Equals(_EstAutomatique, value) Then
                    OnPropertyChanging(NameOf(Me.EstAutomatique))
                    _EstAutomatique = value
                    OnPropertyChanged(NameOf(Me.EstAutomatique))
                End If
            End Set
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[Origine].
        ''' </summary>
        Public Property Origine As String
            Get
                Return _Origine
            End Get
            Set(value As String)
                If Not Equals(_Origine, value) Then
                    ' LibelleOrigine is computed from Origine, hence the paired notification.
                    OnPropertyChanging(NameOf(Me.Origine),
                                       NameOf(Me.LibelleOrigine))
                    _Origine = value
                    OnPropertyChanged(NameOf(Me.Origine),
                                      NameOf(Me.LibelleOrigine))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Libellé textuel de l'origine du paiement.
        ''' </summary>
        Public ReadOnly Property LibelleOrigine As String
            Get
                ' A dictionary instance is requested on each read. A code missing from it yields
                ' "# ERROR #" instead of an exception.
                Dim dicoTxt As OriginePaiementDictionary = OriginePaiementDictionary.NewInstance()
                If Not dicoTxt.ContainsKey(_Origine) Then Return "# ERROR #"
                Return dicoTxt(_Origine).LibRef
            End Get
        End Property

        ''' <summary>
        ''' [FAC_PAIEMENT].[DtConstatIncidentPaiement].
        ''' </summary>
        Public Property DateConstatIncidentPaiement As DateOnly
            Get
                Return _DtConstatIncidentPaiement
            End Get
            Set(value As DateOnly)
                If Not Equals(_DtConstatIncidentPaiement, value) Then
                    OnPropertyChanging(NameOf(Me.DateConstatIncidentPaiement),
                                       NameOf(Me.HasIncidentPaiement))
                    _DtConstatIncidentPaiement = value
                    OnPropertyChanged(NameOf(Me.DateConstatIncidentPaiement),
                                      NameOf(Me.HasIncidentPaiement))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Indique si le paiement possède une date de constat d'incident.
        ''' </summary>
        Public ReadOnly Property HasIncidentPaiement As Boolean
            Get
                ' The default DateOnly stands for "no incident".
                Return _DtConstatIncidentPaiement <> Nothing
            End Get
        End Property

        ''' <summary>
        ''' Indique si le paiement est un paiement de dimiution d'une cotisation.
        ''' </summary>
        Public ReadOnly Property IsPaiementDiminution As Boolean
            Get
                ' This uses the same code as the reduction rule in OnValidating; the two must stay
                ' in step.
                Return _CdTypePaiement = "Z"
            End Get
        End Property

        ''' <summary>
        ''' [FAC_TYPE_PAIEMENT].[Libellé] de type de paiement
        ''' </summary>
        Public ReadOnly Property LibelleTypePaiement As String
            Get
                Return _LibTypePaiement
            End Get
        End Property

        ''' <summary>
        ''' [FAC_TYPE_PAIEMENT].[Libellé] de type de Validation
        ''' </summary>
        Public ReadOnly Property LibelleTypeValidation As String
            Get
                Return _LibTypeValidation
            End Get
        End Property
#End Region

#Region " Propriétés calculées "
        ''' <summary>
        ''' Détermine si la facture est validée (présence de la date de validation).
        ''' </summary>
        Public ReadOnly Property HasValidation As Boolean
            Get
                ' Nothing here is the default Date, which FillEntityFromDataRow uses for a null
                ' column.
                Return _DtValidation <> Nothing
            End Get
        End Property

        ''' <summary>
        ''' Détermine si la facture est payée (présence de la date de paiement).
        ''' </summary>
        Public ReadOnly Property HasPaiement As Boolean
            Get
                Return _DtPaiement <> Nothing
            End Get
        End Property

        ''' <summary>
        ''' Détermine si la facture est dans un bordereau.
        ''' </summary>
        Public ReadOnly Property HasBordereau As Boolean
            Get
                ' 0 means no slip, as set by FillEntityFromDataRow for a null column.
                Return _CdBordereau <> 0
            End Get
        End Property
#End Region

#Region " Propriétés liées "
        ''' <summary>
        ''' La facture associée aux paiements.
        ''' </summary>
        Public ReadOnly Property Facture As Facture

            Get
                ' Loads on first access only. Later reads return the cached value until a code
                ' change or a refill clears the flag.
                LoadRelatedFacture()
                Return _Facture
            End Get

        End Property

        ''' <summary>
        ''' La collection d'articles de la facture associée aux paiements.
        ''' </summary>
        Public ReadOnly Property FactureArticles As ArticleCollection

            Get
                LoadRelatedFactureArticles()
                Return _FactureArticles
            End Get

        End Property

        ''' <summary>
        ''' Le Bordereau associé au paiement.
        ''' </summary>
        Public ReadOnly Property Bordereau As Bordereau

            Get
                LoadRelatedBordereau()
                Return _Bordereau
            End Get

        End Property

        ''' <summary>
        ''' Le libellé du numéro du Bordereau (numéro d'ordre/n° pseudo-séquence) associé à la facture.
        ''' </summary>
        Public ReadOnly Property LibelleBordereau As String
            Get
                ' Assurez vous que le bordereau est chargé & valide
                LoadRelatedBordereau()
                ' Exploitation
                If _Bordereau IsNot Nothing Then Return _Bordereau.LibelleNumeroBordereauComplet
                ' Returns an empty string rather than Nothing when no slip is found.
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Le libellé du seul numéro d'ordre pseudo-séquence du bodereau associé.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroBordereauSeul As String
            Get
                ' Assurez vous que le bordereau est chargé & valide
                LoadRelatedBordereau()
                ' Exploitation
                If _Bordereau IsNot Nothing Then Return _Bordereau.LibelleNumeroOrdre
                Return String.Empty
            End Get
        End Property

#End Region

#End Region

#Region " Relations et objets liés "

        ''' <summary>
        ''' Invalider le chargement des informations associées / liées à la facture. 
        ''' </summary>
        ''' <remarks>Méthode utile lorsque "l'identifiant primaire de la ligne" n'est pas perturbé par un changement de propriétés [donc Reload non nécessaire].</remarks>
        Friend Sub InvalidateLoadedFacture()

            ' Only the Facture cache is cleared; FactureArticles stays loaded.
            _Loaded_Facture = False
            _Facture = Nothing

        End Sub

        Private Sub LoadRelatedFacture()

            If _Loaded_Facture Then Exit Sub
            _Facture = Facture.Load(_CdFacture)
            ' The flag is set even when Load returns Nothing, so a missing invoice is not queried
            ' again on every access.
            _Loaded_Facture = True

        End Sub

        Private Sub LoadRelatedBordereau()

            If _Loaded_Bordereau Then Exit Sub
            _Bordereau = Bordereau.Load(_CdBordereau)
            ' As for the invoice, a slip that cannot be found is not queried again until the flag
            ' is cleared.
            _Loaded_Bordereau = True

        End Sub

        Private Sub LoadRelatedFactureArticles()

            If _Loaded_FactureArticles Then Exit Sub
            _FactureArticles = ArticleCollection.Load(_CdFacture)
            _Loaded_FactureArticles = True

        End Sub

#End Region

#Region " Sous-routines auxiliaires "

        ''' <summary>
        ''' Mettre à jour les libellés des types de paiement et de validation.
        ''' </summary>
        Private Sub MajLibellePaiement()

            ' Both labels are looked up in the same payment-type dictionary, so validation codes
            ' must be keys of it too. An empty code gives an empty label without any lookup.
            Dim dicoTxt As TypePaiementDictionary = TypePaiementDictionary.NewInstance()

            OnPropertyChanging(NameOf(Me.LibelleTypePaiement),
                               NameOf(Me.LibelleTypeValidation))
            _LibTypePaiement = If(String.IsNullOrEmpty(_CdTypePaiement), String.Empty, dicoTxt(_CdTypePaiement).LibRef)
            _LibTypeValidation = If(String.IsNullOrEmpty(_CdTypeValidation), String.Empty, dicoTxt(_CdTypeValidation).LibRef)
            OnPropertyChanged(NameOf(Me.LibelleTypePaiement),
                              NameOf(Me.LibelleTypeValidation))

        End Sub

#End Region

#Region " DB "

        ''' <summary>
        ''' Lecture / chargement de l'objet <see cref="Paiement"/> dans la base de données.
        ''' </summary>
        ''' <param name="idPaiement">L'identifiant unique de l'enregistrement.</param>
        ''' <returns>La ligne de données résultante.</returns>
        Private Shared Function ReadData(idPaiement As Integer) As DataRow

            ' Load treats a Nothing result from the worker as "no such payment".
            Return NewInterServicesDataWorker.NewInstance() _
                                            .GetDataRow(CommandType.StoredProcedure,
                                                        "dbo.sp_get_FAC_PAIEMENT",
                                                        {New SqlParameter("@IdPaiement", idPaiement)})

        End Function

        ''' <summary>
        ''' Charge l'objet <see cref="Paiement"/> depuis la base de données.
        ''' </summary>
        ''' <param name="idPaiement">L'identifiant unique de l'enregistrement.</param>
        ''' <returns>L'instance demandée de l'objet <see cref="Paiement"/>, ou Nothing en cas d'inexistence.</returns>
        ''' <remarks>Renvoie Nothing si <paramref name="idPaiement"/> est inférieur ou égal à 0.</remarks>
        Public Shared Function Load(ByVal idPaiement As Integer) As Paiement

            ' Contrôle de l'existence potentielle de la ligne
            If idPaiement <= 0 Then Return Nothing
            ' Non-positive ids are refused before any database call.
            Dim dRow As DataRow = ReadData(idPaiement)
            ' A single row is always position 1, the minimum the constructor accepts.
            If dRow Is Nothing Then Return Nothing

            ' Création de l'objet
            Return New Paiement(dRow, 1)

        End Function

#End Region

    End Class

End Namespace
