' Represents one CVO balance entry tied to a cotisation. It is built in one of three ways: from a
' Cotisation object, from a database row through Load, or by deserialization. Every display and
' amount property reads through the Cotisation getter, which casts the base ElementTransDette.
' Each of them returns a neutral value (0, 0D, False or an empty string) when no cotisation, or no
' invoice where one is needed, is attached. Copying and serialization add no state of their own
' and defer to the base class.
Imports GallaTor.Objets.Core
Imports GallaTor.Data
Imports Lordaren.Data

Imports Microsoft.Data.SqlClient
Imports System.Security

Namespace Objets
    ''' <summary>
    ''' Un bilan cvo par cotisation
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoCotisation
        Inherits BaseBilanCvoElementTransfertDetteAtm
        Implements ICopyable(Of BilanCvoCotisation)

    #Region "Constructeurs"

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        ''' <param name="cot">Cotisation</param>
        Public Sub New(ByVal cot As Cotisation)
            MyBase.New(cot)
        End Sub

        ''' <summary>
        ''' Load calls this with row position 1 for the single row that ReadData returns.
        ''' </summary>
        Private Sub New(ByVal dRow As DataRow,
                        ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

    #End Region

    #Region "Constructeur pour serialisation"

        ''' <summary>
        ''' Serialization constructor paired with GetObjectData below. Neither adds fields, so both
        ''' hand everything to the base class.
        ''' </summary>
        Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

    #End Region

    #Region "Méthodes non statiques"

        ''' <summary>
        ''' A null writer is rejected here, so the exception names writer before any base
        ''' serialization runs.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)

            If (writer Is Nothing) Then
                Throw New ArgumentNullException("writer")
            End If

            MyBase.InternalSerializeOwnedData(writer, context)
        End Sub

        ''' <summary>
        ''' Shadows gives a typed return that satisfies ICopyable(Of BilanCvoCotisation). CopyCore
        ''' returns the base type, and CType narrows it to this class.
        ''' </summary>
        Public Shadows Function Copy() As BilanCvoCotisation Implements ICopyable(Of BilanCvoCotisation).Copy
            Return CType(MyBase.CopyCore(), BilanCvoCotisation)
        End Function

    #End Region

    #Region "Propriétés"


        ''' <summary>
        ''' Same value as the base CodeExterne, exposed under a cotisation-specific name.
        ''' </summary>
        Public ReadOnly Property CodeCotisation() As Integer
            Get
                Return CodeExterne
            End Get
        End Property

        ''' <summary>
        ''' CType keeps Nothing as Nothing, but raises InvalidCastException if the element is some
        ''' other type. The getters below call this property again on every access rather than
        ''' caching it.
        ''' </summary>
        Public ReadOnly Property Cotisation() As Cotisation
            Get
                Return CType(Me.ElementTransDette, Cotisation)
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 when no cotisation is attached, so callers get a number instead of a null
        ''' reference.
        ''' </summary>
        Public ReadOnly Property CodeTypeCotisation() As Integer
            Get
                If (Cotisation Is Nothing) Then
                    Return 0
                Else
                    Return Cotisation.CodeTypeCotisation
                End If
            End Get
        End Property

        ''' <summary>
        ''' AndAlso short-circuits, so Facture and HasTitre are only read once their parents exist.
        ''' A missing cotisation or invoice yields False.
        ''' </summary>
        Public ReadOnly Property HasTitre() As Boolean
            Get
                Return (Cotisation IsNot Nothing AndAlso _
                        Cotisation.Facture IsNot Nothing AndAlso _
                        Cotisation.Facture.HasTitre)
            End Get
        End Property

        ''' <summary>
        ''' Both the cotisation and its NumeroTiers must exist before ToString is called. Otherwise
        ''' the result is an empty string.
        ''' </summary>
        Public ReadOnly Property NumeroTiersComplet() As String
            Get
                If (Cotisation IsNot Nothing AndAlso _
                    Cotisation.NumeroTiers IsNot Nothing) Then
                    Return Cotisation.NumeroTiers.ToString
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' This and the next two address properties return String.Empty without a cotisation, and
        ''' otherwise return the cotisation's own value unchanged.
        ''' </summary>
        Public ReadOnly Property FactureDestinataire1() As String
            Get
                If (Cotisation Is Nothing) Then
                    Return String.Empty
                Else
                    Return Cotisation.FactureDestinataire1
                End If
            End Get
        End Property

        Public ReadOnly Property FactureCommune() As String
            Get
                If (Cotisation Is Nothing) Then
                    Return String.Empty
                Else
                    Return Cotisation.FactureCommune
                End If
            End Get
        End Property

        Public ReadOnly Property FactureAdresseCompleteFormatted() As String
            Get
                If (Cotisation Is Nothing) Then
                    Return String.Empty
                Else
                    Return Cotisation.FactureAdresseCompleteFormatted
                End If
            End Get
        End Property

        ''' <summary>
        ''' Both title and order labels need the cotisation and its Facture. If either is missing,
        ''' the result is an empty string.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroTitreComplet() As String
            Get
                If (Cotisation Is Nothing OrElse Cotisation.Facture Is Nothing) Then
                    Return String.Empty
                Else
                    Return Cotisation.Facture.LibelleNumeroTitreComplet
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroOrdreComplet() As String
            Get
                If (Cotisation Is Nothing OrElse Cotisation.Facture Is Nothing) Then
                    Return String.Empty
                Else
                    Return Cotisation.Facture.LibelleNumeroOrdreComplet
                End If
            End Get
        End Property

        ''' <summary>
        ''' TotalHT, TotalTva and TotalTtc return 0D without a cotisation, so summing entries that
        ''' have no parent adds nothing instead of failing.
        ''' </summary>
        Public ReadOnly Property TotalHT() As Decimal
            Get
                If (Cotisation Is Nothing) Then
                    Return 0D
                Else
                    Return Cotisation.TotalHT
                End If
            End Get

        End Property

        Public ReadOnly Property TotalTva() As Decimal
            Get
                If (Cotisation Is Nothing) Then
                    Return 0D
                Else
                    Return Cotisation.TotalTva
                End If
            End Get

        End Property

        Public ReadOnly Property TotalTtc() As Decimal
            Get
                If (Cotisation Is Nothing) Then
                    Return 0D
                Else
                    Return Cotisation.TotalTtc
                End If
            End Get

        End Property

    #End Region

        ''' <summary>
        ''' A null cotisation is rejected explicitly before the change is passed to the base
        ''' IntegrerModificationParent.
        ''' </summary>
        Friend Sub IntegerModificationCotisation(ByVal cot As Cotisation)
            If (cot Is Nothing) Then
                Throw New ArgumentNullException("cot")
            Else
                IntegrerModificationParent(cot)
            End If
        End Sub

    #Region "Méthodes statiques"

        Private Shared Function ReadData(ByVal cdCotisation As Integer) As DataRow
            ' On lit les données depuis la base de données
            Return NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                                       "dbo.sp_get_V_FAC_BILAN_CVO_ComplementCotisation",
                                                                       New SqlParameter("@CdComplCotisation", cdCotisation))
        End Function

        Public Shared Function Load(ByVal cdCotisation As Integer) As BilanCvoCotisation
            Dim dRow As DataRow

            ' Ids of zero or below return Nothing without a database call. For example, Load(0)
            ' and Load(-5) never reach ReadData.
            If (cdCotisation <= 0) Then
                Return Nothing
            Else
                dRow = ReadData(cdCotisation)
                ' A missing row also gives Nothing, so callers cannot tell an unknown id from an
                ' invalid one.
                If (dRow Is Nothing) Then
                    Return Nothing
                Else
                    Return New BilanCvoCotisation(dRow, 1)
                End If
            End If
        End Function

    #End Region

    End Class
End Namespace
