' Stand-in for the product's Lordaren.Core module (Lordaren.Core.Objets): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer


Namespace Lordaren.Core.Objets

    ''' <summary>
    ''' Saved business entity of the product's modules, on the GallaTor SQL Server base: it belongs to an
    ''' organisation (<see cref="CodeOrganisme"/>), knows the current user and the application's services, and
    ''' carries four authorisation rules (creation, modification, consultation, deletion) checked against the
    ''' current user's roles when it is saved or deleted.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseLordarenUpdatableDataEntity
        Inherits GallaTor.Objets.Core.SqlServer.SqlServerUpdatableDataEntity
        Implements IOrganismeLordarenData

        ' No initialiser: a row is filled inside the base constructor, before the initialisers of this class would run.
        Private _CodeOrganisme As String
        Private _RegleCreation As RegleAutorisationEntite
        Private _RegleModification As RegleAutorisationEntite
        Private _RegleConsultation As RegleAutorisationEntite
        Private _RegleSuppression As RegleAutorisationEntite

#Region "Constructors"

        ''' <summary>A new entity open to every user.</summary>
        Protected Sub New()
            Me.New(RegleAutorisationEntite.Aucun, RegleAutorisationEntite.Aucun, RegleAutorisationEntite.Aucun, RegleAutorisationEntite.Aucun)
        End Sub

        ''' <summary>A new entity with its rules for creation, modification, consultation and deletion.</summary>
        Protected Sub New(regleCreation As RegleAutorisationEntite, regleModification As RegleAutorisationEntite,
                          regleConsultation As RegleAutorisationEntite, regleSuppression As RegleAutorisationEntite)
            MyBase.New()
            SetRegles(regleCreation, regleModification, regleConsultation, regleSuppression)
        End Sub

        ''' <summary>An entity loaded from a row of the database, with its rules.</summary>
        Protected Sub New(regleCreation As RegleAutorisationEntite, regleModification As RegleAutorisationEntite,
                          regleConsultation As RegleAutorisationEntite, regleSuppression As RegleAutorisationEntite,
                          dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
            SetRegles(regleCreation, regleModification, regleConsultation, regleSuppression)
        End Sub

        ''' <summary>An entity loaded from a row of the database, open to every user.</summary>
        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Private Sub SetRegles(regleCreation As RegleAutorisationEntite, regleModification As RegleAutorisationEntite,
                              regleConsultation As RegleAutorisationEntite, regleSuppression As RegleAutorisationEntite)
            _RegleCreation = regleCreation
            _RegleModification = regleModification
            _RegleConsultation = regleConsultation
            _RegleSuppression = regleSuppression
        End Sub

#End Region

#Region "Serialization"

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(If(_CodeOrganisme, String.Empty))
            writer.WriteOptimized(CInt(_RegleCreation))
            writer.WriteOptimized(CInt(_RegleModification))
            writer.WriteOptimized(CInt(_RegleConsultation))
            writer.WriteOptimized(CInt(_RegleSuppression))
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _CodeOrganisme = reader.ReadOptimizedString()
            _RegleCreation = CType(reader.ReadOptimizedInt32(), RegleAutorisationEntite)
            _RegleModification = CType(reader.ReadOptimizedInt32(), RegleAutorisationEntite)
            _RegleConsultation = CType(reader.ReadOptimizedInt32(), RegleAutorisationEntite)
            _RegleSuppression = CType(reader.ReadOptimizedInt32(), RegleAutorisationEntite)
        End Sub

#End Region

#Region "Organisation"

        ''' <summary>Code of the organisation the entity belongs to (5 characters; empty when none).</summary>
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

        ''' <summary>The organisation of <see cref="CodeOrganisme"/> (Nothing when none or unknown); setting it sets the code.</summary>
        Public Property Organisme As Lordaren.InterServices.Objets.Organisme
            Get
                Return Lordaren.InterServices.Objets.Organisme.GetOrganisme(_CodeOrganisme)
            End Get
            Set(value As Lordaren.InterServices.Objets.Organisme)
                CodeOrganisme = If(value Is Nothing, String.Empty, value.IdOrganisme)
            End Set
        End Property

        ''' <summary>The accounting set-up of the organisation, Nothing when none.</summary>
        Public ReadOnly Property Comptabilite As Lordaren.InterServices.Objets.Comptabilite
            Get
                Dim orga = Organisme
                Return If(orga Is Nothing, Nothing, orga.Comptabilite)
            End Get
        End Property

#End Region

#Region "Application context"

        ''' <summary>The signed-in user (from the settings).</summary>
        Public ReadOnly Property CurrentUser As LordarenUser
            Get
                Return UserContext.CurrentUser
            End Get
        End Property

        ''' <summary>The application's services; raises DIMissingInitialisationException when the application gave none (see Lordaren.Core.ApplicationServices.Initialize).</summary>
        Protected ReadOnly Property Services As IServiceProvider
            Get
                Return Lordaren.Core.ApplicationServices.Services
            End Get
        End Property

#End Region

#Region "Authorisations"

        Public ReadOnly Property RegleCreation As RegleAutorisationEntite
            Get
                Return _RegleCreation
            End Get
        End Property

        Public ReadOnly Property RegleModification As RegleAutorisationEntite
            Get
                Return _RegleModification
            End Get
        End Property

        Public ReadOnly Property RegleConsultation As RegleAutorisationEntite
            Get
                Return _RegleConsultation
            End Get
        End Property

        Public ReadOnly Property RegleSuppression As RegleAutorisationEntite
            Get
                Return _RegleSuppression
            End Get
        End Property

        ''' <summary>The rule of an operation.</summary>
        Public Function GetRegle(operation As OperationEntite) As RegleAutorisationEntite
            Select Case operation
                Case OperationEntite.Creation : Return _RegleCreation
                Case OperationEntite.Modification : Return _RegleModification
                Case OperationEntite.Consultation : Return _RegleConsultation
                Case Else : Return _RegleSuppression
            End Select
        End Function

        ''' <summary>The current user may carry out the operation on this entity.</summary>
        Public Function IsAutorise(operation As OperationEntite) As Boolean
            Return AutorisationHelper.IsAllowed(GetRegle(operation), UserContext.CurrentUser)
        End Function

        Public ReadOnly Property CanCreate As Boolean
            Get
                Return IsAutorise(OperationEntite.Creation)
            End Get
        End Property

        Public ReadOnly Property CanModify As Boolean
            Get
                Return IsAutorise(OperationEntite.Modification)
            End Get
        End Property

        Public ReadOnly Property CanRead As Boolean
            Get
                Return IsAutorise(OperationEntite.Consultation)
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean
            Get
                Return IsAutorise(OperationEntite.Suppression)
            End Get
        End Property

        ''' <summary>The operation the next save carries out, Nothing when it has nothing to do.</summary>
        Private Function PendingOperation() As OperationEntite?
            Select Case DataState
                Case GallaTor.Objets.Core.DataState.New : Return OperationEntite.Creation
                Case GallaTor.Objets.Core.DataState.ContentModified : Return OperationEntite.Modification
                Case GallaTor.Objets.Core.DataState.Deleted : Return If(IsDirty, OperationEntite.Suppression, CType(Nothing, OperationEntite?))
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Checks the rule of the operation against the current user; tells the user and gives False when refused.
        ''' </summary>
        Private Function CheckAutorisation(operation As OperationEntite) As Boolean
            If IsAutorise(operation) Then Return True
            GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSauvegardeImpossible,
                AutorisationHelper.MessageRefus(operation, GetRegle(operation), UserContext.CurrentUser, TypeEntiteMetier))
            Return False
        End Function

        ''' <summary>
        ''' For OnValidating: checks the rule of the pending save (creation for a new entity, modification for a
        ''' changed one) against the current user. Gives False (after telling the user) when refused.
        ''' </summary>
        Protected Function CheckAutorisationWhileValidation() As Boolean
            Dim op = PendingOperation()
            If Not op.HasValue Then Return True
            Return CheckAutorisation(op.Value)
        End Function

        ''' <summary>Saves the entity when the current user is allowed the pending operation (creation, modification or deletion).</summary>
        Public Overrides Function SaveToDatabase() As Boolean
            If Not IsDataSaving Then
                Dim op = PendingOperation()
                If op.HasValue AndAlso Not CheckAutorisation(op.Value) Then Return False
            End If
            Return MyBase.SaveToDatabase()
        End Function

        ''' <summary>Deletes the entity when the current user is allowed to.</summary>
        Public Overrides Function Delete() As Boolean
            If Not IsDataSaving AndAlso Not IsNew AndAlso Not CheckAutorisation(OperationEntite.Suppression) Then Return False
            Return MyBase.Delete()
        End Function

#End Region

    End Class

End Namespace
