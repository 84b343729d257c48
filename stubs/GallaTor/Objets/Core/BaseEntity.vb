' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' Base of the business entities: validation (OnValidating / <see cref="Validate"/>), business identity, and the
    ''' persistence state: <see cref="DataState"/> (New, Ready, ContentModified, Deleted, Invalide) and
    ''' <see cref="IsDirty"/>. A property change announced through OnPropertyChanged marks a Ready entity
    ''' ContentModified, unless the state is locked (<see cref="LockDateStateValue"/>) or the change is announced with
    ''' OnPropertyChangedWithKeepDatastate.
    ''' </summary>
    <Serializable>
    Public MustInherit Class BaseEntity
        Inherits SerializablePropertyTrackingObject

        Private _DataState As DataState
        Private _PendingDelete As Boolean
        Private _IsReadOnly As Boolean
        Private _ObjectId As Guid
        <NonSerialized> Private _DataStateLocks As List(Of Guid)
        <NonSerialized> Private _Tag As Object

        ''' <summary>Depth of the saves running on this thread (see UpdatableDataEntity.GetElementIsProcessingMajSync).</summary>
        <ThreadStatic> Friend Shared MajSyncDepth As Integer

        Protected Sub New()
            MyBase.New()
            _DataState = DataState.New
            _ObjectId = Guid.NewGuid()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#Region "Serialization"

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(CInt(_DataState))
            writer.Write(_PendingDelete)
            writer.Write(_IsReadOnly)
            writer.Write(ObjectId)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            _DataState = CType(reader.ReadOptimizedInt32(), DataState)
            _PendingDelete = reader.ReadBoolean()
            _IsReadOnly = reader.ReadBoolean()
            _ObjectId = reader.ReadGuid()
        End Sub

#End Region

#Region "Business identity"

        ''' <summary>What kind of business object this is, in words (used in the messages to the user).</summary>
        Public Overridable ReadOnly Property TypeEntiteMetier As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

        ''' <summary>The business identity of this object, in words (e.g. its code).</summary>
        Public Overridable ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>Identifier of this object in memory (kept by serialization and copies).</summary>
        Public ReadOnly Property ObjectId As Guid
            Get
                If _ObjectId = Guid.Empty Then _ObjectId = Guid.NewGuid()
                Return _ObjectId
            End Get
        End Property

        ''' <summary>Free value the callers attach to the entity.</summary>
        Public Property Tag As Object
            Get
                Return _Tag
            End Get
            Set(value As Object)
                _Tag = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            Dim ident As String = IdentiteEntiteMetier
            If String.IsNullOrEmpty(ident) Then Return TypeEntiteMetier
            Return TypeEntiteMetier & " " & ident
        End Function

#End Region

#Region "Titles of the warnings"

        Private Function WarnTitle(text As String) As String
            Dim ident As String = IdentiteEntiteMetier
            If String.IsNullOrWhiteSpace(ident) Then Return TypeEntiteMetier & " - " & text
            Return TypeEntiteMetier & " '" & ident.Trim() & "' - " & text
        End Function

        ''' <summary>Title of the warning shown when the entity lacks a required value.</summary>
        Public ReadOnly Property WarnTitleSaisieIncomplete As String
            Get
                Return WarnTitle("Saisie incomplète")
            End Get
        End Property

        ''' <summary>Title of the warning shown when a value of the entity is not valid.</summary>
        Public ReadOnly Property WarnTitleSaisieNonValide As String
            Get
                Return WarnTitle("Saisie non valide")
            End Get
        End Property

        ''' <summary>Title of the warning shown when the entity cannot be deleted.</summary>
        Public ReadOnly Property WarnTitleSuppressionImpossible As String
            Get
                Return WarnTitle("Suppression impossible")
            End Get
        End Property

        ''' <summary>Title of the warning shown when the identifier of the entity is already used.</summary>
        Public ReadOnly Property WarnTitleUidExists As String
            Get
                Return WarnTitle("Identifiant déjà utilisé")
            End Get
        End Property

        ''' <summary>Title of the warning shown when the entity cannot be saved.</summary>
        Public ReadOnly Property WarnTitleSauvegardeImpossible As String
            Get
                Return WarnTitle("Enregistrement impossible")
            End Get
        End Property

#End Region

#Region "Validation"

        ''' <summary>Raised by OnValidating: handlers may refuse the entity (e.Validated = False).</summary>
        <NonSerialized> Private _Validating As EventHandler(Of ValidatingEventArgs)

        Public Custom Event Validating As EventHandler(Of ValidatingEventArgs)
            AddHandler(value As EventHandler(Of ValidatingEventArgs))
                _Validating = DirectCast([Delegate].Combine(_Validating, value), EventHandler(Of ValidatingEventArgs))
            End AddHandler
            RemoveHandler(value As EventHandler(Of ValidatingEventArgs))
                _Validating = DirectCast([Delegate].Remove(_Validating, value), EventHandler(Of ValidatingEventArgs))
            End RemoveHandler
            RaiseEvent(sender As Object, e As ValidatingEventArgs)
                If _Validating IsNot Nothing Then _Validating.Invoke(sender, e)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' The checks of the entity: an override calls the base first, then sets e.Validated to False (and tells the
        ''' user why) when a check fails.
        ''' </summary>
        Protected Overridable Sub OnValidating(e As ValidatingEventArgs)
            RaiseEvent Validating(Me, e)
        End Sub

        ''' <summary>Runs the checks of the entity; True when none failed.</summary>
        Public Function Validate() As Boolean
            Dim e As New ValidatingEventArgs(MajSyncDepth > 0)
            OnValidating(e)
            Return e.Validated
        End Function

#End Region

#Region "Data state"

        ''' <summary>The persistence state of the entity.</summary>
        Public ReadOnly Property DataState As DataState
            Get
                Return _DataState
            End Get
        End Property

        ''' <summary>
        ''' True when the next save has something to do: a new entity, a changed one, or one whose deletion is pending.
        ''' </summary>
        Public ReadOnly Property IsDirty As Boolean
            Get
                Select Case _DataState
                    Case DataState.New, DataState.ContentModified
                        Return True
                    Case DataState.Deleted
                        Return _PendingDelete
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>True while the entity has never been saved.</summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                Return _DataState = DataState.New
            End Get
        End Property

        ''' <summary>True when the entity is deleted (or its deletion is pending).</summary>
        Public ReadOnly Property IsDeleted As Boolean
            Get
                Return _DataState = DataState.Deleted
            End Get
        End Property

        ''' <summary>Sets the persistence state (and whether a deletion is pending, for the Deleted state).</summary>
        Protected Friend Sub SetDataState(state As DataState, Optional pendingDelete As Boolean = False)
            _DataState = state
            _PendingDelete = state = DataState.Deleted AndAlso pendingDelete
        End Sub

        ''' <summary>Marks a saved entity as changed (Ready gives ContentModified); no effect while the state is locked.</summary>
        Protected Overridable Sub MarkModified()
            If IsDataStateLocked Then Return
            If _DataState = DataState.Ready Then _DataState = DataState.ContentModified
        End Sub

        ''' <summary>
        ''' Marks the entity deleted: a new one is simply dropped, a saved one waits for the next save to be deleted
        ''' from the database.
        ''' </summary>
        Protected Friend Overridable Sub MarkDeleted()
            Select Case _DataState
                Case DataState.New
                    SetDataState(DataState.Deleted, False)
                Case DataState.Ready, DataState.ContentModified
                    SetDataState(DataState.Deleted, True)
                Case Else
                    ' Already deleted, or invalid: nothing to do.
            End Select
        End Sub

        ''' <summary>
        ''' Locks the data state: until <see cref="UnlockDataStateValue"/> is called with the key given here, property
        ''' changes do not mark the entity changed. Locks nest.
        ''' </summary>
        Public Function LockDateStateValue() As Guid
            If _DataStateLocks Is Nothing Then _DataStateLocks = New List(Of Guid)
            Dim key As Guid = Guid.NewGuid()
            _DataStateLocks.Add(key)
            Return key
        End Function

        ''' <summary>Same as <see cref="LockDateStateValue"/>.</summary>
        Public Function LockDataStateValue() As Guid
            Return LockDateStateValue()
        End Function

        ''' <summary>Releases the lock taken with <paramref name="lockGuid"/>.</summary>
        Public Sub UnlockDataStateValue(lockGuid As Guid)
            If _DataStateLocks Is Nothing Then Return
            _DataStateLocks.Remove(lockGuid)
        End Sub

        ''' <summary>True while the data state is locked.</summary>
        Public ReadOnly Property IsDataStateLocked As Boolean
            Get
                Return _DataStateLocks IsNot Nothing AndAlso _DataStateLocks.Count > 0
            End Get
        End Property

        ''' <summary>True when the entity has been made read-only (it is then neither saved nor deleted).</summary>
        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return _IsReadOnly
            End Get
        End Property

        ''' <summary>Makes the entity read-only or writable again.</summary>
        Protected Sub SetReadOnly(value As Boolean)
            If _IsReadOnly = value Then Return
            RaisePropertyChanging(NameOf(IsReadOnly))
            _IsReadOnly = value
            RaisePropertyChanged(NameOf(IsReadOnly))
        End Sub

#End Region

#Region "Property change notifications"

        ''' <summary>Announces that the named properties have changed, and marks the entity changed (see MarkModified).</summary>
        Protected Overrides Sub OnPropertyChanged(ParamArray propertyNames As String())
            MarkModified()
            MyBase.OnPropertyChanged(propertyNames)
        End Sub

        ''' <summary>Announces that the named properties have changed without changing the data state (loading, refresh).</summary>
        Protected Sub OnPropertyChangedWithKeepDatastate(ParamArray propertyNames As String())
            RaisePropertyChanged(propertyNames)
        End Sub

        ''' <summary>Announces that the named properties are about to change, whatever the state of the entity.</summary>
        Protected Sub OnPropertyChangingWithoutDatastateCheck(ParamArray propertyNames As String())
            RaisePropertyChanging(propertyNames)
        End Sub

#End Region

    End Class

End Namespace
