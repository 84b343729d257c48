' Event arguments for an update of a billing request, carrying the request and the action done on
' it.
Imports GallaTor.Objets.Core

Namespace Objets
    ''' <summary>
    ''' Event Arguments: for Updated event of DemandeFacturation.
    ''' </summary>
    ''' <remarks>It's not a ICloneable object</remarks>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public NotInheritable Class DemandeFacturationUpdatedEventArgs
        Inherits EventArgs

        Private _CurrentDemandeFacturation As DemandeFacturation
        Private _Action As ActionRealiseSurObjet

        Public Sub New(ByVal currentDemandeFacturation As DemandeFacturation, ByVal action As ActionRealiseSurObjet)
            If (currentDemandeFacturation Is Nothing) Then
                Throw New ArgumentNullException("currentDemandeFacturation")
            End If

            ' Stores the object returned by Copy() rather than the argument itself. A Nothing
            ' argument is rejected above because Copy needs an instance.
            _CurrentDemandeFacturation = currentDemandeFacturation.Copy()
            _Action = action
        End Sub

        Public ReadOnly Property CurrentDemandeFacturation() As DemandeFacturation
            Get
                Return _CurrentDemandeFacturation
            End Get
        End Property

        Public ReadOnly Property Action() As ActionRealiseSurObjet
            Get
                Return _Action
            End Get
        End Property
    End Class
End Namespace
