' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Objets): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer


Namespace Lordaren.Core.Objets

    ''' <summary>
    ''' Read-only business entity of the product's modules (a view): it belongs to an organisation, knows the
    ''' current user and the application's services, and carries its consultation rule.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseLordarenDataEntity
        Inherits GallaTor.Objets.Core.DataEntity
        Implements IOrganismeLordarenData

        ' No initialiser: a row is filled inside the base constructor, before the initialisers of this class would run.
        Private _CodeOrganisme As String
        Private _RegleConsultation As RegleAutorisationEntite

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(regleConsultation As RegleAutorisationEntite)
            MyBase.New()
            _RegleConsultation = regleConsultation
        End Sub

        ''' <summary>An entity loaded from a row of the database, with its consultation rule.</summary>
        Protected Sub New(regleConsultation As RegleAutorisationEntite, dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
            _RegleConsultation = regleConsultation
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(If(_CodeOrganisme, String.Empty))
            writer.WriteOptimized(CInt(_RegleConsultation))
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CodeOrganisme = reader.ReadOptimizedString()
            _RegleConsultation = CType(reader.ReadOptimizedInt32(), RegleAutorisationEntite)
        End Sub

        ''' <summary>Code of the organisation the entity belongs to (empty when none).</summary>
        Public Property CodeOrganisme As String Implements IOrganismeLordarenData.CodeOrganisme
            Get
                Return If(_CodeOrganisme, String.Empty)
            End Get
            Set(value As String)
                Dim v = If(value, String.Empty).Trim()
                If String.Equals(v, If(_CodeOrganisme, String.Empty), StringComparison.Ordinal) Then Return
                OnPropertyChanging(NameOf(CodeOrganisme), NameOf(Organisme))
                _CodeOrganisme = v
                OnPropertyChanged(NameOf(CodeOrganisme), NameOf(Organisme))
            End Set
        End Property

        ''' <summary>The organisation of <see cref="CodeOrganisme"/>, Nothing when none or unknown.</summary>
        Public ReadOnly Property Organisme As Lordaren.InterServices.Objets.Organisme
            Get
                Return Lordaren.InterServices.Objets.Organisme.GetOrganisme(_CodeOrganisme)
            End Get
        End Property

        ''' <summary>The signed-in user (from the settings).</summary>
        Public ReadOnly Property CurrentUser As LordarenUser
            Get
                Return UserContext.CurrentUser
            End Get
        End Property

        ''' <summary>The application's services; raises DIMissingInitialisationException when the application gave none.</summary>
        Protected ReadOnly Property Services As IServiceProvider
            Get
                Return Lordaren.Core.ApplicationServices.Services
            End Get
        End Property

        Public ReadOnly Property RegleConsultation As RegleAutorisationEntite
            Get
                Return _RegleConsultation
            End Get
        End Property

        ''' <summary>The current user may consult this entity.</summary>
        Public ReadOnly Property CanRead As Boolean
            Get
                Return AutorisationHelper.IsAllowed(_RegleConsultation, UserContext.CurrentUser)
            End Get
        End Property

    End Class

End Namespace
