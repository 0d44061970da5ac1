Partial Public Class upload

    '''<summary>
    '''divContent control.
    '''</summary>
    Protected WithEvents divContent As Global.System.Web.UI.HtmlControls.HtmlGenericControl
End Class
