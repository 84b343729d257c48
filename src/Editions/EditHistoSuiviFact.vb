' Holds one follow-up rank of a historised Facturation edition. Each object is identified by the
' pair CodeEditHisto and Rang. It is read from one row by that pair, written back through a single
' action stored procedure with a mode, and it can query the highest rank recorded for its edition.
Namespace Editions
    ''' <summary>
    ''' Objet métier suivi de <see cref="EditHistoFact">édition/historisation</see> utilisé par la mécanique des lettres
    ''' de relance automatique du module Facturation.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoSuiviFact
        Inherits GallaTor.Objets.Editions.SqlServer.SqlServerBaseEditHistoSuivi

#Region " Méthodes New "

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Row constructor; Load below calls it with a row position of 1.
        ''' </summary>
        Private Sub New(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
            ' NOP
        End Sub

        Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            ' NOP
        End Sub

#End Region

#Region " Implémentation de GallaTor.Objets.Editions.SqlServer.BaseEditHistoSuivi "

        ''' <summary>
        ''' Re-reads this object's row by its composite key, CodeEditHisto plus Rang, through the
        ''' same ReadData that Load uses.
        ''' </summary>
        Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
            Get
                Return EditHistoSuiviFact.ReadData(MyBase.CodeEditHisto, MyBase.Rang)
            End Get
        End Property

        Protected Overrides ReadOnly Property UpdateDataWorker() As GallaTor.Data.DBWorker
            Get
                Return Data.NewInterServicesDataWorker.NewInstance
            End Get
        End Property

        ''' <summary>
        ''' Cet objet est modifiable.
        ''' Méthode chargée de stocker les données de cet objet dans la base de données sous-jacente
        ''' </summary>
        ''' <param name="mode">Le mode d'exécution à utiliser pour le traitement de sauvegarde en DB. Voir
        ''' <see cref="M:GallaTor.DataEntity.SaveToDatabase">Sauvegarder en DB</see>.</param>
        Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
            ' Every value goes through FillParameter except Rang, which is assigned directly; the
            ' mode is sent as a one-character parameter.
            Dim spMODE As New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1)
            Dim spCODEEDITHISTO As New Microsoft.Data.SqlClient.SqlParameter("@CdEditHisto", SqlDbType.Int)
            Dim spRANG As New Microsoft.Data.SqlClient.SqlParameter("@Rang", SqlDbType.TinyInt)
            Dim spDATEHEUREEDITION As New Microsoft.Data.SqlClient.SqlParameter("@DtHeEdition", SqlDbType.DateTime)
            Dim spSUIVIREPONSE As New Microsoft.Data.SqlClient.SqlParameter("@SuiviReponse", SqlDbType.Bit)
            Dim spCODEREPONSE As New Microsoft.Data.SqlClient.SqlParameter("@CdReponse", SqlDbType.Char, 2)
            Dim spDATEREPONSE As New Microsoft.Data.SqlClient.SqlParameter("@DtReponse", SqlDbType.DateTime)
            spMODE.Value = MyBase.FillParameter(mode)
            spCODEEDITHISTO.Value = MyBase.FillParameter(MyBase.CodeEditHisto)
            spRANG.Value = MyBase.Rang
            spDATEHEUREEDITION.Value = MyBase.FillParameter(DateHeureEdition)
            spSUIVIREPONSE.Value = MyBase.FillParameter(SuiviReponse)
            spCODEREPONSE.Value = MyBase.FillParameter(CodeReponse)
            spDATEREPONSE.Value = MyBase.FillParameter(DateReponse)
            Dim qr As GallaTor.Data.QueryResult = MyBase.ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_EDI_HISTO_SUIVI", _
                                                                  spMODE, spCODEEDITHISTO, spRANG, spDATEHEUREEDITION, _
                                                                  spSUIVIREPONSE, spDATEREPONSE, spCODEREPONSE)
            ' The query result is given to the base, and the base's return value becomes the
            ' outcome of the save.
            Return MyBase.ProcessEntityWithUpdateResults(qr)
        End Function

        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
            If (dRow Is Nothing) Then
                Throw New ArgumentNullException(NameOf(dRow))
            End If
            ' The base fields are filled first, then this table's columns. The casts on
            ' CdEditHisto, Rang, DtHeEdition and SuiviReponse throw if those columns hold DBNull,
            ' and CByte also throws for a Rang above 255.
            MyBase.FillEntityFromDataRow(dRow, rowPosition)
            MyBase.CodeEditHisto = CInt(dRow.Item("CdEditHisto"))
            MyBase.Rang = CByte(dRow.Item("Rang"))
            MyBase.DateHeureEdition = CDate(dRow.Item("DtHeEdition"))
            MyBase.SuiviReponse = CBool(dRow.Item("SuiviReponse"))
            ' The nullable columns map to sentinel values: a null CdReponse becomes String.Empty
            ' and a null DtReponse becomes DateTime.MinValue, so readers must test for those
            ' values rather than for Nothing.
            MyBase.CodeReponse = If(dRow.IsNull("CdReponse"), String.Empty, dRow.Item("CdReponse").ToString())
            MyBase.DateReponse = If(dRow.IsNull("DtReponse"), DateTime.MinValue, CDate(dRow.Item("DtReponse")))
        End Sub

        ''' <summary>
        ''' Renvoie le numéro de rang de relance maximal pour une édition historisée.
        ''' </summary>
        ''' <returns>Un <see cref="System.Byte">Byte</see> compris entre 0 et le numéro de rang maximal des</returns>
        Protected Overrides Function LoadRangMaximum() As Byte
            ' The factory's worker is cast to SqlServerWorker in order to use ExecuteScalar; CType
            ' throws InvalidCastException if the factory returns another worker type.
            Dim wrk As GallaTor.Data.SqlServer.SqlServerWorker = CType(Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker)
            Dim val As Object = wrk.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getmax_FAC_EDI_HISTO_SUIVI", _
                                                  New Microsoft.Data.SqlClient.SqlParameter("@CdEditHisto", MyBase.CodeEditHisto))
            ' Both a missing scalar and a NULL maximum, such as for an edition with no follow-up
            ' rows, yield 0; any other value is narrowed with CByte, which throws above 255.
            Return CByte(If(val Is Nothing OrElse val Is DBNull.Value, 0, val))
        End Function

#End Region

#Region " Méthodes de Fabrique "

        Private Shared Function ReadData(ByVal cdEditHisto As Integer, ByVal rang As Byte) As System.Data.DataRow
            Dim wrk As GallaTor.Data.SqlServer.SqlServerWorker = CType(Data.NewInterServicesDataWorker.NewInstance, GallaTor.Data.SqlServer.SqlServerWorker)
            Return wrk.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_EDI_HISTO_SUIVI", _
                                  New Microsoft.Data.SqlClient.SqlParameter("@CdEditHisto", cdEditHisto), _
                                  New Microsoft.Data.SqlClient.SqlParameter("@Rang", rang))
        End Function

        ''' <summary>
        ''' Returns Nothing when no row matches the code and rank pair.
        ''' </summary>
        Public Shared Overloads Function Load(cdEditHisto As Integer, rang As Byte) As EditHistoSuiviFact
            Dim dr As DataRow = ReadData(cdEditHisto, rang)
            If (dr IsNot Nothing) Then
                Return New EditHistoSuiviFact(dr, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region

    End Class
End Namespace
