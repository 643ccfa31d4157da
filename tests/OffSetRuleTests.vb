Imports Xunit

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class OffSetRuleTests

    Private Const conRow1 As String = "DataGrid2$ctl01$"
    Private Const conRow2 As String = "DataGrid2$ctl02$"
    Private Const conDetail1 As String = conRow1 & "DataList1$ctl00$"
    Private Const conDetail2 As String = conRow2 & "DataList1$ctl00$"

    <Fact>
    Public Sub SaveData_RefusesANegativeAdjustmentAndCountsTheAdjustmentInTheTotal()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conRow2 & "TBdgAdjustMoney", "-5")

        Assert.Equal("第2筆調整數不得為負數。", objPage.Text("LBMsg"))
        objPage.Post("BtnSave", conRow2 & "TBdgAdjustMoney", "", conRow1 & "TBdgAdjustMoney", "1")
        Assert.Equal("第1筆預算超出原簽證剩餘金額。", objPage.Text("LBMsg"))
    End Sub

    ''' <summary>
    ''' With TBModFlag 5, a detail with no outlay is refused. With flag 1, the same blank outlay
    ''' saves.
    ''' </summary>
    <Fact>
    Public Sub SaveData_WantsAnOutlayOnlyUnderModFlags2And3And5()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd", "TBModFlag", "5").Post("BtnSave", conDetail1 & "DDLdlOulName", "")

        Assert.Equal("第1筆 用途別不得為空白，請重新選擇用途別。", objPage.Text("LBMsg"))
        objPage = WebPage.Open().Post("BtnAdd", "TBModFlag", "1").Post("BtnSave", conDetail1 & "DDLdlOulName", "")
        Assert.Equal("save", objPage.Text("LBStatus"))
    End Sub

    ''' <summary>
    ''' With the settings the finally block restores ("1", "0"), the overspend message blocks the
    ''' save. "1", "1" saves but still alerts the message. "0", "0" saves without any check or
    ''' alert.
    ''' </summary>
    <Fact>
    Public Sub SaveData_ChecksTheBudgetAsTheSettingsSay()
        ' Plan P02's budget for outlay 31 is already overspent by 100 (seed).
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conDetail2 & "TBdlAcvMoney", "100")

        Assert.Equal("計畫P02 用途別31 預算來源01 經資門2 單位D01 已支用超出預算 100 元。", objPage.Text("LBMsg"))
        Assert.Equal("add", objPage.Text("LBStatus"))
        Try
            WebPage.SetBudgetSettings("1", "1")
            objPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conDetail2 & "TBdlAcvMoney", "100")
            Assert.Equal("save", objPage.Text("LBStatus"))
            Assert.Contains("alert(""計畫P02 用途別31", objPage.Html)
            WebPage.SetBudgetSettings("0", "0")
            objPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conDetail2 & "TBdlAcvMoney", "100")
            Assert.Equal("save", objPage.Text("LBStatus"))
            Assert.DoesNotContain("alert(", objPage.Html)
        Finally
            ' Restores the settings the other tests expect, even when an assert above fails.
            WebPage.SetBudgetSettings("1", "0")
        End Try
    End Sub

    <Fact>
    Public Sub SaveData_ClosesALineOnlyOnAnExactTotal()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnSave")

        Assert.True(objPage.Checked(conRow1 & "CBdgClose"))
        objPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conDetail1 & "TBdlAcvMoney", "600")
        Assert.False(objPage.Checked(conRow1 & "CBdgClose"))
    End Sub

    <Fact>
    Public Sub SaveData_SavesABlankDetailOnlyWithAnAdjustment()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnSave")

        Assert.False(objPage.Has(conDetail2 & "TBdlAcvMoney"))
        objPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conRow2 & "TBdgAdjustMoney", "10")
        Assert.Equal("0", objPage.Value(conDetail2 & "TBdlAcvMoney"))
        Assert.Equal("490", objPage.Value(conRow2 & "TBdgAcvMoney"))
    End Sub

    ''' <summary>
    ''' A GBA row with a plan chosen is saved and then shows only that plan. A GBA row with neither
    ''' a plan nor an outlay is dropped, yet the save still succeeds.
    ''' </summary>
    <Fact>
    Public Sub SaveData_SavesOnlyGbaRowsWithAPlanOrAnOutlay()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post(conDetail1 & "BtnGBA")

        objPage.Post("BtnSave", conDetail1 & "DataList2$ctl00$DDLdl2Plan", "115:P02")
        Assert.Equal({"P02 設備購置"}, objPage.Options(conDetail1 & "DataList2$ctl00$DDLdl2Plan"))
        objPage = WebPage.Open().Post("BtnAdd").Post(conDetail1 & "BtnGBA").Post("BtnSave")
        Assert.Equal("save", objPage.Text("LBStatus"))
        Assert.False(objPage.Has(conDetail1 & "DataList2$ctl00$DDLdl2Plan"))
    End Sub

    <Fact>
    Public Sub BtnGBA_RemovesOnlyTheGbaRowOfItsOwnDetailRow()
        Const conSplit As String = conRow2 & "DataList1$ctl01$"
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post(conRow2 & "BtnSplit").Post(conDetail2 & "BtnGBA")

        ' A GBA row with no plan chosen is dropped at the next postback, so each gets one first.
        objPage.Post(conSplit & "BtnGBA", conDetail2 & "DataList2$ctl00$DDLdl2Plan", "115:P01")
        objPage.Post(conSplit & "BtnGBA", conSplit & "DataList2$ctl00$DDLdl2Plan", "115:P01")
        Assert.False(objPage.Has(conSplit & "DataList2$ctl00$DDLdl2Plan"))
        Assert.True(objPage.Has(conDetail2 & "DataList2$ctl00$DDLdl2Plan"))
    End Sub

    ''' <summary>
    ''' Add and Delete start disabled, while Edit stays enabled. Setting TBModFlag 2 and TBUserLevel
    ''' 1 enables both Add and Delete.
    ''' </summary>
    <Fact>
    Public Sub SetBtnStatusByVisaMoneyLeft_TurnsOffAddWhenNothingIsLeftAndDeleteAfterAVoucher()
        ' Record 3's one line is used up by an offset with voucher V001 (seed).
        Dim objPage As WebPage = WebPage.Open().Post(Nothing, "TBAcmNo", "3", "TBAcmNoPrv", "3", "TBWordNum", "W003")

        Assert.False(objPage.Enabled("BtnAdd"))
        Assert.False(objPage.Enabled("BtnDelete"))
        Assert.True(objPage.Enabled("BtnEdit"))
        objPage.Post(Nothing, "TBModFlag", "2", "TBUserLevel", "1")
        Assert.True(objPage.Enabled("BtnAdd"))
        Assert.True(objPage.Enabled("BtnDelete"))
    End Sub

End Class
