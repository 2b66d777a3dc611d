Namespace Passwordstate

    ''' <summary>
    ''' Shared helpers for the console pages: parameterized MySQL queries, one-time session setup
    ''' from the signed-in account, a fixed style block and CSV export.
    ''' </summary>
    Public Class Common

        ''' <summary>
        ''' Runs one statement against the database of Web.config, Values going in as @p0, @p1, ...
        ''' </summary>
        Friend Shared Function Query(Sql As String, ParamArray Values() As Object) As DataTable
            Dim Table As New DataTable
            ' The connection string named Passwordstate must exist in Web.config; the connection
            ' is disposed at End Using, but the filled Table stays usable afterwards.
            Using Connection As New MySqlConnection(ConfigurationManager.ConnectionStrings("Passwordstate").ConnectionString)
                Dim Command As New MySqlCommand(Sql, Connection)
                For Index = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("@p" & Index, Values(Index))
                Next
                ' Fill opens and closes the connection itself; a statement with no result set,
                ' such as DELETE, still runs and leaves Table empty.
                Call New MySqlDataAdapter(Command).Fill(Table)
            End Using
            Return Table
        End Function

        ''' <summary>
        ''' Starts the session of the account that the web server signed in, once: an account with no
        ''' row gets no session values.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(PagePath As String)
            Dim Session = HttpContext.Current.Session
            ' Once UserID is set, later requests of the session skip the database, so culture and
            ' passive-node changes show only in a new session.
            If Session("UserID") IsNot Nothing Then Return
            Dim Account = Query("SELECT UserID, UserCultureInfo FROM UserAccounts WHERE UserID = @p0", HttpContext.Current.Request.ServerVariables("REMOTE_USER"))
            If Account.Rows.Count = 0 Then Return
            ' Only the first SystemSettings row is read; with no rows, Rows(0) throws.
            Dim Settings = Query("SELECT CultureInfo, PassiveNode FROM SystemSettings").Rows(0)
            Session("UserID") = Account.Rows(0)("UserID")
            Session("UserCultureInfo") = Account.Rows(0)("UserCultureInfo")
            Session("CultureInfo") = Settings("CultureInfo")
            Session("PassiveNode") = CBool(Settings("PassiveNode"))
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            Return "<style>.stLink { margin-right: 1em } .stLink_Disabled { margin-right: 1em; color: #999 } table { border-collapse: collapse } th, td { border: 1px solid #ccc; padding: 2px 6px }</style>"
        End Function

        ''' <summary>
        ''' Writes DataTable as CSV to Output; with Download, as a file download that ends the response.
        ''' </summary>
        Public Shared Sub CreateCSVfile(ExcludeHeaders As Boolean, DataTable As DataTable, Template As String, SpreadsheetTitle As String, SubHeading As String, DateHeading As String, EmptyLine As String, PageTitle As String, CopyrightHeading As String, ColumnHeadingSpacer As String, GroupHeading As String, WidthsFromExcel As String, FootingSpacer As String, Output As IO.TextWriter, Download As Boolean, ColumnsToRemove() As String)
            Dim Response = HttpContext.Current.Response
            If Download Then
                ' Clear drops whatever the page buffered so far, so the download holds only CSV.
                Response.Clear()
                Response.ContentType = "text/csv"
                Response.AddHeader("Content-Disposition", "attachment; filename=ErrorConsole.csv")
            End If
            ' Removes the columns from the caller's DataTable itself; names it lacks are skipped.
            For Each Name In ColumnsToRemove
                If DataTable.Columns.Contains(Name) Then DataTable.Columns.Remove(Name)
            Next
            ' Non-empty headings go out one per line in this fixed order, not the parameter order,
            ' so ColumnHeadingSpacer sits just above the column names.
            For Each Heading In {SpreadsheetTitle, SubHeading, DateHeading, EmptyLine, PageTitle, CopyrightHeading, GroupHeading, ColumnHeadingSpacer}
                If Heading <> "" Then Output.WriteLine(Heading)
            Next
            If Not ExcludeHeaders Then Output.WriteLine(CSVLine(DataTable.Columns.Cast(Of DataColumn).Select(Function(Column) Column.ColumnName)))
            For Each Row As DataRow In DataTable.Rows
                Output.WriteLine(CSVLine(Row.ItemArray))
            Next
            ' Response.End stops the page after the CSV, so no page markup follows it in the
            ' download.
            If Download Then Response.End()
        End Sub

        Private Shared Function CSVLine(Fields As IEnumerable) As String
            Return String.Join(",", Fields.Cast(Of Object).Select(Function(Value)
                Dim Field = Convert.ToString(Value)
                ' Only fields holding a comma, quote, CR or LF are quoted, with inner quotes
                ' doubled: Disk, "C" becomes "Disk, ""C"""; DBNull and Nothing give empty fields.
                If Field.IndexOfAny((",""" & vbCrLf).ToCharArray()) < 0 Then Return Field
                Return """" & Field.Replace("""", """""") & """"
            End Function))
        End Function

    End Class

End Namespace
