' Carries event data for a validation in the billing process: a validation mode string and an
' ActionValidation, both set once in the constructor. The class is Friend, so only code in this
' assembly can create or name it.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core

Namespace Objets

  ''' <summary>
  ''' Représente les données de l'évènement lorsqu'une facture est validée dans le processus de facturation.
  ''' </summary>
  <System.Diagnostics.DebuggerStepThrough()>
  Friend NotInheritable Class ValidatedForBordereauEventArgs
    Inherits EventArgs

    Private _ModeValidation As String
    Private _Action As ActionValidation

    ''' <summary>
    ''' Neither argument is checked; a Nothing mode is stored and returned unchanged.
    ''' </summary>
    Public Sub New(ByVal modeValidation As String, action As ActionValidation)
      MyBase.New()
      _ModeValidation = modeValidation
      _Action = action
    End Sub

    Public ReadOnly Property ModeValidation() As String
      Get
        Return _ModeValidation
      End Get
    End Property

    Public ReadOnly Property Action() As ActionValidation
      Get
        Return _Action
      End Get
    End Property

  End Class

End Namespace
