Namespace Objets.DictionarySpecialized
  ''' <summary>
  ''' Classe de base des listes de codes du module Facturation : les valeurs d'un code de références diverses
  ''' (table REF_DIVERS), indexées par leur valeur (ValRef).
  ''' </summary>
  ''' <remarks>
  ''' Chaque classe dérivée passe son code de référence (par exemple "FATYPA" pour les types de paiement) ; la
  ''' liste est lue une fois, à la construction, par <see cref="RefFacturationDiversCollection.Load(String)"/>.
  ''' Les clés sont les valeurs sans les espaces de fin (colonnes char), comparées de façon ordinale.
  ''' </remarks>
  <Serializable>
  Public MustInherit Class BaseFactDictionary

    Inherits Dictionary(Of String, RefFacturationDivers)

#Region "Constructors"

    ''' <summary>
    ''' Charge les valeurs du code de références diverses <paramref name="code"/>.
    ''' </summary>
    Protected Sub New(ByVal code As String)

      Me.New(New String() {code})
    End Sub

    ''' <summary>
    ''' Charge, dans l'ordre donné, les valeurs de plusieurs codes de références diverses. Une valeur déjà
    ''' présente (même ValRef sous un code précédent) est gardée telle quelle.
    ''' </summary>
    Protected Sub New(ByVal codes As IEnumerable(Of String))

      MyBase.New(StringComparer.Ordinal)
      ArgumentNullException.ThrowIfNull(codes)
      For Each code As String In codes
        If String.IsNullOrEmpty(code) Then Throw New ArgumentException("Le code de références diverses ne peut pas être vide.", NameOf(codes))
        _Codes.Add(code)
        ' Load gives Nothing when the query returns no table: the list then stays empty for this code.
        Dim col As RefFacturationDiversCollection = RefFacturationDiversCollection.Load(code)
        If col IsNot Nothing Then
          For Each ref As RefFacturationDivers In col.OrderBy(Function(r) r.Ordre)
            Dim key As String = If(ref.ValRef, String.Empty).TrimEnd()
            If Not Me.ContainsKey(key) Then Me.Add(key, ref)
          Next
        End If
      Next
    End Sub

    Private ReadOnly _Codes As New List(Of String)

#Region "Serialization"

    Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

      MyBase.New(info, context)
    End Sub

    <Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
    End Sub

#End Region

#End Region

#Region "Properties"

    ''' <summary>
    ''' Code(s) de références diverses dont les valeurs composent cette liste.
    ''' </summary>
    Public ReadOnly Property CodesReference As IReadOnlyList(Of String)
      Get
        Return _Codes
      End Get
    End Property

    ''' <summary>
    ''' Les valeurs de la liste, dans l'ordre de leur rang (Ordre) dans les références diverses.
    ''' </summary>
    Public ReadOnly Property References As IEnumerable(Of RefFacturationDivers)
      Get
        Return Me.Values.OrderBy(Function(r) r.Ordre)
      End Get
    End Property

#End Region

  End Class

End Namespace
