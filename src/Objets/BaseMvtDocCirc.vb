Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

    '''<remarks>
    '''
    '''Colonnes communes à MVT_DOC_CIRC et à la vue V_INVENTAIRE_DOC_CIRC : NbDocuments (dec, nombre
    '''positif), Sens (int, SensMvtDocCirc), TypeOperation (valeur REF_DIVERS 'TYPE_OPE_DOC_CIRC' :
    '''A, D, E, L ou R), DtOperation (datetime), TypeTiers (int)?, NumeroTiers (str)?,
    '''Commentaire (str)?.
    '''
    '''</remarks>
    '''<summary>
    ''' Base d'un mouvement de stock de documents de circulation : un nombre de documents ajoutés
    ''' au stock ou retirés, une opération datée et, selon l'opération, un tiers.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseMvtDocCirc
        Inherits BaseLordarenUpdatableDataEntity

        ''' <summary>Code REF_DIVERS des types d'opération de mouvement.</summary>
        Public Const CODE_REF_TYPE_OPERATION As String = "TYPE_OPE_DOC_CIRC"

#Region "Attributs"

        ''' <summary>
        ''' Always read and written as a positive count; NombreDocumentsStock derives the stock
        ''' effect by negating it when _Sens is Retirer.
        ''' </summary>
        Private _NbDocuments As Decimal
        ''' <summary>
        ''' Starts as Ajouter in a new movement, and also when a row has no Sens column. So a view
        ''' that carries a signed count keeps that count's own sign through NombreDocumentsStock.
        ''' </summary>
        Private _Sens As SensMvtDocCirc
        ''' <summary>
        ''' Trimmed code, or empty when no operation is set. TypeOperation turns it into a
        ''' REF_DIVERS value on each read.
        ''' </summary>
        Private _CdTypeOperation As String
        Private _DtOperation As Date
        ''' <summary>
        ''' Nothing when the movement has no tiers. On save it is sent only when IsValid; otherwise
        ''' both tiers parameters go as NULL.
        ''' </summary>
        Private _NumeroTiers As IdentifiantTiers
        Private _Commentaire As String

        ''' <summary>
        ''' Shared by every instance of every derived class. It is loaded on the first TypeOperation
        ''' read that has a code and then reused, so later changes to the reference table are not
        ''' seen. If Load returns Nothing, the next read tries again.
        ''' </summary>
        <NonSerialized()> Private Shared _TypesOperation As RefFacturationDiversCollection

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Nouveau mouvement : un ajout au stock, daté du jour.
        ''' </summary>
        Protected Sub New()
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor)
            ' Defaults for a movement created in memory. The row constructor leaves these to
            ' FillEntityFromDataRow, which applies its own defaults (Ajouter, Date.MinValue).
            _Sens = SensMvtDocCirc.Ajouter
            _DtOperation = Date.Today
        End Sub

        ''' <summary>
        ''' The base constructor fills the fields from the row through FillEntityFromDataRow.
        ''' </summary>
        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(RegleAutorisationEntite.Grantee, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, RegleAutorisationEntite.NeedEditor, dRow, rowPosition)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Sérialisation"

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' Writes the fields in exactly the order InternalDeserializeOwnedData reads them. Adding,
        ''' removing or reordering a field on only one side shifts every value read after it.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                .WriteOptimized(_NbDocuments)
                ' The enum is written as Int32 and cast back to SensMvtDocCirc on read.
                .WriteOptimized(CInt(_Sens))
                .WriteOptimized(_CdTypeOperation)
                .WriteOptimized(_DtOperation)
                ' WriteObject, unlike the optimized writers, carries an object that may be
                ' Nothing. It is read back with ReadObject and DirectCast.
                .WriteObject(_NumeroTiers)
                .WriteOptimized(_Commentaire)
            End With
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _NbDocuments = .ReadOptimizedDecimal
                _Sens = CType(.ReadOptimizedInt32, SensMvtDocCirc)
                _CdTypeOperation = .ReadOptimizedString
                _DtOperation = .ReadOptimizedDateTime
                _NumeroTiers = DirectCast(.ReadObject(), IdentifiantTiers)
                _Commentaire = .ReadOptimizedString
            End With
        End Sub

#End Region

#Region "Lecture / enregistrement"

        ''' <summary>
        ''' Lit les colonnes du mouvement ; la classe dérivée a déjà fixé la clé.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ' Each column is optional. The has lambda treats a missing column and a DBNull value
            ' the same way, so either one leaves the default shown on that line.
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            ' Les colonnes absentes (par ex. Sens dans une vue qui donne un nombre signé) gardent leur
            ' valeur par défaut.
            Dim has As Func(Of String, Boolean) = Function(col) dRow.Table.Columns.Contains(col) AndAlso Not dRow.IsNull(col)
            _NbDocuments = If(has("NbDocuments"), CDec(dRow("NbDocuments")), 0D)
            ' With no Sens column, a row read from the view with NbDocuments -3 gets Ajouter, so
            ' NombreDocumentsStock returns -3 unchanged.
            _Sens = If(has("Sens"), CType(CInt(dRow("Sens")), SensMvtDocCirc), SensMvtDocCirc.Ajouter)
            _CdTypeOperation = If(has("TypeOperation"), dRow("TypeOperation").ToString.Trim, String.Empty)
            ' Date.MinValue marks "no date". InternalSaveEntityToDatabase sends it back as NULL.
            _DtOperation = If(has("DtOperation"), CDate(dRow("DtOperation")), Date.MinValue)
            ' A tiers is built only from a non-blank number. The type is optional: without
            ' TypeTiers, the one-argument IdentifiantTiers constructor is used.
            If dRow.Table.Columns.Contains("NumeroTiers") AndAlso Not dRow.IsNull("NumeroTiers") AndAlso dRow("NumeroTiers").ToString.Trim.Length > 0 Then
                If dRow.Table.Columns.Contains("TypeTiers") AndAlso Not dRow.IsNull("TypeTiers") Then
                    _NumeroTiers = New IdentifiantTiers(dRow("NumeroTiers").ToString.Trim, CType(CInt(dRow("TypeTiers")), Lordaren.Core.Entities.TypeTiersEnum))
                Else
                    _NumeroTiers = New IdentifiantTiers(dRow("NumeroTiers").ToString.Trim)
                End If
            Else
                _NumeroTiers = Nothing
            End If
            _Commentaire = If(dRow.Table.Columns.Contains("Commentaire") AndAlso Not dRow.IsNull("Commentaire"), dRow("Commentaire").ToString.Trim, String.Empty)
        End Sub

        ''' <summary>
        ''' Ajout, modification ou suppression d'un mouvement par dbo.Action_MVT_DOC_CIRC (@MODE A, U
        ''' ou D). Les sources en lecture seule (InventaireDocCirc) le refusent.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            ' Only a present and valid tiers is saved. Any other value writes NULL for both
            ' @TypeTiers and @NumeroTiers.
            Dim aTiers As Boolean = _NumeroTiers IsNot Nothing AndAlso _NumeroTiers.IsValid
            Dim params As SqlParameter() = {
                New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
                New SqlParameter("@IdMvtDocCirc", SqlDbType.Int) With {.Value = FillParameter(Me.UniqueId)},
                New SqlParameter("@NbDocuments", SqlDbType.Decimal) With {.Value = _NbDocuments},
                New SqlParameter("@Sens", SqlDbType.Int) With {.Value = CInt(_Sens)},
                New SqlParameter("@TypeOperation", SqlDbType.VarChar, 5) With {.Value = FillParameter(_CdTypeOperation)},
                New SqlParameter("@DtOperation", SqlDbType.DateTime) With {.Value = If(_DtOperation = Date.MinValue, DBNull.Value, CObj(_DtOperation))},
                New SqlParameter("@TypeTiers", SqlDbType.Int) With {.Value = If(aTiers, CObj(CInt(_NumeroTiers.TypeTiers)), DBNull.Value)},
                New SqlParameter("@NumeroTiers", SqlDbType.VarChar, 16) With {.Value = If(aTiers, CObj(_NumeroTiers.Numero), DBNull.Value)},
                New SqlParameter("@Commentaire", SqlDbType.VarChar, 255) With {.Value = FillParameter(_Commentaire)}
            }
            ' The procedure outcome goes through ProcessEntityWithUpdateResults, and its Boolean
            ' becomes the save result.
            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_MVT_DOC_CIRC", params)
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

#End Region

#Region "Propriétés"

        ''' <summary>Identifiant du mouvement (clé de la ligne).</summary>
        Public ReadOnly Property UniqueId As Integer
            Get
                ' 0 while the entity has no primary key value yet, for example before its first
                ' save.
                If MyBase.DatabasePrimaryKeyValue Is Nothing Then Return 0
                Return CInt(MyBase.DatabasePrimaryKeyValue)
            End Get
        End Property

        ''' <summary>Nombre de documents du mouvement (toujours compté positivement).</summary>
        Public Property NombreDocuments As Decimal
            Get
                Return _NbDocuments
            End Get
            Set(value As Decimal)
                ' Also announces NombreDocumentsStock, because that value is computed from this
                ' field.
                If Not Equals(_NbDocuments, value) Then
                    OnPropertyChanging(NameOf(NombreDocuments), NameOf(NombreDocumentsStock))
                    _NbDocuments = value
                    OnPropertyChanged(NameOf(NombreDocuments), NameOf(NombreDocumentsStock))
                End If
            End Set
        End Property

        ''' <summary>Effet du mouvement sur le stock : positif pour un ajout, négatif pour un retrait.</summary>
        Public ReadOnly Property NombreDocumentsStock As Decimal
            Get
                ' For example, 5 documents with Retirer gives -5, and with Ajouter gives 5.
                Return If(_Sens = SensMvtDocCirc.Retirer, -_NbDocuments, _NbDocuments)
            End Get
        End Property

        Public Property Sens As SensMvtDocCirc
            Get
                Return _Sens
            End Get
            Set(value As SensMvtDocCirc)
                If Not Equals(_Sens, value) Then
                    ' ModeAjout, ModeRetrait and NombreDocumentsStock are all computed from _Sens,
                    ' so they are announced together with it.
                    OnPropertyChanging(NameOf(Sens), NameOf(ModeAjout), NameOf(ModeRetrait), NameOf(NombreDocumentsStock))
                    _Sens = value
                    OnPropertyChanged(NameOf(Sens), NameOf(ModeAjout), NameOf(ModeRetrait), NameOf(NombreDocumentsStock))
                End If
            End Set
        End Property

        ''' <summary>
        ''' ModeAjout and ModeRetrait are never both true. Both are false only if _Sens holds some
        ''' other value.
        ''' </summary>
        Public ReadOnly Property ModeAjout As Boolean
            Get
                Return _Sens = SensMvtDocCirc.Ajouter
            End Get
        End Property

        Public ReadOnly Property ModeRetrait As Boolean
            Get
                Return _Sens = SensMvtDocCirc.Retirer
            End Get
        End Property

        Public Property CodeTypeOperation As String
            Get
                Return _CdTypeOperation
            End Get
            Set(value As String)
                ' Nothing becomes empty and the text is trimmed before the comparison, so
                ' assigning " A " over "A" raises no notification.
                value = If(value, String.Empty).Trim()
                If Not Equals(_CdTypeOperation, value) Then
                    OnPropertyChanging(NameOf(CodeTypeOperation), NameOf(TypeOperation))
                    _CdTypeOperation = value
                    OnPropertyChanged(NameOf(CodeTypeOperation), NameOf(TypeOperation))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Type d'opération (valeur REF_DIVERS) ; Nothing tant qu'aucun code n'est saisi. Un code
        ''' absent de la table de référence garde son code comme libellé.
        ''' </summary>
        Public Property TypeOperation As RefFacturationDivers
            Get
                ' No lookup happens while there is no code, so an empty code never loads the
                ' reference list.
                If String.IsNullOrEmpty(_CdTypeOperation) Then Return Nothing
                If _TypesOperation Is Nothing Then
                    _TypesOperation = RefFacturationDiversCollection.Load(CODE_REF_TYPE_OPERATION)
                End If
                If _TypesOperation IsNot Nothing Then
                    For Each r As RefFacturationDivers In _TypesOperation
                        ' The match is ordinal, so it is case-sensitive: "a" does not match a
                        ' reference value "A".
                        If String.Equals(r.ValRef, _CdTypeOperation, StringComparison.Ordinal) Then Return r
                    Next
                End If
                ' When the code is not in the list (or the list could not be loaded), a new value
                ' is built on each read, using the code as both value and label.
                Return New RefFacturationDivers(CODE_REF_TYPE_OPERATION, _CdTypeOperation, _CdTypeOperation)
            End Get
            Set(value As RefFacturationDivers)
                ' Only ValRef is kept. The CodeRef of the given value is not checked, and Nothing
                ' clears the code.
                Me.CodeTypeOperation = If(value Is Nothing, String.Empty, value.ValRef)
            End Set
        End Property

        ''' <summary>Date de l'opération (Date.MinValue tant qu'elle n'est pas saisie).</summary>
        Public Property DateOperation As Date
            Get
                Return _DtOperation
            End Get
            Set(value As Date)
                If Not Equals(_DtOperation, value) Then
                    OnPropertyChanging(NameOf(DateOperation))
                    _DtOperation = value
                    OnPropertyChanged(NameOf(DateOperation))
                End If
            End Set
        End Property

        ''' <summary>Tiers concerné (distribution ou reprise éleveur) ; Nothing sinon.</summary>
        Public Property NumeroTiers As IdentifiantTiers
            Get
                Return _NumeroTiers
            End Get
            Set(value As IdentifiantTiers)
                If Not Equals(_NumeroTiers, value) Then
                    OnPropertyChanging(NameOf(NumeroTiers))
                    _NumeroTiers = value
                    OnPropertyChanged(NameOf(NumeroTiers))
                End If
            End Set
        End Property

        Public Property Commentaire As String
            Get
                Return _Commentaire
            End Get
            Set(value As String)
                ' Stores the value as given, Nothing included. Reading a row, by contrast, trims
                ' the text and turns NULL into an empty string.
                If Not Equals(_Commentaire, value) Then
                    OnPropertyChanging(NameOf(Commentaire))
                    _Commentaire = value
                    OnPropertyChanged(NameOf(Commentaire))
                End If
            End Set
        End Property

#End Region

    End Class

End Namespace
