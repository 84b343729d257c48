' Models one contribution line on a billing document, in one of two forms. A leaf article carries
' its own quantity and tariff. A parent article has no tariff and zero quantity, and builds its
' sub-articles from a DetailCotisationVolailleCollection. Selection cascades from a parent to its
' sub-articles, and the Reel* amounts and labels are derived from the selection and from whether
' sub-articles exist. Changes to quantity or selection raise Changed, which
' CotisationArticleDictionary relays. Reload and database saving are not supported, and binary
' serialization appends this class's four fields after the base data.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.Serialization
Imports Lordaren.Facturation.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.FastSerializer
Imports GallaTor.Extensions
Imports System.Linq

Namespace Objets
    ''' <summary>
    ''' Serializable by both the standard formatter (through the SerializationInfo constructor) and
    ''' the SerializationWriter/Reader overrides below.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CotisationArticle : Inherits BaseArticle : Implements ICopyable(Of CotisationArticle)

        ''' <summary>
        ''' Raised only when NombreElement or Selectionne actually changes value, after the new
        ''' value has been stored.
        ''' </summary>
        Public Event Changed As EventHandler
        Private Sub OnChanged(ByVal e As EventArgs)
            RaiseEvent Changed(Me, e)
        End Sub


#Region " Accesseurs "

#Region " Modifiables "

        Private _Selectionne As Boolean
        ''' <summary>
        ''' Nothing marks a leaf article; any instance, even an empty one, marks a parent, because
        ''' HasSousArticles tests only for Nothing.
        ''' </summary>
        Private _ColSousArticles As CotisationArticleCollection
        ''' <summary>
        ''' For a sub-article, this holds the IdentiteEntiteMetier of the detail it came from, not a
        ''' mode code.
        ''' </summary>
        Private _CodeModeDecompte As String
        Private _Facultatif As Boolean

#End Region

#Region " Non modifiables "


#End Region


#End Region


#Region " Constructeurs "

        ''' <summary>
        ''' Builds a parent article, whose sub-articles are generated immediately from the detail
        ''' collection.
        ''' </summary>
        Public Sub New(ByVal typePiece As String,
                       ByVal dtPiece As DateOnly,
                       ByVal codeModeDecompte As String,
                       ByVal bSelectionne As Boolean,
                       ByVal bFacultatif As Boolean,
                       ByVal detCvoVolaille As DetailCotisationVolailleCollection)

            MyBase.New(GetType(CotisationArticle))

            ArgumentNullException.ThrowIfNull(typePiece)
            ' A DateOnly cannot be null, so the default value is rejected instead.
            If dtPiece = Nothing Then Throw New ArgumentNullException(NameOf(dtPiece))
            ArgumentNullException.ThrowIfNull(codeModeDecompte)
            ArgumentNullException.ThrowIfNull(detCvoVolaille)

            ' Runs before any sub-articles exist, so only this article's date and type are set;
            ' MajSousArticle then reads them through DatePiece and TypePiece.
            SetParentElements(dtPiece, typePiece)
            MyBase.TarifArticle = Nothing
            ' Assigned while _ColSousArticles is still Nothing, so the setter stores the value
            ' without the parent-forces-zero rule.
            Me.NombreElement = Decimal.Zero
            _CodeModeDecompte = codeModeDecompte
            _Selectionne = bSelectionne
            _Facultatif = bFacultatif

            ' Must be created before MajSousArticle, which does nothing when HasSousArticles is
            ' false.
            Me._ColSousArticles = CotisationArticleCollection.NewInstance
            ' Overrides bSelectionne: the article ends up selected only if at least one
            ' sub-article was created. It throws unless the mode is "CVOV" and every detail has a
            ' tariff at the piece date.
            Me.MajSousArticle(detCvoVolaille)
        End Sub

        ''' <summary>
        ''' Builds a leaf article with a fixed quantity and tariff; MajSousArticle uses this
        ''' overload for each sub-article.
        ''' </summary>
        Public Sub New(ByVal typePiece As String,
                       ByVal dtPiece As DateOnly,
                       ByVal codeModeDecompte As String,
                       ByVal bSelectionne As Boolean,
                       ByVal bFacultatif As Boolean,
                       ByVal quantite As Decimal,
                       ByVal tarif As TarifArticle)

            MyBase.New(GetType(CotisationArticle))

            ArgumentNullException.ThrowIfNull(typePiece)
            If dtPiece = Nothing Then Throw New ArgumentNullException(NameOf(dtPiece))
            ArgumentNullException.ThrowIfNull(codeModeDecompte)
            ArgumentNullException.ThrowIfNull(tarif)

            SetParentElements(dtPiece, typePiece)
            MyBase.TarifArticle = tarif
            Me.NombreElement = quantite
            _CodeModeDecompte = codeModeDecompte
            _Selectionne = bSelectionne
            _Facultatif = bFacultatif

            Me._ColSousArticles = Nothing
        End Sub

#End Region


#Region " Sérialisation / Désérialisation "

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <summary>
        ''' The write order here must match the read order in InternalDeserializeOwnedData exactly,
        ''' or every later field is misread.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(Me.CodeModeDecompte)
            writer.Write(_Selectionne)
            writer.Write(Me.Facultatif)
            ' Writing the collection reference as an object lets the reader restore the
            ' leaf/parent distinction along with the sub-articles.
            writer.WriteObject(_ColSousArticles)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader)
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                _CodeModeDecompte = .ReadOptimizedString()
                _Selectionne = .ReadBoolean()
                _Facultatif = .ReadBoolean()
                ' Handlers of Changed are not reattached here;
                ' CotisationArticleDictionary.ReconnectEvents handles subscriptions for its
                ' values.
                _ColSousArticles = DirectCast(.ReadObject, CotisationArticleCollection)
            End With
        End Sub

#End Region


#Region " Copie et rechargement "

        Public Shadows Function Copy() As CotisationArticle Implements ICopyable(Of CotisationArticle).Copy
            Return CType(MyBase.CopyCore, CotisationArticle)
        End Function

        ''' <summary>
        ''' Calls the base helper for unsupported reload; False is returned only if that helper
        ''' returns.
        ''' </summary>
        Public Function Reload() As Boolean
            MyBase.ThrowNoReloadSupportException()
            Return False
        End Function

#Region " Surcharges nécessaires pour supprimer le support du rechargement des articles "

        ' Pas de rechargement des articles, pas de classe concrète sur laquelle se baser :
        Protected Overrides ReadOnly Property ReloadDataRow As System.Data.DataRow
            Get
                Return Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Saving is never performed; the base save path always gets False.
        ''' </summary>
        Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
            Return False
        End Function

#End Region

        Public Function SaveToDatabase() As Boolean
            MyBase.ThrowNoSaveToDatabaseSupportException()
            Return False
        End Function

#End Region


#Region " Propriétés calculées "

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Article d'une cotisation"
            End Get
        End Property

        Public Overloads Property NombreElement As Decimal
            Get
                Return MyBase.NombreElement
            End Get
            Set(value As Decimal)
                ' A parent keeps zero quantity because its quantities live on the sub-articles;
                ' setting 5 on a parent stores 0.
                If Me.HasSousArticles Then value = 0D
                ' Decimal equality compares values, so assigning 1.00 over 1.0 raises no Changed.
                If Not Object.Equals(MyBase.NombreElement, value) Then
                    MyBase.NombreElement = value
                    OnChanged(EventArgs.Empty)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Hides the base setter publicly; the tariff can only be set by the constructors through
        ''' MyBase.
        ''' </summary>
        Public Shadows ReadOnly Property TarifArticle As TarifArticle
            Get
                Return MyBase.TarifArticle
            End Get
        End Property

        ''' <summary>
        ''' Propagates the date and type down to every sub-article before updating this article, so
        ''' a parent and its children stay consistent.
        ''' </summary>
        Protected Friend Overrides Sub SetParentElements(ByVal dtCreation As DateOnly, ByVal typePiece As String)
            If Me.HasSousArticles Then
                For Each item As CotisationArticle In Me.SousArticles
                    item.SetParentElements(dtCreation, typePiece)
                Next
            End If
            MyBase.SetParentElements(dtCreation, typePiece)
        End Sub

#Region " Cotisations "

        Friend ReadOnly Property TypePiece As String
            Get
                Return Me.ParentTypePiece
            End Get
        End Property

        Friend ReadOnly Property DatePiece As DateOnly
            Get
                Return Me.ParentDateCreation
            End Get
        End Property

#Region " Informations sur le décompte par sous-articles "

        Public ReadOnly Property HasSousArticles As Boolean
            Get
                Return Me._ColSousArticles IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CodeModeDecompte As String
            Get
                Return Me._CodeModeDecompte
            End Get
        End Property

        ''' <summary>
        ''' Only these four codes return True; any other code, including "CVOV", returns False.
        ''' </summary>
        Public ReadOnly Property IsCvoOvinCaprin As Boolean
            Get
                Select Case Me.CodeModeDecompte
                    Case "CVOO", "CVOC", "FIRT", "FIOF"
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

#End Region

#Region " Articles sélectionnés pour facturation "

        ''' <summary>
        ''' Setting the current value again does nothing, including no recalculation and no Changed
        ''' event.
        ''' </summary>
        Public Property Selectionne As Boolean
            Get
                Return _Selectionne
            End Get
            Set(value As Boolean)
                If Not Object.Equals(_Selectionne, value) Then
                    MyBase.OnPropertyChanging("Selectionne")
                    ' Gestion des sous articles, lorsqu'il y en a :
                    If Me.HasSousArticles Then
                        ' Each sub-article runs its own setter, so it recalculates and raises its
                        ' own Changed before the parent's field changes.
                        For Each item As CotisationArticle In _ColSousArticles
                            item.Selectionne = value
                        Next
                    End If
                    ' MAJ
                    _Selectionne = value
                    MyBase.OnPropertyChanged("Selectionne")
                    ' Recalculated after the field is stored so the Reel* notifications reflect
                    ' the new selection.
                    Me.CalculMontant()
                    OnChanged(EventArgs.Empty)
                End If
            End Set
        End Property

#End Region

        Public ReadOnly Property Facultatif As Boolean
            Get
                Return _Facultatif
            End Get
        End Property

#End Region

#Region " Sous articles "

        Public ReadOnly Property SousArticles As CotisationArticleCollection
            Get
                Return Me._ColSousArticles
            End Get
        End Property

        ''' <summary>
        ''' A leaf counts as 1 whatever its selection; a parent counts its selected sub-articles,
        ''' e.g. 3 sub-articles with 2 selected gives 2, and an empty parent gives 0.
        ''' </summary>
        Public ReadOnly Property NombreArticles As Integer
            Get
                If Not Me.HasSousArticles Then
                    Return 1
                Else
                    Return Me.SousArticles.Where(Function(a) a.Selectionne).Count
                End If
            End Get
        End Property

        Public ReadOnly Property ReelNombreElement As Decimal
            Get
                ' A parent always reports zero, even when selected, because its quantities belong
                ' to its sub-articles.
                If Me.Selectionne And Not Me.HasSousArticles Then
                    Return NombreElement
                Else
                    Return Decimal.Zero
                End If
            End Get
        End Property

        ''' <summary>
        ''' Retourne le montant réel hors taxe de l'article ; ceci tient compte de l'état de la sélection et des sous-articles.
        ''' </summary>
        Public ReadOnly Property ReelHT As Decimal
            Get
                If Not Me.Selectionne Then
                    Return Decimal.Zero
                ElseIf Not Me.HasSousArticles Then
                    Return Me.Net.HT
                Else
                    ' Sums every sub-article regardless of its own selection; for example, net HT
                    ' amounts of 10 and 5 give 15. Selection cascading normally keeps the children
                    ' in step with the parent.
                    Return Me.SousArticles.Sum(Function(a) a.Net.HT)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Retourne le montant réel TVA de l'article ; ceci tient compte de l'état de la sélection et des sous-articles.
        ''' </summary>
        Public ReadOnly Property ReelTva As Decimal
            Get
                If Not Me.Selectionne Then
                    Return Decimal.Zero
                ElseIf Not Me.HasSousArticles Then
                    Return Me.Net.Tva
                Else
                    Return Me.SousArticles.Sum(Function(a) a.Net.Tva)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Retourne le montant réel TTC de l'article ; ceci tient compte de l'état de la sélection et des sous-articles.
        ''' </summary>
        Public ReadOnly Property ReelTtc As Decimal
            Get
                If Not Me.Selectionne Then
                    Return Decimal.Zero
                ElseIf Not Me.HasSousArticles Then
                    Return Me.Net.Ttc
                Else
                    Return Me.SousArticles.Sum(Function(a) a.Net.Ttc)
                End If
            End Get
        End Property

#End Region

#Region " Libellés pour l'affichage "

        ''' <summary>
        ''' (10,00 %)
        ''' </summary>
        Public ReadOnly Property LibelleTauxTvaParenthese As String
            Get
                If Not Me.TarifArticle Is Nothing Then
                    ' Formats with the current culture; a rate of 0.1 gives "(10,00 %)" under a
                    ' French culture.
                    Return "({0:P2})".ToFormat(Me.TarifArticle.TauxTva)
                Else
                    Return "(0,00 %)"
                End If
            End Get
        End Property

        ''' <summary>
        ''' 420,00  Ration blé GB  x  0,25 € (Remise 40,00 %)
        ''' </summary>
        Public ReadOnly Property LibelleNombreElementPrixRemise As String
            Get
                If Not Me.TarifArticle Is Nothing Then
                    ' The discount segment is appended only for a non-zero rate. The quantity
                    ' shown is ReelNombreElement, so an unselected leaf displays 0,00.
                    If Me.TauxRemise <> 0 Then
                        Return "{0:N2}  {1}  x  {2:C2} (Remise {3:P2})".ToFormat(Me.ReelNombreElement, Me.TarifArticle.Libelle, Me.MontantUnitTotalHT, Me.TauxRemise)
                    Else
                        Return "{0:N2}  {1}  x  {2:C2}".ToFormat(Me.ReelNombreElement, Me.TarifArticle.Libelle, Me.MontantUnitTotalHT)
                    End If
                Else
                    ' This is always the result for a parent article, whose tariff is set to
                    ' Nothing in its constructor.
                    Return "! ERROR !"
                End If
            End Get
        End Property

        ''' <summary>
        ''' 420,00  Ration blé GB  x  0,25 €
        ''' </summary>
        Public ReadOnly Property LibelleNombreElementPrix As String
            Get
                If Not Me.TarifArticle Is Nothing Then
                    Return "{0:N2}  {1}  x  {2:C2}".ToFormat(Me.ReelNombreElement, Me.TarifArticle.Libelle, Me.MontantUnitTotalHT)
                Else
                    Return "! ERROR !"
                End If
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Wraps the base recalculation in changing/changed notifications for every derived
        ''' property, so bound views refresh the amounts and labels together.
        ''' </summary>
        Protected Overrides Sub CalculMontant()
            MyBase.OnPropertyChanging("ReelNombreElement", "ReelHT", "ReelTva", "ReelTtc",
                                 "LibelleTauxTvaParenthese", "LibelleNombreElementPrixRemise", "LibelleNombreElementPrix")
            MyBase.CalculMontant()
            MyBase.OnPropertyChanged("ReelNombreElement", "ReelHT", "ReelTva", "ReelTtc",
                                 "LibelleTauxTvaParenthese", "LibelleNombreElementPrixRemise", "LibelleNombreElementPrix")
        End Sub

        ''' <summary>
        ''' Does nothing for a leaf. For a parent, it rebuilds all sub-articles from the details and
        ''' requires mode "CVOV".
        ''' </summary>
        Public Sub MajSousArticle(ByVal detCvoVolaille As DetailCotisationVolailleCollection)
            If Me.HasSousArticles Then
                ArgumentNullException.ThrowIfNull(detCvoVolaille)
                If Me.CodeModeDecompte <> "CVOV" Then
                    Throw New InvalidOperationException("La mise à jour des sous-article à partir d'un <DetailCotisationVolailleCollection> n'est pas prévue pour un article dont le mode de décompte est {0}.".ToFormatInvariant(Me.CodeModeDecompte))
                End If

                ' Discards the previous sub-articles. Deselecting right after cascades over the
                ' new empty collection and brings the amount down before rebuilding.
                _ColSousArticles = CotisationArticleCollection.NewInstance
                Me.Selectionne = False  ' MAJ du montant dès à présent

                For Each det As DetailCotisationVolaille In detCvoVolaille
                    ' A missing tariff throws mid-loop, which leaves the collection partly filled
                    ' and the parent unselected.
                    Dim tarif As TarifArticle = det.GetTarif(Me.DatePiece)
                    If tarif Is Nothing Then Throw New InvalidOperationException("Aucun tarif valide n'a pu être trouvé pour la référence {0} à la date du {1}.".ToFormatInvariant(det.CategorieAtmVolaille?.CodeCatRefComplet, Me.DatePiece))
                    ' Each child is created unselected with the parent's Facultatif flag, and its
                    ' quantity is divided by 1000, so 2500 becomes 2.5.
                    _ColSousArticles.Add(New CotisationArticle(Me.TypePiece, Me.DatePiece, det.IdentiteEntiteMetier, False, Me.Facultatif, det.Quantite / 1000, tarif))
                Next

                ' Setting True cascades to the new children and selects them all; with no details
                ' the value stays False and the setter does nothing.
                Me.Selectionne = _ColSousArticles.Count > 0 ' Selectionné s'il y a des sous-articles (cad s'il n'y a pas d'érreur), actualisation du montant 
                ' Explicit recalculation covers the case where the setter above made no change.
                Me.CalculMontant()
            End If
        End Sub

#End Region

    End Class
End Namespace
