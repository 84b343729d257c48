' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports GallaTor.Data

Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' A business entity that saves itself to the database. <see cref="SaveToDatabase"/> validates the entity, then
    ''' inserts (mode "A"), updates ("U") or deletes ("D") it through InternalSaveEntityToDatabase, with the
    ''' DependanceUpdate* steps around it; the entity reports the database's answer with
    ''' ProcessEntityWithUpdateResults.
    ''' </summary>
    <Serializable>
    Public MustInherit Class UpdatableDataEntity
        Inherits DataEntity
        Implements IEntitySaveSupport

        ''' <summary>Insert mode of InternalSaveEntityToDatabase.</summary>
        Public Const SaveModeAdd As String = "A"
        ''' <summary>Update mode of InternalSaveEntityToDatabase.</summary>
        Public Const SaveModeUpdate As String = "U"
        ''' <summary>Delete mode of InternalSaveEntityToDatabase.</summary>
        Public Const SaveModeDelete As String = "D"

        <NonSerialized> Private _IsDataSaving As Boolean
        <NonSerialized> Private _SaveMode As String

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#Region "Data worker"

        ''' <summary>The data worker the entity saves itself with.</summary>
        Protected Overridable ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return New GallaTor.Data.SqlServer.SqlServerWorker()
            End Get
        End Property

        ''' <summary>Runs an action command with the entity's data worker.</summary>
        Protected Function ExecuteNonQuery(commandType As CommandType, commandText As String, ParamArray parameters As DbParameter()) As QueryResult
            Return UpdateDataWorker.ExecuteNonQuery(commandType, commandText, parameters)
        End Function

        ''' <summary>The value to give a parameter (DBNull for Nothing and unset dates): see SqlServerWorker.FillParameter.</summary>
        Protected Shared Function FillParameter(value As Object) As Object
            Return GallaTor.Data.SqlServer.SqlServerWorker.FillParameter(value)
        End Function

#End Region

#Region "Saving"

        ''' <summary>True while the entity is being saved or deleted.</summary>
        Public ReadOnly Property IsDataSaving As Boolean
            Get
                Return _IsDataSaving
            End Get
        End Property

        ''' <summary>The mode ("A", "U" or "D") of the save running, or Nothing.</summary>
        Protected ReadOnly Property CurrentSaveMode As String
            Get
                Return _SaveMode
            End Get
        End Property

        ''' <summary>
        ''' Saves the entity: nothing to do when it is not dirty; a pending deletion is carried out; otherwise the
        ''' entity is validated and then inserted (new) or updated. Gives False when the validation or the database
        ''' refused it.
        ''' </summary>
        Public Overridable Function SaveToDatabase() As Boolean Implements IEntitySaveSupport.SaveToDatabase
            ' A save asked for while the entity is being validated for a save, or saved, is that same save.
            If _IsDataSaving OrElse _IsValidatingForSave Then Return True
            Dim mode As String
            Select Case DataState
                Case DataState.Deleted
                    If Not IsDirty Then Return True
                    Return RunSave(SaveModeDelete)
                Case DataState.Invalide
                    Return False
                Case DataState.New
                    mode = SaveModeAdd
                Case DataState.ContentModified
                    mode = SaveModeUpdate
                Case Else
                    Return True
            End Select
            If IsReadOnly Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSauvegardeImpossible, "Cet objet est en lecture seule : il ne peut pas être enregistré.")
                Return False
            End If
            _IsValidatingForSave = True
            Dim valide As Boolean
            Try
                valide = Validate()
            Finally
                _IsValidatingForSave = False
            End Try
            If Not valide Then Return False
            Return RunSave(mode)
        End Function

        <NonSerialized()> Private _IsValidatingForSave As Boolean

        ''' <summary>
        ''' Deletes the entity from the database now (a new entity is only marked deleted). Gives False when the
        ''' deletion was refused.
        ''' </summary>
        Public Overridable Function Delete() As Boolean
            If _IsDataSaving Then Return False
            Select Case DataState
                Case DataState.Deleted
                    If Not IsDirty Then Return True
                Case DataState.New
                    SetDataState(DataState.Deleted)
                    Return True
                Case DataState.Invalide
                    Return False
            End Select
            If IsReadOnly Then
                GallaTor.UI.Core.UserMessage.MessageWarning(WarnTitleSuppressionImpossible, "Cet objet est en lecture seule : il ne peut pas être supprimé.")
                Return False
            End If
            Return RunSave(SaveModeDelete)
        End Function

        Private Function RunSave(mode As String) As Boolean
            _IsDataSaving = True
            _SaveMode = mode
            MajSyncDepth += 1
            Try
                Select Case mode
                    Case SaveModeAdd
                        If Not InternalSaveEntityToDatabase(mode) Then Return False
                        FinishSave(mode)
                        If Not DependanceUpdateAfterAdding() Then
                            ' The row exists: a new attempt will update it.
                            SetDataState(DataState.ContentModified)
                            Return False
                        End If
                        Return True
                    Case SaveModeUpdate
                        If Not DependanceUpdateBeforeModifying() Then Return False
                        If Not InternalSaveEntityToDatabase(mode) Then Return False
                        FinishSave(mode)
                        Return True
                    Case Else
                        If Not DependanceUpdateBeforeDeleting() Then Return False
                        If Not InternalSaveEntityToDatabase(SaveModeDelete) Then Return False
                        FinishSave(SaveModeDelete)
                        Return True
                End Select
            Finally
                MajSyncDepth -= 1
                _SaveMode = Nothing
                _IsDataSaving = False
            End Try
        End Function

        ''' <summary>Puts the entity in the state that follows a successful save in <paramref name="mode"/>.</summary>
        Private Sub FinishSave(mode As String)
            If mode = SaveModeDelete Then
                SetDataState(DataState.Deleted)
            Else
                SetDataState(DataState.Ready)
            End If
        End Sub

        ''' <summary>
        ''' Writes the entity to the database in the given mode: "A" (insert), "U" (update) or "D" (delete), usually by
        ''' an action procedure whose result goes to ProcessEntityWithUpdateResults. Gives True when it succeeded.
        ''' </summary>
        Protected MustOverride Function InternalSaveEntityToDatabase(mode As String) As Boolean

        ''' <summary>
        ''' Takes the database's answer to InternalSaveEntityToDatabase: False when the command failed or changed no
        ''' row; otherwise the new id of an insert becomes the primary key (unless the key is the application's) and
        ''' the entity is Ready (Deleted after a delete).
        ''' </summary>
        Protected Function ProcessEntityWithUpdateResults(queryResult As QueryResult) As Boolean
            If queryResult Is Nothing OrElse Not queryResult.Success OrElse queryResult.RowsAffected <= 0 Then Return False
            Dim mode As String = If(_SaveMode, If(IsNew, SaveModeAdd, SaveModeUpdate))
            If mode = SaveModeAdd AndAlso queryResult.HasNewId AndAlso Not IsUserDefinedPrimaryKey Then
                Dim id As Object = queryResult.NewId
                If TypeOf id Is Long OrElse TypeOf id Is Short OrElse TypeOf id Is Decimal Then
                    Try
                        id = Convert.ToInt32(id, Globalization.CultureInfo.InvariantCulture)
                    Catch ex As OverflowException
                        ' Kept as it is.
                    End Try
                End If
                SetObjectDatabasePrimaryKeyValue(id)
            End If
            FinishSave(mode)
            Return True
        End Function

        ''' <summary>Work to do before an update (e.g. saving dependent objects); False stops the save.</summary>
        Protected Overridable Function DependanceUpdateBeforeModifying() As Boolean
            Return True
        End Function

        ''' <summary>Work to do once the entity is inserted and has its id (e.g. saving its lines); False fails the save.</summary>
        Protected Overridable Function DependanceUpdateAfterAdding() As Boolean
            Return True
        End Function

        ''' <summary>Work to do before a delete (e.g. deleting dependent objects); False stops the deletion.</summary>
        Protected Overridable Function DependanceUpdateBeforeDeleting() As Boolean
            Return True
        End Function

        ''' <summary>For entities that cannot be saved: refuses the save.</summary>
        Protected Sub ThrowNoSaveToDatabaseSupportException()
            Throw New NotSupportedException(String.Format(Globalization.CultureInfo.CurrentCulture,
                "L'objet « {0} » ne peut pas être enregistré dans la base de données.", TypeEntiteMetier))
        End Sub

#End Region

#Region "Synchronisation"

        ''' <summary>
        ''' True when the list change comes from entities being saved (the database synchronisation): the owner then
        ''' reports it without marking itself changed.
        ''' </summary>
        Public Shared Function GetElementIsProcessingMajSync(e As ListChangedEventArgs) As Boolean
            Return MajSyncDepth > 0
        End Function

        ''' <summary>True when the validation runs while entities are being saved.</summary>
        Public Shared Function GetElementIsProcessingMajSync(e As ValidatingEventArgs) As Boolean
            Return (e IsNot Nothing AndAlso e.IsProcessingMajSync) OrElse MajSyncDepth > 0
        End Function

        ''' <summary>True when the change comes from entities being saved.</summary>
        Public Shared Function GetElementIsProcessingMajSync(e As EventArgs) As Boolean
            Return MajSyncDepth > 0
        End Function

#End Region

    End Class

End Namespace
