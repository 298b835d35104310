<%@ Page Language="VB" %>
<%--
  Stand-in for the hospital system's sign-in page, which is not part of this code. It checks no password:
  it puts the hospital code, user code and user name that the user gives into Session (HoCode, UserCode,
  UserName) and goes back to the page that sent the user here (the appointment page when it can't tell).
--%>
<script runat="server">
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Request.HttpMethod = "POST" Then
            Session("HoCode") = Request.Form("HoCode")
            Session("UserCode") = Request.Form("UserCode")
            Session("UserName") = Request.Form("UserName")
            Response.Redirect(If(String.IsNullOrEmpty(Request.QueryString("ReturnUrl")), "~/src/DL_DialysisAppoinmentHome.aspx", Request.QueryString("ReturnUrl")))
        End If
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form method="post">
        <p><label>Hospital code <input name="HoCode" /></label></p>
        <p><label>User code <input name="UserCode" /></label></p>
        <p><label>User name <input name="UserName" /></label></p>
        <p><input type="submit" value="Sign in" /></p>
    </form>
</body>
</html>
