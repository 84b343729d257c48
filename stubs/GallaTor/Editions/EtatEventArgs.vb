' Stand-in for the GallaTor framework (GallaTor.Objets.Editions): only the members Lordaren.Facturation calls.
Imports System.Drawing.Printing

Namespace GallaTor.Objets.Editions

    ''' <summary>
    ''' Arguments of the page printing hook of <see cref="BaseEtat"/>: wraps the PrintPageEventArgs of the
    ''' underlying PrintDocument. Coordinates drawn through the BaseEtat helpers are relative to the
    ''' top-left corner of <see cref="MarginBounds"/>.
    ''' </summary>
    Public Class EtatPrintPageEventArgs
        Inherits EventArgs

        Private ReadOnly _Inner As PrintPageEventArgs

        Public Sub New(inner As PrintPageEventArgs)
            ArgumentNullException.ThrowIfNull(inner, NameOf(inner))
            _Inner = inner
        End Sub

        ''' <summary>Printable area inside the margins, in hundredths of an inch.</summary>
        Public ReadOnly Property MarginBounds As Rectangle
            Get
                Return _Inner.MarginBounds
            End Get
        End Property

        Public ReadOnly Property PageBounds As Rectangle
            Get
                Return _Inner.PageBounds
            End Get
        End Property

        Public ReadOnly Property PageSettings As PageSettings
            Get
                Return _Inner.PageSettings
            End Get
        End Property

        Public ReadOnly Property Graphics As Graphics
            Get
                Return _Inner.Graphics
            End Get
        End Property

        ''' <summary>Set by the report when another page follows this one.</summary>
        Public Property HasMorePages As Boolean

        Public Property Cancel As Boolean
    End Class

    ''' <summary>
    ''' Arguments of the OnMultiPrint* hooks of <see cref="BaseEtatMulti"/>.
    ''' </summary>
    Public Class EtatMultiPrintEventArgs
        Inherits EventArgs

        ''' <summary>True while another element (document) must be printed; a hook sets it to False to stop.</summary>
        Public Property HasMoreElements As Boolean = True

        ''' <summary>Number of elements begun so far (1 for the first element).</summary>
        Public Property ElementIndex As Integer
    End Class

End Namespace
