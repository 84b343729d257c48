Imports Lordaren.InterServices.Objets
Imports Lordaren.Data
Imports GallaTor.Extensions
Imports GallaTor.UI.Core
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports GallaTor.Data
Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports GallaTor.FastSerializer

Namespace Objets
''' <summary>
''' Invoice whose automatic "MUSE" payment lines are added, updated or removed in memory.
''' _IdxPaiementTitre tracks where the "T" line sits in Paiements.
''' </summary>
<Serializable>
Public Class FacturePaiementMuse
    Inherits Facture
    Implements ICopyable(Of FacturePaiementMuse)

    ''' <summary>
    ''' Position in Paiements of the first automatic "T" payment with origin "MUSE", or -1 when
    ''' there is none. OterPaiementTitre removes by this position, so it must be refreshed after
    ''' Paiements changes.
    ''' </summary>
    Private _IdxPaiementTitre As Integer

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' -1 is the marker tested by HasPaiementTitre and OterPaiementTitre.
        _IdxPaiementTitre = -1
    End Sub

    Protected Sub New(ByVal dRow As DataRow, rowPosition As Integer)
        MyBase.new(dRow, rowPosition)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

    End Sub

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

    End Sub
#End Region

#Region "Serialization"
    Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)

        If writer Is Nothing Then Throw New ArgumentNullException("writer")

        ' Base data is written first and the index last. InternalDeserializeOwnedData reads in the
        ' same order, so both must change together.
        MyBase.InternalSerializeOwnedData(writer, context)

        ' _IdxPaiementTitre
        writer.WriteOptimized(_IdxPaiementTitre)

    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)

        If reader Is Nothing Then Throw New ArgumentNullException("reader")

        ' Must mirror the write order in InternalSerializeOwnedData.
        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader
            ' _IdxPaiementTitre
            _IdxPaiementTitre = .ReadOptimizedInt32

        End With
    End Sub

#End Region

    Public Overloads Function Copy() As FacturePaiementMuse Implements GallaTor.Objets.Core.ICopyable(Of FacturePaiementMuse).Copy
        Return CType(CopyCore(), FacturePaiementMuse)
    End Function

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)

        MyBase.FillEntityFromDataRow(dRow, rowPosition)

        ' Recomputes the index from the payments just loaded.
        LoadIdxPaiementTitre()

    End Sub

    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Facture pour paiement d'un titre"
        End Get
    End Property

#Region "Proprietes"

    Public ReadOnly Property HasPaiementTitre As Boolean
        Get
            Return Not _IdxPaiementTitre = -1
        End Get
    End Property

    Public ReadOnly Property TitreMuseEstRecent As Boolean
        Get
            Return (MyBase.TitreMuse IsNot Nothing AndAlso MyBase.TitreMuse.TitreRecent)
        End Get
    End Property

    Public ReadOnly Property TitreMuseLettrage As String
        Get
            If MyBase.TitreMuse IsNot Nothing Then
                Return MyBase.TitreMuse.Lettrage
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property TitreMuseLettrageCara As String
        Get
            If MyBase.TitreMuse IsNot Nothing Then
                Return MyBase.TitreMuse.LettrageCARA
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property TitreMuseLettrageCaia As String
        Get
            If MyBase.TitreMuse IsNot Nothing Then
                Return MyBase.TitreMuse.LettrageCAIA
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

    Private Sub LoadIdxPaiementTitre()

        Dim idxPaiementTitre As Integer = -1

        For i As Integer = 0 To Me.Paiements.Count - 1
            Dim pai As Paiement = Me.Paiements(i)

            ' Only the first match counts. And does not short-circuit, so all three tests are
            ' evaluated.
            If pai.CodeTypePaiement = "T" And pai.EstAutomatique And pai.Origine = "MUSE" Then
                idxPaiementTitre = i

                Exit For
            End If
        Next

        ' Change events fire only when the position actually moves.
        If _IdxPaiementTitre <> idxPaiementTitre Then
            ' La liste va changer
            OnPropertyChanging("Paiements", "HasPaiementTitre")

            _IdxPaiementTitre = idxPaiementTitre

            OnPropertyChanged("Paiements", "HasPaiementTitre")
        End If

    End Sub

    Public Sub EnregistrePaiementTitre()
        EnregistrePaiementTitre(Total.Ttc)
    End Sub

    ''' <summary>
    ''' If a "SERV" line without an incident exists, the method returns after the "Z" update. No "T"
    ''' line is written, and totals and the index are not recomputed on that path.
    ''' </summary>
    Public Sub EnregistrePaiementTitre(montantPaye As Decimal)
        ' Cette m�thode permet d'enregistrer un paiement de titre
        ' Elle doit �tre utilis�e si paiement de la facture VIA cette application

        ' En cas d'avoir, ne pas mettre un paiement de titre a 0.00 MUSE mais un paiement s�rvice 0.00
        ' A partir de maintenant (08/07/2009), MUSE met le paiement du titre

        ' Mise � jour du montant de diminution s'il y a une diminution
        If (Me.HasDiminutions) Then
            ' The diminution is stored negated, e.g. a Diminution.Ttc of 120.00 becomes a "Z"
            ' payment of -120.00.
            UpdatePaiement("MUSE", "Z", decimal.multiply(Me.Diminution.Ttc, decimal.minusone), DateOnlyHelper.Now)
        End If

        For Each tPaiement As Paiement In Me.Paiements
            ' A partir de maintenant (07/2009), MUSE met le paiement du titre
            ' En cas d'avoir, ne pas mettre un paiement de titre a 0.00 MUSE mais un paiement s�rvice 0.00
            If Not tPaiement.HasIncidentPaiement And tPaiement.Origine = "SERV" Then

                ' C'est le paiement technique du SERV qui a �t� transfor�

                Exit Sub
            End If
        Next
        'Si pas de paiement technique, alors
        UpdatePaiement("MUSE", "T", montantPaye, DateOnlyHelper.Now)

        RecalculTotaux()

        ' Enregistrement de l'indice du paiement
        LoadIdxPaiementTitre()

    End Sub

    Public Sub OterPaiementTitre()

        Dim ErrMsg As String

        ErrMsg = ("Action interdite sur cette facture (ID:{0})").ToFormatInvariant(IdFacture)

        ' Only the cached position is checked. The payment list is not searched again.
        If _IdxPaiementTitre = -1 Then
            UserMessage.MessageCritical(ErrMsg, "Il n'est pas possible d'�ter ce paiement de titre car aucun paiement de titre n'est d�fini !")
            Exit Sub
        End If

        If EstReverseAtm Then
            UserMessage.MessageCritical(ErrMsg, "Il n'est pas possible d'�ter ce paiement car cette facture est revers�e � l'ATM !")
            Exit Sub
        End If

        OnPropertyChanging("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementTitre")

        ' Suppression physique du paiement
        Dim colPaiements As PaiementCollection = Me.Paiements
        ' List change notifications are held during the removal and released with the same key
        ' afterwards.
        Dim lockedDKey As Guid = colPaiements.LockListChangedEvent

        Dim _SupprOnListRemove = colPaiements.DeleteOnListRemove
        ' DeleteOnListRemove is forced to True for this removal only. The Finally block restores
        ' the previous value even if RemoveAt throws.
        colPaiements.DeleteOnListRemove = True
        Try

            ' Relies on _IdxPaiementTitre still matching the list. That is why each mutating
            ' method ends with LoadIdxPaiementTitre.
            colPaiements.RemoveAt(_IdxPaiementTitre)

        Finally

            colPaiements.DeleteOnListRemove = _SupprOnListRemove

            colPaiements.UnlockListChangedEvent(lockedDKey)

        End Try

        ' Mise � jour des dates de paiement
        RecalculTotaux()

        OnPropertyChanged("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementTitre")

        ' Enregistrement de l'indice du paiement
        LoadIdxPaiementTitre()

    End Sub

    Public Sub EnregistreIncidentPaiement(ByVal dtIncident As DateOnly)
        ' Si besoin on veut passer une date facultative
        MajIncidentPaiement(dtIncident)
    End Sub

    Private Sub MajIncidentPaiement(ByVal dtIncident As DateOnly)

        For Each tPaiement As Paiement In Me.Paiements
            ' Pour la facture servien, il faut �crire la date de paiement d'incident sur le paiement servien
            If tPaiement.Origine = "SERV" And ((Not tPaiement.HasIncidentPaiement And dtIncident <> Nothing) Or (tPaiement.HasIncidentPaiement And dtIncident = Nothing)) Then
                tPaiement.DateConstatIncidentPaiement = dtIncident
            End If
        Next

    End Sub

    Public Sub EvaluerPaiementPrelAuto()
        ' Ajout automatique d'un paiement du titre pour les factures PRELEVEMENTS AUTOMATIQUES
        ' de facture != CARA ou CAIA
        If TypeFacture = "P" AndAlso HasTitre AndAlso HasDemandeFacturation AndAlso Not TitreMuseEstRecent Then

            ' The amount adds the diminution back, e.g. MontantTotal 500.00 with Diminution.Ttc
            ' 120.00 gives a "P" payment of 620.00, dated at the billing request settlement date.
            UpdatePaiement("SERV", "P", Decimal.Add(Me.MontantTotal, Me.Diminution.Ttc), Me.DemandeFacturationDateReglement)

            ' Mise � jour du montant de diminution s'il y a une diminution
            If (HasDiminutions) Then
                UpdatePaiement("MUSE", "Z", decimal.multiply(Me.Diminution.Ttc, Decimal.MinusOne), DateOnlyHelper.Now)
            End If

            RecalculTotaux()

        End If

    End Sub

    ''' <summary>
    ''' Updates the first line matching origine and typePaiement, otherwise appends a new automatic
    ''' line. Callers must refresh totals and the index themselves.
    ''' </summary>
    Private Sub UpdatePaiement(ByVal origine As String, ByVal typePaiement As String, ByVal montant As Decimal, datePaiement As DateOnly)
        ' Cette m�thode doit �tre appel�e pour enregistrer un paiement ou toute diminution ou paiement depuis la saisie d'oppositions pour archivage

        ' Les c�d�s doivent dans TOUS les cas fournir un r�glement

        If datePaiement = Nothing Then Throw New ArgumentNullException("datePaiement")

        ' D�terminer s'il s'agit d'un paiement par lordaren - si oui, le modifier

        For Each pa As Paiement In Me.Paiements
            ' Determiner s'il s'agit du paiement de ce code type
            If pa.Origine = origine And pa.CodeTypePaiement = typePaiement Then
                ' An equal amount leaves the line untouched, including its date, and raises no
                ' events.
                If pa.MontantPaye = montant Then Exit Sub

                OnPropertyChanging("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementTitre")

                ' Mettre � jour le paiement standard
                pa.MontantPaye = montant
                pa.DatePaiement = datePaiement

                OnPropertyChanged("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementTitre")

                Exit Sub
            End If
        Next

        OnPropertyChanging("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementTitre")

        ' il n'existe pas, on ajoute le paiement
        Dim pai As New Paiement

        With pai
            .CodeFacture = IdFacture
            .DatePaiement = datePaiement
            .CodeTypePaiement = typePaiement
            .MontantPaye = montant
            .EstAutomatique = True
            .Origine = origine
        End With

        Me.Paiements.Add(pai)

        ' Enregistrement du paiement (Eplagri) doit �tre g�r� apr�s par la classe DA

        OnPropertyChanged("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementTitre")

    End Sub


    ''' <summary>
    ''' Returns Nothing for a non-positive id or when no row is found.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal idFacture As Integer) As FacturePaiementMuse

        If idFacture <= 0 Then Return Nothing

        Dim facRow As DataRow = ReadData(idFacture)

        If facRow Is Nothing Then
            Return Nothing
        End If

        ' Retournement de l'instance de la facture
        Return New FacturePaiementMuse(facRow, 1)

    End Function

End Class
End Namespace
