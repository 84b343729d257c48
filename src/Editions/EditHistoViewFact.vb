' Presents one historised Facturation edition at one follow-up rank for consultation. A view is
' read by id and rank, then rebuilt by loading the underlying EditHistoFact separately and calling
' CreateView with the row's rank. Most exposed properties simply forward to that EditHistoFact.
' Saving is delegated to the EditHistoFact, and deletion chooses between deleting the whole
' edition and deleting only its last follow-up rank.
Imports GallaTor.Extensions

Namespace Editions
    ''' <summary>
    ''' La classe <see cref="EditHistoViewFact">EditHistoViewFact</see> permet la consultation des éditions du module Facturation historisées.
    ''' Elle aggrége <see cref="EditHistoFact">l'édition historisée</see> concernée avec de nombreuses autres informations.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoViewFact
        Inherits GallaTor.Objets.Editions.SqlServer.SqlServerBaseEditHistoView
        Implements GallaTor.Objets.Core.ICopyable(Of EditHistoViewFact)

#Region " Méthodes New "

        ''' <summary>
        ''' Builds a view directly from an already loaded edition and a rank, without reading any
        ''' row.
        ''' </summary>
        Public Sub New(ByVal editHisto As EditHistoFact, ByVal rang As Byte)
            MyBase.New(editHisto, rang)
        End Sub

        ''' <summary>
        ''' Row constructor; Load below calls it with a row position of 1.
        ''' </summary>
        Private Sub New(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
            ' NOP
        End Sub

#End Region

#Region " Serialisation "

        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            ' NOP
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
            ' NOP
        End Sub

#End Region

#Region " Duplication "

        ''' <summary>
        ''' Shadows the base Copy so that callers get the typed result; it relies on CopyCore
        ''' returning an EditHistoViewFact, and DirectCast throws otherwise.
        ''' </summary>
        Public Shadows Function Copy() As EditHistoViewFact Implements GallaTor.Objets.Core.ICopyable(Of EditHistoViewFact).Copy
            Return DirectCast(MyBase.CopyCore, EditHistoViewFact)
        End Function

#End Region

#Region " Implémentation de GallaTor.Objets.Editions.SqlServer.BaseEditHistoView "

        ''' <summary>
        ''' This and the three tiers properties below read through EditHisto, so they depend on the
        ''' underlying edition having been loaded.
        ''' </summary>
        Public Overrides ReadOnly Property DenominationTiers() As String
            Get
                Return Me.EditHisto.DenominationTiers
            End Get
        End Property

        Public Overrides ReadOnly Property DenominationCourteTiers() As String
            Get
                Return Me.EditHisto.DenominationCourteTiers
            End Get
        End Property

        Public Overrides ReadOnly Property CommuneTiers() As String
            Get
                Return Me.EditHisto.CommuneTiers
            End Get
        End Property

        Public Overrides ReadOnly Property IdentifiantTiers() As String
            Get
                Return Me.EditHisto.IdentifiantTiers
            End Get
        End Property

        ''' <summary>
        ''' Re-reads the view row by the pair Id and Rang, through the same ReadData that Load uses.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
            Get
                Return EditHistoViewFact.ReadData(MyBase.Id, MyBase.Rang)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' Cet objet est marqué non modifiable. Cependant, la mécanique de l'autojournalisation
        ''' utilise cette méthode afin d'appliquer sur la base de données les modifications réalisées
        ''' de manière automatique. On s'en sert donc pour stocker les modifications dans la 
        ''' DB depuis cette vue en lecture seule.
        ''' </summary>
        ''' <param name="mode">Le mode d'exécution à utiliser pour le traitement de sauvegarde en DB. Voir
        ''' <see cref="M:GallaTor.DataEntity.SaveToDatabase">Sauvegarder en DB</see>.</param>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            ' Only the underlying edition is saved; its Boolean result is turned into a
            ' QueryResult of -1 on failure or 1 on success, so the base handles the outcome like a
            ' row count.
            Dim br As Boolean = Me.EditHisto.SaveToDatabase()
            If (br = False) Then
                Return MyBase.ProcessEntityWithUpdateResults(New GallaTor.Data.QueryResult(-1))
            Else
                Return MyBase.ProcessEntityWithUpdateResults(New GallaTor.Data.QueryResult(1))
            End If
        End Function

        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            If (dRow Is Nothing) Then
                Throw New ArgumentNullException(NameOf(dRow))
            End If
            ' The row supplies only IDEditHisto and Rang. The edition is loaded with its own
            ' query, so filling one view costs a second database read.
            Dim editHisto As EditHistoFact = EditHistoFact.Load(CInt(dRow.Item("IDEditHisto")))
            ' A missing edition aborts the fill with an exception rather than leaving a view
            ' without an edition.
            If (editHisto Is Nothing) Then
                Throw New InvalidOperationException("L'initialisation de l'objet <EditHistoViewFact> à partir de la base de données a échouée car il n'a pas été possible de charger correctement l'objet <EditHistoFact> sous-jacent.")
            Else
                CreateView(editHisto, CByte(dRow.Item("Rang")))
            End If
        End Sub

        Public Overrides Function Delete() As Boolean
            ' Deleting a view that is already deleted reports success without touching the
            ' database.
            If (Me.DataState = GallaTor.Objets.Core.DataState.Deleted) Then
                Return True
            End If
            ' Only the latest rank can be deleted. Any other rank shows a critical message to the
            ' user and returns False.
            If (MyBase.EstDernierRang() = False) Then
                GallaTor.UI.Core.UserMessage.MessageCritical(MyBase.WarnTitleSuppressionImpossible, "La suppression de cette édition est impossible car elle n'est pas la dernière en date.")
                Return False
            End If
            ' When the edition has exactly one follow-up and this view is rank 0, the whole
            ' edition is deleted; otherwise only this rank is removed.
            If (Me.EditHisto.Suivis.Count = 1 And MyBase.Rang = 0) Then
                If (Me.EditHisto.Delete() = False) Then
                    Return False
                End If
            Else
                ' For rank 2, for example, Suivis(1), the previous rank, has its relaunch response
                ' cancelled and then DeleteSuivi(2) runs. An invoice link uses the "suivie"
                ' variant of the cancel call.
                Dim rng As Byte = MyBase.Rang
                If (Me.EditHisto.ExternalLink.TypeObjet = LinkedObject.Facture) Then
                    Me.EditHisto.Suivis(rng - 1).AnnulerRelanceReponseEditionSuivie()
                Else
                    Me.EditHisto.Suivis(rng - 1).AnnulerRelanceReponseEdition()
                End If
                ' If removing the rank fails, the method stops before the base Delete, so the view
                ' is not marked deleted.
                If (Me.EditHisto.DeleteSuivi(rng) = False) Then
                    Return False
                End If
            End If
            ' Reached only after the edition or its last rank was deleted successfully.
            Return MyBase.Delete()
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                ' Has the form "<Id> - Rang:<Rang>", with both numbers formatted by the GallaTor
                ' extension methods.
                Return Me.Id.ToNumberInvariantString() & " - Rang:" & Me.Rang.ToNumberString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Vue Edition historisée (Facturation)"
            End Get
        End Property

#End Region

#Region " Propriétés exposées "

        ''' <summary>
        ''' Every forwarding property below depends on this cast, so the base must hold an
        ''' EditHistoFact.
        ''' </summary>
        Public ReadOnly Property EditHisto() As EditHistoFact
            Get
                Return DirectCast(MyBase.InternalEditHisto, EditHistoFact)
            End Get
        End Property

        Public ReadOnly Property Tiers() As InterServices.Objets.Tiers
            Get
                Return Me.EditHisto.Tiers
            End Get
        End Property

        Public ReadOnly Property Annee() As GallaTor.Objets.References.Annee
            Get
                Return Me.EditHisto.Annee
            End Get
        End Property

        Public ReadOnly Property AnneeNotation4Chiffes() As String
            Get
                Return Me.EditHisto.Annee.Notation4Chiffres
            End Get
        End Property

        Public ReadOnly Property CodeOrganisme() As String
            Get
                Return Me.EditHisto.CodeOrganisme
            End Get
        End Property

        Public ReadOnly Property Organisme() As InterServices.Objets.Organisme
            Get
                Return Me.EditHisto.Organisme
            End Get
        End Property

        Public ReadOnly Property LibelleOrganismeNomCourt() As String
            Get
                Return Me.EditHisto.LibelleOrganismeNomCourt
            End Get
        End Property

        Public ReadOnly Property LibelleOrganismeNomLong() As String
            Get
                Return Me.EditHisto.LibelleOrganismeNomLong
            End Get
        End Property

        ''' <summary>
        ''' Shadows the base link to return it typed for Facturation; the DirectCast throws if the
        ''' base holds another link type.
        ''' </summary>
        Public Shadows ReadOnly Property ExternalLink() As EditLinkedObjectFact
            Get
                Return DirectCast(MyBase.ExternalLink, EditLinkedObjectFact)
            End Get
        End Property

        Public ReadOnly Property LinkedFacture() As Objets.Facture
            Get
                Return Me.EditHisto.LinkedFacture
            End Get
        End Property

        Public ReadOnly Property LinkedCommande() As Objets.Commande
            Get
                Return Me.EditHisto.LinkedCommande
            End Get
        End Property

        Public ReadOnly Property Modele() As FacturationModeleEdition
            Get
                Return Me.EditHisto.Modele
            End Get
        End Property

#End Region

#Region " Méthodes de Fabrique "

        ''' <summary>
        ''' As in the follow-up class, the factory's worker is cast to SqlServerWorker, and CType
        ''' throws if another worker type is returned.
        ''' </summary>
        Private Shared Function ReadData(ByVal idEditHisto As Integer, ByVal rang As Byte) As System.Data.DataRow
            Dim wrk As GallaTor.Data.SqlServer.SqlServerWorker = CType(Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker)
            Return wrk.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_V_FAC_EDI_HISTO", _
                                  New Microsoft.Data.SqlClient.SqlParameter("@IdEditHisto", idEditHisto), _
                                  New Microsoft.Data.SqlClient.SqlParameter("@Rang", rang))
        End Function

        ''' <summary>
        ''' Returns Nothing when no view row matches the id and rank pair.
        ''' </summary>
        Public Shared Overloads Function Load(ByVal idEditHisto As Integer, ByVal rang As Byte) As EditHistoViewFact
            Dim dr As DataRow = ReadData(idEditHisto, rang)
            If (dr IsNot Nothing) Then
                Return New EditHistoViewFact(dr, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region

    End Class
End Namespace
