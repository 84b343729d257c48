' Indexes VAT groups by sector code so that articles can be folded into the right group one at a
' time. AddArticle either adds to the existing group of the article's sector or starts a new group
' from that article.
Namespace Objets
   <Serializable>
   Public NotInheritable Class GroupeTvaDictionary
      Inherits System.Collections.Generic.Dictionary(Of Integer, GroupeTva)

#Region "Create"

      Public Sub New()
         MyBase.New()
      End Sub

      Public Sub New(ByVal queryResult As System.Collections.Generic.IEnumerable(Of GroupeTva))
         MyBase.New()

         If (queryResult Is Nothing) Then Throw New ArgumentNullException("queryResult")

         For Each grp As GroupeTva In queryResult
            ' Dictionary.Add throws ArgumentException when two groups share a sector code, so the
            ' source must hold at most one group per sector.
            MyBase.Add(grp.IdSecteurTva, grp)
         Next
      End Sub

#End Region

#Region "Serialization"

      Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
         MyBase.New(info, context)
      End Sub

      <Security.SecurityCritical>
      Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
         MyBase.GetObjectData(info, context)
      End Sub

#End Region

#Region "Methods"

      Public Sub AddArticle(ByVal art As BaseArticle)
         If (art Is Nothing) Then Throw New ArgumentNullException("art")

         If (MyBase.ContainsKey(art.TarifArticleCodeIdSecteurTva)) Then
            Dim oGroupeTva As GroupeTva = MyBase.Item(art.TarifArticleCodeIdSecteurTva)
            ' The + operator updates the stored group in place and returns it, so the reassignment
            ' below stores the same reference.
            oGroupeTva += art
            MyBase.Item(art.TarifArticleCodeIdSecteurTva) = oGroupeTva
         Else
            ' The first article of a sector seeds the new group's totals.
            MyBase.Add(art.TarifArticleCodeIdSecteurTva, New GroupeTva(art))
         End If
      End Sub

#End Region

   End Class
End Namespace
