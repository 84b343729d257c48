Namespace Objets

    ''' <summary>
    ''' Totaux de C.V.O (cotisations interprofessionnelles) d'une pièce ou d'un ensemble de pièces :
    ''' un montant par catégorie, le total, le nombre d'espèces et le détail par espèce.
    ''' </summary>
    Public Interface ITotauxCvo

        ''' <summary>Vrai quand le total de C.V.O a une valeur.</summary>
        ReadOnly Property HasCvo As Boolean
        ReadOnly Property CvoBovin As MontantCvo
        ReadOnly Property CvoForfaitBovin As MontantCvo
        ReadOnly Property CvoOvin As MontantCvo
        ReadOnly Property CvoCaprin As MontantCvo
        ReadOnly Property CvoOvinCaprin As MontantCvo
        ReadOnly Property CvoForfaitOC As MontantCvo
        ReadOnly Property CvoEquin As MontantCvo
        ReadOnly Property CvoVolaille As MontantCvo
        ReadOnly Property CvoTotal As MontantCvo
        ''' <summary>Nombre d'espèces ayant un montant de C.V.O.</summary>
        ReadOnly Property CvoNombreEspeces As Integer
        ''' <summary>Montants de C.V.O par code d'espèce.</summary>
        ReadOnly Property EspeceDictionary As EspeceCvoDictionary

    End Interface

End Namespace
