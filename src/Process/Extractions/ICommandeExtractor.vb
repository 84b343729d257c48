' IBaseCommandeExtractor holds the single check EstFacturationSpeciale for a year and period.
' ICommandeExtractor adds data-processing events and a full workflow: Rechercher takes a year,
' period, Departement, maximum count and four Boolean flags. It also declares SelectAll,
' SelectNone, ClearData, GenerateCommandes for a year and period, and FieldsInfo returning a
' DataFieldInfoCollection. Read-only counts, panel switches and context such as Prestation,
' Organisme and Annees complete it.
Imports GallaTor
Imports GallaTor.Data
Imports GallaTor.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Commandes
Imports Lordaren.Facturation.Process.Extractions
Imports Lordaren.InterServices.Objets

Namespace Process.Extractions
    Public Interface IBaseCommandeExtractor
        Function EstFacturationSpeciale(ByVal an As Annee, ByVal periode As String) As Boolean
    End Interface

    Public Interface ICommandeExtractor
        Inherits IDataProcesssingEvents
        Inherits IBaseCommandeExtractor


        ''' <summary>
        ''' Typed as Object, so callers must cast it to the implementer's own data type.
        ''' </summary>
        ReadOnly Property Data As Object

        ReadOnly Property NombreTotal As Integer
        ReadOnly Property NombreSelectionne As Integer

        ReadOnly Property UseCategorieCheptelPanel As Boolean

        ReadOnly Property ShowErrorsPanel As Boolean

        ReadOnly Property PeriodeFacturation As TypePeriodeFacturation
        ReadOnly Property Prestation As Objets.Prestation

        ReadOnly Property Organisme As Organisme

        ReadOnly Property Annees As AnneeCollection

        Sub Rechercher(ByVal an As Annee, ByVal periode As String, ByVal departement As Departement, ByVal nbMax As Integer, ByVal adhHcp As Boolean, ByVal adhCpl As Boolean, ByVal adhCpv As Boolean, ByVal adhCplv As Boolean)
        Sub GenerateCommandes(ByVal an As Annee, ByVal periode As String)

        Sub SelectAll()
        Sub SelectNone()
        Sub ClearData()

        Function FieldsInfo(ByVal an As Annee, ByVal periode As String) As GallaTor.UI.Core.DataFieldInfoCollection

    End Interface
End Namespace
