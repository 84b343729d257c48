' Stand-in for the GallaTor framework (GallaTor.Xml): only the members Lordaren.Facturation calls.
Imports System.IO
Imports System.Reflection

Namespace GallaTor.Xml

    ''' <summary>
    ''' An XML document read from a resource embedded in an assembly, loaded on first use. The resource is found by
    ''' its full manifest name or by the end of it (e.g. "BonsGds.xml").
    ''' </summary>
    Public MustInherit Class BaseXmlRessourceFile

        Private ReadOnly _Assembly As Assembly
        Private ReadOnly _RessourceName As String
        Private _XmlDocument As XDocument
        Private _Loaded As Boolean

        Protected Sub New(ass As Assembly, ressourceName As String)
            ArgumentNullException.ThrowIfNull(ass)
            ArgumentException.ThrowIfNullOrEmpty(ressourceName)
            _Assembly = ass
            _RessourceName = ressourceName
        End Sub

        Protected ReadOnly Property RessourceAssembly As Assembly
            Get
                Return _Assembly
            End Get
        End Property

        Protected ReadOnly Property RessourceName As String
            Get
                Return _RessourceName
            End Get
        End Property

        ''' <summary>The document, or Nothing when the assembly holds no such resource.</summary>
        Protected ReadOnly Property XmlDocument As XDocument
            Get
                If Not _Loaded Then
                    _XmlDocument = LoadDocument()
                    _Loaded = True
                End If
                Return _XmlDocument
            End Get
        End Property

        ''' <summary>Forgets the document: the next use reads the resource again.</summary>
        Protected Sub ResetXmlDocument()
            _XmlDocument = Nothing
            _Loaded = False
        End Sub

        Private Function LoadDocument() As XDocument
            Dim name As String = _Assembly.GetManifestResourceNames().FirstOrDefault(
                Function(n) String.Equals(n, _RessourceName, StringComparison.OrdinalIgnoreCase) OrElse
                            n.EndsWith("." & _RessourceName, StringComparison.OrdinalIgnoreCase))
            If name Is Nothing Then Return Nothing
            Using s As Stream = _Assembly.GetManifestResourceStream(name)
                If s Is Nothing Then Return Nothing
                Return XDocument.Load(s)
            End Using
        End Function

    End Class

End Namespace
