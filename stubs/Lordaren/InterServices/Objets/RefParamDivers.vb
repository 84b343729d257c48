' Stand-in for the product's Lordaren.InterServices module (Lordaren.InterServices.Objets): only the members Lordaren.Facturation calls.
Namespace Lordaren.InterServices.Objets

    ''' <summary>
    ''' Miscellaneous parameters by code (table interservices.ref_param_divers: cdparam, texte,
    ''' nombre, dateparam). Each read goes to the table, so a changed value is seen at once.
    ''' </summary>
    Public NotInheritable Class RefParamDivers

        Private Sub New()
        End Sub

        Private Shared Function GetRow(code As String) As DataRow
            If String.IsNullOrWhiteSpace(code) Then Return Nothing
            Dim table = InterServicesDb.Query("SELECT * FROM interservices.ref_param_divers WHERE cdparam = @cdparam",
                                              InterServicesDb.Param("@cdparam", code.Trim()))
            Return If(table.Rows.Count > 0, table.Rows(0), Nothing)
        End Function

        ''' <summary>True when the parameter exists.</summary>
        Public Shared Function ParamExists(code As String) As Boolean
            Return GetRow(code) IsNot Nothing
        End Function

        ''' <summary>Text value; empty when the parameter or its text is missing.</summary>
        Public Shared Function GetTexteParam(code As String) As String
            Return InterServicesDb.Text(GetRow(code), "texte")
        End Function

        ''' <summary>Number value; Nothing when missing.</summary>
        Public Shared Function GetNombreParam(code As String) As Decimal?
            Dim row = GetRow(code)
            Dim n = InterServicesDb.DecimalValue(row, "nombre")
            If n.HasValue Then Return n
            Dim d As Decimal
            If Decimal.TryParse(InterServicesDb.Text(row, "texte"), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>Date value; Nothing when missing.</summary>
        Public Shared Function GetDateOnlyParam(code As String) As DateOnly?
            Dim row = GetRow(code)
            Dim d = InterServicesDb.DateValue(row, "dateparam")
            If d.HasValue Then Return d
            Return InterServicesDb.DateValue(row, "texte")
        End Function

        ''' <summary>Date value as a Date (midnight); Nothing when missing.</summary>
        Public Shared Function GetDateParam(code As String) As Date?
            Dim d = GetDateOnlyParam(code)
            If d.HasValue Then Return d.Value.ToDateTime(TimeOnly.MinValue)
            Return Nothing
        End Function

        ''' <summary>Yes/no value: a non-zero number, or a text 1/O/OUI/TRUE/Y/YES; False when missing.</summary>
        Public Shared Function GetBooleanParam(code As String) As Boolean
            Dim row = GetRow(code)
            If row Is Nothing Then Return False
            Dim n = InterServicesDb.DecimalValue(row, "nombre")
            If n.HasValue Then Return n.Value <> 0D
            Dim s = InterServicesDb.Text(row, "texte").ToUpperInvariant()
            Return s = "1" OrElse s = "O" OrElse s = "OUI" OrElse s = "TRUE" OrElse s = "Y" OrElse s = "YES"
        End Function

    End Class

End Namespace
