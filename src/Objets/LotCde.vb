Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Table/Vue : FAC_LOTC_LOT_COMMANDES
    '''CLE : IdLotCommandes INT
    '''Colonnes : IdLotCommandes, CdOrganisme, CdAnnee ('YY'), NumLot, DtCreation, ReferenceExterne, Libelle
    '''
    '''</remarks>
    '''<summary>
    ''' Lot de commandes : regroupe des commandes d'une année (Commande.CodeLotCommandes), par
    ''' exemple pour une transmission au fournisseur, sous une référence externe.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class LotCde
        Inherits BaseLordarenUpdatableDataEntity
        Implements ICopyable(Of LotCde)

#Region "Constructeurs"

        ''' <summary>
        ''' Constructeur pour nouveau lot, créé à la date du jour.
        ''' </summary>
        Public Sub New()
            ' The four authorisation rules are the same as in the row-loading constructor, so new
            ' and loaded lots follow the same rules.
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor)
            ' Defaulting the date to today lets a new lot pass the DateOnly.MinValue check in
            ' OnValidating. The strings start empty to match the loading path, which turns NULL
            ' into an empty string. _NumLot stays 0 until the database assigns a number on insert,
            ' and _Annee stays Nothing, so validation fails until Annee is set.
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.Now
            _ReferenceExterne = String.Empty
            _Libelle = String.Empty
        End Sub

        ''' <summary>
        ''' Load uses this constructor with row position 1, the InitizationMode.GlobalFields value
        ''' for a record loaded on its own.
        ''' </summary>
        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, dRow, rowPosition)
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>
        ''' This only delegates to the base class; the lot's own fields are written by
        ''' InternalSerializeOwnedData.
        ''' </summary>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' The write order here must match the read order in InternalDeserializeOwnedData exactly
        ''' (year, number, date, reference, label). Changing one side alone misaligns every later
        ''' field.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                ' The year is a reference object, so it is written with WriteObject and read back
                ' with ReadObject plus a cast.
                .WriteObject(_Annee)
                ' _NumLot is a Short, so this writes the Int16 form that ReadOptimizedInt16
                ' expects. Changing the field's type means changing both calls.
                .WriteOptimized(_NumLot)
                .WriteOptimized(_DtCreation)
                .WriteOptimized(_ReferenceExterne)
                .WriteOptimized(_Libelle)
            End With
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _Annee = DirectCast(.ReadObject(), GallaTor.Objets.References.Annee)
                _NumLot = .ReadOptimizedInt16
                _DtCreation = .ReadOptimizedDateOnly
                _ReferenceExterne = .ReadOptimizedString
                _Libelle = .ReadOptimizedString
            End With
        End Sub

#End Region

#Region "Copie"

        ''' <summary>
        ''' The copy comes from the base CopyCore and is cast back to LotCde.
        ''' </summary>
        Public Function Copy() As LotCde Implements ICopyable(Of LotCde).Copy
            Return DirectCast(MyBase.CopyCore(), LotCde)
        End Function

#End Region

#Region "Champs privés"

        Private _Annee As GallaTor.Objets.References.Annee
        ''' <summary>
        ''' A value of 0 means the database has not yet assigned a number; LibelleNumeroLotComplet
        ''' then returns "N/A".
        ''' </summary>
        Private _NumLot As Short
        Private _DtCreation As DateOnly
        Private _ReferenceExterne As String
        Private _Libelle As String

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                ' The reload reads the row again by the current primary key through the same
                ' stored procedure that Load uses.
                Return ReadData(Me.IdLotCommande)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                ' Each access builds a new data worker instance.
                Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' The primary key comes from IdLotCommandes; IdLotCommande reads it back with CInt.
            MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdLotCommandes")))
            CodeOrganisme = dRow("CdOrganisme").ToString.Trim
            ' The year is rebuilt from the trimmed two-character CdAnnee text, the same form that
            ' is saved through Notation2Chiffres.
            _Annee = New GallaTor.Objets.References.Annee(dRow("CdAnnee").ToString.Trim)
            _NumLot = CShort(dRow("NumLot"))
            _DtCreation = GallaTor.TimeDateHelpers.DateOnlyHelper.FromDB(dRow, "DtCreation")
            ' NULL reference and label columns become empty strings, matching the defaults of a
            ' new lot.
            _ReferenceExterne = If(dRow.IsNull("ReferenceExterne"), String.Empty, dRow("ReferenceExterne").ToString.Trim)
            _Libelle = If(dRow.IsNull("Libelle"), String.Empty, dRow("Libelle").ToString.Trim)
        End Sub

        ''' <summary>
        ''' Ajout, modification ou suppression par dbo.Action_FAC_LOTC_LOT_COMMANDES (@MODE A, U ou
        ''' D). Le numéro de lot 0 est attribué par la base à l'ajout.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim parMode As New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)}
            Dim parId As New SqlParameter("@IdLotCommandes", SqlDbType.Int) With {.Value = FillParameter(IdLotCommande)}
            Dim parOrga As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5) With {.Value = FillParameter(CodeOrganisme)}
            ' A missing year is sent as DBNull, although OnValidating normally rejects a lot
            ' without a year.
            Dim parAnnee As New SqlParameter("@CdAnnee", SqlDbType.Char, 2) With {.Value = If(_Annee Is Nothing, DBNull.Value, CObj(_Annee.Notation2Chiffres))}
            ' On an add, the number is sent as 0 and the database assigns the real one.
            Dim parNum As New SqlParameter("@NumLot", SqlDbType.SmallInt) With {.Value = _NumLot}
            Dim parCreation As New SqlParameter("@DtCreation", SqlDbType.DateTime) With {.Value = FillParameter(_DtCreation)}
            Dim parRef As New SqlParameter("@ReferenceExterne", SqlDbType.VarChar, 50) With {.Value = FillParameter(_ReferenceExterne)}
            Dim parLibelle As New SqlParameter("@Libelle", SqlDbType.VarChar, 100) With {.Value = FillParameter(_Libelle)}

            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_LOTC_LOT_COMMANDES",
                                              parMode, parId, parOrga, parAnnee, parNum, parCreation, parRef, parLibelle)

            ' ProcessEntityWithUpdateResults decides the result that the rest of this method
            ' depends on.
            Dim result As Boolean = ProcessEntityWithUpdateResults(queryResult)
            ' Le numéro est attribué par la base à l'ajout : il est relu de la ligne créée.
            If result AndAlso mode = "A" AndAlso _NumLot = 0 Then
                ' The row is read again by IdLotCommande to pick up the number the database
                ' assigned. If the row or its NumLot is missing, the number stays 0.
                Dim dRow As DataRow = ReadData(Me.IdLotCommande)
                If dRow IsNot Nothing AndAlso Not dRow.IsNull("NumLot") Then
                    ' The KeepDatastate variant is used here, unlike the property setters, and
                    ' only NumeroLot is announced.
                    OnPropertyChanging(NameOf(NumeroLot))
                    _NumLot = CShort(dRow("NumLot"))
                    OnPropertyChangedWithKeepDatastate(NameOf(NumeroLot))
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' The base validation runs first. The checks are exclusive (organisme, then year, then
        ''' date), so only the first missing field shows a warning.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnValidating(e)

            If Organisme Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme de ce lot de commandes est obligatoire !")
                e.Validated = False
            ElseIf _Annee Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année de ce lot de commandes est obligatoire !")
                e.Validated = False
            ElseIf _DtCreation = DateOnly.MinValue Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de création de ce lot de commandes est obligatoire !")
                e.Validated = False
            End If
        End Sub

        ''' <summary>
        ''' Refusée tant que des commandes sont rattachées au lot.
        ''' </summary>
        Public Overrides Function Delete() As Boolean
            ' A new lot has no row yet, so the commands are not looked up. For the other states,
            ' they are loaded on every call, and a Nothing or empty result lets the deletion go
            ' ahead.
            If Me.DataState <> DataState.[New] Then
                Dim cdes As CommandeCollection = Me.LoadCommandes(False)
                If cdes IsNot Nothing AndAlso cdes.Count > 0 Then
                    UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le lot de commandes '{0}' ne peut être supprimé car des commandes y sont rattachées !", LibelleNumeroLotComplet)
                    Return False
                End If
            End If
            Return MyBase.Delete
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The business identity is the primary key written as an invariant number string.
                Return Me.IdLotCommande.ToNumberInvariantString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Lot de commandes"
            End Get
        End Property

#End Region

#Region "Propriétés"

        Public ReadOnly Property IdLotCommande As Integer
            Get
                Return CInt(MyBase.DatabasePrimaryKeyValue)
            End Get
        End Property

        Public Property Annee As GallaTor.Objets.References.Annee
            Get
                Return _Annee
            End Get
            Set(value As GallaTor.Objets.References.Annee)
                ' The Equals guard avoids notifying when the value is unchanged.
                ' LibelleNumeroLotComplet is announced too because it is built from the year.
                If Not Equals(_Annee, value) Then
                    OnPropertyChanging(NameOf(Annee), NameOf(LibelleNumeroLotComplet))
                    _Annee = value
                    OnPropertyChanged(NameOf(Annee), NameOf(LibelleNumeroLotComplet))
                End If
            End Set
        End Property

        Public ReadOnly Property NumeroLot As Short
            Get
                Return _NumLot
            End Get
        End Property

        ''' <summary>
        ''' "LC" + numéro de lot sur 3 chiffres + "-" + organisme + année sur 2 chiffres ; "N/A" tant
        ''' que le numéro n'est pas attribué.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroLotComplet As String
            Get
                If _NumLot <> 0 AndAlso _Annee IsNot Nothing Then
                    ' For example, lot 7, organisme code "12345" and year notation "24" give
                    ' "LC007-1234524". A Nothing organisme code formats as an empty segment.
                    Return "LC{0}-{1}{2}".ToFormatInvariant(_NumLot.ToNumberFixedString(3), CodeOrganisme?.Trim, _Annee.Notation2Chiffres)
                End If
                Return "N/A"
            End Get
        End Property

        Public Property DateCreation As DateOnly
            Get
                Return _DtCreation
            End Get
            Set(value As DateOnly)
                ' The same guard pattern as Annee, but only DateCreation is announced.
                If Not Equals(_DtCreation, value) Then
                    OnPropertyChanging(NameOf(DateCreation))
                    _DtCreation = value
                    OnPropertyChanged(NameOf(DateCreation))
                End If
            End Set
        End Property

        ''' <summary>Référence du lot chez le destinataire externe (vide si aucune).</summary>
        Public Property ReferenceExterne As String
            Get
                Return _ReferenceExterne
            End Get
            Set(value As String)
                ' Shared Equals on strings is ordinal and treats Nothing and "" as different, so
                ' setting Nothing over an empty reference counts as a change.
                If Not Equals(_ReferenceExterne, value) Then
                    OnPropertyChanging(NameOf(ReferenceExterne))
                    _ReferenceExterne = value
                    OnPropertyChanged(NameOf(ReferenceExterne))
                End If
            End Set
        End Property

        Public Property Libelle As String
            Get
                Return _Libelle
            End Get
            Set(value As String)
                If Not Equals(_Libelle, value) Then
                    OnPropertyChanging(NameOf(Libelle))
                    _Libelle = value
                    OnPropertyChanged(NameOf(Libelle))
                End If
            End Set
        End Property

        ''' <summary>Les commandes du lot (lues à chaque appel).</summary>
        Public Function LoadCommandes(bForceLoadRelatedElements As Boolean) As CommandeCollection
            ' The commands are queried on each call without caching; Delete relies on this to see
            ' the current attachments.
            Return CommandeCollection.Load(Me, bForceLoadRelatedElements)
        End Function

#End Region

#Region "Connexion à la base de données"

        Private Shared Function ReadData(idLotCommandes As Integer) As DataRow
            ' Each read opens a new data worker and calls the stored procedure with the lot
            ' identifier.
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_LOTC_LOT_COMMANDES",
                                                                                     New SqlParameter("@IdLotCommandes", idLotCommandes))
        End Function

        ''' <summary>
        ''' Un code de 0 ou moins renvoie Nothing sans requête ; une ligne absente aussi.
        ''' </summary>
        Public Shared Function Load(cdLotCommandes As Integer) As LotCde
            ' Codes of 0 or less are rejected before any query is made.
            If cdLotCommandes <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadData(cdLotCommandes)
            If dRow Is Nothing Then Return Nothing
            ' The row position 1 matches InitizationMode.GlobalFields, a single record with all
            ' its fields read.
            Return New LotCde(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
