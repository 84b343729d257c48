Imports Lordaren.InterServices.Objets
Imports GallaTor.Extensions
Imports Lordaren.Data
Imports GallaTor.UI.Core
Imports Lordaren.Legacy.Core.VB
Imports GallaTor.Objets.Core
Imports GallaTor.TimeDateHelpers
Imports GallaTor.Data
Imports Lordaren.Octagri.Objets
Imports Lordaren.Octagri.Data
Imports GallaTor.Objets.References
Imports GallaTor.FastSerializer

Namespace Objets
''' <summary>
''' Same pattern as FacturePaiementMuse, but for lines with origin "OCTA". Here the "Z" diminution
''' line also gets origin "OCTA".
''' </summary>
<Serializable>
Public Class FacturePaiementOctagri
    Inherits Facture
    Implements ICopyable(Of FacturePaiementOctagri)

    ''' <summary>
    ''' Position in Paiements of the first automatic "T" payment with origin "OCTA", or -1.
    ''' OterPaiementOctagri removes by this position.
    ''' </summary>
    Private _IdxPaiementOctagri As Integer

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' -1 is the marker tested by HasPaiementOctagri and OterPaiementOctagri.
        _IdxPaiementOctagri = -1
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

        ' Base data first, then the index. The read side must follow the same order.
        MyBase.InternalSerializeOwnedData(writer, context)

        ' _IdxPaiementOctagri
        writer.WriteOptimized(_IdxPaiementOctagri)

    End Sub

    Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)

        If reader Is Nothing Then Throw New ArgumentNullException("reader")

        ' Must mirror the write order in InternalSerializeOwnedData.
        MyBase.InternalDeserializeOwnedData(reader, context)

        With reader
            ' _IdxPaiementOctagri
            _IdxPaiementOctagri = .ReadOptimizedInt32

        End With
    End Sub

#End Region

    Public Overloads Function Copy() As FacturePaiementOctagri Implements GallaTor.Objets.Core.ICopyable(Of FacturePaiementOctagri).Copy
        Return CType(CopyCore(), FacturePaiementOctagri)
    End Function

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
        MyBase.FillEntityFromDataRow(dRow, rowPosition)

        ' Recomputes the index from the payments just loaded.
        LoadIdxPaiementOctagri()
    End Sub

    Public Overrides ReadOnly Property TypeEntiteMetier As String
        Get
            Return "Facture pour paiement (OCTAGRI)"
        End Get
    End Property

#Region "Proprietes"

    Public ReadOnly Property HasPaiementOctagri As Boolean
        Get
            Return Not _IdxPaiementOctagri = -1
        End Get
    End Property

    Public ReadOnly Property FactureCleRDO As String
        Get
            ' The key is taken from the first article only. It is empty when
            ' ArticlesHasCleRdoOctagri is false.
            If ArticlesHasCleRdoOctagri Then
                Return Articles(0).OctagriCleRdo
            Else
                Return String.Empty
            End If
        End Get
    End Property

#End Region

    Private Sub LoadIdxPaiementOctagri()

        Dim idxPaiementOctagri As Integer = -1

        For i As Integer = 0 To Me.Paiements.Count - 1
            Dim pai As Paiement = Me.Paiements(i)

            ' Only the first match counts. And evaluates all three tests.
            If pai.CodeTypePaiement = "T" And pai.EstAutomatique And pai.Origine = "OCTA" Then
                idxPaiementOctagri = i

                Exit For
            End If
        Next

        ' Change events fire only when the position actually moves.
        If _IdxPaiementOctagri <> idxPaiementOctagri Then
            ' La liste va changer
            OnPropertyChanging("Paiements", "HasPaiementOctagri")

            _IdxPaiementOctagri = idxPaiementOctagri

            OnPropertyChanged("Paiements", "HasPaiementOctagri")
        End If

    End Sub

    Public Sub EnregistrePaiementOctagri()
        EnregistrePaiementOctagri(Total.Ttc)
    End Sub

    ''' <summary>
    ''' If a "SERV" line without an incident exists, the method returns after the "Z" update. No "T"
    ''' line is written and the index is not refreshed on that path.
    ''' </summary>
    Public Sub EnregistrePaiementOctagri(montantPaye As Decimal)
        ' Cette m�thode permet d'enregistrer un paiement octagri
        ' Elle doit �tre utilis�e si paiement de la facture VIA cette application

        ' Montant � 0.00e pour le paiement
        ' *********************************************************
        ' En cas d'avoir, ne pas mettre un paiement de titre a 0.00 MUSE mais un paiement servien 0.00 euros
        ' A partir de maintenant (07/2009), MUSE met le paiement du titre

        ' Mise � jour du montant de diminution s'il y a une diminution
        If (Me.HasDiminutions) Then
            ' Stored negated, e.g. a Diminution.Ttc of 80.00 becomes an "OCTA" "Z" payment of
            ' -80.00.
            UpdatePaiement("OCTA", "Z", decimal.Multiply(Me.Diminution.Ttc, Decimal.MinusOne), DateOnlyHelper.Now)
        End If

        For Each tPaiement As Paiement In Me.Paiements
            ' A partir de maintenant (07/2009), MUSE met le paiement du titre
            ' En cas d'avoir, ne pas mettre un paiement de titre a 0.00 MUSE mais un paiement servien 0.00 euros
            If Not tPaiement.HasIncidentPaiement And tPaiement.Origine = "SERV" Then
                ' C'est le paiement technique du SERV qui a �t� transfor�

                Exit Sub
            End If
        Next
        'Si pas de paiement technique, alors
        UpdatePaiement("OCTA", "T", montantPaye, DateOnlyHelper.Now)

        RecalculTotaux()

        ' Enregistrement de l'indice du paiement
        LoadIdxPaiementOctagri()

    End Sub

    Public Sub OterPaiementOctagri()

        Dim ErrMsg As String

        ErrMsg = ("Action interdite sur cette facture (ID:{0})").ToFormatInvariant(IdFacture)

        ' Only the cached position is checked before removing.
        If _IdxPaiementOctagri = -1 Then
            UserMessage.MessageCritical(ErrMsg, "Il n'est pas possible d'�ter ce paiement de titre car aucun paiement de titre n'est d�fini !")
            Exit Sub
        End If

        If EstReverseAtm Then
            UserMessage.MessageCritical(ErrMsg, "Il n'est pas possible d'�ter ce paiement car cette facture est revers�e � l'ATM !")
            Exit Sub
        End If

        OnPropertyChanging("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementOctagri")

        ' Suppression physique du paiement
        Dim colPaiements As PaiementCollection = Me.Paiements
        ' Notifications are held during the removal and released with the same key.
        Dim lockedDKey As Guid = colPaiements.LockListChangedEvent

        Dim _SupprOnListRemove = colPaiements.DeleteOnListRemove
        ' Forced to True for this removal only and restored in Finally, even if RemoveAt throws.
        colPaiements.DeleteOnListRemove = True
        Try

            ' Relies on the cached position still matching the list, which LoadIdxPaiementOctagri
            ' keeps up to date.
            colPaiements.RemoveAt(_IdxPaiementOctagri)

        Finally

            colPaiements.DeleteOnListRemove = _SupprOnListRemove

            colPaiements.UnlockListChangedEvent(lockedDKey)

        End Try

        ' Mise � jour des dates de paiement
        RecalculTotaux()

        OnPropertyChanged("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementOctagri")

        ' Enregistrement de l'indice du paiement
        LoadIdxPaiementOctagri()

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

    ''' <summary>
    ''' Updates the first line matching origine and typePaiement, otherwise appends a new automatic
    ''' line. Totals and the index are left to the caller.
    ''' </summary>
    Private Sub UpdatePaiement(ByVal origine As String, ByVal typePaiement As String, ByVal montant As Decimal, datePaiement As DateOnly)
        ' Cette m�thode doit �tre appel�e pour enregistrer un paiement ou toute diminution ou paiement depuis la saisie d'oppositions pour archivage

        ' Les c�d�s doivent dans TOUS les cas fournir un r�glement

        If datePaiement = Nothing Then Throw New ArgumentNullException("datePaiement")

        For Each pa As Paiement In Me.Paiements
            ' Determiner s'il s'agit du paiement de ce code type
            If pa.Origine = origine And pa.CodeTypePaiement = typePaiement Then
                ' An equal amount leaves the line and its date untouched and raises no events.
                If pa.MontantPaye = montant Then Exit Sub

                OnPropertyChanging("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementOctagri")

                ' Mettre � jour le paiement standard
                pa.MontantPaye = montant
                pa.DatePaiement = datePaiement

                OnPropertyChanged("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementOctagri")

                Exit Sub
            End If
        Next

        OnPropertyChanging("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementOctagri")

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

        OnPropertyChanged("Paiements", "DerniereDatePaiement", "TotalPaye", "HasPaiementOctagri")

    End Sub

    ''' <summary>
    ''' Returns Nothing for a non-positive id or when no row is found.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal idFacture As Integer) As FacturePaiementOctagri

        If idFacture <= 0 Then Return Nothing

        Dim facRow As DataRow = ReadData(idFacture)

        If facRow Is Nothing Then
            Return Nothing
        End If

        ' Retournement de l'instance de la facture
        Return New FacturePaiementOctagri(facRow, 1)

    End Function

End Class
End Namespace
