' Represents one budget account row: its accounting code, number, label and validity period, read
' and written through SQL Server stored procedures. Rows fetched by `ReadData` or the `Load`
' functions go through the DataRow constructor to the base class, and `FillEntityFromDataRow`
' copies the columns into the private fields. Saving sends those fields to one action procedure,
' after `OnValidating` has run its local checks and then two database checks. The same fields
' travel through the fast serializer in a fixed order. A shared dictionary keyed by identifier
' caches loaded accounts; it is filled lazily on lookup, and an entry is dropped after each
' successful save.
Imports System.Runtime.Serialization

Namespace Objets

    ''' <summary>
    ''' Sealed entity whose primary key is the integer identifier exposed by `IdCompteBudgetaire`;
    ''' it supports copying through `ICopyable`.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CompteBudgetaire
        Inherits GallaTor.Objets.Core.SqlServer.SqlServerUpdatableDataEntity
        Implements GallaTor.Objets.Core.ICopyable(Of CompteBudgetaire)

#Region " CONSTRUCTEURS "

        Public Sub New()
            MyBase.New()
        End Sub

#Region " Privés "

        ''' <summary>
        ''' Used only by the `Load` functions in this class, which always pass row position 1 along
        ''' with the fetched row.
        ''' </summary>
        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

#End Region

#End Region

#Region " SERIALISATION "

#Region " constructeur "

        ''' <summary>
        ''' Deserialization constructor needed by the runtime serializer; all field restoring is
        ''' left to the base class.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " GetObjectData "

        ''' <summary>
        ''' Only forwards to the base; this class adds nothing here, because its own fields go
        ''' through `InternalSerializeOwnedData` instead.
        ''' </summary>
        <Security.SecurityCritical> _
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            'traitement de la classe parente
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "   InternalSerializeOwnedData() & InternalDeserializeOwnedData()   "

        ''' <summary>
        ''' Writes the base data first, then the five fields in a fixed order that
        ''' `InternalDeserializeOwnedData` must read back identically; a field added here must be
        ''' added there at the same position.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer, "writer")
            MyBase.InternalSerializeOwnedData(writer, context)

            writer.WriteOptimized(_CdComptabilite)
            writer.WriteOptimized(_NumCompte)
            writer.WriteOptimized(_Libelle)
            writer.WriteOptimized(_DtDebValidite)
            writer.WriteOptimized(_DtFinValidite)
        End Sub

        ''' <summary>
        ''' Reads the base data first and then the five fields in exactly the order the writer
        ''' produced them; any mismatch would shift every later value.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader, "reader")
            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader
                _CdComptabilite = .ReadOptimizedString
                _NumCompte = .ReadOptimizedString
                _Libelle = .ReadOptimizedString
                ' The dates come back as `DateOnly`, which matches the `DateOnly` overloads picked
                ' when writing the two date fields.
                _DtDebValidite = .ReadOptimizedDateOnly
                _DtFinValidite = .ReadOptimizedDateOnly
            End With
        End Sub

#End Region

#End Region

#Region " COPIE "

        ''' <summary>
        ''' Delegates the copying to the base `CopyCore` and casts the result back to this type; the
        ''' cast throws if the base returns another type.
        ''' </summary>
        Public Function Copy() As CompteBudgetaire Implements GallaTor.Objets.Core.ICopyable(Of CompteBudgetaire).Copy
            Return CType(MyBase.CopyCore, CompteBudgetaire)
        End Function

#End Region

#Region " ACCESSEURS "

#Region " PROPRIETES PRIVEES "

        ''' <summary>
        ''' Holds the accounting code; it is trimmed when loaded from a row, and the `Comptabilite`
        ''' setter stores an empty string when given Nothing.
        ''' </summary>
        Private _CdComptabilite As String
        Private _NumCompte As String
        Private _Libelle As String
        ''' <summary>
        ''' A start date left at its default `DateOnly` value counts as unset, and `OnValidating`
        ''' rejects it.
        ''' </summary>
        Private _DtDebValidite As DateOnly
        ''' <summary>
        ''' An end date left at its default value means the period has no end: `EstActif` is then
        ''' True and `IsValidForDate` ignores the upper bound.
        ''' </summary>
        Private _DtFinValidite As DateOnly

#End Region

#Region " PROPRIETES PUBLIQUES "

        ''' <summary>
        ''' Re-reads the row for the current key through `ReadData`; the `Load` functions treat a
        ''' Nothing row as not found.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                Return ReadData(Me.IdCompteBudgetaire)
            End Get
        End Property

        ''' <summary>
        ''' Remplit les champs de l'objet à partir d'un DataRow
        ''' et redéfinit la clé primaire
        ''' </summary>
        ''' <param name="dRow"> Ligne de données à utiliser</param>
        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, "dRow")

            ' The key is taken from the row before the fields; `CInt` throws if the column holds
            ' DBNull.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow.Item("IdCompteBudgetaire")))

            ' Only the code is trimmed, so for example "AB " becomes "AB"; the number and label
            ' are kept exactly as stored. A DBNull value becomes an empty string through
            ' `ToString`.
            _CdComptabilite = dRow.Item("CdComptabilite").ToString.Trim
            _NumCompte = dRow.Item("NumCompte").ToString
            _Libelle = dRow.Item("Libelle").ToString
            ' Both dates are converted by the shared `DateOnlyHelper.FromDB` helper, which reads
            ' the named column from the row.
            _DtDebValidite = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtDebValidite")
            _DtFinValidite = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtFinValidite")
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
            Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_COMPTE_BUDGETAIRE",
                New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New Microsoft.Data.SqlClient.SqlParameter("@IdCompteBudgetaire", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
                New Microsoft.Data.SqlClient.SqlParameter("@CdComptabilite", SqlDbType.VarChar) With {.Value = FillParameter(_CdComptabilite)},
                New Microsoft.Data.SqlClient.SqlParameter("@NumCompte", SqlDbType.VarChar) With {.Value = FillParameter(_NumCompte)},
                New Microsoft.Data.SqlClient.SqlParameter("@Libelle", SqlDbType.VarChar) With {.Value = FillParameter(_Libelle)},
                New Microsoft.Data.SqlClient.SqlParameter("@DtDebValidite", SqlDbType.Date) With {.Value = FillParameter(_DtDebValidite)},
                New Microsoft.Data.SqlClient.SqlParameter("@DtFinValidite", SqlDbType.Date) With {.Value = FillParameter(_DtFinValidite)})
            ' The base class decides from the query result whether the save succeeded; the cache
            ' is touched only on success.
            Dim saved As Boolean = ProcessEntityWithUpdateResults(queryResult)
            ' Once saved, the shared cache drops this entry: the next lookup reads the row again.
            If saved Then
                ResetDictionary(IdCompteBudgetaire)
            End If
            Return saved
        End Function

        ''' <summary>
        ''' Each access creates a new worker instance rather than reusing one.
        ''' </summary>
        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' Runs the base validation first, then checks one rule after another and stops at the
        ''' first failure with a single warning. The cheap local checks come before the two database
        ''' round trips, which run only when every field rule already passes.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, "e")
            MyBase.OnValidating(e)

            ' Reads the code through `CodeComptabilite`, which returns the field, so the empty
            ' string stored by the `Comptabilite` setter for Nothing fails here.
            If String.IsNullOrEmpty(Me.CodeComptabilite) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code comptabilite de ce compte est obligatoire !")
                e.Validated = False
                Exit Sub
            ElseIf String.IsNullOrEmpty(_NumCompte) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le numéro de ce compte est obligatoire !")
                e.Validated = False
                Exit Sub
            ElseIf String.IsNullOrEmpty(_Libelle) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de ce compte est obligatoire !")
                e.Validated = False
                Exit Sub
            ElseIf _DtDebValidite = Nothing Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de début de validité de ce compte est obligatoire !")
                e.Validated = False
                Exit Sub
            ElseIf (_DtFinValidite <> Nothing) AndAlso (_DtFinValidite <= _DtDebValidite) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin de validité de ce compte ne peut être inférieure ou égale à la date de début de validité !")
                e.Validated = False
                Exit Sub
            ElseIf EstChevauchement(Me) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de ce compte est incompatible avec les autres périodes de ce type de compte !")
                e.Validated = False
                Exit Sub
            ElseIf EstIncoherent(Me) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La période de validité de ce compte est incompatible avec d'autres éléments utilisants ce compte !")
                e.Validated = False
                Exit Sub
            End If
        End Sub

        ''' <summary>
        ''' When the account is in use, shows a critical message and returns False without throwing;
        ''' otherwise the base deletion runs. Checking use costs one database call before every
        ''' delete.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            'si le compte est utilise alors on retourne une erreur disant qu'il
            'ne peut etre supprime mais on ne leve pas d'erreur
            If Me.EstUtilise Then
                GallaTor.UI.Core.UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le compte budgetaire '{0} ({1})' ne peut être supprimé car il est utilisé dans des tarifications !", Me.LibelleComplet, Me.IdCompteBudgetaire)
                Return False
            Else
                Return MyBase.Delete
            End If
        End Function

        ''' <summary>
        ''' Builds the identity string from the integer key through `ToNumberInvariantString`.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                Return Me.IdCompteBudgetaire.ToNumberInvariantString
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Compte Budgetaire"
            End Get
        End Property

        ''' <summary>
        ''' Converts the base key to an Integer; it is set from the "IdCompteBudgetaire" column when
        ''' a row is filled.
        ''' </summary>
        Public ReadOnly Property IdCompteBudgetaire() As Integer
            Get
                Return CType(Me.DatabasePrimaryKeyValue, Integer)
            End Get
        End Property

        Public ReadOnly Property CodeComptabilite() As String
            Get
                Return _CdComptabilite
            End Get
        End Property

        ''' <summary>
        ''' The getter looks up the accounting object from the stored code on every call; the setter
        ''' stores only that object's identifier.
        ''' </summary>
        Public Property Comptabilite() As InterServices.Objets.Comptabilite
            Get
                Return InterServices.Objets.Comptabilite.GetComptabilite(_CdComptabilite)
            End Get
            Set(ByVal value As InterServices.Objets.Comptabilite)
                ' Nothing maps to an empty string, which validation later rejects as a missing
                ' code.
                Dim idComptabilite As String = If(value Is Nothing, String.Empty, value.IdComptabilite)
                If Not Object.Equals(_CdComptabilite, idComptabilite) Then
                    ' Both names are raised because `CodeComptabilite` and `Comptabilite` both
                    ' derive from the same field.
                    Me.OnPropertyChanging("CodeComptabilite", "Comptabilite")
                    _CdComptabilite = idComptabilite
                    Me.OnPropertyChanged("CodeComptabilite", "Comptabilite")
                End If
            End Set
        End Property

        Public Property NumeroCompte() As String
            Get
                ' Normalizes a Nothing field to an empty string for callers; the field itself may
                ' still be Nothing.
                If Not String.IsNullOrEmpty(_NumCompte) Then
                    Return _NumCompte
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal value As String)
                ' `Object.Equals` suppresses the events when the value is unchanged; Nothing and
                ' an empty string count as different, so replacing one with the other still raises
                ' them.
                If Not Object.Equals(_NumCompte, value) Then
                    ' `LibelleComplet` is announced too because it is built from this field.
                    Me.OnPropertyChanging("NumeroCompte", "LibelleComplet")
                    _NumCompte = value
                    Me.OnPropertyChanged("NumeroCompte", "LibelleComplet")
                End If
            End Set
        End Property

        Public Property Libelle() As String
            Get
                Return _Libelle
            End Get
            Set(ByVal value As String)
                If Not Object.Equals(_Libelle, value) Then
                    ' `LibelleComplet` is announced too because it is built from the label.
                    Me.OnPropertyChanging("Libelle", "LibelleComplet")
                    _Libelle = value
                    Me.OnPropertyChanged("Libelle", "LibelleComplet")
                End If
            End Set
        End Property

        Public ReadOnly Property LibelleComplet() As String
            Get
                ' Joins the raw number and label, for example number "6011" and label
                ' "Fournitures" give "6011 - Fournitures".
                Return "{0} - {1}".ToFormatInvariant(_NumCompte, _Libelle)
            End Get
        End Property

        Public Property DateDebutValidite() As DateOnly
            Get
                Return _DtDebValidite
            End Get
            Set(ByVal value As DateOnly)
                ' `Object.Equals` compares the boxed `DateOnly` values by value, so setting the
                ' same day raises no events.
                If Not Object.Equals(_DtDebValidite, value) Then
                    Me.OnPropertyChanging("DateDebutValidite")
                    _DtDebValidite = value
                    Me.OnPropertyChanged("DateDebutValidite")
                End If
            End Set
        End Property

        Public Property DateFinValidite() As DateOnly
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

        Public ReadOnly Property EstActif() As Boolean
            Get
                ' True only while no end date is set; an account that has any end date, even one
                ' after today, reports False.
                Return _DtFinValidite = Nothing
            End Get
        End Property

        ''' <summary>
        ''' Retourne True si le compte est utilisé dans la base de données,
        ''' sinon retourne False.
        ''' </summary>
        Public ReadOnly Property EstUtilise() As Boolean
            Get
                ' Each read queries the database through `IsUsed`; nothing is cached.
                Return IsUsed(Me)
            End Get
        End Property

        ''' <summary>
        ''' Indique si un compte budgetaire est valide à une date donnée
        ''' </summary>
        ''' <param name="dt">Date a tester</param>
        ''' <returns>True si la période est valide, false sinon</returns>
        Public Function IsValidForDate(dt As DateOnly) As Boolean
            ' Both bounds are inclusive: with a start on day 1 and an end on day 31, day 31 is
            ' valid and day 32 is not; with no end set, every day from the start onward is valid.
            If dt < Me.DateDebutValidite Then
                Return False
            ElseIf Me.DateFinValidite <> Nothing AndAlso dt > Me.DateFinValidite Then
                Return False
            Else
                Return True
            End If
        End Function


#End Region

#End Region

#Region " METHODES FRIEND, PRIVATE ou PUBLIC ASSOCIATEES "

        ''' <summary>
        ''' Fetches the single row for the given identifier with a new worker instance on each call.
        ''' </summary>
        Private Shared Function ReadData(idCompteBudgetaire As Integer) As DataRow

            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance.
                GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPTE_BUDGETAIRE_id",
                           New Microsoft.Data.SqlClient.SqlParameter("@IdCompteBudgetaire", idCompteBudgetaire))

        End Function

        ''' <summary>
        ''' Returns Nothing when no row comes back, so callers must handle a missing account.
        ''' </summary>
        Private Shared Function Load(idCompteBudgetaire As Integer) As CompteBudgetaire
            Dim dRow As DataRow = ReadData(idCompteBudgetaire)
            If dRow IsNot Nothing Then
                Return New CompteBudgetaire(dRow, 1)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Finds the account active on the given date for a code and number pair; this overload
        ''' takes a `Date`, not a `DateOnly`, and returns Nothing when no row is found.
        ''' </summary>
        Public Shared Function Load(dtActif As Date, cdComptabilite As String, numCompte As String) As CompteBudgetaire
            Dim dRow As DataRow = Lordaren.Data.NewInterServicesDataWorker.NewInstance.
                GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_COMPTE_BUDGETAIRE_ActifNumComptabilite",
                           New Microsoft.Data.SqlClient.SqlParameter("@Dt", dtActif),
                           New Microsoft.Data.SqlClient.SqlParameter("@NumCompte", numCompte),
                           New Microsoft.Data.SqlClient.SqlParameter("@CdComptabilite", cdComptabilite))
            If dRow IsNot Nothing Then
                Return New CompteBudgetaire(dRow, 1)
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function IsUsed(compt As CompteBudgetaire) As Boolean
            ArgumentNullException.ThrowIfNull(compt, "compt")

            ' The procedure's count is cast to Integer; any value above zero means the account is
            ' used. The identifier is passed under the parameter name `@CdCompteBudgetaire`.
            Return CInt(Lordaren.Data.NewInterServicesDataWorker.NewInstance.
                ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getUsed_FAC_COMPTE_BUDGETAIRE",
                              New Microsoft.Data.SqlClient.SqlParameter("@CdCompteBudgetaire", compt.IdCompteBudgetaire))) > 0
        End Function

        ''' <summary>
        ''' Sends the account's identifier, period, code and number with explicit types and sizes:
        ''' code 3 and number 10 characters. The dates are typed `DateTime` here, not `Date`.
        ''' </summary>
        Public Shared Function EstChevauchement(compt As CompteBudgetaire) As Boolean
            ArgumentNullException.ThrowIfNull(compt, "compt")

            Dim param1 As New Microsoft.Data.SqlClient.SqlParameter("@IdCompteBudgetaire", SqlDbType.Int)
            Dim param2 As New Microsoft.Data.SqlClient.SqlParameter("@DtDebValidite", SqlDbType.DateTime)
            Dim param3 As New Microsoft.Data.SqlClient.SqlParameter("@DtFinValidite", SqlDbType.DateTime)
            Dim param4 As New Microsoft.Data.SqlClient.SqlParameter("@CdComptabilite", SqlDbType.VarChar, 3)
            Dim param5 As New Microsoft.Data.SqlClient.SqlParameter("@NumCompte", SqlDbType.VarChar, 10)

            With Lordaren.Data.NewInterServicesDataWorker.NewInstance()
                param1.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.IdCompteBudgetaire)
                param2.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.DateDebutValidite)
                param3.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.DateFinValidite)
                param4.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.CodeComptabilite)
                param5.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.NumeroCompte)

                ' A positive count from the procedure means at least one conflicting period
                ' exists.
                Return CInt(.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_FAC_COMPTE_BUDGETAIRE", param1, param2, param3, param4, param5)) > 0
            End With
        End Function

        ''' <summary>
        ''' Sends only the identifier and the period; a positive count means the period conflicts
        ''' with data that uses this account.
        ''' </summary>
        Public Shared Function EstIncoherent(compt As CompteBudgetaire) As Boolean
            ArgumentNullException.ThrowIfNull(compt, "compt")

            Dim param1 As New Microsoft.Data.SqlClient.SqlParameter("@CdCompteBudgetaire", SqlDbType.Int)
            Dim param2 As New Microsoft.Data.SqlClient.SqlParameter("@DtDebValidite", SqlDbType.DateTime)
            Dim param3 As New Microsoft.Data.SqlClient.SqlParameter("@DtFinValidite", SqlDbType.DateTime)

            With Lordaren.Data.NewInterServicesDataWorker.NewInstance
                param1.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.IdCompteBudgetaire)
                param2.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.DateDebutValidite)
                param3.Value = GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(compt.DateFinValidite)

                Return CInt(.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherent_FAC_COMPTE_BUDGETAIRE", param1, param2, param3)) > 0
            End With
        End Function

#End Region

#Region " DICTIONNARY "

        ''' <summary>
        ''' Shared by every instance in the process; it stays Nothing until first accessed through
        ''' `Dictionary`.
        ''' </summary>
        Private Shared _DicCompte As CompteBudgetaireDictionary

        ''' <summary>
        ''' Dictionary keyed by account identifier, made serializable with its own serialization
        ''' constructor.
        ''' </summary>
        <Serializable()> _
        Private NotInheritable Class CompteBudgetaireDictionary
            Inherits Dictionary(Of Integer, CompteBudgetaire)

            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Adds each account under its identifier; `Dictionary.Add` throws if two accounts
            ''' share an identifier.
            ''' </summary>
            Public Sub New(ByVal queryResult As IEnumerable(Of CompteBudgetaire))
                MyBase.New()
                'initialisation des données du dictionnaire
                For Each oCompte As CompteBudgetaire In queryResult
                    Me.Add(oCompte.IdCompteBudgetaire, oCompte)
                Next
            End Sub

#Region " constructeur "

            ''' <summary>
            ''' Deserialization constructor required by the dictionary's serialization support.
            ''' </summary>
            Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                MyBase.New(info, context)
            End Sub

#End Region

#Region " GetObjectData "

            <Security.SecurityCritical> _
            Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
                'traitement de la classe parente
                MyBase.GetObjectData(info, context)
            End Sub

#End Region

        End Class

        ''' <summary>
        ''' Creates the empty cache lazily, so it is rebuilt on demand after `ResetDictionary`
        ''' clears it.
        ''' </summary>
        Private Shared ReadOnly Property Dictionary() As CompteBudgetaireDictionary
            Get
                If _DicCompte Is Nothing Then
                    _DicCompte = New CompteBudgetaireDictionary
                End If
                Return _DicCompte
            End Get
        End Property

        ''' <summary>
        ''' A hit returns the cached instance, which every caller then shares. A miss loads from the
        ''' database and caches the result; an unknown identifier returns Nothing and is not cached,
        ''' so each later lookup queries the database again.
        ''' </summary>
        Public Shared Function GetCompteBudgetaire(ByVal idCompteBudgetaire As Integer) As CompteBudgetaire
            If Dictionary.ContainsKey(idCompteBudgetaire) Then
                Return Dictionary(idCompteBudgetaire)
            Else
                UpdateDictionary(idCompteBudgetaire)
                Dim oCompte As CompteBudgetaire = Nothing
                If Dictionary.ContainsKey(idCompteBudgetaire) Then oCompte = Dictionary(idCompteBudgetaire)
                Return oCompte
            End If
        End Function

        ''' <summary>
        ''' Same lookup path as `GetCompteBudgetaire`, so checking existence also fills the cache
        ''' when the account is found.
        ''' </summary>
        Public Shared Function CompteBudgetaireExists(ByVal idCompteBudgetaire As Integer) As Boolean
            If Dictionary.ContainsKey(idCompteBudgetaire) Then
                Return True
            Else
                UpdateDictionary(idCompteBudgetaire)
                Return Dictionary.ContainsKey(idCompteBudgetaire)
            End If
        End Function

        ''' <summary>
        ''' Adds an entry only when the load finds a row; callers reach this only after a failed
        ''' `ContainsKey`, so `Add` does not hit a duplicate key here.
        ''' </summary>
        Private Shared Sub UpdateDictionary(ByVal idCompteBudgetaire As Integer)
            Dim oCompte As CompteBudgetaire = Load(idCompteBudgetaire)
            If oCompte IsNot Nothing Then
                Dictionary.Add(idCompteBudgetaire, oCompte)
            End If
        End Sub

        ''' <summary>
        ''' Drops the whole cache; the next access starts from an empty dictionary and reloads
        ''' entries one by one.
        ''' </summary>
        Public Shared Sub ResetDictionary()
            _DicCompte = Nothing
        End Sub

        ''' <summary>
        ''' Removes one entry; it does nothing when the cache was never created or the identifier is
        ''' not cached.
        ''' </summary>
        Private Shared Sub ResetDictionary(ByVal idCompteBudgetaire As Integer)
            If (_DicCompte IsNot Nothing) AndAlso _DicCompte.ContainsKey(idCompteBudgetaire) Then
                _DicCompte.Remove(idCompteBudgetaire)
            End If
        End Sub

#End Region

    End Class

End Namespace
