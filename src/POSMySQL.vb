Namespace POSMySQL.POSControl

    Public Class CDBUtil
        Public Function EstablishConnection() As MySqlConnection
            ' Reads the "POS" entry of the application's connection strings and returns the
            ' connection already open. The caller owns it and must close it.
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function
    End Class

    Public Class FormatClass
        Public Culture As CultureInfo
    End Class

    Public Class UtilityFunction
        ''' <summary>
        ''' Twelve month names in calendar order plus an empty thirteenth entry, because .NET month
        ''' name arrays must have 13 elements.
        ''' </summary>
        Private Shared ReadOnly ThaiMonthNames As String() = {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน",
            "กรกฎาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม", ""}

        Public Sub FormatParam(ByRef formatObject As FormatClass, langID As Integer, objCnn As MySqlConnection)
            ' Only langID 1 selects Thai; any other value, including unknown ones, gets en-US.
            ' objCnn is not read.
            If (langID = 1) Then
                ' Mono's th-TH has no month names: they are set here
                formatObject.Culture = New CultureInfo("th-TH")
                ' A culture made with New is writable. Setting the genitive names too keeps
                ' formats with a day number, such as "d MMMM", consistent with "MMMM".
                formatObject.Culture.DateTimeFormat.MonthNames = ThaiMonthNames
                formatObject.Culture.DateTimeFormat.MonthGenitiveNames = ThaiMonthNames
            Else
                formatObject.Culture = New CultureInfo("en-US")
            End If
        End Sub
    End Class

End Namespace

Namespace POSMySQL.GlobalFunctions

    Public Class MyDateTime
        ''' <summary>
        ''' Builds a fresh culture on every call and formats dateValue with it, using any .NET
        ''' format string.
        ''' </summary>
        Public Function FormatDateTime(dateValue As Date, dateFormat As String, langID As Integer, objCnn As MySqlConnection) As String
            Dim formatObject As New POSControl.FormatClass
            Call New POSControl.UtilityFunction().FormatParam(formatObject, langID, objCnn)
            Return dateValue.ToString(dateFormat, formatObject.Culture)
        End Function
    End Class

End Namespace
