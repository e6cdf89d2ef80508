<%@ Page Language="C#" AutoEventWireup="true" Inherits="SignInStub" %>
<%-- Stand-in for the hospital's sign-in page: see SignIn.aspx.vb. --%>
<!DOCTYPE html>
<html><head><title>Sign in (stand-in)</title></head>
<body>
<form method="get" action="SignIn.aspx">
  User <input name="UserCode" value="U001" /> Hospital <input name="HoCode" value="H01" /> Doctor <input name="DoCode" value="D001" />
  <input type="hidden" name="ReturnUrl" value="<%= HttpUtility.HtmlAttributeEncode(Request["ReturnUrl"]) %>" />
  <input type="submit" value="Sign in" />
</form>
</body></html>
