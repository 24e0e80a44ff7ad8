' Empty page class that declares only its form control.
Partial Public Class test
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

End Class
