<%-- Sign-in stand-in: the rest of the product signs users in. This page only puts the user code and the hospital code into the session and returns to ReturnUrl. --%>
<%@ Page Language="VB" %>
<%@ Import Namespace="Microsoft.VisualBasic" %>
<script runat="server">
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Request("UserCode") <> "" Then
            Session("UserCode") = Request("UserCode")
            Session("hoCode") = If(Request("hoCode"), "1")
            Response.Redirect(If(Request("ReturnUrl"), "~/Login.aspx"))
        End If
    End Sub
</script>
<html>
<body>
    <form method="get" action="Login.aspx">
        User code <input name="UserCode" /> Hospital code <input name="hoCode" value="1" />
        <input type="hidden" name="ReturnUrl" value="<%= HttpUtility.HtmlAttributeEncode(Request("ReturnUrl")) %>" />
        <input type="submit" value="Sign in" />
    </form>
</body>
</html>
