' Carries, for an update event, an ATM debt-transfer bordereau and the action performed on it. The
' constructor rejects Nothing, and both values are read-only once it has run.
Option Strict On
Option Explicit On
Option Infer On

Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>Les arguments d'une mise à jour d'un bordereau des transferts de dette ATM</summary>
  <DebuggerStepThrough()>
  Public NotInheritable Class BordereauTransDetteAtmUpdatedEventArgs
    Inherits EventArgs

    Private _CurrentBordereauTransDetteAtm As BordereauTransDetteAtm
    Private _Action As ActionRealiseSurObjet

    Public Sub New(ByVal currentBordTransDetteAtm As BordereauTransDetteAtm, ByVal action As ActionRealiseSurObjet)
      If currentBordTransDetteAtm Is Nothing Then Throw New ArgumentNullException("currentBordTransDetteAtm")
      ' Keeps what the bordereau's Copy() returns rather than the instance passed in, so handlers
      ' read that returned object.
      _CurrentBordereauTransDetteAtm = currentBordTransDetteAtm.Copy()
      _Action = action
    End Sub

    Public ReadOnly Property CurrentBordereauTransDetteAtm() As BordereauTransDetteAtm
      Get
        Return _CurrentBordereauTransDetteAtm
      End Get
    End Property

    Public ReadOnly Property Action() As ActionRealiseSurObjet
      Get
        Return _Action
      End Get
    End Property

  End Class

End Namespace
