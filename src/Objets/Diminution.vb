' Diminution is a database entity holding an amount split into HT, TVA and TTC, a UBE count, a CVO
' species code and a comment, tied to an invoice by its code. Rows from dbo.sp_get_FAC_DIMINUTION
' fill it through FillEntityFromDataRow. Edits go through setters that raise change notifications.
' OnValidating reports the first missing required value, and InternalSaveEntityToDatabase sends
' every field to dbo.Action_FAC_DIMINUTION. The related Facture is loaded lazily and cached until
' CodeFacture changes. The fast serializer writes and reads the same fields in one fixed order,
' including that cache.
Option Explicit On
Option Strict On

Imports GallaTor.Data
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core

Imports GallaTor.Objets.Core.SqlServer

Namespace Objets

  ''' <summary>
  ''' Classe des Diminutions
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class Diminution

    Inherits SqlServerUpdatableDataEntity

    Implements ICopyable(Of Diminution)

#Region "Constructors"

    Public Sub New()
      MyBase.New()
      ' A new entity starts with its own empty Montant, so the Libelle properties and OnValidating
      ' can read its parts before any amount is set.
      _Montant = New Montant
    End Sub

    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

#Region "Serialization"

    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
      ArgumentNullException.ThrowIfNull(writer)
      MyBase.InternalSerializeOwnedData(writer, context)
      ' The field order here must match InternalDeserializeOwnedData exactly. Adding or moving a
      ' field means changing both, or every later field is read from the wrong position.
      writer.WriteOptimized(_CdFacture)
      writer.WriteObject(_Montant)
      writer.WriteOptimized(_NbUbe)
      writer.WriteOptimized(_EspeceCVO)
      writer.WriteOptimized(_Commentaire)
      ' The cache flag and the cached Facture are written as well, so a deserialized instance
      ' keeps an already loaded invoice instead of querying again.
      writer.Write(_Loaded_Facture)
      writer.WriteObject(_Facture)
    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
      ArgumentNullException.ThrowIfNull(reader)
      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        _CdFacture = .ReadOptimizedInt32()
        _Montant = DirectCast(.ReadObject(), Montant)
        _NbUbe = .ReadOptimizedDecimal()
        _EspeceCVO = .ReadOptimizedString()
        _Commentaire = .ReadOptimizedString()
        _Loaded_Facture = .ReadBoolean()
        _Facture = DirectCast(.ReadObject(), Facture)
      End With
    End Sub

#End Region

    Public Shadows Function Copy() As Diminution Implements ICopyable(Of Diminution).Copy
      ' Shadows hides the base Copy behind a typed version. The DirectCast succeeds only if
      ' CopyCore returns a Diminution.
      Return DirectCast(MyBase.CopyCore, Diminution)
    End Function

    Protected Overrides ReadOnly Property ReloadDataRow() As System.Data.DataRow
      Get
        Return ReadData(IdDiminution)
      End Get
    End Property

#End Region

#Region "Database Methods"

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
      Get
        Return Data.NewInterServicesDataWorker.NewInstance()
      End Get
    End Property

#End Region

#Region "Methods copying on DataObjectState = View"

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As System.Data.DataRow, ByVal rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow)
      ' A fresh Montant replaces any earlier one, so amounts from a previous fill or an edit never
      ' mix into the reloaded values.
      _Montant = New Montant
      SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdDiminution")))
      _CdFacture = CInt(dRow("CdFacture"))
      _Montant.HT = CDec(dRow("MontantHT"))
      _Montant.Tva = CDec(dRow("MontantTVA"))
      _Montant.Ttc = CDec(dRow("MontantTTC"))
      _NbUbe = CDec(dRow("NbUbe"))
      ' Database nulls become String.Empty for both text columns, so these properties do not
      ' return Nothing right after a fill.
      _EspeceCVO = If(dRow.IsNull("EspeceCVO"), String.Empty, dRow("EspeceCVO").ToString)
      _Commentaire = If(dRow.IsNull("Commentaire"), String.Empty, dRow("Commentaire").ToString)
      ' Only the flag is reset here. The old _Facture stays in memory but is replaced on the next
      ' Facture read, because LoadRelatedFacture checks the flag.
      _Loaded_Facture = False
    End Sub

    ''' <inheritdoc />
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
        ' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
        Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_DIMINUTION",
            New Microsoft.Data.SqlClient.SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
            New Microsoft.Data.SqlClient.SqlParameter("@IdDiminution", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
            New Microsoft.Data.SqlClient.SqlParameter("@CdFacture", SqlDbType.Int) With {.Value = FillParameter(_CdFacture)},
            New Microsoft.Data.SqlClient.SqlParameter("@MontantHT", SqlDbType.Decimal) With {.Value = FillParameter(_Montant.HT)},
            New Microsoft.Data.SqlClient.SqlParameter("@MontantTVA", SqlDbType.Decimal) With {.Value = FillParameter(_Montant.Tva)},
            New Microsoft.Data.SqlClient.SqlParameter("@MontantTTC", SqlDbType.Decimal) With {.Value = FillParameter(_Montant.Ttc)},
            New Microsoft.Data.SqlClient.SqlParameter("@NbUbe", SqlDbType.Decimal) With {.Value = FillParameter(_NbUbe)},
            New Microsoft.Data.SqlClient.SqlParameter("@EspeceCVO", SqlDbType.VarChar) With {.Value = FillParameter(_EspeceCVO)},
            New Microsoft.Data.SqlClient.SqlParameter("@Commentaire", SqlDbType.VarChar) With {.Value = FillParameter(_Commentaire)})
        Return ProcessEntityWithUpdateResults(queryResult)
    End Function

#End Region

#Region "Validation"

    Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
      ArgumentNullException.ThrowIfNull(e)
      MyBase.OnValidating(e)
      ' For an Integer, comparing to Nothing means comparing to 0. Checks run in order and only
      ' the first failure is shown. For example, code 12 with HT 0 warns about HT alone. TVA is
      ' never checked, so a zero TVA passes.
      If _CdFacture = Nothing Then
        GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code de la facture rattachée est obligatoire !")
        e.Validated = False
      ElseIf _Montant.HT = 0 Then
        GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le montant HT doit être différent de zéro !")
        e.Validated = False
      ElseIf _Montant.Ttc = 0 Then
        GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le montant TTC doit être différent de zéro !")
        e.Validated = False
      End If
    End Sub

#End Region

#Region "Properties"

    Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
      Get
        Return IdDiminution.ToNumberInvariantString
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier() As String
      Get
        Return "Diminution"
      End Get
    End Property

    Public ReadOnly Property IdDiminution() As Integer
      Get
        Return CInt(DatabasePrimaryKeyValue)
      End Get
    End Property

    Private _CdFacture As Integer
    Public Property CodeFacture() As Integer
      Get
        Return _CdFacture
      End Get
      Set(ByVal value As Integer)
        ' An equal value returns without notifications. A real change also drops the cached
        ' Facture, so the next read loads the invoice for the new code.
        If Not _CdFacture.Equals(value) Then
          OnPropertyChanging("CodeFacture")
          _CdFacture = value
          InvalidateLoadedFacture()
          OnPropertyChanged("CodeFacture")
        End If
      End Set
    End Property

    Private _Montant As Montant
    Public Property Total As Montant
      Get
        Return _Montant
      End Get
      Set(ByVal value As Montant)
        If Not Object.Equals(_Montant, value) Then
          ' The three Libelle properties derive from _Montant, so they are announced together with
          ' Total. Equality follows Object.Equals, which compares references unless Montant
          ' overrides Equals.
          OnPropertyChanging("Total", "LibelleTotalHT", "LibelleTotalTva", "LibelleTotalTtc")
          _Montant = value
          OnPropertyChanged("Total", "LibelleTotalHT", "LibelleTotalTva", "LibelleTotalTtc")
        End If
      End Set
    End Property

    ''' <summary>
    ''' The labels pass 2 to ToCurrencyString. This class announces them only when Total is
    ''' replaced; changing HT, Tva or Ttc directly on the returned Montant raises nothing here.
    ''' </summary>
    Public ReadOnly Property LibelleTotalHT() As String
      Get
        Return _Montant.HT.ToCurrencyString(2)
      End Get
    End Property

    Public ReadOnly Property LibelleTotalTva() As String
      Get
        Return _Montant.Tva.ToCurrencyString(2)
      End Get
    End Property

    Public ReadOnly Property LibelleTotalTtc() As String
      Get
        Return _Montant.Ttc.ToCurrencyString(2)
      End Get
    End Property

    Private _NbUbe As Decimal
    Public Property NombreUbe() As Decimal
      Get
        Return _NbUbe
      End Get
      Set(ByVal value As Decimal)
        If Not _NbUbe.Equals(value) Then
          OnPropertyChanging("NombreUbe")
          _NbUbe = value
          OnPropertyChanged("NombreUbe")
        End If
      End Set
    End Property

    Private _EspeceCVO As String
    Public Property EspeceCvo() As String
      Get
        Return _EspeceCVO
      End Get
      Set(ByVal value As String)
        ' Object.Equals handles Nothing on either side. Assigning Nothing over Nothing does
        ' nothing, while Nothing versus String.Empty counts as a change.
        If Not Object.Equals(_EspeceCVO, value) Then
          OnPropertyChanging("EspeceCvo")
          _EspeceCVO = value
          OnPropertyChanged("EspeceCvo")
        End If
      End Set
    End Property

    Private _Commentaire As String
    Public Property Commentaire() As String
      Get
        Return _Commentaire
      End Get
      Set(ByVal value As String)
        If Not Object.Equals(_Commentaire, value) Then
          OnPropertyChanging("Commentaire")
          _Commentaire = value
          OnPropertyChanged("Commentaire")
        End If
      End Set
    End Property

#Region "Related objects"

    Private _Loaded_Facture As Boolean
    Private _Facture As Facture
    ''' <summary>
    ''' Reading this property queries the database the first time, and again after CodeFacture
    ''' changes or a refill. The query uses _CdFacture as it stands.
    ''' </summary>
    Public ReadOnly Property Facture() As Facture
      Get
        LoadRelatedFacture()
        Return _Facture
      End Get
    End Property

    Friend Sub InvalidateLoadedFacture()
      _Loaded_Facture = False
      _Facture = Nothing
    End Sub

    ''' <summary>
    ''' The flag is set even when Facture.Load returns Nothing. A missing invoice is therefore not
    ''' queried again until the cache is invalidated.
    ''' </summary>
    Private Sub LoadRelatedFacture()
      If Not _Loaded_Facture Then
        _Facture = Facture.Load(_CdFacture)
        _Loaded_Facture = True
      End If
    End Sub

#End Region


    ''' <summary>
    ''' Nothing is ignored rather than clearing the amount; otherwise the Total setter decides
    ''' whether anything changed.
    ''' </summary>
    Public Sub MajDiminution(ByVal mt As Montant)
      If mt IsNot Nothing Then Total = mt
    End Sub

    ''' <summary>
    ''' Total is assigned before NombreUbe, so listeners receive two separate notification rounds,
    ''' amount first.
    ''' </summary>
    Public Sub MajDiminution(ByVal mtCvo As MontantCvo)
      If mtCvo IsNot Nothing Then
        Total = mtCvo.Montant
        NombreUbe = mtCvo.TotalUbe
      End If
    End Sub

#End Region

#Region "Shared methods"

    Private Shared Function ReadData(ByVal idDiminution As Integer) As System.Data.DataRow
      ' DirectCast throws InvalidCastException if the factory returns a worker that is not a
      ' SqlServerWorker. The row is passed back exactly as the procedure gives it.
      ReadData = DirectCast(Data.NewInterServicesDataWorker.NewInstance(), GallaTor.Data.SqlServer.SqlServerWorker).
        GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_DIMINUTION",
                   New Microsoft.Data.SqlClient.SqlParameter("@IdDiminution", idDiminution))
    End Function

    Public Shared Function Load(ByVal idDiminution As Integer) As Diminution
      ' Ids of zero or below return Nothing without a database call, and an id with no row also
      ' yields Nothing, so callers must check the result.
      If idDiminution <= 0 Then Return Nothing
      Dim dRow = ReadData(idDiminution)
      If dRow Is Nothing Then Return Nothing
      Load = New Diminution(dRow, 1)
    End Function

#End Region

  End Class

End Namespace
