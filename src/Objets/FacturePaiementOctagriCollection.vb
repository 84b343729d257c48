' Holds FacturePaiementOctagri invoices as an updatable entity collection. Instances are created
' only through the two NewInstance factories or by deserialization. This collection has no
' query-based loaders, so it is filled only from a sequence passed to NewInstance. Saving changes
' uses the worker returned by UpdateDataWorker.
Imports Lordaren.InterServices.Objets
Imports Lordaren.Data
Imports Lordaren.Octagri.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Data
Imports Lordaren.Core.Data
Imports GallaTor.Objets.References

Namespace Objets
<Serializable()>
Public NotInheritable Class FacturePaiementOctagriCollection
    Inherits BaseUpdatableDataEntityCollection(Of FacturePaiementOctagri)

#Region "Constructors"
    Private Sub New()

    End Sub

    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

    End Sub
#End Region

    Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
        Get
            ' A worker from the same factory used by the Muse invoice collection.
            Return NewInterServicesDataWorker.NewInstance
        End Get
    End Property

    Public Shared Function NewInstance() As FacturePaiementOctagriCollection
        Return New FacturePaiementOctagriCollection
    End Function

    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of FacturePaiementOctagri)) As FacturePaiementOctagriCollection
        ' Uses New directly, which is the same as calling NewInstance(), then copies the sequence
        ' in through InitializeCollection.
        Dim col As FacturePaiementOctagriCollection = New FacturePaiementOctagriCollection

        col.InitializeCollection(queryResult)

        Return col
    End Function


End Class
End Namespace
