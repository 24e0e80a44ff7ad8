<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="test.aspx.vb" Inherits="test" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head runat="server">
    <title></title>
</head>
<body>
    <form id="form1" runat="server">
    <div>
        The time is <%= Now %>...
        <br />
        <br />
        If you see the time above, ASP.NET is working.
    </div>
    </form>
</body>
</html>
