Option Strict On
Option Explicit On


Partial Public Class UCActPay1

    '''<summary>
    '''TBAcpMarkDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告項目移至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBAcpMarkDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBPayMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告項目移至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBPayMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLAcpPayNo1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告項目移至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLAcpPayNo1 As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBGroupNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告項目移至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBGroupNo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBPayMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告項目移至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBPayMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnPhrase 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告項目移至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnPhrase As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
