<%@ Page Language="VB" AspCompat="true" AutoEventWireup="false" CodeBehind="DD215_Report_PDF.aspx.vb" Inherits="DD215_Report_PDF" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="Head1" runat="server">
    <title>DD215 Output</title>
    <link href="CMSWebServices.css" rel="stylesheet" type="text/css" />
</head>
<body>
    <form id="form1" runat="server">
    <div>
    
    </div>
    </form>
</body>
</html>
