' Event data telling listeners which BordereauAtm was affected and which ActionRealiseSurObjet was
' done to it; DebuggerStepThrough makes the debugger step over its members.
Imports System.Diagnostics
Imports System.Diagnostics.CodeAnalysis

Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core


Namespace Objets

    <DebuggerStepThrough()> _
    Public NotInheritable Class BordereauAtmUpdatedEventArgs
        Inherits EventArgs

#Region " Constructors "

        Public Sub New(ByVal currentBordAtm As BordereauAtm, ByVal action As ActionRealiseSurObjet)
            MyBase.New()
            ArgumentNullException.ThrowIfNull(currentBordAtm, NameOf(currentBordAtm))

            ' Listeners receive what currentBordAtm.Copy() returned, not the caller's reference,
            ' so the null check must come first.
            Me._CurrentBordereauAtm = currentBordAtm.Copy()
            Me._Action = action
        End Sub

#End Region ' Constructors

#Region " Fields "

        Private _CurrentBordereauAtm As BordereauAtm
        Private _Action As ActionRealiseSurObjet

#End Region ' Fields

#Region " Properties "

        Public ReadOnly Property CurrentBordereauAtm() As BordereauAtm
            Get
                Return Me._CurrentBordereauAtm
            End Get
        End Property

        Public ReadOnly Property Action() As ActionRealiseSurObjet
            Get
                Return Me._Action
            End Get
        End Property

#End Region ' Properties

    End Class ' BordereauAtmUpdatedEventArgs

End Namespace
