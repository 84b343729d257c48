Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports Lordaren.InterServices.Objets

Namespace Objets
	<Serializable>
	Partial Public NotInheritable Class TitreMuse
		Inherits ComptaMuse.Objets.BaseLiquidationMuse
		Implements ICopyable(Of TitreMuse)

		''' <summary>
		''' Constante pour le calcul de la r�cence d'un titre.
		''' </summary>
		Private Const _NB_MOIS_FACTURE_RECENTE As Integer = 1

		''' <summary>
		''' Constante pour le calcul de la r�cence d'un pr�l�vement.
		''' </summary>
		Private Const _NB_MOIS_PRELEVEMENT_RECENT As Integer = 2

#Region " Variables membres "

    ''' <summary>
    ''' Type de facture de ce titre.
    ''' </summary>
    Private _TypeFacture As String

    ''' <summary>
    ''' L'exercice comptable (ie: ann�e du titre).
    ''' </summary>
    Private _Exercice As GallaTor.Objets.References.Annee

    ''' <summary>
    ''' Num�ro du titre.
    ''' </summary>
    Private _NumTitre As Integer

    ''' <summary>
    ''' Date du titre.
    ''' </summary>
    Private _DtTitre As DateOnly

    ''' <summary>
    ''' Montant HT du titre.
    ''' </summary>
    Private _TotalHT As Decimal

    ''' <summary>
    ''' Montant TTC du titre.
    ''' </summary>
    Private _TotalTTC As Decimal

    ''' <summary>
    ''' Reste � payer sur ce titre.
    ''' </summary>
    ''' <remarks>Par d�faut, sera �gale au montant du titre.</remarks>
    Private _ResteAPayer As Decimal

    ''' <summary>
    ''' Code du niveau de relance. Ne peut �tre form�.
    ''' </summary>
    Private _NiveauRelance As String

    ''' <summary>
    ''' Date de derni�re relance.
    ''' </summary>
    Private _DtDerniereRelance As Date

    ''' <summary>
    ''' 3 �tats du titre Muse par rapport � l'export des donn�es de liquidation.
    ''' </summary>
    Private _IndicateurSynchroMuse As IndicateurSynchroTitreMuse

    ''' <summary>
    ''' Diff�rence de montant par rapport � la liquidation Muse, si synchronisation r�ussi.
    ''' </summary>
    Private _DiffMontantMuse As Decimal

    ''' <summary>
    ''' Info calculee pour savoir quels titres sont trop recent pour arr�ter les calculs.
    ''' </summary>
    Private _TitreRecent As Boolean

    ''' <summary>
    ''' Info calculee pour savoir si le titre correspond � un pr�l�vement automatique g�n�r�
    ''' par notre service d'encaissement.
    ''' </summary>
    Private _PaiementValideService As Boolean

    ''' <summary>
    ''' Date la plus r�cente de mise � jour d'une facture li�e et de cr�ation/modif/suppression d'un reste associ�.
    ''' </summary>
    Private _DtMaj As Date

    ''' <summary>
    ''' Code action pour la gestion des titres avec Muse.
    ''' </summary>
    Private _CodeAction As ActionTitreMuse

    ''' <summary>
    ''' Set once the restes have been read. LoadRelatedRestes checks this flag rather than whether
    ''' _Restes is Nothing. It is serialized with the collection.
    ''' </summary>
    Private _Loaded_Restes As Boolean
    ''' <summary>
    ''' Collection des restes Muse associ�s.
    ''' </summary>
    Private _Restes As ResteMuseCollection

    ''' <summary>
    ''' Also governs _RemovedFactures, which is created only when the invoices are loaded.
    ''' </summary>
    Private _Loaded_Factures As Boolean
    ''' <summary>
    ''' Collection des factures de la pr�station associ�es.
    ''' </summary>
    Private _Factures As FacturePaiementMuseCollection

    ''' <summary>
    ''' Collection des factures retir�es � partiir de ce titre.
    ''' </summary>
    Private _RemovedFactures As FacturePaiementMuseCollection

    ''' <summary>
    ''' The piece may still be Nothing after loading. The flag prevents a new query on every read.
    ''' </summary>
    Private _Loaded_Pve As Boolean
    ''' <summary>
    ''' Pi�ce de vente Muse de la liquidation sur laquelle ce titre � �t� �tabli.
    ''' </summary>
    Private _Pve As ComptaMuse.Objets.PieceVente

    ''' <summary>
    ''' As for the piece, Sepa may stay Nothing after loading, and the flag stops repeat queries.
    ''' </summary>
    Private _Loaded_Sepa As Boolean
    ''' <summary>
    ''' ERF V5 (infos SEPA).
    ''' </summary>
    Private _Sepa As SepaMuse

#End Region

#Region " Constructeurs "

    ''' <summary>
    ''' Constructeur pour la cr�ation de titre suite � la facturation d'une pr�station directe.
    ''' </summary>
    ''' <param name="fact">Une de ses factures associ�es.</param>
    ''' <param name="dtTitre">Date d'�mission pr�vue du titre.</param>
    ''' <param name="numTitre">Num�ro du titre.</param>
    Public Sub New(
    ByVal compta As Comptabilite,
    ByVal fact As FacturePaiementMuse,
    ByVal dtTitre As DateOnly,
    ByVal numTitre As Integer
    )
      ' The base class receives the title date and number for the liquidation part.
      MyBase.New(GetType(TitreMuse), dtTitre, numTitre)

      ' The exercise is derived from the title date, so the same-year rule in OnValidating holds
      ' for new titles. For example, a title dated in 2015 gets exercise 2015.
      Me._Exercice = New GallaTor.Objets.References.Annee(dtTitre)
      Me._NumTitre = numTitre
      Me._DtTitre = dtTitre

      ' No consistency check is done for the first invoice: it supplies the comptabilite and the
      ' invoice type of the empty title.
      Me.FillFromFacture(compta, fact, False)
    End Sub

    ''' <summary>
    ''' Constructeur param�tr�.
    ''' </summary>
    ''' <param name="dRow">DataRow contenant les valeurs � lire.</param>
    ''' <param name="rowPosition">Position de lecture (optionnel, d�configure si &lt;= 0).</param>
    Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      ' Only the Load functions use this constructor, each with row position 1.
      MyBase.New(GetType(TitreMuse), dRow, rowPosition)
    End Sub

#End Region

    ''' <summary>
    ''' Copie de l'entite.
    ''' </summary>
    Public Function Copy() As TitreMuse Implements ICopyable(Of TitreMuse).Copy
      ' The copy is made by the base CopyCore and cast back to TitreMuse.
      Return DirectCast(MyBase.CopyCore(), TitreMuse)
    End Function

  End Class
End Namespace
