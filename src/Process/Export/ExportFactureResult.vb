Imports Lordaren.ComptaMuse.Objets
Imports System.IO

Namespace Process.Export
''' <summary>
''' Classe de r�ponse suite � la demande d'export des factures d'un bordereau, cotaisation ou de toutes les cotisations.
''' </summary>
Public NotInheritable Class ExportFactureResult
    Private _TiersExternes As TiersExterneMuseCollection
    Private _ZipFile As FileInfo

    ''' <summary>
    ''' Either argument may be Nothing. A Nothing fichierZip makes Passed false.
    ''' </summary>
    Public Sub New(fichierZip As FileInfo, tiersPB As TiersExterneMuseCollection)
        _ZipFile = fichierZip
        _TiersExternes = tiersPB
    End Sub

    ''' <summary>
    ''' Acc�s � la liste des Tiers externes n'ayant pas pu �tre export�es vers Muse.
    ''' </summary>
    Public ReadOnly Property TiersExternes As TiersExterneMuseCollection
        Get
            Return _TiersExternes
        End Get
    End Property

    ''' <summary>
    ''' Acc�s au chemin du Fichier en Zip en sortie de la proc�dure.
    ''' </summary>
    Public ReadOnly Property ZipFile As FileInfo
        Get
            Return _ZipFile
        End Get
    End Property

    ''' <summary>
    ''' Renvoie si la liste des Tiers Externes non export�s est non vide.
    ''' </summary>
    Public ReadOnly Property HasTiersExternes As Boolean
        Get
            ' A Nothing collection counts as empty.
            Return TiersExternes IsNot Nothing AndAlso TiersExternes.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' M�thode de validation de la demande d'export.
    ''' </summary>
    Public ReadOnly Property Passed As Boolean
        Get
            ' Depends only on the zip file, so a passed export can still list third parties in
            ' TiersExternes.
            Return Me.ZipFile IsNot Nothing
        End Get
    End Property
End Class
End Namespace
