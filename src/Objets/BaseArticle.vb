Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Base des lignes d'articles (facture, commande, cotisation) : une quantité d'un tarif, un
    ''' taux de remise, des observations, et les montants calculés (brut, remise, net) avec la
    ''' T.V.A du secteur du tarif. Chaque ligne porte aussi sa part de C.V.O, d'après le type
    ''' spécial de la référence de son tarif.
    ''' </summary>
    ''' <remarks>
    ''' Les montants dépendent de la pièce parente (date de création et type) au travers du mode
    ''' d'arrondi : la pièce les transmet par <see cref="SetParentElements"/> avant d'additionner
    ''' ses lignes.
    ''' </remarks>
    <Serializable()>
    Public MustInherit Class BaseArticle
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
        Implements ITotauxCvo

#Region "Constantes"

        ''' <summary>
        ''' Les pièces créées à partir de cette date ont leurs montants de ligne arrondis au centime ;
        ''' les plus anciennes gardent les montants exacts.
        ''' </summary>
        Private Shared ReadOnly DateDebutArrondi As New DateOnly(2015, 1, 1)

        ''' <summary>
        ''' Dernière année dont la C.V.O est reprise sous le code d'espèce "Z" (C.V.O 2013 et antérieure).
        ''' </summary>
        Private Const DerniereAnneeCvoAncienne As Integer = 2013

#End Region

#Region "Champs"

        ' Aucun initialiseur de champ : le constructeur de base remplit l'entité depuis la ligne de
        ' données avant que les initialiseurs ne s'exécutent.
        Private _InternalParentCode As Integer
        Private _CdTarifArticle As Integer
        Private _TarifArticle As TarifArticle
        Private _NbElement As Decimal
        Private _TauxRemise As Decimal
        Private _Observations As String
        Private _ParentDateCreation As DateOnly
        Private _ParentTypePiece As String

        <NonSerialized()>
        Private _Brut As Montant
        <NonSerialized()>
        Private _Remise As Montant
        <NonSerialized()>
        Private _Net As Montant
        <NonSerialized()>
        Private _MontantUnitTotalHT As Decimal

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Nouvelle ligne vide : pas de tarif, quantité et remise à zéro.
        ''' </summary>
        ''' <param name="entityType">Type concret de la ligne.</param>
        Protected Sub New(entityType As Type)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule)
            ArgumentNullException.ThrowIfNull(entityType, NameOf(entityType))
            _Observations = String.Empty
            _ParentTypePiece = String.Empty
        End Sub

        ''' <summary>
        ''' Ligne lue depuis la source de données ; <see cref="FillEntityFromDataRow"/> lit les colonnes.
        ''' </summary>
        Protected Sub New(entityType As Type, dRow As DataRow, rowPosition As Integer)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule, Lordaren.Core.Objets.RegleAutorisationEntite.LectureSeule,
                       dRow, rowPosition)
            ArgumentNullException.ThrowIfNull(entityType, NameOf(entityType))
            If _Observations Is Nothing Then _Observations = String.Empty
            If _ParentTypePiece Is Nothing Then _ParentTypePiece = String.Empty
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>
        ''' L'ordre d'écriture doit rester celui de la lecture dans <see cref="InternalDeserializeOwnedData"/>.
        ''' Les montants ne sont pas écrits : ils sont recalculés à la lecture.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_InternalParentCode)
            writer.WriteOptimized(_CdTarifArticle)
            writer.WriteObject(_TarifArticle)
            writer.WriteOptimized(_NbElement)
            writer.WriteOptimized(_TauxRemise)
            writer.WriteOptimized(If(_Observations, String.Empty))
            writer.WriteOptimized(_ParentDateCreation.DayNumber)
            writer.WriteOptimized(If(_ParentTypePiece, String.Empty))
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _InternalParentCode = .ReadOptimizedInt32()
                _CdTarifArticle = .ReadOptimizedInt32()
                _TarifArticle = CType(.ReadObject(), TarifArticle)
                _NbElement = .ReadOptimizedDecimal()
                _TauxRemise = .ReadOptimizedDecimal()
                _Observations = .ReadOptimizedString()
                _ParentDateCreation = DateOnly.FromDayNumber(.ReadOptimizedInt32())
                _ParentTypePiece = .ReadOptimizedString()
            End With
            InvaliderMontants()
        End Sub

#End Region

#Region "Accès aux données"

        ''' <summary>
        ''' Lit les colonnes communes des lignes d'articles : NbElement, CdTarifArticle, TauxRemise
        ''' et Observations (nullable). Les classes dérivées lisent avant leur clé et leur pièce parente.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            _NbElement = CDec(dRow("NbElement"))
            _CdTarifArticle = CInt(dRow("CdTarifArticle"))
            _TarifArticle = Nothing
            _TauxRemise = If(dRow.IsNull("TauxRemise"), Decimal.Zero, CDec(dRow("TauxRemise")))
            _Observations = If(dRow.IsNull("Observations"), String.Empty, dRow("Observations").ToString().Trim())
            If _ParentTypePiece Is Nothing Then _ParentTypePiece = String.Empty
            InvaliderMontants()
        End Sub

        ''' <summary>
        ''' Procédure d'action (@MODE A, U ou D) qui enregistre la ligne. Par défaut celle des lignes
        ''' de commande ; les lignes de facture la redéfinissent.
        ''' </summary>
        Protected Overridable ReadOnly Property SaveProcedureName As String
            Get
                Return "dbo.Action_FAC_CDE_ARTICLE"
            End Get
        End Property

        ''' <summary>
        ''' Nom du paramètre portant l'identifiant de la ligne.
        ''' </summary>
        Protected Overridable ReadOnly Property SaveKeyParameterName As String
            Get
                Return "@IdArticleCommande"
            End Get
        End Property

        ''' <summary>
        ''' Nom du paramètre portant le code de la pièce parente.
        ''' </summary>
        Protected Overridable ReadOnly Property SaveParentParameterName As String
            Get
                Return "@CdCommande"
            End Get
        End Property

        ''' <summary>
        ''' Paramètres propres au type de ligne, ajoutés après les paramètres communs.
        ''' </summary>
        Protected Overridable Function GetExtraSaveParameters() As SqlParameter()
            Return Array.Empty(Of SqlParameter)()
        End Function

        ''' <summary>
        ''' Enregistre la ligne par la procédure d'action de son type.
        ''' </summary>
        ''' <param name="mode">Mode de sauvegarde (A comme Add, U comme Update ou D comme Delete).</param>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Dim parModeTrt As New SqlParameter With {.ParameterName = "@MODE", .SqlDbType = SqlDbType.Char, .Size = 1}
            Dim parId As New SqlParameter With {.ParameterName = SaveKeyParameterName, .SqlDbType = SqlDbType.Int}
            Dim parParent As New SqlParameter With {.ParameterName = SaveParentParameterName, .SqlDbType = SqlDbType.Int}
            Dim parTarif As New SqlParameter With {.ParameterName = "@CdTarifArticle", .SqlDbType = SqlDbType.Int}
            Dim parNb As New SqlParameter With {.ParameterName = "@NbElement", .SqlDbType = SqlDbType.Decimal, .Precision = 18, .Scale = 4}
            Dim parRemise As New SqlParameter With {.ParameterName = "@TauxRemise", .SqlDbType = SqlDbType.Decimal, .Precision = 9, .Scale = 6}
            Dim parObs As New SqlParameter With {.ParameterName = "@Observations", .SqlDbType = SqlDbType.VarChar, .Size = 150}

            parModeTrt.Value = FillParameter(mode)
            parId.Value = If(mode = "A", CObj(DBNull.Value), CObj(IdArticle))
            parParent.Value = _InternalParentCode
            parTarif.Value = CodeTarifArticle
            parNb.Value = _NbElement
            parRemise.Value = _TauxRemise
            parObs.Value = FillParameter(_Observations)

            Dim parameters As New List(Of SqlParameter) From {parModeTrt, parId, parParent, parTarif, parNb, parRemise, parObs}
            parameters.AddRange(GetExtraSaveParameters())

            Dim queryResult = ExecuteNonQuery(CommandType.StoredProcedure, SaveProcedureName, parameters.ToArray())
            Return ProcessEntityWithUpdateResults(queryResult)
        End Function

        ''' <summary>
        ''' Une ligne ne s'enregistre qu'avec un tarif.
        ''' </summary>
        Protected Overrides Sub OnValidating(e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))
            MyBase.OnValidating(e)
            If Not e.Validated Then Return
            If CodeTarifArticle <= 0 Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le tarif de l'article est obligatoire !")
                e.Validated = False
            End If
        End Sub

#End Region

#Region "Pièce parente"

        ''' <summary>
        ''' Code de la pièce parente (facture, commande).
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public Property InternalParentCode As Integer
            Get
                Return _InternalParentCode
            End Get
            Set(value As Integer)
                _InternalParentCode = value
            End Set
        End Property

        ''' <summary>
        ''' Date de création de la pièce parente, transmise par <see cref="SetParentElements"/>.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property ParentDateCreation As DateOnly
            Get
                Return _ParentDateCreation
            End Get
        End Property

        ''' <summary>
        ''' Type de la pièce parente (type de facture), transmis par <see cref="SetParentElements"/>.
        ''' </summary>
        <ComponentModel.Browsable(False)>
        Public ReadOnly Property ParentTypePiece As String
            Get
                Return _ParentTypePiece
            End Get
        End Property

        ''' <summary>
        ''' Transmet à la ligne la date de création et le type de sa pièce, qui fixent le mode
        ''' d'arrondi, puis recalcule les montants quand ils changent.
        ''' </summary>
        Protected Friend Overridable Sub SetParentElements(dtCreation As DateOnly, typePiece As String)
            If typePiece Is Nothing Then typePiece = String.Empty
            If _ParentDateCreation <> dtCreation OrElse Not String.Equals(_ParentTypePiece, typePiece, StringComparison.Ordinal) Then
                _ParentDateCreation = dtCreation
                _ParentTypePiece = typePiece
                CalculMontant()
            End If
        End Sub

        ''' <summary>
        ''' Mode d'arrondi des montants de ligne d'une pièce : exact avant <see cref="DateDebutArrondi"/>
        ''' (ou sans date), arrondi au centime ensuite.
        ''' </summary>
        Friend Shared Function GetModeArrondi(dtCreation As DateOnly, typeFacture As String) As ModeArrondiArticle
            If dtCreation = DateOnly.MinValue OrElse dtCreation < DateDebutArrondi Then
                Return ModeArrondiArticle.Exact
            End If
            Return ModeArrondiArticle.Arrondi
        End Function

        Private ReadOnly Property ModeArrondi As ModeArrondiArticle
            Get
                Return GetModeArrondi(_ParentDateCreation, _ParentTypePiece)
            End Get
        End Property

#End Region

#Region "Propriétés saisies"

        ''' <summary>
        ''' Identifiant de la ligne (0 tant qu'elle n'est pas enregistrée).
        ''' </summary>
        Public ReadOnly Property IdArticle As Integer
            Get
                Dim key As Object = DatabasePrimaryKeyValue
                If key Is Nothing OrElse TypeOf key Is DBNull Then Return 0
                Return CInt(key)
            End Get
        End Property

        ''' <summary>
        ''' Tarif de l'article ; le changer recalcule les montants.
        ''' </summary>
        Public Property TarifArticle As TarifArticle
            Get
                If _TarifArticle Is Nothing AndAlso _CdTarifArticle > 0 Then
                    _TarifArticle = Lordaren.Facturation.Objets.TarifArticle.GetTarifArticle(_CdTarifArticle)
                End If
                Return _TarifArticle
            End Get
            Set(value As TarifArticle)
                If Not Object.Equals(_TarifArticle, value) OrElse (value Is Nothing AndAlso _CdTarifArticle <> 0) Then
                    OnPropertyChanging("TarifArticle", "CodeTarifArticle", "Brut", "Remise", "Net")
                    _TarifArticle = value
                    _CdTarifArticle = If(value Is Nothing, 0, value.IdTarifArticle)
                    CalculMontant()
                    OnPropertyChanged("TarifArticle", "CodeTarifArticle", "Brut", "Remise", "Net")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Code (identifiant) du tarif de l'article, 0 sans tarif.
        ''' </summary>
        Public ReadOnly Property CodeTarifArticle As Integer
            Get
                If _TarifArticle IsNot Nothing Then Return _TarifArticle.IdTarifArticle
                Return _CdTarifArticle
            End Get
        End Property

        ''' <summary>
        ''' Quantité facturée ; la changer recalcule les montants.
        ''' </summary>
        Public Property NombreElement As Decimal
            Get
                Return _NbElement
            End Get
            Set(value As Decimal)
                If _NbElement <> value Then
                    OnPropertyChanging("NombreElement", "Brut", "Remise", "Net")
                    _NbElement = value
                    CalculMontant()
                    OnPropertyChanged("NombreElement", "Brut", "Remise", "Net")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Taux de remise, en fraction (0,05 pour 5 %) ; il ne s'applique qu'à un tarif remisable.
        ''' </summary>
        Public Property TauxRemise As Decimal
            Get
                Return _TauxRemise
            End Get
            Set(value As Decimal)
                If _TauxRemise <> value Then
                    OnPropertyChanging("TauxRemise", "Brut", "Remise", "Net", "MontantUnitTotalHT")
                    _TauxRemise = value
                    CalculMontant()
                    OnPropertyChanged("TauxRemise", "Brut", "Remise", "Net", "MontantUnitTotalHT")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Observations libres de la ligne (jamais Nothing).
        ''' </summary>
        Public Property Observations As String
            Get
                Return If(_Observations, String.Empty)
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If Not String.Equals(_Observations, value, StringComparison.Ordinal) Then
                    OnPropertyChanging("Observations")
                    _Observations = value
                    OnPropertyChanged("Observations")
                End If
            End Set
        End Property

#End Region

#Region "Informations du tarif"

        Public ReadOnly Property TarifArticleLibelle As String
            Get
                Return If(TarifArticle Is Nothing, String.Empty, TarifArticle.Libelle)
            End Get
        End Property

        Public ReadOnly Property TarifArticleRemisable As Boolean
            Get
                Return TarifArticle IsNot Nothing AndAlso TarifArticle.Remisable
            End Get
        End Property

        Public ReadOnly Property TarifArticleCodeIdSecteurTva As Integer
            Get
                Return If(TarifArticle Is Nothing, 0, TarifArticle.CodeIdSecteurTva)
            End Get
        End Property

        ''' <summary>
        ''' Taux de T.V.A du tarif, en fraction (0,2 pour 20 %).
        ''' </summary>
        Public ReadOnly Property TarifArticleTauxTva As Decimal
            Get
                Return If(TarifArticle Is Nothing, Decimal.Zero, TarifArticle.TauxTva)
            End Get
        End Property

        Public ReadOnly Property TarifArticleCodeTva As String
            Get
                Return If(TarifArticle Is Nothing, String.Empty, TarifArticle.CodeTva)
            End Get
        End Property

        Public ReadOnly Property TarifArticleTypeSecteurTva As String
            Get
                Return If(TarifArticle Is Nothing, String.Empty, TarifArticle.TypeSecteurTva)
            End Get
        End Property

        ''' <summary>
        ''' Type spécial de la référence du tarif (CVOB, CVOO... pour la C.V.O), chaîne vide sans tarif.
        ''' </summary>
        Public ReadOnly Property TarifArticleTypeSpecial As String
            Get
                If TarifArticle Is Nothing OrElse TarifArticle.Organisme Is Nothing Then Return String.Empty
                Return If(TarifArticle.TypeSpecial, String.Empty)
            End Get
        End Property

#End Region

#Region "Montants"

        ''' <summary>
        ''' Prix unitaire hors taxes du tarif, avant remise.
        ''' </summary>
        Public ReadOnly Property MontantUnitBrutHT As Decimal
            Get
                Return If(TarifArticle Is Nothing, Decimal.Zero, TarifArticle.MontantUnitHT)
            End Get
        End Property

        ''' <summary>
        ''' Prix unitaire hors taxes après remise (la remise ne touche que les tarifs remisables).
        ''' </summary>
        Public ReadOnly Property MontantUnitTotalHT As Decimal
            Get
                If _Net Is Nothing Then CalculerMontants()
                Return _MontantUnitTotalHT
            End Get
        End Property

        ''' <summary>
        ''' Montant avant remise : quantité × prix unitaire, avec la T.V.A du tarif.
        ''' </summary>
        Public ReadOnly Property Brut As Montant
            Get
                If _Brut Is Nothing Then CalculerMontants()
                Return _Brut
            End Get
        End Property

        ''' <summary>
        ''' Remise accordée : brut - net.
        ''' </summary>
        Public ReadOnly Property Remise As Montant
            Get
                If _Remise Is Nothing Then CalculerMontants()
                Return _Remise
            End Get
        End Property

        ''' <summary>
        ''' Montant net : quantité × prix unitaire remisé, avec la T.V.A du tarif.
        ''' </summary>
        Public ReadOnly Property Net As Montant
            Get
                If _Net Is Nothing Then CalculerMontants()
                Return _Net
            End Get
        End Property

        ''' <summary>
        ''' Calcule le brut, le net et la remise de la ligne. En mode <see cref="ModeArrondiArticle.Arrondi"/>
        ''' les montants hors taxes et de T.V.A de la ligne sont arrondis au centime (arrondi commercial).
        ''' Exemple : 3 × 10,00 remisé de 10 % à 20 % de T.V.A donne un brut de 30,00 / 6,00 / 36,00, un net
        ''' de 27,00 / 5,40 / 32,40 et une remise de 3,00 / 0,60 / 3,60.
        ''' </summary>
        Protected Overridable Sub CalculMontant()
            CalculerMontants()
        End Sub

        Private Sub CalculerMontants()
            Dim unitBrut As Decimal = MontantUnitBrutHT
            Dim taux As Decimal = If(TarifArticleRemisable, _TauxRemise, Decimal.Zero)
            Dim unitNet As Decimal = unitBrut * (Decimal.One - taux)
            Dim txTva As Decimal = TarifArticleTauxTva
            Dim arrondi As Boolean = (ModeArrondi = ModeArrondiArticle.Arrondi)

            _MontantUnitTotalHT = unitNet
            _Brut = CalculeMontantLigne(_NbElement * unitBrut, txTva, arrondi)
            _Net = CalculeMontantLigne(_NbElement * unitNet, txTva, arrondi)
            _Remise = _Brut - _Net
        End Sub

        ''' <summary>
        ''' Oublie les montants calculés : ils seront recalculés à la prochaine lecture.
        ''' </summary>
        Private Sub InvaliderMontants()
            _Brut = Nothing
            _Remise = Nothing
            _Net = Nothing
        End Sub

        Private Shared Function CalculeMontantLigne(ht As Decimal, txTva As Decimal, arrondi As Boolean) As Montant
            Dim mt As New Montant()
            mt.HT = If(arrondi, Math.Round(ht, 2, MidpointRounding.AwayFromZero), ht)
            mt.AppliqueTva(txTva)
            If arrondi Then
                mt.Tva = Math.Round(mt.Tva, 2, MidpointRounding.AwayFromZero)
                mt.Ttc = mt.HT + mt.Tva
            End If
            Return mt
        End Function

#End Region

#Region "C.V.O de la ligne (ITotauxCvo)"

        ''' <summary>
        ''' Vrai quand le tarif de la ligne est une C.V.O (type spécial commençant par "CV").
        ''' </summary>
        Public ReadOnly Property HasCvo As Boolean Implements ITotauxCvo.HasCvo
            Get
                ' Un tarif sans organisme n'a ni catégorie ni référence, donc pas de type spécial.
                Return TarifArticle IsNot Nothing AndAlso TarifArticle.Organisme IsNot Nothing AndAlso TarifArticle.IsCvo
            End Get
        End Property

        ''' <summary>
        ''' Montant de C.V.O de la ligne quand son type spécial est l'un de ceux donnés, sinon un montant nul.
        ''' Le total U.B.E est la quantité de la ligne.
        ''' </summary>
        Private Function CvoSi(ParamArray typesSpeciaux As String()) As MontantCvo
            If HasCvo AndAlso (typesSpeciaux.Length = 0 OrElse typesSpeciaux.Contains(TarifArticleTypeSpecial)) Then
                Return MontantCvoLigne()
            End If
            Return New MontantCvo()
        End Function

        Private Function MontantCvoLigne() As MontantCvo
            Dim mt As New MontantCvo()
            mt.HT = Net.HT
            mt.Tva = Net.Tva
            mt.Ttc = Net.Ttc
            mt.TotalUbe = _NbElement
            Return mt
        End Function

        Public ReadOnly Property CvoBovin As MontantCvo Implements ITotauxCvo.CvoBovin
            Get
                Return CvoSi("CVOB")
            End Get
        End Property

        Public ReadOnly Property CvoForfaitBovin As MontantCvo Implements ITotauxCvo.CvoForfaitBovin
            Get
                Return CvoSi("CVBF")
            End Get
        End Property

        Public ReadOnly Property CvoOvin As MontantCvo Implements ITotauxCvo.CvoOvin
            Get
                Return CvoSi("CVOO")
            End Get
        End Property

        Public ReadOnly Property CvoCaprin As MontantCvo Implements ITotauxCvo.CvoCaprin
            Get
                Return CvoSi("CVOC")
            End Get
        End Property

        ''' <summary>
        ''' C.V.O ovine et caprine ensemble (hors forfait).
        ''' </summary>
        Public ReadOnly Property CvoOvinCaprin As MontantCvo Implements ITotauxCvo.CvoOvinCaprin
            Get
                Return CvoSi("CVOO", "CVOC")
            End Get
        End Property

        Public ReadOnly Property CvoForfaitOC As MontantCvo Implements ITotauxCvo.CvoForfaitOC
            Get
                Return CvoSi("CVOF")
            End Get
        End Property

        Public ReadOnly Property CvoEquin As MontantCvo Implements ITotauxCvo.CvoEquin
            Get
                Return CvoSi("CVOE")
            End Get
        End Property

        Public ReadOnly Property CvoVolaille As MontantCvo Implements ITotauxCvo.CvoVolaille
            Get
                Return CvoSi("CVOV")
            End Get
        End Property

        ''' <summary>
        ''' Toute la C.V.O de la ligne, quel que soit son type.
        ''' </summary>
        Public ReadOnly Property CvoTotal As MontantCvo Implements ITotauxCvo.CvoTotal
            Get
                Return CvoSi()
            End Get
        End Property

        ''' <summary>
        ''' Code d'espèce de la C.V.O de la ligne : B (bovins, forfait compris), O (ovins), C (caprins),
        ''' OC (forfait ovins-caprins), E (équins), V (volailles), X pour une autre C.V.O ; Z pour la
        ''' C.V.O d'une pièce de 2013 ou antérieure ; chaîne vide sans C.V.O.
        ''' </summary>
        Public ReadOnly Property CodeEspeceCvo As String
            Get
                If Not HasCvo Then Return String.Empty
                If _ParentDateCreation <> DateOnly.MinValue AndAlso _ParentDateCreation.Year <= DerniereAnneeCvoAncienne Then Return "Z"
                Select Case TarifArticleTypeSpecial
                    Case "CVOB", "CVBF"
                        Return "B"
                    Case "CVOO"
                        Return "O"
                    Case "CVOC"
                        Return "C"
                    Case "CVOF"
                        Return "OC"
                    Case "CVOE"
                        Return "E"
                    Case "CVOV"
                        Return "V"
                    Case Else
                        Return "X"
                End Select
            End Get
        End Property

        Public ReadOnly Property CvoNombreEspeces As Integer Implements ITotauxCvo.CvoNombreEspeces
            Get
                Return If(HasCvo AndAlso CvoTotal.HasValue, 1, 0)
            End Get
        End Property

        ''' <summary>
        ''' La C.V.O de la ligne sous son code d'espèce (dictionnaire vide sans C.V.O).
        ''' </summary>
        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements ITotauxCvo.EspeceDictionary
            Get
                Dim dic As New EspeceCvoDictionary()
                If HasCvo Then dic.Add(CodeEspeceCvo, MontantCvoLigne())
                Return dic
            End Get
        End Property

#End Region

    End Class

End Namespace
