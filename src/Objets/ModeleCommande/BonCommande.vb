' Describes one order form: its prestation, year, validity dates, billing options and the ranked
' groups of articles it offers. The Friend constructor builds it from raw XML attribute strings,
' and derived classes copy another instance through the protected constructor. Both paths go
' through Initialize, which enforces the date order. Derived classes add behaviour through
' InternalMajArticleSpecifique and ValidateCommande, and can ask listeners for updates through the
' two events, raised via their protected On methods.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Namespace Objets.ModeleCommande
Public Class BonCommande
    Private _Prestation As Prestation
    Private _Annee As Annee
    Private _MinDate As DateOnly
    Private _MaxDate As DateOnly
    Private _CodeFabricant As String
    Private _TypePeriode As TypePeriodeFacturation
    Private _Ordre As Integer
    Private _Titre As String
    Private _UniqueId As String
    Private _AvecDateRealisation As Boolean
    Private _TypeFactureDefaut As String
    Private _AvecSecteurCL As Boolean
    Private _AllowedTypeFacture As String
    Private _AvecRemiseExceptionnelle As Boolean
    ''' <summary>
    ''' Raised only through OnRequireArticleMaj, which nothing in this class calls, so derived
    ''' classes decide when an article update is requested.
    ''' </summary>
    Public Event RequireArticleMaj As EventHandler(Of CdeArticleEventArgs)

    Protected Overridable Sub OnRequireArticleMaj(e As CdeArticleEventArgs)
        RaiseEvent RequireArticleMaj(Me, e)
    End Sub

    Public Event RequireGlobalMaj As EventHandler(Of EventArgs)

    Protected Overridable Sub OnRequireGlobalMaj(e As EventArgs)
        RaiseEvent RequireGlobalMaj(Me, e)
    End Sub

#Region "Constructeur"
    ''' <summary>
    ''' When either date attribute is missing or empty, the whole year from codeAnnee is used: both
    ''' bounds come from the Annee's PremierJour and DernierJour, even if one date was supplied.
    ''' Otherwise both strings go through CDate, which follows the current culture, and the time
    ''' part is dropped.
    ''' </summary>
    Friend Sub New(ByVal prest As Prestation, ByVal codeAnnee As String, ByVal codeFabricant As String, ByVal periode As String, ByVal minDate As String, ByVal maxDate As String, ByVal ordre As String, ByVal titre As String, ByVal uid As String, ByVal avecDtRealisation As String, ByVal typeFactureDefaut As String, ByVal avecSecteurCL As String, ByVal allowedTypeFacture As String, ByVal avecRemiseExceptionnelle As String)
        Dim dtMin, dtMax As DateOnly
        If String.IsNullOrEmpty(minDate) Or String.IsNullOrEmpty(maxDate) Then
            Dim an = New Annee(codeAnnee)
            dtMin = DateOnly.FromDateTime(an.PremierJour)
            dtMax = DateOnly.FromDateTime(an.DernierJour)
        Else
            dtMin = DateOnly.FromDateTime(CDate(minDate))
            dtMax = DateOnly.FromDateTime(CDate(maxDate))
        End If
        ' An absent attribute arrives as Nothing, so the flag defaults to False. The other flag
        ' attributes get no such default.
        If String.IsNullOrEmpty(avecRemiseExceptionnelle) Then
            avecRemiseExceptionnelle = "False"
        End If
        ' The Annee is built a second time here even when it already served for the dates. ordre,
        ' periode and the flags are converted from strings, so an invalid value throws before
        ' Initialize runs.
        Initialize(prest, New Annee(codeAnnee), codeFabricant, CType(periode, TypePeriodeFacturation), dtMin, dtMax, CInt(ordre), titre, uid, CBool(avecDtRealisation), typeFactureDefaut, CBool(avecSecteurCL), allowedTypeFacture, CBool(avecRemiseExceptionnelle))
    End Sub

    ''' <summary>
    ''' Copies every scalar value of bon, but not its Groupes or its event subscribers; the new
    ''' instance starts with an empty group dictionary. In BaseGroupeBons the groups are added after
    ''' TransformBonMoreSpecific returns, so a copy made there still receives them.
    ''' </summary>
    Protected Sub New(ByVal bon As BonCommande)
        ArgumentNullException.ThrowIfNull(bon, NameOf(bon))
        With bon
            Initialize(.Prestation, .Annee, .Fabricant, .TypePeriode, .MinDate, .MaxDate, .Ordre, .Titre, .UniqueId, .AvecDateRealisation, .TypeFactureDefaut, .AvecSecteurCL, .AllowedTypeFacture, .AvecRemiseExceptionnelle)
        End With
    End Sub

    ''' <summary>
    ''' The only place the fields are set, shared by both constructors. prest must not be Nothing.
    ''' minDate must be strictly before maxDate: equal dates throw just as reversed ones do, with
    ''' the uid in the message. The reentrancy flag is also cleared here.
    ''' </summary>
    Private Sub Initialize(ByVal prest As Prestation, ByVal an As Annee, ByVal codeFabricant As String, ByVal periode As TypePeriodeFacturation, ByVal minDate As DateOnly, ByVal maxDate As DateOnly, ByVal ordre As Integer, ByVal titre As String, ByVal uid As String, ByVal avecDtRealisation As Boolean, ByVal typeFactureDefaut As String, ByVal avecSecteurCL As Boolean, ByVal allowedTypeFacture As String, ByVal avecRemiseExceptionnelle As Boolean)
        ArgumentNullException.ThrowIfNull(prest, NameOf(prest))
        _Prestation = prest
        _CodeFabricant = codeFabricant
        _TypePeriode = periode
        _Annee = an
        _MinDate = minDate
        _MaxDate = maxDate
        If _MinDate >= _MaxDate Then
            Throw New InvalidOperationException("La valeur du paramètre <minDate> doit être inféreure stricte à la valeur du paramètre <maxDate> (Bon de commande ID : {0}).".ToFormatInvariant(uid))
        End If
        _Ordre = ordre
        _Titre = titre
        _UniqueId = uid
        _AvecDateRealisation = avecDtRealisation
        _TypeFactureDefaut = typeFactureDefaut
        _AvecSecteurCL = avecSecteurCL
        _AllowedTypeFacture = allowedTypeFacture
        _AvecRemiseExceptionnelle = avecRemiseExceptionnelle
        _MajArticleSpecifiqueRunning = False
    End Sub
#End Region

    Public ReadOnly Property Prestation() As Prestation
        Get
            Return (_Prestation)
        End Get
    End Property

    ''' <summary>
    ''' These pass-throughs read _Prestation, which Initialize guarantees is not Nothing.
    ''' </summary>
    Public ReadOnly Property CategoriePrestation() As CategoriePrestation
        Get
            Return (_Prestation.Categorie)
        End Get
    End Property

    Public ReadOnly Property IdPrestation() As Integer
        Get
            Return (_Prestation.IdPrestation)
        End Get
    End Property

    Public ReadOnly Property LibellePrestation() As String
        Get
            Return (_Prestation.LibellePrestation)
        End Get
    End Property

    Public ReadOnly Property Organisme() As Lordaren.InterServices.Objets.Organisme
        Get
            Return (_Prestation.Organisme)
        End Get
    End Property

    Public ReadOnly Property Annee() As Annee
        Get
            Return (_Annee)
        End Get
    End Property

    Public ReadOnly Property MinDate() As DateOnly
        Get
            Return (_MinDate)
        End Get
    End Property

    Public ReadOnly Property MaxDate() As DateOnly
        Get
            Return (_MaxDate)
        End Get
    End Property

    ''' <summary>
    ''' An empty fabricant attribute counts as having no fabricant.
    ''' </summary>
    Public ReadOnly Property AvecFabricant() As Boolean
        Get
            Return Not String.IsNullOrEmpty(_CodeFabricant)
        End Get
    End Property

    Public ReadOnly Property Fabricant() As String
        Get
            Return (_CodeFabricant)
        End Get
    End Property

    Public ReadOnly Property TypePeriode() As TypePeriodeFacturation
        Get
            Return (_TypePeriode)
        End Get
    End Property

    Public ReadOnly Property Ordre() As Integer
        Get
            Return (_Ordre)
        End Get
    End Property

    Public ReadOnly Property Titre() As String
        Get
            Return (_Titre)
        End Get
    End Property

    Public ReadOnly Property UniqueId() As String
        Get
            Return (_UniqueId)
        End Get
    End Property

    ''' <summary>
    ''' Joins the organisme code and the bon id with an asterisk. For example, code "ORG" and uid
    ''' "B12" give "ORG*B12", so the same uid under two organismes gives two different keys.
    ''' </summary>
    Public ReadOnly Property OrganismeUniqueId() As String
        Get
            Return (_Prestation.CodeOrganisme + "*" + _UniqueId)
        End Get
    End Property

    Public ReadOnly Property AvecDateRealisation() As Boolean
        Get
            Return (_AvecDateRealisation)
        End Get
    End Property

    Public ReadOnly Property TypeFactureDefaut() As String
        Get
            Return (_TypeFactureDefaut)
        End Get
    End Property

    Public ReadOnly Property AvecSecteurCL() As Boolean
        Get
            Return (_AvecSecteurCL)
        End Get
    End Property

    Public ReadOnly Property AllowedTypeFacture() As String
        Get
            Return (_AllowedTypeFacture)
        End Get
    End Property

    Public ReadOnly Property AvecRemiseExceptionnelle() As Boolean
        Get
            Return (_AvecRemiseExceptionnelle)
        End Get
    End Property

    ''' <summary>
    ''' Filled by BaseGroupeBons after construction; keyed and ordered by group rank.
    ''' </summary>
    Private _Groupes As New BonGroupeArticleDictionary
    Public ReadOnly Property Groupes() As BonGroupeArticleDictionary
        Get
            Return (_Groupes)
        End Get
    End Property

    ''' <summary>
    ''' Blocks MajArticleSpecifique from being entered again while it is already running on this
    ''' instance.
    ''' </summary>
    Private _MajArticleSpecifiqueRunning As Boolean

#Region "Articles"
    ''' <summary>
    ''' Hook for derived classes, reached only through MajArticleSpecifique; the base form has no
    ''' article-specific update.
    ''' </summary>
    Protected Overridable Sub InternalMajArticleSpecifique(ByVal cde As Commande)
        'Do nothing in the base
    End Sub
    ''' <summary>
    ''' Base forms accept every commande; derived classes override this to add their own checks.
    ''' </summary>
    Public Overridable Function ValidateCommande(ByVal cde As Commande) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A nested call made while the update is running returns at once and does nothing. The Finally
    ''' block clears the flag even when the override throws, so later calls are not blocked.
    ''' </summary>
    Public Sub MajArticleSpecifique(ByVal cde As Commande)
        If Not _MajArticleSpecifiqueRunning Then
            _MajArticleSpecifiqueRunning = True
            Try
                InternalMajArticleSpecifique(cde)
            Finally
                _MajArticleSpecifiqueRunning = False
            End Try
        End If
    End Sub
#End Region
End Class
End Namespace
