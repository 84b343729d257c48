Namespace Objets
''' <summary>
''' Arguments passed to external object to inform the function of a change in the commande
''' </summary>
<System.Diagnostics.DebuggerStepThrough()>
Public NotInheritable Class CommandeUpdatedEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' The current commande
  ''' </summary>
  ''' <remarks>Can be a Commande, or a Commande</remarks>
  Private _CurrentCommande As Commande
  ''' <summary>
  ''' Describe the type of actions performed on the commande.
  ''' </summary>
  ''' <remarks>The EventsHandler in the ViewModels don't always need or use all the info carried by this object.</remarks>
  Private _Action As GallaTor.Objets.Core.ActionRealiseSurObjet

  ''' <summary>
  ''' Neither argument is checked, so CurrentCommande can be Nothing. Both values are fixed at
  ''' construction and exposed only through read-only properties.
  ''' </summary>
  Public Sub New(ByVal current As Commande, ByVal action As GallaTor.Objets.Core.ActionRealiseSurObjet)
    Me._CurrentCommande = current
    Me._Action = action

  End Sub

  Public ReadOnly Property CurrentCommande() As Commande
    Get
      Return Me._CurrentCommande
    End Get
  End Property
  Public ReadOnly Property Action() As GallaTor.Objets.Core.ActionRealiseSurObjet
    Get
      Return Me._Action
    End Get
  End Property

End Class
End Namespace
