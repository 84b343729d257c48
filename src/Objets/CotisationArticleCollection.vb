Option Strict On
Option Explicit On
Option Infer Off

Imports GallaTor.Objets.Core

Imports System.Runtime.Serialization
Namespace Objets

    ''' <summary>
    ''' Used both for a parent's sub-articles and for the flattened list built by
    ''' CotisationArticleDictionary.Articles. Instances come only from NewInstance.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CotisationArticleCollection : Inherits BaseGenericCollection(Of CotisationArticle)

#Region " Constructeur "

        ' Pas d'instanciation publique : on passe par NewInstance.
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns a new collection that has been given no articles.
        ''' </summary>
        Public Shared Function NewInstance() As CotisationArticleCollection
            Return New CotisationArticleCollection()
        End Function

        ''' <summary>
        ''' The query result is passed to InitializeCollection before the collection is returned, so
        ''' the caller never sees it before that step; how a Nothing or empty sequence is handled is
        ''' left to the base class.
        ''' </summary>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of CotisationArticle)) As CotisationArticleCollection
            Dim col As New CotisationArticleCollection()
            col.InitializeCollection(queryResult)
            Return col
        End Function

#End Region

#Region " Sérialisation / Désérialisation "

        ''' <summary>
        ''' Runtime serialization calls this private constructor to rebuild instances, and all state
        ''' is read back by the base class.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Adds nothing of its own, so the stored data is exactly what the base class writes.
        ''' </summary>
        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

    End Class

End Namespace
