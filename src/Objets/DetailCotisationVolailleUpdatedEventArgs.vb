' Event arguments for an update of a poultry contribution line, carrying a copy of the line and
' the action done on it.
Imports GallaTor.Objets.Core

Namespace Objets
    ''' <summary>
    ''' Event Arguments: for Updated event of DetailCotisationVolaille.
    ''' </summary>
    ''' <remarks>It's not a ICloneable object</remarks>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public NotInheritable Class DetailCotisationVolailleUpdatedEventArgs
        Inherits EventArgs

        Private _CurrentDetailCotisationVolaille As DetailCotisationVolaille
        Private _Action As ActionRealiseSurObjet

        Public Sub New(ByVal current As DetailCotisationVolaille, ByVal action As ActionRealiseSurObjet)
            If current Is Nothing Then
                Throw New ArgumentNullException("current")
            End If

            ' Keeps what Copy() returns, which is built through the line's CopyCore, instead of
            ' the caller's instance. Nothing is rejected above because Copy needs an instance.
            _CurrentDetailCotisationVolaille = current.Copy()
            _Action = action
        End Sub

        Public ReadOnly Property CurrentDetailCotisationVolaille() As DetailCotisationVolaille
            Get
                Return _CurrentDetailCotisationVolaille
            End Get
        End Property

        Public ReadOnly Property Action() As ActionRealiseSurObjet
            Get
                Return _Action
            End Get
        End Property
    End Class
End Namespace
