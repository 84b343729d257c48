' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' Arguments of an entity's validation: the checks set <see cref="Validated"/> to False to refuse the entity.
    ''' </summary>
    Public Class ValidatingEventArgs
        Inherits EventArgs

        Public Sub New()
            Me.New(False)
        End Sub

        Public Sub New(isProcessingMajSync As Boolean)
            Validated = True
            Me.IsProcessingMajSync = isProcessingMajSync
        End Sub

        ''' <summary>True until a check refuses the entity.</summary>
        Public Property Validated As Boolean

        ''' <summary>True when the validation runs while entities are being saved (database synchronisation).</summary>
        Public ReadOnly Property IsProcessingMajSync As Boolean

    End Class

End Namespace
