Imports Lordaren.InterServices.Objets

Namespace Editions
    ''' <summary>
    ''' Suivi des impayés d'un cheptel (tiers) : élément d'une liste de tiers pour lesquels imprimer la liste des
    ''' factures impayées ; seuls les éléments sélectionnés sont imprimés.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SuiviImpaye
        Implements ComponentModel.INotifyPropertyChanged

        Private ReadOnly _Cheptel As Tiers
        Private _Selected As Boolean

        ''' <summary>
        ''' Crée le suivi d'un cheptel, sélectionné par défaut.
        ''' </summary>
        Public Sub New(ByVal cheptel As Tiers)
            Me.New(cheptel, True)
        End Sub

        Public Sub New(ByVal cheptel As Tiers, ByVal selected As Boolean)
            ArgumentNullException.ThrowIfNull(cheptel)
            _Cheptel = cheptel
            _Selected = selected
        End Sub

        <NonSerialized()>
        Private _PropertyChanged As ComponentModel.PropertyChangedEventHandler

        Public Custom Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
            AddHandler(value As ComponentModel.PropertyChangedEventHandler)
                _PropertyChanged = DirectCast([Delegate].Combine(_PropertyChanged, value), ComponentModel.PropertyChangedEventHandler)
            End AddHandler
            RemoveHandler(value As ComponentModel.PropertyChangedEventHandler)
                _PropertyChanged = DirectCast([Delegate].Remove(_PropertyChanged, value), ComponentModel.PropertyChangedEventHandler)
            End RemoveHandler
            RaiseEvent(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
                _PropertyChanged?.Invoke(sender, e)
            End RaiseEvent
        End Event

        ''' <summary>Le cheptel (tiers) suivi.</summary>
        Public ReadOnly Property Cheptel As Tiers
            Get
                Return _Cheptel
            End Get
        End Property

        ''' <summary>Vrai si la liste des impayés de ce cheptel est à imprimer.</summary>
        Public Property Selected As Boolean
            Get
                Return _Selected
            End Get
            Set(value As Boolean)
                If value = _Selected Then Return
                _Selected = value
                RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Selected)))
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Liste de suivis d'impayés (un par cheptel).
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SuiviImpayeCollection
        Inherits ObjectModel.Collection(Of SuiviImpaye)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Crée la liste avec un suivi sélectionné pour chaque cheptel donné.</summary>
        Public Sub New(ByVal cheptels As IEnumerable(Of Tiers))
            MyBase.New()
            ArgumentNullException.ThrowIfNull(cheptels)
            For Each ti As Tiers In cheptels
                Me.Add(New SuiviImpaye(ti))
            Next
        End Sub

        ''' <summary>Les suivis sélectionnés.</summary>
        Public ReadOnly Property Selection As IEnumerable(Of SuiviImpaye)
            Get
                Return Me.Where(Function(s) s.Selected)
            End Get
        End Property

        Public Sub SelectAll()
            For Each s As SuiviImpaye In Me
                s.Selected = True
            Next
        End Sub

        Public Sub SelectNone()
            For Each s As SuiviImpaye In Me
                s.Selected = False
            Next
        End Sub
    End Class
End Namespace
