Namespace Objets.DictionarySpecialized
  ''' <summary>
  ''' Classe de collection des modes de sélection par département des types de cotisation
  ''' </summary>
  ''' <remarks>Valeurs du code de références diverses "COTDEP".</remarks>
  <Serializable>
  Public NotInheritable Class CotisationDeptSelectionDictionary

    Inherits BaseFactDictionary

#Region "Shared members"

    ''' <summary>
    ''' The single shared instance, built on the first call to NewInstance and returned by every
    ''' later call.
    ''' </summary>
    Private Shared _Instance As CotisationDeptSelectionDictionary
    Private Shared ReadOnly _Mylock As New Object

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Private, so this class's code only builds the shared instance and deserialized copies.
    ''' </summary>
    Private Sub New()

      MyBase.New("COTDEP")
    End Sub

#Region "Serialization"

    ''' <summary>
    ''' Deserialization builds a separate object, which is never stored in _Instance.
    ''' </summary>
    Private Sub New(ByVal serializationInfo As Runtime.Serialization.SerializationInfo, ByVal streamingContext As Runtime.Serialization.StreamingContext)

      MyBase.New(serializationInfo, streamingContext)
    End Sub

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

#End Region

    Public Shared Function NewInstance() As CotisationDeptSelectionDictionary
      ' The lock makes concurrent first calls build only one instance.
      SyncLock _Mylock
        If _Instance Is Nothing Then
          _Instance = New CotisationDeptSelectionDictionary
        End If
        NewInstance = _Instance
      End SyncLock
    End Function

#End Region

  End Class

End Namespace
