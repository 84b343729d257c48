Imports GallaTor.Objets.Core
Imports Lordaren.Core.Objets
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core.Properties
Imports Lordaren.BusinessLogic
Imports Lordaren.Facturation.Objets.DictionarySpecialized
Imports Lordaren.Facturation.Objets.Properties
Imports Lordaren.BusinessLogic.Properties

Namespace Objets

    ''' <summary>
    ''' Classe d'arguments de l'événement <see cref="ICollectionBrowser.CurrentEntityModified"/> sous la forme <see cref="ICollectionEvent(Of TEntity)"/> du browser <see cref="PaiementSBS"/>.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Public NotInheritable Class PaiementUpdatedEventArgs
        Inherits EventArgs

#Region " Champs "
        ''' <summary>
        ''' Le <see cref="Paiement"/> courant.
        ''' </summary>
        Private _CurrentPaiement As Paiement

        ''' <summary>
        ''' L'action réalisée sur le <see cref="Paiement"/> courant.
        ''' </summary>
        Private _Action As ActionRealiseSurObjet
#End Region

#Region " New "
        ''' <summary>
        ''' Créer une nouvelle instance de <see cref="PaiementUpdatedEventArgs"/> concernant un Paiement qui a changé d'état en bordereau.
        ''' </summary>
        ''' <param name="currentPaiement">Le <see cref="Paiement"/> courant.</param>
        ''' <param name="action">L'action réalisée sur le <see cref="Paiement"/> courant.</param>
        Public Sub New(currentPaiement As Paiement, action As ActionRealiseSurObjet)
            ' A null payment throws here rather than later, when a handler reads it.
            ArgumentNullException.ThrowIfNull(currentPaiement, NameOf(currentPaiement))

            ' The result of Copy is kept, not the caller's instance. Later edits to the original
            ' payment therefore do not change what handlers read from CurrentPaiement.
            Me._CurrentPaiement = currentPaiement.Copy
            Me._Action = action
        End Sub

#End Region

#Region " Propriétés "
        ''' <summary>
        ''' <see cref="ICollectionEvent(Of TEntity).CurrentEntity">Cf. Interface</see>
        ''' </summary>
        Public ReadOnly Property CurrentPaiement As Paiement
            Get
                Return Me._CurrentPaiement
            End Get
        End Property
        ''' <summary>
        ''' <see cref="ICollectionEvent(Of TEntity).Action">Cf. Interface</see>
        ''' </summary>
        Public ReadOnly Property Action As ActionRealiseSurObjet
            Get
                Return Me._Action
            End Get
        End Property

#End Region

    End Class

End Namespace
