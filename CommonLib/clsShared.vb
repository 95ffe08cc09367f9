''' <summary>
''' Reads secured settings from the main database.
''' </summary>
Public Class clsShared
    ''' <summary>
    ''' The UserName and Password stored under secureKey: zero rows when there are none, and
    ''' Nothing, after logging, when the lookup fails.
    ''' </summary>
    Public Function GetSecureKeyData(ByVal secureKey As String) As DataTable
        Try
            Dim dtSecureKeyData As New DataTable()
            Using con As New SqlConnection(clsStaticParameter.DbConnectionStringMain), adapter As New SqlDataAdapter("SELECT UserName, Password FROM tblSecureKeyData WHERE SecureKey = @SecureKey", con)
                adapter.SelectCommand.Parameters.AddWithValue("@SecureKey", secureKey)
                adapter.Fill(dtSecureKeyData)
            End Using
            Return dtSecureKeyData
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("clsShared.GetSecureKeyData", ex.StackTrace, "", ex.Message, secureKey, "", "")
            Return Nothing
        End Try
    End Function
End Class
