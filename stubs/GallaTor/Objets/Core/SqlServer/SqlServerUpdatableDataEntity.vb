' Stand-in for the GallaTor framework (GallaTor.Objets.Core.SqlServer): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.Core.SqlServer

    ''' <summary>
    ''' A business entity saved in a SQL Server database of the product (here PostgreSQL through
    ''' <see cref="GallaTor.Data.SqlServer.SqlServerWorker"/>): its InternalSaveEntityToDatabase builds SqlParameter
    ''' objects, runs an action procedure with ExecuteNonQuery and hands the result to ProcessEntityWithUpdateResults.
    ''' </summary>
    <Serializable>
    Public MustInherit Class SqlServerUpdatableDataEntity
        Inherits GallaTor.Objets.Core.UpdatableDataEntity

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>The SQL Server data worker the entity saves itself with.</summary>
        Protected Overrides ReadOnly Property UpdateDataWorker As GallaTor.Data.DBWorker
            Get
                Return New GallaTor.Data.SqlServer.SqlServerWorker()
            End Get
        End Property

    End Class

End Namespace
