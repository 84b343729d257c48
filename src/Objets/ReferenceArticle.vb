' Models an article reference identified by organisme, category and ID, and keeps it in step with
' the database and a shared in-memory cache. Rows are loaded into the fields, the fields travel
' through a binary stream in a fixed order, and a save sends every field to one stored procedure
' with a mode code. Before a save, validation checks the required fields, ID uniqueness on insert
' and the external code against the accounting options. Lookups go through a shared dictionary
' that loads on a miss; a successful save evicts the saved entry and clears the tarif cache. The
' class can also carry the reference's current tarif forward into the next year.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports SqlClient = Microsoft.Data.SqlClient

Namespace Objets
''' <summary>
''' Overrides the base entity's serialization, row-loading, saving, validation and deletion hooks;
''' the organisme code lives in the base class, not in a field here.
''' </summary>
<Serializable()> Public NotInheritable Class ReferenceArticle
    Inherits Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity
    Implements GallaTor.Objets.Core.ICopyable(Of ReferenceArticle)

    ''' <summary>
    ''' Raw ID as stored; it may carry padding from the database, which the IdReference getter trims
    ''' away.
    ''' </summary>
    Private _IDReference As String
    ''' <summary>
    ''' Category code, resolved into an object by Categorie together with the organisme.
    ''' </summary>
    Private _CdCategorie As String
    Private _LibReference As String
    Private _RefFournisseur As String
    Private _TypeSpecial As String
    Private _EstArticleCotisation As Boolean
    ''' <summary>
    ''' Offer code where 0 means none; the setter turns unknown codes into 0, and a null column is
    ''' read as 0.
    ''' </summary>
    Private _CdOffreService As Integer
    Private _CodeExterne As String

#Region "Constructeurs"
    ''' <summary>
    ''' Every string field starts empty rather than Nothing, so the getters and the validation
    ''' checks never see a null on a fresh entity.
    ''' </summary>
    Public Sub New()
        MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Allow, Lordaren.Core.Objets.RegleAutorisationEntite.Inherit, Lordaren.Core.Objets.RegleAutorisationEntite.Inherit, Lordaren.Core.Objets.RegleAutorisationEntite.Inherit)
        _IDReference = String.Empty
        _CdCategorie = String.Empty
        _LibReference = String.Empty
        _RefFournisseur = String.Empty
        _TypeSpecial = String.Empty
        _EstArticleCotisation = False
        _CdOffreService = 0
        _CodeExterne = String.Empty
    End Sub

    ''' <summary>
    ''' Only Load builds an instance this way, always passing row position 1.
    ''' </summary>
    Private Sub New(dRow As DataRow, rowPosition As Integer)
        MyBase.New(Lordaren.Core.Objets.RegleAutorisationEntite.Allow, Lordaren.Core.Objets.RegleAutorisationEntite.Inherit, Lordaren.Core.Objets.RegleAutorisationEntite.Inherit, Lordaren.Core.Objets.RegleAutorisationEntite.Inherit, dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Deserialization constructor for the standard formatter pattern; it adds nothing beyond the
    ''' base.
    ''' </summary>
    Private Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)
    End Sub
#End Region

#Region "Methodes de sérialisation"
    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Fields go out after the base data in a fixed order and type; InternalDeserializeOwnedData
    ''' must read them back in exactly this sequence, or every later field is misread. A new field
    ''' must be added at the same position in both methods.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        MyBase.InternalSerializeOwnedData(writer, context)

        writer.WriteOptimized(_IDReference)
        writer.WriteOptimized(_CdCategorie)
        writer.WriteOptimized(_LibReference)
        writer.WriteOptimized(_RefFournisseur)
        writer.WriteOptimized(_TypeSpecial)
        ' A plain Write is paired with ReadBoolean on the read side, while the other fields use
        ' the optimized pairs.
        writer.Write(_EstArticleCotisation)
        writer.WriteOptimized(_CdOffreService)
        writer.WriteOptimized(_CodeExterne)
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
        If reader Is Nothing Then Throw New ArgumentNullException("reader")
        MyBase.InternalDeserializeOwnedData(reader, context)

        ' The order mirrors InternalSerializeOwnedData one field at a time.
        With reader
            _IDReference = .ReadOptimizedString
            _CdCategorie = .ReadOptimizedString
            _LibReference = .ReadOptimizedString
            _RefFournisseur = .ReadOptimizedString
            _TypeSpecial = .ReadOptimizedString
            _EstArticleCotisation = .ReadBoolean
            _CdOffreService = .ReadOptimizedInt32
            _CodeExterne = .ReadOptimizedString
        End With
    End Sub
#End Region

#Region "Methodes de copie"
    ''' <summary>
    ''' Relies on the base CopyCore producing a ReferenceArticle; the cast fails otherwise.
    ''' </summary>
    Public Function Copy() As ReferenceArticle Implements GallaTor.Objets.Core.ICopyable(Of ReferenceArticle).Copy
        Return DirectCast(CopyCore(), ReferenceArticle)
    End Function
#End Region

#Region "Accesseurs aux données"
    ''' <summary>
    ''' Rereads the row using the current trimmed ID, category code and organisme, so it fetches
    ''' whichever row matches the key values as they are now.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
        Get
            Return ReadData(IdReference, CodeCategorie, CodeOrganisme)
        End Get
    End Property

    Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
        Get
            Return Lordaren.Data.NewInterServicesDataWorker.NewInstance
        End Get
    End Property

    ''' <summary>
    ''' All fields go to one stored procedure, which acts on the one-character mode it receives. The
    ''' declared sizes bound what is sent: SqlClient cuts longer strings to the size, so a
    ''' 60-character label arrives as 50 characters.
    ''' </summary>
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean

        Dim pMODE As New SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1)
        Dim pIdReference As New SqlClient.SqlParameter("@IdReference", SqlDbType.VarChar, 10)
        Dim pCdCategorie As New SqlClient.SqlParameter("@CdCategorie", SqlDbType.VarChar, 5)
        Dim pCdOrganisme As New SqlClient.SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
        Dim pLibReference As New SqlClient.SqlParameter("@LibReference", SqlDbType.VarChar, 50)
        Dim pRefFournisseur As New SqlClient.SqlParameter("@RefFournisseur", SqlDbType.VarChar, 20)
        Dim pTypeSpecial As New SqlClient.SqlParameter("@TypeSpecial", SqlDbType.VarChar, 4)
        Dim pEstArticleCotisation As New SqlClient.SqlParameter("@EstArticleCotisation", SqlDbType.Bit)
        Dim pCdOffreService As New SqlClient.SqlParameter("@CdOffreService", SqlDbType.Int)
        Dim pCodeExterne As New SqlClient.SqlParameter("@CodeExterne", SqlDbType.VarChar, 100)

        ' Values come from the properties rather than the fields, so the ID and category code are
        ' sent trimmed, and the organisme comes from the base class.
        pMODE.Value = FillParameter(mode)
        pIdReference.Value = FillParameter(IdReference)
        pCdCategorie.Value = FillParameter(CodeCategorie)
        pCdOrganisme.Value = FillParameter(CodeOrganisme)
        pLibReference.Value = FillParameter(LibelleReference)
        pRefFournisseur.Value = FillParameter(ReferenceFournisseur)
        pTypeSpecial.Value = FillParameter(TypeSpecial)
        pEstArticleCotisation.Value = FillParameter(EstArticleCotisation)
        pCdOffreService.Value = FillParameter(CodeOffreService)
        pCodeExterne.Value = FillParameter(CodeExterne)

        Dim qResult As GallaTor.Data.QueryResult = Me.ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_REFERENCE_ARTICLES",
                                                                        pMODE, pIdReference, pCdCategorie, pCdOrganisme, pLibReference, pRefFournisseur, pTypeSpecial, pEstArticleCotisation, pCdOffreService, pCodeExterne)

        ' The base turns the query result into the success flag used below.
        Dim result As Boolean = ProcessEntityWithUpdateResults(qResult)

        ' Only after a successful save, the cached copy for this category and ID is removed, so
        ' the next GetReferenceArticle reloads it, and TarifArticle's cache is cleared as a whole.
        If result Then
            'MAJ dic tarif refarticle
            ResetDictionary(Me.Categorie, Me.IdReference)
            TarifArticle.ResetDictionary()
        End If

        Return result
    End Function

    ''' <summary>
    ''' IDReference, CdOrganisme, CdCategorie, LibReference and EstArticleCotisation are read
    ''' without null checks. The nullable columns fall back to an empty string or 0. The organisme
    ''' is written into the base class.
    ''' </summary>
    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
        If dRow Is Nothing Then Throw New ArgumentNullException("dRow")

        _IDReference = dRow("IDReference").ToString()
        MyBase.CodeOrganisme = dRow("CdOrganisme").ToString()
        _CdCategorie = dRow("CdCategorie").ToString()
        _LibReference = dRow("LibReference").ToString()
        _RefFournisseur = If(Not dRow.IsNull("RefFournisseur"), dRow("RefFournisseur").ToString(), String.Empty)
        _TypeSpecial = If(Not dRow.IsNull("TypeSpecial"), dRow("TypeSpecial").ToString(), String.Empty)
        ' The column must not be null; CBool on DBNull throws InvalidCastException.
        _EstArticleCotisation = CBool(dRow("EstArticleCotisation"))
        ' The value goes through ToString before CInt: a stored 12 becomes "12" and then 12.
        _CdOffreService = If(Not dRow.IsNull("CdOffreService"), CInt(dRow("CdOffreService").ToString()), 0)
        _CodeExterne = If(Not dRow.IsNull("CodeExterne"), dRow("CodeExterne").ToString(), String.Empty)
    End Sub
#End Region

#Region "Validation"
    ''' <summary>
    ''' The base validation runs first. Checks then run in order and stop at the first failure, each
    ''' showing one warning and setting Validated to False, so the user sees only the earliest
    ''' problem.
    ''' </summary>
    Protected Overrides Sub OnValidating(e As GallaTor.Objets.Core.ValidatingEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException("e")
        MyBase.OnValidating(e)

        If String.IsNullOrEmpty(_IDReference) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code de cette référence est obligatoire !")
            e.Validated = False
            Return
        End If

        If String.IsNullOrEmpty(Me.CodeOrganisme) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code organisme propiétaire de cette référence est obligatoire !")
            e.Validated = False
            Return
        End If

        If String.IsNullOrEmpty(_CdCategorie) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code catégorie de cette référence est obligatoire !")
            e.Validated = False
            Return
        End If

        If String.IsNullOrEmpty(_LibReference) Then
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libellé de cette référence est obligatoire !")
            e.Validated = False
            Return
        End If

        ' Uniqueness of the ID within organisme and category is checked only on insert, since an
        ' update keeps its existing key.
        If Me.DataState = GallaTor.Objets.Core.DataState.Inserting Then
            If ReferenceArticle.IdExists(Me.Organisme, Me.Categorie, Me) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleUidExists, "Le code '{0}' n'est pas valide car il est déjà utilisé dans un autre type de tarif !", _IDReference)
                e.Validated = False
                Return
            End If
        End If

        ' The external code is checked only when one is set. The accounting must resolve, its
        ' options must define a prefix, and the code must start with that prefix ignoring case:
        ' prefix "AB" accepts "ab123" and rejects "X123". Finally, the procedure must find no
        ' existing use of the code.
        If Not String.IsNullOrEmpty(_CodeExterne) Then
            Dim compta As Lordaren.InterServices.Objets.Comptabilite = Me.Comptabilite

            If compta Is Nothing Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Impossible de déterminer la comptabilité utilisée pour cette référence !", _CodeExterne)
                e.Validated = False
                Return
            End If

            ' Options are taken at the accounting's own start date, not at today's date.
            Dim optionCompta As Lordaren.InterServices.Objets.OptionsComptabilite = compta.GetOptions(compta.DateDebutValidite)

            If String.IsNullOrEmpty(optionCompta.OctagriPrefixeCodeExterne) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Aucun préfixe de code externe n'est défini pour la comptabilité rattachée à cette référence ({0}) !", compta.IdComptabilite)
                e.Validated = False
                Return
            End If

            If Not _CodeExterne.StartsWith(optionCompta.OctagriPrefixeCodeExterne, StringComparison.OrdinalIgnoreCase) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieNonValide, "Le code externe '{0}' n'est pas valide car il devrait commencer par '{1}' !", _CodeExterne, optionCompta.OctagriPrefixeCodeExterne)
                e.Validated = False
                Return
            End If

            ' This reference is passed so that the procedure also receives its organisme, category
            ' and ID alongside the code.
            If ReferenceArticle.IdExists(Me._CodeExterne, Me) Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleUidExists, "Le code externe '{0}' n'est pas valide car il est déjà utilisé dans un autre type de tarif !", _CodeExterne)
                e.Validated = False
                Return
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Deletion is refused with a critical message whenever EstUtilise reports linked pricing;
    ''' otherwise the base deletion runs and its result is returned.
    ''' </summary>
    Public Overrides Function Delete() As Boolean
        If EstUtilise Then
            'Suppression impossible
            GallaTor.UI.Core.UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le type d'article '{0}' ne peut être supprimé car il y a des tarifications rattachés !", _IDReference)
            Return False
        Else
            Return MyBase.Delete()
        End If
    End Function

#Region "ICollectionnable"
    ''' <summary>
    ''' The business identity is the trimmed ID alone, without organisme or category.
    ''' </summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
        Get
            Return IdReference
        End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Référence d'un article"
        End Get
    End Property
#End Region

#Region "Data"
    ''' <summary>
    ''' The getter trims but the setter stores the raw value. Equality is checked against the raw
    ''' field, so setting "A1 " over "A1" raises change notifications even though the getter returns
    ''' "A1" both times.
    ''' </summary>
    Public Property IdReference As String
        Get
            If String.IsNullOrEmpty(_IDReference) Then
                Return String.Empty
            Else
                Return _IDReference.Trim
            End If
        End Get
        Set(value As String)
            If Object.Equals(_IDReference, value) Then Exit Property

            OnPropertyChanging("IdReference")
            _IDReference = value
            OnPropertyChanged("IdReference")
        End Set
    End Property

    ''' <summary>
    ''' The getter resolves the category on each call from the organisme and the raw code. The
    ''' setter clears the code when given Nothing. A category from another organisme first moves
    ''' this reference to that organisme, before the equality check, so the move happens even when
    ''' the code itself is unchanged.
    ''' </summary>
    Public Property Categorie As CategorieArticle
        Get
            Return CategorieArticle.GetCategorieArticle(Me.Organisme, _CdCategorie)
        End Get
        Set(value As CategorieArticle)
            Dim cAsso As String
            If value Is Nothing Then
                cAsso = String.Empty
            Else
                If value.CodeOrganisme <> CodeOrganisme Then
                    MyBase.CodeOrganisme = value.CodeOrganisme
                End If
                cAsso = value.IdCategorie
            End If

            If Object.Equals(_CdCategorie, cAsso) Then Exit Property

            ' Both names are notified because CodeCategorie is derived from the same field.
            OnPropertyChanging("Categorie", "CodeCategorie")
            _CdCategorie = cAsso
            OnPropertyChanged("Categorie", "CodeCategorie")
        End Set
    End Property

    Public ReadOnly Property CodeCategorie As String
        Get
            If String.IsNullOrEmpty(_CdCategorie) Then
                Return String.Empty
            Else
                Return _CdCategorie.Trim
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base property to expose it read-only through this type; the internal code still
    ''' changes the organisme through MyBase.
    ''' </summary>
    Public ReadOnly Shadows Property Organisme As Lordaren.InterServices.Objets.Organisme
        Get
            Return MyBase.Organisme
        End Get
    End Property

    Public ReadOnly Shadows Property CodeOrganisme As String
        Get
            Return MyBase.CodeOrganisme
        End Get
    End Property

    Public Property LibelleReference As String
        Get
            Return _LibReference
        End Get
        Set(value As String)
            If Object.Equals(_LibReference, value) Then Exit Property

            OnPropertyChanging("LibelleReference")
            _LibReference = value
            OnPropertyChanged("LibelleReference")
        End Set
    End Property

    Public Property ReferenceFournisseur As String
        Get
            Return _RefFournisseur
        End Get
        Set(value As String)
            If Object.Equals(_RefFournisseur, value) Then Exit Property

            OnPropertyChanging("ReferenceFournisseur")
            _RefFournisseur = value
            OnPropertyChanged("ReferenceFournisseur")
        End Set
    End Property

    Public Property TypeSpecial As String
        Get
            Return _TypeSpecial
        End Get
        Set(value As String)
            If Object.Equals(_TypeSpecial, value) Then Exit Property

            OnPropertyChanging("TypeSpecial")
            _TypeSpecial = value
            OnPropertyChanged("TypeSpecial")
        End Set
    End Property

    Public Property EstArticleCotisation As Boolean
        Get
            Return _EstArticleCotisation
        End Get
        Set(value As Boolean)
            If Object.Equals(_EstArticleCotisation, value) Then Exit Property

            OnPropertyChanging("EstArticleCotisation")
            _EstArticleCotisation = value
            OnPropertyChanged("EstArticleCotisation")
        End Set
    End Property

    ''' <summary>
    ''' Resolved by code on each access, so it reflects the current _CdOffreService.
    ''' </summary>
    Public ReadOnly Property OffreService As OffreService
        Get
            Return Facturation.Objets.OffreService.GetOffreService(_CdOffreService)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when the code does not resolve to an offer, including code 0 when no
    ''' offer has it.
    ''' </summary>
    Public ReadOnly Property OffreServiceIntitule As String
        Get
            Dim objOffre = Me.OffreService
            If objOffre IsNot Nothing Then
                Return objOffre.Intitule
            End If

            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Unknown codes are replaced by 0 before the comparison. For example, setting 999 when no
    ''' offer 999 exists stores 0; if the previous code was 5, all three dependent properties are
    ''' notified.
    ''' </summary>
    Public Property CodeOffreService As Integer
        Get
            Return _CdOffreService
        End Get
        Set(value As Integer)
            If Not Facturation.Objets.OffreService.OffreServiceExists(value) Then value = 0

            If Object.Equals(_CdOffreService, value) Then Exit Property

            OnPropertyChanging("OffreService", "CodeOffreService", "OffreServiceIntitule")
            _CdOffreService = value
            OnPropertyChanged("OffreService", "CodeOffreService", "OffreServiceIntitule")
        End Set
    End Property

    Public Property CodeExterne As String
        Get
            Return _CodeExterne
        End Get
        Set(value As String)
            If Object.Equals(_CodeExterne, value) Then Exit Property

            OnPropertyChanging("CodeExterne")
            _CodeExterne = value
            OnPropertyChanged("CodeExterne")
        End Set
    End Property

    ''' <summary>
    ''' True only when the ID is not blank, the category resolves and the usage procedure returns a
    ''' positive count; Delete relies on it.
    ''' </summary>
    Public ReadOnly Property EstUtilise As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Me._IDReference) And Me.Categorie IsNot Nothing AndAlso ReferenceArticle.IsUsed(Me.Organisme, Me.Categorie, Me)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' A tarif counts as active when TarifArticle.Load finds one for this reference at today's
    ''' date.
    ''' </summary>
    Public ReadOnly Property PossedeTarifActif As Boolean
        Get
            Return TarifArticle.Load(GallaTor.TimeDateHelpers.DateOnlyHelper.Now(), Me) IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Loads the tarif that was valid three months ago and extends it only if it is the last one in
    ''' its category. The new tarif starts on the first day of the year after the old tarif's start
    ''' year, which need not be the next calendar year. Returns False when any step refuses.
    ''' </summary>
    Public Function ReconduireTarifAnneeSuivante() As Boolean
        Dim oldTarif As TarifArticle = TarifArticle.Load(DateOnly.FromDateTime(Date.Now.AddMonths(-3)), Me)

        If oldTarif Is Nothing Then Return False

        If Not oldTarif.EstDernierDansCategorie Then Return False

        Dim colTarif As TarifArticleCollection = TarifArticleCollection.NewInstance()
        Dim anneeTarif As GallaTor.Objets.References.Annee = New GallaTor.Objets.References.Annee(oldTarif.DateDebutValidite)

        ' An open-ended old tarif is closed on the last day of its start year and saved with the
        ' new one; an already closed tarif is left out of the save.
        If oldTarif.DateFinValidite = Nothing Then
            oldTarif.DateFinValidite = DateOnly.FromDateTime(anneeTarif.DernierJour)
            colTarif.Add(oldTarif)
        End If

        Dim newDeb As DateOnly = DateOnly.FromDateTime((anneeTarif + 1).PremierJour)

        Dim cBudgetTarif As CompteBudgetaire
        Dim cAnalytTarif As CompteAnalytique
        Dim tvaTarif As SecteurTva

        ' The budget account, analytic account and VAT sector must each still be valid on the new
        ' start date. Any failure returns before saving, so the old tarif's new end date then
        ' exists only in memory.
        If oldTarif.CompteBudgetaire.IsValidForDate(newDeb) Then
            cBudgetTarif = oldTarif.CompteBudgetaire
        Else
            Return False
        End If

        If oldTarif.CompteAnalytique.IsValidForDate(newDeb) Then
            cAnalytTarif = oldTarif.CompteAnalytique
        Else
            Return False
        End If

        If oldTarif.Tva.IsValidForDate(newDeb) Then
            tvaTarif = oldTarif.Tva
        Else
            Return False
        End If

        ' The new tarif copies the amount, label, discount flag, accounts, VAT and billing rhythm
        ' from the old one, takes its keys from this reference and is left open-ended.
        Dim nTarif As New TarifArticle
        With nTarif
            .CodeOrganisme = Me.CodeOrganisme
            .CodeReference = Me.IdReference
            .CodeCategorie = Me.CodeCategorie
            .Libelle = oldTarif.Libelle
            .MontantUnitHT = oldTarif.MontantUnitHT
            .DateDebutValidite = newDeb
            .DateFinValidite = Nothing
            .Remisable = oldTarif.Remisable
            .CodeCompteBudgetaire = cBudgetTarif.IdCompteBudgetaire
            .CodeCompteAnalytique = cAnalytTarif.IdCompteAnalytique
            .CodeIdSecteurTva = tvaTarif.IdSecteurTva
            .RythmeFacturation = oldTarif.RythmeFacturation
        End With

        colTarif.Add(nTarif)

        ' Both tarifs are saved together in one collection save, whose result is returned.
        If Not colTarif.SaveToDatabase Then
            Return False
        Else
            Return True
        End If

    End Function

#Region "Accesseurs aux données en base"
    ''' <summary>
    ''' Each call creates a fresh worker and calls the read procedure with the three keys; Load
    ''' treats Nothing as not found.
    ''' </summary>
    Private Shared Function ReadData(sIdReference As String, cdCategorie As String, cdOrganisme As String) As DataRow
        Dim dbWorker = DirectCast(Lordaren.Data.NewInterServicesDataWorker.NewInstance(), GallaTor.Data.SqlServer.SqlServerWorker)

        Dim pIdReference As New SqlClient.SqlParameter("@IdReference", sIdReference)
        Dim pCdCategorie As New SqlClient.SqlParameter("@CdCategorie", cdCategorie)
        Dim pCdOrganisme As New SqlClient.SqlParameter("@CdOrganisme", cdOrganisme)

        Return dbWorker.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_REFERENCE_ARTICLES", pIdReference, pCdCategorie, pCdOrganisme)
    End Function

    ''' <summary>
    ''' Builds an entity from the row at position 1, or returns Nothing when no row matches. The
    ''' only caller here is UpdateDictionary.
    ''' </summary>
    Private Shared Function Load(sIdReference As String, cdCategorie As String, cdOrganisme As String) As ReferenceArticle
        Dim dRow As DataRow = ReadData(sIdReference, cdCategorie, cdOrganisme)
        If dRow IsNot Nothing Then
            Return New ReferenceArticle(dRow, 1)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function IsUsed(orga As InterServices.Objets.Organisme, cat As CategorieArticle, ref As ReferenceArticle) As Boolean
        If orga Is Nothing Then Throw New ArgumentNullException("orga")
        If cat Is Nothing Then Throw New ArgumentNullException("cat")
        If ref Is Nothing Then Throw New ArgumentNullException("ref")

        Dim dbWorker = DirectCast(Lordaren.Data.NewInterServicesDataWorker.NewInstance(), GallaTor.Data.SqlServer.SqlServerWorker)

        Dim pCodeOrga As New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme)
        Dim pCodeCat As New SqlClient.SqlParameter("@CdCategorie", cat.IdCategorie)
        Dim pIdRef As New SqlClient.SqlParameter("@CdReference", ref.IdReference)

        Dim resultat As Integer
        resultat = CInt(dbWorker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getused_FAC_REFERENCE_ARTICLES", pCodeOrga, pCodeCat, pIdRef))
        Return (resultat > 0)
    End Function

    ''' <summary>
    ''' Returns True when the procedure counts at least one row for the organisme, category and
    ''' trimmed ID.
    ''' </summary>
    Public Shared Function IdExists(orga As InterServices.Objets.Organisme, cat As CategorieArticle, ref As ReferenceArticle) As Boolean
        If orga Is Nothing Then Throw New ArgumentNullException("orga")
        If cat Is Nothing Then Throw New ArgumentNullException("cat")
        If ref Is Nothing Then Throw New ArgumentNullException("ref")

        Dim dbWorker = DirectCast(Lordaren.Data.NewInterServicesDataWorker.NewInstance(), GallaTor.Data.SqlServer.SqlServerWorker)

        Dim pCodeOrga As New SqlClient.SqlParameter("@CdOrganisme", orga.IdOrganisme)
        Dim pCodeCat As New SqlClient.SqlParameter("@CdCategorie", cat.IdCategorie)
        Dim pIdRef As New SqlClient.SqlParameter("@IdReference", ref.IdReference)

        Dim resultat As Integer
        resultat = CInt(dbWorker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_REFERENCE_ARTICLES", pCodeOrga, pCodeCat, pIdRef))
        Return (resultat > 0)
    End Function

    ''' <summary>
    ''' Counts uses of an external code, also passing the current reference's organisme, category
    ''' and ID to the procedure.
    ''' </summary>
    Public Shared Function IdExists(codeExt As String, curRef As ReferenceArticle) As Boolean
        If curRef Is Nothing Then Throw New ArgumentNullException("curRef")

        Dim dbWorker = DirectCast(Lordaren.Data.NewInterServicesDataWorker.NewInstance(), GallaTor.Data.SqlServer.SqlServerWorker)

        Dim pCodeExt As New SqlClient.SqlParameter("@CodeExterne", codeExt)
        Dim pCodeOrga As New SqlClient.SqlParameter("@CdOrganisme", curRef.CodeOrganisme)
        Dim pCodeCat As New SqlClient.SqlParameter("@CdCategorie", curRef.CodeCategorie)
        Dim pIdRef As New SqlClient.SqlParameter("@IdReference", curRef.IdReference)

        Dim resultat As Integer
        resultat = CInt(dbWorker.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_REFERENCE_ARTICLES_CodeExterne", pCodeExt, pCodeOrga, pCodeCat, pIdRef))
        Return (resultat > 0)
    End Function
#End Region

#Region "Dictionnaire"
    ''' <summary>
    ''' Dictionary subclass made serializable, with the deserialization constructor the formatter
    ''' pattern requires.
    ''' </summary>
    <Serializable()> _
    Private NotInheritable Class ReferenceArticleDictionary
        Inherits Dictionary(Of String, ReferenceArticle)

        Public Sub New()
            MyBase.New()
        End Sub

        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

    End Class

    ''' <summary>
    ''' Shared across all instances and created lazily; after ResetDictionary clears it, the next
    ''' access starts again with an empty dictionary.
    ''' </summary>
    Private Shared _DicRef As ReferenceArticleDictionary
    Private Shared ReadOnly Property Dictionary As ReferenceArticleDictionary
        Get
            If _DicRef Is Nothing Then _DicRef = New ReferenceArticleDictionary
            Return _DicRef
        End Get
    End Property

    ''' <summary>
    ''' An empty ID returns Nothing without touching the database. On a hit, the cached instance
    ''' itself is returned, shared by all callers. On a miss the reference is loaded and cached; a
    ''' reference that is not found is not cached, so each later miss queries again.
    ''' </summary>
    Public Shared Function GetReferenceArticle(cat As CategorieArticle, sIdReference As String) As ReferenceArticle
        If cat Is Nothing Then Throw New ArgumentNullException("cat")

        If String.IsNullOrEmpty(sIdReference) Then
            Return Nothing
        End If

        Dim tkey As String = BuildKey(cat, sIdReference)
        Dim ref As ReferenceArticle = Nothing
        If Dictionary.TryGetValue(tkey, ref) Then
            Return ref
        Else
            UpdateDictionary(cat, sIdReference, tkey)
            If Dictionary.TryGetValue(tkey, ref) Then
                Return ref
            Else
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Same lookup path as GetReferenceArticle, so a positive answer also leaves the loaded
    ''' reference in the cache.
    ''' </summary>
    Public Shared Function ReferenceArticleExists(cat As CategorieArticle, sIdReference As String) As Boolean
        If cat Is Nothing Then Throw New ArgumentNullException("cat")

        If String.IsNullOrEmpty(sIdReference) Then
            Return False
        End If

        Dim tkey As String = BuildKey(cat, sIdReference)

        If Dictionary.ContainsKey(tkey) Then
            Return True
        Else
            UpdateDictionary(cat, sIdReference, tkey)
            Return Dictionary.ContainsKey(tkey)
        End If
    End Function

    ''' <summary>
    ''' Add throws if the key is already present; both callers call this only after a miss on the
    ''' same key.
    ''' </summary>
    Private Shared Sub UpdateDictionary(cat As CategorieArticle, sIdReference As String, tkey As String)
        Dim ref As ReferenceArticle = Load(sIdReference, cat.IdCategorie, cat.CodeOrganisme)
        If ref IsNot Nothing Then Dictionary.Add(tkey, ref)
    End Sub

    ''' <summary>
    ''' Only the ID is trimmed: organisme "ORG01", category "CAT" and ID " R1 " give "ORG01ΔCATΔR1".
    ''' The separator keeps the three parts apart, so a save's eviction key matches a key built from
    ''' an untrimmed ID.
    ''' </summary>
    Private Shared Function BuildKey(cat As CategorieArticle, sIdReference As String) As String
        Return cat.CodeOrganisme & "Δ" & cat.IdCategorie & "Δ" & sIdReference.Trim
    End Function

    ''' <summary>
    ''' Drops every cached reference at once.
    ''' </summary>
    Public Shared Sub ResetDictionary()
        _DicRef = Nothing
    End Sub

    ''' <summary>
    ''' Evicts a single entry and does nothing when no cache exists yet or the ID is empty. The
    ''' null-category check comes after the cache check, so a missing category is tolerated when
    ''' nothing is cached.
    ''' </summary>
    Private Shared Sub ResetDictionary(cat As CategorieArticle, sIdReference As String)
        If _DicRef Is Nothing Then Return
        If cat Is Nothing Then Throw New ArgumentNullException("cat")
        If String.IsNullOrEmpty(sIdReference) Then Return

        Dim tkey As String = BuildKey(cat, sIdReference)

        _DicRef.Remove(tkey)
    End Sub
#End Region

End Class
End Namespace
