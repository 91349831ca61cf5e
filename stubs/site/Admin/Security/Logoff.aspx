<%@ Page Language="vb" AutoEventWireup="true" %>
<script runat="server">
    ' Stand-in for the host's sign-out page: forgets the signed-in user and returns to the page.
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        Response.Cookies.Add(New HttpCookie("user", "") With {.Expires = Date.Now.AddDays(-1)})
        Response.Redirect("~/Default.aspx?tabid=" & Request.QueryString("tabid"))
    End Sub
</script>
