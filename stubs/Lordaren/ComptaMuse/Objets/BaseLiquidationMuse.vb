' Stand-in for the product's Lordaren.ComptaMuse module (Muse accounting): only the members Lordaren.Facturation calls.
Imports GallaTor.Objets.References
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Lordaren.ComptaMuse.Objets

    ''' <summary>
    ''' Base of an entity of the product that stands for a Muse liquidation (e.g. Facturation's TitreMuse): it keeps the
    ''' accounting of the entity and the Muse part of the title (key, tiers, invoice number, amounts, lettering), read with
    ''' the entity's row (columns COETAB, COCOMP, TYLIQU, EXERCI, JOLIQU, NULIQU, NUMAND, NATIER, COTIER, NUFACT, MTHT, MTTTC,
    ''' LETTRA, LETTCARA, LETTCAIA, NUPIEC, all nullable) and refreshed from Muse by <see cref="IntegrerTitreMuse"/>. The
    ''' derived entity saves those values with the parameters of <see cref="GetLiquidationParameters"/>.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseLiquidationMuse
        Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity

#Region " Variables membres "

        Private _CdComptabilite As String
        <NonSerialized> Private _Comptabilite As Comptabilite
        Private _CodeEtablissement As String
        Private _CodeComptabiliteMuse As String
        Private _TypeLiquidation As String
        Private _ExerciceLiquidation As Integer
        Private _JournalLiquidation As String
        Private _NumeroLiquidation As String
        Private _NumeroMandat As String
        Private _NatureTiers As String
        Private _CodeTiers As String
        Private _NumeroFacture As String
        Private _MontantHT As Decimal
        Private _MontantTTC As Decimal
        Private _Lettrage As String
        Private _LettrageCARA As String
        Private _LettrageCAIA As String
        Private _NumeroPiece As Integer

#End Region

#Region " Constructeurs "

        ''' <summary>A new entity, not yet linked to a Muse liquidation (the title is issued on <paramref name="dtTitre"/> with number <paramref name="numTitre"/>).</summary>
        Protected Sub New(entityType As Type, dtTitre As DateOnly, numTitre As Integer)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.Aucun,
                       Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.Aucun)
            CheckEntityType(entityType)
            If numTitre < 0 Then Throw New ArgumentOutOfRangeException(NameOf(numTitre), numTitre, "Le numéro de titre ne peut être négatif.")
            ClearLiquidation()
        End Sub

        ''' <summary>An entity read from its row (the derived class reads its own columns, then calls the base fill for the Muse part).</summary>
        Protected Sub New(entityType As Type, dRow As DataRow, rowPosition As Integer)
            MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.Aucun,
                       Lordaren.Core.Objets.RegleAutorisationEntite.Aucun, Lordaren.Core.Objets.RegleAutorisationEntite.Aucun,
                       dRow, rowPosition)
            CheckEntityType(entityType)
        End Sub

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Empties the Muse part (no liquidation yet). The fields have no initialisers on purpose: the base constructor fills
        ''' them from the row (through FillEntityFromDataRow) before initialisers would run, and these would wipe them.
        ''' </summary>
        Private Sub ClearLiquidation()
            _CdComptabilite = If(_CdComptabilite, String.Empty)
            _CodeEtablissement = String.Empty
            _CodeComptabiliteMuse = String.Empty
            _TypeLiquidation = String.Empty
            _ExerciceLiquidation = 0
            _JournalLiquidation = String.Empty
            _NumeroLiquidation = String.Empty
            _NumeroMandat = String.Empty
            _NatureTiers = String.Empty
            _CodeTiers = String.Empty
            _NumeroFacture = String.Empty
            _MontantHT = 0D
            _MontantTTC = 0D
            _Lettrage = String.Empty
            _LettrageCARA = String.Empty
            _LettrageCAIA = String.Empty
            _NumeroPiece = 0
        End Sub

        Private Sub CheckEntityType(entityType As Type)
            If entityType IsNot Nothing AndAlso Not entityType.IsInstanceOfType(Me) Then
                Throw New ArgumentException("Le type d'entité '" & entityType.FullName & "' ne correspond pas à l'instance '" & Me.GetType().FullName & "'.", NameOf(entityType))
            End If
        End Sub

#End Region

#Region " Lecture / sérialisation "

        ''' <summary>Reads the Muse part of the title from the entity's row (missing or null columns leave it empty); the derived entity sets the accounting.</summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            If dRow Is Nothing Then Throw New ArgumentNullException(NameOf(dRow))
            _Comptabilite = Nothing
            _CodeEtablissement = SourceDb.Text(dRow, "COETAB")
            _CodeComptabiliteMuse = SourceDb.Text(dRow, "COCOMP")
            _TypeLiquidation = SourceDb.Text(dRow, "TYLIQU")
            _ExerciceLiquidation = SourceDb.Int(dRow, "EXERCI")
            _JournalLiquidation = SourceDb.Text(dRow, "JOLIQU")
            _NumeroLiquidation = SourceDb.Text(dRow, "NULIQU")
            _NumeroMandat = SourceDb.Text(dRow, "NUMAND")
            _NatureTiers = SourceDb.Text(dRow, "NATIER")
            _CodeTiers = SourceDb.Text(dRow, "COTIER")
            _NumeroFacture = SourceDb.Text(dRow, "NUFACT")
            _MontantHT = SourceDb.Dec(dRow, "MTHT")
            _MontantTTC = SourceDb.Dec(dRow, "MTTTC")
            _Lettrage = SourceDb.Text(dRow, "LETTRA")
            _LettrageCARA = SourceDb.Text(dRow, "LETTCARA")
            _LettrageCAIA = SourceDb.Text(dRow, "LETTCAIA")
            _NumeroPiece = SourceDb.Int(dRow, "NUPIEC")
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(_CdComptabilite)
            writer.WriteObject(_CodeEtablissement)
            writer.WriteObject(_CodeComptabiliteMuse)
            writer.WriteObject(_TypeLiquidation)
            writer.WriteObject(_ExerciceLiquidation)
            writer.WriteObject(_JournalLiquidation)
            writer.WriteObject(_NumeroLiquidation)
            writer.WriteObject(_NumeroMandat)
            writer.WriteObject(_NatureTiers)
            writer.WriteObject(_CodeTiers)
            writer.WriteObject(_NumeroFacture)
            writer.WriteObject(_MontantHT)
            writer.WriteObject(_MontantTTC)
            writer.WriteObject(_Lettrage)
            writer.WriteObject(_LettrageCARA)
            writer.WriteObject(_LettrageCAIA)
            writer.WriteObject(_NumeroPiece)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CdComptabilite = CStr(reader.ReadObject())
            _CodeEtablissement = CStr(reader.ReadObject())
            _CodeComptabiliteMuse = CStr(reader.ReadObject())
            _TypeLiquidation = CStr(reader.ReadObject())
            _ExerciceLiquidation = CInt(reader.ReadObject())
            _JournalLiquidation = CStr(reader.ReadObject())
            _NumeroLiquidation = CStr(reader.ReadObject())
            _NumeroMandat = CStr(reader.ReadObject())
            _NatureTiers = CStr(reader.ReadObject())
            _CodeTiers = CStr(reader.ReadObject())
            _NumeroFacture = CStr(reader.ReadObject())
            _MontantHT = CDec(reader.ReadObject())
            _MontantTTC = CDec(reader.ReadObject())
            _Lettrage = CStr(reader.ReadObject())
            _LettrageCARA = CStr(reader.ReadObject())
            _LettrageCAIA = CStr(reader.ReadObject())
            _NumeroPiece = CInt(reader.ReadObject())
            _Comptabilite = Nothing
        End Sub

        ''' <summary>
        ''' Parameters of the Muse part for the derived entity's save procedure: @COETAB, @COCOMP, @TYLIQU, @EXERCI, @JOLIQU,
        ''' @NULIQU, @NUMAND, @NATIER, @COTIER, @NUFACT, @MTHT, @MTTTC, @LETTRA, @LETTCARA, @LETTCAIA, @NUPIEC (DBNull when empty).
        ''' </summary>
        Protected Function GetLiquidationParameters() As SqlParameter()
            Dim txt = Function(name As String, value As String) New SqlParameter(name, If(String.IsNullOrEmpty(value), CObj(DBNull.Value), value))
            Return {
                txt("@COETAB", _CodeEtablissement), txt("@COCOMP", _CodeComptabiliteMuse), txt("@TYLIQU", _TypeLiquidation),
                New SqlParameter("@EXERCI", If(_ExerciceLiquidation > 0, CObj(_ExerciceLiquidation), DBNull.Value)),
                txt("@JOLIQU", _JournalLiquidation), txt("@NULIQU", _NumeroLiquidation), txt("@NUMAND", _NumeroMandat),
                txt("@NATIER", _NatureTiers), txt("@COTIER", _CodeTiers), txt("@NUFACT", _NumeroFacture),
                New SqlParameter("@MTHT", _MontantHT), New SqlParameter("@MTTTC", _MontantTTC),
                txt("@LETTRA", _Lettrage), txt("@LETTCARA", _LettrageCARA), txt("@LETTCAIA", _LettrageCAIA),
                New SqlParameter("@NUPIEC", If(_NumeroPiece > 0, CObj(_NumeroPiece), DBNull.Value))}
        End Function

#End Region

#Region " Comptabilité "

        ''' <summary>Code of the Lordaren accounting of the entity.</summary>
        Protected Property InternalCodeComptabilite As String
            Get
                Return If(_CdComptabilite, String.Empty)
            End Get
            Set(value As String)
                value = If(value, String.Empty).Trim()
                If String.Equals(_CdComptabilite, value, StringComparison.Ordinal) Then Return
                OnPropertyChanging("CodeComptabilite", "Comptabilite")
                _CdComptabilite = value
                _Comptabilite = Nothing
                OnPropertyChanged("CodeComptabilite", "Comptabilite")
            End Set
        End Property

        ''' <summary>The Lordaren accounting of the entity (Nothing when the code is empty or unknown).</summary>
        Protected ReadOnly Property InternalComptabilite As Comptabilite
            Get
                If _Comptabilite Is Nothing AndAlso Not String.IsNullOrEmpty(_CdComptabilite) Then
                    _Comptabilite = Lordaren.InterServices.Objets.Comptabilite.GetComptabilite(_CdComptabilite)
                End If
                Return _Comptabilite
            End Get
        End Property

#End Region

#Region " Liquidation Muse "

        ''' <summary>Stored key of the Muse liquidation ("TR|001|01|2015|VT|1234"); empty while the entity has no Muse data.</summary>
        Public ReadOnly Property ClefLiquidation As String
            Get
                If String.IsNullOrEmpty(_TypeLiquidation) OrElse _ExerciceLiquidation <= 0 OrElse (String.IsNullOrEmpty(_NumeroLiquidation) AndAlso String.IsNullOrEmpty(_NumeroMandat)) Then Return String.Empty
                Return Liquidation.BuildClef(IdentifiantTitre)
            End Get
        End Property

        ''' <summary>Key of the Muse liquidation, Nothing while the entity has no Muse data.</summary>
        Public ReadOnly Property IdentifiantTitre As IdentifiantTitreMuse
            Get
                If String.IsNullOrEmpty(_TypeLiquidation) OrElse _ExerciceLiquidation <= 0 Then Return Nothing
                Return New IdentifiantTitreMuse(InternalComptabilite, _CodeEtablissement, _CodeComptabiliteMuse, _TypeLiquidation,
                                                New Annee(_ExerciceLiquidation), _JournalLiquidation, _NumeroLiquidation, _NumeroMandat,
                                                _Lettrage)
            End Get
        End Property

        Public ReadOnly Property NatureTiers As String
            Get
                Return If(_NatureTiers, String.Empty)
            End Get
        End Property

        Public ReadOnly Property CodeTiers As String
            Get
                Return If(_CodeTiers, String.Empty)
            End Get
        End Property

        ''' <summary>Invoice number Muse gave the liquidation.</summary>
        Public ReadOnly Property NumeroFacture As String
            Get
                Return If(_NumeroFacture, String.Empty)
            End Get
        End Property

        Public ReadOnly Property MontantHT As Decimal
            Get
                Return _MontantHT
            End Get
        End Property

        ''' <summary>Amount including tax of the Muse liquidation (0 while the entity has no Muse data).</summary>
        Public ReadOnly Property MontantTTC As Decimal
            Get
                Return _MontantTTC
            End Get
        End Property

        Public ReadOnly Property Lettrage As String
            Get
                If String.IsNullOrEmpty(_Lettrage) Then
                    Dim id As IdentifiantTitreMuse = IdentifiantTitre
                    Return If(id Is Nothing, String.Empty, id.Lettrage)
                End If
                Return _Lettrage
            End Get
        End Property

        Public ReadOnly Property LettrageCARA As String
            Get
                Return If(_LettrageCARA, String.Empty)
            End Get
        End Property

        Public ReadOnly Property LettrageCAIA As String
            Get
                Return If(_LettrageCAIA, String.Empty)
            End Get
        End Property

        ''' <summary>Number of the Muse sale piece of the liquidation (0 when none).</summary>
        Public ReadOnly Property NumeroPieceVente As Integer
            Get
                Return _NumeroPiece
            End Get
        End Property

        ''' <summary>Changes the Muse tiers of the entity (nature and code), with change notifications when they differ.</summary>
        Protected Sub UpdateTiers(natureTiers As String, codeTiers As String)
            natureTiers = If(natureTiers, String.Empty).Trim()
            codeTiers = If(codeTiers, String.Empty).Trim()
            If Not String.Equals(_NatureTiers, natureTiers, StringComparison.Ordinal) Then
                OnPropertyChanging("NatureTiers")
                _NatureTiers = natureTiers
                OnPropertyChanged("NatureTiers")
            End If
            If Not String.Equals(_CodeTiers, codeTiers, StringComparison.Ordinal) Then
                OnPropertyChanging("CodeTiers")
                _CodeTiers = codeTiers
                OnPropertyChanged("CodeTiers")
            End If
        End Sub

        ''' <summary>
        ''' Takes the Muse part of the title from a Muse liquidation (key, tiers, invoice number, amounts, lettering, sale
        ''' piece); the accounting of an entity that has none becomes the liquidation's.
        ''' </summary>
        Protected Sub IntegrerTitreMuse(liquid As Liquidation)
            If liquid Is Nothing Then Throw New ArgumentNullException(NameOf(liquid))
            Dim id As IdentifiantTitreMuse = liquid.IdentifiantTitre
            If String.IsNullOrEmpty(_CdComptabilite) AndAlso Not String.IsNullOrEmpty(id.CodeComptabilite) Then InternalCodeComptabilite = id.CodeComptabilite

            OnPropertyChanging("IdentifiantTitre", "ClefLiquidation", "Lettrage", "LettrageCARA", "LettrageCAIA")
            _CodeEtablissement = id.CodeEtablissement
            _CodeComptabiliteMuse = id.CodeComptabiliteMuse
            _TypeLiquidation = id.TypeLiquidation
            _ExerciceLiquidation = If(id.Exercice Is Nothing, 0, id.Exercice.AnneeNumber)
            _JournalLiquidation = id.JournalLiquidation
            _NumeroLiquidation = id.NumeroLiquidation
            _NumeroMandat = id.NumeroMandat
            _Lettrage = If(liquid.Lettrage, String.Empty)
            _LettrageCARA = If(liquid.LettrageCARA, String.Empty)
            _LettrageCAIA = If(liquid.LettrageCAIA, String.Empty)
            _NumeroPiece = liquid.NumeroPiece
            OnPropertyChanged("IdentifiantTitre", "ClefLiquidation", "Lettrage", "LettrageCARA", "LettrageCAIA")

            UpdateTiers(liquid.NatureTiers, liquid.CodeTiers)

            If Not String.Equals(_NumeroFacture, liquid.NumeroFacture, StringComparison.Ordinal) Then
                OnPropertyChanging("NumeroFacture")
                _NumeroFacture = If(liquid.NumeroFacture, String.Empty)
                OnPropertyChanged("NumeroFacture")
            End If
            If _MontantHT <> liquid.MontantHT OrElse _MontantTTC <> liquid.MontantTTC Then
                OnPropertyChanging("MontantHT", "MontantTTC")
                _MontantHT = liquid.MontantHT
                _MontantTTC = liquid.MontantTTC
                OnPropertyChanged("MontantHT", "MontantTTC")
            End If
        End Sub

#End Region

    End Class

End Namespace
