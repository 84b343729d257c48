Imports GallaTor.Extensions
Imports Lordaren.Data
Imports Microsoft.Data.SqlClient

Namespace Objets

    ''' <summary>
    ''' Ligne d'article d'une facture : une quantité d'un tarif, avec sa remise, ses observations et
    ''' la clé RDO Octagri que la mise en facturation lui attribue.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Article
        Inherits BaseArticle
        Implements GallaTor.Objets.Core.ICopyable(Of Article)

#Region "Champs"

        Private _OctagriCleRdo As String

#End Region

#Region "Constructeurs"

        ''' <summary>
        ''' Nouvelle ligne de facture, sans tarif ni facture.
        ''' </summary>
        Public Sub New()
            MyBase.New(GetType(Article))
            _OctagriCleRdo = String.Empty
        End Sub

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(GetType(Article), dRow, rowPosition)
            If _OctagriCleRdo Is Nothing Then _OctagriCleRdo = String.Empty
        End Sub

        Private Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(If(_OctagriCleRdo, String.Empty))
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _OctagriCleRdo = reader.ReadOptimizedString()
        End Sub

        ''' <summary>
        ''' Copie de la ligne.
        ''' </summary>
        Public Shadows Function Copy() As Article Implements GallaTor.Objets.Core.ICopyable(Of Article).Copy
            Return DirectCast(CopyCore(), Article)
        End Function

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property ReloadDataRow As DataRow
            Get
                Return ReadData(IdArticle)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                Return NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

        ''' <summary>
        ''' Colonnes propres aux lignes de facture : IdArticle, CdFacture et OctagriCleRdo (nullable),
        ''' puis les colonnes communes.
        ''' </summary>
        Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))
            Me.SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdArticle")))
            Me.InternalParentCode = CInt(dRow("CdFacture"))
            _OctagriCleRdo = If(dRow.IsNull("OctagriCleRdo"), String.Empty, dRow("OctagriCleRdo").ToString().Trim())
            MyBase.FillEntityFromDataRow(dRow, rowPosition)
        End Sub

        Protected Overrides ReadOnly Property SaveProcedureName As String
            Get
                Return "dbo.Action_FAC_ARTICLE"
            End Get
        End Property

        Protected Overrides ReadOnly Property SaveKeyParameterName As String
            Get
                Return "@IdArticle"
            End Get
        End Property

        Protected Overrides ReadOnly Property SaveParentParameterName As String
            Get
                Return "@CdFacture"
            End Get
        End Property

        Protected Overrides Function GetExtraSaveParameters() As SqlParameter()
            Dim parCle As New SqlParameter With {.ParameterName = "@OctagriCleRdo", .SqlDbType = SqlDbType.VarChar, .Size = 100}
            parCle.Value = FillParameter(_OctagriCleRdo)
            Return {parCle}
        End Function

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Article d'une facture"
            End Get
        End Property

#End Region

#Region "Propriétés"

        ''' <summary>
        ''' Code de la facture de la ligne (-1 pour une facture pas encore enregistrée).
        ''' </summary>
        Public Property CodeFacture As Integer
            Get
                Return InternalParentCode
            End Get
            Set(value As Integer)
                If InternalParentCode <> value Then
                    OnPropertyChanging("CodeFacture")
                    InternalParentCode = value
                    OnPropertyChanged("CodeFacture")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Clé RDO Octagri de la ligne, attribuée par la mise en facturation de la facture (chaîne
        ''' vide quand la facture n'est pas mise en facturation).
        ''' </summary>
        Public Property OctagriCleRdo As String
            Get
                Return If(_OctagriCleRdo, String.Empty)
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If Not String.Equals(_OctagriCleRdo, value, StringComparison.Ordinal) Then
                    OnPropertyChanging("OctagriCleRdo")
                    _OctagriCleRdo = value
                    OnPropertyChanged("OctagriCleRdo")
                End If
            End Set
        End Property

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Texte d'une ligne pour les relevés et bordereaux : quantité, libellé, prix unitaire et
        ''' totaux, avec ou sans les colonnes de T.V.A.
        ''' </summary>
        Public Function DonneChaineArticle(typeChaine As TypeChaineArticle) As String
            Dim ci As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
            Dim libelle As String = TarifArticleLibelle
            If Not String.IsNullOrEmpty(Observations) Then libelle &= " (" & Observations & ")"

            Select Case typeChaine
                Case TypeChaineArticle.QuantiteLibellePrixTotauxAvecTva
                    Return String.Format(ci, "{0:N2}  {1}  x  {2:C2}  =  HT {3:C2}  TVA {4:C2}  TTC {5:C2}",
                                         NombreElement, libelle, MontantUnitTotalHT, Net.HT, Net.Tva, Net.Ttc)
                Case TypeChaineArticle.QuantiteLibellePrixTotauxSansTva
                    Return String.Format(ci, "{0:N2}  {1}  x  {2:C2}  =  {3:C2}",
                                         NombreElement, libelle, MontantUnitTotalHT, Net.Ttc)
                Case Else
                    Return String.Format(ci, "{0:N2}  {1}", NombreElement, libelle)
            End Select
        End Function

#End Region

#Region "Méthodes partagées"

        ''' <summary>
        ''' Données d'une ligne de facture, Nothing si elle n'existe pas.
        ''' </summary>
        Private Shared Function ReadData(idArticle As Integer) As DataRow
            Return NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                                       "dbo.sp_get_FAC_ARTICLE",
                                                                       New SqlParameter("@IdArticle", idArticle))
        End Function

        ''' <summary>
        ''' Charge une ligne de facture ; Nothing pour un identifiant nul ou inconnu.
        ''' </summary>
        Public Shared Function Load(idArticle As Integer) As Article
            If idArticle <= 0 Then Return Nothing
            Dim dRow As DataRow = ReadData(idArticle)
            If dRow Is Nothing Then Return Nothing
            Return New Article(dRow, 1)
        End Function

#End Region

    End Class

End Namespace
