' Represents one CVO balance entry tied to an invoice (Facture). It is built from a Facture
' object, from a database row through Load, or by deserialization. The Facture property casts the
' base Element, and serialization and copying defer entirely to the base class.
Imports GallaTor.Core.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Data

Imports Lordaren.Data

Imports Microsoft.Data.SqlClient
Imports System.Security

Namespace Objets
    ''' <summary>
    ''' Représente un document de facturation pour le bilan CVO
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BilanCvoFacture
        Inherits BaseBilanCvoElementAtm
        Implements ICopyable(Of BilanCvoFacture)

    #Region "Constructeurs"

        ''' <summary>
        ''' Constructeur
        ''' </summary>
        ''' <param name="fact">Facture</param>
        Public Sub New(ByVal fact As Facture)
            MyBase.New(fact)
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

        Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

    #End Region

    #Region "Méthodes non staiques"

        ''' <summary>
        ''' A null writer is rejected before the base serializer runs.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)

            If (writer Is Nothing) Then
                Throw New ArgumentNullException("writer")
            End If

            MyBase.InternalSerializeOwnedData(writer, context)
        End Sub

        ''' <summary>
        ''' Shadows provides the typed ICopyable(Of BilanCvoFacture) return by casting the base
        ''' CopyCore result.
        ''' </summary>
        Public Shadows Function Copy() As BilanCvoFacture Implements ICopyable(Of BilanCvoFacture).Copy
            Return CType(MyBase.CopyCore(), BilanCvoFacture)
        End Function

    #End Region

#Region "Propriétés"

        Public ReadOnly Property CodeFacture As Integer
            Get
                Return CodeExterne
            End Get
        End Property

        ''' <summary>
        ''' Casts the base Element. Nothing stays Nothing, while a non-Facture element raises
        ''' InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Facture As Facture
            Get
                Return CType(Element, Facture)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' A null invoice is rejected before the change is passed to the base
        ''' IntegrerModificationParent.
        ''' </summary>
        Friend Sub IntegerModificationFacture(ByVal fact As Facture)
            If (fact Is Nothing) Then
                Throw New ArgumentNullException("fact")
            Else
                IntegrerModificationParent(fact)
            End If
        End Sub

    #Region "Reception des données"

        ''' <summary>
        ''' Fetches a single row by invoice id through a stored procedure.
        ''' </summary>
        Private Shared Function ReadData(ByVal cdFacture As Integer) As DataRow
            ' On lit les données depuis la base de données
            Return NewInterServicesDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure,
                                                                       "dbo.sp_get_V_FAC_BILAN_CVO_Facture",
                                                                       New SqlParameter("@CdFacture", cdFacture))
        End Function

        Public Shared Function Load(ByVal cdFacture As Integer) As BilanCvoFacture
            Dim dRow As DataRow

            ' Ids of zero or below return Nothing without querying. A missing row also returns
            ' Nothing, so both cases look the same to callers.
            If (cdFacture <= 0) Then
                Return Nothing
            Else
                dRow = ReadData(cdFacture)
                If (dRow Is Nothing) Then
                    Return Nothing
                Else
                    Return New BilanCvoFacture(dRow, 1)
                End If
            End If
        End Function

    #End Region

    End Class

End Namespace
