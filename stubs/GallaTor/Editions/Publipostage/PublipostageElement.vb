' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.

Namespace GallaTor.Objets.Editions

    ''' <summary>One element of a mail merge (an entity, or a historised edition to remind or answer) and its selection.</summary>
    Public Class PublipostageElement
        Public Sub New(element As Object, mode As ModeEdition, selected As Boolean)
            ArgumentNullException.ThrowIfNull(element, NameOf(element))
            Me.Element = element
            Me.Mode = mode
            Me.Selected = selected
        End Sub

        Public ReadOnly Property Element As Object
        Public ReadOnly Property Mode As ModeEdition
        Public Property Selected As Boolean

        Public Overrides Function ToString() As String
            Return $"{If(Selected, "[x]", "[ ]")} {Mode} {Element}"
        End Function
    End Class

    ''' <summary>The elements of a mail merge.</summary>
    Public Class PublipostageElementCollection
        Inherits System.Collections.ObjectModel.Collection(Of PublipostageElement)
        Implements GallaTor.Objets.Core.IEntityCollection

        ''' <summary>The elements of a mail merge are not saved: never dirty.</summary>
        Public ReadOnly Property IsDirty As Boolean Implements GallaTor.Objets.Core.IEntityCollection.IsDirty
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SelectedItems As IEnumerable(Of PublipostageElement)
            Get
                Return Me.Where(Function(i) i.Selected).ToList()
            End Get
        End Property

        Public Sub SetSelected(selected As Boolean)
            For Each i In Me
                i.Selected = selected
            Next
        End Sub

        Public Function Contains(element As Object) As Boolean
            Return Me.Any(Function(i) Object.Equals(i.Element, element))
        End Function
    End Class

End Namespace
