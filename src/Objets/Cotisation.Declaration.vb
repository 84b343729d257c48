' Holds the declared quantities and options of a contribution record: cattle counts, paper and
' electronic movement counts, discount and share flags, N98 refunds, and cattle and sheep/goat CVO
' data with their UBE values. Setters skip unchanged values. They raise changing and changed
' notifications for the property and for the derived properties that read the same field, then
' store the value, and most then pass a list of article codes to MajArticleFromCotisation. Many
' setters first force the value to False, zero or Nothing based on _Annee, CodeEspece or
' TypeCotisation, so those must be set first. Derived values are computed on each read, except
' NombreRemboursementN98.
Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient
Imports Lordaren.Legacy.Facturation.Objets
Imports Lordaren.Facturation.Objets.Services
Imports Microsoft.Extensions.DependencyInjection
Imports Lordaren.Facture
Imports GallaTor.Caracteres
Imports Lordaren.Legacy.Facturation.Objets.Services

Namespace Objets

    Partial Public Class Cotisation
        Inherits Global.Lordaren.Core.Objets.BaseLordarenUpdatableDataEntity

        ''' <summary>
        ''' A notified property only: it raises changing and changed events when the value really
        ''' differs, and unlike most setters below it triggers no article refresh.
        ''' </summary>
        Public Property SecteurCL() As String
            Get
                Return _SecteurCL
            End Get
            Set(ByVal value As String)
                ' Object.Equals accepts Nothing on either side, so assigning Nothing over Nothing,
                ' or an equal string, raises no event.
                If Not Object.Equals(_SecteurCL, value) Then
                    OnPropertyChanging("SecteurCL")
                    _SecteurCL = value
                    OnPropertyChanged("SecteurCL")
                End If
            End Set
        End Property

#Region "Bovins Lait"

        ''' <summary>
        ''' Changing this date notifies listeners but calls no article refresh.
        ''' </summary>
        Public Property DateEditionLivreBovin() As Date
            Get
                Return _DtEditLivreBovin
            End Get
            Set(ByVal value As Date)
                If Not Object.Equals(_DtEditLivreBovin, value) Then
                    OnPropertyChanging("DateEditionLivreBovin")
                    _DtEditLivreBovin = value
                    OnPropertyChanged("DateEditionLivreBovin")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The cattle count feeds the largest set of article codes in this class, both the LB
        ''' family and the SQ family, so a single change re-evaluates all of them.
        ''' </summary>
        Public Property NombreBovins() As Decimal
            Get
                Return _NbBovins
            End Get
            Set(ByVal value As Decimal)
                If Not Object.Equals(_NbBovins, value) Then
                    OnPropertyChanging("NombreBovins")
                    _NbBovins = value
                    OnPropertyChanged("NombreBovins")
                    ' Runs after the field is assigned, so the article refresh works from the new
                    ' count.
                    MajArticleFromCotisation("LB", "LBCL", "LBHC", "LBRE", "LBAS", "LBGD", "LBFD", "LBCS", "LBC2", "SQ", "SQRE", "SQAS", "SQGD", "SQFD", "SQCS", "SQC2", "SQGA", "SQFM", "SQCD")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored and notified only; no article code depends on it here.
        ''' </summary>
        Public Property NombrePagesLivreBovins() As Byte
            Get
                Return _NbPagesLivreBovin
            End Get
            Set(ByVal value As Byte)
                If Not Object.Equals(_NbPagesLivreBovin, value) Then
                    OnPropertyChanging("NombrePagesLivreBovins")
                    _NbPagesLivreBovin = value
                    OnPropertyChanged("NombrePagesLivreBovins")
                End If
            End Set
        End Property

        Public Property NombreMouvementPapier() As Integer
            Get
                Return _NbMvtPapier
            End Get
            Set(ByVal value As Integer)
                If Not Object.Equals(_NbMvtPapier, value) Then
                    ' The total, both rates and all three percentage labels are computed from
                    ' _NbMvtPapier on read, so all of them are raised in both the changing and the
                    ' changed calls so bindings re-read them.
                    OnPropertyChanging("NombreMouvementPapier", "NombreTotalMouvement", "TauxMouvementPapier", "TauxMouvementElectronique", "LibelleTauxMouvementPapier", "LibelleTauxMouvementElectronique", "LibelleTauxMouvementTotal")
                    _NbMvtPapier = value
                    OnPropertyChanged("NombreMouvementPapier", "NombreTotalMouvement", "TauxMouvementPapier", "TauxMouvementElectronique", "LibelleTauxMouvementPapier", "LibelleTauxMouvementElectronique", "LibelleTauxMouvementTotal")
                    ' Only the paper count refreshes SMVT; NombreMouvementElectronique changes the
                    ' same derived rates without calling MajArticleFromCotisation.
                    MajArticleFromCotisation("SMVT")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No derived property reads _NbMvtIgnore, so no other names are raised and no article is
        ''' refreshed.
        ''' </summary>
        Public Property NombreMouvementIgnore() As Integer
            Get
                Return _NbMvtIgnore
            End Get
            Set(ByVal value As Integer)
                If Not Object.Equals(_NbMvtIgnore, value) Then
                    OnPropertyChanging("NombreMouvementIgnore")
                    _NbMvtIgnore = value
                    OnPropertyChanged("NombreMouvementIgnore")
                End If
            End Set
        End Property

        Public Property NombreMouvementElectronique() As Integer
            Get
                Return _NbMvtElectronique
            End Get
            Set(ByVal value As Integer)
                If Not Object.Equals(_NbMvtElectronique, value) Then
                    ' Raises the same dependent names as the paper count, because the total, rates
                    ' and labels all read both fields.
                    OnPropertyChanging("NombreMouvementElectronique", "NombreTotalMouvement", "TauxMouvementPapier", "TauxMouvementElectronique", "LibelleTauxMouvementPapier", "LibelleTauxMouvementElectronique", "LibelleTauxMouvementTotal")
                    _NbMvtElectronique = value
                    OnPropertyChanged("NombreMouvementElectronique", "NombreTotalMouvement", "TauxMouvementPapier", "TauxMouvementElectronique", "LibelleTauxMouvementPapier", "LibelleTauxMouvementElectronique", "LibelleTauxMouvementTotal")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Ignored movements are not part of this sum; 30 paper and 10 electronic give 40.
        ''' </summary>
        Public ReadOnly Property NombreTotalMouvement() As Integer
            Get
                Return _NbMvtPapier + _NbMvtElectronique
            End Get
        End Property

        ''' <summary>
        ''' The zero test avoids a 0/0 division. With Integer operands, VB's / yields a Double,
        ''' which CDec converts, so 30 paper and 10 electronic give 0.75.
        ''' </summary>
        Public ReadOnly Property TauxMouvementPapier() As Decimal
            Get
                If _NbMvtPapier = 0 And _NbMvtElectronique = 0 Then
                    Return 0
                Else
                    Return CDec(_NbMvtPapier / (_NbMvtPapier + _NbMvtElectronique))
                End If
            End Get
        End Property

        ''' <summary>
        ''' Electronic share, computed the same way: 30 paper and 10 electronic give 0.25.
        ''' </summary>
        Public ReadOnly Property TauxMouvementElectronique() As Decimal
            Get
                If _NbMvtPapier = 0 And _NbMvtElectronique = 0 Then
                    Return 0
                Else
                    Return CDec(_NbMvtElectronique / (_NbMvtPapier + _NbMvtElectronique))
                End If
            End Get
        End Property

        ''' <summary>
        ''' Formats the paper share as a two-decimal percentage through ToPourcentString, then turns
        ''' any dot into a comma so the separator matches the literal "0,00 %" returned for the
        ''' empty case.
        ''' </summary>
        Public ReadOnly Property LibelleTauxMouvementPapier() As String
            Get
                If _NbMvtPapier = 0 And _NbMvtElectronique = 0 Then
                    Return "0,00 %"
                Else
                    ' Recomputes the share instead of reading TauxMouvementPapier; the zero guard
                    ' above is what keeps this division from dividing by zero.
                    Return CDec(_NbMvtPapier / (_NbMvtPapier + _NbMvtElectronique)).ToPourcentString(2).Replace(".", ",")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same formatting as the paper label, applied to the electronic share.
        ''' </summary>
        Public ReadOnly Property LibelleTauxMouvementElectronique() As String
            Get
                If _NbMvtPapier = 0 And _NbMvtElectronique = 0 Then
                    Return "0,00 %"
                Else
                    Return CDec(_NbMvtElectronique / (_NbMvtPapier + _NbMvtElectronique)).ToPourcentString(2).Replace(".", ",")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Not computed from the two shares: any nonzero movement count gives the fixed "100,00 %",
        ''' and only the empty case shows "0,00 %".
        ''' </summary>
        Public ReadOnly Property LibelleTauxMouvementTotal() As String
            Get
                If _NbMvtPapier = 0 And _NbMvtElectronique = 0 Then
                    Return "0,00 %"
                Else
                    Return "100,00 %"
                End If
            End Get
        End Property

        ''' <summary>
        ''' Shares the REMI refresh with QuantiteRemise, so changing either the flag or the quantity
        ''' re-evaluates the same article.
        ''' </summary>
        Public Property AvecRemise() As Boolean
            Get
                Return _AvecRemise
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecRemise, value) Then
                    OnPropertyChanging("AvecRemise")
                    _AvecRemise = value
                    OnPropertyChanged("AvecRemise")
                    MajArticleFromCotisation("REMI")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Any Decimal is stored as given; no range check is made before the REMI refresh.
        ''' </summary>
        Public Property QuantiteRemise() As Decimal
            Get
                Return _QuantiteRemise
            End Get
            Set(ByVal value As Decimal)
                If Not Object.Equals(_QuantiteRemise, value) Then
                    OnPropertyChanging("QuantiteRemise")
                    _QuantiteRemise = value
                    OnPropertyChanged("QuantiteRemise")
                    MajArticleFromCotisation("REMI")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Affects only LBRE and SQRE, the discount codes of the two families that NombreBovins
        ''' refreshes.
        ''' </summary>
        Public Property AvecRemiseNotifElectronique() As Boolean
            Get
                Return _AvecRemiseNotifElectronique
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecRemiseNotifElectronique, value) Then
                    OnPropertyChanging("AvecRemiseNotifElectronique")
                    _AvecRemiseNotifElectronique = value
                    OnPropertyChanged("AvecRemiseNotifElectronique")
                    MajArticleFromCotisation("LBRE", "SQRE")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each of AvecPartAsda, AvecPartGds, AvecPartFdsea and AvecPartCaisseSolidarite refreshes
        ''' one LB code, one FI code and one SQ code, so toggling it updates all three lines.
        ''' </summary>
        Public Property AvecPartAsda() As Boolean
            Get
                Return _AvecPartASDA
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartASDA, value) Then
                    OnPropertyChanging("AvecPartAsda")
                    _AvecPartASDA = value
                    OnPropertyChanged("AvecPartAsda")
                    MajArticleFromCotisation("LBAS", "FIAS", "SQAS")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The Verte, Jaune and VerteJaune flags each refresh a single SQ code. Nothing in this
        ''' class makes them mutually exclusive.
        ''' </summary>
        Public Property AvecPartAsdaVerte() As Boolean
            Get
                Return _AvecPartAsdaVerte
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartAsdaVerte, value) Then
                    OnPropertyChanging("AvecPartAsdaVerte")
                    _AvecPartAsdaVerte = value
                    OnPropertyChanged("AvecPartAsdaVerte")
                    MajArticleFromCotisation("SQAV")
                End If
            End Set
        End Property

        Public Property AvecPartAsdaJaune() As Boolean
            Get
                Return _AvecPartAsdaJaune
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartAsdaJaune, value) Then
                    OnPropertyChanging("AvecPartAsdaJaune")
                    _AvecPartAsdaJaune = value
                    OnPropertyChanged("AvecPartAsdaJaune")
                    MajArticleFromCotisation("SQAJ")
                End If
            End Set
        End Property

        Public Property AvecPartAsdaVerteJaune() As Boolean
            Get
                Return _AvecPartAsdaVerteJaune
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartAsdaVerteJaune, value) Then
                    OnPropertyChanging("AvecPartAsdaVerteJaune")
                    _AvecPartAsdaVerteJaune = value
                    OnPropertyChanged("AvecPartAsdaVerteJaune")
                    MajArticleFromCotisation("SQAX")
                End If
            End Set
        End Property

        Public Property AvecPartGds() As Boolean
            Get
                Return _AvecPartGDS
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartGDS, value) Then
                    OnPropertyChanging("AvecPartGds")
                    _AvecPartGDS = value
                    OnPropertyChanged("AvecPartGds")
                    MajArticleFromCotisation("LBGD", "FIGD", "SQGD")
                End If
            End Set
        End Property

        Public Property AvecPartFdsea() As Boolean
            Get
                Return _AvecPartFDSEA
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartFDSEA, value) Then
                    OnPropertyChanging("AvecPartFdsea")
                    _AvecPartFDSEA = value
                    OnPropertyChanged("AvecPartFdsea")
                    MajArticleFromCotisation("LBFD", "FIFD", "SQFD")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other share flags, this one touches only FIED.
        ''' </summary>
        Public Property AvecPartEde() As Boolean
            Get
                Return _AvecPartEDE
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartEDE, value) Then
                    OnPropertyChanging("AvecPartEde")
                    _AvecPartEDE = value
                    OnPropertyChanged("AvecPartEde")
                    MajArticleFromCotisation("FIED")
                End If
            End Set
        End Property

        Public Property AvecPartCaisseSolidarite() As Boolean
            Get
                Return _AvecPartCaisseSolidarite
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecPartCaisseSolidarite, value) Then
                    OnPropertyChanging("AvecPartCaisseSolidarite")
                    _AvecPartCaisseSolidarite = value
                    OnPropertyChanged("AvecPartCaisseSolidarite")
                    MajArticleFromCotisation("LBCS", "FICS", "SQCS")
                End If
            End Set
        End Property

        Public Property AvecRemboursementN98() As Boolean
            Get
                Return _AvecRemboursementN98
            End Get
            Set(ByVal value As Boolean)
                ' Forces False when no contribution type is attached or the type does not allow
                ' N98 refunds, so a caller can set True and still read False. OrElse skips the
                ' type's flag when TypeCotisation is Nothing.
                If Me.TypeCotisation Is Nothing OrElse Not Me.TypeCotisation.AvecRemboursementN98 Then value = False
                If Not Object.Equals(_AvecRemboursementN98, value) Then
                    OnPropertyChanging("AvecRemboursementN98")
                    _AvecRemboursementN98 = value
                    OnPropertyChanged("AvecRemboursementN98")
                    MajArticleFromCotisation("REBO")
                End If
            End Set
        End Property

        Public Property NombreTotalN98() As Decimal
            Get
                Return _NbTotalN98
            End Get
            Set(ByVal value As Decimal)
                ' Same guard as AvecRemboursementN98, but it forces zero so no refund count can
                ' exist without an allowing type.
                If Me.TypeCotisation Is Nothing OrElse Not Me.TypeCotisation.AvecRemboursementN98 Then value = 0
                If Not Object.Equals(_NbTotalN98, value) Then
                    ' NombreFranchiseRemboursementN98 depends on TypeCotisation rather than on
                    ' this field, but it is raised here so views re-read it together with the new
                    ' refund count.
                    OnPropertyChanging("NombreTotalN98", "NombreFranchiseRemboursementN98", "NombreRemboursementN98")
                    _NbTotalN98 = value
                    ' Refundable count is the total minus the franchise, floored at zero. With a
                    ' franchise of 5, a total of 12 stores 7 and a total of 3 stores 0. The result
                    ' is stored, so it follows a later franchise change only when this setter runs
                    ' again with a different total.
                    _NbRemboursementN98 = If(_NbTotalN98 <= NombreFranchiseRemboursementN98, Decimal.Zero, _NbTotalN98 - NombreFranchiseRemboursementN98)
                    OnPropertyChanged("NombreTotalN98", "NombreFranchiseRemboursementN98", "NombreRemboursementN98")
                    MajArticleFromCotisation("REBO")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Zero when refunds are not allowed, matching the guard in both setters; otherwise the
        ''' franchise comes directly from the contribution type.
        ''' </summary>
        Public ReadOnly Property NombreFranchiseRemboursementN98() As Decimal
            Get
                Return If(Me.TypeCotisation Is Nothing OrElse Not Me.TypeCotisation.AvecRemboursementN98, 0, Me.TypeCotisation.FranchiseRemboursementN98)
            End Get
        End Property

        ''' <summary>
        ''' Read-only; only the NombreTotalN98 setter writes _NbRemboursementN98.
        ''' </summary>
        Public ReadOnly Property NombreRemboursementN98() As Decimal
            Get
                Return _NbRemboursementN98
            End Get
        End Property

#End Region

        Public Property AvecCvoBovins() As Boolean
            Get
                Return _AvecCvoBovins
            End Get
            Set(ByVal value As Boolean)
                ' Before 2009, or for any species other than BO, the flag is forced to False, so
                ' setting True there is silently ignored.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "BO" Then value = False
                If Not Object.Equals(_AvecCvoBovins, value) Then
                    OnPropertyChanging("AvecCvoBovins")
                    _AvecCvoBovins = value
                    OnPropertyChanged("AvecCvoBovins")
                    ' The flag, the forfait and both UBE values all refresh CVOB and FIBF, so
                    ' changing any of them re-evaluates the cattle CVO lines.
                    MajArticleFromCotisation("CVOB", "FIBF")
                End If
            End Set
        End Property

        Public Property AvecForfaitCvoBovins() As Boolean
            Get
                Return _AvecForfaitCvoBovins
            End Get
            Set(ByVal value As Boolean)
                ' The forfait opens only from 2015, while the other cattle CVO values open in
                ' 2009; the species must still be BO.
                If _Annee < 2015 OrElse Not Me.CodeEspece = "BO" Then value = False
                If Not Object.Equals(_AvecForfaitCvoBovins, value) Then
                    ' SansForfaitCvoBovins is raised too because it is the negation of this flag.
                    OnPropertyChanging("AvecForfaitCvoBovins", "SansForfaitCvoBovins")
                    _AvecForfaitCvoBovins = value
                    OnPropertyChanged("AvecForfaitCvoBovins", "SansForfaitCvoBovins")
                    MajArticleFromCotisation("CVOB", "FIBF")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Has no year or species test, unlike AvecCvoOCNormale, so it reads True whenever the
        ''' forfait flag is off, including before 2015 or outside BO.
        ''' </summary>
        Public ReadOnly Property SansForfaitCvoBovins() As Boolean
            Get
                Return Not Me.AvecForfaitCvoBovins
            End Get
        End Property

        Public Property UbeVache() As Decimal
            Get
                Return _UbeVache
            End Get
            Set(ByVal value As Decimal)
                ' Forced to zero before 2009 or outside BO, so a UBE entered for another species
                ' is dropped at set time.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "BO" Then value = 0
                If Not Object.Equals(_UbeVache, value) Then
                    ' UbeTotalBovins is raised because it sums this field and _UbeAutreBovins.
                    OnPropertyChanging("UbeVache", "UbeTotalBovins")
                    _UbeVache = value
                    OnPropertyChanged("UbeVache", "UbeTotalBovins")
                    MajArticleFromCotisation("CVOB", "FIBF")
                End If
            End Set
        End Property

        Public Property UbeAutreBovins() As Decimal
            Get
                Return _UbeAutreBovins
            End Get
            Set(ByVal value As Decimal)
                ' Same year and species rule as UbeVache, so the total stays zero unless both
                ' inputs were accepted.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "BO" Then value = 0
                If Not Object.Equals(_UbeAutreBovins, value) Then
                    OnPropertyChanging("UbeAutreBovins", "UbeTotalBovins")
                    _UbeAutreBovins = value
                    OnPropertyChanged("UbeAutreBovins", "UbeTotalBovins")
                    MajArticleFromCotisation("CVOB", "FIBF")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No rounding, unlike the sheep and goat UBE values: 12.5 for cows and 3.2 for other
        ''' cattle give 15.7.
        ''' </summary>
        Public ReadOnly Property UbeTotalBovins() As Decimal
            Get
                Return _UbeVache + _UbeAutreBovins
            End Get
        End Property

        ''' <summary>
        ''' No year or species guard applies here, unlike the CVO settings.
        ''' </summary>
        Public Property AvecForfaitBovins() As Boolean
            Get
                Return _AvecForfaitBovins
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecForfaitBovins, value) Then
                    OnPropertyChanging("AvecForfaitBovins")
                    _AvecForfaitBovins = value
                    OnPropertyChanged("AvecForfaitBovins")
                    MajArticleFromCotisation("FIIP")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Refreshes only the three base LB codes, which are a subset of those NombreBovins
        ''' refreshes.
        ''' </summary>
        Public Property AvecNombreBovins() As Boolean
            Get
                Return _AvecNbBovins
            End Get
            Set(ByVal value As Boolean)
                If Not Object.Equals(_AvecNbBovins, value) Then
                    OnPropertyChanging("AvecNombreBovins")
                    _AvecNbBovins = value
                    OnPropertyChanged("AvecNombreBovins")
                    MajArticleFromCotisation("LB", "LBCL", "LBHC")
                End If
            End Set
        End Property

        Public Property AvecForfaitOC() As Boolean
            Get
                Return _AvecForfaitOC
            End Get
            Set(ByVal value As Boolean)
                ' Sheep/goat settings use the same 2009 cut-off as the cattle CVO but require
                ' CodeEspece "OC".
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = False
                If Not Object.Equals(_AvecForfaitOC, value) Then
                    OnPropertyChanging("AvecForfaitOC")
                    _AvecForfaitOC = value
                    OnPropertyChanged("AvecForfaitOC")
                    MajArticleFromCotisation("FIOC")
                End If
            End Set
        End Property

        Public Property AvecForfaitCvoOC() As Boolean
            Get
                Return _AvecForfaitCvoOC
            End Get
            Set(ByVal value As Boolean)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = False
                If Not Object.Equals(_AvecForfaitCvoOC, value) Then
                    ' AvecCvoOCNormale is raised because it derives from this flag.
                    OnPropertyChanging("AvecForfaitCvoOC", "AvecCvoOCNormale")
                    _AvecForfaitCvoOC = value
                    OnPropertyChanged("AvecForfaitCvoOC", "AvecCvoOCNormale")
                    MajArticleFromCotisation("FIRT")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Both this and AvecForfaitCvoOC read False outside a 2009+ "OC" record, so the two are
        ''' not a strict complement; a 2008 record reports neither forfait nor normal CVO.
        ''' </summary>
        Public ReadOnly Property AvecCvoOCNormale() As Boolean
            Get
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then Return False
                Return Not _AvecForfaitCvoOC
            End Get
        End Property

        Public Property AnneeRecensementOC() As Annee
            Get
                Return _AnneeRecensementOC
            End Get
            Set(ByVal value As Annee)
                ' Reset to Nothing rather than zero when the rules exclude it. Object.Equals then
                ' compares through Annee's Equals, so an equal instance raises no event.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = Nothing
                If Not Object.Equals(_AnneeRecensementOC, value) Then
                    OnPropertyChanging("AnneeRecensementOC", "LibelleAnneeRecensementOC")
                    _AnneeRecensementOC = value
                    OnPropertyChanged("AnneeRecensementOC", "LibelleAnneeRecensementOC")
                    ' Refreshes the same eight codes as AvecCvoOvinsCaprins, covering both the
                    ' sheep and the goat CVO lines.
                    MajArticleFromCotisation("CVOO", "CVOC", "FIRT", "FIOF", "CIOR", "CIOE", "CICR", "CICE")
                End If
            End Set
        End Property

        Public ReadOnly Property LibelleAnneeRecensementOC() As String
            Get
                ' Returns an empty string when no census year is set, so bindings need no Nothing
                ' check; otherwise it returns the year's Notation4Chiffres.
                If _AnneeRecensementOC IsNot Nothing Then
                    Return _AnneeRecensementOC.Notation4Chiffres
                End If
                Return String.Empty
            End Get
        End Property

        Public Property AvecCvoOvinsCaprins() As Boolean
            Get
                Return _AvecCvoOvinsCaprins
            End Get
            Set(ByVal value As Boolean)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = False
                If Not Object.Equals(_AvecCvoOvinsCaprins, value) Then
                    OnPropertyChanging("AvecCvoOvinsCaprins")
                    _AvecCvoOvinsCaprins = value
                    OnPropertyChanged("AvecCvoOvinsCaprins")
                    MajArticleFromCotisation("CVOO", "CVOC", "FIRT", "FIOF", "CIOR", "CIOE", "CICR", "CICE")
                End If
            End Set
        End Property

        Public Property AvecCvoOvins() As Boolean
            Get
                Return _AvecCvoOvins
            End Get
            Set(ByVal value As Boolean)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = False
                If Not Object.Equals(_AvecCvoOvins, value) Then
                    OnPropertyChanging("AvecCvoOvins")
                    _AvecCvoOvins = value
                    OnPropertyChanged("AvecCvoOvins")
                    ' This sheep-only flag refreshes CVOO, FIOF, CIOR and CIOE; AvecCvoCaprins
                    ' refreshes the goat counterpart.
                    MajArticleFromCotisation("CVOO", "FIOF", "CIOR", "CIOE")
                End If
            End Set
        End Property

        Public Property OvinsLaitReproducteurs() As Decimal
            Get
                Return _OvinsLaitReproducteurs
            End Get
            Set(ByVal value As Decimal)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_OvinsLaitReproducteurs, value) Then
                    ' The names cover the sheep UBE and totals plus the combined cross-species
                    ' totals, since all of them read this field.
                    OnPropertyChanging("OvinsLaitReproducteurs", "UbeOvinsReproducteurs", "UbeTotalOvins", "TotalOvinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    _OvinsLaitReproducteurs = value
                    OnPropertyChanged("OvinsLaitReproducteurs", "UbeOvinsReproducteurs", "UbeTotalOvins", "TotalOvinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    ' Breeder counts also feed OCFM and OCGD, which the fattening count does not.
                    MajArticleFromCotisation("CVOO", "OCFM", "OCGD", "FIOF", "CIOR", "CIOE")
                End If
            End Set
        End Property

        Public Property OvinsViandeReproducteurs() As Decimal
            Get
                Return _OvinsViandeReproducteurs
            End Get
            Set(ByVal value As Decimal)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_OvinsViandeReproducteurs, value) Then
                    OnPropertyChanging("OvinsViandeReproducteurs", "UbeOvinsReproducteurs", "UbeTotalOvins", "TotalOvinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    _OvinsViandeReproducteurs = value
                    OnPropertyChanged("OvinsViandeReproducteurs", "UbeOvinsReproducteurs", "UbeTotalOvins", "TotalOvinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    MajArticleFromCotisation("CVOO", "OCFM", "OCGD", "FIOF", "CIOR", "CIOE")
                End If
            End Set
        End Property

        Public ReadOnly Property TotalOvinsReproducteurs() As Decimal
            Get
                Return _OvinsLaitReproducteurs + _OvinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeOvinsReproducteurs() As Decimal
            Get
                ' Breeders of both productions are summed before applying the per-head coefficient
                ' and rounding to two decimals. For example, 10 + 5 breeders with a coefficient of
                ' 0.1234 pass 1.851 to Arrondi.
                Return Extensions.DecimalExtensions.Arrondi(((_OvinsLaitReproducteurs + _OvinsViandeReproducteurs) * _ValeurUbeOvinRepro), 2)
            End Get
        End Property

        Public Property OvinsLaitNesAnneePassee() As Decimal
            Get
                Return _OvinsLaitNesAnneePassee
            End Get
            Set(ByVal value As Decimal)
                ' Born-last-year counts take the same guard but feed only OCFM and OCGD, never a
                ' UBE value.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_OvinsLaitNesAnneePassee, value) Then
                    OnPropertyChanging("OvinsLaitNesAnneePassee", "TotalOvinsNesAnneePassee", "TotalNesAnneePassee")
                    _OvinsLaitNesAnneePassee = value
                    OnPropertyChanged("OvinsLaitNesAnneePassee", "TotalOvinsNesAnneePassee", "TotalNesAnneePassee")
                    MajArticleFromCotisation("OCFM", "OCGD")
                End If
            End Set
        End Property

        Public Property OvinsViandeNesAnneePassee() As Decimal
            Get
                Return _OvinsViandeNesAnneePassee
            End Get
            Set(ByVal value As Decimal)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_OvinsViandeNesAnneePassee, value) Then
                    OnPropertyChanging("OvinsViandeNesAnneePassee", "TotalOvinsNesAnneePassee", "TotalNesAnneePassee")
                    _OvinsViandeNesAnneePassee = value
                    OnPropertyChanged("OvinsViandeNesAnneePassee", "TotalOvinsNesAnneePassee", "TotalNesAnneePassee")
                    MajArticleFromCotisation("OCFM", "OCGD")
                End If
            End Set
        End Property

        Public ReadOnly Property TotalOvinsNesAnneePassee() As Decimal
            Get
                Return _OvinsLaitNesAnneePassee + _OvinsViandeNesAnneePassee
            End Get
        End Property

        Public Property OvinsEngraissesAnneePassee() As Decimal
            Get
                Return _OvinsEngraissesAnneePassee
            End Get
            Set(ByVal value As Decimal)
                ' Fattened animals use their own coefficient and refresh the CVO lines, but not
                ' OCFM or OCGD.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_OvinsEngraissesAnneePassee, value) Then
                    OnPropertyChanging("OvinsEngraissesAnneePassee", "UbeOvinsEngraissement", "UbeTotalOvins", "TotalEngraissement", "UbeTotalEngraissement")
                    _OvinsEngraissesAnneePassee = value
                    OnPropertyChanged("OvinsEngraissesAnneePassee", "UbeOvinsEngraissement", "UbeTotalOvins", "TotalEngraissement", "UbeTotalEngraissement")
                    MajArticleFromCotisation("CVOO", "FIOF", "CIOR", "CIOE")
                End If
            End Set
        End Property

        Public ReadOnly Property UbeOvinsEngraissement() As Decimal
            Get
                ' Rounded separately from the breeder UBE, so UbeTotalOvins is a sum of two
                ' already rounded values.
                Return Extensions.DecimalExtensions.Arrondi((_OvinsEngraissesAnneePassee * _ValeurUbeOvinEngrais), 2)
            End Get
        End Property

        Public ReadOnly Property UbeTotalOvins() As Decimal
            Get
                ' Reads the two rounded properties rather than the raw fields, so no further
                ' rounding is needed.
                Return UbeOvinsReproducteurs + UbeOvinsEngraissement
            End Get
        End Property

        Public Property AvecCvoCaprins() As Boolean
            Get
                Return _AvecCvoCaprins
            End Get
            Set(ByVal value As Boolean)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = False
                If Not Object.Equals(_AvecCvoCaprins, value) Then
                    OnPropertyChanging("AvecCvoCaprins")
                    _AvecCvoCaprins = value
                    OnPropertyChanged("AvecCvoCaprins")
                    ' Goat counterpart of AvecCvoOvins: it touches CVOC, CICR and CICE plus the
                    ' shared FIOF.
                    MajArticleFromCotisation("CVOC", "FIOF", "CICR", "CICE")
                End If
            End Set
        End Property

        Public Property CaprinsLaitReproducteurs() As Decimal
            Get
                Return _CaprinsLaitReproducteurs
            End Get
            Set(ByVal value As Decimal)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_CaprinsLaitReproducteurs, value) Then
                    ' Mirrors the sheep breeder setters, raising the goat UBE and totals along
                    ' with the combined totals.
                    OnPropertyChanging("CaprinsLaitReproducteurs", "UbeCaprinsReproducteurs", "UbeTotalCaprins", "TotalCaprinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    _CaprinsLaitReproducteurs = value
                    OnPropertyChanged("CaprinsLaitReproducteurs", "UbeCaprinsReproducteurs", "UbeTotalCaprins", "TotalCaprinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    MajArticleFromCotisation("CVOC", "OCFM", "OCGD", "FIOF", "CICR", "CICE")
                End If
            End Set
        End Property

        Public Property CaprinsViandeReproducteurs() As Decimal
            Get
                Return _CaprinsViandeReproducteurs
            End Get
            Set(ByVal value As Decimal)
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_CaprinsViandeReproducteurs, value) Then
                    OnPropertyChanging("CaprinsViandeReproducteurs", "UbeCaprinsReproducteurs", "UbeTotalCaprins", "TotalCaprinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    _CaprinsViandeReproducteurs = value
                    OnPropertyChanged("CaprinsViandeReproducteurs", "UbeCaprinsReproducteurs", "UbeTotalCaprins", "TotalCaprinsReproducteurs", "TotalReproducteurs", "UbeTotalReproducteurs")
                    MajArticleFromCotisation("CVOC", "OCFM", "OCGD", "FIOF", "CICR", "CICE")
                End If
            End Set
        End Property

        Public ReadOnly Property TotalCaprinsReproducteurs() As Decimal
            Get
                Return _CaprinsLaitReproducteurs + _CaprinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeCaprinsReproducteurs() As Decimal
            Get
                ' Same formula as UbeOvinsReproducteurs, using _ValeurUbeCaprinRepro for goats.
                Return Extensions.DecimalExtensions.Arrondi(((_CaprinsLaitReproducteurs + _CaprinsViandeReproducteurs) * _ValeurUbeCaprinRepro), 2)
            End Get
        End Property

        Public Property CaprinsLaitNesAnneePassee() As Decimal
            Get
                Return _CaprinsLaitNesAnneePassee
            End Get
            Set(ByVal value As Decimal)
                ' Same guard and OCFM/OCGD refresh as the sheep born-last-year counts; it raises
                ' the goat subtotal and the combined total.
                If _Annee < 2009 OrElse Not Me.CodeEspece = "OC" Then value = 0
                If Not Object.Equals(_CaprinsLaitNesAnneePassee, value) Then
                    OnPropertyChanging("CaprinsLaitNesAnneePassee", "TotalCaprinsNesAnneePassee", "TotalNesAnneePassee")
                    _CaprinsLaitNesAnneePassee = value
                    OnPropertyChanged("CaprinsLaitNesAnneePassee", "TotalCaprinsNesAnneePassee", "TotalNesAnneePassee")
                    MajArticleFromCotisation("OCFM", "OCGD")
                End If
            End Set
        End Property

    End Class

End Namespace
