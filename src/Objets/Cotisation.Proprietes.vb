Imports System.ComponentModel
Imports GallaTor.Extensions
Imports Lordaren.Core.Objets
Imports Lordaren.InterServices.Objets

Namespace Objets

    Partial Public Class Cotisation
        Inherits BaseLordarenUpdatableDataEntity
        Implements GallaTor.UI.Core.ITiersInformation, GallaTor.Objets.Core.ICopyable(Of Cotisation),
                   IFactureEntity,
                   IElementTransfertDetteAtm, IScinderCvo

#Region "Propriétés"

        ''' <summary>
        ''' Nombre de caprins issus de reproduction de l'année passée (naissance de viande uniquement)
        ''' </summary>
        ''' <value>
        ''' Ce caprins ne sont pas comptabilisés pour le calcul de l'Ube
        ''' </value>
        ''' <remarks>
        ''' Seules les cotisation d'ovins caprins de l'année 2009 ou supérieure sont prises en compte, les autre
        ''' type de cotisation retourne toujours ZERO
        ''' </remarks>
        Public Property CaprinsViandeNesAnneePassee As Decimal
            <DebuggerStepThrough>
            Get
                Return _CaprinsViandeNesAnneePassee
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Decimal)
                ' A pre-2009 cotisation or one whose species code is not "OC" always stores zero
                ' here, whatever value is assigned.
                If _Annee < 2009 OrElse Me.CodeEspece <> "OC" Then value = 0D
                ' The no-change test runs after the value is forced to zero. Assigning any count
                ' to a cotisation outside the rule therefore raises no events and refreshes no
                ' lines once the field is already zero.
                If _CaprinsViandeNesAnneePassee = value Then Exit Property
                ' The dependent totals are announced with the property so that bindings on
                ' TotalCaprinsNesAnneePassee and TotalNesAnneePassee refresh too.
                MyBase.OnPropertyChanging("CaprinsViandeNesAnneePassee", "TotalCaprinsNesAnneePassee", "TotalNesAnneePassee")
                _CaprinsViandeNesAnneePassee = value
                MyBase.OnPropertyChanged("CaprinsViandeNesAnneePassee", "TotalCaprinsNesAnneePassee", "TotalNesAnneePassee")
                ' The field is stored before this call, so the OCFM and OCGD lines are recomputed
                ' from the new count.
                MajArticleFromCotisation("OCFM", "OCGD")
            End Set
        End Property

        ''' <summary>
        ''' Only the meat part is forced to zero by the year and species rule. The dairy part is
        ''' added as stored.
        ''' </summary>
        Public ReadOnly Property TotalCaprinsNesAnneePassee As Decimal
            <DebuggerStepThrough>
            Get
                Return _CaprinsLaitNesAnneePassee + _CaprinsViandeNesAnneePassee
            End Get
        End Property

        Public Property CaprinsEngraissesAnneePassee As Decimal
            <DebuggerStepThrough>
            Get
                Return _CaprinsEngraissesAnneePassee
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Decimal)
                ' This setter follows the same rule as CaprinsViandeNesAnneePassee: zero before
                ' 2009 or when the species code is not "OC".
                If _Annee < 2009 OrElse Me.CodeEspece <> "OC" Then value = 0D
                If _CaprinsEngraissesAnneePassee = value Then Exit Property
                ' Every UBE and fattening total built on this count is announced, so bound totals
                ' do not show stale values.
                MyBase.OnPropertyChanging("CaprinsEngraissesAnneePassee", "UbeCaprinsEngraissement",
                                          "UbeTotalCaprins", "TotalEngraissement", "UbeTotalEngraissement")
                _CaprinsEngraissesAnneePassee = value
                MyBase.OnPropertyChanged("CaprinsEngraissesAnneePassee", "UbeCaprinsEngraissement",
                                         "UbeTotalCaprins", "TotalEngraissement", "UbeTotalEngraissement")
                ' A fattening count reaches more invoice lines than a birth count does: CVOC,
                ' OCFM, OCGD, FIOF, CICR and CICE.
                MajArticleFromCotisation("CVOC", "OCFM", "OCGD", "FIOF", "CICR", "CICE")
            End Set
        End Property

        Public ReadOnly Property UbeCaprinsEngraissement As Decimal
            <DebuggerStepThrough>
            Get
                ' The UBE is the count times the unit value, rounded to two decimals. For example,
                ' 40 goats at 0.15 give 6.00.
                Return (_CaprinsEngraissesAnneePassee * _ValeurUbeCaprinEngrais).Arrondi(2)
            End Get
        End Property

        Public ReadOnly Property UbeTotalCaprins As Decimal
            <DebuggerStepThrough>
            Get
                ' The total adds goat breeding UBE to fattening UBE. Meat-goat births are not
                ' counted in it.
                Return UbeCaprinsReproducteurs + UbeCaprinsEngraissement
            End Get
        End Property

        Public ReadOnly Property TotalReproducteurs As Decimal
            <DebuggerStepThrough>
            Get
                ' The total adds the four breeding categories, dairy and meat, sheep and goats.
                Return OvinsLaitReproducteurs + OvinsViandeReproducteurs + CaprinsLaitReproducteurs + CaprinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property TotalNesAnneePassee As Decimal
            <DebuggerStepThrough>
            Get
                ' The total adds the four birth categories of the previous year.
                Return OvinsLaitNesAnneePassee + OvinsViandeNesAnneePassee + CaprinsLaitNesAnneePassee + CaprinsViandeNesAnneePassee
            End Get
        End Property

        Public ReadOnly Property TotalEngraissement As Decimal
            <DebuggerStepThrough>
            Get
                ' The total adds fattened sheep and goats of the previous year.
                Return OvinsEngraissesAnneePassee + CaprinsEngraissesAnneePassee
            End Get
        End Property

        Public ReadOnly Property UbeTotalReproducteurs As Decimal
            <DebuggerStepThrough>
            Get
                ' The total adds sheep and goat breeding UBE.
                Return UbeOvinsReproducteurs + UbeCaprinsReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeTotalEngraissement As Decimal
            <DebuggerStepThrough>
            Get
                ' The total adds sheep and goat fattening UBE.
                Return UbeOvinsEngraissement + UbeCaprinsEngraissement
            End Get
        End Property

        ''' <summary>
        ''' Indique le total HT des articles facture pour cette cotisation
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Valeur calculée du total hors taxe des articles de facturation de la cotisation</returns>
        ''' <remarks>
        ''' Le total des articles facturés à la cotisation est calculé à la volée à l'interrogation de la propriété TotalHT
        ''' </remarks>
        Public ReadOnly Property TotalHT As Decimal
            <DebuggerStepThrough>
            Get
                ' The four totals share one computed _TotalComplet. It is computed on first read
                ' and reused until _TotalComplet is cleared again, so changes to the lines do not
                ' show here until then.
                If _TotalComplet Is Nothing Then Calculer()
                Return _TotalComplet.HT
            End Get
        End Property

        ''' <summary>
        ''' Indique le total de TVA des articles facture pour cette cotisation
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Valeur calculée du total de la TVA pour tous les articles de facturation associés à cette cotisation</returns>
        ''' <remarks>
        ''' Le total de TVA pour tous les articles facture de cette cotisation est calculé à la volée à l'interrogation
        ''' de cette propriété TotalTva
        ''' </remarks>
        Public ReadOnly Property TotalTva As Decimal
            <DebuggerStepThrough>
            Get
                ' This reads the same cached _TotalComplet as TotalHT.
                If _TotalComplet Is Nothing Then Calculer()
                Return _TotalComplet.Tva
            End Get
        End Property

        ''' <summary>
        ''' Indique le total TTC des articles facture pour cette cotisation
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Valeur calculée par addition du total hors taxe et du montant de TVA receuilli à l'intérogation
        ''' de cette propriété TotalTVA</returns>
        ''' <remarks>
        ''' Aucune valeur n'est réellement conservée dans la cotisation, la valeur TotalTtc retournée par cette
        ''' propriété est calculée à partir des éléments déjà disponible dans la cotisation.
        ''' Le calcul se résume par la relation TotalTtc = TotalHt + Totaltva
        ''' </remarks>
        Public ReadOnly Property TotalTtc As Decimal
            <DebuggerStepThrough>
            Get
                ' This reads the same cached _TotalComplet as TotalHT.
                If _TotalComplet Is Nothing Then Calculer()
                Return _TotalComplet.Ttc
            End Get
        End Property

        ''' <summary>
        ''' Retourne le nombre d'articles utilisés pour facturer cette cotisation.
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Valeur calculée du nombre d'articles utilisés lors de la facturation de cette cotisation</returns>
        ''' <remarks>
        ''' Le nombre d'articles utilisés à la facturation de cette cotisation est calculé à la volée à l'interrogation
        ''' de la propriété NombreArticles
        ''' </remarks>
        Public ReadOnly Property NombreArticles As Decimal
            <DebuggerStepThrough>
            Get
                ' This reads the same cached _TotalComplet as TotalHT.
                If _TotalComplet Is Nothing Then Calculer()
                Return _TotalComplet.NombreArticles
            End Get
        End Property

        ''' <summary>
        ''' Date de valeur de la cotisation
        ''' </summary>
        ''' <value>Date</value>
        ''' <returns>Date de facturation de l'exercice pour cotisation ou Nothing si la date n'existe pas</returns>
        ''' <remarks>
        ''' Lors du changement de la date de facturation d'une cotisation, cette changement est répercuté sur toutes les articles faisant
        ''' parti de cette cotisation.
        ''' </remarks>
        Public Property DateValeur As DateOnly Implements IFactureEntity.DateValeur
            <DebuggerStepThrough>
            Get
                ' An unset date is held as DateOnly.MinValue. Nothing yields that same value for
                ' this structure, so callers should test against MinValue.
                Return If(_DtValeur = DateOnly.MinValue, Nothing, _DtValeur)
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As DateOnly)
                ' The comparison is made on the incoming value before Nothing is normalised.
                If _DtValeur = value Then Exit Property
                Me.OnPropertyChanging("DateValeur")
                _DtValeur = If(value = DateOnly.MinValue, Nothing, value)
                Me.OnPropertyChanged("DateValeur")
                ' The new date is pushed to the date of every line of the cotisation. When no line
                ' collection is loaded, only the cotisation's own date changes.
                _DicArticlesTous?.UpdateDatePiece(_DtValeur)
            End Set
        End Property

        ''' <summary>
        ''' Indique le mode de calcul utilisé pour a détermination du nombre de bovins à facturer pour cette cotisation
        ''' </summary>
        ''' <value>String contenant le code du mode de calcul utilisé</value>
        ''' <returns>Information sur le mode de calcul du nombre de bovins utilisé pour le calcul de la cotisation</returns>
        ''' <remarks>
        ''' La modification du mode de calcul du nombre de bovin pour la cotisation entraine la maj du nombre de bovins à facturer
        ''' sur TOUTES les articles de facturation associés à cette cotisation.<br/>
        ''' Trois modes de calcul possible :<br/>
        ''' <list type="bullet">
        ''' <item><description><b>Année Précèdente</b> détermine le nombre de bovins écornables de l'année passée à appliquer aux articles de la cotisation</description></item>
        ''' <item><description><b>Présents 1er Juillet Année Courante</b> détermine le nombre de bovins écornables de présents au 1er Juillet de l'année courante</description></item>
        ''' <item><description><b>Saisie Ecornable </b> permet d'appliquer les mêmes nombre de bovins écornables à toutes les articles de facturation associés à la cotisation</description></item>
        ''' </list>
        ''' </remarks>
        Public Property ModeNombreBovins As String
            <DebuggerStepThrough>
            Get
                Return _ModeNbBovins
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As String)
                ' The shared Equals treats Nothing and an empty string as different. Switching
                ' between the two still raises events and refreshes the lines.
                If Equals(_ModeNbBovins, value) Then Exit Property
                Me.OnPropertyChanging("ModeNombreBovins")
                _ModeNbBovins = value
                Me.OnPropertyChanged("ModeNombreBovins")
                ' The counting mode drives every LB and SQ line, including the solidarity-fund
                ' parts LBC2 and SQC2.
                MajArticleFromCotisation("LB", "LBCL", "LBHC", "LBRE", "LBAS", "LBGD", "LBFD", "LBCS", "LBC2",
                                         "SQ", "SQRE", "SQAS", "SQGD", "SQFD", "SQCS", "SQC2")
            End Set
        End Property

        ''' <summary>
        ''' Indique si une facturation de l'abonnement à la notification électronique doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement à la notification électronique doit être effectuée, False autrement</returns>
        ''' <remarks>
        ''' Cette information n'a pas d'utilité lors du processus de facturation, elle a été introduite dans la V8 pour affinement des
        ''' critère du reporting fiscal de l'année.<br/>
        ''' Elle est obsolète et sera retirée lors de la prochaine version majeur de l'information.
        ''' </remarks>
        <Obsolete("Utiliser EstAbonneNotificationElectronique à partir de la V9 de Lordaren")>
        Public Property AvecAbonnementNotifElectronique As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecAboNotifElec
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecAboNotifElec = value Then Exit Property
                Me.OnPropertyChanging("AvecAbonnementNotifElectronique")
                _AvecAboNotifElec = value
                Me.OnPropertyChanged("AvecAbonnementNotifElectronique")
                ' This obsolete flag still refreshes FIEL. All six subscription flags share that
                ' single line.
                MajArticleFromCotisation("FIEL")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le tiers est abonné au service "Notification électronique bovin".
        ''' Ce service est obligatoire si vous avez un élevage bovin
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement à la notification électronique est effectuée, False autrement</returns>
        ''' <remarks>
        ''' Cette information a été introduite dans la V8 pour affinement des
        ''' critère du reporting fiscal de l'année (devenu un abonnement obligatoire dans le cadre de l'éco-contribution dans le SSA).<br/>
        ''' </remarks>
        Public Property EstAbonneEstElevageBovin As Boolean
            <DebuggerStepThrough>
            Get
                Return _EstAboEstElevageBovin
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _EstAboEstElevageBovin = value Then Exit Property
                Me.OnPropertyChanging("EstAbonneEstElevageBovin")
                _EstAboEstElevageBovin = value
                Me.OnPropertyChanged("EstAbonneEstElevageBovin")
                ' Every subscription flag recomputes the same FIEL line, so the line must read all
                ' of them together.
                MajArticleFromCotisation("FIEL")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le tiers est abonné au service "Notification électronique Ovin Caprin".
        ''' Ce service est obligatoire si vous avez un élevage Ovin Caprin
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement à la notification électronique est effectuée, False autrement</returns>
        ''' <remarks>
        ''' Cette information a été introduite dans la V8 pour affinement des
        ''' critère du reporting fiscal de l'année (devenu un abonnement obligatoire dans le cadre de l'éco-contribution dans le SSA).<br/>
        ''' </remarks>
        Public Property EstAbonneEstElevageOvin As Boolean
            <DebuggerStepThrough>
            Get
                Return _EstAboEstElevageOvin
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _EstAboEstElevageOvin = value Then Exit Property
                Me.OnPropertyChanging("EstAbonneEstElevageOvin")
                _EstAboEstElevageOvin = value
                Me.OnPropertyChanged("EstAbonneEstElevageOvin")
                MajArticleFromCotisation("FIEL")
            End Set
        End Property
        ''' <summary>
        ''' Indique si le tiers est abonné au service "Chambre Numérique par site"
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement est effectuée, False autrement</returns>
        ''' <remarks>
        ''' Cette abonnement est chargé au cotisant à la TAIB
        ''' </remarks>
        Public Property EstAbonneSiteNeutreBovin As Boolean
            <DebuggerStepThrough>
            Get
                Return _EstAboSiteNeutreBovin
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _EstAboSiteNeutreBovin = value Then Exit Property
                Me.OnPropertyChanging("EstAbonneSiteNeutreBovin")
                _EstAboSiteNeutreBovin = value
                Me.OnPropertyChanged("EstAbonneSiteNeutreBovin")
                MajArticleFromCotisation("FIEL")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le tiers est abonné au service "Abonnement Chambre Numerique Ovin"
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement est effectuée, False autrement</returns>
        ''' <remarks>
        ''' Cette abonnement est chargé au cotisant à la TAIO
        ''' </remarks>
        Public Property EstAbonneSiteNeutreOvin As Boolean
            <DebuggerStepThrough>
            Get
                Return _EstAboSiteNeutreOvin
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _EstAboSiteNeutreOvin = value Then Exit Property
                Me.OnPropertyChanging("EstAbonneSiteNeutreOvin")
                _EstAboSiteNeutreOvin = value
                Me.OnPropertyChanged("EstAbonneSiteNeutreOvin")
                MajArticleFromCotisation("FIEL")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le tiers est abonné au service "Ftp"
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement est effectuée, False autrement</returns>
        Public Property EstAbonneFtp As Boolean
            <DebuggerStepThrough>
            Get
                Return _EstAboFTP
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _EstAboFTP = value Then Exit Property
                Me.OnPropertyChanging("EstAbonneFtp")
                _EstAboFTP = value
                Me.OnPropertyChanged("EstAbonneFtp")
                MajArticleFromCotisation("FIEL")
            End Set
        End Property

        ''' <summary>
        ''' Indique si une facturation de l'abonnement au Cahier de Pâturage Bovin doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si l'abonnement au Cahier de Pâturage Bovin doit être effectué, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer l'abonnement au Cahier de Pâturage Bovin est répercuté sur toutes les articles de facturation
        ''' de l'articles FICP associés à cette cotisation.
        ''' </remarks>
        Public Property AvecAbonnementCpb As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecAboCPB
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecAboCPB = value Then Exit Property
                Me.OnPropertyChanging("AvecAbonnementCpb")
                _AvecAboCPB = value
                Me.OnPropertyChanged("AvecAbonnementCpb")
                MajArticleFromCotisation("FICP")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation des veaux présents à la facturation doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation des veaux présents à la facturation doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Cette information est répercutée sur tous les articles VXCP qui sont associés à cette cotisation
        ''' </remarks>
        Public Property AvecFactVeauxCPB As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactVeauxCpb
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactVeauxCpb = value Then Exit Property
                Me.OnPropertyChanging("AvecFactVeauxCPB")
                _AvecFactVeauxCpb = value
                Me.OnPropertyChanged("AvecFactVeauxCPB")
                ' The flag and NombreVeauxCPB both drive the single VXCP line.
                MajArticleFromCotisation("VXCP")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de veaux présents à facturer pour le Cahier de Pâturage Bovin
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Valeur du nombre de veaux deja présents pour la facturation du Cahier de Pâturage Bovin</returns>
        ''' <remarks>
        ''' Le nombre de veaux présents a la facturation à facturer est répercuté sur tous les articles de facturation VXCP
        ''' associés à la cotisation
        ''' </remarks>
        Public Property NombreVeauxCPB As Integer
            <DebuggerStepThrough>
            Get
                Return _NbVeauxCpb
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbVeauxCpb, value) Then Exit Property
                Me.OnPropertyChanging("NombreVeauxCPB")
                _NbVeauxCpb = value
                Me.OnPropertyChanged("NombreVeauxCPB")
                MajArticleFromCotisation("VXCP")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation des documents de circulation OvinCaprin est à effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation des documents circulation doit être réalisée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer les documents de circulation OvinCaprin est répercuté sur tous les articles DOOC de la cotisation
        ''' </remarks>
        Public Property AvecDocumentCirculationOC As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecDocCircOC
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecDocCircOC = value Then Exit Property
                Me.OnPropertyChanging("AvecDocumentCirculationOC")
                _AvecDocCircOC = value
                Me.OnPropertyChanged("AvecDocumentCirculationOC")
                ' The flag and NombreDocumentCirculationOC both drive the DOOC line.
                MajArticleFromCotisation("DOOC")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de documents de circulation OvinCaprin à facturer
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Valeur du nombre de documents de circulation OvinCaprin à facturer</returns>
        ''' <remarks>
        ''' Le nombre de documents de circulation à facturer est répercuté dans d'article DOOC de la cotisation
        ''' </remarks>
        Public Property NombreDocumentCirculationOC As Integer
            <DebuggerStepThrough>
            Get
                Return _NbDocCircOC
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If _NbDocCircOC = value Then Exit Property
                Me.OnPropertyChanging("NombreDocumentCirculationOC")
                _NbDocCircOC = value
                Me.OnPropertyChanged("NombreDocumentCirculationOC")
                MajArticleFromCotisation("DOOC")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le forfait d'elevage bovin est effectué
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation du forfait élevage bovin doit être réalisée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer le forfait élevage bovin est répercuté sur l'article FIEB de la cotisation
        ''' </remarks>
        Public Property AvecForfaitElevageBovin As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecForfaitElevageBovin
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecForfaitElevageBovin = value Then Exit Property
                Me.OnPropertyChanging("AvecForfaitElevageBovin")
                _AvecForfaitElevageBovin = value
                Me.OnPropertyChanged("AvecForfaitElevageBovin")
                MajArticleFromCotisation("FIEB")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le forfait d'elevage bovin pour Grand Duc est effectué
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation du forfait élevage bovin Grand Duc doit être réalisée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer distinctement pour le secteur Grand Duc le forfait élevage bovin est répercuté sur l'article FIBG 
        ''' de la cotisation.
        ''' </remarks>
        Public Property AvecForfaitElevageBovinGds As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecForfaitElevageBovinGDS
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecForfaitElevageBovinGDS = value Then Exit Property
                Me.OnPropertyChanging("AvecForfaitElevageBovinGds")
                _AvecForfaitElevageBovinGDS = value
                Me.OnPropertyChanged("AvecForfaitElevageBovinGds")
                MajArticleFromCotisation("FIBG")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le forfait d'elevage volaille est effectué
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation du forfait élevage volaille doit être réalisée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer le forfait élevage volaille est répercuté sur l'article FIVO de la cotisation
        ''' </remarks>
        Public Property AvecForfaitElevageVolaille As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecForfaitElevageVolaille
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecForfaitElevageVolaille = value Then Exit Property
                Me.OnPropertyChanging("AvecForfaitElevageVolaille")
                _AvecForfaitElevageVolaille = value
                Me.OnPropertyChanged("AvecForfaitElevageVolaille")
                MajArticleFromCotisation("FIVO")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la Cotisation Volontaire Obligatoire doit être facturée pour la volaille
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si CVO pour la volaille doit être facturée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer la cotisation volontaire obligatoire pour la volaille est répercuté sur l'article CVOV de la cotisation
        ''' </remarks>
        Public Property AvecCvoVolaille As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecCvoVolaille
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecCvoVolaille = value Then Exit Property
                Me.OnPropertyChanging("AvecCvoVolaille")
                _AvecCvoVolaille = value
                Me.OnPropertyChanged("AvecCvoVolaille")
                MajArticleFromCotisation("CVOV")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la cotisation de la caisse des coups durs doit être facturée pour la volaille
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si cotisation de la caise des coups durs doit être facturée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer la cotisation de la caisse des coups durs pour la volaille est répercuté sur l'article CDVO de la cotisation
        ''' </remarks>
        Public Property AvecCaisseCoupDurVolaille As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecCaisseCoupDurVolaille
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecCaisseCoupDurVolaille = value Then Exit Property
                Me.OnPropertyChanging("AvecCaisseCoupDurVolaille")
                _AvecCaisseCoupDurVolaille = value
                Me.OnPropertyChanged("AvecCaisseCoupDurVolaille")
                MajArticleFromCotisation("CDVO")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de caisses utilisée pour le calcul de la cotisation Caisse de coup durs
        ''' </summary>
        ''' <value>Decimal</value>
        ''' <returns>Valeur du nombre de caisses de la cotisation caisse de coups durs</returns>
        ''' <remarks>
        ''' Le nombre de caisses de la cotisation coup durs peut être saisie par l'utilisateur ou calculée lors de l'importation des cotisation.<br/>
        ''' Le nombre de caise calculé tiens compte des revenus globaux et de la valeur nouvelle ou ancienne de la caisse.
        ''' Le nombre de caise saisie par l'utilisateur permet de s'affranchir des calculs et de fait du revenu global ou de la valeur d'une caisse<br/>
        ''' La facturation de la cotisation de caisse des coups durs volaille peut être effectuée n'importe quand apres avoir déterminé importé la cotisation
        ''' ou saisie le nombre de caisses à facturer avant que le revenu global ne soit déterminé.
        ''' </remarks>
        Public Property NombreCaisseCoupDurVolaille As Decimal
            <DebuggerStepThrough>
            Get
                Return _NbCaisseCoupDurVolaille
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Decimal)
                If _NbCaisseCoupDurVolaille = value Then Exit Property
                Me.OnPropertyChanging("NombreCaisseCoupDurVolaille")
                _NbCaisseCoupDurVolaille = value
                Me.OnPropertyChanged("NombreCaisseCoupDurVolaille")
                ' The flag and the crate count both drive the CDVO line.
                MajArticleFromCotisation("CDVO")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la part caisse de solidarité 2 doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <remarks>
        ''' Le choix est répercuté sur les articles LBC2, FIC2 et SQC2 de la cotisation
        ''' </remarks>
        Public Property AvecPartCaisseSolidarite2 As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecPartCaisseSolidarite2
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecPartCaisseSolidarite2 = value Then Exit Property
                Me.OnPropertyChanging("AvecPartCaisseSolidarite2")
                _AvecPartCaisseSolidarite2 = value
                Me.OnPropertyChanged("AvecPartCaisseSolidarite2")
                ' The choice refreshes all three solidarity-fund 2 lines: LB, FI and SQ.
                MajArticleFromCotisation("LBC2", "FIC2", "SQC2")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la part GDS ASDA recherche doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <remarks>
        ''' Le choix est répercuté sur l'article SQGA de la cotisation
        ''' </remarks>
        Public Property AvecPartGdsAsdaRech As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecPartGdsAsdaRech
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecPartGdsAsdaRech = value Then Exit Property
                Me.OnPropertyChanging("AvecPartGdsAsdaRech")
                _AvecPartGdsAsdaRech = value
                Me.OnPropertyChanged("AvecPartGdsAsdaRech")
                MajArticleFromCotisation("SQGA")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la part FMSE doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <remarks>
        ''' Le choix est répercuté sur l'article SQFM de la cotisation
        ''' </remarks>
        Public Property AvecPartFmse As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecPartFMSE
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecPartFMSE = value Then Exit Property
                Me.OnPropertyChanging("AvecPartFmse")
                _AvecPartFMSE = value
                Me.OnPropertyChanged("AvecPartFmse")
                MajArticleFromCotisation("SQFM")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la part caisse des coups durs doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <remarks>
        ''' Le choix est répercuté sur l'article SQCD de la cotisation
        ''' </remarks>
        Public Property AvecPartCaisseCoupDur As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecPartCaisseCoupDur
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecPartCaisseCoupDur = value Then Exit Property
                Me.OnPropertyChanging("AvecPartCaisseCoupDur")
                _AvecPartCaisseCoupDur = value
                Me.OnPropertyChanged("AvecPartCaisseCoupDur")
                MajArticleFromCotisation("SQCD")
            End Set
        End Property

        ''' <summary>
        ''' Indique si le forfait d'elevage pour grand duc ovin caprin est effectué
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True pour facturer le forfait d'elevage grand duc ovin caprin, False autrement</returns>
        ''' <remarks>
        ''' Le choix de facturer le forfait elevage pour le secteur Grand Duc ovin caprin est répercuté sur l'article FIOG 
        ''' de la cotisation.
        ''' </remarks>
        Public Property AvecForfaitElevageGdsOC As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecForfaitElevageOcGds
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecForfaitElevageOcGds = value Then Exit Property
                Me.OnPropertyChanging(NameOf(AvecForfaitElevageGdsOC))
                _AvecForfaitElevageOcGds = value
                Me.OnPropertyChanged(NameOf(AvecForfaitElevageGdsOC))
                MajArticleFromCotisation("FIOG")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la part Grand Duc ovin caprin doit être éffectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la part GD doit être facturée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer la part Grand Duc pour Ovin Caprin est répercuté sur l'article OCGD de la cotisation
        ''' </remarks>
        Public Property AvecPartGdsOC As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecPartGdsOC
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecPartGdsOC = value Then Exit Property
                Me.OnPropertyChanging("AvecPartGdsOC")
                _AvecPartGdsOC = value
                Me.OnPropertyChanged("AvecPartGdsOC")
                MajArticleFromCotisation("OCGD")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la part FMSE Ovin Caprin doit être éffectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la part FMSE doit être facturée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturer la part FMSE pour Ovin Caprin est répercuté sur l'article OCFM de la cotisation
        ''' </remarks>
        Public Property AvecPartFmseOC As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecPartFmseOC
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecPartFmseOC = value Then Exit Property
                Me.OnPropertyChanging("AvecPartFmseOC")
                _AvecPartFmseOC = value
                Me.OnPropertyChanged("AvecPartFmseOC")
                MajArticleFromCotisation("OCFM")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la CVO pour les Ovin Caprins doit être réalisée selon le nouveau forfait à 2€
        ''' </summary>
        ''' <value>Booleen</value>
        ''' <returns>True pour facturer selon le nouveau forfait, False pour facturer selon le mode à la tete (sous conditions)</returns>
        ''' <remarks>
        ''' A partir de l'année 2020 le mode de calcul de la CVO ovin caprin est remplacé par un forfait de 2 €, les nouvelles entreprises
        ''' n'ont pas le mode à la tete.<br/>
        ''' Le choix de facturer la Cotisation Volontaire Obligatoire selon le nouveau forfait est répercuté sur l'article de <b>FIOF</b>
        ''' </remarks>
        Public Property AvecNewForfaitCvoOC As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecNewForfaitCvoOC
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecNewForfaitCvoOC = value Then Exit Property
                ' SansNewForfaitCvoOC is the negation of this flag, so both are announced
                ' together.
                Me.OnPropertyChanging("AvecNewForfaitCvoOC", "SansNewForfaitCvoOC")
                _AvecNewForfaitCvoOC = value
                Me.OnPropertyChanged("AvecNewForfaitCvoOC", "SansNewForfaitCvoOC")
                MajArticleFromCotisation("FIOF")
            End Set
        End Property

        ''' <summary>
        ''' Indique si la facturation de la cotisation sous le mode de calcul à la tete doit être calculée
        ''' </summary>
        ''' <value>Booleen</value>
        ''' <returns>True pour facturer la cotisation sous la forme à la tete, False pour facturer sous le nouveau forfait</returns>
        ''' <remarks>
        ''' La facturation de la cotisation volontaire obligatoire selon le mode à la tete est actuellement réservé aux reproducteurs
        ''' déjà connu des anciennes versions de Lordaren.<br/>
        ''' A partir de 2020 cette cotisation est remplacée par une cotisation à 2€ appelée le <b>Forfait</b>.
        ''' </remarks>
        Public ReadOnly Property SansNewForfaitCvoOC As Boolean
            <DebuggerStepThrough>
            Get
                ' This property always holds the opposite of AvecNewForfaitCvoOC and has no
                ' storage of its own.
                Return Not AvecNewForfaitCvoOC
            End Get
        End Property

        ''' <summary>
        ''' Indique si une facturation des boucles à N10 doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation de boucles N10 doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturation des boucles N10 répercute tous les articles de facturation des boucles N10
        ''' </remarks>
        Public Property AvecFactBouclesN10 As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactBouclesN10
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactBouclesN10 = value Then Exit Property
                Me.OnPropertyChanging("AvecFactBouclesN10")
                _AvecFactBouclesN10 = value
                Me.OnPropertyChanged("AvecFactBouclesN10")
                ' The flag refreshes BN10, N10H and N10F but not BNAI. Only the HDX and FDX counts
                ' touch the birth-tag line.
                MajArticleFromCotisation("BN10", "N10H", "N10F")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles N10 a facturer pour cette cotisation
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles N10 à facturer</returns>
        ''' <remarks>
        ''' Le nombre de boucles N10 est la somme des boucles N10 HDX et FDX.
        ''' </remarks>
        Public ReadOnly Property NombreBouclesN10 As Integer
            <DebuggerStepThrough>
            Get
                ' For example, 3 HDX plus 5 FDX gives 8 N10 tags.
                Return NombreBouclesN10Fdx + NombreBouclesN10Hdx
            End Get
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles N10 HDX à facturer
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles N10 HDX à facturer</returns>
        ''' <remarks>
        ''' La modification du nombre de boucles N10 HDX à facturer pour la cotisation entraine la maj du nombre de boucles N10 à facturer
        ''' sur tous les articles de facturation de boucles N10 HDX associés à cette cotisation.
        ''' </remarks>
        Public Property NombreBouclesN10Hdx As Integer
            <DebuggerStepThrough>
            Get
                Return _NbBouclesN10HDX
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbBouclesN10HDX, value) Then Exit Property
                ' NombreBouclesNaissanceBovins is N98 plus N10 and N10 includes HDX, so all three
                ' names change with this count.
                Me.OnPropertyChanging("NombreBouclesN10Hdx", "NombreBouclesN10", "NombreBouclesNaissanceBovins")
                _NbBouclesN10HDX = value
                Me.OnPropertyChanged("NombreBouclesN10Hdx", "NombreBouclesN10", "NombreBouclesNaissanceBovins")
                ' The count feeds the N10 total, its HDX line and the birth-tag line BNAI.
                MajArticleFromCotisation("BN10", "N10H", "BNAI")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles N10 FDX à facturer
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles N10 FDX à facturer</returns>
        ''' <remarks>
        ''' La modification du nombre de boucles N10 FDX à facturer pour la cotisation entraine la maj du nombre de boucles N10 à facturer
        ''' sur tous les articles de facturation de boucles N10 FDX associés à cette cotisation.
        ''' </remarks>
        Public Property NombreBouclesN10Fdx As Integer
            <DebuggerStepThrough>
            Get
                Return _NbBouclesN10FDX
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbBouclesN10FDX, value) Then Exit Property
                ' This follows the same chain as the HDX count: FDX, then N10, then the birth
                ' tags.
                Me.OnPropertyChanging("NombreBouclesN10Fdx", "NombreBouclesN10", "NombreBouclesNaissanceBovins")
                _NbBouclesN10FDX = value
                Me.OnPropertyChanged("NombreBouclesN10Fdx", "NombreBouclesN10", "NombreBouclesNaissanceBovins")
                ' This refreshes the FDX line instead of the HDX one.
                MajArticleFromCotisation("BN10", "N10F", "BNAI")
            End Set
        End Property

        ''' <summary>
        ''' Indique si une facturation des boucles à RFID Elecrtonique doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation de boucles R2E doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturation des boucles R2E est répercuté sur les articles BR2E, R2EH et R2EF de la cotisation.
        ''' </remarks>
        Public Property AvecFactBouclesR2Elec As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactBouclesR2Elec
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactBouclesR2Elec = value Then Exit Property
                Me.OnPropertyChanging(NameOf(AvecFactBouclesR2Elec))
                _AvecFactBouclesR2Elec = value
                Me.OnPropertyChanged(NameOf(AvecFactBouclesR2Elec))
                ' The flag refreshes the overall, HDX and FDX electronic R2 lines, but not BREB.
                MajArticleFromCotisation("BR2E", "R2EH", "R2EF")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles R2 Elecctronique à facturer pour cette cotisation
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles R2E à facturer</returns>
        ''' <remarks>
        ''' Le nombre de boucles R2E est la somme des boucles R2E HDX et FDX.
        ''' </remarks>
        Public ReadOnly Property NombreBouclesR2Elec As Integer
            <DebuggerStepThrough>
            Get
                ' For example, 2 HDX plus 4 FDX gives 6 electronic R2 tags.
                Return Me.NombreBouclesR2Fdx + Me.NombreBouclesR2Hdx
            End Get
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles R2 Elecctronique HDX à facturer
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles R2E HDX à facturer</returns>
        ''' <remarks>
        ''' La modification du nombre de boucles R2E à facturer pour la cotisation entraine la maj du nombre de boucles R2 à facturer
        ''' sur tous les articles de facturation de boucle R2E associés à cette cotisation.
        ''' </remarks>
        Public Property NombreBouclesR2Hdx As Integer
            <DebuggerStepThrough>
            Get
                Return _NbBouclesR2HDX
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbBouclesR2HDX, value) Then Exit Property
                ' NombreBouclesR2 is the conventional count plus the electronic count. Each
                ' electronic count therefore changes both totals.
                Me.OnPropertyChanging("NombreBouclesR2Hdx", "NombreBouclesR2Elec", "NombreBouclesR2")
                _NbBouclesR2HDX = value
                Me.OnPropertyChanged("NombreBouclesR2Hdx", "NombreBouclesR2Elec", "NombreBouclesR2")
                ' BREB is refreshed because it depends on the overall R2 total.
                MajArticleFromCotisation("BR2E", "R2EH", "BREB")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles R2 Elecctronique FDX à facturer
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles R2E FDX à facturer</returns>
        ''' <remarks>
        ''' La modification du nombre de boucles R2E à facturer pour la cotisation entraine la maj du nombre de boucles R2 à facturer
        ''' sur tous les articles de facturation de boucle R2E associés à cette cotisation.
        ''' </remarks>
        Public Property NombreBouclesR2Fdx As Integer
            <DebuggerStepThrough>
            Get
                Return _NbBouclesR2FDX
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbBouclesR2FDX, value) Then Exit Property
                Me.OnPropertyChanging("NombreBouclesR2Fdx", "NombreBouclesR2Elec", "NombreBouclesR2")
                _NbBouclesR2FDX = value
                Me.OnPropertyChanged("NombreBouclesR2Fdx", "NombreBouclesR2Elec", "NombreBouclesR2")
                ' This follows the same chain as the HDX count, using the FDX line R2EF.
                MajArticleFromCotisation("BR2E", "R2EF", "BREB")
            End Set
        End Property

        Public Property AvecFactMouvements As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactMouvements
            End Get
            <DebuggerStepThrough>
            Set(value As Boolean)
                If _AvecFactMouvements = value Then Exit Property
                Me.OnPropertyChanging(NameOf(AvecFactMouvements))
                _AvecFactMouvements = value
                Me.OnPropertyChanged(NameOf(AvecFactMouvements))
                ' This flag drives only the SMVT line.
                MajArticleFromCotisation("SMVT")
            End Set
        End Property

        ''' <summary>
        ''' Indique la date de paiement de l'abonnement notification électronique bovin à partir de laquelle
        ''' acceptée.
        ''' </summary>
        ''' <value>Date</value>
        ''' <returns>Date à partir de laquelle les abonnements à la notification électronique sont acceptées</returns>
        ''' <remarks>
        ''' L'abonnement est accepté à partir du jour suivant le paiement.<br/>
        ''' Le paiement effectué doit impérativement être supérieur ou égal 
        ''' est accepte à partir du jour suivant et
        ''' N'est réputée que sur facturation cotisation bovine
        ''' </remarks>
        <Obsolete("Utiliser facture.DateMinGenerationAltaresNotifElecBovin à partir de la V9 de Lordaren")>
        Public Property DateMinimumAboNotifBovin As DateOnly
            <DebuggerStepThrough>
            Get
                Return _DtMinAboNotifBovin
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As DateOnly)
                ' This date only raises notifications and refreshes no invoice line.
                If _DtMinAboNotifBovin = value Then Exit Property
                Me.OnPropertyChanging("DateMinimumAboNotifBovin")
                _DtMinAboNotifBovin = value
                Me.OnPropertyChanged("DateMinimumAboNotifBovin")
            End Set
        End Property

        ''' <summary>
        ''' Indique si une facturation des boucles de N10 ou N98 des boucles de naissance doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation des boucles naissances bovin doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturation des boucles de naissance bovin répercute tous les articles de facturation des boucles
        ''' de naissance de bovin (N10 ou N98)
        ''' </remarks>
        Public Property AvecFactBouclesNaissanceBovins As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactBouclesNaisBov
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactBouclesNaisBov = value Then Exit Property
                Me.OnPropertyChanging("AvecFactBouclesNaissanceBovins")
                _AvecFactBouclesNaisBov = value
                Me.OnPropertyChanged("AvecFactBouclesNaissanceBovins")
                MajArticleFromCotisation("BNAI")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles de naissance bovin à facturer pour cette cotisation
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles de naissance bovin à facturer</returns>
        ''' <remarks>
        ''' Le nombre de boucles de naissance bovin est la somme des boucles N98 et N10.
        ''' </remarks>
        Public ReadOnly Property NombreBouclesNaissanceBovins As Integer
            <DebuggerStepThrough>
            Get
                ' This equals N98 plus N10 HDX plus N10 FDX. For example, 10 + 3 + 5 gives 18.
                Return NombreBouclesN98 + NombreBouclesN10
            End Get
        End Property

        ''' <summary>
        ''' Indique si une prestation de facturation des boucles R2 doit être éffectuée dans cette cotisation
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation boucles R2 doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturation des boucles R2 répercute tous les articles de facturation des boucles R2.
        ''' </remarks>
        Public Property AvecFactBouclesR2 As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactBouclesR2
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactBouclesR2 = value Then Exit Property
                Me.OnPropertyChanging("AvecFactBouclesR2")
                _AvecFactBouclesR2 = value
                Me.OnPropertyChanged("AvecFactBouclesR2")
                MajArticleFromCotisation("BREB")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles R2 à facturer pour cette cotisation
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>La nombre de boucles R2 à facturer</returns>
        ''' <remarks>
        ''' Le nombre de boucles R2 est la somme des boucles R2 conventionnelles et électroniques.
        ''' </remarks>
        Public ReadOnly Property NombreBouclesR2 As Integer
            <DebuggerStepThrough>
            Get
                ' For example, 7 conventional plus 6 electronic gives 13 R2 tags.
                Return NombreBouclesR2Conv + NombreBouclesR2Elec
            End Get
        End Property

        ''' <summary>
        ''' Indique si une prestation de facturation des boucles de N98 des boucles de naissance doit être effectuée
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation des boucles N98 doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturation des boucles N98 répercute tous les articles de facturation des boucles de N98
        ''' </remarks>
        Public Property AvecFactBouclesN98 As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactBouclesN98
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactBouclesN98 = value Then Exit Property
                Me.OnPropertyChanging("AvecFactBouclesN98")
                _AvecFactBouclesN98 = value
                Me.OnPropertyChanged("AvecFactBouclesN98")
                MajArticleFromCotisation("BN98")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles N98 à facturer pour cette cotisation
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles N98 à facturer</returns>
        ''' <remarks>
        ''' La modification du nombre de boucles N98 à facturer pour la cotisation entraine la maj du nombre de boucles N98 à facturer
        ''' sur la totalité des articles de facturation de boucle N98 associés à cette cotisation.
        ''' </remarks>
        Public Property NombreBouclesN98 As Integer
            <DebuggerStepThrough>
            Get
                Return _NbBouclesN98
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbBouclesN98, value) Then Exit Property
                ' The birth-tag total includes N98, so it is announced with it.
                Me.OnPropertyChanging("NombreBouclesN98", "NombreBouclesNaissanceBovins")
                _NbBouclesN98 = value
                Me.OnPropertyChanged("NombreBouclesN98", "NombreBouclesNaissanceBovins")
                ' The count refreshes its own N98 line and the combined birth-tag line BNAI.
                MajArticleFromCotisation("BN98", "BNAI")
            End Set
        End Property

        ''' <summary>
        ''' Indique si une prestation de facturation des boucles R2 conventionnelles doit être éffectuée dans cette cotisation
        ''' </summary>
        ''' <value>Boolean</value>
        ''' <returns>True si la facturation boucles R2C doit être effectuée, False si non</returns>
        ''' <remarks>
        ''' Le choix de facturation des boucles R2 conventionnelles répercute l'article de facturation des boucles BR2C.
        ''' </remarks>
        Public Property AvecFactBouclesR2Conv As Boolean
            <DebuggerStepThrough>
            Get
                Return _AvecFactBouclesR2Conv
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                If _AvecFactBouclesR2Conv = value Then Exit Property
                Me.OnPropertyChanging("AvecFactBouclesR2Conv")
                _AvecFactBouclesR2Conv = value
                Me.OnPropertyChanged("AvecFactBouclesR2Conv")
                MajArticleFromCotisation("BR2C")
            End Set
        End Property

        ''' <summary>
        ''' Indique le nombre de boucles R2 conventionnel à facturer pour cette cotisation
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le nombre de boucles R2 conventionelle à facturer</returns>
        ''' <remarks>
        ''' La modification du nombre de boucles R2 conventionnelles à facturer pour la cotisation entraine la maj du nombre de boucles R2C à facturer
        ''' sur la totalité des articles de facturation de boucle R2C associés à cette cotisation.
        ''' </remarks>
        Public Property NombreBouclesR2Conv As Integer
            <DebuggerStepThrough>
            Get
                Return _NbBouclesR2Conv
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If Equals(_NbBouclesR2Conv, value) Then Exit Property
                ' NombreBouclesR2 includes the conventional count and is announced with it.
                Me.OnPropertyChanging("NombreBouclesR2Conv", "NombreBouclesR2")
                _NbBouclesR2Conv = value
                Me.OnPropertyChanged("NombreBouclesR2Conv", "NombreBouclesR2")
                ' The count refreshes BR2C and the overall R2 line BREB.
                MajArticleFromCotisation("BR2C", "BREB")
            End Set
        End Property

        ''' <summary>
        ''' Indique le code de la cotisation sur laquelle cette cotisation est transférée dans le système ATM
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Le code de la cotisation ATM pour le transfert de la dette CVO</returns>
        ''' <remarks>
        ''' Se champ permet de connaitre la cotisation ATM sur laquelle elle a été transférée lors de la génération des
        ''' bordereaux de transfert de dette (BTD).<br/>
        ''' Le transfert de la dette CVO dans le système ATM ne peut s'effectuer que si la cotisation ATM existe, si elle 
        ''' n'existe pas la dette est retournée au FAL.<br/>
        ''' La dette des éleveurs effectue l'objet d'un transfert dans le système ATM uniquement si par la présence du code
        ''' de la cotisation ATM.
        ''' </remarks>
        Public Property CodeCotisationTransfertAtm As Integer
            <DebuggerStepThrough>
            Get
                Return _CdComplCotisTrfAtm
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Integer)
                If _CdComplCotisTrfAtm = value Then Exit Property
                ' HasDetteCvoTransfereAtm depends on this code and is announced with it.
                Me.OnPropertyChanging("CodeCotisationTransfertAtm",
                                      "HasDetteCvoTransfereAtm")
                _CdComplCotisTrfAtm = value
                Me.OnPropertyChanged("CodeCotisationTransfertAtm",
                                     "HasDetteCvoTransfereAtm")
            End Set
        End Property

        ''' <summary>
        ''' Indique la cotisation ATM sur laquelle cette cotisation est transférée dans le système ATM
        ''' </summary>
        ''' <value>Cotisation</value>
        ''' <returns>La cotisation ATM pour le transfert de la dette CVO</returns>
        ''' <remarks>
        ''' Se champ permet de connaitre la cotisation ATM sur laquelle elle a été transférée lors de la génération des
        ''' bordereaux de transfert de dette (BTD).<br/>
        ''' Le transfert de la dette CVO dans le système ATM ne peut s'effectuer que si la cotisation ATM existe, si elle 
        ''' n'existe pas la dette est retournée au FAL.<br/>
        ''' La dette des éleveurs effectue l'objet d'un transfert dans le système ATM uniquement si par la présence du code
        ''' de la cotisation ATM.
        ''' </remarks>
        Public ReadOnly Property CotisationTransfertAtm As Cotisation
            <DebuggerStepThrough>
            Get
                ' The related cotisation is resolved through LoadRelatedCotisationTrfATM before
                ' every read of the field.
                LoadRelatedCotisationTrfATM()
                Return _CotisationTrfATM
            End Get
        End Property

        ''' <summary>
        ''' Indique l'organisme responsable de la prestation de facturation
        ''' </summary>
        ''' <value></value>
        ''' <returns>Retourne l'objet organisme auquel est rattaché le code rentré par l'utilisateur</returns>
        ''' <remarks>La valeur du code de prestation DOIT systématiquement être codé sur 3 caractères.
        ''' Si la valeur existe elle peut être récupéré par l'objet <see>Organisme</see> retourné par cette propriété</remarks>
        ''' <seealso cref="Lordaren.InterServices.Objets.Organisme"></seealso>
        Public ReadOnly Property OrganismePrestation As Organisme
            <DebuggerStepThrough>
            Get
                ' This gives Nothing when the code is empty or unknown. Each read makes two
                ' lookups and builds no cached value.
                Return If(Not (Organisme.OrganismeExists(_CdOrganismePrest)), Nothing, Organisme.GetOrganisme(_CdOrganismePrest))
            End Get
        End Property

        ''' <summary>
        ''' Indique l'organisme responsable de la prestation de facturation
        ''' </summary>
        ''' <value></value>
        ''' <returns>Le code de l'organisme de prestation</returns>
        ''' <remarks>
        ''' La valeur du code de prestation DOIT systématiquement être codé sur 3 caractères.<br/>
        ''' Si la valeur existe elle peut être récupéré par l'objet Organisme retourné par cette propriété
        ''' </remarks>
        ''' <seealso cref="Lordaren.InterServices.Objets.Organisme.GetOrganisme(String)"></seealso>
        ''' <seealso cref="Lordaren.InterServices.Objets.Organisme.OrganismeExists(String)"></seealso>
        Public Property CodeOrganismePrestation As String
            <DebuggerStepThrough>
            Get
                Return _CdOrganismePrest
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As String)
                ' A non-empty code that is not a known Organisme is replaced by an empty string.
                ' The field then holds only an empty value or a code that existed when it was set.
                If Not (String.IsNullOrEmpty(value)) And Not (Organisme.OrganismeExists(value)) Then
                    value = String.Empty
                End If
                ' The comparison runs after normalisation. Assigning an unknown code while the
                ' field is already empty raises no events.
                If Equals(_CdOrganismePrest, value) Then Exit Property
                ' OrganismePrestation is derived from the code, so both names are announced
                ' together.
                Me.OnPropertyChanging("OrganismePrestation", "CodeOrganismePrestation")
                _CdOrganismePrest = value
                Me.OnPropertyChanged("OrganismePrestation", "CodeOrganismePrestation")
            End Set
        End Property

        ''' <summary>
        ''' Indique le bordereau de transfert DDA utilisé pour ATM la dette sur l'ancien système ATM
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>ID du bordereau de transfert DDA ATM si il existe sinon ZERO</returns>
        ''' <remarks>
        ''' Permet d'identifier le BTD utilisé lors du transfert de la dette CVO dans le système ATM
        ''' </remarks>
        Public Property CodeBordereauTransDetteAtm As Integer Implements IElementTransfertDetteAtm.CodeBordereauAtm
            <DebuggerStepThrough>
            Get
                Return _CdTransfertDetteAtm
            End Get
            <DebuggerStepThrough>
            Set(value As Integer)
                If value = _CdTransfertDetteAtm Then Exit Property
                OnPropertyChanging("CodeBordereauTransDetteAtm")
                _CdTransfertDetteAtm = value
                OnPropertyChanged("CodeBordereauTransDetteAtm")
            End Set
        End Property
        ''' <summary>
        ''' Indique le bordereau de transfert DDA utilisé pour ATM la dette sur l'ancien système ATM
        ''' </summary>
        ''' <value></value>
        ''' <returns>le BTD dans lequel on retrouve la cotisation si il existe</returns>
        Public ReadOnly Property BordereauTransDetteAtm As BordereauTransDetteAtm Implements IElementTransfertDetteAtm.BordereauAtm
            <DebuggerStepThrough>
            Get
                ' The bordereau is resolved through LoadRelatedBordereauTransDetteATM before every
                ' read. Changing CodeBordereauTransDetteAtm announces only the code, not this
                ' property.
                LoadRelatedBordereauTransDetteATM()
                Return _BordereauTransDetteATM
            End Get
        End Property

        ''' <summary>
        ''' Retourne le code barre relatif à la cotisation
        ''' </summary>
        ''' <value>La version du code barre suivant la version choisie dans TypeCotisation</value>
        ''' <remarks>
        ''' La version du code barre est parametrable dans le type de cotisation. Cela permet de faire évoluer le format du
        ''' code barre en cas de necessité existante par exemple lors de l'utilisation de nouveau modele de boucles.
        ''' </remarks>
        Public ReadOnly Property SequenceCodeBarre As String
            <DebuggerStepThrough>
            Get
                ' A new CodeBarreCotisationElements is built from the cotisation on every read.
                ' The text always reflects the current state and the TypeCotisation barcode
                ' version, and nothing is cached.
                Return CodeBarreCotisationHelper.BuildSequenceCodeBarre(New CodeBarreCotisationElements(Me))
            End Get
        End Property

        ''' <summary>
        ''' Retourne le code barre relatif à la cotisation sous la forme Code 128.
        ''' </summary>
        ''' <remarks>
        ''' La version du code barre est parametrable dans le type de cotisation. Cela permet de faire évoluer le format du<br/>
        ''' code barre en cas de necessité existante par exemple lors de l'utilisation de nouveau modele de boucles.
        ''' </remarks>
        Public ReadOnly Property SequenceCodeBarrePourImpression As String
            <DebuggerStepThrough>
            Get
                ' This is the Code 128 printable form of SequenceCodeBarre and is recomputed on
                ' each read.
                Return GallaTor.Common.CodeBarre.ChaineVersCodeBarre128(SequenceCodeBarre)
            End Get
        End Property

        Public Property ModeSpecial As Boolean
            <DebuggerStepThrough>
            Get
                Return _ModeSpecial
            End Get
            <DebuggerStepThrough>
            Set(ByVal value As Boolean)
                ' Unlike the other options, this setter has no change test, raises no notification
                ' and refreshes no line.
                _ModeSpecial = value
            End Set
        End Property

        Public ReadOnly Property BilanCvo As BilanCvoCotisation
            <DebuggerStepThrough>
            Get
                ' The CVO summary is loaded through LoadRelatedBilanCvo before being returned.
                LoadRelatedBilanCvo(False)
                Return _BilanCvo
            End Get
        End Property

#End Region

#Region "Propriétés issues du TypeCotisation"

        Public ReadOnly Property TypeCotisation As TypeCotisation
            <DebuggerStepThrough>
            Get
                ' The type is looked up by code on every access and may be Nothing. The properties
                ' below guard for that case.
                Return TypeCotisation.GetTypeCotisation(_CdTypeCotisation)
            End Get
        End Property

        Public ReadOnly Property CodeModeSelection As String
            <DebuggerStepThrough>
            Get
                ' The lookup is kept in a local so it runs once per read, and the test and the use
                ' see the same object.
                Dim typeCotis As TypeCotisation = Me.TypeCotisation
                If typeCotis IsNot Nothing Then Return typeCotis.CodeModeSelection
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property CodeEspece As String
            <DebuggerStepThrough>
            Get
                Dim typeCotis As TypeCotisation = Me.TypeCotisation
                If typeCotis IsNot Nothing Then Return typeCotis.CodeEspece
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property CodeSousTypeCotisation As String
            <DebuggerStepThrough>
            Get
                Dim typeCotis As TypeCotisation = Me.TypeCotisation
                If typeCotis IsNot Nothing Then Return typeCotis.CodeSousTypeCotisation
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property LibelleTypeCotisation As String
            <DebuggerStepThrough>
            Get
                Dim typeCotis As TypeCotisation = Me.TypeCotisation
                If typeCotis IsNot Nothing Then Return typeCotis.Libelle
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property CodeBarreVersion As CodeBarreCotisationVersion
            <DebuggerStepThrough>
            Get
                Dim typeCotis As TypeCotisation = Me.TypeCotisation
                If typeCotis IsNot Nothing Then Return typeCotis.CodeBarreVersion
                ' An unknown type gives NonDefini rather than failing.
                Return CodeBarreCotisationVersion.NonDefini
            End Get
        End Property

        Public ReadOnly Property AvecArticleFacultatif As Boolean
            <DebuggerStepThrough>
            Get
                Dim typeCotis As TypeCotisation = Me.TypeCotisation
                ' An unknown type means no optional lines.
                Return typeCotis IsNot Nothing AndAlso typeCotis.AvecArticleFacultatif
            End Get
        End Property


#End Region

    End Class

End Namespace
