Namespace Process.Extractions
    ''' <summary>
    ''' Liste des erreurs relevées par un traitement d'extraction : pour chaque erreur, l'élément concerné et le
    ''' message.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ProcessErrorCollection
        Inherits ObjectModel.Collection(Of ProcessErrorCollection.ProcessError)

        ''' <summary>
        ''' Une erreur d'un traitement.
        ''' </summary>
        <Serializable()>
        Public NotInheritable Class ProcessError

            Public Sub New(ByVal element As String, ByVal message As String)
                Me.Element = If(element, String.Empty)
                Me.Message = If(message, String.Empty)
            End Sub

            ''' <summary>Identité de l'élément en erreur (vide si l'erreur concerne tout le traitement).</summary>
            Public ReadOnly Property Element As String

            ''' <summary>Description de l'erreur.</summary>
            Public ReadOnly Property Message As String

            Public Overrides Function ToString() As String
                Return If(Element.Length = 0, Message, Element & " : " & Message)
            End Function
        End Class

        ''' <summary>Ajoute une erreur et la renvoie.</summary>
        Public Overloads Function Add(ByVal element As String, ByVal message As String) As ProcessError
            Dim err As New ProcessError(element, message)
            Me.Add(err)
            Return err
        End Function

        ''' <summary>Les messages, un par ligne.</summary>
        Public Overrides Function ToString() As String
            Return String.Join(Environment.NewLine, Me.Select(Function(e) e.ToString()))
        End Function
    End Class
End Namespace
