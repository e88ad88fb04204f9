'Stand-in for the program's sign-in service: a sign-in service is not rebuilt.
'It signs the staff member in with forms authentication and opens the request page for them.
Imports POSMySQL.POSControl

Public Class stubs_SignIn
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Request.HttpMethod <> "POST" Then Exit Sub
        Dim objDB As New CDBUtil
        Dim staffRoleID As Object
        Using objCnn As MySql.Data.MySqlClient.MySqlConnection = objDB.EstablishConnection
            staffRoleID = objDB.GetValue(objCnn, "SELECT StaffRoleID FROM staffs WHERE StaffID = @p0", Request.Form("StaffID"))
        End Using
        If staffRoleID Is Nothing Then
            Response.Write("No such staff")
            Response.End()
        End If
        System.Web.Security.FormsAuthentication.SetAuthCookie(Request.Form("StaffID"), False)
        Response.Redirect("../RequestDocument.aspx?LangID=" & Request.Form("LangID") & "&StaffID=" & Request.Form("StaffID") & "&StaffRoleID=" & staffRoleID & "&DocumentTypeID=17&InvenID=" & Request.Form("InvenID"))
    End Sub

End Class
