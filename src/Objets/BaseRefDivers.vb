Imports System.Runtime.Serialization

Namespace Objets
''' <summary>
''' Classe de base d'une valeur de références diverses (table REF_DIVERS) : un code de liste (CodeRef), une
''' valeur (ValRef), son libellé (LibRef) et son rang d'affichage (Ordre).
''' </summary>
''' <remarks>
''' L'entité est en lecture seule : la classe dérivée la lit (FillEntityFromDataRow) et fixe ses valeurs par les
''' méthodes Set*. Le couple (CodeRef, ValRef) l'identifie.
''' </remarks>
<Serializable()>
Public MustInherit Class BaseRefDivers
	Inherits GallaTor.Objets.Core.DataEntity

#Region "Variables privées"
	' No field initialisers: the base constructor fills the fields from the row (FillEntityFromDataRow) before
	' the initialisers of this class would run, and they would wipe the values read.
	Private _CodeRef As String
	Private _ValRef As String
	Private _LibRef As String
	Private _Ordre As Integer
#End Region

#Region "Constructeurs"
	Protected Sub New()
		MyBase.New()
		_CodeRef = String.Empty
		_ValRef = String.Empty
		_LibRef = String.Empty
	End Sub

	''' <summary>
	''' Construit la valeur depuis un enregistrement ; le remplissage est fait par FillEntityFromDataRow.
	''' </summary>
	Protected Sub New(dRow As DataRow, rowPosition As Integer)
		MyBase.New(dRow, rowPosition)
	End Sub

	''' <summary>
	''' Construit une valeur en mémoire (ordre 0).
	''' </summary>
	Protected Sub New(codeRef As String, valRef As String, libRef As String)
		MyBase.New()
		_CodeRef = If(codeRef, String.Empty)
		_ValRef = If(valRef, String.Empty)
		_LibRef = If(libRef, String.Empty)
	End Sub
#End Region

#Region "Sérialisation"
	Protected Sub New(info As SerializationInfo, context As StreamingContext)
		MyBase.New(info, context)
	End Sub

	<Security.SecurityCritical()>
	Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub

	Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
		ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
		MyBase.InternalSerializeOwnedData(writer, context)
		' Read back in the same order by InternalDeserializeOwnedData.
		writer.WriteOptimized(_CodeRef)
		writer.WriteOptimized(_ValRef)
		writer.WriteOptimized(_LibRef)
		writer.WriteOptimized(_Ordre)
	End Sub

	Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
		ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
		MyBase.InternalDeserializeOwnedData(reader, context)
		_CodeRef = reader.ReadOptimizedString()
		_ValRef = reader.ReadOptimizedString()
		_LibRef = reader.ReadOptimizedString()
		_Ordre = reader.ReadOptimizedInt32()
	End Sub
#End Region

#Region "Propriétés"
	''' <summary>Code de la liste de références (par exemple "FATYPA").</summary>
	Public ReadOnly Property CodeRef As String
		Get
			Return If(_CodeRef, String.Empty)
		End Get
	End Property

	''' <summary>Valeur (clé) dans la liste.</summary>
	Public ReadOnly Property ValRef As String
		Get
			Return If(_ValRef, String.Empty)
		End Get
	End Property

	''' <summary>Libellé de la valeur.</summary>
	Public ReadOnly Property LibRef As String
		Get
			Return If(_LibRef, String.Empty)
		End Get
	End Property

	''' <summary>Rang d'affichage de la valeur dans sa liste (0 si non renseigné).</summary>
	Public ReadOnly Property Ordre As Integer
		Get
			Return _Ordre
		End Get
	End Property

	Public Overrides ReadOnly Property IdentiteEntiteMetier As String
		Get
			' Ex: "FATYPA/C".
			Return _CodeRef & "/" & _ValRef
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return _LibRef
	End Function
#End Region

#Region "Méthodes d'initialisation"
	Public Sub SetCodeRef(value As String)
		_CodeRef = If(value, String.Empty)
	End Sub

	Public Sub SetValeurRef(value As String)
		_ValRef = If(value, String.Empty)
	End Sub

	Public Sub SetLibelleRef(value As String)
		_LibRef = If(value, String.Empty)
	End Sub

	Public Sub SetOrdre(value As Integer)
		_Ordre = value
	End Sub
#End Region

End Class
End Namespace
