' Carries the TypeCotisation affected by an update together with the action performed on it. Both
' values are fixed in the constructor and exposed read-only. DebuggerStepThrough keeps the
' debugger from stepping into these trivial members.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>
  ''' Représente les données de l'évènement lorsqu'un type de cotisation est mis à jour.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThrough()>
  Public NotInheritable Class TypeCotisationUpdatedEventArgs
    Inherits EventArgs

    Private _CurrentTypeCotisation As TypeCotisation
    Private _Action As ActionRealiseSurObjet

    ''' <summary>
    ''' No null check is made, so current may be Nothing and is handed on as is.
    ''' </summary>
    Public Sub New(ByVal current As TypeCotisation, action As ActionRealiseSurObjet)
      MyBase.New()
      _CurrentTypeCotisation = current
      _Action = action
    End Sub

    Public ReadOnly Property CurrentTypeCotisation() As TypeCotisation
      Get
        Return _CurrentTypeCotisation
      End Get
    End Property

    Public ReadOnly Property Action() As ActionRealiseSurObjet
      Get
        Return _Action
      End Get
    End Property

  End Class

End Namespace
