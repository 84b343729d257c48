' Declares a ProcessErrorCollection holder with HasErrors, an error count, a display Icon and
' RefreshErrors.
Imports System.Drawing

Namespace Process.Extractions
    Public Interface IProcessErrors

        ReadOnly Property Errors As ProcessErrorCollection

        ReadOnly Property HasErrors As Boolean

        ReadOnly Property ErrorIcon As Icon

        ReadOnly Property NombreErreurs As Integer

        Sub RefreshErrors()

    End Interface
End Namespace
