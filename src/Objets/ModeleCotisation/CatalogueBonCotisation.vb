' Finds bon de cotisation models by discovering them through reflection and serves them from a
' lazily built catalogue shared by the process. On first use, the single CatalogueBonCotisation
' instance scans loaded assemblies whose name starts with "Lordaren." plus their direct
' references, instantiates each sealed subclass of BonCotisation and stores it under its UniqueId.
' Lookups either read that dictionary directly or regroup it by organisme through
' ToOrganismeDictionary, and GetBon then narrows an organisme's bons by espèce, sous-type and
' year. BonCotisationCollection is the typed collection those groups are returned in. Each lookup
' calls LoadAllBons, directly or through GetBons, before reading the dictionary.
Imports System.Runtime.Serialization
Imports System.Security
Imports Lordaren.Facturation.Objets.ModeleCotisation
Imports GallaTor.Extensions

Namespace Objets.ModeleCotisation

#Region "Collection des bons de cotisation"

    ''' <summary>
    ''' Collection de bons de cotisation.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BonCotisationCollection
        Inherits GallaTor.Objets.Core.BaseGenericCollection(Of BonCotisation)

        ''' <summary>
        ''' Construction goes only through the shared NewInstance factories.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Deserialization constructor; together with GetObjectData it passes the state to the base
        ''' collection unchanged.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

        Public Shared Function NewInstance() As BonCotisationCollection
            Return New BonCotisationCollection()
        End Function

        ''' <summary>
        ''' Fills the new collection from the given sequence through the base InitializeCollection.
        ''' </summary>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BonCotisation)) As BonCotisationCollection
            Dim coll As New BonCotisationCollection()
            coll.InitializeCollection(queryResult)
            Return coll
        End Function

    End Class

#End Region

#Region "Catalogue des bons de cotisation"

    ''' <summary>
    ''' Catalogue obtenant le bon de cotisation pour un oragnisme donné.
    ''' </summary>
    <DebuggerStepThrough()>
    Public NotInheritable Class CatalogueBonCotisation

#Region "Collection accessible de tous les objets de type bon"

        ''' <summary>
        ''' Contient la liste de tous les bons de cotisation possibles (chargement à la demande).
        ''' </summary>
        Private _DicAllBons As BonCotisationDictionary
        ''' <summary>
        ''' Keys are each bon's UniqueId, not its organisme; the grouping by organisme is derived on
        ''' demand by ToOrganismeDictionary.
        ''' </summary>
        Private NotInheritable Class BonCotisationDictionary
            Inherits Dictionary(Of String, BonCotisation)

            ''' <summary>
            ''' Groups all bons by Organisme.IdOrganisme, creating a collection the first time an id
            ''' is seen. Example: bons A1 and A2 of organisme A and B1 of B give two entries, A
            ''' holding 2 bons and B holding 1. The result is rebuilt on every call, so each
            ''' BonsExists or GetBons call walks the whole catalogue.
            ''' </summary>
            Public Function ToOrganismeDictionary() As BonsOrganismeDictionary
                Dim newDic As New BonsOrganismeDictionary

                For Each bon In Me.Values
                    Dim organismeUniqueId As String = bon.Organisme.IdOrganisme

                    If Not newDic.ContainsKey(organismeUniqueId) Then
                        newDic.Add(organismeUniqueId,
                                   BonCotisationCollection.NewInstance())
                    End If

                    newDic(organismeUniqueId).Add(bon)
                Next

                Return newDic
            End Function

        End Class

        Private NotInheritable Class BonsOrganismeDictionary
            Inherits Dictionary(Of String, BonCotisationCollection)
        End Class

        ''' <summary>
        ''' Indique que tous les bons ont été chargés.
        ''' </summary>
        Private _LoadedBons As Boolean

        ''' <summary>
        ''' Recharge tous les bons de cotisation.
        ''' </summary>
        Public Sub ReloadAllBons()
            ' Takes the same lock as NewInstance, so a reload cannot interleave with the first
            ' creation of the singleton.
            SyncLock _Mylock
                ' Clearing the flag makes LoadAllBons rescan instead of returning at once.
                _LoadedBons = False

                LoadAllBons()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Charge les différents bons de cotisation de l'application :
        ''' tous les types scellés dérivés d'un <see cref="BonCotisation"/>.
        ''' </summary>
        Private Sub LoadAllBons()
            ' The scan runs only while the flag is False; once Finally sets it, including after a
            ' handled exception, it stays True until ReloadAllBons clears it.
            If Not _LoadedBons Then
                ' Built in a local and published in Finally, so lookups never see a half-filled
                ' catalogue.
                Dim dicBons As New BonCotisationDictionary
                Try
                    ' Keyed by full assembly name, so an assembly that is both loaded and
                    ' referenced by another is scanned once.
                    Dim listAssemblies As New Dictionary(Of String, Reflection.Assembly)

                    For Each assemblyApp In AppDomain.CurrentDomain.GetAssemblies()
                        ' Ordinal, case-sensitive prefix test that limits the scan to the
                        ' application's own assemblies.
                        If assemblyApp.GetName().Name.StartsWith("Lordaren.", StringComparison.Ordinal) Then
                            If Not listAssemblies.ContainsKey(assemblyApp.FullName) Then
                                listAssemblies.Add(assemblyApp.FullName, assemblyApp)
                            End If

                            ' Referenced "Lordaren." assemblies are loaded here even if nothing
                            ' has touched them yet. Only one level of references is followed.
                            For Each name In assemblyApp.GetReferencedAssemblies
                                If name.Name.StartsWith("Lordaren.", StringComparison.Ordinal) Then
                                    If Not listAssemblies.ContainsKey(name.FullName) Then
                                        listAssemblies.Add(name.FullName, Reflection.Assembly.Load(name.FullName))
                                    End If
                                End If
                            Next
                        End If
                    Next

                    Dim bonType As Type = GetType(BonCotisation)
                    Dim estBonInstanciable As Boolean

                    For Each assembly As Reflection.Assembly In listAssemblies.Values
                        For Each resType As Type In assembly.GetTypes()
                            estBonInstanciable = False

                            ' Only sealed subclasses are instantiated: abstract intermediate
                            ' classes such as PublipostageBonCotisation are skipped, and so is any
                            ' concrete subclass that is not NotInheritable.
                            If resType.IsSubClassOfType(bonType) And resType.IsSealed Then
                                estBonInstanciable = True
                            End If

                            If estBonInstanciable Then
                                ' A Nothing result aborts the scan with an
                                ' InvalidOperationException, which none of the Catch clauses below
                                ' handle.
                                Dim obj = resType.CreateInstance
                                If obj Is Nothing Then
                                    Throw New InvalidOperationException(
                                            "Le type <{0}> n'a pa pu être chargé en vue de la récupération des bons de cotisation.".ToFormatInvariant(resType.FullName))
                                End If
                                Dim bon As BonCotisation = DirectCast(obj, BonCotisation)

                                ' When two types report the same UniqueId, the first one met keeps
                                ' the key and the later instance is dropped; the order follows
                                ' assembly and type enumeration.
                                If bon IsNot Nothing AndAlso Not dicBons.ContainsKey(bon.UniqueId) Then
                                    dicBons.Add(bon.UniqueId, bon)
                                End If
                            End If
                        Next
                    Next

                Catch ex As ArgumentException
                    ' On these three exception types the partial results are discarded and the
                    ' user sees the exception; Finally then publishes an empty catalogue, so
                    ' lookups find nothing until ReloadAllBons.
                    dicBons = New BonCotisationDictionary
                    GallaTor.UI.Core.UserMessage.MessageException(ex)
                Catch ex As NotSupportedException
                    dicBons = New BonCotisationDictionary
                    GallaTor.UI.Core.UserMessage.MessageException(ex)
                Catch ex As Reflection.AmbiguousMatchException
                    dicBons = New BonCotisationDictionary
                    GallaTor.UI.Core.UserMessage.MessageException(ex)
                Finally
                    _DicAllBons = dicBons
                    _LoadedBons = True
                End Try
            End If
        End Sub

#End Region

#Region "Méthodes publiques"

        ''' <summary>
        ''' Despite the parameter name, this tests the catalogue's own keys, which are bon UniqueId
        ''' values; an organisme id matches only if it equals some bon's UniqueId.
        ''' </summary>
        Public Function BonExists(ByVal organismeUniqueId As String) As Boolean
            LoadAllBons()

            If _DicAllBons Is Nothing Then
                Throw New InvalidOperationException("Le dictionnaire des bons de cotisation n'est pas correctement initialisé.")
            End If

            Return _DicAllBons.ContainsKey(organismeUniqueId)
        End Function

        ''' <summary>
        ''' Same UniqueId lookup as BonExists; an unknown key returns Nothing rather than throwing.
        ''' </summary>
        Public Function GetBon(ByVal organismeUniqueId As String) As BonCotisation

            LoadAllBons()
            If _DicAllBons Is Nothing Then
                Throw New InvalidOperationException("Le dictionnaire des bons de cotisation n'est pas correctement initialisé.")
            End If

            If Not _DicAllBons.ContainsKey(organismeUniqueId) Then
                Return Nothing
            End If

            Return _DicAllBons.Item(organismeUniqueId)
        End Function
        ''' <summary>
        ''' True when the full selection in GetBon finds a bon.
        ''' </summary>
        Public Function BonExists(ByVal orga As InterServices.Objets.Organisme, ByVal an As GallaTor.Objets.References.Annee, espece As String, sousTypeCotis As String) As Boolean
            Return GetBon(orga, an, espece, sousTypeCotis) IsNot Nothing
        End Function
        ''' <summary>
        ''' Selection has three stages: keep the organisme's bons whose espèce and sous-type equal
        ''' the arguments; if exactly one remains it is returned without checking the year;
        ''' otherwise the first by ascending MinimumAnnee whose inclusive range holds an wins, and
        ''' failing that the one with the highest MinimumAnnee. Example: ranges 2005–2009 and
        ''' 2010–2015 give the second for 2012, and also for 2020, since no range holds that year.
        ''' </summary>
        Public Function GetBon(ByVal orga As InterServices.Objets.Organisme, ByVal an As GallaTor.Objets.References.Annee, espece As String, sousTypeCotis As String) As BonCotisation
            If orga Is Nothing Then Throw New ArgumentNullException("orga")
            If an Is Nothing Then Throw New ArgumentNullException("an")

            'Récupère tous les bons existants de l'organisme
            Dim listBons As BonCotisationCollection = GetBons(orga)

            If listBons Is Nothing OrElse listBons.Count = 0 Then
                Return Nothing
            End If

            Dim listTmp As New List(Of BonCotisation)
            'D'abord on filtre sur l'espèce et le sous-type de cotisation
            For Each unBon In listBons
                ' VB string equality treats Nothing and an empty string as equal, so an unset
                ' espèce or sous-type matches an empty argument.
                If unBon.Espece = espece And unBon.SousTypeCotisation = sousTypeCotis Then
                    listTmp.Add(unBon)
                End If
            Next

            'Un utilise le bon trouvé.
            If listTmp.Count = 1 Then
                Return listTmp(0)
            End If

            'Ensuite, on vérifie lequel convient en fonction de la validité du modèle de bon
            'En commençant par la borne minimale
            'Et on retourne la première correspondance
            For Each unBon In (From b In listTmp Order By b.MinimumAnnee)
                ' Both bounds are inclusive; the comparison relies on the Annee type's operators.
                If an >= unBon.MinimumAnnee And an <= unBon.MaximumAnnee Then
                    Return unBon
                End If
            Next

            'A défaut on retourne le plus récent.
            Return (From b In listTmp Order By b.MinimumAnnee)(listTmp.Count - 1)
        End Function

        ''' <summary>
        ''' Builds the whole organisme grouping just to test for one id.
        ''' </summary>
        Public Function BonsExists(ByVal orga As InterServices.Objets.Organisme) As Boolean
            If orga Is Nothing Then Throw New ArgumentNullException("orga")

            LoadAllBons()

            If _DicAllBons Is Nothing Then
                Throw New InvalidOperationException("Le dictionnaire des bons de cotisation n'est pas correctement initialisé.")
            End If

            Return _DicAllBons.ToOrganismeDictionary().ContainsKey(orga.IdOrganisme)
        End Function

        ''' <summary>
        ''' The returned collection is created for this call, so adding to or removing from it
        ''' leaves the catalogue unchanged; Nothing means the organisme has no bon.
        ''' </summary>
        Public Function GetBons(ByVal orga As InterServices.Objets.Organisme) As BonCotisationCollection
            If orga Is Nothing Then Throw New ArgumentNullException("orga")

            LoadAllBons()

            If _DicAllBons Is Nothing Then
                Throw New InvalidOperationException("Le dictionnaire des bons de commande n'est pas correctement initialisé.")
            End If

            Dim dic = _DicAllBons.ToOrganismeDictionary
            If Not dic.ContainsKey(orga.IdOrganisme) Then
                Return Nothing
            End If

            Return dic(orga.IdOrganisme)
        End Function

#End Region

#Region "Méthodes de création des catalogues"

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Created and loaded once by NewInstance, under _Mylock.
        ''' </summary>
        Private Shared _Instance As CatalogueBonCotisation
        Private Shared ReadOnly _Mylock As New Object

        ''' <summary>
        ''' Retourne l'instance unique de la classe.
        ''' </summary>
        Public Shared Function NewInstance() As CatalogueBonCotisation
            'LOCK, 
            'prevent more than one thread 
            'from creating different instances 
            'of my singleton SYNCLOCK 
            SyncLock (_Mylock)
                If _Instance Is Nothing Then
                    _Instance = New CatalogueBonCotisation()
                    ' Loading eagerly here means the first caller pays for the assembly scan;
                    ' later callers get the same instance with no rescan.
                    _Instance.LoadAllBons()
                End If
            End SyncLock
            Return _Instance
        End Function

#End Region

    End Class

#End Region

End Namespace
