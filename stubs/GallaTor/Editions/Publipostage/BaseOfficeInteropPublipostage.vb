' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Mail merge printed through Word (stand-in: ModeleLettre and the report printer path), whose
    ''' letters are historised by the document groups registered with AjouterGroupeDocument (the first
    ''' group accepting the element). Capabilities follow the interfaces the concrete class implements.
    ''' </summary>
    Public MustInherit Class BaseOfficeInteropPublipostage(Of TEntity As GallaTor.Objets.Core.BaseEntity)
        Inherits BaseOfficePublipostage(Of TEntity)

        Private ReadOnly _Groupes As New List(Of BaseOfficeGroupeDocument(Of TEntity))

        Protected Sub New()
            MyBase.New()
        End Sub

        Public Overridable ReadOnly Property CanEditMasse As Boolean
            Get
                Return CheckInterface(GetType(IEditionMasse))
            End Get
        End Property

        Public Overridable ReadOnly Property CanEditPonctuelle As Boolean
            Get
                Return CheckInterface(GetType(IEditionPonctuelle(Of TEntity)))
            End Get
        End Property

        Public Overridable ReadOnly Property CanEditRelance As Boolean
            Get
                Return CheckInterface(GetType(IEditionRelance))
            End Get
        End Property

        Public Overridable ReadOnly Property CanSuiviReponse As Boolean
            Get
                Return CheckInterface(GetType(ISuiviReponse))
            End Get
        End Property

        ''' <summary>Registers a group of documents that historises the letters of this mail merge.</summary>
        Protected Sub AjouterGroupeDocument(groupe As BaseOfficeGroupeDocument(Of TEntity))
            ArgumentNullException.ThrowIfNull(groupe, NameOf(groupe))
            If Not _Groupes.Contains(groupe) Then _Groupes.Add(groupe)
        End Sub

        Public ReadOnly Property GroupesDocuments As IReadOnlyList(Of BaseOfficeGroupeDocument(Of TEntity))
            Get
                Return _Groupes
            End Get
        End Property

        Protected Overrides Function GetGroupeDocument(element As TEntity) As BaseOfficeGroupeDocument(Of TEntity)
            Return _Groupes.FirstOrDefault()
        End Function

        Protected Overrides Function GetGroupeDocumentRelance(edit As IEditHisto) As BaseOfficeGroupeDocument(Of TEntity)
            If edit Is Nothing Then Return _Groupes.FirstOrDefault()
            Dim v As Object = ModeleLettre.LireValeur(edit, "CodeModele")
            Dim code As Integer
            If v Is Nothing OrElse Not Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), code) Then Return _Groupes.FirstOrDefault()
            Return If(_Groupes.FirstOrDefault(Function(g) g.CodeModele = code), _Groupes.FirstOrDefault())
        End Function

    End Class

    ''' <summary>
    ''' Mail merge of a single group of documents: its letter model and edit history are the group's.
    ''' </summary>
    Public MustInherit Class BaseOfficeInteropMonoGroupPublipostage(Of TEntity As GallaTor.Objets.Core.BaseEntity)
        Inherits BaseOfficePublipostage(Of TEntity)

        Private ReadOnly _Groupe As BaseOfficeGroupeDocument(Of TEntity)

        Protected Sub New(uniqueGroup As BaseOfficeGroupeDocument(Of TEntity))
            MyBase.New()
            ArgumentNullException.ThrowIfNull(uniqueGroup, NameOf(uniqueGroup))
            _Groupe = uniqueGroup
        End Sub

        Public ReadOnly Property GroupeDocument As BaseOfficeGroupeDocument(Of TEntity)
            Get
                Return _Groupe
            End Get
        End Property

        Protected Overrides ReadOnly Property InternalCodeModele As Integer
            Get
                Return _Groupe.CodeModele
            End Get
        End Property

        Public Overridable ReadOnly Property CanEditMasse As Boolean
            Get
                Return CheckInterface(GetType(IEditionMasse))
            End Get
        End Property

        Public Overridable ReadOnly Property CanEditPonctuelle As Boolean
            Get
                Return CheckInterface(GetType(IEditionPonctuelle(Of TEntity)), True)
            End Get
        End Property

        Public Overridable ReadOnly Property CanEditRelance As Boolean
            Get
                Return CheckInterface(GetType(IEditionRelance))
            End Get
        End Property

        Public Overridable ReadOnly Property CanSuiviReponse As Boolean
            Get
                Return CheckInterface(GetType(ISuiviReponse))
            End Get
        End Property

        Protected Overrides Function GetGroupeDocument(element As TEntity) As BaseOfficeGroupeDocument(Of TEntity)
            Return _Groupe
        End Function

        Protected Overrides Function GetGroupeDocumentRelance(edit As IEditHisto) As BaseOfficeGroupeDocument(Of TEntity)
            Return _Groupe
        End Function

    End Class

    ''' <summary>
    ''' Archive of the letters of a model: shows the historised editions and prints them again
    ''' (Reedition); it prints no new letter of its own.
    ''' </summary>
    Public MustInherit Class BaseArchivePublipostage(Of TEntity As GallaTor.Objets.Core.BaseEntity)
        Inherits BaseOfficePublipostage(Of TEntity)

        Protected Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
