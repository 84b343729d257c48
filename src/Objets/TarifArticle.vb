' Holds one price of an article reference, with its validity period, accounting codes, VAT sector
' and billing rhythm, and loads, validates, saves and caches it through stored procedures. A row
' read by ReadData or by the date-based Load fills the fields through FillEntityFromDataRow. The
' setters raise change notifications for the property and for each property derived from it.
' OnValidating must pass before a save, and a successful save clears the shared id cache so that
' GetTarifArticle reads the row again. Rank, previous amount and the outside products are not
' stored: they are worked out on access or loaded lazily, and the lazy results travel with the
' object through the custom serializer.
Imports Lordaren.ComptaMuse.Objets
Imports Lordaren.Core.Data
Imports Lordaren.Core.Objets
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.Octagri
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Serialization
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Microsoft.Data.SqlClient
Imports System.Runtime.Serialization
Imports System.Security

Namespace Objets

  ''' <summary>
  ''' Représente un tarif d'un article
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class TarifArticle
    Inherits BaseLordarenUpdatableDataEntity
    Implements ICopyable(Of TarifArticle)
    Implements IComparable(Of TarifArticle)

#Region "Champs privés"

    Private _Libelle As String = String.Empty
    Private _MontantUnitHT As Decimal ' DECIMAL NOT NULL,
    Private _DtDebValidite As DateOnly = DateOnly.MinValue ' DATETIME NOT NULL, -- Date de début de validité du nouveau tarif par organisme
    ''' <summary>
    ''' DateOnly.MinValue stands for "no end date". Validation, EstAncienTarif and LoadProduitMuse
    ''' all treat it as an open-ended period.
    ''' </summary>
    Private _DtFinValidite As DateOnly = DateOnly.MinValue ' DATETIME NULL, -- Date de fin de validité du nouveau tarif par organisme
    Private _CdCategorie As String = String.Empty
    Private _CdReference As String = String.Empty
    Private _Remisable As Boolean = False
    ''' <summary>
    ''' Zero means no budget or analytic account. NULL columns are read as 0, and the code setters
    ''' store 0 for a code that does not exist.
    ''' </summary>
    Private _CdCompteBudgetaire As Integer = 0
    Private _CdCompteAnalytique As Integer = 0
    ''' <summary>
    ''' Zero means no VAT sector, and OnValidating refuses a save while it stays 0.
    ''' </summary>
    Private _CdSecteurTva As Integer = 0
    Private _IdentifiantTechnique As String = String.Empty ' : Identifiant de la référence chez le provider externe
    Private _RythmeFacturation As String = String.Empty ' : Code du rythme de facturation (ref 57)
    ''' <summary>
    ''' Rank, previous amount and tariff count are never read from the database. MajRangOldMontant
    ''' recomputes all three each time Rang or LastMontantHT is read.
    ''' </summary>
    Private _Rang As Integer = 0
    Private _OldMontantHT As Decimal = 0
    Private _NbTarifs As Integer = 0

    ''' <summary>
    ''' Lazily loaded products. Each flag separates "not yet loaded" from "loaded and found
    ''' nothing", so a missing product is not looked up again.
    ''' </summary>
    Private _ProdtOctagri As Octagri.Objets.Produit = Nothing
    Private _LoadedProdOctagri As Boolean = False
    Private _ProdMuse As ComptaMuse.Objets.ProduitMuse = Nothing
    Private _LoadedProdMuse As Boolean = False

#End Region

#Region "Constructeurs"

    ''' <summary>
    ''' Constructor for a new tariff; the base is given every entity right (creation, modification,
    ''' consultation, deletion).
    ''' </summary>
    Public Sub New()
      MyBase.New(RegleAutorisationEntite.CreationAutorisee,
                 RegleAutorisationEntite.ModificationAutorisee,
                 RegleAutorisationEntite.ConsultationAutorisee,
                 RegleAutorisationEntite.SuppressionAutorisee)
    End Sub

    ''' <summary>
    ''' Called by the Load functions with a row position of 1.
    ''' </summary>
    Private Sub New(dRow As DataRow, rowPosition As Integer)
      MyBase.New(RegleAutorisationEntite.CreationAutorisee,
                 RegleAutorisationEntite.ModificationAutorisee,
                 RegleAutorisationEntite.ConsultationAutorisee,
                 RegleAutorisationEntite.SuppressionAutorisee, dRow, rowPosition)
      ' The field initialisers run after the base constructor has read the row: it is read again here.
      FillEntityFromDataRow(dRow, rowPosition)
    End Sub

#End Region

#Region "Sérialisation"

    ''' <summary>
    ''' Deserialization constructor required by the Serializable attribute; it only hands over to
    ''' the base.
    ''' </summary>
    Private Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    <SecurityCritical()>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Writes the base data first, then every field in a fixed order. InternalDeserializeOwnedData
    ''' must read them back in exactly the same order and types, so a field added here must be added
    ''' there at the same position.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
      ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

      MyBase.InternalSerializeOwnedData(writer, context)
      writer.WriteOptimized(_Libelle)
      writer.WriteOptimized(_MontantUnitHT)
      writer.WriteOptimized(_DtDebValidite)
      writer.WriteOptimized(_DtFinValidite)
      writer.WriteOptimized(_CdCategorie)
      writer.WriteOptimized(_CdReference)
      ' The Booleans are written plain, not optimized, and are read back with ReadBoolean.
      writer.Write(_Remisable)
      writer.WriteOptimized(_CdCompteBudgetaire)
      writer.WriteOptimized(_CdCompteAnalytique)
      writer.WriteOptimized(_CdSecteurTva)
      writer.WriteOptimized(_IdentifiantTechnique)
      writer.WriteOptimized(_RythmeFacturation)
      writer.WriteOptimized(_Rang)
      writer.WriteOptimized(_OldMontantHT)
      writer.WriteOptimized(_NbTarifs)
      ' The cached products and their flags are serialized too, so a deserialized copy does not
      ' query the outside sources again.
      writer.WriteObject(_ProdtOctagri)
      writer.Write(_LoadedProdOctagri)
      writer.WriteObject(_ProdMuse)
      writer.Write(_LoadedProdMuse)
    End Sub
    ''' <summary>
    ''' Mirror of InternalSerializeOwnedData: it reads the base data first, then each field in the
    ''' order it was written.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
      ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        _Libelle = .ReadOptimizedString()
        _MontantUnitHT = .ReadOptimizedDecimal()
        _DtDebValidite = .ReadOptimizedDateOnly()
        _DtFinValidite = .ReadOptimizedDateOnly()
        _CdCategorie = .ReadOptimizedString()
        _CdReference = .ReadOptimizedString()
        _Remisable = .ReadBoolean()
        _CdCompteBudgetaire = .ReadOptimizedInt32()
        _CdCompteAnalytique = .ReadOptimizedInt32()
        _CdSecteurTva = .ReadOptimizedInt32()
        _IdentifiantTechnique = .ReadOptimizedString()
        _RythmeFacturation = .ReadOptimizedString()
        _Rang = .ReadOptimizedInt32()
        _OldMontantHT = .ReadOptimizedDecimal()
        _NbTarifs = .ReadOptimizedInt32()
        _ProdtOctagri = CType(.ReadObject(), Octagri.Objets.Produit)
        _LoadedProdOctagri = .ReadBoolean()
        _ProdMuse = CType(.ReadObject(), ComptaMuse.Objets.ProduitMuse)
        _LoadedProdMuse = .ReadBoolean()
      End With
    End Sub

#End Region

#Region "Méthodes publiques"

    ''' <summary>
    ''' Relies on the base CopyCore and casts the result back to this type.
    ''' </summary>
    Public Function Copy() As TarifArticle Implements ICopyable(Of TarifArticle).Copy
      Copy = CType(CopyCore(), TarifArticle)
    End Function

    ''' <summary>
    ''' Orders by database id only, not by validity date.
    ''' </summary>
    Public Function CompareTo(other As TarifArticle) As Integer Implements IComparable(Of TarifArticle).CompareTo
      ArgumentNullException.ThrowIfNull(other, NameOf(other))

      CompareTo = Me.IdTarifArticle.CompareTo(other.IdTarifArticle)
    End Function
    ''' <summary>
    ''' Identity is the database id alone: two tariffs with the same id are equal even when their
    ''' other fields differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
      Dim trfArt As TarifArticle = TryCast(obj, TarifArticle)
      Equals = If(trfArt Is Nothing, False, Me.IdTarifArticle = trfArt.IdTarifArticle)
    End Function
    ''' <summary>
    ''' Kept in line with Equals so that tariffs behave consistently as dictionary keys and in sets.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return Me.IdTarifArticle.GetHashCode
    End Function

    ''' <summary>
    ''' Reloading goes through the same stored procedure as the private Load by id.
    ''' </summary>
    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        Return ReadData(Me.IdTarifArticle)
      End Get
    End Property

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        ' A new worker instance is returned on each access.
        Return Data.NewInterServicesDataWorker.NewInstance
      End Get
    End Property

    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

      ' The key and the organisation go through the base rather than through private fields.
      MyBase.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IDTarifArticle")))
      Me.CodeOrganisme = dRow("CdOrganisme").ToString
      Me._Libelle = dRow("Libelle").ToString
      Me._MontantUnitHT = CDec(dRow("MontantUnitHT"))
      Me._DtDebValidite = DateOnlyHelper.FromDB(dRow, "DtDebValidite")
      Me._DtFinValidite = DateOnlyHelper.FromDB(dRow, "DtFinValidite")
      Me._CdCategorie = dRow("CdCategorie").ToString
      Me._CdReference = dRow("CdReference").ToString
      Me._Remisable = CBool(dRow("Remisable"))
      ' NULL account columns become 0, which is the same "no account" value the code setters use.
      Me._CdCompteBudgetaire = If(dRow.IsNull("CdCompteBudgetaire"), 0, CInt(dRow("CdCompteBudgetaire")))
      Me._CdCompteAnalytique = If(dRow.IsNull("CdCompteAnalytique"), 0, CInt(dRow("CdCompteAnalytique")))
      Me._CdSecteurTva = CInt(dRow("CdSecteurTva"))
      Me._IdentifiantTechnique = If(dRow.IsNull("IdentifiantTechnique"), String.Empty, dRow("IdentifiantTechnique").ToString)
      Me._RythmeFacturation = dRow("RythmeFacturation").ToString

      ' Clearing the lazy products and their flags makes the next access fetch them again for the
      ' reloaded identifier and dates.
      Me._ProdtOctagri = Nothing
      Me._LoadedProdOctagri = False
      Me._ProdMuse = Nothing
      Me._LoadedProdMuse = False
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_TARIF_ARTICLE",
            New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New SqlParameter("@IDTarifArticle", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New SqlParameter("@CdOrganisme", SqlDbType.VarChar) With {.Value = FillParameter(CodeOrganisme)},
            New SqlParameter("@Libelle", SqlDbType.VarChar) With {.Value = FillParameter(_Libelle)},
            New SqlParameter("@MontantUnitHT", SqlDbType.Decimal) With {.Value = FillParameter(_MontantUnitHT)},
            New SqlParameter("@DtDebValidite", SqlDbType.Date) With {.Value = FillParameter(_DtDebValidite)},
            New SqlParameter("@DtFinValidite", SqlDbType.Date) With {.Value = FillParameter(_DtFinValidite)},
            New SqlParameter("@CdCategorie", SqlDbType.VarChar) With {.Value = FillParameter(_CdCategorie)},
            New SqlParameter("@CdReference", SqlDbType.VarChar) With {.Value = FillParameter(_CdReference)},
            New SqlParameter("@Remisable", SqlDbType.Bit) With {.Value = FillParameter(_Remisable)},
            New SqlParameter("@CdCompteBudgetaire", SqlDbType.Int) With {.Value = FillParameter(_CdCompteBudgetaire)},
            New SqlParameter("@CdCompteAnalytique", SqlDbType.Int) With {.Value = FillParameter(_CdCompteAnalytique)},
            New SqlParameter("@CdSecteurTva", SqlDbType.Int) With {.Value = FillParameter(_CdSecteurTva)},
            New SqlParameter("@IdentifiantTechnique", SqlDbType.VarChar) With {.Value = FillParameter(_IdentifiantTechnique)},
            New SqlParameter("@RythmeFacturation", SqlDbType.VarChar) With {.Value = FillParameter(_RythmeFacturation)})
        Dim saved As Boolean = ProcessEntityWithUpdateResults(queryResult)
        ' Once saved, the shared cache drops this entry: the next lookup reads the row again.
        If saved Then
            ResetDictionary()
        End If
        Return saved
    End Function

    ''' <summary>
    ''' Checks run in a fixed order. The required-field and date-order checks stop at the first
    ''' failure, so only one warning is shown for them. The three activity checks on VAT sector and
    ''' accounts do not exit, so several warnings can appear together. The overlap and invoice
    ''' checks then query the database even when an activity check has already failed.
    ''' </summary>
    Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
      ArgumentNullException.ThrowIfNull(e, NameOf(e))

      ' The base validation runs first, and its outcome in e is not checked before these rules are
      ' applied.
      MyBase.OnValidating(e)
      If String.IsNullOrEmpty(Me.CodeOrganisme) Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le code organisme propiétaire de ce tarif est obligatoire !")
        e.Validated = False
        Exit Sub
      End If
      If String.IsNullOrEmpty(Me._CdReference) Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le code reférence de ce tarif est obligatoire !")
        e.Validated = False
        Exit Sub
      End If
      If Me._CdSecteurTva = 0 Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le secteur TVA est obligatoire !")
        e.Validated = False
        Exit Sub
      End If
      If String.IsNullOrEmpty(Me._Libelle) Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le libellé de ce tarif est obligatoire !")
        e.Validated = False
        Exit Sub
      End If
      ' MinValue is the unset value of the start date, so a tariff cannot be saved without one.
      If Me._DtDebValidite = DateOnly.MinValue Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "La date de début de validité de ce tarif est obligatoire !")
        e.Validated = False
        Exit Sub
      End If
      ' The end date is optional, but when set it must be strictly later than the start. A tariff
      ' whose end equals its start is refused.
      If Me._DtFinValidite <> DateOnly.MinValue AndAlso Me._DtFinValidite <= Me._DtDebValidite Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "La date de fin de validité de ce tarif ne peut être inférieure ou égale à la date de début de validité !")
        e.Validated = False
        Exit Sub
      End If
      If String.IsNullOrEmpty(Me._RythmeFacturation) Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieIncomplete, "Le rythme de facturation de ce tarif est obligatoire !")
        e.Validated = False
        Exit Sub
      End If

      ' A sector is refused when it starts after the tariff's start, or when it has an end date
      ' earlier than the tariff's start. Only the tariff's start date is compared, not its end.
      If Me._CdSecteurTva > 0 Then
        Dim refSecteurTva As SecteurTva = SecteurTva.GetSecteurTva(Me._CdSecteurTva)
        If refSecteurTva.DateDebutValidite > Me._DtDebValidite _
        Or (refSecteurTva.DateFinValidite <> DateOnly.MinValue And refSecteurTva.DateFinValidite < Me._DtDebValidite) _
       Then
          UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Le secteur TVA '{0}' n'est pas actif à la date du {1} et ne peut par conséquent pas être affecté à ce tarif !", refSecteurTva.LibelleComplet, Me._DtDebValidite.ToShortDateString())
          e.Validated = False
        End If
      End If

      ' Same activity rule as for the VAT sector, applied to the budget account obtained through
      ' the CompteBudgetaire property.
      If Me._CdCompteBudgetaire > 0 Then
        Dim refCptBudgetaire As CompteBudgetaire = Me.CompteBudgetaire()
        If refCptBudgetaire.DateDebutValidite > Me._DtDebValidite _
        Or (refCptBudgetaire.DateFinValidite <> DateOnly.MinValue And refCptBudgetaire.DateFinValidite < Me._DtDebValidite) _
       Then
          UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Le compte budgetaire '{0}' n'est pas actif à la date du {1} et ne peut par conséquent pas être affecté à ce tarif !", refCptBudgetaire.LibelleComplet, Me._DtDebValidite.ToShortDateString())
          e.Validated = False
        End If
      End If

      ' Same activity rule again, applied to the analytic account.
      If Me._CdCompteAnalytique > 0 Then
        Dim refCptAnalytique As CompteAnalytique = Me.CompteAnalytique()
        If refCptAnalytique.DateDebutValidite > Me._DtDebValidite _
        Or (refCptAnalytique.DateFinValidite <> DateOnly.MinValue And refCptAnalytique.DateFinValidite < Me._DtDebValidite) _
       Then
          UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "Le compte analytique '{0}' n'est pas actif à la date du {1} et ne peut par conséquent pas être affecté à ce tarif !", refCptAnalytique.LibelleComplet, Me._DtDebValidite.ToShortDateString())
          e.Validated = False
        End If
      End If

      ' The stored procedure is given this tariff's id, period, organisation, category and
      ' reference; any count above zero blocks the save.
      If TarifArticle.EstChevauchement(Me) Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "La période de validité de ce tarif est incompatible avec les autres périodes de ce type de tarif !")
        e.Validated = False
        Exit Sub
      End If

      ' Refused when the stored procedure reports invoices using this tariff that do not fit the
      ' new validity dates.
      If TarifArticle.EstIncoherentDateFacture(Me) Then
        UserMessage.MessageWarning(Me.WarnTitleSaisieNonValide, "La période de validité de ce tarif est incompatible avec des factures utilisant ce tarif !")
        e.Validated = False
        Exit Sub
      End If

    End Sub

    ''' <summary>
    ''' Supprime le tarif
    ''' </summary>
    ''' <returns>Renvois un booléen indiquant si le tarif est correctement supprimé</returns>
    Public Overrides Function Delete() As Boolean
      ' EstUtilise queries the database on every call. The message puts the label in place of {1}
      ' and the id in place of {0}.
      If Me.EstUtilise() Then
        UserMessage.MessageCritical(Me.WarnTitleSuppressionImpossible, "Le tarif '{1} ({0})' ne peut être supprimé car il est utilisé dans des factures !", Me.IdTarifArticle, Me.Libelle)
        Delete = False
      Else
        ' On autorise la suppression des tarifs même utilisés par d'autres objets
        ' que les mises à jour de facture afin de conserver un chainage entre tarifs
        Delete = MyBase.Delete()
      End If
    End Function

#End Region

#Region "Propriétés métier INSTANCE"

    ''' <summary>
    ''' The business identity is the id written as an invariant-culture number string.
    ''' </summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        Return Me.IdTarifArticle.ToNumberInvariantString
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Tarif d'un article"
      End Get
    End Property

    Public ReadOnly Property IdTarifArticle As Integer
      Get
        Return CInt(MyBase.DatabasePrimaryKeyValue)
      End Get
    End Property

    ''' <summary>
    ''' Shadows the base member with this type's own signature; get and set go straight to the base.
    ''' CodeOrganisme below does the same.
    ''' </summary>
    Public Shadows Property Organisme() As InterServices.Objets.Organisme
      Get
        Return MyBase.Organisme
      End Get
      Set(ByVal value As InterServices.Objets.Organisme)
        MyBase.Organisme = value
      End Set
    End Property

    Public Shadows Property CodeOrganisme() As String
      Get
        Return MyBase.CodeOrganisme
      End Get
      Set(value As String)
        MyBase.CodeOrganisme = value
      End Set
    End Property

    Public Property Libelle As String
      Get
        Return Me._Libelle
      End Get
      Set(value As String)
        ' Object.Equals keeps change events from firing when the same value is set again.
        If Not Object.Equals(Me._Libelle, value) Then
          ' LibellePrixHT and LibelleReferencePrixHT are derived from the label, so they are notified with it.
          Me.OnPropertyChanging("Libelle", "LibellePrixHT", "LibelleReferencePrixHT")
          Me._Libelle = value
          Me.OnPropertyChanged("Libelle", "LibellePrixHT", "LibelleReferencePrixHT")
        End If
      End Set
    End Property

    Public Property MontantUnitHT As Decimal
      Get
        Return Me._MontantUnitHT
      End Get
      Set(value As Decimal)
        If Not Object.Equals(Me._MontantUnitHT, value) Then
          ' EstNouveauMontant is notified too, because it compares this amount with the previous
          ' tariff's amount.
          Me.OnPropertyChanging("MontantUnitHT", "LibellePrixHT", "LibelleReferencePrixHT", "EstNouveauMontant")
          Me._MontantUnitHT = value
          Me.OnPropertyChanged("MontantUnitHT", "LibellePrixHT", "LibelleReferencePrixHT", "EstNouveauMontant")
        End If
      End Set
    End Property

    Public ReadOnly Property LibellePrixHT As String
      Get
        ' Empty unless there is both a label and a non-zero amount. Placeholder {1} puts the
        ' trimmed label first, then {0:C2} adds the amount as currency with two decimals.
        Return If(String.IsNullOrEmpty(Me._Libelle) Or Me._MontantUnitHT = 0, String.Empty, "{1} [ {0:C2} ]".ToFormat(Me._MontantUnitHT, Me._Libelle.Trim()))
      End Get
    End Property

    Public ReadOnly Property LibelleReferencePrixHT As String
      Get
        ' Same rule with the category/reference code as a prefix; the result is also empty when
        ' that code is empty.
        Return If(String.IsNullOrEmpty(Me._Libelle) Or Me._MontantUnitHT = 0 Or String.IsNullOrEmpty(Me.CodeCatRefComplet), String.Empty, "{2} : {1} [ {0:C2} ]".ToFormat(Me._MontantUnitHT, Me._Libelle.Trim(), Me.CodeCatRefComplet))
      End Get
    End Property

    Public Property DateDebutValidite As DateOnly
      Get
        Return Me._DtDebValidite
      End Get
      Set(value As DateOnly)
        If Not Object.Equals(Me._DtDebValidite, value) Then
          Me.OnPropertyChanging("DateDebutValidite")
          Me._DtDebValidite = value
          Me.OnPropertyChanged("DateDebutValidite")
        End If
      End Set
    End Property

    Public Property DateFinValidite As DateOnly
      Get
        Return Me._DtFinValidite
      End Get
      Set(value As DateOnly)
        If Not Object.Equals(Me._DtFinValidite, value) Then
          Me.OnPropertyChanging("DateFinValidite")
          Me._DtFinValidite = value
          Me.OnPropertyChanged("DateFinValidite")
        End If
      End Set
    End Property

    Public Property CodeCategorie As String
      Get
        ' The getters trim the stored code and turn Nothing into an empty string, while the
        ' setters store the value untrimmed.
        Return If(String.IsNullOrEmpty(Me._CdCategorie), String.Empty, Me._CdCategorie.Trim)
      End Get
      Set(value As String)
        If Not Object.Equals(Me._CdCategorie, value) Then
          Me.OnPropertyChanging("CodeCategorie", "CodeCatRefComplet", "Categorie", "Reference")
          Me._CdCategorie = value
          Me.OnPropertyChanged("CodeCategorie", "CodeCatRefComplet", "Categorie", "Reference")
        End If
      End Set
    End Property

    Public Property CodeReference As String
      Get
        Return If(String.IsNullOrEmpty(Me._CdReference), String.Empty, Me._CdReference.Trim)
      End Get
      Set(value As String)
        If Not Object.Equals(Me._CdReference, value) Then
          Me.OnPropertyChanging("CodeReference", "CodeCatRefComplet", "Reference")
          Me._CdReference = value
          Me.OnPropertyChanged("CodeReference", "CodeCatRefComplet", "Reference")
        End If
      End Set
    End Property

    Public ReadOnly Property CodeCatRefComplet As String
      Get
        ' The category is padded with underscores to five characters before the reference is
        ' appended. For example, category "AB" and reference "R1" give "AB___R1". A category
        ' longer than five characters is kept whole.
        Return String.Empty & Me._CdCategorie.Trim.PadRight(5, "_"c) & Me._CdReference.Trim
      End Get
    End Property

    Public Property Remisable As Boolean
      Get
        Return Me._Remisable
      End Get
      Set(value As Boolean)
        If Not Object.Equals(Me._Remisable, value) Then
          Me.OnPropertyChanging("Remisable")
          Me._Remisable = value
          Me.OnPropertyChanged("Remisable")
        End If
      End Set
    End Property

    Public ReadOnly Property CompteBudgetaire As CompteBudgetaire
      Get
        ' Looked up on every read, with no copy kept on the instance.
        Return CompteBudgetaire.GetCompteBudgetaire(Me._CdCompteBudgetaire)
      End Get
    End Property
    Public Property CodeCompteBudgetaire As Integer
      Get
        Return Me._CdCompteBudgetaire
      End Get
      Set(value As Integer)
        ' A code that CompteBudgetaireExists rejects is stored as 0, so setting an unknown account
        ' clears it instead of raising an error. Setting 42 when no account 42 exists leaves 0.
        Dim code As Integer = If(CompteBudgetaire.CompteBudgetaireExists(value), value, 0)
        If Not Object.Equals(Me._CdCompteBudgetaire, code) Then
          Me.OnPropertyChanging("CodeCompteBudgetaire", "CompteBudgetaire", "NumeroCompteBudgetaire", "LibelleCompteBudgetaire")
          Me._CdCompteBudgetaire = code
          Me.OnPropertyChanged("CodeCompteBudgetaire", "CompteBudgetaire", "NumeroCompteBudgetaire", "LibelleCompteBudgetaire")
        End If
      End Set
    End Property

    Public ReadOnly Property NumeroCompteBudgetaire As String
      Get
        ' The lookup is done once and reused for the null check; with no account, both text
        ' getters return an empty string.
        Dim cpt As CompteBudgetaire = Me.CompteBudgetaire
        If cpt IsNot Nothing Then
          Return cpt.NumeroCompte
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property LibelleCompteBudgetaire As String
      Get
        Dim cpt As CompteBudgetaire = Me.CompteBudgetaire
        If cpt IsNot Nothing Then
          Return cpt.Libelle
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property CompteAnalytique As CompteAnalytique
      Get
        Return CompteAnalytique.GetCompteAnalytique(Me._CdCompteAnalytique)
      End Get
    End Property
    Public Property CodeCompteAnalytique As Integer
      Get
        Return Me._CdCompteAnalytique
      End Get
      Set(value As Integer)
        ' Same rule as the budget code: a code that does not exist is stored as 0.
        Dim code As Integer = If(CompteAnalytique.CompteAnalytiqueExists(value), value, 0)
        If Not Object.Equals(Me._CdCompteAnalytique, code) Then
          Me.OnPropertyChanging("CodeCompteAnalytique", "CompteAnalytique", "NumeroCompteAnalytique", "LibelleCompteAnalytique")
          Me._CdCompteAnalytique = code
          Me.OnPropertyChanged("CodeCompteAnalytique", "CompteAnalytique", "NumeroCompteAnalytique", "LibelleCompteAnalytique")
        End If
      End Set
    End Property

    Public ReadOnly Property NumeroCompteAnalytique As String
      Get
        Dim cpt As CompteAnalytique = Me.CompteAnalytique
        If cpt IsNot Nothing Then
          Return cpt.NumeroCompte
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property LibelleCompteAnalytique As String
      Get
        Dim cpt As CompteAnalytique = Me.CompteAnalytique
        If cpt IsNot Nothing Then
          Return cpt.Libelle
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property Tva As SecteurTva
      Get
        Return SecteurTva.GetSecteurTva(Me._CdSecteurTva)
      End Get
    End Property
    Public Property CodeIdSecteurTva As Integer
      Get
        Return Me._CdSecteurTva
      End Get
      Set(value As Integer)
        ' A code that does not exist becomes 0, and every VAT property derived from the sector is
        ' notified with it.
        Dim code As Integer = If(SecteurTva.SecteurTvaExists(value), value, 0)
        If Not Object.Equals(Me._CdSecteurTva, code) Then
          Me.OnPropertyChanging("Tva", "CodeIdSecteurTva", "CodeTva", "TypeSecteurTva", "LibelleTva", "LibelleCompletTva", "TauxTva")
          Me._CdSecteurTva = code
          Me.OnPropertyChanged("Tva", "CodeIdSecteurTva", "CodeTva", "TypeSecteurTva", "LibelleTva", "LibelleCompletTva", "TauxTva")
        End If
      End Set
    End Property

    ''' <summary>
    ''' Each VAT getter below falls back to an empty string, or to 0 for the rate, when no sector is
    ''' found.
    ''' </summary>
    Public ReadOnly Property CodeTva As String
      Get
        Dim secteur As SecteurTva = Me.Tva
        If secteur IsNot Nothing Then
          Return secteur.CodeTva
        End If
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property TypeSecteurTva As String
      Get
        Dim secteur As SecteurTva = Me.Tva
        If secteur IsNot Nothing Then
          Return secteur.TypeSecteurTva
        End If
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property LibelleTva As String
      Get
        Dim secteur As SecteurTva = Me.Tva
        If secteur IsNot Nothing Then
          Return secteur.Libelle
        End If
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property LibelleCompletTva As String
      Get
        Dim secteur As SecteurTva = Me.Tva
        If secteur IsNot Nothing Then
          Return secteur.LibelleComplet
        End If
        Return String.Empty
      End Get
    End Property
    Public ReadOnly Property TauxTva As Decimal
      Get
        Dim secteur As SecteurTva = Me.Tva
        If secteur IsNot Nothing Then
          Return secteur.TauxTva
        End If
        Return 0D
      End Get
    End Property

    ''' <summary>
    ''' Identifiant de la référence chez le provider externe
    ''' </summary>
    Public ReadOnly Property IdentifiantTechnique() As String
      Get
        Return Me._IdentifiantTechnique
      End Get
    End Property

    ''' <summary>
    ''' Code du rythme de facturation (ref 57)
    ''' </summary>
    Public Property RythmeFacturation As String
      Get
        Return Me._RythmeFacturation
      End Get
      Set(value As String)
        If Not Object.Equals(Me._RythmeFacturation, value) Then
          Me.OnPropertyChanging("RythmeFacturation", "RythmeFacturationLibelle")
          Me._RythmeFacturation = value
          Me.OnPropertyChanged("RythmeFacturation", "RythmeFacturationLibelle")
        End If
      End Set
    End Property
    Public ReadOnly Property RythmeFacturationLibelle As String
      Get
        ' An empty code gives an empty label. A code missing from the dictionary gives the visible
        ' marker "## ERROR ##" instead of throwing.
        If String.IsNullOrEmpty(Me._RythmeFacturation) Then
          Return String.Empty
        Else
          Dim dicoRythme As RythmeFacturationDictionary = RythmeFacturationDictionary.NewInstance
          Dim rythme As RefFacturationDivers = Nothing
          If dicoRythme.TryGetValue(Me._RythmeFacturation, rythme) Then
            ' On colle au plus près avec les données créées par données externes
            Return rythme.LibRef
          Else
            Return "## ERROR ##"
          End If
        End If
      End Get
    End Property
    Public ReadOnly Property EstUtilise As Boolean
      Get
        ' Not cached: each read runs the usage-count stored procedure.
        Return TarifArticle.IsUsed(Me)
      End Get
    End Property


    Public ReadOnly Property Rang As Integer
      Get
        ' Each read reloads the reference's tariff collection to recompute rank, previous amount
        ' and count.
        Call MajRangOldMontant()
        Return Me._Rang
      End Get
    End Property
    Public ReadOnly Property EstPremierDansCategorie As Boolean
      Get
        ' The rank is 1-based, so the earliest tariff by start date has rank 1. A rank of 0 means
        ' this tariff was not found among them.
        Return (Me.Rang = 1)
      End Get
    End Property

    Public ReadOnly Property EstDernierDansCategorie As Boolean
      Get
        ' Me.Rang is evaluated first, which refreshes _NbTarifs before the comparison. When the
        ' category or reference does not exist, both values are 0 and this returns True.
        Return (Me.Rang = Me._NbTarifs)
      End Get
    End Property


    Public ReadOnly Property Categorie As CategorieArticle
      Get
        Return CategorieArticle.GetCategorieArticle(Me.Organisme, Me.CodeCategorie)
      End Get
    End Property

    Public ReadOnly Property Reference As ReferenceArticle
      Get
        ' When the category is unknown this gives Nothing, and no reference lookup is attempted.
        Dim cat As CategorieArticle = Me.Categorie()
        Return If(cat Is Nothing, Nothing, Facturation.Objets.ReferenceArticle.GetReferenceArticle(cat, Me.CodeReference))
      End Get
    End Property

    Public ReadOnly Property TypeSpecial As String
      Get
        Dim refArticle As ReferenceArticle = Me.Reference()
        Return If(refArticle Is Nothing, String.Empty, refArticle.TypeSpecial)
      End Get
    End Property
    Public ReadOnly Property IsCvo As Boolean
      Get
        ' TypeSpecial is empty when there is no reference, which gives False.
        Return Me.TypeSpecial.StartsWith("CV")
      End Get
    End Property

    Public ReadOnly Property EstNouveauMontant() As Boolean
      Get
        ' For the first tariff the previous amount is 0, so any non-zero amount counts as new.
        Return (Me.LastMontantHT <> Me._MontantUnitHT)
      End Get
    End Property

    Public ReadOnly Property LastMontantHT As Decimal
      Get
        Call MajRangOldMontant()
        Return Me._OldMontantHT
      End Get
    End Property

    Public ReadOnly Property ProdOctagri As Octagri.Objets.Produit
      Get
        ' Loaded at most once per fill or reload, even when the result is Nothing.
        If Not Me._LoadedProdOctagri Then
          Call LoadProduitOctagri()
        End If
        Return Me._ProdtOctagri
      End Get
    End Property

    Public ReadOnly Property ProduitOctagriCodeTva As String
      Get
        If Me.ProdOctagri IsNot Nothing Then
          Return Me.ProdOctagri.CodeTvaLibelle
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property LienHttpOctagri As Uri
      Get
        ' Unlike ProdOctagri, this loads the product on every read and ignores the cached one.
        ' With no identifier, or with no matching product, it returns Nothing.
        If String.IsNullOrEmpty(Me._IdentifiantTechnique) Then
          Return Nothing
        Else
          Dim prod As Octagri.Objets.Produit = Octagri.Objets.Produit.LoadIdentifiantTechnique(Me._IdentifiantTechnique)
          Return If(prod Is Nothing, Nothing, Octagri.OctagriUriBuilder.BuildProductUri(prod.IdProduit))
        End If
      End Get
    End Property

    Public ReadOnly Property ProdMuse As ComptaMuse.Objets.ProduitMuse
      Get
        ' Loaded at most once per fill or reload; the lookup key depends on the end date (see
        ' LoadProduitMuse).
        If Not Me._LoadedProdMuse Then
          Call LoadProduitMuse()
        End If
        Return Me._ProdMuse
      End Get
    End Property

    Public ReadOnly Property ProdMuseRemisable As Boolean
      Get
        ' Only the value "O" counts as discountable; any other value, or no product, gives False.
        Return Me.ProdMuse IsNot Nothing AndAlso Me.ProdMuse.Remisable = "O"
      End Get
    End Property

    Public ReadOnly Property ProdMuseCodeImputation As String
      Get
        If Me.ProdMuse IsNot Nothing Then
          Return Me.ProdMuse.CodeImputation
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property ProdMuseCompteExterne As String
      Get
        If Me.ProdMuse IsNot Nothing Then
          Return Me.ProdMuse.CompteExterne
        End If
        Return String.Empty
      End Get
    End Property

    Public ReadOnly Property ProdMuseSectionAnalytique As String
      Get
        If Me.ProdMuse IsNot Nothing Then
          Return Me.ProdMuse.SectionAnalytique
        End If
        Return String.Empty
      End Get
    End Property

#End Region

#Region "Méthodes privées INSTANCE"

    ''' <summary>
    ''' All three values are reset first, so they stay 0 whenever the category, the reference or
    ''' this tariff cannot be found. Otherwise the reference's tariffs are walked by start date: the
    ''' rank is the 1-based position of the tariff with this id, and the old amount is that of the
    ''' tariff just before it. Example: with amounts 10, 12 and 15 in start order, the second gets
    ''' rank 2, previous amount 10 and count 3; the first gets rank 1 and previous amount 0.
    ''' </summary>
    Private Sub MajRangOldMontant()
      Me._Rang = 0
      Me._OldMontantHT = 0
      Me._NbTarifs = 0
      If Facturation.Objets.CategorieArticle.CategorieArticleExists(Me.Organisme, Me.CodeCategorie) Then
        Dim cat As Facturation.Objets.CategorieArticle = Facturation.Objets.CategorieArticle.GetCategorieArticle(Me.Organisme, Me.CodeCategorie)
        If Facturation.Objets.ReferenceArticle.ReferenceArticleExists(cat, Me.CodeReference) Then
          Dim ref As Facturation.Objets.ReferenceArticle = Facturation.Objets.ReferenceArticle.GetReferenceArticle(cat, Me.CodeReference)
          Dim cltTarif As TarifArticleCollection = TarifArticleCollection.Load(ref)

          Dim i As Integer = 1
          Dim oldMontant As Decimal = 0

          ' The count is set before the search, so it holds the collection size even when this
          ' tariff is not found in it.
          Me._NbTarifs = cltTarif.Count

          ' Pour fiabiliser le calucl de l'ancien montant et gérer le cas des nouveaux tarifs créés 
          ' et non encore validés en base mais prenant en compte tous les autres tarifs
          ' Ce tri est doublé dans le Dat_Tarifs_Articles pour forcer le tri des tarifs non stockés en base
          For Each trf As TarifArticle In cltTarif.OrderBy(Function(t) t.DateDebutValidite)
            If trf.IdTarifArticle = Me.IdTarifArticle Then
              Me._Rang = i
              Me._OldMontantHT = oldMontant
              Exit Sub
            Else
              i += 1
              oldMontant = trf._MontantUnitHT
            End If
          Next

        End If
      End If
    End Sub

    ''' <summary>
    ''' Renvois un booléen indiquant si le montant de ce tarif est différent de
    ''' celui du tarif en vigueur lors de la "dtPieceComptable" pour ce même tarif
    ''' </summary>
    ''' <param name="dtPieceComptable">Date comptable de la pièce à contrôler</param>
    ''' <param name="exerciceComptable">Exercice comptable sur lequel la date est contrôlée</param>
    ''' <returns>Renvois un booléen indiquant si le tarif est un ancien tarif</returns>
    Public Function EstAncienTarif(dtPieceComptable As DateOnly, exerciceComptable As GallaTor.Objets.References.Annee) As Boolean
      ' DateOnly.MinValue is treated as a missing document date.
      If dtPieceComptable = DateOnly.MinValue Then Throw New ArgumentNullException(NameOf(dtPieceComptable))
      ArgumentNullException.ThrowIfNull(exerciceComptable, NameOf(exerciceComptable))
      ' The comparison date is the earlier of the fiscal year's last day and the document date,
      ' and it must not fall before this tariff's start.
      Dim dtMaxValid As DateOnly = DateOnly.FromDateTime(exerciceComptable.DernierJour)
      If dtMaxValid > dtPieceComptable Then dtMaxValid = dtPieceComptable
      If dtMaxValid < Me.DateDebutValidite Then Throw New InvalidOperationException("La date maximum pour déterminer si le tarif est ancien ne peut être inférieure à la date de début de validité du tarif testé.")
      ' Unsaved tariffs and tariffs without an end date never count as old.
      If Me.IdTarifArticle = 0 Then Return False
      If Me._DtFinValidite = DateOnly.MinValue Then Return False
      Dim montantTrouve As Decimal = -1
      Dim ref As ReferenceArticle = Me.Reference()
      If ref Is Nothing Then Return False
      Dim cltTarif As TarifArticleCollection = TarifArticleCollection.Load(ref)
      If cltTarif Is Nothing Then Return False
      ' Pour fiabiliser le calucl de l'ancien montant et gérer le cas des nouveaux tarifs créés 
      ' et non encore validés en base mais prenant en compte tous les autres tarifs
      ' Ce tri est doublé dans le Dat_Tarifs_Articles pour forcer le tri des tarifs non stockés en base
      For Each trf1 As TarifArticle In cltTarif.Where(Function(t1) t1.DateDebutValidite < dtMaxValid).OrderByDescending(Function(t) t.DateDebutValidite)
        If montantTrouve = -1 Then montantTrouve = trf1.MontantUnitHT
        If trf1.IdTarifArticle = Me.IdTarifArticle Then
          Return (Me.MontantUnitHT <> montantTrouve)
        End If
      Next

      Return False
    End Function

#End Region

#Region "Propriétés métier privées INSTANCE"

    Private Sub LoadProduitOctagri()
      ' The identifier is passed as stored, even when empty, and the flag is set whatever the
      ' result.
      Me._ProdtOctagri = Octagri.Objets.Produit.LoadIdentifiantTechnique(Me._IdentifiantTechnique)
      Me._LoadedProdOctagri = True
    End Sub

    Private Sub LoadProduitMuse()
      ' Tariffs whose end date falls before a fixed cut-off are looked up by their
      ' category/reference code. All others are looked up by technical identifier; this includes
      ' open-ended tariffs, whose MinValue would otherwise count as earlier.
      If Me._DtFinValidite < New DateOnly(2016, 1, 1) And Me._DtFinValidite <> DateOnly.MinValue Then
        Me._ProdMuse = Lordaren.ComptaMuse.Objets.ProduitMuse.Load(Me.Comptabilite, Me.CodeCatRefComplet)
      Else
        Me._ProdMuse = Lordaren.ComptaMuse.Objets.ProduitMuse.Load(Me.Comptabilite, Me._IdentifiantTechnique)
      End If
      Me._LoadedProdMuse = True
    End Sub

#End Region

#Region "Opérators"

    ''' <summary>
    ''' False whenever either side is Nothing, even when both are; otherwise equality by id through
    ''' Equals.
    ''' </summary>
    Public Overloads Shared Operator =(trf1 As TarifArticle, trf2 As TarifArticle) As Boolean
      Return If(trf1 Is Nothing Or trf2 Is Nothing, False, trf1.Equals(trf2))
    End Operator

    Public Overloads Shared Operator <>(trf1 As TarifArticle, trf2 As TarifArticle) As Boolean
      ' The exact inverse of the = operator, so it is True whenever either side is Nothing.
      Return If(trf1 Is Nothing Or trf2 Is Nothing, True, Not trf1.Equals(trf2))
    End Operator

    ''' <summary>
    ''' The ordering operators follow CompareTo, so they compare ids, and they throw on Nothing.
    ''' </summary>
    Public Overloads Shared Operator <=(trf1 As TarifArticle, trf2 As TarifArticle) As Boolean
      ArgumentNullException.ThrowIfNull(trf1, NameOf(trf1))
      ArgumentNullException.ThrowIfNull(trf2, NameOf(trf2))

      Return trf1.CompareTo(trf2) <= 0
    End Operator

    Public Overloads Shared Operator <(trf1 As TarifArticle, trf2 As TarifArticle) As Boolean
      ArgumentNullException.ThrowIfNull(trf1, NameOf(trf1))
      ArgumentNullException.ThrowIfNull(trf2, NameOf(trf2))

      Return trf1.CompareTo(trf2) < 0
    End Operator

    Public Overloads Shared Operator >(trf1 As TarifArticle, trf2 As TarifArticle) As Boolean
      ArgumentNullException.ThrowIfNull(trf1, NameOf(trf1))
      ArgumentNullException.ThrowIfNull(trf2, NameOf(trf2))

      Return trf1.CompareTo(trf2) > 0
    End Operator

    Public Overloads Shared Operator >=(trf1 As TarifArticle, trf2 As TarifArticle) As Boolean
      ArgumentNullException.ThrowIfNull(trf1, NameOf(trf1))
      ArgumentNullException.ThrowIfNull(trf2, NameOf(trf2))

      Return trf1.CompareTo(trf2) >= 0
    End Operator

#End Region

#Region "Méthodes publiques partagées"

    ''' <summary>
    ''' Gives Nothing when the procedure returns no row, and Load then returns Nothing instead of a
    ''' tariff.
    ''' </summary>
    Private Shared Function ReadData(idTarif As Integer) As DataRow
      Dim Parameters() As SqlParameter = New SqlParameter() {
        New SqlParameter("@IdTarifArticle", idTarif)}
      Return Data.NewInterServicesDataWorker.NewInstance(). _
                  GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_TARIF_ARTICLE", Parameters)
    End Function

    Private Shared Function Load(idTarif As Integer) As TarifArticle
      Dim dRow As DataRow = ReadData(idTarif)
      Return If(dRow Is Nothing, Nothing, New TarifArticle(dRow, 1))
    End Function

    ''' <summary>
    ''' Retoune le tarif en vigueur à une date données pour une référence donnée
    ''' </summary>
    ''' <param name="dtActif">Date à laquelle le tarif est contrôlé</param>
    ''' <param name="ref">Référence à laquelle appartient le tarif</param>
    ''' <returns>Le tarif contrôlé ou Nothing s'il n'est pas trouvé</returns>
    Public Shared Function Load(dtActif As DateOnly, ref As ReferenceArticle) As TarifArticle
      ' MinValue is refused as a missing date. The reference supplies the organisation and
      ' category codes, and its IdReference is passed as the reference code.
      If dtActif = DateOnly.MinValue Then Throw New ArgumentNullException(NameOf(dtActif))
      ArgumentNullException.ThrowIfNull(ref, NameOf(ref))

      Return Load(dtActif, ref.CodeOrganisme, ref.CodeCategorie, ref.IdReference)
    End Function

    ''' <summary>
    ''' Retoune le tarif en vigueur à une date donnée pour une référence donnée
    ''' </summary>
    ''' <param name="dtActif">Date à laquelle le tarif est contrôlé</param>
    ''' <param name="cdOrganisme">Code de l'organisme propriétaire de la référence à laquelle appartient le tarif</param>
    ''' <param name="cdCategorie">Code de la catégorie à laquelle appartient le tarif</param>
    ''' <param name="cdReference">Code de la référence à laquelle appartient le tarif</param>
    Public Shared Function Load(
      dtActif As DateOnly,
      cdOrganisme As String,
      cdCategorie As String,
      cdReference As String) As TarifArticle

      ' The procedure is asked for the tariff active at @Dt for this organisation, category and
      ' reference.
      Dim Parameters() As SqlParameter = New SqlParameter() {
        New SqlParameter("@Dt", dtActif),
        New SqlParameter("@CdCategorie", cdCategorie),
        New SqlParameter("@CdReference", cdReference),
        New SqlParameter("@CdOrganisme", cdOrganisme)}
      Dim dRow As DataRow = Data.NewInterServicesDataWorker.NewInstance(). _
                               GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_TARIF_ARTICLE_ActifCategorieReferenceOrganisme", Parameters)
      ' No row gives Nothing.
      Return If(dRow Is Nothing, Nothing, New TarifArticle(dRow, 1))
    End Function

    ''' <summary>
    ''' Counts uses through a stored procedure. Any count above zero means the tariff is in use,
    ''' which makes Delete refuse.
    ''' </summary>
    Public Shared Function IsUsed(tarif As TarifArticle) As Boolean

      ArgumentNullException.ThrowIfNull(tarif, NameOf(tarif))

      Dim Parameters() As SqlParameter = New SqlParameter() {
        New SqlParameter("@CdTarifArticle", tarif.IdTarifArticle)}
      Dim nbTarif As Integer = CInt(Data.NewInterServicesDataWorker.NewInstance(). _
                                       ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getused_FAC_TARIF_ARTICLE", Parameters))
      Return (nbTarif > 0)
    End Function

    Public Shared Function EstChevauchement(tarif As TarifArticle) As Boolean
      ArgumentNullException.ThrowIfNull(tarif, NameOf(tarif))

      'Catégorie obligatoire, référence obligatoire, secteur tva obligatoire (pas de libellé ?), pas de unité, libellé obligaoire
      Dim p1 As New SqlParameter("@IdTarifArticle", SqlDbType.Int)
      ' The dates are sent as DateTime parameters, and the code parameters declare sizes of 5, 5
      ' and 10 characters.
      Dim p2 As New SqlParameter("@DtDebValidite", SqlDbType.DateTime)
      Dim p3 As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)
      Dim p4 As New SqlParameter("@CdOrganisme", SqlDbType.Char, 5)
      Dim p5 As New SqlParameter("@CdCategorie", SqlDbType.VarChar, 5)
      Dim p6 As New SqlParameter("@CdReference", SqlDbType.VarChar, 10)
      Dim db As NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance
      ' The tariff's own id is sent along with its period and codes.
      p1.Value = SqlServerWorker.FillParameter(tarif.IdTarifArticle)
      p2.Value = SqlServerWorker.FillParameter(tarif.DateDebutValidite)
      p3.Value = SqlServerWorker.FillParameter(tarif.DateFinValidite)
      p4.Value = SqlServerWorker.FillParameter(tarif.CodeOrganisme)
      p5.Value = SqlServerWorker.FillParameter(tarif.CodeCategorie)
      p6.Value = SqlServerWorker.FillParameter(tarif.CodeReference)

      Dim Parameters() As SqlParameter = New SqlParameter() {p1, p2, p3, p4, p5, p6}
      Dim nbTarif As Integer = CInt(db.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_FAC_TARIF_ARTICLE", Parameters))
      Return (nbTarif > 0)
    End Function

    Public Shared Function EstIncoherentDateFacture(tarif As TarifArticle) As Boolean
      ArgumentNullException.ThrowIfNull(tarif, NameOf(tarif))

      ' Only the id and the period are sent; the procedure compares them with the invoices that
      ' use this tariff.
      Dim p1 As New SqlParameter("@CdTarifArticle", SqlDbType.Int)
      Dim p2 As New SqlParameter("@DtDebValidite", SqlDbType.DateTime)
      Dim p3 As New SqlParameter("@DtFinValidite", SqlDbType.DateTime)
      Dim db As NewLordarenDataWorker = Data.NewInterServicesDataWorker.NewInstance
      p1.Value = SqlServerWorker.FillParameter(tarif.IdTarifArticle)
      p2.Value = SqlServerWorker.FillParameter(tarif.DateDebutValidite)
      p3.Value = SqlServerWorker.FillParameter(tarif.DateFinValidite)

      Dim Parameters() As SqlParameter = New SqlParameter() {p1, p2, p3}
      Dim nbTarif As Integer = CInt(db.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherentDtFact_FAC_TARIF_ARTICLE", Parameters))
      Return (nbTarif > 0)
    End Function

#End Region

#Region "Dictionnaire"

    ''' <summary>
    ''' Id-keyed cache of loaded tariffs, shared by the whole class.
    ''' </summary>
    <Serializable()>
    Private NotInheritable Class TarifArticleDictionary
      Inherits System.Collections.Generic.Dictionary(Of Integer, TarifArticle)

      Public Sub New()
        MyBase.New()
      End Sub
      ''' <summary>
      ''' A duplicate id throws, because Dictionary.Add refuses a key that is already present.
      ''' </summary>
      Public Sub New(queryResult As IEnumerable(Of TarifArticle))
        For Each tarif As TarifArticle In queryResult
          MyBase.Add(tarif.IdTarifArticle, tarif)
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
    ''' Created on first use through the Dictionary property, and set back to Nothing by
    ''' ResetDictionary.
    ''' </summary>
    Private Shared _DicTarifArticle As TarifArticleDictionary

    Private Shared ReadOnly Property Dictionary() As TarifArticleDictionary
      Get
        If _DicTarifArticle Is Nothing Then _DicTarifArticle = New TarifArticleDictionary
        Return _DicTarifArticle
      End Get
    End Property

    ''' <summary>
    ''' Looks in the cache first, then makes one database read on a miss. The same instance goes to
    ''' every caller, so a change made through one reference is seen by all. Ids with no row are not
    ''' cached, so each lookup of such an id queries the database again.
    ''' </summary>
    Public Shared Function GetTarifArticle(idTarif As Integer) As TarifArticle
      Dim trf As TarifArticle = Nothing
      If Dictionary.TryGetValue(idTarif, trf) Then
        Return trf
      Else
        UpdateDictionary(idTarif)
        If Dictionary.TryGetValue(idTarif, trf) Then
          Return trf
        Else
          Return Nothing
        End If
      End If
    End Function
    ''' <summary>
    ''' Same lookup as GetTarifArticle, but it only reports presence; a miss also fills the cache.
    ''' </summary>
    Public Shared Function TarifArticleExists(idTarif As Integer) As Boolean
      If Dictionary.ContainsKey(idTarif) Then
        Return True
      Else
        UpdateDictionary(idTarif)
        Return Dictionary.ContainsKey(idTarif)
      End If
    End Function

    ''' <summary>
    ''' Called after a miss, so the key is absent when Add runs; when no row exists, nothing is
    ''' added.
    ''' </summary>
    Private Shared Sub UpdateDictionary(idTarif As Integer)
      Dim trf As TarifArticle = Load(idTarif)
      If trf IsNot Nothing Then Dictionary.Add(idTarif, trf)
    End Sub
    ''' <summary>
    ''' Drops the whole cache, not just one entry; the next access starts again from a new empty
    ''' dictionary.
    ''' </summary>
    Public Shared Sub ResetDictionary()
      _DicTarifArticle = Nothing
    End Sub

#End Region

  End Class

End Namespace
