Namespace Objets.DictionarySpecialized
  ''' <summary>
  ''' Classe de collection des mois de facturation (MoisCL) selon la périodicité de facturation.
  ''' </summary>
  ''' <remarks>
  ''' Chaque périodicité a son code de références diverses : "FAMCL0" (sans période), "FAMCLM" (mensuel) et
  ''' "FAMCLB" (bimensuel). <see cref="TypePeriodeFacturation.ToutesPeriodes"/> réunit les trois, dans cet
  ''' ordre. Les clés sont les codes mois sur deux caractères (par exemple "03").
  ''' </remarks>
  <Serializable>
  Public NotInheritable Class MoisCLDictionary

    Inherits BaseFactDictionary

#Region "Shared members"

    ''' <summary>
    ''' One shared instance per billing period, built on the first call to NewInstance for that period.
    ''' </summary>
    Private Shared ReadOnly _Instances As New Dictionary(Of TypePeriodeFacturation, MoisCLDictionary)
    Private Shared ReadOnly _Mylock As New Object

#End Region

#Region "Constructors"

    Private Sub New(ByVal codes As IEnumerable(Of String))

      MyBase.New(codes)
    End Sub

#Region "Serialization"

    ''' <summary>
    ''' Deserialization builds a separate object, which is never stored in the shared instances.
    ''' </summary>
    Private Sub New(ByVal serializationInfo As Runtime.Serialization.SerializationInfo, ByVal streamingContext As Runtime.Serialization.StreamingContext)

      MyBase.New(serializationInfo, streamingContext)
    End Sub

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

#End Region

    ''' <summary>
    ''' Codes de références diverses lus pour une périodicité.
    ''' </summary>
    Private Shared Function GetCodes(ByVal periode As TypePeriodeFacturation) As String()
      Select Case periode
        Case TypePeriodeFacturation.NoPeriode : Return {"FAMCL0"}
        Case TypePeriodeFacturation.Mensuel : Return {"FAMCLM"}
        Case TypePeriodeFacturation.Bimensuel : Return {"FAMCLB"}
        Case TypePeriodeFacturation.ToutesPeriodes : Return {"FAMCL0", "FAMCLM", "FAMCLB"}
        Case Else
          Throw New ArgumentOutOfRangeException(NameOf(periode), periode, "Périodicité de facturation non prise en charge.")
      End Select
    End Function

    Public Shared Function NewInstance(ByVal periode As TypePeriodeFacturation) As MoisCLDictionary
      SyncLock _Mylock
        Dim dic As MoisCLDictionary = Nothing
        If Not _Instances.TryGetValue(periode, dic) Then
          dic = New MoisCLDictionary(GetCodes(periode))
          _Instances.Add(periode, dic)
        End If
        Return dic
      End SyncLock
    End Function

#End Region

  End Class

End Namespace
