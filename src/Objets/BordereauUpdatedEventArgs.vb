' Carries, for an update event, a bordereau and the action performed on it. The constructor
' rejects Nothing, and both values are read-only once it has run.
Option Strict On
Option Explicit On
Option Infer On

Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>Les arguments d'une mise à jour d'un bordereau</summary>
  <DebuggerStepThrough()>
  Public NotInheritable Class BordereauUpdatedEventArgs
    Inherits EventArgs

    Private _CurrentBordereau As Bordereau
    Private _Action As ActionRealiseSurObjet

    Public Sub New(ByVal currentBordereau As Bordereau, ByVal action As ActionRealiseSurObjet)
      If currentBordereau Is Nothing Then Throw New ArgumentNullException("currentBordereau")
      ' Stores the result of Copy() instead of the caller's instance.
      _CurrentBordereau = currentBordereau.Copy()
      _Action = action
    End Sub

    Public ReadOnly Property CurrentBordereau() As Bordereau
      Get
        Return _CurrentBordereau
      End Get
    End Property

    Public ReadOnly Property Action() As ActionRealiseSurObjet
      Get
        Return _Action
      End Get
    End Property

  End Class

End Namespace
