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
    ''' letter is the model 101; it has no other letter.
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
    End Class

End Namespace
