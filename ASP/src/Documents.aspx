<%@ Page Language="VB" AutoEventWireup="false" AspCompat="true" Debug="true" Inherits="Documents"
    CodeBehind="Documents.aspx.vb" %>

<!DOCTYPE html PUBLIC "-//W3C//DTD XHTML 1.0 Transitional//EN" "http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd">

<html xmlns="http://www.w3.org/1999/xhtml">
<head id="head" runat="server">
    <link href="CMSWebServices.css" type="text/css" rel="stylesheet" />
</head>
<body id="bodyDocuments" runat="server">
    <form id="frmUpload" runat="server">
    <div id="divUpload" runat="server">
        <font class="Header">Upload File</font><br />
        <table border="0" width="100%">
            <tr class="InputSmall">
                <td colspan="2"><asp:FileUpload ID="fileUploadDocument" runat="server" Height="23px" ApplyStyleSheetSkin="true"
                        Width="445px" /></td>
            </tr>
            <tr class="InputSmall">
                <td>Name:</td>
                <td><asp:TextBox runat="server" ID="txtName" CssClass="InputSmall" ApplyStyleSheetSkin="true"
                        MaxLength="100" Width="350" />
                    Document
                    Type:
                    <asp:TextBox runat="server" ID="txtDocumentType" CssClass="InputSmall" ApplyStyleSheetSkin="true"
                        MaxLength="100" Width="350" />
                    Notes:
                    <asp:TextBox runat="server" ID="txtNotes" CssClass="InputSmall" ApplyStyleSheetSkin="true"
                        Rows="5" TextMode="multiline" Width="350" />
                    <asp:Button runat="server" ID="cmdSubmit" Text="Submit" ApplyStyleSheetSkin="true"
                        OnClientClick="cmdSubmit_onclick();" />
                </td>
            </tr>
            <tr class="InputSmall">
                <td align="center" colspan="2">
                    <asp:CheckBox ID="chkUploadAnotherDocument" ApplyStyleSheetSkin="true" Text="Upload another document"
                        runat="server" ToolTip="Check this to leave this window open so you can upload/attach another document." />
                </td>
            </tr>
        </table>
    </div>
    <div id="divDelete" runat="server" style="display:none">
        <span class="PageHeader">Deleting Document...</span>
    </div>
    </form>
</body>
</html>

<script type="text/javascript">

    function cmdSubmit_onclick() {
        document.getElementById("<%= cmdSubmit.ClientID  %>").disabled = true;
    }

    function outputMessage(sMessage) {
        document.all("spanMessage").innerText = sMessage;
    }
</script>
