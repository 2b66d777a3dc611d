Namespace Passwordstate

    Public Class ErrorConsole

        ''' <summary>
        ''' SELECT * passes on every column of the table, newest entry first.
        ''' </summary>
        Public Shared Function QueryErrorConsoleData() As DataTable
            Return Common.Query("SELECT * FROM ErrorConsole ORDER BY DebugDateTime DESC")
        End Function

        Public Shared Function QueryErrorConsoleData_AV() As DataTable
            Return Common.Query("SELECT * FROM ErrorConsole_AV ORDER BY DebugDateTime DESC")
        End Function

        Public Shared Function QueryErrorConsoleData_Plus_AV() As DataTable
            ' UNION ALL keeps duplicates and needs matching columns in both tables; ORDER BY sorts
            ' the combined rows.
            Return Common.Query("SELECT * FROM ErrorConsole UNION ALL SELECT * FROM ErrorConsole_AV ORDER BY DebugDateTime DESC")
        End Function

        Public Shared Sub PurgeErrorConsoleData()
            ' Both DELETE statements go in one command; the returned table is ignored.
            Common.Query("DELETE FROM ErrorConsole; DELETE FROM ErrorConsole_AV")
        End Sub

    End Class

End Namespace
