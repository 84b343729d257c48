Imports System.Data
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports Lordaren.Data
Imports GallaTor.Objets.Legacy
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core.SqlServer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Legacy.SqlServer
Imports GallaTor.TimeDateHelpers
Imports GallaTor.UI.Core
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Objets

#Region "SecteurTVA"

	''' <summary>
	''' Repr�sente un code secteur TVA utilis� pour la facturation
	''' </summary>
	<Serializable()>
	Public NotInheritable Class SecteurTva

		Inherits SqlServerUpdatableDataEntity
		Implements ICopyable(Of SecteurTva)
		Implements IComparable(Of SecteurTva)

#Region "Attributes"

		Private _CdComptabilite As String
		Private _CodeTva As String
		Private _TauxTVA As Decimal
		Private _Libelle As String
		Private _DtDebValidite As DateOnly
		Private _DtFinValidite As DateOnly
		Private _TypeSecteurTVA As String

		''' <summary>
		''' Cache shared by every caller in the process, keyed by IdSecteurTva. It is created on
		''' first access through Dictionary and dropped by ResetDictionary.
		''' </summary>
		Private Shared _DicTva As SecteurTvaDictionary

#End Region
#Region "Constructeurs"

		''' <summary>
		''' DateOnly.MinValue is the value Nothing takes for a DateOnly. A new instance therefore
		''' fails validation until a start date is set, and its end date reads as "no end".
		''' </summary>
		Public Sub New()

			_CdComptabilite = String.Empty
			_CodeTva = String.Empty
			_TauxTVA = 0
			_Libelle = String.Empty
			_Libelle = String.Empty
			_DtDebValidite = DateOnly.MinValue
			_DtFinValidite = DateOnly.MinValue
			_TypeSecteurTVA = String.Empty

		End Sub

		''' <summary>
		''' Alimente l'instance avec des valeurs prises dans la <see cref="DataRow" /> donn�e.
		''' </summary>
		''' <param name="dRow">
		''' Une instance de <see cref="DataRow"/> situ�e sur la ligne courante du r�sultat.
		''' </param>
		Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
			MyBase.New(dRow, rowPosition)
		End Sub

		'''<summary>
		''' Constructeur de d�s�rialisation
		''' </summary>
		''' <param name="info">Flux de s�rialisation</param>
		''' <param name="context">Contexte de s�rialisation</param>
		''' <remarks></remarks>
		Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		''' <summary>
		''' Donn�es de s�rialisation (g�r� par 'compilator')
		''' </summary>
		''' <param name="info">Flux de s�rialisation</param>
		''' <param name="context">Contexte de s�rialisation</param>
		<System.Security.SecurityCritical()>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		''' <summary>
		''' Retourne sous forme binaire les donn�es internes d'un objet o� lui-m�me est le propri�taire
		''' </summary>
		''' <param name="writer">Flux d'�criture</param>
		''' <param name="context">La valeur 'context' re�u par GetObjectData</param>
		''' <remarks>
		''' Cette m�thode doit �tre impl�ment� dans les classes d�riv�es pour chaque membre
		''' dont l'objet est propri�taire.<br/>
		''' Pour les membres suivants, utiliser la m�thode 'WriteOptimized' appropri�e de
		''' <see cref="SerializationWriter"/> (plut�t que 'Write...').<br/>
		''' L'ordre d'�criture des membres dans le flux doit �tre le m�me que dans <see cref="InternalDeserializeOwnedData"/>.
		''' </remarks>
		Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

			ArgumentNullException.ThrowIfNull(writer, "writer")

			' Base data comes first, then the seven fields in a fixed order.
			' InternalDeserializeOwnedData must read them in exactly this order, so a new field
			' goes at the same position in both methods.
			MyBase.InternalSerializeOwnedData(writer, context)
			writer.WriteOptimized(_CdComptabilite)
			writer.WriteOptimized(_CodeTva)
			writer.WriteOptimized(_TauxTVA)
			writer.WriteOptimized(_Libelle)
			writer.WriteOptimized(_DtDebValidite)
			writer.WriteOptimized(_DtFinValidite)
			writer.WriteOptimized(_TypeSecteurTVA)

		End Sub

		''' <summary>
		''' Lit sous forme binaire les donn�es internes d'un objet o� lui-m�me est le propri�taire
		''' </summary>
		''' <param name="reader">Flux de lecture</param>
		''' <param name="context">La valeur 'context' re�u par le constructeur prot�g� de d�s�rialisation.</param>
		''' <remarks>
		''' Cette m�thode doit �tre impl�ment� dans les classes d�riv�es pour chaque membre
		''' dont l'objet est propri�taire.<br/>
		''' Pour les membres suivants, utiliser la m�thode 'ReadOptimized...' de
		''' <see cref="SerializationReader"/> (plut�t que 'Read...').<br/>
		''' L'ordre d'�criture des membres dans le flux doit �tre le m�me que dans <see cref="InternalSerializeOwnedData"/>.
		''' </remarks>
		Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)

			ArgumentNullException.ThrowIfNull(reader, "reader")

			' Reads in the order written by InternalSerializeOwnedData; any mismatch shifts every
			' following field.
			MyBase.InternalDeserializeOwnedData(reader, context)
			With reader
				_CdComptabilite = .ReadOptimizedString()
				_CodeTva = .ReadOptimizedString()
				_TauxTVA = .ReadOptimizedDecimal()
				_Libelle = .ReadOptimizedString()
				_DtDebValidite = .ReadOptimizedDateOnly()
				_DtFinValidite = .ReadOptimizedDateOnly()
				_TypeSecteurTVA = .ReadOptimizedString()
			End With

		End Sub

		''' <summary>
		''' Shadows the base Copy so callers get a SecteurTva without casting.
		''' </summary>
		Public Shadows Function Copy() As SecteurTva Implements ICopyable(Of SecteurTva).Copy
			Return DirectCast(MyBase.CopyCore(), SecteurTva)
		End Function

#End Region
#Region "IComparable"

		''' <summary>
		''' Comparaison avec un autre objet
		''' </summary>
		''' <param name="other">
		''' Une instance de <see cref="SecteurTva"/>
		''' avec laquelle effectuer la comparaison.
		''' </param>
		''' <returns>
		''' Un nombre signé indiquant la position relative de cet objet et de <paramref name="other"/>
		''' dans l'ordre de tri.
		''' <ul>
		''' <li>Inf�rieur � z�ro : Cet objet pr�c�de <paramref name="other"/> dans l'ordre de tri.</li>
		''' <li>z�ro : Cet objet appara�t dans la m�me position que <paramref name="other"/> dans l'ordre de tri.</li>
		''' <li>Sup�rieur � z�ro : Cet objet suit <paramref name="other"/> dans l'ordre de tri.</li>
		''' </ul>
		''' </returns>
		Public Function CompareTo(ByVal other As SecteurTva) As Integer Implements IComparable(Of SecteurTva).CompareTo
			' Orders by IdSecteurTva only, the same key used by Equals and GetHashCode. A null
			' other throws rather than sorting first.
			ArgumentNullException.ThrowIfNull(other, "other")
			Return Me.IdSecteurTva.CompareTo(other.IdSecteurTva)
		End Function

#End Region
#Region "Base-Class overrides"

		''' <summary>
		''' Comparaison avec un autre objet, utilisant le code secteur TVA.
		''' </summary>
		''' <param name="obj">Une instance de <see cref="SecteurTva"/> avec laquelle effectuer la comparaison.</param>
		''' <returns>Vrai si les deux objets sont �gaux.</returns>
		Public Overrides Function Equals(ByVal obj As Object) As Boolean

			Dim editObj As SecteurTva = TryCast(obj, SecteurTva)
			If editObj Is Nothing Then Return False
			' Equality uses the identifier only; two instances with the same id but different
			' dates or rates are equal.
			Return Me.IdSecteurTva = editObj.IdSecteurTva

		End Function

		''' <summary>
		''' Retourne un Hash code bas� sur le code
		''' </summary>
		''' <returns>Hash Code pour cette instance</returns>
		Public Overrides Function GetHashCode() As Integer
			' Must hash the same key Equals compares, or dictionary and set lookups break.
			Return Me.IdSecteurTva.GetHashCode()
		End Function

		''' <summary>
		''' Charge les donn�es du secteur de TVA
		''' </summary>
		Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
			Get
				Return ReadData(Me.IdSecteurTva)
			End Get
		End Property

		''' <summary>
		''' Retourne l'instance de <see cref="GallaTor.Data.DBWorker" /> sp�cifique pour la mise � jour via
		''' une entr�e de m�tier de type <see cref="ICopyable"/>.
		''' </summary>
		''' <returns>Une instance de <see cref="GallaTor.Data.DBWorker" />.</returns>
		Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
			Get
				Return Lordaren.Data.NewInterServicesDataWorker.NewInstance()
			End Get
		End Property

		''' <summary>
		''' Remplit cette entr�e � partir d'une <see cref="DataRow" />.
		''' </summary>
		''' <param name="dRow">L'instance de <see cref="DataRow" /> � utiliser comme source de donn�es.</param>
		Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, rowPosition As Integer)

			ArgumentNullException.ThrowIfNull(dRow, "dRow")

			' CInt and CDec throw if IdSecteurTva or TauxTVA is NULL. Only the accounting code is
			' trimmed, so the Comptabilite setter compares it to IdComptabilite without trailing
			' spaces. A NULL type becomes an empty string, which validation treats as missing.
			Dim idSecteur As Integer = CInt(dRow("IdSecteurTva"))
			Me.SetObjectDatabasePrimaryKeyValue(idSecteur)

			_CdComptabilite = dRow("CdComptabilite").ToString.Trim
			_CodeTva = dRow("CodeTva").ToString
			_TauxTVA = CDec(dRow("TauxTVA"))
			_Libelle = dRow("Libelle").ToString
			_DtDebValidite = DateOnlyHelper.FromDB(dRow, "DtDebValidite")
			_DtFinValidite = DateOnlyHelper.FromDB(dRow, "DtFinValidite")
			_TypeSecteurTVA = If(Not (dRow.IsNull("TypeSecteurTVA")), dRow("TypeSecteurTVA").ToString, String.Empty)

		End Sub

		''' <inheritdoc />
		Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
			' The procedure adds (A), updates (U) or deletes (D) the row, and gives the new key on an add.
			Dim queryResult As GallaTor.Data.QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "dbo.Action_FAC_SECTEUR_TVA",
				New SqlParameter("@MODE", SqlDbType.Char, 1) With {.Value = FillParameter(mode)},
				New SqlParameter("@IdSecteurTva", SqlDbType.Int) With {.Value = FillParameter(DatabasePrimaryKeyValue)},
				New SqlParameter("@CdComptabilite", SqlDbType.VarChar) With {.Value = FillParameter(_CdComptabilite)},
				New SqlParameter("@CodeTva", SqlDbType.VarChar) With {.Value = FillParameter(_CodeTva)},
				New SqlParameter("@TauxTVA", SqlDbType.Decimal) With {.Value = FillParameter(_TauxTVA)},
				New SqlParameter("@Libelle", SqlDbType.VarChar) With {.Value = FillParameter(_Libelle)},
				New SqlParameter("@DtDebValidite", SqlDbType.Date) With {.Value = FillParameter(_DtDebValidite)},
				New SqlParameter("@DtFinValidite", SqlDbType.Date) With {.Value = FillParameter(_DtFinValidite)},
				New SqlParameter("@TypeSecteurTVA", SqlDbType.VarChar) With {.Value = FillParameter(_TypeSecteurTVA)})
			Dim saved As Boolean = ProcessEntityWithUpdateResults(queryResult)
			' Once saved, the shared cache drops this entry: the next lookup reads the row again.
			If saved Then
				ResetDictionary(IdSecteurTva)
			End If
			Return saved
		End Function

		''' <summary>
		''' Ev�nement m�tier de validation � effectuer par l'entit�.
		''' </summary>
		Protected Overrides Sub OnValidating(ByVal e As ValidatingEventArgs)

			' The base validation runs first. Checks then stop at the first failure, which shows a
			' warning and sets e.Validated to False. The local field checks come before the two
			' stored-procedure checks, so the database is queried only for otherwise complete
			' input.
			ArgumentNullException.ThrowIfNull(e, "e")

			MyBase.OnValidating(e)

			If String.IsNullOrEmpty(Me.CodeComptabilite) Then
				UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le code comptabilite pour ce secteur TVA est obligatoire !")
				e.Validated = False
				Exit Sub
			End If

			If String.IsNullOrEmpty(_Libelle) Then
				UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Le libell� de ce secteur TVA est obligatoire !")
				e.Validated = False
				Exit Sub
			End If

			' An unset start date equals DateOnly.MinValue and is rejected here.
			If _DtDebValidite = Nothing Then
				UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "La date de d�but de validit� de ce secteur TVA est obligatoire !")
				e.Validated = False
				Exit Sub
			End If

			' An end date left at MinValue means open-ended. Otherwise it must fall strictly after
			' the start, so an end on the same day as the start is rejected.
			If _DtFinValidite <> Nothing AndAlso _DtFinValidite <= _DtDebValidite Then
				UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La date de fin de validit� de ce secteur TVA ne peut �tre inf�rieure ou �gale � la date de d�but de validit� !")
				e.Validated = False
				Exit Sub
			End If

			' Options are read as of the start date. A missing type under EstComptabiliteMuse or
			' EstComptabiliteQualiac is rejected.
			If Not Me.Comptabilite Is Nothing Then
				Dim optionsCompta As OptionsComptabilite = Me.Comptabilite.GetOptions(_DtDebValidite)

				If (optionsCompta.EstComptabiliteMuse Or optionsCompta.EstComptabiliteQualiac) AndAlso String.IsNullOrEmpty(_TypeSecteurTVA) Then
					UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Pour une comptabilit� MUSE/QUALIAC, le type de secteur TVA est obligatoire !")
					e.Validated = False
					Exit Sub
				End If
			End If

			' Rejects when the procedure counts at least one conflicting period for the same id,
			' dates, accounting code and code TVA.
			If EstChevauchement(Me) Then
				UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La p�riode de validit� de ce secteur TVA est incompatible avec les autres p�riodes de ce type de secteur TVA !")
				e.Validated = False
				Exit Sub
			End If

			If EstIncoherent(Me) Then
				UserMessage.MessageWarning(WarnTitleSaisieNonValide, "La p�riode de validit� de ce secteur TVA est incompatible avec des tarifs utilisant ce type de secteur TVA !")
				e.Validated = False
				Exit Sub
			End If

		End Sub

		''' <summary>
		''' M�thode Delete surcharg�e pour �viter la suppression � la PacFac-� d'un secteur TVA Ayant un tarif associ�s
		''' </summary>
		''' <returns></returns>
		Public Overrides Function Delete() As Boolean

			' A sector used in tariffs is refused with a message and False, and base Delete is
			' never called. The usage count is queried on every call. In the message, {0} is the
			' id and {1} the full label.
			If EstUtilise Then
				UserMessage.MessageCritical(WarnTitleSuppressionImpossible, "Le secteur TVA '{1} ({0})' ne peut �tre supprim� car il est utilis� dans des tarifs !", Me.IdSecteurTva, Me.LibelleComplet)
				Return False
			End If

			Return MyBase.Delete()

		End Function

#End Region
#Region "BusinessCore"

		''' <summary>
		''' S'il est possible d'identifier l'entit� m�tier de mani�re interactive, retourne l'identit� sous
		''' forme de cha�ne de caract�res. Pour un Client par example, la propriet� CdCli sera retourn�.
		''' </summary>
		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				Return Me.IdSecteurTva.ToNumberInvariantString()
			End Get
		End Property

		''' <summary>
		''' Retourne le nom de l'entit�e m�tier. A impl�menter dans chaque entit�e m�tier.
		''' </summary>
		''' <remarks>1/ Permet de sp�cifier le nom de l'entit�e m�tier (ex.: produit) dans certains message � l'utilisateur,
		''' 2/ Peut aussi �tre utilis� pour la m�trologie (log, perf).</remarks>
		Public Overrides ReadOnly Property TypeEntiteMetier() As String
			Get
				Return "Secteur TVA"
			End Get
		End Property

#End Region
#Region "Public Properties & Methods"

		''' <summary>
		''' Code secteur TVA
		''' </summary>
		Public ReadOnly Property IdSecteurTva() As Integer
			Get
				Return CInt(Me.DatabasePrimaryKeyValue)
			End Get
		End Property

		''' <summary>
		''' Code Comptabilit�
		''' </summary>
		Public Property Comptabilite() As Comptabilite
			Get
				' The getter looks the accounting up from the stored code on every access. The
				' setter stores an empty code for Nothing, which validation then rejects. Both
				' property names are notified because one field backs both.
				Return InterServices.Objets.Comptabilite.GetComptabilite(_CdComptabilite)
			End Get
			Set(ByVal value As Comptabilite)
				Dim idr As String = If(value Is Nothing, String.Empty, value.IdComptabilite)
				If Not Object.Equals(_CdComptabilite, idr) Then
					Me.OnPropertyChanging("Comptabilite", "CodeComptabilite")
					_CdComptabilite = idr
					Me.OnPropertyChanged("Comptabilite", "CodeComptabilite")
				End If
			End Set
		End Property

		''' <summary>
		''' Code Comptabilit�
		''' </summary>
		Public ReadOnly Property CodeComptabilite() As String
			Get
				Return _CdComptabilite
			End Get
		End Property

		''' <summary>
		''' Code TVA
		''' </summary>
		Public Property CodeTva() As String
			Get
				Return _CodeTva
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_CodeTva, value) Then
					' LibelleComplet is derived from CodeTva and Libelle, so it is notified with
					' each of them.
					Me.OnPropertyChanging("CodeTva", "LibelleComplet")
					_CodeTva = value
					Me.OnPropertyChanged("CodeTva", "LibelleComplet")
				End If
			End Set
		End Property

		''' <summary>
		''' Taux de TVA
		''' </summary>
		Public Property TauxTva() As Decimal
			Get
				Return _TauxTVA
			End Get
			Set(ByVal value As Decimal)
				' Object.Equals on decimals compares value, not scale, so setting 5.50 over 5.5
				' raises no change notification.
				If Not Object.Equals(_TauxTVA, value) Then
					Me.OnPropertyChanging("TauxTva")
					_TauxTVA = value
					Me.OnPropertyChanged("TauxTva")
				End If
			End Set
		End Property

		''' <summary>
		''' Libell� TVA
		''' </summary>
		Public Property Libelle() As String
			Get
				Return _Libelle
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_Libelle, value) Then
					Me.OnPropertyChanging("Libelle", "LibelleComplet")
					_Libelle = value
					Me.OnPropertyChanged("Libelle", "LibelleComplet")
				End If
			End Set
		End Property

		''' <summary>
		''' Libell� secteur TVA complet
		''' </summary>
		Public ReadOnly Property LibelleComplet() As String
			Get
				' Joins code and label with " - ", for example "A1" and "Normal" give "A1 -
				' Normal". With only one of them set, that one is returned alone.
				Dim newValue As String
				If String.IsNullOrEmpty(_CodeTva) And String.IsNullOrEmpty(_Libelle) Then
					newValue = String.Empty 'pour eviter ' - si codetva et libelle n'est pas defini entierement
				ElseIf String.IsNullOrEmpty(_CodeTva) Then
					newValue = _Libelle
				ElseIf String.IsNullOrEmpty(_Libelle) Then
					newValue = _CodeTva
				Else
					newValue = "{0} - {1}".ToFormatInvariant(_CodeTva, _Libelle)
				End If
				Return newValue
			End Get
		End Property

		''' <summary>
		''' Date de d�but de validit� du code TVA
		''' </summary>
		Public Property DateDebutValidite() As DateOnly
			Get
				Return _DtDebValidite
			End Get
			Set(ByVal value As DateOnly)
				If Not Object.Equals(_DtDebValidite, value) Then
					Me.OnPropertyChanging("DateDebutValidite")
					_DtDebValidite = value
					Me.OnPropertyChanged("DateDebutValidite")
				End If
			End Set
		End Property

		''' <summary>
		''' Date de Fin de validit� du code TVA
		''' </summary>
		Public Property DateFinValidite() As DateOnly
			Get
				Return _DtFinValidite
			End Get
			Set(ByVal value As DateOnly)
				If Not Object.Equals(_DtFinValidite, value) Then
					Me.OnPropertyChanging("DateFinValidite")
					_DtFinValidite = value
					Me.OnPropertyChanged("DateFinValidite")
				End If
			End Set
		End Property

		''' <summary>
		''' Type de secteur TVA (Produit/Service/R�serve)
		''' </summary>
		Public Property TypeSecteurTva() As String
			Get
				Return _TypeSecteurTVA
			End Get
			Set(ByVal value As String)
				If Not Object.Equals(_TypeSecteurTVA, value) Then
					Me.OnPropertyChanging("TypeSecteurTva")
					_TypeSecteurTVA = value
					Me.OnPropertyChanged("TypeSecteurTva")
				End If
			End Set
		End Property

		''' <summary>
		''' Indique si ce code TVA est Utilis� par d'autres tables
		''' </summary>
		Public ReadOnly Property EstUtilise() As Boolean
			Get
				Return SecteurTva.IsUsed(Me)
			End Get
		End Property

		''' <summary>
		''' R�cup�re si un SecteurTva est valide pour une date donn�e
		''' </summary>
		''' <returns></returns>
		Public Function IsValidForDate(ByVal dt As DateOnly) As Boolean

			' Both bounds are inclusive: a sector is valid on its start day and on its end day,
			' and invalid the day after the end. An end date of MinValue leaves the period open.
			If dt < Me.DateDebutValidite Then
				Return False
			ElseIf Me.DateFinValidite <> Nothing AndAlso dt > Me.DateFinValidite Then
				Return False
			End If

			Return True

		End Function

#End Region
#Region "Statics"

		''' <summary>
		''' Operator == surcharg�.
		''' </summary>
		Public Shared Operator =(ByVal sect1 As SecteurTva, ByVal sect2 As SecteurTva) As Boolean

			' A null on either side gives False, so two Nothing operands are not equal and <>
			' returns True for them.
			If sect1 Is Nothing Or sect2 Is Nothing Then Return False
			Return sect1.Equals(sect2)

		End Operator

		''' <summary>
		''' Operator <> surcharg�.
		''' </summary>
		Public Shared Operator <>(ByVal sect1 As SecteurTva, ByVal sect2 As SecteurTva) As Boolean

			If (sect1 Is Nothing Or sect2 Is Nothing) Then Return True
			Return Not sect1.Equals(sect2)

		End Operator

		''' <summary>
		''' Operator 'less than or equal' (&lt;=)
		''' </summary>
		Public Shared Operator <=(ByVal sect1 As SecteurTva, ByVal sect2 As SecteurTva) As Boolean
			' Unlike = and <>, the ordering operators throw on a null operand.
			ArgumentNullException.ThrowIfNull(sect1, "sect1")
			ArgumentNullException.ThrowIfNull(sect2, "sect2")
			Return sect1.CompareTo(sect2) <= 0
		End Operator

		''' <summary>
		''' Operator 'less than' (&lt;)
		''' </summary>
		Public Shared Operator <(ByVal sect1 As SecteurTva, ByVal sect2 As SecteurTva) As Boolean
			ArgumentNullException.ThrowIfNull(sect1, "sect1")
			ArgumentNullException.ThrowIfNull(sect2, "sect2")
			Return sect1.CompareTo(sect2) < 0
		End Operator

		''' <summary>
		''' Operator 'greater than' (&gt;)
		''' </summary>
		Public Shared Operator >(ByVal sect1 As SecteurTva, ByVal sect2 As SecteurTva) As Boolean
			ArgumentNullException.ThrowIfNull(sect1, "sect1")
			ArgumentNullException.ThrowIfNull(sect2, "sect2")
			Return sect1.CompareTo(sect2) > 0
		End Operator

		''' <summary>
		''' Operator 'greater than or equal' (&gt;=)
		''' </summary>
		Public Shared Operator >=(ByVal sect1 As SecteurTva, ByVal sect2 As SecteurTva) As Boolean
			ArgumentNullException.ThrowIfNull(sect1, "sect1")
			ArgumentNullException.ThrowIfNull(sect2, "sect2")
			Return sect1.CompareTo(sect2) >= 0
		End Operator

		''' <summary>
		''' R�cup�re les donn�es d'un secteur TVA partir d'un id
		''' </summary>
		Private Shared Function ReadData(ByVal idSecteur As Integer) As DataRow

			' Returns the row for the id, or Nothing, which Load treats as not found.
			Return Lordaren.Data.NewInterServicesDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "dbo.sp_get_FAC_SECTEUR_TVA", New SqlParameter("@IdSecteurTva", idSecteur))
		End Function

		''' <summary>
		''' Cr�er une nouvelle instance de <see cref="SecteurTva" /> et
		''' charger son contenu depuis une source de donn�es.
		''' </summary>
		''' <param name="idSecteur">Identifiant du code TVA</param>
		Private Shared Function Load(ByVal idSecteur As Integer) As SecteurTva

			Dim dRow As DataRow = ReadData(idSecteur)
			If dRow IsNot Nothing Then Return New SecteurTva(dRow, 1)
			Return Nothing

		End Function

		''' <summary>
		''' Indique si un secteur TVA est utilis� dans des tarifs
		''' </summary>
		''' <param name="tv">SecteurTva � v�rifier</param>
		''' <returns>Vrai si le secteur TVA est utilis�, Faux sinon</returns>
		''' <remarks></remarks>
		Public Shared Function IsUsed(ByVal tv As SecteurTva) As Boolean

			ArgumentNullException.ThrowIfNull(tv, "tv")
			' The id is sent as @CdSecteurTva; any count above zero means the sector is used.
			Return CInt(Lordaren.Data.NewInterServicesDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getused_FAC_SECTEUR_TVA",
												New SqlParameter("@CdSecteurTva", tv.IdSecteurTva))) > 0
		End Function

		''' <summary>
		''' V�rifie si une p�riode de validit� n'entraine aucun chevauchement avec les autres p�riodes du m�me SecteurTVA
		''' </summary>
		''' <param name="tv">Secteur TVA � v�rifier</param>
		''' <returns>Vrai si le secteur TVA est v�rifi�, Faux sinon</returns>
		''' <remarks></remarks>
		Public Shared Function EstChevauchement(ByVal tv As SecteurTva) As Boolean

			ArgumentNullException.ThrowIfNull(tv, "tv")

			Const PARAM_ID_SECTEUR As String = "@IdSecteurTva"
			Const PARAM_DATE_DEBUT As String = "@DtDebValidite"
			Const PARAM_DATE_FIN As String = "@DtFinValidite"
			Const PARAM_CODE_COMPTA As String = "@CdComptabilite"
			Const PARAM_CODE_TVA As String = "@CodeTva"

			' The accounting code and code TVA parameters have sizes 3 and 4. SqlParameter
			' truncates longer strings to those sizes before they reach the procedure.
			Dim prmId As New SqlParameter(PARAM_ID_SECTEUR, SqlDbType.Int)
			Dim prmDtDeb As New SqlParameter(PARAM_DATE_DEBUT, SqlDbType.DateTime)
			Dim prmDtFin As New SqlParameter(PARAM_DATE_FIN, SqlDbType.DateTime)
			Dim prmCdComptabilite As New SqlParameter(PARAM_CODE_COMPTA, SqlDbType.VarChar, 3)
			Dim prmCodeTVA As New SqlParameter(PARAM_CODE_TVA, SqlDbType.VarChar, 4)
			Dim sqlwk As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance

			prmId.Value = SqlServerWorker.FillParameter(tv.IdSecteurTva)
			prmDtDeb.Value = SqlServerWorker.FillParameter(tv.DateDebutValidite)
			prmDtFin.Value = SqlServerWorker.FillParameter(tv.DateFinValidite)
			prmCdComptabilite.Value = SqlServerWorker.FillParameter(tv.CodeComptabilite)
			prmCodeTVA.Value = SqlServerWorker.FillParameter(tv.CodeTva)

			' True means at least one overlapping period was counted; OnValidating rejects on
			' True.
			Return CInt(sqlwk.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getchevauchement_FAC_SECTEUR_TVA", prmId, prmDtDeb, prmDtFin, prmCdComptabilite, prmCodeTVA)) > 0

		End Function

		''' <summary>
		''' V�rifie si une p�riode de validit� n'entraine pas une incoherence avec un tarif utilisant ce type de secteur TVA
		''' </summary>
		''' <param name="tv">Secteur TVA � v�rifier</param>
		''' <returns>Vrai si le secteur TVA est v�rifi�, Faux sinon</returns>
		''' <remarks></remarks>
		Public Shared Function EstIncoherent(ByVal tv As SecteurTva) As Boolean

			ArgumentNullException.ThrowIfNull(tv, "tv")

			Const PARAM_ID_SECTEUR As String = "@CdSecteurTva"
			Const PARAM_DATE_DEBUT As String = "@DtDebValidite"
			Const PARAM_DATE_FIN As String = "@DtFinValidite"

			Dim prmId As New SqlParameter(PARAM_ID_SECTEUR, SqlDbType.Int)
			Dim prmDtDeb As New SqlParameter(PARAM_DATE_DEBUT, SqlDbType.DateTime)
			Dim prmDtFin As New SqlParameter(PARAM_DATE_FIN, SqlDbType.DateTime)
			Dim sqlwk As Lordaren.Core.Data.NewLordarenDataWorker = Lordaren.Data.NewInterServicesDataWorker.NewInstance

			prmId.Value = SqlServerWorker.FillParameter(tv.IdSecteurTva)
			prmDtDeb.Value = SqlServerWorker.FillParameter(tv.DateDebutValidite)
			prmDtFin.Value = SqlServerWorker.FillParameter(tv.DateFinValidite)

			' True means at least one tariff conflicts with the period; OnValidating rejects on
			' True.
			Return CInt(sqlwk.ExecuteScalar(CommandType.StoredProcedure, "dbo.sp_getIncoherent_FAC_SECTEUR_TVA", prmId, prmDtDeb, prmDtFin)) > 0

		End Function

#End Region

#Region "Gestion du dictionnaire"

		' La vitesse d'utilisation du DataSet sous VB est fonction du nombre d'enregs du dataset alors que la vitesse
		' d'utilisation de Dictionary sera constante (O(1)), mais cela ne donne l'avantage qu'a partir de quelques
		' milliers d'enregs et on change de standard.
		' Seuls d'autres  tests sp�cifiques peuvent permettre de trouver le petit goulet ou se situe le seuil mais
		' cela ressemble + � du 'micro' am�lioration de performance que d'autre chose. Je vais donc consacrer mon temps
		' ailleurs et je laisse cette m�thodologie standard (suffisante).
		''' <summary>
		''' R�cup�re un code secteur TVA pr�sent dans le cache, sinon tente de le lire en base de donn�es
		''' </summary>
		''' <param name="idTva">Id du code TVA � r�cup�rer</param>
		''' <returns>Un code TVA, Nothing sinon</returns>
		Public Shared Function GetSecteurTva(ByVal idTva As Integer) As SecteurTva

			' Checks the cache first, then makes one database read. An id that is not found is not
			' cached, so each later lookup of it queries the database again. The returned instance
			' is the cached object itself, shared with every other caller.
			Dim tva As SecteurTva = Nothing

			If Dictionary.TryGetValue(idTva, tva) Then Return tva

			UpdateDictionary(idTva)

			If Dictionary.TryGetValue(idTva, tva) Then
				Return tva
			Else
				Return Nothing
			End If

		End Function

		''' <summary>
		''' V�rifie si un secteur TVA existe dans la base de donn�ees ou non
		''' </summary>
		''' <param name="idTva">Id du secteur TVA � v�rifier</param>
		''' <returns>Vrai si le secteur TVA existe, Faux sinon</returns>
		Public Shared Function SecteurTvaExists(ByVal idTva As Integer) As Boolean

			' A miss loads the sector, so a successful check also fills the cache.
			If Dictionary.ContainsKey(idTva) Then Return True

			UpdateDictionary(idTva)

			Return Dictionary.ContainsKey(idTva)

		End Function

		''' <summary>
		''' Mettre � jour le dictionnaire avec une secteur TVA
		''' </summary>
		''' <param name="idTva">Id du secteur Tva  ajouter au dictionnaire</param>
		Private Shared Sub UpdateDictionary(ByVal idTva As Integer)

			' Dictionary.Add throws if the id is already present; callers reach this only after a
			' failed lookup.
			Dim tva As SecteurTva = Load(idTva)
			If tva IsNot Nothing Then Dictionary.Add(idTva, tva)

		End Sub

		''' <summary>
		''' Vider le dictionnaire des Secteurs Tva d�j� accd�ts
		''' </summary>
		Public Shared Sub ResetDictionary()
			' Later accesses start from a new empty cache. Instances already handed out are not
			' affected.
			_DicTva = Nothing
		End Sub

		''' <summary>
		''' Supprimer un secteur tva du dictionnaire de secteur TVA
		''' </summary>
		''' <param name="idTva">Id du secteur tva � supprimer</param>
		Private Shared Sub ResetDictionary(ByVal idTva As Integer)

			' Does nothing when the cache has not been created yet.
			If _DicTva IsNot Nothing Then _DicTva.Remove(idTva)

		End Sub

		''' <summary>
		''' Obtenir l'instance du dictionnaire (et le cr�e si n�cessaire).
		''' </summary>
		Private Shared ReadOnly Property Dictionary() As SecteurTvaDictionary
			Get

				If _DicTva Is Nothing Then _DicTva = New SecteurTvaDictionary
				Return _DicTva

			End Get
		End Property

#End Region

		<Serializable()>
		Private NotInheritable Class SecteurTvaDictionary
			Inherits System.Collections.Generic.Dictionary(Of Integer, SecteurTva)

#Region "Constructeurs"

			Public Sub New()

				MyBase.New()

			End Sub

			''' <summary>
			''' Add throws on a duplicate IdSecteurTva in queryResult, and a Nothing queryResult
			''' throws when enumerated.
			''' </summary>
			Public Sub New(queryResult As IEnumerable(Of SecteurTva))

				MyBase.New()

				For Each entity As SecteurTva In queryResult
					Me.Add(entity.IdSecteurTva, entity)
				Next

			End Sub

			'''<summary>
			''' Constructeur de d�s�rialisation
			''' </summary>
			''' <param name="info">Flux de s�rialisation</param>
			''' <param name="context">Contexte de s�rialisation</param>
			''' <remarks></remarks>
			Private Sub New( info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext )
				MyBase.New( info, context )

			End Sub

			''' <summary>
			''' Donn�es de s�rialisation (g�r� par 'compilator')
			''' </summary>
			''' <param name="info">Flux de s�rialisation</param>
			''' <param name="context">Contexte de s�rialisation</param>
			<System.Security.SecurityCritical()> _
			Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)

				' Meme si IDeserializationCallback n'est pas impl�ment�e et que le framework ne l'appellera pas,
				' il est recommand� d'appeler le parent dont les classes de base pourrait l'impl�menter.
				MyBase.GetObjectData(info, context)

			End Sub

#End Region

		End Class

	End Class

#End Region

End Namespace
