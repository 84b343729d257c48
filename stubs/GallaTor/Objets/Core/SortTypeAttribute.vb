' Stand-in for the GallaTor framework (GallaTor.Objets.Core): only the members Lordaren.Facturation calls.
Namespace GallaTor.Objets.Core

    ''' <summary>
    ''' Tells how a property's values are compared when a list of entities is sorted on it (or that the list cannot
    ''' be sorted on it), and which other properties sort with it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public NotInheritable Class SortTypeAttribute
        Inherits Attribute

        Public Sub New(sortType As SortType)
            Me.New(sortType, New String() {})
        End Sub

        Public Sub New(sortType As SortType, ParamArray relatedPropertyNames As String())
            Me.SortType = sortType
            Me.Sortable = True
            Me.RelatedPropertyNames = If(relatedPropertyNames, New String() {})
        End Sub

        ''' <summary>Marks the property as sortable or not, with the default comparison.</summary>
        Public Sub New(sortable As Boolean)
            Me.SortType = SortType.Default
            Me.Sortable = sortable
            Me.RelatedPropertyNames = New String() {}
        End Sub

        Public ReadOnly Property SortType As SortType
        Public ReadOnly Property Sortable As Boolean
        Public ReadOnly Property RelatedPropertyNames As String()

    End Class

End Namespace
