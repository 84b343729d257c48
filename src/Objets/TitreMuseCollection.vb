Imports GallaTor.Data
Imports GallaTor.Objets.Core

Namespace Objets

    ''' <summary>
    ''' Collection de titres Muse à enregistrer ensemble (import des numéros de titres :
    ''' FactureMajTitreCollection). Chaque titre enregistre ses factures, restes et données SEPA.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TitreMuseCollection
        Inherits BaseUpdatableDataEntityCollection(Of TitreMuse)

#Region "Constructeurs"

        Private Sub New()
            MyBase.New()
        End Sub

        Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Accès aux données"

        Protected Overrides ReadOnly Property UpdateDataWorker() As DBWorker
            Get
                Return Global.Lordaren.Data.NewInterServicesDataWorker.NewInstance()
            End Get
        End Property

#End Region

#Region "Fabriques"

        Public Overloads Shared Function NewInstance() As TitreMuseCollection
            Return New TitreMuseCollection()
        End Function

        ''' <summary>
        ''' Reprend les titres donnés sans relecture de la base.
        ''' </summary>
        Public Overloads Shared Function NewInstance(queryResult As IEnumerable(Of TitreMuse)) As TitreMuseCollection
            Dim col As TitreMuseCollection = NewInstance()
            col.InitializeCollection(queryResult)
            Return col
        End Function

#End Region

    End Class

End Namespace
