' Accumulates invoice counts and rounded amounts for one accounting body into EtatCompteEleveur,
' and groups such states by body code in EtatCompteEleveurDictionary. Each constructor turns a
' single VisuFacture or Facture into a state that counts that invoice in at most one counter,
' chosen from its Etat. The + operators then fold further states or invoices into the left
' operand, after checking that the body codes match. The dictionary constructors walk a sequence,
' create an entry for the first item of each CodeOrganisme and add later items into that same
' entry. Serialization writes and reads the code, then four counts, then four amounts, in a fixed
' order.
Imports Lordaren.InterServices.Objets

Namespace Objets
''' <summary>
''' Objet représentant l'état du compte client d'un éleveur sur un organisme
''' </summary>
<Global.System.Serializable()>
Public NotInheritable Class EtatCompteEleveur : Inherits GallaTor.Objets.Core.SerializableObject : Implements GallaTor.Objets.Core.ICopyable(Of EtatCompteEleveur)

#Region " Accesseurs aux champs "

    ''' <summary>
    ''' Set only by the constructors and by deserialization; it is the key the + operators compare
    ''' and the dictionary groups on.
    ''' </summary>
    Private _CdOrganisme As String
    Public ReadOnly Property CodeOrganisme As String
        Get
            Return _CdOrganisme
        End Get
    End Property

    ''' <summary>
    ''' Looked up again on every read, through Organisme.GetOrganisme and the stored code; nothing
    ''' is cached here.
    ''' </summary>
    Public ReadOnly Property Organisme As Organisme
        Get
            Return Organisme.GetOrganisme(_CdOrganisme)
        End Get
    End Property

    Private _NombreFactureAttente As Integer
    Public Property NombreFactureAttente As Integer
        Get
            Return _NombreFactureAttente
        End Get
        Set(value As Integer)
            _NombreFactureAttente = value
        End Set
    End Property

    Private _NombreFacturePaye As Integer
    Public Property NombreFacturePaye As Integer
        Get
            Return _NombreFacturePaye
        End Get
        Set(value As Integer)
            _NombreFacturePaye = value
        End Set
    End Property

    Private _NombreFactureImpaye As Integer
    Public Property NombreFactureImpaye As Integer
        Get
            Return _NombreFactureImpaye
        End Get
        Set(value As Integer)
            _NombreFactureImpaye = value
        End Set
    End Property

    Private _NombreFactureAnnule As Integer
    Public Property NombreFactureAnnule As Integer
        Get
            Return _NombreFactureAnnule
        End Get
        Set(value As Integer)
            _NombreFactureAnnule = value
        End Set
    End Property

    ''' <summary>
    ''' The constructors store amounts rounded to two decimals, so sums built only through + also
    ''' stay at two decimals.
    ''' </summary>
    Private _SommeAttente As Decimal
    Public Property SommeAttente As Decimal
        Get
            Return _SommeAttente
        End Get
        Set(value As Decimal)
            _SommeAttente = value
        End Set
    End Property

    Private _SommePaye As Decimal
    Public Property SommePaye As Decimal
        Get
            Return _SommePaye
        End Get
        Set(value As Decimal)
            _SommePaye = value
        End Set
    End Property

    Private _SommeImpaye As Decimal
    Public Property SommeImpaye As Decimal
        Get
            Return _SommeImpaye
        End Get
        Set(value As Decimal)
            _SommeImpaye = value
        End Set
    End Property

    Private _SommeAnnule As Decimal
    Public Property SommeAnnule As Decimal
        Get
            Return _SommeAnnule
        End Get
        Set(value As Decimal)
            _SommeAnnule = value
        End Set
    End Property

    ''' <summary>
    ''' Sum of the four counters; an Impaye invoice adds 1 here even though its amount is split
    ''' across SommeImpaye and SommePaye.
    ''' </summary>
    Public ReadOnly Property NombreFactureTotal As Integer
        Get
            Return Me.NombreFactureAnnule + Me.NombreFactureAttente + Me.NombreFactureImpaye + Me.NombreFacturePaye
        End Get
    End Property

    ''' <summary>
    ''' Example: one Impaye invoice with TotalPaye 40 and ResteAPayer 60 gives SommePaye 40 and
    ''' SommeImpaye 60, so SommeTotal is 100 while NombreFactureTotal is 1.
    ''' </summary>
    Public ReadOnly Property SommeTotal As Decimal
        Get
            Return Me.SommeAnnule + Me.SommeAttente + Me.SommeImpaye + Me.SommePaye
        End Get
    End Property

#End Region

#Region " Constructeur "

    ''' <summary>
    ''' Builds the state of a single VisuFacture: all counters start at zero, and at most one
    ''' counter is set to 1 according to fact.Etat. Any Etat not listed in the Select leaves
    ''' everything at zero, so that invoice adds nothing when folded into a total.
    ''' </summary>
    Public Sub New(fact As VisuFacture)
        ' si la facture == null , alors génération d'une erreure
        ArgumentNullException.ThrowIfNull(fact, "fact")

        Me._CdOrganisme = fact.CodeOrganisme
        Me.NombreFactureAttente = 0
        Me.NombreFacturePaye = 0
        Me.NombreFactureImpaye = 0
        Me.NombreFactureAnnule = 0

        Me.SommeAttente = 0
        Me.SommePaye = 0
        Me.SommeImpaye = 0
        Me.SommeAnnule = 0

        ' calcul du nombre de facture et de la somme TTC par état de facture
        Select Case fact.Etat
            ' Cancelled invoices keep their full TTC total, so they still count in SommeTotal.
            Case EtatFacture.Annule
                ' Decimal.Round with two digits uses banker's rounding, so 12.345 becomes 12.34
                ' and 12.355 becomes 12.36.
                Me.SommeAnnule = Decimal.Round(fact.TotalTtc, 2)
                Me.NombreFactureAnnule = 1
            ' Transmis invoices are counted as awaiting payment, together with Attente.
            Case EtatFacture.Attente, EtatFacture.Transmis
                Me.SommeAttente = Decimal.Round(fact.TotalTtc, 2)
                Me.NombreFactureAttente = 1
            ' Only an unpaid invoice splits its amount: the remainder goes to SommeImpaye and what
            ' was already paid goes to SommePaye, while only NombreFactureImpaye is incremented.
            Case EtatFacture.Impaye
                Me.SommeImpaye = Decimal.Round(fact.ResteAPayer, 2)
                Me.SommePaye = Decimal.Round(fact.TotalPaye, 2)
                Me.NombreFactureImpaye = 1
            ' Free invoices are counted as paid, with their TotalTtc in SommePaye.
            Case EtatFacture.Paye, EtatFacture.Gratuit
                Me.SommePaye = Decimal.Round(fact.TotalTtc, 2)
                Me.NombreFacturePaye = 1
        End Select

    End Sub

    ''' <summary>
    ''' Constructeur d'un état du compte éleveur utilisant la classe <see cref="Facture"/> en argument
    ''' </summary>
    ''' <param name="fact">Classe <see cref="Facture"/> à ajouter à l'état</param>
    ''' <exception cref="ArgumentNullException">Levé si le paramètre <paramref name="fact"/> est à Nothing</exception>
    Public Sub New(fact As Facture)
        ' si la facture == null , alors génération d'une erreure
        ArgumentNullException.ThrowIfNull(fact, "fact")

        ' Recalcul totaux facture

        Me._CdOrganisme = fact.CodeOrganisme
        Me.NombreFactureAttente = 0
        Me.NombreFacturePaye = 0
        Me.NombreFactureImpaye = 0
        Me.NombreFactureAnnule = 0

        Me.SommeAttente = 0
        Me.SommePaye = 0
        Me.SommeImpaye = 0
        Me.SommeAnnule = 0

        ' Runs on the caller's Facture object before MontantTotal, RestePayer and TotalPaye are
        ' read below, so those amounts are the ones RecalculTotaux leaves in place.
        fact.RecalculTotaux()

        ' calcul du nombre de facture et de la somme TTC par état de facture
        Select Case fact.Etat
            Case EtatFacture.Annule
                Me.SommeAnnule = Decimal.Round(fact.MontantTotal, 2)
                Me.NombreFactureAnnule = 1
            Case EtatFacture.Attente, EtatFacture.Transmis
                Me.SommeAttente = Decimal.Round(fact.MontantTotal, 2)
                Me.NombreFactureAttente = 1
            Case EtatFacture.Impaye
                ' Same split as in the VisuFacture constructor, reading RestePayer in place of
                ' ResteAPayer.
                Me.SommeImpaye = Decimal.Round(fact.RestePayer, 2)
                Me.SommePaye = Decimal.Round(fact.TotalPaye, 2)
                Me.NombreFactureImpaye = 1
            Case EtatFacture.Paye, EtatFacture.Gratuit
                Me.SommePaye = Decimal.Round(fact.MontantTotal, 2)
                Me.NombreFacturePaye = 1
        End Select

    End Sub

#End Region

#Region " Methodes Publiques "

    ''' <summary>
    ''' Like every + overload, this returns the current instance after adding into it, so the
    ''' receiver itself changes instead of a new state being produced.
    ''' </summary>
    Public Function Add(etat As EtatCompteEleveur) As EtatCompteEleveur
        Return (Me + etat)
    End Function

    Public Function Add(fact As VisuFacture) As EtatCompteEleveur
        Return (Me + fact)
    End Function

    Public Function Add(fact As Facture) As EtatCompteEleveur
        Return (Me + fact)
    End Function


    ''' <summary>
    ''' Delegates to Object.Equals, which treats two Nothing operands as equal and a single Nothing
    ''' as unequal. Otherwise it calls the overridden Equals below, so comparison is by value over
    ''' the code and the eight fields.
    ''' </summary>
    Public Shared Operator =(etat1 As EtatCompteEleveur, etat2 As EtatCompteEleveur) As Boolean
        Return Object.Equals(etat1, etat2)
    End Operator

    Public Shared Operator <>(etat1 As EtatCompteEleveur, etat2 As EtatCompteEleveur) As Boolean
        Return Not Object.Equals(etat1, etat2)
    End Operator

    ''' <summary>
    ''' Adds etat2 field by field into etat1 and returns etat1 itself, leaving etat2 unchanged. A
    ''' Nothing operand throws ArgumentNullException and differing codes throw
    ''' InvalidOperationException, both before any field is touched. Because VB rewrites x += y as x
    ''' = x + y, the left variable keeps pointing to the same, now mutated, object.
    ''' </summary>
    Public Shared Operator +(etat1 As EtatCompteEleveur, etat2 As EtatCompteEleveur) As EtatCompteEleveur
        ' vérification du numéro de l'organisme
        ArgumentNullException.ThrowIfNull(etat1, "etat1")
        ArgumentNullException.ThrowIfNull(etat2, "etat2")
        ' VB's <> on strings treats Nothing and an empty string as equal, so those two codes are
        ' allowed to combine.
        If etat1.CodeOrganisme <> etat2.CodeOrganisme Then
            Throw New InvalidOperationException("L'addition de <EtatCompteEleveur> n'est pas valide car les organismes sont pas identiques.")
        End If

        With etat1
            .NombreFactureAttente += etat2.NombreFactureAttente
            .NombreFacturePaye += etat2.NombreFacturePaye
            .NombreFactureImpaye += etat2.NombreFactureImpaye
            .NombreFactureAnnule += etat2.NombreFactureAnnule
            .SommeAttente += etat2.SommeAttente
            .SommePaye += etat2.SommePaye
            .SommeImpaye += etat2.SommeImpaye
            .SommeAnnule += etat2.SommeAnnule
        End With

        Return etat1
    End Operator

    ''' <summary>
    ''' A Nothing invoice is ignored and etat1 is returned as is. Otherwise the invoice becomes a
    ''' one-invoice state, which is folded in through the state + state operator.
    ''' </summary>
    Public Shared Operator +(etat1 As EtatCompteEleveur, fact As VisuFacture) As EtatCompteEleveur
        ArgumentNullException.ThrowIfNull(etat1, "etat1")
        If fact Is Nothing Then
            Return etat1
        Else
            ' vérification du numéro de l'organisme
            If etat1.CodeOrganisme <> fact.CodeOrganisme Then
                Throw New InvalidOperationException("L'addition de <EtatCompteEleveur> et <VisuFacture> n'est pas valide car les organismes ne sont pas identiques.")
            End If
            ' The one-invoice state built here always carries fact's code, so the code check
            ' inside the state + state operator passes.
            etat1 += New Facturation.Objets.EtatCompteEleveur(fact)
            Return etat1
        End If
    End Operator

    ''' <summary>
    ''' The code check runs before the one-invoice state is built, so a Facture from another body is
    ''' rejected before RecalculTotaux is called on it.
    ''' </summary>
    Public Shared Operator +(etat1 As EtatCompteEleveur, fact As Facture) As EtatCompteEleveur
        ArgumentNullException.ThrowIfNull(etat1, "etat1")
        If fact Is Nothing Then
            Return etat1
        Else
            ' vérification du numéro de l'organisme
            If etat1.CodeOrganisme <> fact.CodeOrganisme Then
                Throw New InvalidOperationException("L'addition de <EtatCompteEleveur> et <VisuFacture> n'est pas valide car les organismes ne sont pas identiques.")
            End If
            etat1 += New Facturation.Objets.EtatCompteEleveur(fact)
            Return etat1
        End If
    End Operator

    ''' <summary>
    ''' Compares the code with String.Equals, which accepts Nothing on either side, then the four
    ''' counts and the four sums. Decimals compare by value, so 1.0 and 1.00 are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim autre = TryCast(obj, EtatCompteEleveur)
        If autre Is Nothing Then
            Return False
        Else
            Return String.Equals(Me._CdOrganisme, autre._CdOrganisme) _
                AndAlso Me.NombreFactureAttente = autre.NombreFactureAttente _
                AndAlso Me.NombreFacturePaye = autre.NombreFacturePaye _
                AndAlso Me.NombreFactureImpaye = autre.NombreFactureImpaye _
                AndAlso Me.NombreFactureAnnule = autre.NombreFactureAnnule _
                AndAlso Me.SommeAttente = autre.SommeAttente _
                AndAlso Me.SommePaye = autre.SommePaye _
                AndAlso Me.SommeImpaye = autre.SommeImpaye _
                AndAlso Me.SommeAnnule = autre.SommeAnnule
        End If
    End Function

    ''' <summary>
    ''' Combines the code's hash with the counts and the decimal hashes by Xor. Equal states produce
    ''' equal hashes, because equal decimals such as 1.0 and 1.00 share a hash code.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me._CdOrganisme.GetHashCode _
            Xor Me.NombreFactureAttente _
        Xor Me.NombreFacturePaye _
        Xor Me.NombreFactureImpaye _
        Xor Me.NombreFactureAnnule _
        Xor Me.SommeAttente.GetHashCode _
        Xor Me.SommePaye.GetHashCode _
        Xor Me.SommeImpaye.GetHashCode _
        Xor Me.SommeAnnule.GetHashCode
    End Function
#End Region

#Region " Implémentation GallaTor.Objets.Core.SerializableObject "

    ''' <summary>
    ''' Used by the runtime when the object is restored through ISerializable; restoration is handed
    ''' to the base constructor.
    ''' </summary>
    Private Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    <Global.System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' The write order here must match the read order in InternalDeserializeOwnedData: code, then
    ''' the four counts, then the four sums. Adding or moving a field requires the same change on
    ''' both sides, or later values are read into the wrong fields.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
        ' si le writier == null , alors générer une erreur
        ArgumentNullException.ThrowIfNull(writer, "writer")
        MyBase.InternalSerializeOwnedData(writer, context)

        writer.WriteOptimized(Me._CdOrganisme)

        writer.WriteOptimized(Me.NombreFactureAttente)
        writer.WriteOptimized(Me.NombreFacturePaye)
        writer.WriteOptimized(Me.NombreFactureImpaye)
        writer.WriteOptimized(Me.NombreFactureAnnule)

        writer.WriteOptimized(Me.SommeAttente)
        writer.WriteOptimized(Me.SommePaye)
        writer.WriteOptimized(Me.SommeImpaye)
        writer.WriteOptimized(Me.SommeAnnule)
    End Sub

    ''' <summary>
    ''' Reads values back in the order they were written above; _CdOrganisme is assigned directly
    ''' because CodeOrganisme has no setter.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
        'si le reader == null , alors générer une erreur
        ArgumentNullException.ThrowIfNull(reader, "reader")
        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader
            _CdOrganisme = .ReadOptimizedString()

            Me.NombreFactureAttente = .ReadOptimizedInt32()
            Me.NombreFacturePaye = .ReadOptimizedInt32()
            Me.NombreFactureImpaye = .ReadOptimizedInt32()
            Me.NombreFactureAnnule = .ReadOptimizedInt32()

            Me.SommeAttente = .ReadOptimizedDecimal()
            Me.SommePaye = .ReadOptimizedDecimal()
            Me.SommeImpaye = .ReadOptimizedDecimal()
            Me.SommeAnnule = .ReadOptimizedDecimal()
        End With
    End Sub

#End Region

#Region " Implémentation GallaTor.Objets.Core.ICopyable "

    ''' <summary>
    ''' Delegates to CopyCore from the base class and returns the result typed as EtatCompteEleveur
    ''' for ICopyable.
    ''' </summary>
    Public Function Copy() As EtatCompteEleveur _
        Implements GallaTor.Objets.Core.ICopyable(Of EtatCompteEleveur).Copy

        Return Me.CopyCore()
    End Function

#End Region

End Class

''' <summary>
''' Dictionnaire typé <String, EtatComptEleveur> utilisé pour lister les états de compte client par des éleveurs, pour 1 ou plusieurs exercices et en 1 ou plusieurs organismes comptable
''' </summary>
<Global.System.Serializable()>
Public NotInheritable Class EtatCompteEleveurDictionary : Inherits Dictionary(Of String, EtatCompteEleveur)

#Region " Constructeur "
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Constructeur d'un dictionaire d'état des compte d'éleveur à partir d'une query result
    ''' </summary>
    Public Sub New(queryResult As IEnumerable(Of EtatCompteEleveur))
        ' Grouping example: states A (code X), B (code X) and C (code Y) give two entries. X holds
        ' A itself, mutated to include B, and Y holds C. The first item of each code is stored by
        ' reference, so that caller's object changes as later items are added.
        ArgumentNullException.ThrowIfNull(queryResult, "queryResult")

        For Each item As EtatCompteEleveur In queryResult
            If Me.ContainsKey(item.CodeOrganisme) Then
                ' Reads the entry, adds the item into it and writes the same object back under the
                ' key.
                Me(item.CodeOrganisme) += item
            Else
                Me.Add(item.CodeOrganisme, item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Construceur d'un dictionaire d'état des compte d'éleveur à partir d'une query result
    ''' </summary>
    Public Sub New(queryResult As IEnumerable(Of VisuFacture))
        ArgumentNullException.ThrowIfNull(queryResult, "queryResult")

        ' The first invoice of a code creates a new one-invoice state; each later invoice of that
        ' code goes through state + VisuFacture.
        For Each item As VisuFacture In queryResult
            If Me.ContainsKey(item.CodeOrganisme) Then
                Me(item.CodeOrganisme) += item
            Else
                Me.Add(item.CodeOrganisme, New EtatCompteEleveur(item))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Construceur d'un dictionaire d'état des compte d'éleveur à partir d'une liste de facture
    ''' </summary>
    Public Sub New(queryResult As IEnumerable(Of Facture))
        ' si le paramètre n'est pas positionné , alors générer une erreur
        ArgumentNullException.ThrowIfNull(queryResult, "queryResult")

        ' Each Facture passes either through the constructor or through the + operator, and both
        ' paths call RecalculTotaux on it.
        For Each item As Facture In queryResult
            If Me.ContainsKey(item.CodeOrganisme) Then
                Me(item.CodeOrganisme) += item
            Else
                Me.Add(item.CodeOrganisme, New EtatCompteEleveur(item))
            End If
        Next
    End Sub
#End Region

#Region " Implémentation GallaTor.Objets.Core.SerializableObject "

    ''' <summary>
    ''' Serialization constructor of the dictionary; the stored entries are restored by the
    ''' Dictionary base.
    ''' </summary>
    Private Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Only forwards to Dictionary's own serialization, since the dictionary adds no fields.
    ''' </summary>
    <Global.System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub
#End Region

End Class

End Namespace
