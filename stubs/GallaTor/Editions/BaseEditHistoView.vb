' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' View of one rank of a historised edition: the edition (IEditHisto) and the rank of the follow-up
    ''' step shown. The view has no table of its own; the derived class saves through the edition.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseEditHistoView
        Inherits GallaTor.Objets.Core.SqlServer.SqlServerUpdatableDataEntity
        Implements IEditHistoView

        Private _EditHisto As IEditHisto
        Private _Rang As Byte

#Region "Constructeurs"
        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(_EditHisto)
            writer.Write(_Rang)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _EditHisto = TryCast(reader.ReadObject(), IEditHisto)
            _Rang = reader.ReadByte()
        End Sub
#End Region

        ''' <summary>Builds the view of the rank given of an edition.</summary>
        Protected Sub CreateView(editHisto As IEditHisto, rang As Byte)
            ArgumentNullException.ThrowIfNull(editHisto, NameOf(editHisto))
            _EditHisto = editHisto
            _Rang = rang
        End Sub

#Region "Propriétés"
        ''' <summary>The edition shown.</summary>
        Public ReadOnly Property InternalEditHisto As IEditHisto Implements IEditHistoView.EditHistoObject
            Get
                Return _EditHisto
            End Get
        End Property

        ''' <summary>Id of the edition shown.</summary>
        Public ReadOnly Property Id As Integer Implements IEditHistoView.Id
            Get
                Return If(_EditHisto Is Nothing, 0, _EditHisto.Id)
            End Get
        End Property

        ''' <summary>Rank of the follow-up step shown.</summary>
        Public ReadOnly Property Rang As Byte Implements IEditHistoView.Rang
            Get
                Return _Rang
            End Get
        End Property

        ''' <summary>The follow-up step shown (Nothing when the edition has no such rank).</summary>
        Public ReadOnly Property Suivi As IEditHistoSuivi
            Get
                If _EditHisto Is Nothing Then Return Nothing
                Dim suivis As IList = _EditHisto.Suivis
                If suivis Is Nothing Then Return Nothing
                For Each s As IEditHistoSuivi In suivis
                    If s.Rang = _Rang Then Return s
                Next
                If _Rang < suivis.Count Then Return TryCast(suivis(_Rang), IEditHistoSuivi)
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DateHeureEdition As Date Implements IEditHistoView.DateHeureEdition
            Get
                Dim s = Suivi
                Return If(s Is Nothing, Date.MinValue, s.DateHeureEdition)
            End Get
        End Property

        Public ReadOnly Property SuiviReponse As Boolean
            Get
                Dim s = Suivi
                Return s IsNot Nothing AndAlso s.SuiviReponse
            End Get
        End Property

        Public ReadOnly Property CodeReponse As String
            Get
                Dim s = Suivi
                Return If(s Is Nothing, String.Empty, s.CodeReponse)
            End Get
        End Property

        Public ReadOnly Property DateReponse As Date
            Get
                Dim s = Suivi
                Return If(s Is Nothing, Date.MinValue, s.DateReponse)
            End Get
        End Property

        ''' <summary>The object the edition documents (the edition's ExternalLink).</summary>
        Public ReadOnly Property ExternalLink As BaseEditLinkedObject
            Get
                If _EditHisto Is Nothing Then Return Nothing
                Return TryCast(EditHistoMembers.GetValue(_EditHisto, "ExternalLink"), BaseEditLinkedObject)
            End Get
        End Property

        ''' <summary>Code of the letter model of the edition.</summary>
        Public ReadOnly Property CodeModele As Integer
            Get
                If _EditHisto Is Nothing Then Return 0
                Dim v As Object = EditHistoMembers.GetValue(_EditHisto, "CodeModele")
                Dim code As Integer
                If v Is Nothing OrElse Not Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), code) Then Return 0
                Return code
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Records the answer to the letter of the rank shown (on its follow-up step); the view is then
        ''' modified, and saving it saves the edition.
        ''' </summary>
        Public Sub EnregistrerReponse(codeReponse As String, dateReponse As Date)
            Dim s = Suivi
            If s Is Nothing Then Throw New InvalidOperationException("L'édition historisée ne comporte pas le rang de cette vue.")
            s.CodeReponse = codeReponse
            s.DateReponse = dateReponse
            MarkModified()
        End Sub

        ''' <summary>True when the rank shown is the last one of the edition (only that one can be deleted).</summary>
        Public Function EstDernierRang() As Boolean
            If _EditHisto Is Nothing OrElse _EditHisto.Suivis Is Nothing Then Return True
            Dim maxRang As Integer = -1
            For Each s As IEditHistoSuivi In _EditHisto.Suivis
                maxRang = Math.Max(maxRang, s.Rang)
            Next
            Return _Rang >= maxRang
        End Function

    End Class

    ''' <summary>Reads a public member of an edition by name (the editions are the module's classes).</summary>
    Friend NotInheritable Class EditHistoMembers
        Private Sub New()
        End Sub

        Friend Shared Function GetValue(target As Object, name As String) As Object
            If target Is Nothing Then Return Nothing
            Dim t As Type = target.GetType()
            Dim p = t.GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).
                      Where(Function(pi) pi.Name = name AndAlso pi.GetIndexParameters().Length = 0).
                      OrderByDescending(Function(pi) Depth(pi.DeclaringType)).FirstOrDefault()
            If p Is Nothing Then Return Nothing
            Return p.GetValue(target)
        End Function

        Private Shared Function Depth(t As Type) As Integer
            Dim d As Integer = 0
            While t IsNot Nothing
                d += 1
                t = t.BaseType
            End While
            Return d
        End Function
    End Class

End Namespace
