Imports Xunit

''' <summary>
''' One test a job of the two controls, through the example page. Grid row N is "ctl0N"; its detail
''' rows are "DataList1$ctl00", "DataList1$ctl01" and so on.
''' </summary>
Public Class OffSetJobTests

    ''' <summary>
    ''' Field names are given as endings, because WebPage picks the first field whose full name ends
    ''' with the given text; the trailing "$" lets a control name be appended to these prefixes
    ''' directly.
    ''' </summary>
    Private Const conRow1 As String = "DataGrid2$ctl01$"
    Private Const conRow2 As String = "DataGrid2$ctl02$"
    Private Const conDetail1 As String = conRow1 & "DataList1$ctl00$"
    ' Record 4's one line is paid in year 116; payment 2 has offset 100 of it, with a GBA row (seed).
    Private Shared ReadOnly strRecord4() As String = {"TBAcmNo", "4", "TBAcmNoPrv", "4", "TBPayYear", "116", "TBWordNum", "W004"}

    <Fact>
    Public Sub View_ShowsSavedDetailsAndGbaRowsReadOnly()
        Dim objPage As WebPage = WebPage.Open().Post(Nothing, "DDLAcpPayNo1", "2")

        Assert.Equal("700", objPage.Value(conRow1 & "TBdgAcvMoney"))
        Assert.False(objPage.Enabled(conRow1 & "TBdgAcvMoney"))
        Assert.Equal("300", objPage.Value(conDetail1 & "TBdlAcvMoney"))
        Assert.False(objPage.Enabled(conDetail1 & "TBdlAcvMoney"))
        Assert.Equal({"P01 行政管理"}, objPage.Options(conDetail1 & "DDLdlPlanName"))
        Assert.Equal({"3101 機械設備"}, objPage.Options(conDetail1 & "DataList2$ctl00$DDLdl2Oul"))
        Assert.False(objPage.Has(conRow2 & "DataList1$ctl00$TBdlAcvMoney"))
    End Sub

    <Fact>
    Public Sub AddData_StartsOneDetailPerLineWithMoneyLeft()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd")

        Assert.Equal("700", objPage.Value(conDetail1 & "TBdlAcvMoney"))
        Assert.Equal("", objPage.Value(conRow2 & "DataList1$ctl00$TBdlAcvMoney"))
        Assert.Contains("P02 設備購置", objPage.Options(conDetail1 & "DDLdlPlanName"))
        Assert.Equal({"......", "2101   差旅費", "2102   印刷費"}, objPage.Options(conDetail1 & "DDLdlOulName"))
        Assert.False(objPage.Enabled(conRow1 & "BtnSplit"))
        Assert.True(objPage.Enabled(conRow2 & "BtnSplit"))
    End Sub

    <Fact>
    Public Sub BtnSplit_AddsADetailRowUnderItsLine()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post(conRow2 & "BtnSplit")

        Assert.True(objPage.Has(conRow2 & "DataList1$ctl01$TBdlAcvMoney"))
        Assert.False(objPage.Has(conRow1 & "DataList1$ctl01$TBdlAcvMoney"))
    End Sub

    ''' <summary>
    ''' BtnGBA toggles: its text turns to 刪除 once a GBA row exists, and back to GBA when the row is
    ''' removed. The final part repeats the add on record 4, whose line is paid in year 116.
    ''' </summary>
    <Fact>
    Public Sub BtnGBA_AddsAGbaRowAndRemovesItAgain()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post(conDetail1 & "BtnGBA")

        Assert.Equal("刪除", objPage.Value(conDetail1 & "BtnGBA"))
        Assert.Contains("P02 設備購置", objPage.Options(conDetail1 & "DataList2$ctl00$DDLdl2Plan"))
        ' Post changes this same object, so its return value can be ignored here.
        objPage.Post(conDetail1 & "BtnGBA")
        Assert.Equal("GBA", objPage.Value(conDetail1 & "BtnGBA"))
        Assert.False(objPage.Has(conDetail1 & "DataList2$ctl00$DDLdl2Plan"))
        objPage = WebPage.Open().Post(Nothing, strRecord4).Post("BtnAdd").Post(conDetail1 & "BtnGBA")
        Assert.Equal("刪除", objPage.Value(conDetail1 & "BtnGBA"))
    End Sub

    <Fact>
    Public Sub SaveData_SavesANewOffsetAndShowsItReadOnly()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnSave")

        Assert.Equal("save", objPage.Text("LBStatus"))
        Assert.Equal("0", objPage.Value(conRow1 & "TBdgAcvMoney"))
        Assert.Equal("700", objPage.Value(conDetail1 & "TBdlAcvMoney"))
        Assert.False(objPage.Enabled(conDetail1 & "TBdlAcvMoney"))
    End Sub

    <Fact>
    Public Sub SaveData_RefusesMoreThanTheLineHasLeft()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnSave", conDetail1 & "TBdlAcvMoney", "800")

        Assert.Equal("第1筆預算超出原簽證剩餘金額。", objPage.Text("LBMsg"))
        Assert.Equal("add", objPage.Text("LBStatus"))
        Assert.Equal("0", WebPage.Scalar("SELECT COUNT(*) FROM ActPayVisa1 WHERE acmNo = 1 AND acpPayNo1 = 1"))
    End Sub

    <Fact>
    Public Sub EditData_ReplacesTheSavedDetails()
        Dim objPage As WebPage = WebPage.Open().Post(Nothing, "DDLAcpPayNo1", "2").Post("BtnEdit")

        Assert.Equal("1,000", objPage.Value(conRow1 & "TBdgAcvMoney"))
        objPage.Post("BtnSave", conDetail1 & "TBdlAcvMoney", "400")
        Assert.Equal("600", objPage.Value(conRow1 & "TBdgAcvMoney"))
        Assert.Equal("400", objPage.Value(conDetail1 & "TBdlAcvMoney"))
        Assert.False(objPage.Has(conRow1 & "DataList1$ctl01$TBdlAcvMoney"))
        ' Open reloads the seed data, so the edit made above does not carry over to record 4.
        objPage = WebPage.Open().Post(Nothing, strRecord4).Post(Nothing, "DDLAcpPayNo1", "2").Post("BtnEdit")
        objPage.Post("BtnSave", conDetail1 & "TBdlAcvMoney", "150")
        Assert.Equal("save", objPage.Text("LBStatus"))
        Assert.Equal("116:P02", WebPage.Scalar("SELECT acpPayYear || ':' || acvPlanCode FROM ActPayVisa1GBA WHERE acmNo = 4"))
    End Sub

    <Fact>
    Public Sub DeleteData_RemovesTheDetailAndGbaRows()
        Dim objPage As WebPage = WebPage.Open().Post(Nothing, "DDLAcpPayNo1", "2").Post("BtnDelete")

        Assert.Equal("1,000", objPage.Value(conRow1 & "TBdgAcvMoney"))
        Assert.False(objPage.Has(conDetail1 & "TBdlAcvMoney"))
        Assert.Equal("0", WebPage.Scalar("SELECT COUNT(*) FROM ActPayVisa1GBA WHERE acmNo = 1 AND acpPayNo1 = 2"))
        WebPage.Open().Post(Nothing, strRecord4).Post(Nothing, "DDLAcpPayNo1", "2").Post("BtnDelete")
        Assert.Equal("0", WebPage.Scalar("SELECT COUNT(*) FROM ActPayVisa1GBA WHERE acmNo = 4"))
    End Sub

    ''' <summary>
    ''' Cancel drops the unsaved detail rows, and the line shows its stored amount left again.
    ''' </summary>
    <Fact>
    Public Sub CancelData_ShowsTheStoredRowsAgain()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd").Post("BtnCancel")

        Assert.Equal("cancel", objPage.Text("LBStatus"))
        Assert.False(objPage.Has(conDetail1 & "TBdlAcvMoney"))
        Assert.Equal("700", objPage.Value(conRow1 & "TBdgAcvMoney"))
    End Sub

    ''' <summary>
    ''' The total adds every detail amount on screen, including grouped decimals: 700 + 1,250.5 =
    ''' 1,950.5.
    ''' </summary>
    <Fact>
    Public Sub GetTotalOffSetMoney_AddsTheDetailAmountsOnScreen()
        Dim objPage As WebPage = WebPage.Open().Post("BtnAdd")

        Assert.Equal("700", objPage.Text("LBTotal"))
        objPage.Post(Nothing, conRow2 & "DataList1$ctl00$TBdlAcvMoney", "1,250.5")
        Assert.Equal("1,950.5", objPage.Text("LBTotal"))
    End Sub

    ''' <summary>
    ''' The date memo is matched after surrounding spaces are removed. A memo that matches no line
    ''' gives 0.
    ''' </summary>
    <Fact>
    Public Sub GetPayVisaDataNo_FindsTheLineOfADateMemo()
        Dim objPage As WebPage = WebPage.Open().Post(Nothing, "TBDateMemo", "1150315")

        Assert.Equal("1", objPage.Text("LBDataNo"))
        Assert.Equal("2", objPage.Post(Nothing, "TBDateMemo", " 1150401 ").Text("LBDataNo"))
        Assert.Equal("0", objPage.Post(Nothing, "TBDateMemo", "1159999").Text("LBDataNo"))
    End Sub

    ''' <summary>
    ''' With no payment chosen, no detail rows appear. Choosing 2 shows its stored 300.
    ''' </summary>
    <Fact>
    Public Sub GetAcpPayNo1_ChoosesTheOffsettingPaymentShown()
        Dim objPage As WebPage = WebPage.Open().Post(Nothing, "DDLAcpPayNo1", "")

        Assert.False(objPage.Has(conDetail1 & "TBdlAcvMoney"))
        Assert.Equal("300", objPage.Post(Nothing, "DDLAcpPayNo1", "2").Value(conDetail1 & "TBdlAcvMoney"))
    End Sub

End Class
