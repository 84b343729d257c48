' Indexes the details of one statement by year. It is built either from any sequence of details or
' through Load, which reads them with BordereauAtmDetailCollection.Load and passes the result to
' the sequence constructor.
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.Serialization
Imports System.Security

Imports GallaTor.Objets.References

Namespace Objets

    <Serializable()> _
    Public NotInheritable Class BordereauAtmDetailDictionary
        Inherits Dictionary(Of Annee, BordereauAtmDetail)

#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal queryResult As IEnumerable(Of BordereauAtmDetail))
            MyBase.New()
            ArgumentNullException.ThrowIfNull(queryResult, NameOf(queryResult))

            ' Add throws ArgumentException when two details share an equal year, and
            ' ArgumentNullException when a detail's Annee is Nothing. The sequence must therefore
            ' hold at most one detail per year, with keys compared through Annee's own equality.
            For Each detail As BordereauAtmDetail In queryResult
                MyBase.Add(detail.Annee, detail)
            Next
        End Sub

#End Region ' Constructors

#Region " Serialisation "

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()> _
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region ' Serialisation

#Region " Load "

        ''' <summary>
        ''' If the collection load returns Nothing, the constructor's null check throws
        ''' ArgumentNullException instead of giving an empty dictionary.
        ''' </summary>
        Public Overloads Shared Function Load(ByVal bordAtm As BordereauAtm) As BordereauAtmDetailDictionary
            ArgumentNullException.ThrowIfNull(bordAtm, NameOf(bordAtm))
            Return New BordereauAtmDetailDictionary(BordereauAtmDetailCollection.Load(bordAtm, Nothing))
        End Function

        Public Overloads Shared Function Load(ByVal bordAtm As BordereauAtm, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BordereauAtmDetailDictionary
            ArgumentNullException.ThrowIfNull(bordAtm, NameOf(bordAtm))
            Return New BordereauAtmDetailDictionary(BordereauAtmDetailCollection.Load(bordAtm, handler))
        End Function

#End Region ' Load

    End Class ' BordereauAtmDetailDictionary

End Namespace
