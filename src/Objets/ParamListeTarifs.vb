' Pairs an Organisme, fixed once the constructor runs, with a DateOnly that callers may change
' later; neither value is checked, and both are stored exactly as given.
Imports Lordaren.InterServices.Objets

Namespace Objets

    Public NotInheritable Class ParamListeTarifs

#Region " Champs "

        Private _Organisme As Organisme
        Private _Date As DateOnly

#End Region

#Region " New "

        Public Sub New(orga As Organisme, dt As DateOnly)

            Me._Organisme = orga
            ' Assigns through the Date setter, which only stores the value, so this has the same
            ' effect as writing _Date directly.
            Me.Date = dt

        End Sub

#End Region

#Region " Propriétés "

        Public ReadOnly Property Organisme As Organisme
            Get
                Return Me._Organisme
            End Get
        End Property

        Public Property [Date] As DateOnly
            Get
                Return Me._Date
            End Get
            Set(value As DateOnly)

                Me._Date = value

            End Set
        End Property

#End Region

    End Class

End Namespace
