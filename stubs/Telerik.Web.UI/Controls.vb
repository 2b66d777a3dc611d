' Stand-in for Telerik's commercial UI for ASP.NET AJAX controls: only what the page and its markup use.
Imports System.Data

''' <summary>
''' An empty control that renders nothing, unlike Telerik's RadScriptManager, which extends the
''' ASP.NET ScriptManager and emits script references.
''' </summary>
Public Class RadScriptManager
    Inherits Control
End Class

Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadCodeBlock
    Inherits Control
End Class

''' <summary>
''' A plain Panel, so posts inside it are full postbacks, unlike Telerik's RadAjaxPanel, which
''' updates its content by AJAX.
''' </summary>
Public Class RadAjaxPanel
    Inherits Panel
End Class

Public Class RadAjaxLoadingPanel
    Inherits Control
End Class

Public Class GridNeedDataSourceEventArgs
    Inherits EventArgs
End Class

Public Class GridBoundColumn
    Public Property DataField As String
    Public Property HeaderText As String
    Public Property UniqueName As String
    Public Property DataFormatString As String
End Class

Public Class GridColumnCollection
    Inherits List(Of GridBoundColumn)

    Public Function FindByUniqueName(UniqueName As String) As GridBoundColumn
        Return Find(Function(c) c.UniqueName = UniqueName)
    End Function
End Class

Public Class GridTableView
    ''' <summary>
    ''' Stored but ignored: this stub renders only the declared Columns, whereas Telerik's grid
    ''' creates columns from the data when this is true.
    ''' </summary>
    Public Property AutoGenerateColumns As Boolean
    Public ReadOnly Property Columns As New GridColumnCollection
End Class

Public Class GridFilterMenu
    Public ReadOnly Property Items As New ListItemCollection
End Class

<ParseChildren(True)>
Public Class RadGrid
    Inherits Control

    ' Each operator's RowFilter: {0} the column as text, {1} the column, {2} the value escaped for
    ' LIKE, {3} and {4} the first and second value (Between takes two, separated by a space).
    Private Shared ReadOnly Operators As New Dictionary(Of String, String) From {
        {"NoFilter", ""}, {"Contains", "{0} LIKE '*{2}*'"}, {"DoesNotContain", "NOT {0} LIKE '*{2}*'"},
        {"StartsWith", "{0} LIKE '{2}*'"}, {"EndsWith", "{0} LIKE '*{2}'"}, {"EqualTo", "{1} = '{3}'"},
        {"NotEqualTo", "{1} <> '{3}'"}, {"GreaterThan", "{1} > '{3}'"}, {"LessThan", "{1} < '{3}'"},
        {"GreaterThanOrEqualTo", "{1} >= '{3}'"}, {"LessThanOrEqualTo", "{1} <= '{3}'"},
        {"Between", "{1} >= '{3}' AND {1} <= '{4}'"}, {"NotBetween", "{1} < '{3}' OR {1} > '{4}'"},
        {"IsEmpty", "{0} = ''"}, {"NotIsEmpty", "{0} <> ''"}, {"IsNull", "{1} IS NULL"}, {"NotIsNull", "NOT {1} IS NULL"}}
    Private Bound As Boolean

    Public Event NeedDataSource(source As Object, e As GridNeedDataSourceEventArgs)
    Public Property DataSource As Object
    Public Property AllowFilteringByColumn As Boolean
    <PersistenceMode(PersistenceMode.InnerProperty)>
    Public ReadOnly Property MasterTableView As New GridTableView
    Public ReadOnly Property FilterMenu As New GridFilterMenu
    Public ReadOnly Property Columns As GridColumnCollection = MasterTableView.Columns

    Public Sub New()
        For Each Name In Operators.Keys
            FilterMenu.Items.Add(Name)
        Next
    End Sub

    Public Sub Rebind()
        RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs)
        Bound = True
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        If Not Bound Then Rebind()
        MyBase.OnPreRender(e)
    End Sub

    Protected Overrides Sub Render(w As HtmlTextWriter)
        Dim View As New DataView(DataSource)
        Dim Filters As New List(Of String)
        w.Write("<table id=""{0}""><tr>", ClientID)
        For Each Column In Columns
            w.Write("<th>{0}</th>", HttpUtility.HtmlEncode(Column.HeaderText))
        Next
        If AllowFilteringByColumn Then
            w.Write("</tr><tr>")
            For Each Column In Columns
                Dim Name = UniqueID & "$" & Column.UniqueName
                Dim Op = Page.Request.Form(Name & "$op"), Value = Page.Request.Form(Name & "$v") & ""
                If Op <> "" AndAlso Op <> "NoFilter" AndAlso FilterMenu.Items.FindByText(Op) IsNot Nothing Then
                    Dim Values = (Value & " ").Replace("'", "''").Split(" "c)
                    Filters.Add("(" & String.Format(Operators(Op), "Convert([" & Column.DataField & "], 'System.String')", "[" & Column.DataField & "]",
                        Regex.Replace(Value, "[\[\]*%]", "[$0]").Replace("'", "''"), Values(0), Values(1)) & ")")
                End If
                w.Write("<td><input name=""{0}$v"" value=""{1}"" /><select name=""{0}$op"">", Name, HttpUtility.HtmlEncode(Value))
                For Each Item As ListItem In FilterMenu.Items
                    w.Write("<option{1}>{0}</option>", Item.Text, If(Item.Text = Op, " selected", ""))
                Next
                w.Write("</select></td>")
            Next
            w.Write("<td><input type=""submit"" value=""Filter"" /></td>")
            View.RowFilter = String.Join(" AND ", Filters)
        End If
        w.Write("</tr>")
        For Each Row As DataRowView In View
            w.Write("<tr>")
            For Each Column In Columns
                Dim Text = If(Column.DataFormatString = "", Convert.ToString(Row(Column.DataField)), String.Format(Column.DataFormatString, Row(Column.DataField)))
                w.Write("<td>{0}</td>", HttpUtility.HtmlEncode(Text))
            Next
            w.Write("</tr>")
        Next
        w.Write("</table>")
    End Sub
End Class
