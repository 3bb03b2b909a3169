<%@ Page Language="VB" %>
<%-- Stand-in for the hospital's sign-in, not a real one: it checks nothing, only puts the user, store counter
     and hospital code into the session and goes on to the store's page. --%>
<script runat="server">
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If Request.HttpMethod = "POST" Then
            Session("UserCode") = Request.Form("UserCode")
            Session("StoreCounter") = Request.Form("StoreCounter")
            Session("HoCode") = Request.Form("HoCode")
            Response.Redirect("~/PharmacyStore/Stocksysatro.aspx")
        End If
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form method="post" action="SignIn.aspx">
        <p>User <input name="UserCode" value="STORE1" /></p>
        <p>Store counter <input name="StoreCounter" value="ST01" /></p>
        <p>Hospital <input name="HoCode" value="H01" /></p>
        <p><input type="submit" value="Sign in" /></p>
    </form>
</body>
</html>
