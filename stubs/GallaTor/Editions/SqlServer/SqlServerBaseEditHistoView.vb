' Stand-in for the GallaTor framework (GallaTor.Objets.Editions.SqlServer): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.Editions.SqlServer

    ''' <summary>
    ''' SQL Server (PostgreSQL here) view of one rank of a historised edition. The derived class gives the
    ''' tiers of the edition.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class SqlServerBaseEditHistoView
        Inherits GallaTor.Objets.Editions.BaseEditHistoView

        Protected Sub New()
            MyBase.New()
        End Sub

        ''' <summary>View of the rank given of an edition already loaded.</summary>
        Protected Sub New(editHisto As IEditHisto, rang As Byte)
            MyBase.New()
            CreateView(editHisto, rang)
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public MustOverride ReadOnly Property DenominationTiers As String
        Public MustOverride ReadOnly Property DenominationCourteTiers As String
        Public MustOverride ReadOnly Property CommuneTiers As String
        Public MustOverride ReadOnly Property IdentifiantTiers As String

    End Class

End Namespace
