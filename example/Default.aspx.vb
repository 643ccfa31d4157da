' The example host page: it does the host page's part for the two controls and no more.
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected WithEvents UCActPay1 As AppCtrlOffSet.UCActPay1
    Protected WithEvents UCActPayVisa1 As AppCtrlOffSet.UCActPayVisa1
    Protected TBYear, TBMonth, TBAcmNo, TBAcmNoPrv, TBAcmNo1, TBPayYear, TBPayNo, TBWordNum, TBModFlag, TBUserLevel, TBDateMemo As TextBox
    Protected WithEvents BtnAdd, BtnEdit, BtnDelete, BtnSave, BtnCancel As Button
    Protected LBStatus, LBTotal, LBDataNo, LBMsg As Label

    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        ' FindControl looks the drop-down up by its ID inside UCActPay1. Items go in on the first
        ' request only: a blank entry, then 1 to 5, and "1" is selected after those items exist.
        Dim objDDL As DropDownList = CType(UCActPay1.FindControl("DDLAcpPayNo1"), DropDownList)
        Dim intI As Integer

        If Not IsPostBack Then
            objDDL.Items.Add("")
            For intI = 1 To 5
                objDDL.Items.Add(intI.ToString())
            Next
            objDDL.SelectedValue = "1"
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        With UCActPayVisa1
            ' Val reads the leading number of the text and gives 0 for empty or non-numeric text,
            ' and CInt rounds halves to even, so "12abc" gives 12 and "2.5" gives 2. The control
            ' gets these values on every load, before any button handler runs.
            .intCtrlDefYear = CInt(Val(TBYear.Text))
            .intCtrlDefMonth = CInt(Val(TBMonth.Text))
            .intCtrlAcmNo = CInt(Val(TBAcmNo.Text))
            .intCtrlAcmNoPrv = CInt(Val(TBAcmNoPrv.Text))
            .intCtrlAcmNo1 = CInt(Val(TBAcmNo1.Text))
            .intCtrlAcpPayYear = CInt(Val(TBPayYear.Text))
            .intCtrlAcpPayNo = CInt(Val(TBPayNo.Text))
            .strCtrlAcmWordNum = TBWordNum.Text
            .strCtrlModFlag = TBModFlag.Text
            .strCtrlUserLevel = CInt(Val(TBUserLevel.Text))
            .intCtrlAcpPayNo1 = UCActPay1.GetAcpPayNo1
            ' Page_Load runs before the click handlers, so the control sees the status stored at
            ' the end of the last request; & "" turns the missing entry of the first request into
            ' an empty string.
            .strCtrlWorkStatus = ViewState("WorkStatus") & ""
        End With
    End Sub

#Region "Buttons"
    Private Sub BtnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAdd.Click
        UCActPayVisa1.strCtrlWorkStatus = "add"
        UCActPayVisa1.AddData()
    End Sub

    Private Sub BtnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnEdit.Click
        UCActPayVisa1.strCtrlWorkStatus = "edit"
        UCActPayVisa1.EditData()
    End Sub

    Private Sub BtnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnDelete.Click
        UCActPayVisa1.DeleteData()
    End Sub

    Private Sub BtnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSave.Click
        Try
            UCActPayVisa1.SaveData()
        Catch ex As Exception
            ' Encoding comes before the replace, so the inserted <br /> tags stay markup while the
            ' message text itself is escaped.
            LBMsg.Text = Server.HtmlEncode(ex.Message).Replace(vbCrLf, "<br />")
        End Try
    End Sub

    Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
        UCActPayVisa1.CancelData()
    End Sub
#End Region

    ' The arguments come negated: True turns the button off.
    Private Sub UCActPayVisa1_SetBtnStatusByVisaMoneyLeft(ByVal parAddFlag As Boolean, ByVal parEditFlag As Boolean, ByVal parDelFlag As Boolean) Handles UCActPayVisa1.SetBtnStatusByVisaMoneyLeft
        ' Add, edit and delete stay off during an add or edit whatever the flags say; with status
        ' "add" only Save and Cancel are on.
        Dim bolWorking As Boolean = UCActPayVisa1.strCtrlWorkStatus = "add" OrElse UCActPayVisa1.strCtrlWorkStatus = "edit"

        BtnAdd.Enabled = Not parAddFlag AndAlso Not bolWorking
        BtnEdit.Enabled = Not parEditFlag AndAlso Not bolWorking
        BtnDelete.Enabled = Not parDelFlag AndAlso Not bolWorking
        BtnSave.Enabled = bolWorking
        BtnCancel.Enabled = bolWorking
    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRenderComplete
        Dim intAcvNo, intAcvSubNo As Integer

        ' PreRenderComplete follows the click handlers and the controls' PreRender, so the status
        ' stored here is the one left after this request's work, and the next Page_Load hands it
        ' back to the control.
        ViewState("WorkStatus") = UCActPayVisa1.strCtrlWorkStatus
        LBStatus.Text = UCActPayVisa1.strCtrlWorkStatus
        ' "#,0.##" groups thousands and shows up to two decimals: 12345.678 gives "12,345.68" and
        ' 0 gives "0".
        LBTotal.Text = Format(UCActPayVisa1.GetTotalOffSetMoney, "#,0.##")
        If TBDateMemo.Text <> "" Then
            ' LBDataNo shows intAcvNo, which stays 0 unless GetPayVisaDataNo sets it through its
            ' arguments; with an empty memo the label is left unchanged.
            UCActPayVisa1.GetPayVisaDataNo(TBDateMemo.Text, intAcvNo, intAcvSubNo)
            LBDataNo.Text = intAcvNo.ToString()
        End If
    End Sub

End Class
