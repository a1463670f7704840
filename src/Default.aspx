<%@ Page AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="WebService2010Only._Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title></title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
