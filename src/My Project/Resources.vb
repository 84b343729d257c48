' Placeholders for the missing art: the logos of the reports (the organisms' and partners' logos) are not
' part of the module's sources, so each resource below is a blank (white) image made in code, of the
' proportions the reports draw it with. Replace them with the real logos when the art is available.
Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Ressources du module (logos des états), en remplacement des images manquantes : images blanches.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' Crée une image blanche de la taille donnée (en pixels).
        ''' </summary>
        Private Function CreerImageVide(largeur As Integer, hauteur As Integer) As Bitmap
            Dim bmp As New Bitmap(largeur, hauteur)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            Return bmp
        End Function

        ''' <summary>Logo Alsace Volaille (partenaire).</summary>
        Friend ReadOnly Property AlsaceVolaille() As Bitmap
            Get
                Return CreerImageVide(80, 64)
            End Get
        End Property

        ''' <summary>Logo GDS 67.</summary>
        Friend ReadOnly Property GDS67() As Bitmap
            Get
                Return CreerImageVide(180, 72)
            End Get
        End Property

        ''' <summary>Logo 3CE.</summary>
        Friend ReadOnly Property Logo3CE() As Bitmap
            Get
                Return CreerImageVide(100, 55)
            End Get
        End Property

        ''' <summary>Logo Chambre d'agriculture 10-52.</summary>
        Friend ReadOnly Property LogoCA10_52() As Bitmap
            Get
                Return CreerImageVide(120, 136)
            End Get
        End Property

        ''' <summary>Logo Chambre d'agriculture 57.</summary>
        Friend ReadOnly Property LogoCA57() As Bitmap
            Get
                Return CreerImageVide(120, 136)
            End Get
        End Property

        ''' <summary>Logo Chambre d'agriculture 67.</summary>
        Friend ReadOnly Property LogoCA67_New() As Bitmap
            Get
                Return CreerImageVide(120, 135)
            End Get
        End Property

        ''' <summary>Logo CAIA.</summary>
        Friend ReadOnly Property LogoCAIA() As Bitmap
            Get
                Return CreerImageVide(120, 136)
            End Get
        End Property

        ''' <summary>Logo CARA.</summary>
        Friend ReadOnly Property LogoCARA() As Bitmap
            Get
                Return CreerImageVide(120, 136)
            End Get
        End Property

        ''' <summary>Logo CRA.</summary>
        Friend ReadOnly Property LogoCRA_New() As Bitmap
            Get
                Return CreerImageVide(120, 135)
            End Get
        End Property

        ''' <summary>Logo GDS Alsace.</summary>
        Friend ReadOnly Property LogoGdsAlsace() As Bitmap
            Get
                Return CreerImageVide(180, 60)
            End Get
        End Property

    End Module

End Namespace
