Namespace Editions
    ''' <summary>
    ''' Modèle d'édition (lettre, bon, reçu...) du module Facturation : son identifiant de publipostage, le type
    ''' de document qu'il produit et son libellé.
    ''' </summary>
    ''' <remarks>
    ''' Les modèles sont lus une fois dans la table FAC_EDI_MODELE (procédure dbo.sp_getcol_FAC_EDI_MODELE : colonnes
    ''' IdModele, TypeDocument, LibModele) et gardés en cache. Une édition historisée retrouve son modèle par le
    ''' code modèle qu'elle a enregistré.
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class FacturationModeleEdition

        Private ReadOnly _CodeModele As IdPublipostage
        Private ReadOnly _TypeDocument As TypeDocEdit
        Private ReadOnly _Libelle As String

        Private Shared _Modeles As Dictionary(Of IdPublipostage, FacturationModeleEdition)
        Private Shared ReadOnly _Lock As New Object

        Public Sub New(ByVal codeModele As IdPublipostage, ByVal typeDocument As TypeDocEdit, ByVal libelle As String)
            _CodeModele = codeModele
            _TypeDocument = typeDocument
            _Libelle = If(libelle, String.Empty)
        End Sub

#Region " Propriétés "

        ''' <summary>Identifiant du modèle (code modèle des publipostages).</summary>
        Public ReadOnly Property CodeModele As IdPublipostage
            Get
                Return _CodeModele
            End Get
        End Property

        ''' <summary>Type de document produit par le modèle.</summary>
        Public ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return _TypeDocument
            End Get
        End Property

        Public ReadOnly Property Libelle As String
            Get
                Return _Libelle
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _Libelle
        End Function

#End Region

#Region " Méthodes partagées "

        ''' <summary>
        ''' Le modèle dont le code (valeur numérique de <see cref="IdPublipostage"/>, sous forme de chaîne) est donné ;
        ''' Nothing pour un code vide, non numérique ou inconnu.
        ''' </summary>
        Public Shared Function GetModele(ByVal codeModele As String) As FacturationModeleEdition
            Dim id As Integer
            If String.IsNullOrWhiteSpace(codeModele) OrElse Not Integer.TryParse(codeModele.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id) Then
                Return Nothing
            End If
            Return GetModele(CType(id, IdPublipostage))
        End Function

        Public Shared Function GetModele(ByVal codeModele As IdPublipostage) As FacturationModeleEdition
            Dim modele As FacturationModeleEdition = Nothing
            If Modeles.TryGetValue(codeModele, modele) Then Return modele
            Return Nothing
        End Function

        ''' <summary>Tous les modèles enregistrés.</summary>
        Public Shared ReadOnly Property Modeles As IReadOnlyDictionary(Of IdPublipostage, FacturationModeleEdition)
            Get
                SyncLock _Lock
                    If _Modeles Is Nothing Then _Modeles = LoadModeles()
                    Return _Modeles
                End SyncLock
            End Get
        End Property

        ''' <summary>Oublie les modèles lus : ils seront relus au prochain accès.</summary>
        Public Shared Sub ResetDictionary()
            SyncLock _Lock
                _Modeles = Nothing
            End SyncLock
        End Sub

        Private Shared Function LoadModeles() As Dictionary(Of IdPublipostage, FacturationModeleEdition)
            Dim dic As New Dictionary(Of IdPublipostage, FacturationModeleEdition)
            Dim wrk As GallaTor.Data.SqlServer.SqlServerWorker = CType(Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker)
            Dim dt As DataTable = wrk.GetDataTable(CommandType.StoredProcedure, "dbo.sp_getcol_FAC_EDI_MODELE")
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim id As IdPublipostage = CType(CInt(row.Item("IdModele")), IdPublipostage)
                    If Not dic.ContainsKey(id) Then
                        dic.Add(id, New FacturationModeleEdition(id, CType(CInt(row.Item("TypeDocument")), TypeDocEdit),
                                                                 If(row.IsNull("LibModele"), String.Empty, row.Item("LibModele").ToString())))
                    End If
                Next
            End If
            Return dic
        End Function

#End Region

    End Class
End Namespace
