Namespace POSDBSQLFront

    Public Class POSUtilSQL
        ''' <summary>
        ''' Stamps the entry with the database server's NOW(), not the web server's clock. objDB is
        ''' not read, and any database error reaches the caller.
        ''' </summary>
        Public Shared Sub InsertErrorDetail(objDB As POSMySQL.POSControl.CDBUtil, objCnn As MySqlConnection, errorDetail As String)
            Dim cmd As New MySqlCommand("INSERT INTO errorlog (ErrorDate, ErrorDetail) VALUES (NOW(), @detail)", objCnn)
            cmd.Parameters.AddWithValue("@detail", errorDetail)
            cmd.ExecuteNonQuery()
        End Sub
    End Class

End Namespace
