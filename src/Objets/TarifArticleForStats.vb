' Builds per-rate statistics from article lines. Each TarifArticleForStats starts from one article
' (its rate, quantity, net amount, discount rate, unit net price and parent code). Further
' articles with the same rate identifier and discount rate are merged into it through the +
' operator. TarifArticleForStatsDictionary does this merging, keyed by GroupingUid, either from a
' list of articles or from the active articles of invoices. The accounting document's date and
' year are neither taken by the constructor nor serialized; they are set later through
' InitializePieceComptable and must be set before EstAncienTarif is read.
Option Explicit On
Option Strict On

Imports GallaTor

Namespace Objets

  ''' <summary>
  '''   Statistiques sur le tarif d'un article compos�.
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()>
  Public NotInheritable Class TarifArticleForStats
    Inherits GallaTor.Objets.Core.BaseEntity
    Implements GallaTor.Objets.Core.ICopyable(Of TarifArticleForStats)

#Region " Champs "

    ''' <summary>
    ''' This is the source rate; most read-only properties below simply forward to it.
    ''' </summary>
    Private _Tarif As TarifArticle

    Private _TauxRemise As Decimal

    Private _PrixUnitNet As Decimal

    ''' <summary>
    ''' Holds the distinct parent codes of every merged article; its size is reported as
    ''' NombrePieceComptables.
    ''' </summary>
    Private _ParentIds As HashSet(Of Integer)

    ''' <summary>
    ''' Stays at the default DateOnly until InitializePieceComptable runs; EstAncienTarif treats
    ''' that default as not initialised.
    ''' </summary>
    Private _DtPieceComptable As DateOnly

    Private _AnneeComptable As GallaTor.Objets.References.Annee

    Private _Nombre As Decimal

    Private _Total As Montant

#End Region 'Champs

#Region " Cr�ateurs "

    ''' <summary>
    ''' Leaves every field at its default, including the parent set and the total.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Sub New(art As BaseArticle)
      ArgumentNullException.ThrowIfNull(art, NameOf(art))

      _ParentIds = New HashSet(Of Integer)
      ' The total starts as an empty Montant and then receives the article's net amount through
      ' Montant.Add.
      Total = New Montant()

      With art
        _Tarif = .TarifArticle

        Nombre = .NombreElement
        Total.Add(.Net)
        _TauxRemise = .TauxRemise
        _PrixUnitNet = .MontantUnitTotalHT
        ' The article's parent code becomes the first entry of the set, so a fresh statistic
        ' counts one accounting document.
        _ParentIds.Add(.InternalParentCode)
      End With
    End Sub

    Private Sub New(
      info As System.Runtime.Serialization.SerializationInfo,
      context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub

#End Region 'Cr�ateurs

#Region " M�thodes "

#Region " ISerializable "

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(
      info As System.Runtime.Serialization.SerializationInfo,
      context As System.Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' The write order must match InternalDeserializeOwnedData exactly. The accounting date and
    ''' year are not written, so a deserialized object needs InitializePieceComptable again before
    ''' EstAncienTarif can be used.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(
      writer As FastSerializer.SerializationWriter,
      context As Object)
      ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

      MyBase.InternalSerializeOwnedData(writer, context)

      With writer
        .WriteObject(_Tarif)

        .WriteOptimized(Nombre)
        .WriteObject(Total)
        'N.B. : Ne pas stocker le total HT car c'est un champ calculable.

        .WriteOptimized(_TauxRemise)

        .WriteOptimized(_PrixUnitNet)

        .WriteObject(_ParentIds)
      End With
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(
      reader As FastSerializer.SerializationReader,
      context As Object)
      ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

      MyBase.InternalDeserializeOwnedData(reader, context)

      With reader
        ' Reads the fields back in the order they were written; a change on either side needs the
        ' same change on the other.
        _Tarif = CType(.ReadObject(), TarifArticle)

        Nombre = .ReadOptimizedDecimal()
        Total = CType(.ReadObject(), Montant)

        _TauxRemise = .ReadOptimizedDecimal()
        _PrixUnitNet = .ReadOptimizedDecimal()

        _ParentIds = CType(.ReadObject(), HashSet(Of Integer))
      End With
    End Sub

#End Region

    ''' <summary>
    ''' Equality compares GroupingUid, Nombre and Total.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
      Dim other = TryCast(obj, TarifArticleForStats)
      If other Is Nothing Then
        Return False
      End If

      Return GroupingUid = other.GroupingUid AndAlso
             Nombre = other.Nombre AndAlso
             Object.Equals(Total, other.Total)
    End Function

    ''' <summary>
    ''' Uses the same three values that Equals compares. Nombre and Total change under +, so the
    ''' hash changes after a merge; the dictionary below is keyed by GroupingUid strings, not by
    ''' these objects.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
      Return GroupingUid.GetHashCode() Xor Nombre.GetHashCode() Xor Total.GetHashCode()
    End Function

    ''' <summary>
    ''' The copy is made by the base CopyCore and cast back to this type.
    ''' </summary>
    Public Function Copy() As TarifArticleForStats Implements GallaTor.Objets.Core.ICopyable(Of TarifArticleForStats).Copy
      Return DirectCast(MyBase.CopyCore(), TarifArticleForStats)
    End Function

    ''' <summary>
    ''' Because + modifies and returns its left operand, calling Add changes this instance as well
    ''' as returning it.
    ''' </summary>
    Public Function Add(
      stats As TarifArticleForStats) As TarifArticleForStats
      'M�thode raccourcie pour l'op�rateur "+".

      Return Me + stats
    End Function

    ''' <summary>
    ''' A billing request supplies its creation date and its year as the accounting document data.
    ''' </summary>
    Public Overloads Sub InitializePieceComptable(demFact As DemandeFacturation)
      ArgumentNullException.ThrowIfNull(demFact, NameOf(demFact))

      With demFact
        _DtPieceComptable = .DateCreation                               '=> Demandes de facturation.
        _AnneeComptable = .Annee
      End With
    End Sub

    Public Overloads Sub InitializePieceComptable(lot As LotPaiements)
      ArgumentNullException.ThrowIfNull(lot, NameOf(lot))

      With lot
        _DtPieceComptable = .DateCreation                               '=> Aop�rations s�ches.
        _AnneeComptable = .Annee
      End With
    End Sub

    ''' <summary>
    ''' A bordereau supplies its emission date and its own accounting year, and the two are not
    ''' required to fall in the same period.
    ''' </summary>
    Public Overloads Sub InitializePieceComptable(bord As Bordereau)
      ArgumentNullException.ThrowIfNull(bord, NameOf(bord))

      With bord
        _DtPieceComptable = .DateEmission                                   '=> Factures.
        _AnneeComptable = .AnneeComptable                                   '  (exemple : Un bordereau <03.21> dont la date
      End With                                                              '   d'�mission est <01-sept-2023>).
    End Sub

#End Region 'M�thodes

#Region " Op�rateurs "

    ''' <summary>
    ''' Object.Equals handles Nothing on either side before it calls the instance Equals, so
    ''' comparing with Nothing does not throw.
    ''' </summary>
    Public Shared Operator =(
      stats1 As TarifArticleForStats,
      stats2 As TarifArticleForStats) As Boolean
      Return Object.Equals(stats1, stats2)
    End Operator

    Public Shared Operator <>(
       stats1 As TarifArticleForStats,
       stats2 As TarifArticleForStats) As Boolean
      Return Not Object.Equals(stats1, stats2)
    End Operator

    ''' <summary>
    ''' Merges stats2 into stats1 in place and returns stats1 rather than a new object, leaving
    ''' stats2 unchanged. For example, stats1 with Nombre 2 and parents {3} plus stats2 with Nombre
    ''' 5 and parents {3, 7} leaves stats1 with Nombre 7 and parents {3, 7}, so
    ''' NombrePieceComptables becomes 2.
    ''' </summary>
    Public Shared Operator +(
      stats1 As TarifArticleForStats,
      stats2 As TarifArticleForStats) As TarifArticleForStats
      ArgumentNullException.ThrowIfNull(stats1, NameOf(stats1))
      ArgumentNullException.ThrowIfNull(stats2, NameOf(stats2))

      ' Only statistics with the same rate identifier and discount rate can be merged; any others
      ' raise InvalidOperationException.
      If stats1.GroupingUid <> stats2.GroupingUid Then
        Throw New InvalidOperationException(
          "L'addition de <TarifArticleForStats> n'est pas valide car les type de tarifs " &
          "ne sont pas identiques.")
      End If

      With stats1
        .Nombre += stats2.Nombre
        .Total += stats2.Total

        ' The Contains check keeps each parent code once, so repeated documents are not counted
        ' twice.
        For Each id In stats2.ParentIds
          If stats1.ParentIds.Contains(id) = False Then
            stats1.ParentIds.Add(id)
          End If
        Next id
      End With

      Return stats1
    End Operator

#End Region 'Op�rateurs

#Region " Propri�t�s "

    ''' <summary>
    ''' Uses the same format as GroupingUid, so the business identity always equals the grouping
    ''' key.
    ''' </summary>
    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "{0}/{1:P2}",
                             IdTarifArticle,
                             TauxRemise)
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Statistique pour le tarif d'un article"
      End Get
    End Property

    ''' <summary>
    ''' Formats the rate identifier and discount rate with the invariant culture, so the key does
    ''' not depend on the user's locale; rate 12 with a 0.05 discount gives 12/5.00 %.
    ''' </summary>
    Public ReadOnly Property GroupingUid As String
      Get
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "{0}/{1:P2}",
                             IdTarifArticle,
                             TauxRemise)
      End Get
    End Property

    Public ReadOnly Property Tarif As TarifArticle
      Get
        Return _Tarif
      End Get
    End Property

    Public ReadOnly Property IdTarifArticle As Integer
      Get
        Return _Tarif.IdTarifArticle
      End Get
    End Property

    Public ReadOnly Property CodeOrganisme As String
      Get
        Return _Tarif.CodeOrganisme
      End Get
    End Property

    Public ReadOnly Property Libelle As String
      Get
        Return _Tarif.Libelle
      End Get
    End Property

    Public ReadOnly Property MontantUnitHT As Decimal
      Get
        Return _Tarif.MontantUnitHT
      End Get
    End Property

    Public ReadOnly Property TauxTva As Single
      Get
        Return Convert.ToSingle(_Tarif.TauxTva)                             'Toujours en <Single> pour �tre homog�ne avec les
      End Get                                                               'propri�t��s <Article.TauxTva> et <Lot.TauxTva>.
    End Property

    Public ReadOnly Property DateDebutValidite As DateOnly
      Get
        Return _Tarif.DateDebutValidite
      End Get
    End Property

    Public ReadOnly Property DateFinValidite As DateOnly
      Get
        Return _Tarif.DateFinValidite
      End Get
    End Property

    Public ReadOnly Property CodeCategorie As String
      Get
        Return _Tarif.CodeCategorie
      End Get
    End Property

    Public ReadOnly Property CodeReference As String
      Get
        Return _Tarif.CodeReference
      End Get
    End Property

    Public ReadOnly Property TypeSpecial As String
      Get
        Return _Tarif.TypeSpecial
      End Get
    End Property

    Public ReadOnly Property IsCvo As Boolean
      Get
        Return _Tarif.IsCvo
      End Get
    End Property

    Public ReadOnly Property CodeCatRefComplet As String
      Get
        Return _Tarif.CodeCatRefComplet
      End Get
    End Property

    Public ReadOnly Property IdentifiantTechnique As String
      Get
        Return _Tarif.IdentifiantTechnique
      End Get
    End Property

    Public ReadOnly Property CodeExterne As String
      Get
        Return _Tarif.Reference.CodeExterne
      End Get
    End Property

    Public ReadOnly Property EstAncienTarif As Boolean
      Get
        ' The default DateOnly counts as not set; Or evaluates both conditions, and neither has
        ' side effects.
        If _DtPieceComptable = Nothing Or _AnneeComptable Is Nothing Then
          '<TarifArticle.EstAncienTarif()> n�cessite des infos sur l'ann�e et la date de la piece comptable d'origine
          '(cf. documentation code). De plus, on ne peut pas utiliser l'ann�e comptable de la demande car elle n'est
          'pas forc�ment remplie. C'est uniquement � titre d'information et en g�rant une erreur.
          Throw New InvalidOperationException(
            "Il faut initialiser la pi�ce comptable pour pouvoir utiliser <EstAncienTarif()>.")
        End If

        ' The decision is left to the rate, using the accounting date and year set by
        ' InitializePieceComptable.
        Return _Tarif.EstAncienTarif(_DtPieceComptable, _AnneeComptable)    'Temps que l'on est pas sur une date d�clar�e comme
      End Get                                                               'invalide par la m�thode appel�e par cette
    End Property                                                            'propri�t�, on est bon.

    Public ReadOnly Property TauxRemise As Decimal
      Get
        Return _TauxRemise
      End Get
    End Property

    '+ 09/07/2014 : Pas forc�ment utile pour le moment mais c'est plus logique non ?!
    Public ReadOnly Property MontantUnitHTNetRemise As Decimal
      Get
        ' Holds the unit net price from the first article only; merging with + does not change it.
        Return _PrixUnitNet
      End Get
    End Property

    '+ Le 10/01/2014 : Utilisation de Decimal au lieu de Integer
    Public Property Nombre As Decimal
      Get
        Return _Nombre
      End Get
      Set(value As Decimal)
        _Nombre = value
      End Set
    End Property

    Public Property Total As Montant
      Get
        Return _Total
      End Get
      Set(value As Montant)
        _Total = value
      End Set
    End Property

    Public ReadOnly Property TotalHT As Decimal
      Get
        ' Derived from Total each time it is read, which is why it is not serialized.
        Return total.HT
      End Get
    End Property

    Public ReadOnly Property TotalTva As Decimal
      Get
        Return total.Tva
      End Get
    End Property

    Public ReadOnly Property TotalTtc As Decimal
      Get
        Return Total.Ttc
      End Get
    End Property

    ''' <summary>
    ''' Counts the distinct parent codes collected across merges, not the number of merged articles.
    ''' </summary>
    Public ReadOnly Property NombrePieceComptables As Integer
      Get
        Return _ParentIds.Count
      End Get
    End Property

    ''' <summary>
    ''' This private accessor lets the + operator reach the other operand's set.
    ''' </summary>
    Private ReadOnly Property ParentIds As HashSet(Of Integer)
      Get
        Return _ParentIds
      End Get
    End Property

#End Region 'Propri�t�s

  End Class

  ''' <summary>
  '''   Dictionnaire de statistiques sur les tarifs d'articles actifs.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class TarifArticleForStatsDictionary
    Inherits Generic.Dictionary(Of String, TarifArticleForStats)

#Region " Cr�ateurs "

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Each article becomes a statistic; if its key already exists, the stored entry is merged with
    ''' +, otherwise the new statistic is added.
    ''' </summary>
    Public Sub New(
      queryResult As IEnumerable(Of Article))

      ArgumentNullException.ThrowIfNull(queryResult, NameOf(queryResult))

      For Each art In queryResult
        Dim stats = New TarifArticleForStats(art)
        Dim key = stats.GroupingUid

        If ContainsKey(key) Then
          ' Since + returns its updated left operand, this stores the same object again under the
          ' same key.
          Me(key) += stats
        Else
          Add(key, stats)
        End If
      Next art
    End Sub

    Public Sub New(
      queryResult As IEnumerable(Of Facture))

      ArgumentNullException.ThrowIfNull(queryResult, NameOf(queryResult))

      For Each fact In queryResult
        ' Only the active items of each invoice's article list are counted.
        For Each art In fact.Articles.ActiveItems
          Dim stats = New TarifArticleForStats(art)
          Dim key = stats.GroupingUid

          If ContainsKey(key) Then
            Me(key) += stats
          Else
            Add(key, stats)
          End If
        Next art
      Next fact
    End Sub

    Private Sub New(
      info As System.Runtime.Serialization.SerializationInfo,
      context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(
      info As System.Runtime.Serialization.SerializationInfo,
      context As System.Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

#End Region 'Cr�ateurs

  End Class

End Namespace
