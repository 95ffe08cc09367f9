''' <summary>
''' Data access for the service's procedure calls.
''' </summary>
Public Class NewDal
    ''' <summary>
    ''' Runs the SQL text on con and returns every result set it gives, the first one named
    ''' tableName. A failure is logged and gives Nothing, which the callers test for.
    ''' </summary>
    Public Function GetDataSetBySqlQueryTimer(ByVal sql As String, ByVal tableName As String, ByVal con As SqlConnection) As DataSet
        Try
            Dim dsResult As New DataSet()
            Using adapter As New SqlDataAdapter(sql, con)
                adapter.Fill(dsResult, tableName)
            End Using
            Return dsResult
        Catch ex As Exception
            clsWriteErrorLog.WriteLogFilethrd("NewDal.GetDataSetBySqlQueryTimer", ex.StackTrace, "", ex.Message, sql, "", "")
            Return Nothing
        End Try
    End Function
End Class
