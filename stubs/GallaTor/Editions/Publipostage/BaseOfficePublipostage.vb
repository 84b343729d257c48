' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
' Word (Office interop) is a host program that is not rebuilt: the mail merge fills the letter model's
' fields (ModeleLettre) with each element's values and prints the merged letters through the printer
' path of the reports (LettresPubliposteesEtat).

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Common engine of the mail merges: the letter model (CodeModele), the elements and their selection,
    ''' the searches' results (mass, reminders, answers awaited), printing and the edit history.
    ''' </summary>
    Public MustInherit Class BaseOfficePublipostage(Of TEntity As GallaTor.Objets.Core.BaseEntity)
        Implements IBasePublipostage

        Public Event EditMasseLoaded As EventHandler Implements IBasePublipostage.EditMasseLoaded
        Public Event NoMasseData As EventHandler Implements IBasePublipostage.NoMasseData
        Public Event RelanceDataLoaded As EventHandler Implements IBasePublipostage.RelanceDataLoaded
        Public Event NoRelanceData As EventHandler Implements IBasePublipostage.NoRelanceData
        Public Event ReponseDataLoaded As EventHandler Implements IBasePublipostage.ReponseDataLoaded
        Public Event NoReponseData As EventHandler Implements IBasePublipostage.NoReponseData

        Private ReadOnly _Items As New PublipostageElementCollection()
        Private ReadOnly _AttenteReponseItems As New PublipostageElementCollection()
        Private ReadOnly _RelanceItems As New PublipostageElementCollection()
        Private _Modele As ModeleLettre

        Protected Sub New()
        End Sub

#Region "Modèle"
        ''' <summary>Code of the letter model (see InternalCodeModele).</summary>
        Public ReadOnly Property CodeModele As Integer Implements IBasePublipostage.CodeModele
            Get
                Return InternalCodeModele
            End Get
        End Property

        ''' <summary>Code (number) of the letter model; the concrete mail merge gives it (default 0: not defined).</summary>
        Protected Overridable ReadOnly Property InternalCodeModele As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' File of the letter model: by default Modeles/{CodeModele}.txt beside the application (else
        ''' Modeles/{name of the concrete class}.txt), else a resource of the concrete class's assembly whose
        ''' name ends with one of these file names.
        ''' </summary>
        Protected Overridable ReadOnly Property CheminModele As String
            Get
                Return IO.Path.Combine(AppContext.BaseDirectory, "Modeles", CodeModele.ToString(Globalization.CultureInfo.InvariantCulture) & ".txt")
            End Get
        End Property

        ''' <summary>The letter model, loaded on first use.</summary>
        Public ReadOnly Property Modele As ModeleLettre
            Get
                If _Modele Is Nothing Then _Modele = ChargerModele()
                Return _Modele
            End Get
        End Property

        Protected Overridable Function ChargerModele() As ModeleLettre
            Dim code As String = CodeModele.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim path As String = CheminModele
            If Not String.IsNullOrEmpty(path) AndAlso IO.File.Exists(path) Then
                Return ModeleLettre.Load(code, path)
            End If
            Dim byName As String = IO.Path.Combine(AppContext.BaseDirectory, "Modeles", Me.GetType().Name & ".txt")
            If IO.File.Exists(byName) Then
                Return ModeleLettre.Load(code, byName)
            End If
            Dim asm = Me.GetType().Assembly
            Dim resName = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith("." & code & ".txt", StringComparison.OrdinalIgnoreCase) OrElse
                                                                                  n.EndsWith("." & Me.GetType().Name & ".txt", StringComparison.OrdinalIgnoreCase))
            If resName IsNot Nothing Then
                Using s = asm.GetManifestResourceStream(resName), ms As New IO.MemoryStream()
                    s.CopyTo(ms)
                    Return New ModeleLettre(code, ModeleLettre.DecodeText(ms.ToArray()))
                End Using
            End If
            Throw New IO.FileNotFoundException($"Le modèle de lettre <{code}> ({Me.GetType().Name}) est introuvable.", path)
        End Function

        ''' <summary>Value of a merge field for an element (entity or historised edition): its property path.</summary>
        Protected Overridable Function GetValeurChamp(element As Object, champ As String) As Object
            Return ModeleLettre.LireValeur(element, champ)
        End Function

        ''' <summary>The letter merged for an element.</summary>
        Public Function Fusionner(element As Object) As String
            ArgumentNullException.ThrowIfNull(element, NameOf(element))
            Return Modele.Fusionner(Function(champ) ModeleLettre.FormaterValeur(GetValeurChamp(element, champ)))
        End Function
#End Region

#Region "Eléments"
        Public ReadOnly Property Items As PublipostageElementCollection
            Get
                Return _Items
            End Get
        End Property

        Public ReadOnly Property AttenteReponseItems As PublipostageElementCollection
            Get
                Return _AttenteReponseItems
            End Get
        End Property

        Public ReadOnly Property RelanceItems As PublipostageElementCollection
            Get
                Return _RelanceItems
            End Get
        End Property

        Public ReadOnly Property UntypedItems As GallaTor.Objets.Core.IEntityCollection Implements IBasePublipostage.UntypedItems
            Get
                Return _Items
            End Get
        End Property

        Public ReadOnly Property UntypedAttenteReponseItems As GallaTor.Objets.Core.IEntityCollection Implements IBasePublipostage.UntypedAttenteReponseItems
            Get
                Return _AttenteReponseItems
            End Get
        End Property

        Public ReadOnly Property UntypdedRelanceItems As GallaTor.Objets.Core.IEntityCollection Implements IBasePublipostage.UntypdedRelanceItems
            Get
                Return _RelanceItems
            End Get
        End Property

        ''' <summary>
        ''' Adds one element to print (one-off letter), selected: the mail merges implementing
        ''' IEditionPonctuelle(Of TEntity) call it from their AjouterElement.
        ''' </summary>
        Protected Sub InternalAjouterElement(element As TEntity)
            ArgumentNullException.ThrowIfNull(element, NameOf(element))
            If Not _Items.Contains(element) Then _Items.Add(New PublipostageElement(element, ModeEdition.Ponctuelle, True))
        End Sub

        Public Sub SelectAll() Implements IBasePublipostage.SelectAll
            _Items.SetSelected(True)
            _RelanceItems.SetSelected(True)
            _AttenteReponseItems.SetSelected(True)
        End Sub

        Public Sub SelectNone() Implements IBasePublipostage.SelectNone
            _Items.SetSelected(False)
            _RelanceItems.SetSelected(False)
            _AttenteReponseItems.SetSelected(False)
        End Sub

        ''' <summary>Empties the mail merge (elements and search results).</summary>
        Public Sub Reset() Implements IBasePublipostage.Reset
            _Items.Clear()
            _RelanceItems.Clear()
            _AttenteReponseItems.Clear()
        End Sub
#End Region

#Region "Résultats des recherches"
        ''' <summary>Result of a mass search: the elements found (Nothing or empty: none).</summary>
        Protected Sub InternalRechercheMasseResult(elements As IEnumerable(Of TEntity))
            Dim found = If(elements, Enumerable.Empty(Of TEntity)()).Where(Function(x) x IsNot Nothing).ToList()
            For Each el In found
                If Not _Items.Contains(el) Then _Items.Add(New PublipostageElement(el, ModeEdition.Masse, False))
            Next
            If found.Count = 0 Then
                RaiseEvent NoMasseData(Me, EventArgs.Empty)
            Else
                RaiseEvent EditMasseLoaded(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>Result of a search of the editions to remind (IEditHisto; Nothing: none).</summary>
        Public Sub InternalRechercheRelanceResult(editions As IEnumerable)
            _RelanceItems.Clear()
            If editions IsNot Nothing Then
                For Each ed In editions
                    If ed IsNot Nothing Then _RelanceItems.Add(New PublipostageElement(ed, ModeEdition.Relance, False))
                Next
            End If
            If _RelanceItems.Count = 0 Then
                RaiseEvent NoRelanceData(Me, EventArgs.Empty)
            Else
                RaiseEvent RelanceDataLoaded(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>Result of a search of the editions awaiting an answer (IEditHistoView; Nothing: none).</summary>
        Public Sub InternalRechercheNonReponseResult(editions As IEnumerable)
            _AttenteReponseItems.Clear()
            If editions IsNot Nothing Then
                For Each ed In editions
                    If ed IsNot Nothing Then _AttenteReponseItems.Add(New PublipostageElement(ed, ModeEdition.NonDefini, False))
                Next
            End If
            If _AttenteReponseItems.Count = 0 Then
                RaiseEvent NoReponseData(Me, EventArgs.Empty)
            Else
                RaiseEvent ReponseDataLoaded(Me, EventArgs.Empty)
            End If
        End Sub
#End Region

#Region "Historique"
        ''' <summary>Group of documents that historises the letters of an element (Nothing: no history).</summary>
        Protected Overridable Function GetGroupeDocument(element As TEntity) As BaseOfficeGroupeDocument(Of TEntity)
            Return Nothing
        End Function

        ''' <summary>Group of documents that historises the reminders of an edition (Nothing: no history).</summary>
        Protected Overridable Function GetGroupeDocumentRelance(edit As IEditHisto) As BaseOfficeGroupeDocument(Of TEntity)
            Return Nothing
        End Function

        ''' <summary>Saves a historised edition shown by a view; the module's mail merges override it.</summary>
        Protected Overridable Function UpdateEditToDatabase(edit As IEditHistoView) As Boolean
            Dim saver = TryCast(edit, GallaTor.Objets.Core.IEntitySaveSupport)
            Return saver IsNot Nothing AndAlso saver.SaveToDatabase()
        End Function

        ''' <summary>
        ''' Records the answer to the selected editions awaiting one, and saves them (UpdateEditToDatabase).
        ''' Returns the number of editions saved.
        ''' </summary>
        Public Function ValiderReponses(codeReponse As String, dateReponse As Date) As Integer
            If String.IsNullOrEmpty(codeReponse) Then Throw New ArgumentNullException(NameOf(codeReponse))
            Dim n As Integer = 0
            For Each item In _AttenteReponseItems.SelectedItems.ToList()
                Dim view = TryCast(item.Element, BaseEditHistoView)
                If view Is Nothing OrElse view.Suivi Is Nothing Then Continue For
                view.EnregistrerReponse(codeReponse, dateReponse)
                If UpdateEditToDatabase(view) Then
                    n += 1
                    _AttenteReponseItems.Remove(item)
                End If
            Next
            Return n
        End Function
#End Region

#Region "Impression"
        ''' <summary>
        ''' Prints the selected elements (one merged letter each) and the selected reminders to the printer
        ''' chosen (ePrinter; Nothing: default printer), then, when historiser is set, writes their edit
        ''' history (suiviReponse: an answer is awaited). Printed elements leave the mail merge. Returns the
        ''' number of letters printed.
        ''' </summary>
        Public Function Print(historiser As Boolean, suiviReponse As Boolean, ePrinter As GallaTor.UI.Core.ChoosePrinterEventArgs) As Integer Implements IBasePublipostage.Print
            If ePrinter IsNot Nothing AndAlso ePrinter.Cancel Then Return 0
            Dim elements = _Items.SelectedItems.ToList()
            Dim relances = _RelanceItems.SelectedItems.ToList()
            Dim lettres As New List(Of String)
            For Each el In elements
                lettres.Add(Fusionner(el.Element))
            Next
            For Each rel In relances
                lettres.Add(Fusionner(rel.Element))
            Next
            If lettres.Count = 0 Then
                GallaTor.UI.Core.UserMessage.MessageInformation("Publipostage", "Aucun élément sélectionné : rien n'est imprimé.")
                Return 0
            End If

            ImprimerLettres(lettres, ePrinter)

            If historiser Then
                For Each el In elements
                    Dim entity = DirectCast(el.Element, TEntity)
                    GetGroupeDocument(entity)?.HistoriserEdition(entity, el.Mode, suiviReponse)
                Next
                For Each rel In relances
                    Dim edit = TryCast(rel.Element, IEditHisto)
                    If edit IsNot Nothing Then GetGroupeDocumentRelance(edit)?.HistoriserRelance(edit, suiviReponse)
                Next
            End If

            For Each el In elements
                _Items.Remove(el)
            Next
            For Each rel In relances
                _RelanceItems.Remove(rel)
            Next
            Return lettres.Count
        End Function

        ''' <summary>Prints again the letter of a historised edition (no new history).</summary>
        Public Sub Reedition(edit As BaseEditHistoView) Implements IBasePublipostage.Reedition
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            ImprimerLettres({Fusionner(edit)}, Nothing)
        End Sub

        Protected Overridable Sub ImprimerLettres(lettres As IEnumerable(Of String), ePrinter As GallaTor.UI.Core.ChoosePrinterEventArgs)
            Dim printer As String = If(ePrinter Is Nothing, Nothing, ePrinter.PrinterName)
            Dim copies As Integer = If(ePrinter Is Nothing, 1, Math.Max(1, CInt(ePrinter.Copies)))
            Using etat As New LettresPubliposteesEtat($"Publipostage {CodeModele}", lettres, printer, copies)
                etat.Print()
            End Using
        End Sub
#End Region

#Region "Capacités et interface parente"
        ''' <summary>True when this mail merge implements the interface given (Nothing: False).</summary>
        Protected Function CheckInterface(interfaceType As Type) As Boolean
            If interfaceType Is Nothing Then Return False
            Return interfaceType.IsAssignableFrom(Me.GetType())
        End Function

        ''' <summary>
        ''' Same as CheckInterface(interfaceType); with inclureGroupe, the document group of the mail
        ''' merge implementing it counts too.
        ''' </summary>
        Protected Function CheckInterface(interfaceType As Type, inclureGroupe As Boolean) As Boolean
            If CheckInterface(interfaceType) Then Return True
            If Not inclureGroupe OrElse interfaceType Is Nothing Then Return False
            Dim grp = GetGroupeDocument(Nothing)
            Return grp IsNot Nothing AndAlso interfaceType.IsAssignableFrom(grp.GetType())
        End Function

        ''' <summary>No window here: the busy cursor is always available.</summary>
        Protected Function ParentCursorSetHourglass() As Boolean
            Return True
        End Function

        Protected Sub ParentCursorSetDefaut()
        End Sub

        ''' <summary>Status text of the parent window: written to the trace.</summary>
        Protected Sub ParentStatusSetInfo(icon As Object, text As String)
            Trace.WriteLine($"[{CodeModele}] {text}")
        End Sub

        Protected Sub ParentResetAllStatusInfo()
        End Sub
#End Region

    End Class

End Namespace
