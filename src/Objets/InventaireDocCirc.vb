' Reads circulation-document stock movements from a read-only database view through stored
' procedures, either as single entities or as a whole collection, and computes the remaining
' stock. Load fetches one row by source and unique id. FillEntityFromDataRow maps its columns,
' including the optional order reference used to build the source label. Saving a single entity is
' refused with NotSupportedException. The collection's loaders attach the caller's progress
' handler to the data worker before the call and detach it afterwards.
Imports Microsoft.Data.SqlClient
Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.InterServices.Objets
Imports Lordaren.Objets.Core

Namespace Objets

   Public NotInheritable Class InventaireDocCirc
      Inherits BaseMvtDocCirc

#Region "Create"

      Public Sub New()
         MyBase.New()
      End Sub

      Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
         MyBase.New(dRow, rowPosition)
      End Sub

      Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
         Get
            ' Reloading reads the same row again by source and id, so both must already be filled.
            Return ReadData(SourceMvtDocCirc, UniqueId)
         End Get
      End Property

      Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
         Get
            ' Single movements are read-only, so any update path on one ends here.
            Throw New NotSupportedException()
         End Get
      End Property

      Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
         Throw New NotSupportedException()
      End Function

#End Region

      Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
         If (dRow Is Nothing) Then Throw New ArgumentNullException("dRow")

         ' UniqueId, SourceMvt and NumCommande are converted directly; a null UniqueId or
         ' SourceMvt makes the conversion throw, while the order fields below accept nulls.
         MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow("UniqueId"), Integer))

         _SourceMvtDocCirc = CType(CType(dRow("SourceMvt"), Integer), SourceMvtDocCirc)
         ' Year and organisme stay Nothing when their columns are null; they are used only to
         ' build the order label.
         _Annee = If(dRow.IsNull("CdAnnee"), Nothing, New GallaTor.Objets.References.Annee(dRow.Item("CdAnnee").ToString()))
         _Organisme = If(dRow.IsNull("CdOrganisme"), Nothing, Organisme.GetOrganisme(dRow.Item("CdOrganisme").ToString()))
         ' A null order number becomes 0.
         _NumCommande = If(dRow.IsNull("NumCommande"), CShort(0), CShort(dRow.Item("NumCommande")))

         MyBase.FillEntityFromDataRow(dRow, rowPosition)
      End Sub

      Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)
         If e Is Nothing Then Throw New ArgumentNullException("e")

         MyBase.OnValidating(e)

         ' A movement with zero documents is rejected after the base checks have run: the user is
         ' warned and validation fails.
         If (Me.NombreDocuments = Decimal.Zero) Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le nombre de documents de circulation doit différent de zéro !")
            e.Validated = False
         End If
      End Sub

#Region "Properties"

      Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
         Get
            Return UniqueId.ToString()
         End Get
      End Property

      Public Overrides ReadOnly Property TypeEntiteMetier() As String
         Get
            Return "Mouvement de document de circulation"
         End Get
      End Property

      Private _SourceMvtDocCirc As Lordaren.Facturation.Objets.SourceMvtDocCirc

      Public ReadOnly Property SourceMvtDocCirc() As Lordaren.Facturation.Objets.SourceMvtDocCirc
         Get
            Return _SourceMvtDocCirc
         End Get
      End Property

      Private _Annee As GallaTor.Objets.References.Annee

      Private _Organisme As Organisme

      Private _NumCommande As Short

      Public ReadOnly Property LibelleSourceMvtDocCirc() As String
         Get
            ' Example: a movement from Commande gets "Commande " followed by the full number built
            ' from organisme, year and order number; a source not listed here yields the error
            ' marker.
            Select Case SourceMvtDocCirc
               Case SourceMvtDocCirc.TableMvtDocCirc
                  Return "Saisie directe"
               Case SourceMvtDocCirc.Commande
                  Return "Commande " & Commande.BuildNumeroCommandeComplet(_Organisme, _Annee, _NumCommande)
               Case Else
                  Return "## ERROR ##"
            End Select
         End Get
      End Property

#End Region

#Region "Methodes Statiques"

      Private Shared Function ReadData(ByVal source As SourceMvtDocCirc, ByVal uniqueId As Integer) As DataRow
         ' Chargement en base de données ; la table est en lecture seule !
         Dim oDBWorker As SqlServerWorker = NewInterServicesDataWorker.NewInstance()
         ' Returns the single row matching source and id; Load treats a Nothing row as not found.
         Return oDBWorker.GetDataRow(CommandType.StoredProcedure,
                                     "dbo.sp_get_V_INVENTAIRE_DOC_CIRC",
                                     New SqlParameter("@SourceMvt", source),
                                     New SqlParameter("@UniqueId", uniqueId)
                                     )
      End Function

      Public Shared Function Load(ByVal source As SourceMvtDocCirc, ByVal uniqueId As Integer) As InventaireDocCirc
         ' Ids of zero or below are treated as absent and never reach the database.
         If (uniqueId <= 0) Then
            Return Nothing
         End If

         Dim row As DataRow = ReadData(source, uniqueId)
         ' The row is passed with position 1, as the only row loaded.
         Return If(row Is Nothing, Nothing, New InventaireDocCirc(row, 1))
      End Function

#End Region

   End Class

   Public NotInheritable Class InventaireDocCircCollection
      Inherits BaseUpdatableDataEntityCollection(Of InventaireDocCirc)

#Region "Create"

      Private Sub New()
         MyBase.New()
      End Sub

      Public Shared Function NewInstance() As InventaireDocCircCollection
         Return New InventaireDocCircCollection()
      End Function

      Public Shared Function NewInstance(ByVal queryResult As System.Collections.Generic.IEnumerable(Of InventaireDocCirc)) As InventaireDocCircCollection
         Dim oCol As InventaireDocCircCollection = NewInstance()
         oCol.InitializeCollection(queryResult)
         Return oCol
      End Function

      Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
         Get
            ' Unlike the single entity, the collection supplies a data worker for updates.
            Return NewInterServicesDataWorker.NewInstance()
         End Get
      End Property

#End Region

#Region "Methods to get data from database"

      Public Shared Function Load() As InventaireDocCircCollection
         Return InternalLoad(Nothing)
      End Function

      Public Shared Function Load(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As InventaireDocCircCollection
         Return InternalLoad(handler)
      End Function

      Public Shared Function GiveStockRestant() As Decimal
         Return InternalGiveStockRestant(Nothing)
      End Function

      Public Shared Function GiveStockRestant(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As Decimal
         Return InternalGiveStockRestant(handler)
      End Function

      Private Shared Function InternalLoad(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As InventaireDocCircCollection
         Dim oDBWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()
         Dim oCol As New InventaireDocCircCollection()

         ' The handler is wired to both the collection and the worker so that progress events from
         ' the load reach the caller; the matching disconnect below runs whether or not a table
         ' came back.
         ConnectDataProcessingEvents(oCol, oDBWorker, handler)

         ' Chargement en base de données ; la table est en lecture seule !
         Dim oDataTable As DataTable = oDBWorker.GetDataTable(handler, CommandType.StoredProcedure, "dbo.sp_getcol_V_INVENTAIRE_DOC_CIRC")

         If (oDataTable Is Nothing) Then
            ' A missing table yields Nothing rather than an empty collection, so callers must
            ' check for it.
            oCol = Nothing
         Else
            oCol.Fill(True, False, oDataTable)
         End If

         DisconnectDataProcessingEvents(oCol, oDBWorker, handler)

         Return oCol
      End Function

      Private Shared Function InternalGiveStockRestant(ByVal handler As EventHandler(Of DataProcessingEventArgs)) As Decimal
         Dim oDBWorker As NewLordarenDataWorker = NewInterServicesDataWorker.NewInstance()

         ' Same attach-then-detach pattern as InternalLoad, but only the worker is involved since
         ' no collection is built.
         ConnectDataProcessingEvents(oDBWorker, handler)

         ' Chargement en base de données ; la table est en lecture seule !
         Dim result As Object = oDBWorker.ExecuteScalar(handler, CommandType.StoredProcedure, "dbo.sp_Give_StockRestant_V_INVENTAIRE_DOC_CIRC")

         DisconnectDataProcessingEvents(oDBWorker, handler)

         ' A Nothing scalar is reported as a remaining stock of 0.
         Return If(result Is Nothing, CDec(0), CDec(result))
      End Function

#End Region

   End Class

End Namespace
