Option Strict On
Option Explicit On


Partial Public Class FrmGBA2Default

    '''<summary>
    '''Head1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位移到設計工具檔案。
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
End Class
