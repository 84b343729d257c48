Imports System.IO
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Editions.GroupeDocuments
Imports Lordaren.Facturation.Editions.Publipostages
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.ModeleCotisation

Namespace Editions

    ''' <summary>Codes of the letter models the tests play the application with.</summary>
    Public NotInheritable Class ModelesTest
        Private Sub New()
        End Sub

        ''' <summary>The cheque return letter of an invoice (file tests/Editions/Modeles/101.txt).</summary>
        Public Const CodeLettreFacture As Integer = 101

        ''' <summary>The manufacturer order letter of an order (file tests/Editions/Modeles/102.txt).</summary>
        Public Const CodeBonFabricant As Integer = 102

        ''' <summary>The call for a bovine contribution (its reminders show on the unpaid statements).</summary>
        Public Const CodeAppelCotisation As Integer = 103

        ''' <summary>A letter to a tiers, linked to no entity.</summary>
        Public Const CodeCourrierTiers As Integer = 104
        ''' <summary>Letter confirming a direct-debit membership.</summary>
        Public Const CodeAdhesionPrelAuto As Integer = 105

        Public Shared Function CheminModele(code As Integer) As String
            Return Path.Combine(TestDatabase.RepositoryFolder(), "tests", "Editions", "Modeles", code.ToString(Globalization.CultureInfo.InvariantCulture) & ".txt")
        End Function
    End Class

    ''' <summary>
    ''' The group of documents of the invoice letters of the model 101 (an application's letter model, as the
    ''' application derives one from GrpBaseFacture).
    ''' </summary>
    Public NotInheritable Class GrpLettreFactureTest
        Inherits GrpBaseFacture

        Public Sub New(annee As Annee)
            MyBase.New(annee)
        End Sub

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return ModelesTest.CodeLettreFacture
            End Get
        End Property

        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return New AnneeCollection(New Annee(2025), New Annee(2027))
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.RenvoiCheque
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return "CA67 "
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The mail merge of the model 101 (one-off letters of invoices, with reminders and answers followed), built from a
    ''' year as PublipostageBonCotisation builds the model types it is given.
    ''' </summary>
    Public NotInheritable Class LettreFactureTest
        Inherits FacturationBasePublipostage(Of Facture)
        Implements IEditionPonctuelle(Of Facture), IEditionRelance, ISuiviReponse

        Private ReadOnly _Groupe As GrpLettreFactureTest

        Public Sub New(annee As Annee)
            MyBase.New(Lordaren.Core.ApplicationServices.Services, annee, Nothing, Nothing)
            _Groupe = New GrpLettreFactureTest(annee)
            AjouterGroupeDocument(_Groupe)
        End Sub

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return ModelesTest.CodeLettreFacture
            End Get
        End Property

        Protected Overrides ReadOnly Property CheminModele As String
            Get
                Return ModelesTest.CheminModele(ModelesTest.CodeLettreFacture)
            End Get
        End Property

        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return _Groupe.Annees
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return _Groupe.TypeDocument
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return _Groupe.CodeOrganisme
            End Get
        End Property

        Public Sub AjouterElement(element As Facture) Implements IEditionPonctuelle(Of Facture).AjouterElement
            InternalAjouterElement(element)
        End Sub

        ''' <summary>The search of the invoice letters to remind, as the application's screen runs it.</summary>
        Public Sub RechercherRelances(maxRecords As Integer, nbJoursDernierEnvoi As Integer)
            InternalFacturationRechercheRelance(maxRecords, nbJoursDernierEnvoi)
        End Sub

        ''' <summary>The search of the letters waiting for an answer, as the application's screen runs it.</summary>
        Public Sub RechercherNonReponses(dept As Departement)
            InternalFacturationRechercheNonReponse(dept)
        End Sub
    End Class

    ''' <summary>
    ''' A contribution voucher of the application (sealed subclass of PublipostageBonCotisation): its cheque return
    ''' letter and its CVO abandon letter are the model 101; it has no other letter.
    ''' </summary>
    Public NotInheritable Class BonCotisationTest
        Inherits PublipostageBonCotisation

        Public Sub New()
            MyBase.New(Lordaren.InterServices.Objets.Organisme.GetOrganisme("CA67 "), New Annee(2025), New Annee(2027), "BO", String.Empty, "BON-TEST")
        End Sub

        Protected Overrides Function LoadRenvoiCheque(fact As Facture) As Type
            ArgumentNullException.ThrowIfNull(fact)
            Return GetType(LettreFactureTest)
        End Function

        Protected Overrides Function LoadLettreAbandonCvo(fact As Facture) As Type
            ArgumentNullException.ThrowIfNull(fact)
            Return GetType(LettreFactureTest)
        End Function
    End Class

    ''' <summary>
    ''' An assembly that serves the order-form file tests/Editions/Modeles/BonsCommandeTest.xml as its only resource, as
    ''' an application's assembly ships its order forms.
    ''' </summary>
    Public NotInheritable Class AssemblyBonsCommandeTest
        Inherits Reflection.Assembly

        Public Const NomRessource As String = "BonsCommandeTest.xml"

        Public Overrides Function GetManifestResourceNames() As String()
            Return {"Lordaren.Facturation.Tests." & NomRessource}
        End Function

        Public Overrides Function GetManifestResourceStream(name As String) As IO.Stream
            If Not String.Equals(name, GetManifestResourceNames()(0), StringComparison.Ordinal) Then Return Nothing
            Return IO.File.OpenRead(IO.Path.Combine(TestDatabase.RepositoryFolder(), "tests", "Editions", "Modeles", NomRessource))
        End Function
    End Class

    ''' <summary>The order forms of the application's test assembly: each form becomes a <see cref="BonCommandeTest"/>.</summary>
    Public NotInheritable Class GroupeBonsTest
        Inherits Lordaren.Facturation.Objets.ModeleCommande.BaseGroupeBons

        Public Sub New()
            MyBase.New(New AssemblyBonsCommandeTest(), AssemblyBonsCommandeTest.NomRessource)
        End Sub

        Protected Overrides Function TransformBonMoreSpecific(bon As Lordaren.Facturation.Objets.ModeleCommande.BonCommande) As Lordaren.Facturation.Objets.ModeleCommande.BonCommande
            Return New BonCommandeTest(bon)
        End Function
    End Class

    ''' <summary>An order form of the application: its manufacturer order letter is the model 102, its CVO abandon letter the invoice letter.</summary>
    Public NotInheritable Class BonCommandeTest
        Inherits Lordaren.Facturation.Objets.ModeleCommande.PublipostageBonCommande

        Public Sub New(bon As Lordaren.Facturation.Objets.ModeleCommande.BonCommande)
            MyBase.New(bon)
        End Sub

        Protected Overrides Function LoadBonCommandeFabricant(cde As Commande) As Type
            ArgumentNullException.ThrowIfNull(cde)
            Return GetType(BonFabricantTest)
        End Function

        Protected Overrides Function LoadLettreAbandonCvo(fact As Facture) As Type
            ArgumentNullException.ThrowIfNull(fact)
            Return GetType(LettreFactureTest)
        End Function
    End Class

    ''' <summary>The group of documents of the manufacturer order letters (model 102).</summary>
    Public NotInheritable Class GrpBonFabricantTest
        Inherits GrpBaseCommande

        Public Sub New(annee As Annee)
            MyBase.New(annee)
        End Sub

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return ModelesTest.CodeBonFabricant
            End Get
        End Property

        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return New AnneeCollection(New Annee(2025), New Annee(2027))
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.BonCommandeFabricant
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return "CA67 "
            End Get
        End Property
    End Class

    ''' <summary>The mail merge of the manufacturer order letters (one-off letters of orders), on its single group.</summary>
    Public NotInheritable Class BonFabricantTest
        Inherits FacturationBaseMonoGroupPublipostage(Of Commande)
        Implements IEditionPonctuelle(Of Commande)

        Public Sub New(annee As Annee)
            MyBase.New(New GrpBonFabricantTest(annee), Nothing)
        End Sub

        Protected Overrides ReadOnly Property CheminModele As String
            Get
                Return ModelesTest.CheminModele(ModelesTest.CodeBonFabricant)
            End Get
        End Property

        Public Sub AjouterElement(element As Commande) Implements IEditionPonctuelle(Of Commande).AjouterElement
            InternalAjouterElement(element)
        End Sub
    End Class

    ''' <summary>The group of documents of the calls for a bovine contribution (model 103), linked to the contribution's invoice.</summary>
    Public NotInheritable Class GrpAppelCotisationTest
        Inherits GrpBaseCotisation

        Public Sub New(annee As Annee)
            MyBase.New(annee)
        End Sub

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return ModelesTest.CodeAppelCotisation
            End Get
        End Property

        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return New AnneeCollection(New Annee(2025), New Annee(2027))
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.AppelCotisationBovin
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return "CA67 "
            End Get
        End Property
    End Class

    ''' <summary>The group of documents of the letters to a tiers (model 104), linked to no entity.</summary>
    Public NotInheritable Class GrpCourrierTiersTest
        Inherits GrpBaseTiers

        Public Sub New(annee As Annee)
            MyBase.New(annee)
        End Sub

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return ModelesTest.CodeCourrierTiers
            End Get
        End Property

        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return New AnneeCollection(New Annee(2025), New Annee(2027))
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.NonDefini
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return "CA67 "
            End Get
        End Property
    End Class

    ''' <summary>The group of documents of the letters confirming a direct-debit membership (model 105).</summary>
    Public NotInheritable Class GrpAdhesionPrelAutoTest
        Inherits GrpBaseAdhesionPrelAuto

        Public Sub New(annee As Annee)
            MyBase.New(annee)
        End Sub

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return ModelesTest.CodeAdhesionPrelAuto
            End Get
        End Property

        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return New AnneeCollection(New Annee(2025), New Annee(2027))
            End Get
        End Property

        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.NonDefini
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return "CA67 "
            End Get
        End Property
    End Class

End Namespace
