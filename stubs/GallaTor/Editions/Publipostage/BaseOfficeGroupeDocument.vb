' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Group of documents (letters) of one letter model: creates the edit history of the letters printed
    ''' for its entities (CreateEditionInitiale) and of their reminders (CreateEditionRelance).
    ''' </summary>
    Public MustInherit Class BaseOfficeGroupeDocument(Of TEntity As GallaTor.Objets.Core.BaseEntity)

        Private ReadOnly _ComportementSuivi As SuiviBehaviour

        Protected Sub New(comportementSuivi As SuiviBehaviour)
            _ComportementSuivi = comportementSuivi
        End Sub

        Protected Sub New()
            Me.New(SuiviBehaviour.Standard)
        End Sub

        Public ReadOnly Property ComportementSuivi As SuiviBehaviour
            Get
                Return _ComportementSuivi
            End Get
        End Property

        ''' <summary>Code of the letter model of the group (see InternalCodeModele).</summary>
        Public ReadOnly Property CodeModele As Integer
            Get
                Return InternalCodeModele
            End Get
        End Property

        ''' <summary>Code (number) of the letter model; the concrete group gives it (default 0: not defined).</summary>
        Protected Overridable ReadOnly Property InternalCodeModele As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>True when the letters of the group are historised.</summary>
        Protected Overridable ReadOnly Property CanHistoriseEdition As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Creates the (unsaved) edit history of the first letter printed for an entity.</summary>
        Protected MustOverride Function CreateEditionInitiale(entity As TEntity, modeEdition As ModeEdition, suiviReponse As Boolean) As IEditHisto

        ''' <summary>Adds the reminder step to an edit history (unsaved); the default group has no reminders.</summary>
        Protected Overridable Function CreateEditionRelance(edit As IEditHisto, suiviReponse As Boolean) As IEditHisto
            Return Nothing
        End Function

        ''' <summary>
        ''' Creates and saves the edit history of a letter printed for an entity. Returns the history,
        ''' or Nothing when the group does not historise its letters.
        ''' </summary>
        Public Function HistoriserEdition(entity As TEntity, modeEdition As ModeEdition, suiviReponse As Boolean) As IEditHisto
            If Not CanHistoriseEdition Then Return Nothing
            ArgumentNullException.ThrowIfNull(entity, NameOf(entity))
            Dim edit As IEditHisto = CreateEditionInitiale(entity, modeEdition, suiviReponse AndAlso _ComportementSuivi = SuiviBehaviour.Standard)
            If edit IsNot Nothing Then SaveEdit(edit)
            Return edit
        End Function

        ''' <summary>
        ''' Adds and saves the reminder step of an edit history. Returns the history, or Nothing when the
        ''' group does not historise its letters or has no reminders.
        ''' </summary>
        Public Function HistoriserRelance(edit As IEditHisto, suiviReponse As Boolean) As IEditHisto
            If Not CanHistoriseEdition Then Return Nothing
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Dim result As IEditHisto = CreateEditionRelance(edit, suiviReponse AndAlso _ComportementSuivi = SuiviBehaviour.Standard)
            If result IsNot Nothing Then SaveEdit(result)
            Return result
        End Function

        ''' <summary>Saves an edit history through the data layer of the entity.</summary>
        Friend Shared Sub SaveEdit(edit As IEditHisto)
            Dim ok As Boolean
            Dim saver = TryCast(edit, GallaTor.Objets.Core.IEntitySaveSupport)
            If saver IsNot Nothing Then
                ok = saver.SaveToDatabase()
            Else
                Dim o As Object = edit
                ok = CBool(o.SaveToDatabase())
            End If
            If Not ok Then
                Throw New InvalidOperationException($"L'enregistrement de l'historique d'édition <{edit.GetType().Name}> a échoué.")
            End If
        End Sub

    End Class

End Namespace
