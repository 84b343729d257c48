Namespace Objets

    ''' <summary>
    ''' Cumul des montants de C.V.O de plusieurs pièces (factures, bordereaux, éléments de bilan),
    ''' par catégorie et par espèce. Sert de bilan aux collections (FactureCollection.BilanCvo,
    ''' BordereauCollection.BilanCvo) et aux bordereaux ; il n'est pas persisté.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class TotalCvo
        Implements ITotauxCvo

#Region "Attributs"

        ''' <summary>
        ''' Each accumulator is created once and never replaced. The properties return these same
        ''' instances, so callers see live running totals rather than snapshots.
        ''' </summary>
        Private ReadOnly _CvoBovin As New MontantCvo()
        Private ReadOnly _CvoForfaitBovin As New MontantCvo()
        Private ReadOnly _CvoOvin As New MontantCvo()
        Private ReadOnly _CvoCaprin As New MontantCvo()
        Private ReadOnly _CvoOvinCaprin As New MontantCvo()
        Private ReadOnly _CvoForfaitOC As New MontantCvo()
        Private ReadOnly _CvoEquin As New MontantCvo()
        Private ReadOnly _CvoVolaille As New MontantCvo()
        Private ReadOnly _CvoTotal As New MontantCvo()
        ''' <summary>
        ''' Holds per-species accumulators keyed by species code. They are created on demand in
        ''' AddMontants.
        ''' </summary>
        Private ReadOnly _Especes As New EspeceCvoDictionary()

#End Region

#Region "Méthodes"

        ''' <summary>
        ''' Ajoute les montants d'un bilan. bAvecEspeces cumule aussi le détail par espèce.
        ''' </summary>
        Public Sub AddCvo(elt As ITotauxCvo, bAvecEspeces As Boolean)
            ' Both AddCvo overloads read the same nine amounts from their source and forward them
            ' to AddMontants.
            ArgumentNullException.ThrowIfNull(elt, NameOf(elt))
            ' When bAvecEspeces is False, Nothing is passed for the species, so only the category
            ' totals change.
            AddMontants(elt.CvoBovin, elt.CvoForfaitBovin, elt.CvoOvin, elt.CvoCaprin, elt.CvoOvinCaprin,
                        elt.CvoForfaitOC, elt.CvoEquin, elt.CvoVolaille, elt.CvoTotal,
                        If(bAvecEspeces, elt.EspeceDictionary, Nothing))
        End Sub

        ''' <summary>
        ''' Ajoute les montants de C.V.O d'une facture. bAvecEspeces cumule aussi le détail par espèce.
        ''' </summary>
        Public Sub AddCvo(fact As Facture, bAvecEspeces As Boolean)
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            AddMontants(fact.CvoBovin, fact.CvoForfaitBovin, fact.CvoOvin, fact.CvoCaprin, fact.CvoOvinCaprin,
                        fact.CvoForfaitOC, fact.CvoEquin, fact.CvoVolaille, fact.CvoTotal,
                        If(bAvecEspeces, fact.EspeceDictionary, Nothing))
        End Sub

        ''' <summary>
        ''' Ajoute des montants déjà lus ; un montant Nothing est ignoré.
        ''' </summary>
        Public Sub AddMontants(bovin As MontantCvo, forfaitBovin As MontantCvo, ovin As MontantCvo, caprin As MontantCvo,
                               ovinCaprin As MontantCvo, forfaitOC As MontantCvo, equin As MontantCvo, volaille As MontantCvo,
                               total As MontantCvo, especes As EspeceCvoDictionary)
            ' Each category is added on its own. A Nothing argument leaves its accumulator
            ' untouched, so partial inputs are accepted.
            AddIf(_CvoBovin, bovin)
            AddIf(_CvoForfaitBovin, forfaitBovin)
            AddIf(_CvoOvin, ovin)
            AddIf(_CvoCaprin, caprin)
            AddIf(_CvoOvinCaprin, ovinCaprin)
            AddIf(_CvoForfaitOC, forfaitOC)
            AddIf(_CvoEquin, equin)
            AddIf(_CvoVolaille, volaille)
            ' CvoTotal is summed from the totals supplied, not recomputed from the categories
            ' above.
            AddIf(_CvoTotal, total)
            If especes IsNot Nothing Then
                ' Entries with a Nothing value are skipped. A new key first gets its own
                ' MontantCvo, so the dictionary never holds the caller's instances. For example,
                ' adding {"A": x} twice yields one entry "A" holding x added twice.
                For Each kv As KeyValuePair(Of String, MontantCvo) In especes
                    If kv.Value Is Nothing Then Continue For
                    If Not _Especes.ContainsKey(kv.Key) Then _Especes.Add(kv.Key, New MontantCvo())
                    _Especes(kv.Key).Add(kv.Value)
                Next
            End If
        End Sub

        ''' <summary>
        ''' The cumul argument is never Nothing here, because every field is read-only and
        ''' initialised at declaration.
        ''' </summary>
        Private Shared Sub AddIf(cumul As MontantCvo, mt As MontantCvo)
            If mt IsNot Nothing Then cumul.Add(mt)
        End Sub

#End Region

#Region "ITotauxCvo"

        Public ReadOnly Property HasCvo As Boolean Implements ITotauxCvo.HasCvo
            Get
                ' HasCvo depends only on the total accumulator, whatever the individual categories
                ' hold.
                Return _CvoTotal.HasValue
            End Get
        End Property

        Public ReadOnly Property CvoBovin As MontantCvo Implements ITotauxCvo.CvoBovin
            Get
                Return _CvoBovin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitBovin As MontantCvo Implements ITotauxCvo.CvoForfaitBovin
            Get
                Return _CvoForfaitBovin
            End Get
        End Property

        Public ReadOnly Property CvoOvin As MontantCvo Implements ITotauxCvo.CvoOvin
            Get
                Return _CvoOvin
            End Get
        End Property

        Public ReadOnly Property CvoCaprin As MontantCvo Implements ITotauxCvo.CvoCaprin
            Get
                Return _CvoCaprin
            End Get
        End Property

        Public ReadOnly Property CvoOvinCaprin As MontantCvo Implements ITotauxCvo.CvoOvinCaprin
            Get
                Return _CvoOvinCaprin
            End Get
        End Property

        Public ReadOnly Property CvoForfaitOC As MontantCvo Implements ITotauxCvo.CvoForfaitOC
            Get
                Return _CvoForfaitOC
            End Get
        End Property

        Public ReadOnly Property CvoEquin As MontantCvo Implements ITotauxCvo.CvoEquin
            Get
                Return _CvoEquin
            End Get
        End Property

        Public ReadOnly Property CvoVolaille As MontantCvo Implements ITotauxCvo.CvoVolaille
            Get
                Return _CvoVolaille
            End Get
        End Property

        Public ReadOnly Property CvoTotal As MontantCvo Implements ITotauxCvo.CvoTotal
            Get
                Return _CvoTotal
            End Get
        End Property

        ''' <summary>
        ''' Nombre d'espèces ayant un montant de C.V.O.
        ''' </summary>
        Public ReadOnly Property CvoNombreEspeces As Integer Implements ITotauxCvo.CvoNombreEspeces
            Get
                ' Only species whose accumulator has a value are counted. Nothing entries are
                ' filtered out because EspeceDictionary exposes the dictionary itself, which
                ' callers can change.
                Return _Especes.Values.Where(Function(m) m IsNot Nothing AndAlso m.HasValue).Count()
            End Get
        End Property

        Public ReadOnly Property EspeceDictionary As EspeceCvoDictionary Implements ITotauxCvo.EspeceDictionary
            Get
                ' Returns the internal dictionary, not a copy, so changes made through it alter
                ' this total.
                Return _Especes
            End Get
        End Property

#End Region

    End Class

End Namespace
