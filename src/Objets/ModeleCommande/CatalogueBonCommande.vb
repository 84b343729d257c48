' Builds a single shared catalogue of order forms (BonCommande) and answers lookups against it.
' The forms come from sealed BaseGroupeBons subclasses found in loaded "Lordaren." assemblies and
' in their direct references. NewInstance creates the instance under a lock and loads it once.
' Every lookup calls LoadAllBons first, which returns at once after the first load, and
' ReloadAllBons clears the loaded flag to force a fresh scan. Forms are stored once, keyed by
' OrganismeUniqueId. Lookups by service or category regroup that store into new dictionaries on
' each call, and the year and date overloads narrow those groups further.
Option Strict On
Option Explicit On
Option Infer Off

Imports Lordaren.Facturation.Objets.ModeleCommande
Imports Lordaren.InterServices.Objets
Imports GallaTor.Extensions
Imports GallaTor.UI.Core

Namespace Objets.ModeleCommande
''' <summary>
''' Classe donnant accès à la totalité des bons de commande connus par les différentes assemblies de l'application.
''' </summary>
Public NotInheritable Class CatalogueBonCommande
#Region "Champs"
    ''' <summary>
    ''' Lazily created singleton, returned by NewInstance.
    ''' </summary>
    Private Shared _Instance As CatalogueBonCommande

    ''' <summary>
    ''' Shared lock used by both NewInstance and ReloadAllBons, so the first creation and a forced
    ''' reload cannot run at the same time.
    ''' </summary>
    Private Shared ReadOnly _Mylock As New Object

    ''' <summary>
    ''' Every known form keyed by OrganismeUniqueId. Nothing until the first LoadAllBons completes.
    ''' </summary>
    Private _DicAllBons As BonCommandeDictionary
    ''' <summary>
    ''' True once a scan has finished, whether or not it succeeded. Later LoadAllBons calls do
    ''' nothing until ReloadAllBons sets it back to False.
    ''' </summary>
    Private _LoadedGroupBons As Boolean
#End Region

#Region "Constructeur"
    ''' <summary>
    ''' Private so that callers can only get the instance through NewInstance.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Méthodes d'instance"
    ''' <summary>
    ''' Clearing the flag first is what makes LoadAllBons rescan instead of returning at its first
    ''' line.
    ''' </summary>
    Public Sub ReloadAllBons()
        SyncLock _Mylock
            _LoadedGroupBons = False
            LoadAllBons()
        End SyncLock
    End Sub

    Private Sub LoadAllBons()
        If _LoadedGroupBons Then Return

        ' Built in a local and published in Finally, so lookups never see a half-filled catalogue;
        ' after a caught failure they see an empty catalogue rather than Nothing.
        Dim dicBons As New BonCommandeDictionary
        Try
            Dim dicAssemblies As New Dictionary(Of String, Reflection.Assembly)
            ' Keyed by FullName, so an assembly seen both in the domain and as a reference is
            ' scanned once.
            For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                ' Only assemblies whose name starts with "Lordaren." are scanned, compared
                ' case-sensitively.
                If asm.GetName.Name.StartsWith("Lordaren.", StringComparison.Ordinal) Then
                    If Not dicAssemblies.ContainsKey(asm.FullName) Then
                        dicAssemblies.Add(asm.FullName, asm)
                    End If

                    ' Loads referenced "Lordaren." assemblies that are not loaded yet, so their
                    ' order-form groups are found too. Only the references of assemblies already
                    ' in the domain are followed, one level deep.
                    For Each ASMRef As Reflection.AssemblyName In asm.GetReferencedAssemblies
                        If ASMRef.Name.StartsWith("Lordaren.", StringComparison.Ordinal) AndAlso
                            Not dicAssemblies.ContainsKey(ASMRef.FullName) Then
                            ' Chargement dynamique de l'assembly
                            dicAssemblies.Add(ASMRef.FullName, Reflection.Assembly.Load(ASMRef.FullName))
                        End If
                    Next
                End If
            Next

            ' Only sealed types that pass IsSubClassOfType against BaseGroupeBons are
            ' instantiated. Any other type, including the base itself, is ignored.
            Dim TGroupBons As Type = GetType(BaseGroupeBons)
            For Each asm As Reflection.Assembly In dicAssemblies.Values
                For Each typ As Type In asm.GetTypes
                    Dim bIsOK As Boolean = False

                    If typ.IsSubClassOfType(TGroupBons) And typ.IsSealed Then bIsOK = True

                    If bIsOK Then
                        ' A group type whose instance cannot be created stops the whole scan with
                        ' InvalidOperationException.
                        Dim objBonGroup As Object = typ.CreateInstance
                        If objBonGroup Is Nothing Then
                            Throw New InvalidOperationException("Le type <{0}> n'a pa pu être chargé en vue de la récupération des groupes de bon de commande.".ToFormatInvariant(typ.FullName))
                        End If
                        Dim groupBon As BaseGroupeBons = DirectCast(objBonGroup, BaseGroupeBons)
                        If groupBon IsNot Nothing Then
                            For Each bon As BonCommande In groupBon.Bons
                                ' When two groups expose forms with the same OrganismeUniqueId,
                                ' the first one met is kept and later ones are dropped, so the
                                ' winner depends on assembly and type enumeration order.
                                If Not dicBons.ContainsKey(bon.OrganismeUniqueId) Then
                                    dicBons.Add(bon.OrganismeUniqueId, bon)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        Catch ex As ArgumentException
            ' Partial results are discarded and the user is shown the exception.
            dicBons = New BonCommandeDictionary
            UserMessage.MessageException(ex)
        Catch ex As NotSupportedException
            dicBons = New BonCommandeDictionary
            UserMessage.MessageException(ex)
        Catch ex As Reflection.AmbiguousMatchException
            dicBons = New BonCommandeDictionary
            UserMessage.MessageException(ex)
        Finally
            ' Runs on every exit path, so the flag is set even after a caught failure and the
            ' empty catalogue stays in place until ReloadAllBons.
            _DicAllBons = dicBons
            _LoadedGroupBons = True
        End Try
    End Sub

    ''' <summary>
    ''' Exact match on the organisation key the catalogue is indexed by.
    ''' </summary>
    Public Function BonExists(ByVal organismeUniqueId As String) As Boolean
        LoadAllBons()
        If _DicAllBons Is Nothing Then
            Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
        End If
        Return _DicAllBons.ContainsKey(organismeUniqueId)
    End Function

    Public Function GetBon(ByVal organismeUniqueId As String) As BonCommande
        LoadAllBons()
        If _DicAllBons Is Nothing Then
            Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
        End If
        ' An unknown key gives Nothing instead of an exception.
        If Not _DicAllBons.ContainsKey(organismeUniqueId) Then Return Nothing
        Return _DicAllBons.Item(organismeUniqueId)
    End Function

    Public Function BonExists(ByVal prest As Prestation, ByVal an As GallaTor.Objets.References.Annee, ByVal dtValeur As DateOnly) As Boolean
        Return GetBon(prest, an, dtValeur) IsNot Nothing
    End Function

    ''' <summary>
    ''' Picks the form for a service in a given year at a given date. If exactly one form has that
    ''' year, it is returned whatever its dates. Otherwise the forms are sorted by MinDate then
    ''' Ordre, and the first whose inclusive MinDate..MaxDate range holds the date wins. With ranges
    ''' days 1–180 and 181–365 and a date at day 200, the second form is returned. A date outside
    ''' every range returns the last form in sort order.
    ''' </summary>
    Public Function GetBon(ByVal prest As Prestation, ByVal an As GallaTor.Objets.References.Annee, ByVal dtValeur As DateOnly) As BonCommande
        If prest Is Nothing Then Throw New ArgumentNullException(NameOf(prest))
        If an Is Nothing Then Throw New ArgumentNullException(NameOf(an))
        ' DateOnly.MinValue is treated as "no date given".
        If dtValeur = DateOnly.MinValue Then Throw New ArgumentNullException(NameOf(dtValeur))
        Dim bonsAnnee As BonCommandeCollection = GetBons(prest)
        If bonsAnnee Is Nothing OrElse bonsAnnee.Count = 0 Then Return Nothing

        Dim bonsFilter As New List(Of BonCommande)
        For Each bon As BonCommande In bonsAnnee
            If bon.Annee = an Then bonsFilter.Add(bon)
        Next
        If bonsFilter.Count = 1 Then
            Return bonsFilter.Item(0)
        Else
            Dim bonsOrder As IOrderedEnumerable(Of BonCommande) = bonsFilter.OrderBy(Function(b As BonCommande) b.MinDate).ThenBy(Function(b As BonCommande) b.Ordre)
            For Each bonEnCours As BonCommande In bonsOrder
                If dtValeur >= bonEnCours.MinDate And dtValeur <= bonEnCours.MaxDate Then
                    Return bonEnCours
                End If
            Next

            ' When no form has the requested year, Count is 0 and ElementAtOrDefault(-1) yields
            ' Nothing.
            Return bonsOrder.ElementAtOrDefault(bonsOrder.Count - 1)
        End If
    End Function

    Public Function BonsExists(ByVal prest As Prestation) As Boolean
        If prest Is Nothing Then Throw New ArgumentNullException(NameOf(prest))
        LoadAllBons()
        If _DicAllBons Is Nothing Then
            Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
        End If
        ' Rebuilds the grouping by service on each call; the key is IdPrestation.
        Return _DicAllBons.ToPrestationDictionary.ContainsKey(prest.IdPrestation)
    End Function

    Public Function GetBons(ByVal prest As Prestation) As BonCommandeCollection
        If prest Is Nothing Then Throw New ArgumentNullException(NameOf(prest))
        LoadAllBons()
        If _DicAllBons Is Nothing Then
            Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
        End If
        Dim dicPrestation As BonsPrestationDictionary = _DicAllBons.ToPrestationDictionary
        ' A service with no form gives Nothing, not an empty collection.
        If Not dicPrestation.ContainsKey(prest.IdPrestation) Then Return Nothing
        Return dicPrestation.Item(prest.IdPrestation)
    End Function

    Public Function BonsExists(ByVal catPrest As CategoriePrestation) As Boolean
        If catPrest Is Nothing Then Throw New ArgumentNullException(NameOf(catPrest))
        LoadAllBons()
        If _DicAllBons Is Nothing Then
            Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
        End If
        ' Grouping key is the category's TextIdentifier.
        Return _DicAllBons.ToCategoriePrestationDictionary.ContainsKey(catPrest.TextIdentifier)
    End Function

    Public Function GetBons(ByVal catPrest As CategoriePrestation) As BonCommandeCollection
        If catPrest Is Nothing Then Throw New ArgumentNullException(NameOf(catPrest))
        LoadAllBons()
        If _DicAllBons Is Nothing Then
            Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
        End If
        Dim dicCategorie As BonsCategorieDictionary = _DicAllBons.ToCategoriePrestationDictionary
        If Not dicCategorie.ContainsKey(catPrest.TextIdentifier) Then Return Nothing
        Return dicCategorie.Item(catPrest.TextIdentifier)
    End Function

    ''' <summary>
    ''' Unlike the other GetBons overloads, this one never returns Nothing. An unknown category
    ''' gives an empty collection, and results are sorted by Ordre then LibellePrestation.
    ''' </summary>
    Public Function GetBons(ByVal catPrest As CategoriePrestation, ByVal an As GallaTor.Objets.References.Annee) As BonCommandeCollection
        If an Is Nothing Then Throw New ArgumentNullException(NameOf(an))
        If catPrest Is Nothing Then Throw New ArgumentNullException(NameOf(catPrest))
        Dim bonsCategorie As BonCommandeCollection = GetBons(catPrest)
        If bonsCategorie Is Nothing Then Return BonCommandeCollection.NewInstance

        Return BonCommandeCollection.NewInstance(From bon As BonCommande In bonsCategorie
                Where bon.Annee = an
                    Select bon
                    Order By bon.Ordre, bon.LibellePrestation)
    End Function
#End Region

#Region "Classe interne de stockage (BonCommandeDictionary)"
    ''' <summary>
    ''' Main store, keyed by OrganismeUniqueId. Its two methods regroup its values into fresh views.
    ''' </summary>
    Private NotInheritable Class BonCommandeDictionary
        Inherits Dictionary(Of String, BonCommande)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Each call builds a new dictionary and new collections. Callers that change a returned
        ''' collection do not alter the store, though the BonCommande objects themselves are shared.
        ''' </summary>
        Public Function ToPrestationDictionary() As BonsPrestationDictionary
            Dim dicRet As New BonsPrestationDictionary
            Dim idPrest As Integer
            For Each bon As BonCommande In Values
                ' Every stored form must have a Prestation; a form with none fails here.
                idPrest = bon.Prestation.IdPrestation
                If Not dicRet.ContainsKey(idPrest) Then
                    dicRet.Add(idPrest, BonCommandeCollection.NewInstance)
                End If
                dicRet.Item(idPrest).Add(bon)
            Next

            Return dicRet
        End Function

        Public Function ToCategoriePrestationDictionary() As BonsCategorieDictionary
            Dim dicRet As New BonsCategorieDictionary
            Dim txtCategPrest As String
            For Each bon As BonCommande In Values
                ' Needs both Prestation and its Categorie to be set on every stored form.
                txtCategPrest = bon.Prestation.Categorie.TextIdentifier
                If Not dicRet.ContainsKey(txtCategPrest) Then
                    dicRet.Add(txtCategPrest, BonCommandeCollection.NewInstance)
                End If
                dicRet.Item(txtCategPrest).Add(bon)
            Next

            Return dicRet
        End Function
    End Class
#End Region

#Region "Classe interne de stockage (Dictionnaire des prestations et leurs bons de commande)"
    Private NotInheritable Class BonsPrestationDictionary
        Inherits Dictionary(Of Integer, BonCommandeCollection)

        Public Sub New()
            MyBase.New()
        End Sub
    End Class
#End Region

#Region "Classe interne de stockage (Dictionnaire des catgéories de prestation et leurs bons de commande)"
    Private NotInheritable Class BonsCategorieDictionary
        Inherits Dictionary(Of String, BonCommandeCollection)

        Public Sub New()
            MyBase.New()
        End Sub
    End Class
#End Region

#Region "Shared -> Propriétés"
    ''' <summary>
    ''' Despite its name, this always returns the same instance; only the first call creates and
    ''' loads it.
    ''' </summary>
    Public Shared Function NewInstance() As CatalogueBonCommande
        SyncLock _Mylock
            If (_Instance Is Nothing) Then
                _Instance = New CatalogueBonCommande
                _Instance.LoadAllBons()
            End If
            Return _Instance
        End SyncLock
    End Function
#End Region
End Class
End Namespace
