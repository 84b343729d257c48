Imports GallaTor.Objets.Editions

Namespace Objets.ModeleCotisation

    Partial Public MustInherit Class PublipostageBonCotisation

#Region "IBonPublipostage -> Implémentation"

        ''' <summary>
        ''' Le publipostage chargé (voir <see cref="Publipostage"/>).
        ''' </summary>
        Private ReadOnly Property IBonPublipostage_Publipostage As IBasePublipostage Implements IBonPublipostage.Publipostage
            Get
                Return Me.Publipostage
            End Get
        End Property

        ''' <summary>
        ''' Identifiant unique du bon (celui du modèle <see cref="BonCotisation"/>).
        ''' </summary>
        Private ReadOnly Property IBonPublipostage_UniqueId As String Implements IBonPublipostage.UniqueId
            Get
                Return Me.UniqueId
            End Get
        End Property

        ''' <summary>
        ''' Identifiant unique de l'organisme du bon.
        ''' </summary>
        Private ReadOnly Property IBonPublipostage_OrganismeUniqueId As String Implements IBonPublipostage.OrganismeUniqueId
            Get
                Return Me.OrganismeUniqueId
            End Get
        End Property

#End Region

    End Class

End Namespace
