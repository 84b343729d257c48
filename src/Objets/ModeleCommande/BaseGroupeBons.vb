' Loads a set of order forms from an embedded XML resource the first time any of its data is
' needed. The ROOT element names the organisme and the prestation, and each Bon element becomes a
' BonCommande that holds BonGroupeArticle groups of BonArticle entries. Every public property
' calls LoadBons first, so callers need no separate load step. The parsed objects are then kept in
' the fields for the life of the instance. Derived classes supply TransformBonMoreSpecific to turn
' each generic bon into their own subtype before its groups are attached.
Imports System.Collections.ObjectModel
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.Xml
Imports Lordaren.InterServices.Objets

Namespace Objets.ModeleCommande
Public MustInherit Class BaseGroupeBons : Inherits BaseXmlRessourceFile
    Private _Organisme As Organisme
    Private _Prestation As Prestation
    Private ReadOnly _Bons As New Collection(Of BonCommande)
    ''' <summary>
    ''' Set only after every bon has been added. While it is False, each property access tries the
    ''' load again.
    ''' </summary>
    Private _Loaded As Boolean

    Protected Sub New(ByVal ass As Reflection.Assembly, ByVal configRessourceName As String)
        MyBase.New(ass, configRessourceName)
    End Sub

#Region "Bons de commande"
    ''' <summary>
    ''' Called once per Bon element, before its groups are filled. The returned object, not the
    ''' argument, is stored in Bons. An override can therefore return a copy made with BonCommande's
    ''' protected copy constructor, whose groups start empty and are filled here afterwards.
    ''' </summary>
    Protected MustOverride Function TransformBonMoreSpecific(ByVal bon As BonCommande) As BonCommande

    Public ReadOnly Property Organisme() As Organisme
        Get
            LoadBons()
            Return (_Organisme)
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string rather than Nothing when no organisme was resolved.
    ''' </summary>
    Public ReadOnly Property CodeOrganisme() As String
        Get
            LoadBons()
            If _Organisme IsNot Nothing Then
                Return _Organisme.IdOrganisme
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Relies on LoadBons having set _Prestation; the value is read through it each time.
    ''' </summary>
    Public ReadOnly Property CategoriePrestation() As CategoriePrestation
        Get
            LoadBons()
            Return (_Prestation.Categorie)
        End Get
    End Property

    Public ReadOnly Property Prestation() As Prestation
        Get
            LoadBons()
            Return (_Prestation)
        End Get
    End Property

    Public ReadOnly Property Bons() As Collection(Of BonCommande)
        Get
            LoadBons()
            Return (_Bons)
        End Get
    End Property

    ''' <summary>
    ''' The root attributes come from the first ROOT element in the resource's namespace. The
    ''' prestation must exist for that organisme and must agree with both the organisme code and
    ''' cat_prestation; otherwise loading stops with an exception before any bon is built. Each Bon,
    ''' its Groupe descendants and their Article descendants are then built from raw attribute
    ''' strings, and the constructors do the parsing.
    ''' </summary>
    Private Sub LoadBons()
        If Not (_Loaded) Then
            If XmlDocument IsNot Nothing Then
                Dim roots = From roots1 In XmlDocument.Descendants(XName.Get("ROOT", "urn:Facturation:Objets:ModeleCommande"))
                _Organisme = Organisme.GetOrganisme(roots.@organisme)
                ' Existence is checked before GetPrestation, so a missing prestation gives a
                ' message that names the requested code.
                If Not Prestation.PrestationExists(_Organisme, roots.@prestation) Then
                    Throw New InvalidOperationException("Un bon de commande n'a pas pû être chargé, car la prestation <{0}> de ce bon n'existe pas en base de donnée.".ToFormatInvariant(roots.@prestation))
                End If
                _Prestation = Prestation.GetPrestation(_Organisme, roots.@prestation)
                ' For example, if cat_prestation is "C" but the loaded prestation's CodeCategorie
                ' is "D", loading stops here.
                If _Prestation.CodeOrganisme <> roots.@organisme Or _Prestation.CodeCategorie <> roots.@cat_prestation Then
                    Throw New InvalidOperationException("La prestation chargée n'est pas cohérente avec l'organisme ou la catégorie.")
                End If
                Dim bons = From bons1 In XmlDocument.Descendants(XName.Get("Bon", "urn:Facturation:Objets:ModeleCommande"))
                For Each bon In bons
                    ' Every attribute is passed as a string. A malformed date, rank or flag
                    ' therefore throws from the BonCommande constructor.
                    Dim bonObj = New BonCommande(_Prestation, bon.@annee, bon.@fabricant, bon.@typePeriode, bon.@dtMin, bon.@dtMax, bon.@ordre, bon.@titre, bon.@uid, bon.@avecDateRealisation, bon.@typeFactureDefaut, bon.@avecSecteurCL, bon.@allowedTypeFacture, bon.@avecRemiseExceptionnelle)
                    Dim bonObjFinal = TransformBonMoreSpecific(bonObj)

                    Dim groupes = From groupes1 In bon.Descendants(XName.Get("Groupe", "urn:Facturation:Objets:ModeleCommande"))
                    For Each groupe In groupes
                        Dim groupeObj = New BonGroupeArticle(bon.@uid, groupe.@rang, groupe.@titre, groupe.@avec_total_prix, groupe.@avec_total_articles)
                        Dim articles = From articles1 In groupe.Descendants(XName.Get("Article", "urn:Facturation:Objets:ModeleCommande"))
                        For Each article In articles
                            ' Article ranks are keys within their group, so a repeated rang throws
                            ' from BonArticleDictionary.Add. A repeated group rang throws the same
                            ' way from BonGroupeArticleDictionary.Add.
                            Dim articleObj = New BonArticle(bon.@uid, groupe.@rang, article.@rang, article.@cat_article, article.@ref_article, article.@<readonly>, article.@avec_detail)
                            groupeObj.Articles.Add(articleObj)
                        Next
                        bonObjFinal.Groupes.Add(groupeObj)
                    Next
                    _Bons.Add(bonObjFinal)
                Next
                _Loaded = True
            Else
                ' With no document available, the resource state is reset and _Loaded stays False,
                ' so the next property access tries again.
                ResetXmlDocument()
                _Loaded = False
            End If
        End If
    End Sub
#End Region
End Class
End Namespace
