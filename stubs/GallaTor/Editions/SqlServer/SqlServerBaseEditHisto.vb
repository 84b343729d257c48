' Stand-in for the GallaTor framework (GallaTor.Objets.Editions.SqlServer): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.Editions.SqlServer

    ''' <summary>
    ''' SQL Server (PostgreSQL here) historised edition: the module's class gives its data (Id, follow-up
    ''' steps, letter model, linked object...) and saves it through the data layer. This base exposes it
    ''' as an <see cref="IEditHisto"/> to the mail-merge and document-group bases: the interface reads
    ''' the public members Id, Suivis and AddSuivi the module's class declares.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class SqlServerBaseEditHisto
        Inherits GallaTor.Objets.Core.SqlServer.SqlServerUpdatableDataEntity
        Implements IEditHisto

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private ReadOnly Property IEditHisto_Id As Integer Implements IEditHisto.Id
            Get
                Dim v As Object = EditHistoMembers.GetValue(Me, "Id")
                Return If(v Is Nothing, 0, CInt(v))
            End Get
        End Property

        Private ReadOnly Property IEditHisto_Suivis As IList Implements IEditHisto.Suivis
            Get
                Dim v As Object = EditHistoMembers.GetValue(Me, "Suivis")
                If v Is Nothing Then Return Array.Empty(Of IEditHistoSuivi)()
                Dim l = TryCast(v, IList)
                If l IsNot Nothing Then Return l
                Return CType(v, IEnumerable).Cast(Of Object)().ToList()
            End Get
        End Property

        Private Sub IEditHisto_AddSuivi(suivi As IEditHistoSuivi) Implements IEditHisto.AddSuivi
            ArgumentNullException.ThrowIfNull(suivi, NameOf(suivi))
            Dim m = Me.GetType().GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).
                       Where(Function(mi) mi.Name = "AddSuivi" AndAlso mi.GetParameters().Length = 1 AndAlso
                                          mi.GetParameters()(0).ParameterType.IsInstanceOfType(suivi)).FirstOrDefault()
            If m IsNot Nothing Then
                m.Invoke(Me, New Object() {suivi})
                Return
            End If
            Dim suivis = IEditHisto_Suivis
            If suivis.IsReadOnly OrElse suivis.IsFixedSize Then
                Throw New NotSupportedException($"L'édition historisée <{Me.GetType().Name}> ne permet pas l'ajout d'un suivi.")
            End If
            suivis.Add(suivi)
        End Sub

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Edition historisée"
            End Get
        End Property

    End Class

End Namespace
