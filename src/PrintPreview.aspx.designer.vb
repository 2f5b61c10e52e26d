Partial Public Class Common_PrintPreview

    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents hdncurrency As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected WithEvents frmPrintPreview As Global.System.Web.UI.HtmlControls.HtmlForm

End Class
