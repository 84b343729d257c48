' Stand-in for the GallaTor framework (GallaTor.UI.Core, non-visual part): only the members Lordaren.Facturation calls.
' There is no window here: messages go to standard error, questions are asked on the console and read from standard input.
Imports System.Globalization
Imports System.IO

Namespace GallaTor.UI.Core

    ''' <summary>The kind of question <see cref="UserMessage.MessageQuestion"/> asks.</summary>
    Public Enum MessageQuestionType
        Undefined = 0
        YesNo = 1
        YesNoCancel = 2
        OkCancel = 3
    End Enum

    ''' <summary>The answer to a question.</summary>
    Public Enum UserMessageResponse
        Undefined = 0
        Yes = 1
        No = 2
        Cancel = 3
        Ok = 4
    End Enum

    ''' <summary>The level of a message.</summary>
    Public Enum UserMessageLevel
        Information = 0
        Warning = 1
        Critical = 2
        Exception = 3
        Question = 4
    End Enum

    ''' <summary>
    ''' Messages to the user. Each message is written to standard error as "[Level] Title : text"; the text is a
    ''' composite format (String.Format) when arguments follow it. A question is written the same way and its answer
    ''' read from standard input (o/oui/y/yes, n/non/no, a/annuler/c/cancel, ok); no answer gives the default:
    ''' No, or Cancel for OK/Cancel questions.
    ''' </summary>
    Public NotInheritable Class UserMessage

        Private Shared _ErrorWriter As TextWriter
        Private Shared _InputReader As TextReader
        Private Shared ReadOnly _Lock As New Object()

        Private Sub New()
        End Sub

        ''' <summary>Where messages go (standard error unless set).</summary>
        Public Shared Property ErrorWriter As TextWriter
            Get
                Return If(_ErrorWriter, Console.Error)
            End Get
            Set(value As TextWriter)
                _ErrorWriter = value
            End Set
        End Property

        ''' <summary>Where answers to questions come from (standard input unless set).</summary>
        Public Shared Property InputReader As TextReader
            Get
                Return If(_InputReader, Console.In)
            End Get
            Set(value As TextReader)
                _InputReader = value
            End Set
        End Property

        ''' <summary>Raised for every message shown (after it is written).</summary>
        Public Shared Event MessageShown As EventHandler(Of UserMessageEventArgs)

        Public Shared Sub MessageInformation(title As String, message As String, ParamArray args As Object())
            Show(UserMessageLevel.Information, title, message, args)
        End Sub

        Public Shared Sub MessageWarning(title As String, message As String, ParamArray args As Object())
            Show(UserMessageLevel.Warning, title, message, args)
        End Sub

        Public Shared Sub MessageCritical(title As String, message As String, ParamArray args As Object())
            Show(UserMessageLevel.Critical, title, message, args)
        End Sub

        ''' <summary>An exception: its type, its message and those of its inner exceptions.</summary>
        Public Shared Sub MessageException(ex As Exception)
            If ex Is Nothing Then Return
            Dim text As New Text.StringBuilder()
            Dim cur As Exception = ex
            While cur IsNot Nothing
                If text.Length > 0 Then text.Append(Environment.NewLine).Append("  -> ")
                text.Append(cur.GetType().FullName).Append(" : ").Append(cur.Message)
                cur = cur.InnerException
            End While
            Write(UserMessageLevel.Exception, "Erreur", text.ToString())
        End Sub

        Public Shared Sub MessageException(title As String, ex As Exception)
            If ex Is Nothing Then Return
            Write(UserMessageLevel.Exception, title, ex.GetType().FullName & " : " & ex.Message)
        End Sub

        ''' <summary>Asks a question on the console and reads the answer from standard input.</summary>
        Public Shared Function MessageQuestion(questionType As MessageQuestionType, title As String, message As String, ParamArray args As Object()) As UserMessageResponse
            Dim text As String = FormatText(message, args)
            Dim choices As String
            Dim defaultResponse As UserMessageResponse
            Select Case questionType
                Case MessageQuestionType.OkCancel
                    choices = "[ok/annuler]"
                    defaultResponse = UserMessageResponse.Cancel
                Case MessageQuestionType.YesNoCancel
                    choices = "[o/n/annuler]"
                    defaultResponse = UserMessageResponse.No
                Case Else
                    choices = "[o/n]"
                    defaultResponse = UserMessageResponse.No
            End Select
            Write(UserMessageLevel.Question, title, text & " " & choices)

            Dim answer As String
            SyncLock _Lock
                Try
                    answer = InputReader.ReadLine()
                Catch ex As IOException
                    answer = Nothing
                End Try
            End SyncLock
            Return ParseAnswer(answer, questionType, defaultResponse)
        End Function

        Private Shared Function ParseAnswer(answer As String, questionType As MessageQuestionType, defaultResponse As UserMessageResponse) As UserMessageResponse
            If String.IsNullOrWhiteSpace(answer) Then Return defaultResponse
            Select Case answer.Trim().ToLowerInvariant()
                Case "o", "oui", "y", "yes"
                    If questionType = MessageQuestionType.OkCancel Then Return UserMessageResponse.Ok
                    Return UserMessageResponse.Yes
                Case "ok"
                    If questionType = MessageQuestionType.OkCancel Then Return UserMessageResponse.Ok
                    Return UserMessageResponse.Yes
                Case "n", "non", "no"
                    If questionType = MessageQuestionType.OkCancel Then Return UserMessageResponse.Cancel
                    Return UserMessageResponse.No
                Case "a", "annuler", "c", "cancel"
                    If questionType = MessageQuestionType.YesNoCancel OrElse questionType = MessageQuestionType.OkCancel Then Return UserMessageResponse.Cancel
                    Return UserMessageResponse.No
                Case Else
                    Return defaultResponse
            End Select
        End Function

        Private Shared Sub Show(level As UserMessageLevel, title As String, message As String, args As Object())
            Write(level, title, FormatText(message, args))
        End Sub

        ''' <summary>The message with its arguments put in; the raw text when it is not a valid format.</summary>
        Friend Shared Function FormatText(message As String, args As Object()) As String
            If message Is Nothing Then message = String.Empty
            ' A single Nothing argument arrives as a Nothing array.
            If args Is Nothing Then args = New Object() {Nothing}
            If args.Length = 0 Then Return message
            Try
                Return String.Format(CultureInfo.CurrentCulture, message, args)
            Catch ex As FormatException
                Return message & " " & String.Join(" ", args)
            End Try
        End Function

        Private Shared Sub Write(level As UserMessageLevel, title As String, text As String)
            Dim label As String
            Select Case level
                Case UserMessageLevel.Information : label = "Information"
                Case UserMessageLevel.Warning : label = "Avertissement"
                Case UserMessageLevel.Critical : label = "Erreur critique"
                Case UserMessageLevel.Exception : label = "Exception"
                Case Else : label = "Question"
            End Select
            Dim line As String = If(String.IsNullOrEmpty(title), String.Format("[{0}] {1}", label, text), String.Format("[{0}] {1} : {2}", label, title, text))
            SyncLock _Lock
                ErrorWriter.WriteLine(line)
                ErrorWriter.Flush()
            End SyncLock
            RaiseEvent MessageShown(Nothing, New UserMessageEventArgs(level, title, text))
        End Sub

    End Class

    ''' <summary>A message shown by <see cref="UserMessage"/>.</summary>
    Public Class UserMessageEventArgs
        Inherits EventArgs

        Public Sub New(level As UserMessageLevel, title As String, text As String)
            Me.Level = level
            Me.Title = title
            Me.Text = text
        End Sub

        Public ReadOnly Property Level As UserMessageLevel
        Public ReadOnly Property Title As String
        Public ReadOnly Property Text As String
    End Class

    ''' <summary>What a screen shows about the tiers of an entity.</summary>
    Public Interface ITiersInformation
        ReadOnly Property DenominationTiers As String
        ReadOnly Property DenominationCourteTiers As String
        ReadOnly Property CommuneTiers As String
        ReadOnly Property IdentifiantTiers As String
    End Interface

    ''' <summary>Icons of a list cell (the value is an image index).</summary>
    Public Enum BasicIcons As Integer
        NoIcon = -1
        Ok = 0
        Warning = 1
        [Error] = 2
        Information = 3
    End Enum

    ''' <summary>Icons of a status bar.</summary>
    Public Enum FormIcons As Integer
        None = 0
        Loupe = 1
        Imprimante = 2
        Sablier = 3
    End Enum

    ''' <summary>The printer chosen for a print job (Nothing = default printer).</summary>
    Public Class ChoosePrinterEventArgs
        Inherits EventArgs

        Public Sub New()
        End Sub

        Public Sub New(printerName As String)
            Me.PrinterName = printerName
        End Sub

        Public Sub New(printerName As String, copies As Short)
            Me.PrinterName = printerName
            Me.Copies = copies
        End Sub

        ''' <summary>Name of the printer; empty for the default printer.</summary>
        Public Property PrinterName As String = String.Empty
        Public Property Copies As Short = 1
        ''' <summary>Set when the user gave up the choice.</summary>
        Public Property Cancel As Boolean

        ''' <summary>Printer settings for System.Drawing.Printing built from the choice.</summary>
        Public Function ToPrinterSettings() As System.Drawing.Printing.PrinterSettings
            Dim ps As New System.Drawing.Printing.PrinterSettings()
            If Not String.IsNullOrEmpty(PrinterName) Then ps.PrinterName = PrinterName
            If Copies > 0 Then ps.Copies = Copies
            Return ps
        End Function
    End Class

    ''' <summary>Description of one field of an extraction grid.</summary>
    Public Class DataFieldInfo
        Public Sub New(fieldName As String, caption As String)
            Me.FieldName = fieldName
            Me.Caption = caption
        End Sub

        Public Sub New(fieldName As String, caption As String, width As Integer)
            Me.New(fieldName, caption)
            Me.Width = width
        End Sub

        Public Property FieldName As String
        Public Property Caption As String
        Public Property Width As Integer = 100
        Public Property Visible As Boolean = True
        Public Property Format As String = String.Empty
    End Class

    ''' <summary>The fields of an extraction grid, in display order.</summary>
    Public Class DataFieldInfoCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, DataFieldInfo)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Overloads Function Add(fieldName As String, caption As String) As DataFieldInfo
            Dim info As New DataFieldInfo(fieldName, caption)
            Add(info)
            Return info
        End Function

        Protected Overrides Function GetKeyForItem(item As DataFieldInfo) As String
            Return item.FieldName
        End Function
    End Class

End Namespace
