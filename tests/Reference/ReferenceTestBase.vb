Imports GallaTor.UI.Core
Imports Lordaren.InterServices.Objets

Namespace Reference

    ''' <summary>
    ''' Base of the reference-data tests: the database laid anew (90_example_data.sql: the organisation CA67, its
    ''' accounting 067, the VAT sectors 1 (T20) and 2 (T55), the budget and analytic accounts 1, the prestation IPG of
    ''' the category IDEN, the article category IDEN with the references BOUCLE and CVOBOV and their tariffs 1 and 2,
    ''' all valid from 2000-01-01), and the messages the module shows, kept to check a refusal gives its reason.
    ''' </summary>
    Public MustInherit Class ReferenceTestBase
        Inherits DatabaseTest

        Protected Shared ReadOnly Property Orga As Organisme
            Get
                Return Organisme.GetOrganisme("CA67 ")
            End Get
        End Property

        Protected Shared ReadOnly Property ComptaCab As Comptabilite
            Get
                Return Comptabilite.GetComptabilite("CAB")
            End Get
        End Property

        Protected Shared Function Sql(query As String, ParamArray values As Object()) As Object
            Return TestDatabase.Scalar(query, values)
        End Function

        ''' <summary>An invoice of the prestation <paramref name="idPrestation"/> dated (value date) <paramref name="dtValeur"/>.</summary>
        Protected Shared Function FactureEnBase(idPrestation As Integer, dtValeur As Date) As Integer
            Return CInt(Sql("INSERT INTO dbo.fac_facture (typetiers, numerotiers, typefacture, cdprestation, annee, numordre, cdorganisme, " &
                            "dtcreation, dtvaleur, annule) VALUES ('2', '67123001', 'F', $1, '26', 1, 'CA67', $2, $2, false) RETURNING idfacture",
                            idPrestation, dtValeur))
        End Function

    End Class

End Namespace
