' Shows the error console to users with the security-admin role for it, lists entries in two
' Telerik grids, and lets them export or purge those entries. The first load checks session
' status, adds styling, redirects anyone without the role, and turns off purging when the session
' marks a passive node. Each grid pulls its rows from a separate ErrorConsole query in
' NeedDataSource and formats its DebugDateTime column for the session's culture. The export writes
' a CSV of a third query straight to the response. A purge deletes the data and then rebinds both
' grids so they query again.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.SessionState
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports Telerik.Web.UI
Imports Telerik.Web.UI.GridExcelBuilder
Imports Passwordstate

Partial Class admin_errorconsole_default
    Inherits Page
    Implements IRequiresSessionState

#Region " Page Load & Misc Functions "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, so postbacks from the export and purge buttons skip the
        ' role check and setup here.
        If Not Page.IsPostBack Then
            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            If Not SecurityAdmin.QueryIfSecurityAdminRole("PS Error Console") Then
                ' Passing True ends the response, so nothing after this runs for a user without
                ' the role.
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If

            If Session("PassiveNode") = True Then
                PurgeButton.Enabled = False
                ' Clearing OnClientClick removes any client script the button carries, and the
                ' disabled CSS class changes how it looks.
                PurgeButton.OnClientClick = Nothing
                PurgeButton.CssClass = "stLink_Disabled"
            End If
        End If
    End Sub

#End Region

#Region " Export Button Events "

    Protected Sub ExportButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportButton.Click
        Dim ExcludeHeaders As Boolean = False

        ' The export uses a different query from either grid, so the file need not match what is
        ' on screen.
        Dim DataTable As DataTable = ErrorConsole.QueryErrorConsoleData_Plus_AV()
        Dim Template As String = "G"
        Dim SpreadsheetTitle As String = ""
        Dim SubHeading As String = ""
        Dim DateHeading As String = ""
        Dim EmptyLine As String = ""
        Dim PageTitle As String = ""
        Dim CopyrightHeading As String = ""
        Dim ColumnHeadingSpacer As String = ""
        Dim GroupHeading As String = ""
        Dim WidthsFromExcel As String = ""
        Dim FootingSpacer As String = ""

        ' Declares a one-element array because the upper bound is 0, and the helper drops the
        ' DebugID column from the output.
        Dim ColumnsToRemove(0) As String
        ColumnsToRemove(0) = "DebugID"

        ' Writes to Response.Output, so the CSV goes into this response's body. All the heading
        ' arguments are empty strings.
        Common.CreateCSVfile(ExcludeHeaders, DataTable, Template, SpreadsheetTitle, SubHeading, DateHeading, EmptyLine, PageTitle, CopyrightHeading, ColumnHeadingSpacer, GroupHeading, WidthsFromExcel, FootingSpacer, Response.Output, True, ColumnsToRemove)

    End Sub

#End Region

#Region " RadGrid Events "

    ''' <summary>
    ''' Grid 1 re-queries whenever it needs data. The date format comes from UserCultureInfo when
    ''' that is set, and from CultureInfo otherwise. For example, en-US gives "{0:M/d/yyyy h:mm:ss
    ''' tt}".
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        RadGrid1.DataSource = ErrorConsole.QueryErrorConsoleData

        With CType(RadGrid1.Columns.FindByUniqueName("DebugDateTime"), GridBoundColumn)
            If Session("UserCultureInfo").ToString() <> "" Then
                ' False means useUserOverride is off, so the culture's default patterns are used
                ' rather than the server user's own settings.
                Dim format As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                .DataFormatString = "{0:" & format.ShortDatePattern & " " & format.LongTimePattern & "}"
            Else
                Dim format As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                .DataFormatString = "{0:" & format.ShortDatePattern & " " & format.LongTimePattern & "}"
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same as grid 1, but fed by the _AV query. Any change to the formatting must be made in both
    ''' handlers.
    ''' </summary>
    Protected Sub RadGrid2_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid2.NeedDataSource
        RadGrid2.DataSource = ErrorConsole.QueryErrorConsoleData_AV

        With CType(RadGrid2.Columns.FindByUniqueName("DebugDateTime"), GridBoundColumn)
            If Session("UserCultureInfo").ToString() <> "" Then
                Dim format As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                .DataFormatString = "{0:" & format.ShortDatePattern & " " & format.LongTimePattern & "}"
            Else
                Dim format As System.Globalization.DateTimeFormatInfo = New System.Globalization.CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                .DataFormatString = "{0:" & format.ShortDatePattern & " " & format.LongTimePattern & "}"
            End If
        End With
    End Sub

    ''' <summary>
    ''' Removes every filter-menu entry not in the allowed list. The index only advances when an
    ''' entry is kept, because RemoveAt shifts later items down. For example, with [NoFilter,
    ''' Between, Contains], Between is removed at index 1, and Contains moves into index 1 and is
    ''' checked next.
    ''' </summary>
    Private Sub RadGrid1_Init(sender As Object, e As EventArgs) Handles RadGrid1.Init
        Dim LoopCount As Integer
        Dim SubMenu = RadGrid1.FilterMenu

        LoopCount = 0
        While LoopCount < SubMenu.Items.Count
            If SubMenu.Items(LoopCount).Text = "NoFilter" Or _
                    SubMenu.Items(LoopCount).Text = "Contains" Or _
                    SubMenu.Items(LoopCount).Text = "DoesNotContain" Or _
                    SubMenu.Items(LoopCount).Text = "StartsWith" Or _
                    SubMenu.Items(LoopCount).Text = "EndsWith" Or _
                    SubMenu.Items(LoopCount).Text = "EqualTo" Or _
                    SubMenu.Items(LoopCount).Text = "NotEqualTo" Or _
                    SubMenu.Items(LoopCount).Text = "GreaterThan" Or _
                    SubMenu.Items(LoopCount).Text = "LessThan" Or _
                    SubMenu.Items(LoopCount).Text = "GreaterThanOrEqualTo" Or _
                    SubMenu.Items(LoopCount).Text = "LessThanOrEqualTo" Then
                LoopCount = LoopCount + 1
            Else
                SubMenu.Items.RemoveAt(LoopCount)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Same pruning for grid 2. The allowed list must be kept in step with grid 1's.
    ''' </summary>
    Private Sub RadGrid2_Init(sender As Object, e As EventArgs) Handles RadGrid2.Init
        Dim LoopCount As Integer
        Dim SubMenu = RadGrid2.FilterMenu

        LoopCount = 0
        While LoopCount < SubMenu.Items.Count
            If SubMenu.Items(LoopCount).Text = "NoFilter" Or _
                    SubMenu.Items(LoopCount).Text = "Contains" Or _
                    SubMenu.Items(LoopCount).Text = "DoesNotContain" Or _
                    SubMenu.Items(LoopCount).Text = "StartsWith" Or _
                    SubMenu.Items(LoopCount).Text = "EndsWith" Or _
                    SubMenu.Items(LoopCount).Text = "EqualTo" Or _
                    SubMenu.Items(LoopCount).Text = "NotEqualTo" Or _
                    SubMenu.Items(LoopCount).Text = "GreaterThan" Or _
                    SubMenu.Items(LoopCount).Text = "LessThan" Or _
                    SubMenu.Items(LoopCount).Text = "GreaterThanOrEqualTo" Or _
                    SubMenu.Items(LoopCount).Text = "LessThanOrEqualTo" Then
                LoopCount = LoopCount + 1
            Else
                SubMenu.Items.RemoveAt(LoopCount)
            End If
        End While
    End Sub

#End Region

#Region " Purge Button Events "

    ''' <summary>
    ''' Purges first, then calls Rebind to fire NeedDataSource on each grid, so both show the data
    ''' after the purge.
    ''' </summary>
    Protected Sub PurgeButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PurgeButton.Click
        ErrorConsole.PurgeErrorConsoleData()
        RadGrid1.Rebind()
        RadGrid2.Rebind()
    End Sub

#End Region

End Class
