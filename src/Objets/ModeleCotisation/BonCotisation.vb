Option Strict On
Option Explicit On
Option Infer Off

Namespace Objets.ModeleCotisation
''' <summary>
''' Describes a membership-fee form for one organisation over a range of years.
''' </summary>
Public Class BonCotisation

#Region "Champs"
    Private _Organisme As InterServices.Objets.Organisme
    Private _MinAnnee As GallaTor.Objets.References.Annee
    Private _MaxAnnee As GallaTor.Objets.References.Annee
    Private _Espece As String
    Private _SousTypeCotis As String
    Private _UniqueId As String
#End Region

#Region "Constructeur(s)"
    Protected Sub New(ByVal orga As InterServices.Objets.Organisme, ByVal minAnnee As GallaTor.Objets.References.Annee, ByVal maxAnnee As GallaTor.Objets.References.Annee, _
                      ByVal espece As String, ByVal sousTypeCotis As String, uniqueId As String)
        MyBase.New()

        If orga Is Nothing Then Throw New ArgumentNullException(NameOf(orga))
        If minAnnee Is Nothing Then Throw New ArgumentNullException(NameOf(minAnnee))
        If maxAnnee Is Nothing Then Throw New ArgumentNullException(NameOf(maxAnnee))
        Initialize(orga, minAnnee, maxAnnee, espece, sousTypeCotis, uniqueId)
    End Sub

    ''' <summary>
    ''' Copies through Initialize, so the strict year order is checked again. The year null checks
    ''' are not repeated here.
    ''' </summary>
    Protected Sub New(ByVal bon As BonCotisation)
        MyBase.New()

        If bon Is Nothing Then Throw New ArgumentNullException(NameOf(bon))
        With bon
            Initialize(.Organisme, .MinimumAnnee, .MaximumAnnee, .Espece, .SousTypeCotisation, .UniqueId)
        End With
    End Sub

    Private Sub Initialize(ByVal orga As InterServices.Objets.Organisme, ByVal minAnnee As GallaTor.Objets.References.Annee, ByVal maxAnnee As GallaTor.Objets.References.Annee, _
                           ByVal espece As String, ByVal sousTypeCotis As String, uniqueID As String)
        _Organisme = orga
        ' The range must span at least two years. For example, minAnnee 2023 with maxAnnee 2023
        ' throws, and 2023 with 2024 passes.
        If minAnnee >= maxAnnee Then Throw New InvalidOperationException("La valeur du paramètre <minAnnee> doit être inféreure stricte à la valeur du paramètre <maxAnnee>")
        _MinAnnee = minAnnee
        _MaxAnnee = maxAnnee
        _Espece = espece
        _SousTypeCotis = sousTypeCotis
        _UniqueId = uniqueID
    End Sub
#End Region

#Region "Propriétés"
    Public ReadOnly Property Organisme As InterServices.Objets.Organisme
        Get
            Return _Organisme
        End Get
    End Property

    Public ReadOnly Property MinimumAnnee As GallaTor.Objets.References.Annee
        Get
            Return _MinAnnee
        End Get
    End Property

    Public ReadOnly Property MaximumAnnee As GallaTor.Objets.References.Annee
        Get
            Return _MaxAnnee
        End Get
    End Property

    ''' <summary>
    ''' Obtient la valeur identifiant le type d'espèce pour laquelle le bon donne droit à une ristourne de campagne.
    ''' </summary>
    ''' <value>Triplet unique d'identifiant le type d'espèce à laquelle doit être attachée une ristourne de campagne.</value>
    ''' <returns>Triplet identfiant unique le type d'espèce à laquelle est attachée la ristourne de campagne.</returns>
    Public ReadOnly Property Espece As String
        Get
            Return _Espece
        End Get
    End Property

    ''' <summary>
    ''' Obtient la valeur identifiant le type de sous-type de cotisation pour lequel une ristourne de campagne peut-être créée.
    ''' </summary>
    ''' <value>Triplet unique d'identifiant le sous-type de cotisation auquel doit être attachée une ristourne de campagne.</value>
    ''' <returns>Triplet identfiant unique le sous-type de cotisation à laquelle est attachée la ristourne de campagne.</returns>
    Public ReadOnly Property SousTypeCotisation As String
        Get
            Return _SousTypeCotis
        End Get
    End Property

    Public ReadOnly Property UniqueId As String
        Get
            Return _UniqueId
        End Get
    End Property

    ''' <summary>
    ''' Obtient la valeur identifiant l'organisme d'une bon cotisation donné.
    ''' </summary>
    ''' <value>Triplet unique d'identifiation lié à un bon de commande donné.</value>
    ''' <returns>La valeur lié à l'organisme pour un triplet d'un bon de commande, sinon, <see cref="String.Empty"/>.</returns>
    Public ReadOnly Property OrganismeUniqueId As String
        Get
            ' Returns UniqueId itself, but only when the organisation, its IdOrganisme and
            ' UniqueId are all set and non-empty. Otherwise it returns String.Empty, never
            ' Nothing.
            If Organisme IsNot Nothing AndAlso Not String.IsNullOrEmpty(Organisme.IdOrganisme) AndAlso Not String.IsNullOrEmpty(UniqueId) Then
                Return _UniqueId
            End If

            Return String.Empty
        End Get
    End Property
#End Region
End Class
End Namespace
