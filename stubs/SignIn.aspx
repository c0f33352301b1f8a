<%@ Page Language="C#" AutoEventWireup="false" Inherits="SignInStandIn" %>
<%-- Stand-in for the larger program's sign-in page (see stubs/SignIn.vb). --%>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="frmSignIn" runat="server">
        <asp:Label ID="lblMessage" runat="server" />
        <asp:TextBox ID="txtUserCode" runat="server" />
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" />
    </form>
</body>
</html>
