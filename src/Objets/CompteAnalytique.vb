' Models an analytic account: an accounting code, an account number, a label and a validity
' period, persisted through stored procedures. Instances come from a database row through
' FillEntityFromDataRow, or from the serialization reader, which reads the five fields in the same
' order that InternalSerializeOwnedData writes them. OnValidating runs its checks in a fixed order
' and stops at the first failure, so the two database checks run only on complete, well-ordered
' input. Lookups by id go through a shared dictionary filled one entry at a time on a miss. A
' successful save evicts that entry so the next lookup reloads it.
Imports System.Runtime.Serialization
Imports System.Security

Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core

Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.InterServices
Imports Lordaren.InterServices.Objets

Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Représente un compte analytique soit le code permettant de classer les prestations relevant d'une même famille.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CompteAnalytique
        Inherits SqlServerUpdatableDataEntity
        Implements ICopyable(Of CompteAnalytique)

#Region "Déclaration des membres privés"

        ''' <summary>
        ''' The accounting code is the only field trimmed when read from a row; the Comptabilite
        ''' setter replaces it with the chosen accounting's id, or with an empty string when that is
        ''' Nothing.
        ''' </summary>
        Private _CdComptabilite As String
        Private _NumCompte As String
        Private _Libelle As String
        ''' <summary>
        ''' The default DateOnly value (Nothing) means no start date was entered, and validation
        ''' rejects it.
        ''' </summary>
        Private _DtDebValidite As DateOnly
        ''' <summary>
        ''' The default DateOnly value (Nothing) means the period has no end: EstActif,
        ''' IsValidForDate and the date-order check all treat it as open-ended.
        ''' </summary>
        Private _DtFinValidite As DateOnly

        ''' <summary>
        ''' Shared by all instances and built lazily by the Dictionary property; ResetDictionary()
        ''' sets it back to Nothing, and the next access starts from an empty cache.
        ''' </summary>
        Private Shared _DicCompte As CompteAnalytiqueDictionary

#End Region

#Region "Constructeur"

        ''' <summary>
        ''' Constructeur par défaut.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Construit une instance de <see cref="CompteAnalytique" /> à partir d'une ligne de la base de données.
        ''' </summary>
        ''' <param name="dRow">
        ''' La ligne de la table à partir de laquelle peuvent être lues les propriétés de l'objet et
        ''' ses membres privés.
        ''' </param>
        ''' <remarks>Les données du paramètre dRow sont copiées, cet objet n'est pas conservé.</remarks>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' Constructeur privé. Requis pour la sérialisation, il est appelé automatiquement par le framework.
        ''' </summary>
        ''' <param name="info">Le <see cref="SerializationInfo" /> à partir duquel toutes les propriétés doivent
        ''' être lues pour construire l'instance.</param>
        ''' <param name="context">Le <see cref="StreamingContext" /> à partir duquel toutes les propriétés doivent
        ''' être lues pour construire l'instance.</param>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Surcharges de la désérialisation"

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.GetObjectData(info, context)

        End Sub

        ''' <summary>
        ''' Writes base data first, then the five fields in a fixed order.
        ''' InternalDeserializeOwnedData must read them back in exactly the same order and with
        ''' matching types. Adding a field means inserting it at the same position in both methods.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)

            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)

            writer.WriteOptimized(_CdComptabilite)
            writer.WriteOptimized(_NumCompte)
            writer.WriteOptimized(_Libelle)
            writer.WriteOptimized(_DtDebValidite)
            writer.WriteOptimized(_DtFinValidite)

        End Sub

        ''' <summary>
        ''' Mirrors InternalSerializeOwnedData step for step: base data first, then three strings
        ''' and two DateOnly values. Any change in order or type would shift every later value in
        ''' the stream.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)

            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader

                _CdComptabilite = .ReadOptimizedString()
                _NumCompte = .ReadOptimizedString()
                _Libelle = .ReadOptimizedString()
                _DtDebValidite = .ReadOptimizedDateOnly()
                _DtFinValidite = .ReadOptimizedDateOnly()

            End With

        End Sub

#End Region

#Region "Implémentation ICopyable(Of CompteAnalytique)"

        ''' <summary>
        ''' Retourne un clone non persistant de l'instance de <see cref="CompteAnalytique" />
        ''' sans clé et où toutes les données métiers sont copiées dans la nouvelle instance.
        ''' </summary>
        ''' <returns>Un clone non persistant de l'instance de <see cref="CompteAnalytique" /></returns>
        Public Shadows Function Copy() As CompteAnalytique Implements ICopyable(Of CompteAnalytique).Copy
            Return DirectCast(CopyCore(), CompteAnalytique)
        End Function

#End Region

#Region "Surcharges nécessaires pour la synchronisation et la mise à jour"

        ''' <summary>
        ''' Recharge les données de l'objet depuis la base de données.
        ''' </summary>
        ''' <value>Un <see cref="DataRow"/> contenant les données de l'objet rechargées depuis la base de données.</value>
        ''' <returns>Un <see cref="DataRow"/> contenant les données de l'objet rechargées depuis la base de données.</returns>
        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' Reads through the same stored procedure as the private Load, keyed by the
                ' current primary key.
                Return ReadData(Me.IdCompteAnalytique)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Sets the key first, then the fields. DBNull values become empty strings through
        ''' ToString, and the two dates are converted by DateOnlyHelper.FromDB.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)

            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

            SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdCompteAnalytique")))

            _CdComptabilite = dRow("CdComptabilite").ToString().Trim()
            _NumCompte = dRow("NumCompte").ToString()
            _Libelle = dRow("Libelle").ToString()
            _DtDebValidite = DateOnlyHelper.FromDB(dRow, "DtDebValidite")
            _DtFinValidite = DateOnlyHelper.FromDB(dRow, "DtFinValidite")

        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_COMPTE_ANALYTIQUE",
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdCompteAnalytique", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New SqlParameter("@CdComptabilite", SqlDbType.VarChar) With {.Value = FillParameter(_CdComptabilite)},
                New SqlParameter("@NumCompte", SqlDbType.VarChar) With {.Value = FillParameter(_NumCompte)},
                New SqlParameter("@Libelle", SqlDbType.VarChar) With {.Value = FillParameter(_Libelle)},
                New SqlParameter("@DtDebValidite", SqlDbType.Date) With {.Value = FillParameter(_DtDebValidite)},
                New SqlParameter("@DtFinValidite", SqlDbType.Date) With {.Value = FillParameter(_DtFinValidite)})
            ' ProcessEntityWithUpdateResults decides from the procedure's result whether the save
            ' counts as done. Only then is the cache touched.
            Dim saved As Boolean = ProcessEntityWithUpdateResults(queryResult)
            ' Once saved, the shared cache drops this entry: the next lookup reads the row again.
            If saved Then
                ' Only this id's entry is removed. Other cached accounts stay, and this one is
                ' reloaded from the database on the next GetCompteAnalytique or
                ' CompteAnalytiqueExists call.
                ResetDictionary(IdCompteAnalytique)
            End If
            Return saved
        End Function

#End Region

#Region "Surcharges nécessaire pour la validation"

        ''' <summary>
        ''' The checks form one ElseIf chain. Only the first failing rule shows a warning and sets
        ''' Validated to False, so the user sees one message at a time. The overlap and incoherence
        ''' queries are reached only when code, number, label and start date are present and the
        ''' dates are in order.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnValidating(e)

            ' Reads the same field as _CdComptabilite, so an accounting cleared through the
            ' Comptabilite setter, which stores an empty string, is caught here.
            If String.IsNullOrEmpty(Me.CodeComptabilite) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code comptabilite de ce compte est obligatoire !")
                e.Validated = False
            ElseIf String.IsNullOrEmpty(_NumCompte) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le numéro de ce compte est obligatoire !")
                e.Validated = False

            ElseIf String.IsNullOrEmpty(_Libelle) Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de ce compte est obligatoire !")
                e.Validated = False

            ElseIf _DtDebValidite = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début de validité de ce compte est obligatoire !")
                e.Validated = False

            ElseIf _DtFinValidite <> Nothing AndAlso
                   _DtFinValidite <= _DtDebValidite Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin de validité de ce compte ne peut être inférieure ou égale à la date de début de validité !")
                e.Validated = False

            ElseIf EstChevauchement(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de ce compte est incompatible avec les autres périodes de ce type de compte !")
                e.Validated = False

            ElseIf EstIncoherent(Me) Then
                UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de ce compte est incompatible avec d'autres éléments utilisants ce compte !")
                e.Validated = False

            End If

        End Sub

        ''' <summary>
        ''' Détermine si le <see cref="CompteAnalytique" /> peut être supprimé. La surcharge vérifie si le <see cref="CompteAnalytique" />
        ''' est utilisé (tarifé)
        ''' avant d'accepter la suppression.
        ''' </summary>
        ''' <returns>True si l'objet a été supprimé avec succès, false sinon.</returns>
        Public Overrides Function Delete() As Boolean

            ' EstUtilise queries the database each time. When the count is positive, the critical
            ' message is shown and the base Delete is never called.
            If EstUtilise Then
                UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le compte Analytique '{0} ({1})' ne peut être supprimé car il est utilisé dans des tarifications !", LibelleComplet, IdCompteAnalytique)
                Return False
            End If

            Return MyBase.Delete()

        End Function

#End Region

#Region "Propriétés de l'interface IDataEntity"

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' Formats the primary key as an invariant number string, so the identity does not
                ' depend on the current culture.
                Return Me.IdCompteAnalytique.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Compte Analytique"
            End Get
        End Property

#End Region

#Region "Propriétés publiques"

        Public ReadOnly Property IdCompteAnalytique As Integer
            Get
                ' Converts the base key to Integer; every lookup, cache key and procedure
                ' parameter in this class uses this value.
                Return CInt(DatabasePrimaryKeyValue)
            End Get
        End Property

        Public ReadOnly Property CodeComptabilite As String
            Get
                Return _CdComptabilite
            End Get
        End Property

        Public Property Comptabilite As Comptabilite
            Get
                ' Resolved on each read through Comptabilite.GetComptabilite; this class keeps
                ' only the code.
                Return Comptabilite.GetComptabilite(_CdComptabilite)
            End Get
            Set(ByVal value As Comptabilite)

                ' Clearing the accounting stores an empty string rather than Nothing, which the
                ' first validation check then rejects.
                Dim idCompta As String = If(value Is Nothing, String.Empty, value.IdComptabilite)

                If Not Object.Equals(_CdComptabilite, idCompta) Then

                    ' Both names are raised because CodeComptabilite and Comptabilite read the
                    ' same field.
                    Me.OnPropertyChanging("CodeComptabilite", "Comptabilite")
                    _CdComptabilite = idCompta
                    Me.OnPropertyChanged("CodeComptabilite", "Comptabilite")

                End If

            End Set
        End Property

        Public Property NumeroCompte As String
            Get
                ' The getter turns a null number into an empty string. The setter stores the value
                ' as given, and the field itself is what validation and LibelleComplet use.
                If Not String.IsNullOrEmpty(_NumCompte) Then
                    Return _NumCompte
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)

                If Not Object.Equals(_NumCompte, value) Then

                    ' LibelleComplet is announced as well because it is built from the number.
                    Me.OnPropertyChanging("NumeroCompte", "LibelleComplet")
                    _NumCompte = value
                    Me.OnPropertyChanged("NumeroCompte", "LibelleComplet")

                End If

            End Set
        End Property

        Public Property Libelle As String
            Get
                Return _Libelle
            End Get
            Set(ByVal value As String)

                If Not Object.Equals(_Libelle, value) Then

                    Me.OnPropertyChanging("Libelle", "LibelleComplet")
                    _Libelle = value
                    Me.OnPropertyChanged("Libelle", "LibelleComplet")

                End If

            End Set
        End Property

        Public ReadOnly Property LibelleComplet As String
            Get
                ' Uses the raw fields: number "706" with label "Ventes" gives "706 - Ventes".
                Return "{0} - {1}".ToFormatInvariant(New Object() {_NumCompte, _Libelle})
            End Get
        End Property

        Public Property DateDebutValidite As DateOnly
            Get
                Return _DtDebValidite
            End Get
            Set(ByVal value As DateOnly)

                ' Object.Equals compares the boxed DateOnly values, so the change events fire only
                ' when the date actually changes.
                If Not Object.Equals(_DtDebValidite, value) Then

                    Me.OnPropertyChanging("DateDebutValidite")
                    _DtDebValidite = value
                    Me.OnPropertyChanged("DateDebutValidite")

                End If

            End Set
        End Property

        Public Property DateFinValidite As DateOnly
            Get
                Return _DtFinValidite
            End Get
            Set(ByVal value As DateOnly)

                If Not Object.Equals(_DtFinValidite, value) Then

                    Me.OnPropertyChanging("DateFinValidite")
                    _DtFinValidite = value
                    Me.OnPropertyChanged("DateFinValidite")

                End If

            End Set
        End Property

        Public ReadOnly Property EstActif As Boolean
            Get
                ' Active means only "no end date". An account whose end date has not yet been
                ' reached still counts as inactive here.
                Return _DtFinValidite = Nothing
            End Get
        End Property

        Public ReadOnly Property EstUtilise As Boolean
            Get
                ' Calls IsUsed, so each read runs a stored procedure.
                Return CompteAnalytique.IsUsed(Me)
            End Get
        End Property

        ''' <summary>
        ''' Both bounds are inclusive. With a start of day 10 and an end of day 20, days 10 and 20
        ''' return True and day 21 returns False. With no end date, any day from the start onward
        ''' returns True.
        ''' </summary>
        Public Function IsValidForDate(ByVal dt As DateOnly) As Boolean

            If dt < Me.DateDebutValidite Then
                Return False
            End If

            If Me.DateFinValidite <> Nothing AndAlso dt > Me.DateFinValidite Then
                Return False
            End If

            Return True

        End Function

#End Region

#Region "Méthodes d'accès aux données"

        ''' <summary>
        ''' Returns the single row for the id, or Nothing when the procedure finds none, which Load
        ''' checks.
        ''' </summary>
        Private Shared Overloads Function ReadData(idCompteAnalytique As Integer) As DataRow

            Dim db As SqlServerWorker = NewInterServicesDataWorker.NewInstance()

            Return db.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPTE_ANALYTIQUE_id",
                                 New SqlParameter("@IdCompteAnalytique", idCompteAnalytique))

        End Function

        ''' <summary>
        ''' Bypasses the cache; only UpdateDictionary calls it, and Nothing means no such account.
        ''' </summary>
        Private Shared Overloads Function Load(ByVal idCompteAnalytique As Integer) As CompteAnalytique

            Dim dRow As DataRow = ReadData(idCompteAnalytique)
            If dRow IsNot Nothing Then
                Return New CompteAnalytique(dRow, 1)
            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Finds the account that is valid at the given date for a code and number pair. The result
        ''' is not placed in the shared cache. Returns Nothing when no row matches.
        ''' </summary>
        Public Shared Overloads Function Load(dtActif As Date, cdComptabilite As String, numCompte As String) As CompteAnalytique

            Dim db As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Dim dRow As DataRow = db.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPTE_ANALYTIQUE_ActifNumComptabilite",
                                                New SqlParameter("@Dt", dtActif),
                                                New SqlParameter("@NumCompte", numCompte),
                                                New SqlParameter("@CdComptabilite", cdComptabilite))

            If dRow IsNot Nothing Then
                Return New CompteAnalytique(dRow, 1)
            End If

            Return Nothing

        End Function

        Public Shared Function IsUsed(compt As CompteAnalytique) As Boolean

            ArgumentNullException.ThrowIfNull(compt, NameOf(compt))

            Dim db As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
            Return CInt(db.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getUsed_FAC_COMPTE_ANALYTIQUE",
                                         New SqlParameter("@CdCompteAnalytique", compt.IdCompteAnalytique))) > 0

        End Function

        ''' <summary>
        ''' Builds typed parameters from the entity's current, possibly unsaved, values. A count
        ''' above zero means another period of the same code and number overlaps this one.
        ''' </summary>
        Public Shared Function EstChevauchement(compt As CompteAnalytique) As Boolean

            ArgumentNullException.ThrowIfNull(compt, NameOf(compt))

            Dim paramIdCa As New SqlParameter("@IdCompteAnalytique", SqlDbType.Int)
            Dim paramDtDebVal As New SqlParameter("@DtDebValidite", SqlDbType.DateTime)
            Dim paramDtFinVal As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)
            Dim paramCdCompta As New SqlParameter("@CdComptabilite", SqlDbType.VarChar, 3)
            Dim paramNumCompte As New SqlParameter("@NumCompte", SqlDbType.VarChar, 10)

            Dim db As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            paramIdCa.Value = SqlServerWorker.FillParameter(compt.IdCompteAnalytique)
            paramDtDebVal.Value = SqlServerWorker.FillParameter(compt.DateDebutValidite)
            paramDtFinVal.Value = SqlServerWorker.FillParameter(compt.DateFinValidite)
            paramCdCompta.Value = SqlServerWorker.FillParameter(compt.CodeComptabilite)
            paramNumCompte.Value = SqlServerWorker.FillParameter(compt.NumeroCompte)

            Return CInt(db.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_FAC_COMPTE_ANALYTIQUE",
                                         paramIdCa,
                                         paramDtDebVal,
                                         paramDtFinVal,
                                         paramCdCompta,
                                         paramNumCompte)) > 0

        End Function

        ''' <summary>
        ''' Unlike EstChevauchement, sends no code or number, only the id and the proposed period.
        ''' </summary>
        Public Shared Function EstIncoherent(compt As CompteAnalytique) As Boolean

            ArgumentNullException.ThrowIfNull(compt, NameOf(compt))

            Dim paramIdCa As New SqlParameter("@CdCompteAnalytique", SqlDbType.Int)
            Dim paramDtDebVal As New SqlParameter("@DtDebValidite", SqlDbType.DateTime)
            Dim paramDtFinVal As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)

            Dim db As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

            paramIdCa.Value = SqlServerWorker.FillParameter(compt.IdCompteAnalytique)
            paramDtDebVal.Value = SqlServerWorker.FillParameter(compt.DateDebutValidite)
            paramDtFinVal.Value = SqlServerWorker.FillParameter(compt.DateFinValidite)

            Return CInt(db.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherent_FAC_COMPTE_ANALYTIQUE",
                                         paramIdCa,
                                         paramDtDebVal,
                                         paramDtFinVal)) > 0

        End Function

#End Region

#Region "Gestion du Dictionary"

        ''' <summary>
        ''' Maps an account id to its loaded instance; used only as the type of the shared cache.
        ''' </summary>
        <Serializable()>
        Private NotInheritable Class CompteAnalytiqueDictionary
            Inherits Dictionary(Of Integer, CompteAnalytique)
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Dictionary.Add throws on a second account with the same id, so the sequence must not
            ''' repeat ids.
            ''' </summary>
            Public Sub New(queryResult As IEnumerable(Of CompteAnalytique))
                MyBase.New()
                For Each compt As CompteAnalytique In queryResult
                    Me.Add(compt.IdCompteAnalytique, compt)
                Next
            End Sub

            Private Sub New(info As SerializationInfo, context As StreamingContext)
                MyBase.New(info, context)
            End Sub

            <SecurityCritical()>
            Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
                MyBase.GetObjectData(info, context)
            End Sub
        End Class

        ''' <summary>
        ''' Creates the cache on first access. After a full reset, it starts again empty rather than
        ''' reloading everything.
        ''' </summary>
        Private Shared ReadOnly Property Dictionary As CompteAnalytiqueDictionary
            Get
                If (_DicCompte Is Nothing) Then
                    _DicCompte = New CompteAnalytiqueDictionary()
                End If

                Return _DicCompte
            End Get
        End Property

        ''' <summary>
        ''' A miss triggers one database load. An id with no row is not cached, so each lookup for
        ''' it queries the database again and returns Nothing.
        ''' </summary>
        Public Shared Function GetCompteAnalytique(ByVal idCompteAnalytique As Integer) As CompteAnalytique

            If Not Dictionary.ContainsKey(idCompteAnalytique) Then
                UpdateDictionary(idCompteAnalytique)
            End If

            Return If(Dictionary.ContainsKey(idCompteAnalytique), Dictionary(idCompteAnalytique), Nothing)

        End Function

        ''' <summary>
        ''' Follows the same path as GetCompteAnalytique, so a True result also leaves the account
        ''' cached.
        ''' </summary>
        Public Shared Function CompteAnalytiqueExists(ByVal idCompteAnalytique As Integer) As Boolean

            If Not Dictionary.ContainsKey(idCompteAnalytique) Then
                UpdateDictionary(idCompteAnalytique)
            End If

            Return Dictionary.ContainsKey(idCompteAnalytique)

        End Function

        ''' <summary>
        ''' Dictionary.Add would throw if the id were already present; both callers reach here only
        ''' after ContainsKey returned False.
        ''' </summary>
        Private Shared Sub UpdateDictionary(ByVal idCompteAnalytique As Integer)

            Dim compt As CompteAnalytique = Load(idCompteAnalytique)

            If compt IsNot Nothing Then
                Dictionary.Add(idCompteAnalytique, compt)
            End If
        End Sub

        ''' <summary>
        ''' Drops every cached account at once. Instances already handed out are not affected, but
        ''' later lookups reload from the database.
        ''' </summary>
        Public Shared Sub ResetDictionary()
            _DicCompte = Nothing
        End Sub

        ''' <summary>
        ''' Does nothing if the cache has never been built or does not hold this id.
        ''' </summary>
        Private Shared Sub ResetDictionary(ByVal idCompteAnalytique As Integer)
            If _DicCompte IsNot Nothing Then
                If _DicCompte.ContainsKey(idCompteAnalytique) Then
                    _DicCompte.Remove(idCompteAnalytique)
                End If
            End If
        End Sub

#End Region

    End Class

End Namespace
