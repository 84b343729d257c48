' EcheancePrelAuto is a database entity holding a pair of dates for an automatic debit schedule:
' an exchange date that acts as its key and a settlement date. It also carries a reference date
' used only to build a display label. Rows are read and checked by exchange date through
' dbo.sp_get_FAC_PREL_AUTO_ECHEANCE and related procedures. Saves send the mode and both dates to
' dbo.Action_FAC_PREL_AUTO_ECHEANCE. OnValidating requires both dates, an exchange date strictly
' before the settlement date, and, for a new entity, an exchange date not already stored. The
' reference date comes from DateOnlyHelper.Now and never touches the database.
Option Strict On

Imports System.Runtime.Serialization

Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core

Imports GallaTor.Objets.Core.SqlServer

Namespace Objets

  ''' <summary>
  ''' Classe d'Echéance pour le Prélèvement Automatique
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class EcheancePrelAuto

    Inherits SqlServerUpdatableDataEntity

    Implements ICopyable(Of EcheancePrelAuto)

#Region "Constructors"

    Public Sub New()

      MyBase.New()
      ' Both the public constructor and the row constructor seed the label reference with
      ' DateOnlyHelper.Now, because no column supplies it.
      _DtRefLibelle = DateOnlyHelper.Now
    End Sub

    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)

      MyBase.New(dRow, rowPosition)
      _DtRefLibelle = DateOnlyHelper.Now
    End Sub

#Region "Serialization"

    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

    Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)

      ArgumentNullException.ThrowIfNull(writer)

      MyBase.InternalSerializeOwnedData(writer, context)
      writer.WriteOptimized(_DtEchange)
      writer.WriteOptimized(_DtReglement)
      ' The reference date is serialized even though the database ignores it, so a deserialized
      ' instance shows the same label. The read order in InternalDeserializeOwnedData must stay in
      ' step with this one.
      writer.WriteOptimized(_DtRefLibelle)
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)

      ArgumentNullException.ThrowIfNull(reader)

      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        _DtEchange = .ReadOptimizedDateOnly()
        _DtReglement = .ReadOptimizedDateOnly()
        _DtRefLibelle = .ReadOptimizedDateOnly()
      End With
    End Sub

#End Region

    Public Shadows Function Copy() As EcheancePrelAuto Implements ICopyable(Of EcheancePrelAuto).Copy
      Return CType(MyBase.CopyCore, EcheancePrelAuto)
    End Function

    Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
      Get
        ' The exchange date is the lookup key. Reloading after DateEchange has changed reads the
        ' row for the new date, not the stored one.
        Return ReadData(_DtEchange)
      End Get
    End Property

#End Region

#Region "Database Methods"

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return Data.NewInterServicesDataWorker.NewInstance
      End Get
    End Property

    ''' <summary>
    ''' Sauvegarde l'objet dans la Base de Données
    ''' </summary>
    ''' <returns>True si la méthode a réussi sinon False</returns>
    Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean

      Dim qmr As QueryResult
      Dim mParam As New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1)
      Dim dtEchange As New Microsoft.Data.SqlClient.SqlParameter("@DtEchange", SqlDbType.DateTime)
      Dim dtReglement As New Microsoft.Data.SqlClient.SqlParameter("@DtReglement", SqlDbType.DateTime)
      mParam.Value = FillParameter(mode)
      ' Only the two dates are sent, each in a DateTime parameter. The reference date has no
      ' parameter and is never persisted.
      dtEchange.Value = FillParameter(DateEchange)
      dtReglement.Value = FillParameter(DateReglement)

      qmr = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_PREL_AUTO_ECHEANCE", mParam, dtEchange, dtReglement)
      Return ProcessEntityWithUpdateResults(qmr)
    End Function

#End Region

#Region "Methods copying on DataObjectState = View"

    ''' <summary>
    ''' Remplit les données de l'Echéance de PA avec le DataRow inclus dans le DataReader
    ''' </summary>
    ''' <param name="dRow">Un DataRow rempli par une lecture de données</param>
    ''' <param name="rowPosition">Valeur de position dans le DataReader</param>     
    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)

      ArgumentNullException.ThrowIfNull(dRow)

      ' Only the two stored dates are filled; _DtRefLibelle keeps the value set by the
      ' constructor.
      _DtEchange = DateOnlyHelper.FromDB(dRow, "DtEchange")
      _DtReglement = DateOnlyHelper.FromDB(dRow, "DtReglement")
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' Valide l'état de l'entité par rapport à ses propriétés, états et éléments liés
    ''' </summary>
    ''' <param name="e">Une instance de classe ValidatingEventArgs</param>
    Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

      ArgumentNullException.ThrowIfNull(e)

      MyBase.OnValidating(e)

      ' A DateOnly equal to Nothing is its default value, so an unset date fails here. Checks stop
      ' at the first failure. For example, exchange 10/03 with settlement 10/03 fails the ordering
      ' test, because equal dates count as invalid.
      If _DtEchange = Nothing Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le date d'échange est obligatoire !")
        e.Validated = False
      ElseIf _DtReglement = Nothing Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le date de règlement est obligatoire !")
        e.Validated = False
      ElseIf _DtEchange >= _DtReglement Then
        UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date d'échange ne doit pas être supérieure ou égale à la date de règlement !")
        e.Validated = False
      ElseIf DataState = DataState.New AndAlso IdExists(_DtEchange) Then
        UserMessage.MessageWarning(WarnTitleUidExists, "La date d'échange '{0}' n'est pas valide car elle existe déjà !", _DtEchange.ToShortDateString)
        e.Validated = False
      End If
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
      Get
        ' The identity is the exchange date in the current culture's short date format, matching
        ' its role as the key.
        Return DateEchange.ToShortDateString
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier() As String
      Get
        Return "Echéance de prélèvement automatique"
      End Get
    End Property

    Private _DtEchange As DateOnly
    Public Property DateEchange() As DateOnly
      Get
        Return _DtEchange
      End Get
      Set(ByVal value As DateOnly)
        ' Object.Equals boxes both DateOnly values and compares them by value, so assigning the
        ' same date raises no notification.
        If Not Object.Equals(_DtEchange, value) Then
          OnPropertyChanging("DateEchange")
          _DtEchange = value
          OnPropertyChanged("DateEchange")
        End If
      End Set
    End Property

    Private _DtReglement As DateOnly
    Public Property DateReglement() As DateOnly
      Get
        Return _DtReglement
      End Get
      Set(ByVal value As DateOnly)
        If Not Object.Equals(_DtReglement, value) Then
          OnPropertyChanging("DateReglement")
          _DtReglement = value
          OnPropertyChanged("DateReglement")
        End If
      End Set
    End Property

    Public ReadOnly Property LibelleComplet() As String
      Get
        ' The first number is the day count from the reference date to the exchange date.
        ' Reference 01/03 with exchange 05/03 gives "Prel. 4j", and an exchange date before the
        ' reference gives a negative count. Both dates use the "ddd dd/MM/yy" pattern.
        Return "Prel. {0}j -> Ech: {1} | Regl: {2}".ToFormatInvariant(
                             (_DtEchange.DayNumber - _DtRefLibelle.DayNumber).ToNumberInvariantString,
                             _DtEchange.ToCustomString("ddd dd/MM/yy"), _DtReglement.ToCustomString("ddd dd/MM/yy"))
      End Get
    End Property

    Private _DtRefLibelle As DateOnly
    Public Property DateReferenceLibelle() As DateOnly
      Get
        Return _DtRefLibelle
      End Get
      Set(ByVal value As DateOnly)
        ' There is no equality check, so every assignment raises the LibelleComplet notifications.
        ' The change is wrapped between LockDateStateValue and UnlockDataStateValue, using the
        ' guid that the first call returns.
        Dim lockGuid = LockDateStateValue()

        OnPropertyChanging("LibelleComplet")
        _DtRefLibelle = value
        OnPropertyChanged("LibelleComplet")
        UnlockDataStateValue(lockGuid)
      End Set
    End Property

#End Region

#Region "Shared methods"

    Private Shared Function ReadData(ByVal dtEchange As DateOnly) As DataRow
      Return Data.NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_PREL_AUTO_ECHEANCE",
                                                          New Microsoft.Data.SqlClient.SqlParameter("@DtEchange", dtEchange))
    End Function

    ''' <summary>
    ''' Charge les informations d'une Echéance de prélèvement automatiques
    ''' </summary>
    ''' <param name="dtEchange">Une date d'échange</param>
    ''' <returns>Une nouvelle instance de la classe EcheancePrelAuto, 
    ''' ou Nothing si une erreur inconnue se produit</returns>
    Public Shared Function Load(ByVal dtEchange As DateOnly) As EcheancePrelAuto
      ' When no row comes back, Load is never assigned and the function returns its default,
      ' Nothing.
      Dim dRow = ReadData(dtEchange)
      If dRow IsNot Nothing Then
        Load = New EcheancePrelAuto(dRow, 1)
      End If
    End Function

    ''' <summary>
    ''' Charge les informations de l'Echéance de prélèvement automatiques
    ''' suivante par rapport à une date de recherche
    ''' </summary>
    ''' <param name="dtRech">Une date de recherche</param>
    ''' <returns>Une nouvelle instance de la classe EcheancePrelAuto, 
    ''' ou Nothing si une erreur inconnue se produit</returns>
    Public Shared Function LoadNext(ByVal dtRech As Date) As EcheancePrelAuto
      ' This takes a full Date rather than a DateOnly. It returns an entity built from whatever
      ' single row the procedure selects, or Nothing when there is none.
      Dim dRow = Data.NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_PREL_AUTO_ECHEANCE_Next",
                                                                        New Microsoft.Data.SqlClient.SqlParameter("@DtRech", dtRech))
      If dRow IsNot Nothing Then
        LoadNext = New EcheancePrelAuto(dRow, 1)
      End If
    End Function

    Public Shared Function IdExists(ByVal dtEchange As DateOnly) As Boolean
      ' CInt converts the scalar, and any result above zero means the exchange date is already
      ' taken.
      IdExists = CInt(Data.NewInterServicesDataWorker.NewInstance().ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getexists_FAC_PREL_AUTO_ECHEANCE",
                                                                      New Microsoft.Data.SqlClient.SqlParameter("@DtEchange", dtEchange))) > 0
    End Function

#End Region

  End Class

End Namespace
