' Accumulates the pre-tax and VAT totals of articles that share one VAT sector code, so amounts
' can be broken down by rate. A group is seeded from a first article. Further articles are folded
' in through Add or the + operator, which skip articles of another sector and change the group in
' place. Identity, ordering, equality and hashing rest only on the sector code, never on the
' totals. Rate and code labels are looked up from that sector on each read, and
' GroupeTvaCollection is a serializable list of such groups with no behaviour of its own.
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core

Namespace Objets

   <Serializable>
   Public NotInheritable Class GroupeTva
      Inherits SerializableObject
      Implements ICopyable(Of GroupeTva), IComparable(Of GroupeTva)

      ''' <summary>
      ''' Sector code of the group. It has no setter, so it is fixed by the constructor or by
      ''' deserialization, and it is the only key for equality, ordering and dictionary lookup.
      ''' </summary>
      Private _CdTva As Integer ' Pas de valeur par defaut
      ''' <summary>
      ''' Running sums of the net pre-tax and VAT amounts of every article added, starting from the
      ''' seeding article's amounts.
      ''' </summary>
      Private _TotalHT As Decimal ' Pas de valeur par defaut
      Private _TotalTva As Decimal ' Pas de valeur par defaut

#Region "Create"

      Public Sub New(ByVal art As BaseArticle)
         MyBase.New()

         ' The article both fixes the sector and seeds the totals, so a group cannot be built
         ' without one.
         If (art Is Nothing) Then Throw New ArgumentNullException("art")
         _CdTva = art.TarifArticle.CodeIdSecteurTva
         TotalHT = art.Net.HT
         TotalTva = art.Net.Tva
      End Sub

#End Region

#Region "Serialization"

      ''' <summary>
      ''' Only forwards to the base class; the group's own fields are written and read by the
      ''' owned-data overrides below.
      ''' </summary>
      Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
         MyBase.New(info, context)
      End Sub

      <Security.SecurityCritical>
      Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
         MyBase.GetObjectData(info, context)
      End Sub

      Protected Overrides Sub InternalSerializeOwnedData(
                                         ByVal writer As SerializationWriter,
                                         ByVal context As Object)
         If writer Is Nothing Then
            Throw New ArgumentNullException("writer")
         End If

         ' Base data is written first, and the reader also reads the base first, so both sides
         ' stay aligned.
         MyBase.InternalSerializeOwnedData(writer, context)

         ' The write order (code, pre-tax total, VAT total) must match the read order in
         ' InternalDeserializeOwnedData exactly; changing one side alone shifts every later value
         ' read.
         writer.WriteOptimized(_CdTva)
         writer.WriteOptimized(TotalHT)
         writer.WriteOptimized(TotalTva)
      End Sub

      Protected Overrides Sub InternalDeserializeOwnedData(
                                         ByVal reader As SerializationReader,
                                         ByVal context As Object)
         If reader Is Nothing Then
            Throw New ArgumentNullException("reader")
         End If

         MyBase.InternalDeserializeOwnedData(reader, context)

         With reader
            _CdTva = .ReadOptimizedInt32()
            TotalHT = .ReadOptimizedDecimal()
            TotalTva = .ReadOptimizedDecimal()
         End With
      End Sub

#End Region

#Region "Copy"

      Public Function Copy() As GroupeTva Implements ICopyable(Of GroupeTva).Copy
         ' Relies on the base CopyCore; CType throws InvalidCastException if that returns
         ' something other than a GroupeTva.
         Return CType(CopyCore(), GroupeTva)
      End Function

#End Region

      Public Function Add(ByVal art As BaseArticle) As GroupeTva
         ' Same in-place update as the + operator, so the returned object is this very group, not
         ' a new one.
         Return Me + art
      End Function

#Region "CompareTo and Equals"

      Public Function CompareTo(ByVal other As GroupeTva) As Integer Implements System.IComparable(Of GroupeTva).CompareTo
         If (other Is Nothing) Then Throw New ArgumentNullException("other")
         ' Orders by sector code only, so two groups with equal codes compare as 0 whatever their
         ' totals.
         Return Me.IdSecteurTva.CompareTo(other.IdSecteurTva)
      End Function

      Public Overrides Function Equals(ByVal obj As Object) As Boolean
         Dim other As GroupeTva = TryCast(obj, GroupeTva)
         ' Groups with the same sector code are equal even when their totals differ, which keeps
         ' Equals consistent with CompareTo and GetHashCode.
         Return (Not (other Is Nothing)) AndAlso (Me.IdSecteurTva = other.IdSecteurTva)
      End Function

      Public Overrides Function GetHashCode() As Integer
         Return Me.IdSecteurTva.GetHashCode()
      End Function

      Public Shared Operator =(ByVal grp1 As GroupeTva, ByVal grp2 As GroupeTva) As Boolean
         ' Any null operand gives False here and True for <>; otherwise the result is Equals, that
         ' is, the same sector code.
         Return (Not (grp1 Is Nothing Or grp2 Is Nothing)) AndAlso (grp1.Equals(grp2))
      End Operator

      Public Shared Operator <>(ByVal grp1 As GroupeTva, ByVal grp2 As GroupeTva) As Boolean
         Return (grp1 Is Nothing Or grp2 Is Nothing) OrElse (Not grp1.Equals(grp2))
      End Operator

      Public Shared Operator <=(ByVal grp1 As GroupeTva, ByVal grp2 As GroupeTva) As Boolean
         ' The ordering operators reject nulls with an exception instead of ordering them, unlike
         ' = and <>.
         If (grp1 Is Nothing) Then Throw New ArgumentNullException("grp1")
         If (grp2 Is Nothing) Then Throw New ArgumentNullException("grp2")

         Return (grp1.CompareTo(grp2) <= 0)
      End Operator

      Public Shared Operator >=(ByVal grp1 As GroupeTva, ByVal grp2 As GroupeTva) As Boolean
         If (grp1 Is Nothing) Then Throw New ArgumentNullException("grp1")
         If (grp2 Is Nothing) Then Throw New ArgumentNullException("grp2")

         Return (grp1.CompareTo(grp2) >= 0)
      End Operator

      Public Shared Operator <(ByVal grp1 As GroupeTva, ByVal grp2 As GroupeTva) As Boolean
         If (grp1 Is Nothing) Then Throw New ArgumentNullException("grp1")
         If (grp2 Is Nothing) Then Throw New ArgumentNullException("grp2")

         Return (grp1.CompareTo(grp2) < 0)
      End Operator

      Public Shared Operator >(ByVal grp1 As GroupeTva, ByVal grp2 As GroupeTva) As Boolean
         If (grp1 Is Nothing) Then Throw New ArgumentNullException("grp1")
         If (grp2 Is Nothing) Then Throw New ArgumentNullException("grp2")

         Return (grp1.CompareTo(grp2) > 0)
      End Operator

#End Region

#Region "Operator +"

      ''' <summary>
      ''' Ajout d'un article au groupe TVA 
      ''' </summary>
      ''' <param name="grpTva">Le groupe TVA</param>
      ''' <param name="art">L'article à AJouter.</param>
      ''' <returns>Le groupe avec le montants de l'article ajouté si celui-ci à le taux de TVA du groupe.</returns>
      Public Shared Operator +(ByVal grpTva As GroupeTva, ByVal art As BaseArticle) As GroupeTva
         ' A null group is an error, but a null article or an article from another sector leaves
         ' the group untouched, so callers can pass any article without checking first.
         If (grpTva Is Nothing) Then Throw New ArgumentNullException("grpTva")

         If art Is Nothing Then
            Return grpTva
         End If

         If (art.TarifArticleCodeIdSecteurTva <> grpTva.IdSecteurTva) Then
            Return grpTva
         End If

         ' Example: a group at 100 HT and 20 VAT, plus an article netting 50 HT and 10 VAT,
         ' becomes 150 and 30; the operand itself is changed, so every reference to it sees the
         ' new totals.
         grpTva.TotalHT += art.Net.HT
         grpTva.TotalTva += art.Net.Tva

         Return grpTva
      End Operator

#End Region

      Public ReadOnly Property IdSecteurTva() As Integer
         Get
            Return _CdTva
         End Get
      End Property

      Public ReadOnly Property SecteurTva() As SecteurTva
         Get
            ' Looked up again on every read; nothing is cached in the group.
            Return SecteurTva.GetSecteurTva(_CdTva)
         End Get
      End Property

      Public ReadOnly Property TauxTva() As Decimal
         Get
            Dim oTva As SecteurTva = SecteurTva
            ' An unknown sector gives a rate of zero instead of an exception.
            If (oTva IsNot Nothing) Then Return oTva.TauxTva
            Return Decimal.Zero
         End Get
      End Property

      Public ReadOnly Property CodeTva() As String
         Get
            Dim oTva As SecteurTva = SecteurTva
            ' Same fallback as TauxTva: an empty code when the sector is not found.
            If (oTva IsNot Nothing) Then Return oTva.CodeTva
            Return String.Empty
         End Get
      End Property

      Public Property TotalHT() As Decimal
         Get
            Return _TotalHT
         End Get
         Set(ByVal value As Decimal)
            _TotalHT = value
         End Set
      End Property

      Public Property TotalTva() As Decimal
         Get
            Return _TotalTva
         End Get
         Set(ByVal value As Decimal)
            _TotalTva = value
         End Set
      End Property

   End Class

   ''' <summary>
   ''' Adds nothing to the base list beyond construction and serialization hooks;
   ''' NewInstance(queryResult) fills a new collection from a query result.
   ''' </summary>
   <Serializable>
   Public NotInheritable Class GroupeTvaCollection
      Inherits BaseGenericCollection(Of GroupeTva)

#Region "Create"

      Public Sub New()
         MyBase.New()
      End Sub

      Public Shared Function NewInstance() As GroupeTvaCollection
         Return New GroupeTvaCollection()
      End Function

      Public Shared Function NewInstance(ByVal queryResult As System.Collections.Generic.IEnumerable(Of GroupeTva)) As GroupeTvaCollection
         Dim oCol As GroupeTvaCollection = New GroupeTvaCollection()
         oCol.InitializeCollection(queryResult)
         Return oCol
      End Function

#End Region

#Region "Serialization"

      Private Sub New(ByVal serializationInfo As System.Runtime.Serialization.SerializationInfo, ByVal streamingContext As System.Runtime.Serialization.StreamingContext)
         MyBase.New(serializationInfo, streamingContext)
      End Sub

      <Security.SecurityCritical>
      Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
         MyBase.GetObjectData(info, context)
      End Sub

#End Region

   End Class

End Namespace
