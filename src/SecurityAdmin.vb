Namespace Passwordstate

    Public Class SecurityAdmin

        Public Shared Function QueryIfSecurityAdminRole(RoleName As String) As Boolean
            ' True when any SecurityAdministrators row pairs the session's UserID with RoleName.
            Return Common.Query("SELECT 1 FROM SecurityAdministrators WHERE UserID = @p0 AND RoleName = @p1", HttpContext.Current.Session("UserID"), RoleName).Rows.Count > 0
        End Function

    End Class

End Namespace
