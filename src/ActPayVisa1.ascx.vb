' Edits how the remaining amount of each line in DataGrid2 is split into detail rows (a DataList1
' nested in each grid item) and optional extra rows under each detail (a DataList2 nested in each
' detail item). objGrid2DT, objList1DT and objList2DT are the in-memory copies of those three
' levels. The host sets the public intCtrl and strCtrl fields, then calls AddData, EditData,
' SaveData, DeleteData or CancelData. strCtrlWorkStatus decides whether a request reads the tables
' back from the controls (add or edit, in Page_Load) or reloads them through the DQL getters (any
' other status, in Page_PreRender), after which PreRender binds grid, detail and extra levels in
' that order, each finding its rows through colon-joined keys kept in the ToolTips of LBdgAcvNo
' and LBdlNo. SaveData validates amounts and budgets in CheckAllInputData and writes through the
' DML insert calls, deleting the stored rows first when editing, and button availability goes back
' to the host through SetBtnStatusByVisaMoneyLeft.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ToolsFun

Partial Public Class UCActPayVisa1
    Inherits System.Web.UI.UserControl
    ''' <summary>
    ''' Department code that filters the department lists unless strCtrlModFlag is "2" (LoadDDLData)
    ''' or strLoadAllBgtDepFlag is "1" (BindList1Data). It is also the fallback selection for
    ''' DDLBgtDep when no unit code is given.
    ''' </summary>
    Public strCtrlBgtDepCode As String
    ''' <summary>
    ''' Default year passed to every getter, to GetBasicDataStopDate and to the budget check.
    ''' Together with intCtrlDefMonth it fixes the stop date that limits the base-data lists.
    ''' </summary>
    Public intCtrlDefYear As Integer
    Public intCtrlDefMonth As Integer
    ''' <summary>
    ''' Used only by the columns-only load in Page_Load and as a key of the rows UpdateDeleteData
    ''' removes. Every other query uses intCtrlAcmNoPrv in its place.
    ''' </summary>
    Public intCtrlAcmNo As Integer
    Public intCtrlAcmNo1 As Integer
    ''' <summary>
    ''' Passed to the getters in place of intCtrlAcmNo and written into the acmNoPrv column of every
    ''' detail and extra row built from the controls. UpdateAddData falls back to acmNo when that
    ''' column is 0 or empty.
    ''' </summary>
    Public intCtrlAcmNoPrv As Integer
    ''' <summary>
    ''' Payment keys of the record being worked on, 0 until the host sets them. intCtrlAcpPayNo and
    ''' intCtrlAcpPayNo1 also appear in the row filters of BtnGBA_Click and BindList2Data and in the
    ''' keys of new rows, so they must be set before any postback that adds or binds rows.
    ''' </summary>
    Public intCtrlAcpPayYear As Integer = 0
    Public intCtrlAcpPayNo As Integer = 0
    Public intCtrlAcpPayNo1 As Integer = 0
    ''' <summary>
    ''' Passed to the getters and, with single quotes doubled, into the extra SQL of the budget
    ''' check, which leaves out other payment numbers that share this value.
    ''' </summary>
    Public strCtrlAcmWordNum As String
    ''' <summary>
    ''' The three tables are plain instance fields, so they are empty at the start of every request.
    ''' Page_Load, AddData, EditData or Page_PreRender must fill them before any Load, Bind or Save
    ''' method touches them.
    ''' </summary>
    Dim objGrid2DT As DataTable
    Dim objList1DT As DataTable
    Dim objList2DT As DataTable

    ''' <summary>
    ''' Values used here are "add", "edit", "save", "cancel" and "". Only "add" and "edit" make the
    ''' posted controls the working data and the detail inputs editable; every other value makes
    ''' PreRender reload the stored rows.
    ''' </summary>
    Public strCtrlWorkStatus As String '紀錄儲存狀態
    ''' <summary>
    ''' Compared with "2" for the full-rights case in CheckBtnFun, for the all-department list in
    ''' LoadDDLData and in the split-button rule. It is compared with "2", "3" and "5" for the
    ''' outlay check in CheckAllInputData.
    ''' </summary>
    Public strCtrlModFlag As String
    ''' <summary>
    ''' Holds an Integer despite its prefix. The code treats levels 2 and below as the higher-rights
    ''' ones, so the default 9 falls in the restricted range.
    ''' </summary>
    Public strCtrlUserLevel As Integer = 9
    ''' <summary>
    ''' Set by BindList1Data for each detail row as it is bound, so after binding it reflects only
    ''' the last detail row of the last grid item. CheckBtnFun reads it right after that binding.
    ''' </summary>
    Public bolExchNoFlag As Boolean = False
    ''' <summary>
    ''' Reset to "0" at the start of BindGrid2Data and set to "1" when any grid row has a positive
    ''' VisaMoneyLeft.
    ''' </summary>
    Public strVisaMoneyLeftFlag As String
    ''' <summary>
    ''' "1" makes BindList1Data load every department into DLLdlBgtDepName instead of only
    ''' strCtrlBgtDepCode's department.
    ''' </summary>
    Public strLoadAllBgtDepFlag As String = "0" 'FOr 轉換繳庫

    ''' <summary>
    ''' Raised by CheckBtnFun with each flag negated, so a handler receives True for an action that
    ''' should be turned off.
    ''' </summary>
    Public Event SetBtnStatusByVisaMoneyLeft(ByVal parAddFlag As Boolean, ByVal parEditFlag As Boolean, ByVal parDelFlag As Boolean)

#Region "Public Propeties"

    ''' <summary>
    ''' Sums the TBdlAcvMoney boxes of every detail item in every grid item as they stand, so the
    ''' result reflects the posted values rather than the tables. Commas are removed before Val, so
    ''' "1,250.5" adds 1250.5 and an empty box adds 0. The property declares no type, so the Double
    ''' comes back as an Object; GetSumVisaMoney computes the same sum typed as Double.
    ''' </summary>
    Public ReadOnly Property GetTotalOffSetMoney
        Get
            Dim intDG1, intDG1DL As Integer
            Dim dbTotalOffSetMoney As Double
            Dim objDL As DataList
            Dim objTB As TextBox

            dbTotalOffSetMoney = 0
            '計算本次更正簽證多少金額
            For intDG1 = 0 To DataGrid2.Items.Count - 1
                objDL = DirectCast(DataGrid2.Items(intDG1).FindControl("DataList1"), DataList)
                ' Grid items whose template has no DataList1, and detail items without the amount
                ' box, are skipped instead of failing.
                If Not objDL Is Nothing Then
                    For intDG1DL = 0 To objDL.Items.Count - 1
                        objTB = DirectCast(objDL.Items(intDG1DL).FindControl("TBdlAcvMoney"), TextBox)
                        If Not objTB Is Nothing Then
                            dbTotalOffSetMoney = dbTotalOffSetMoney + Val(Replace(objTB.Text, ",", ""))
                        End If
                    Next
                End If
            Next

            Return dbTotalOffSetMoney

        End Get


    End Property

#End Region

#Region "Pasge Event"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A new control instance has no tables, so each one is created here first. The grid query
        ' carries the extra condition " And 1=2 ", which no row can satisfy, so only the columns
        ' of that table matter. The rows of the list tables are also replaced, either by the Save
        ' calls below in add or edit mode or by PreRender otherwise.
        If objGrid2DT Is Nothing Then
            objGrid2DT = DB.OffSet.DAT.DQL.GetActPayVisaDT(intCtrlDefYear, intCtrlAcmNo, 0, 0, 0, 0, "1", 0, Nothing, Nothing, Nothing, Nothing, " And 1=2 ", Nothing)
        End If
        If objList1DT Is Nothing Then
            objList1DT = DB.OffSet.DAT.DQL.GetActPayVisa1DT(intCtrlDefYear, 1, -1, 1, 0, 1, 1, Nothing, Nothing, Nothing, Nothing)
        End If
        If objList2DT Is Nothing Then
            objList2DT = DB.OffSet.DAT.DQL.GetActPayVisa1GBADT(intCtrlDefYear, 1, 1, 1, 1, 1, 1, Nothing, Nothing)
        End If

        ' In add or edit mode the posted control values are the working data. They are copied back
        ' into the three tables before any button handler runs, so handlers such as BtnSplit_Click
        ' and BtnGBA_Click work on what the user typed.
        If strCtrlWorkStatus = "add" Or strCtrlWorkStatus = "edit" Then
            SaveGrid2Data()
            SaveList1Data()
            SaveList2Data()
        End If
    End Sub

    ''' <summary>
    ''' PreRender runs after the event handlers, so it sees the status the host and the handlers
    ''' left for this request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Outside add and edit the tables are reloaded with the host's current keys and any posted
        ' input is dropped. After a save (status "save"), a cancel or a delete, the user therefore
        ' sees the stored state.
        If strCtrlWorkStatus <> "edit" And strCtrlWorkStatus <> "add" Then
            objGrid2DT = DB.OffSet.DAT.DQL.GetActPayVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, "1", intCtrlDefMonth, Nothing, Nothing, Nothing, Nothing, Nothing, strCtrlAcmWordNum)
            objList1DT = DB.OffSet.DAT.DQL.GetActPayVisa1DT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayNo, intCtrlAcpPayNo1, "1", 0, Nothing, Nothing, Nothing, Nothing)
            objList2DT = DB.OffSet.DAT.DQL.GetActPayVisa1GBADT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, 0, Nothing, Nothing)
        End If
        ' The order matters. LoadList1Data finds DataList1 inside the grid items and filters by
        ' the LBdgAcvNo ToolTip that BindGrid2Data writes. LoadList2Data likewise needs the LBdlNo
        ' ToolTip from BindList1Data. CheckBtnFun reads TBdgAcvMoney and bolExchNoFlag, which the
        ' grid and detail binding set.
        LoadGrid2Data()
        BindGrid2Data()
        LoadList1Data()
        BindList1Data()
        LoadList2Data()
        BindList2Data()
        CheckBtnFun()
    End Sub

    ''' <summary>
    ''' Works out which of the host's add, edit and delete actions are allowed and reports them
    ''' through SetBtnStatusByVisaMoneyLeft.
    ''' </summary>
    Private Sub CheckBtnFun()
        Dim intDG1 As Integer
        Dim bolAddFlag, bolEditFlag, bolDelFlag As Boolean

        bolAddFlag = False
        bolEditFlag = False
        bolDelFlag = False
        Dim Tb As TextBox
        '續辦案件 
        If strCtrlModFlag = "2" AndAlso strCtrlUserLevel <= 2 Then
            bolAddFlag = True
            bolEditFlag = True
            bolDelFlag = True
        Else
            ' Add is allowed as soon as one grid row shows an amount other than exactly "0" or
            ' empty. The test uses the formatted text, so "1,200" or "0.5" counts, and an empty
            ' grid leaves add off.
            For intDG1 = 0 To DataGrid2.Items.Count - 1
                Tb = DirectCast(DataGrid2.Items(intDG1).FindControl("TBdgAcvMoney"), TextBox)
                If Tb.Text = "0" Or Tb.Text = "" Then
                    bolAddFlag = False
                Else
                    bolAddFlag = True
                    Exit For
                End If
            Next
            ' When the last bound detail row carries a voucher or transfer number, delete is
            ' blocked. Without such a number, edit and delete are both allowed.
            If bolExchNoFlag Then
                If (strCtrlUserLevel & "" <> "" OrElse strCtrlUserLevel < 2) Then
                    bolEditFlag = True
                Else
                    bolEditFlag = False
                End If
                bolDelFlag = False
            Else
                bolEditFlag = True
                bolDelFlag = True
            End If
        End If
        RaiseEvent SetBtnStatusByVisaMoneyLeft(Not bolAddFlag, Not bolEditFlag, Not bolDelFlag)

    End Sub


#End Region

    ''' <summary>
    ''' Fills DDLBgtDep. In mode "2" it lists every department current at the stop date and selects
    ''' parDepCode, falling back to strCtrlBgtDepCode when the argument is empty. Other modes list
    ''' only strCtrlBgtDepCode's department and leave the selection to SetItems.
    ''' </summary>
    Private Sub LoadDDLData(Optional ByVal parDepCode As String = Nothing)
        Dim objDDL As DropDownList
        Dim strStopDateValue As String
        Dim objDT As DataTable


        ' The stop date comes from the default year and month and is passed to every base-data
        ' lookup below.
        strStopDateValue = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)
        'GRid
        objDDL = DirectCast(Me.FindControl("DDLBgtDep"), DropDownList)
        ' Me.FindControl looks only in this control's own naming container. A DDLBgtDep placed
        ' inside a grid item would not be found, and the list would be left alone.
        If Not objDDL Is Nothing Then
            If strCtrlModFlag = "2" Then
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strStopDateValue, 0, False, Nothing, Nothing)
                ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)
                If parDepCode & "" = "" Then parDepCode = strCtrlBgtDepCode
                objDDL.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(objDDL.Items, parDepCode, False)
            Else
                objDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strCtrlBgtDepCode, Nothing, strStopDateValue, 0, False, Nothing, Nothing)
                ToolsFun.WebDDListFun.SetItems(objDDL, objDT, Nothing, Nothing, False, True)
            End If
        End If
    End Sub

#Region "Data Move Control"
    ''' <summary>
    ''' Starts a new entry. The tables are reloaded for the host's keys, then AddListRow(1, -1,
    ''' True, False) adds one detail row for each grid item whose amount box is positive, copying
    ''' that item's memo into it. The host must also set strCtrlWorkStatus to "add" before
    ''' PreRender; otherwise PreRender reloads the tables and the added rows are lost.
    ''' </summary>
    Public Sub AddData()
        TxtClear()
        BtnAddStatus()
        objGrid2DT = DB.OffSet.DAT.DQL.GetActPayVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, "1", intCtrlDefMonth, Nothing, Nothing, Nothing, strCtrlAcmWordNum, Nothing, Nothing)
        objList1DT = DB.OffSet.DAT.DQL.GetActPayVisa1DT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayNo, intCtrlAcpPayNo1, "1", 0, Nothing, Nothing, Nothing, Nothing)
        objList2DT = DB.OffSet.DAT.DQL.GetActPayVisa1GBADT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, 0, Nothing, Nothing)
        AddListRow(1, -1, True, False)
    End Sub

    ''' <summary>
    ''' Reloads the tables for the host's keys without adding rows. Like AddData, it relies on the
    ''' host setting strCtrlWorkStatus to "edit" so that PreRender binds these tables instead of
    ''' reloading them.
    ''' </summary>
    Public Sub EditData()
        BtnAddStatus()
        objGrid2DT = DB.OffSet.DAT.DQL.GetActPayVisaDT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, "1", intCtrlDefMonth, Nothing, Nothing, Nothing, strCtrlAcmWordNum, Nothing, Nothing)
        objList1DT = DB.OffSet.DAT.DQL.GetActPayVisa1DT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayNo, intCtrlAcpPayNo1, "1", 0, Nothing, Nothing, Nothing, Nothing)
        objList2DT = DB.OffSet.DAT.DQL.GetActPayVisa1GBADT(intCtrlDefYear, intCtrlAcmNoPrv, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, 0, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Removes the stored detail and extra rows through UpdateDeleteData with the caller's
    ''' transaction; parSqlCm is not forwarded. Clearing the status makes PreRender reload from the
    ''' getters afterwards.
    ''' </summary>
    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
        UpdateDeleteData(, parTrans)
        strCtrlWorkStatus = ""
    End Sub

    ''' <summary>
    ''' Copies the controls into the tables, validates them, then inserts (add) or deletes and
    ''' reinserts (edit). A validation failure is thrown as an Exception whose message is the
    ''' CRLF-joined list of problems, and nothing has been written by then. A write that returns "N"
    ''' leaves the status unchanged.
    ''' </summary>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim strCheckFlag As String

        SaveGrid2Data()
        SaveList1Data()
        SaveList2Data()

        strCheckFlag = CheckAllInputData(parTrans)

        If strCheckFlag = "OK" Then
            ' The check ticks the close box of a line whose total is exact, so the details are
            ' read again before writing.
            SaveList1Data()
            ' The status chooses the write: "add" only inserts and "edit" deletes and reinserts.
            ' Any other status writes nothing, even after a passing check.
            If strCtrlWorkStatus = "add" Then
                If UpdateAddData(ParSqlTrans:=parTrans) = "Y" Then
                    BtnSaveStatus()
                    strCtrlWorkStatus = "save"
                End If
            ElseIf strCtrlWorkStatus = "edit" Then
                If UpdateEditData(, parTrans) = "Y" Then
                    BtnSaveStatus()
                    strCtrlWorkStatus = "save"
                End If
            End If
        Else
            Throw New Exception(strCheckFlag)
        End If
    End Sub

    ''' <summary>
    ''' "cancel" is neither add nor edit, so the next PreRender reloads the stored rows and unsaved
    ''' input is dropped.
    ''' </summary>
    Public Sub CancelData()
        BtnSaveStatus()
        strCtrlWorkStatus = "cancel"
    End Sub

    Public Sub BtnAddStatus()


    End Sub

    Public Sub BtnSaveStatus()

    End Sub


    Public Sub TxtClear()

    End Sub

#End Region

#Region "GridData Method"

#Region "GridData"
    ''' <summary>
    ''' DataBind recreates the grid items from objGrid2DT, one per row in table order. BindGrid2Data
    ''' relies on that order to pair item i with row i.
    ''' </summary>
    Private Sub LoadGrid2Data()
        DataGrid2.DataSource = objGrid2DT
        DataGrid2.DataBind()
    End Sub

    ''' <summary>
    ''' Fills each grid item's controls from the matching row of objGrid2DT. Every grid field is
    ''' read-only here because bolEditFlag never becomes True; only the detail rows can be edited.
    ''' </summary>
    Private Sub BindGrid2Data()
        Dim intDG1 As Integer
        Dim bolEditFlag As Boolean
        Dim objGrid As DataGrid
        Dim objTb As TextBox
        Dim objDdl As DropDownList
        Dim objCbx As CheckBox

        objGrid = DataGrid2
        '設定可編輯性
        bolEditFlag = False
        strVisaMoneyLeftFlag = "0"
        '===================綁資料====================
        If objGrid.Items.Count > 0 AndAlso objGrid2DT.Rows.Count > 0 Then
            For intDG1 = 0 To objGrid.Items.Count - 1
                If Not CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label) Is Nothing Then
                    ' The ten key parts are stored as
                    ' acmYear:acmNo:acvNo:acmNo1:acvNo1:acmNo2:acvNo2:acpPayYear:acpPayNo:acvSubNo,
                    ' the last seven through Val so that a null becomes 0. A row with 7, 5, 3,
                    ' four nulls, 7, 2 and 1 gives "7:5:3:0:0:0:0:7:2:1". Every other method that
                    ' needs a grid row's key splits this ToolTip, so the order must not change.
                    CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label).ToolTip = objGrid2DT.Rows(intDG1).Item("acmYear") & ":" & objGrid2DT.Rows(intDG1).Item("acmNo") & _
                                                                         ":" & objGrid2DT.Rows(intDG1).Item("acvNo") & ":" & Val(objGrid2DT.Rows(intDG1).Item("acmNo1") & "") & ":" & Val(objGrid2DT.Rows(intDG1).Item("acvNo1") & "") & _
                                                                         ":" & Val(objGrid2DT.Rows(intDG1).Item("acmNo2") & "") & ":" & Val(objGrid2DT.Rows(intDG1).Item("acvNo2") & "") & ":" & _
                                                                         Val(objGrid2DT.Rows(intDG1).Item("acpPayYear") & "") & ":" & Val(objGrid2DT.Rows(intDG1).Item("acpPayNo") & "") & ":" & Val(objGrid2DT.Rows(intDG1).Item("acvSubNo") & "")
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtYear"), TextBox)
                If Not objTb Is Nothing Then
                    ' Val turns an empty year or month into 0 instead of a blank.
                    objTb.Text = Val(objGrid2DT.Rows(intDG1).Item("acvBgtYear") & "")
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtMonth"), TextBox)
                If Not objTb Is Nothing Then
                    objTb.Text = Val(objGrid2DT.Rows(intDG1).Item("acvBgtMonth") & "")
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAccKindName"), TextBox)
                If Not objTb Is Nothing Then
                    objTb.Text = objGrid2DT.Rows(intDG1).Item("AccKindName") & ""
                    ' All grid boxes follow the same pattern: the name goes in Text and the code
                    ' in ToolTip. SaveGrid2Data and the detail fallbacks read the code back from
                    ' the ToolTip.
                    objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvAccKind") & ""
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtSourName"), TextBox)
                If Not objTb Is Nothing Then
                    objTb.Text = objGrid2DT.Rows(intDG1).Item("orgName") & ""
                    objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvBgtSourceCode") & ""
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtDepName"), TextBox)
                If Not objTb Is Nothing Then
                    objTb.Text = objGrid2DT.Rows(intDG1).Item("acvBgtDepName") & ""
                    objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvBgtDepCode") & ""
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBizName"), TextBox)
                If Not objTb Is Nothing Then
                    If objGrid2DT.Rows(intDG1).Item("BizName") & "" = "" Then
                        objTb.Text = ""
                        objTb.ToolTip = ""
                        objTb.Enabled = bolEditFlag
                    Else
                        objTb.Text = objGrid2DT.Rows(intDG1).Item("BizName") & ""
                        ' The ToolTip is "outlayYear:bizCode"; BindList1Data splits it both to
                        ' look up business plans and to preselect one.
                        objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(intDG1).Item("acvBizCode") & ""
                        objTb.Enabled = bolEditFlag
                    End If
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgPlanName"), TextBox)
                If Not objTb Is Nothing Then

                    ' The ShowCodeStyle setting is copied into the session on first use and reused
                    ' from there, so a later change to the setting reaches only new sessions. "1"
                    ' shows plnAliasNo before the name; any other value shows acvPlanCode.
                    If IsNothing(HttpContext.Current.Session("_ShowCodeStyle")) Then
                        HttpContext.Current.Session("_ShowCodeStyle") = ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                    End If

                    If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                        objTb.Text = objGrid2DT.Rows(intDG1).Item("plnAliasNo") & " " &
                                     objGrid2DT.Rows(intDG1).Item("PlanName") & ""
                    Else
                        objTb.Text = objGrid2DT.Rows(intDG1).Item("acvPlanCode") & " " & objGrid2DT.Rows(intDG1).Item("PlanName") & ""
                    End If
                    ' Whatever the display style, the ToolTip is "outlayYear:planCode".
                    ' BindList1Data preselects this value and SaveList2Data compares against it.
                    objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(intDG1).Item("acvPlanCode") & ""
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgOulName"), TextBox)
                If Not objTb Is Nothing Then
                    ' Without an outlay code both Text and ToolTip are blanked, which the later
                    ' steps treat as no outlay.
                    If objGrid2DT.Rows(intDG1).Item("acvOutlayCode") & "" <> "" Then
                        objTb.Text = objGrid2DT.Rows(intDG1).Item("acvOutlayCode") & " " & objGrid2DT.Rows(intDG1).Item("OulName") & ""
                        objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvOutlayYear") & ":" & objGrid2DT.Rows(intDG1).Item("acvOutlayCode") & ""
                    Else
                        objTb.Text = ""
                        objTb.ToolTip = ""
                    End If
                    objTb.Enabled = bolEditFlag
                End If

                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAcvMoney"), TextBox)
                If Not objTb Is Nothing Then
                    ' In edit mode the box shows the remaining amount plus TotalPayThisTime, so
                    ' 300 and 200 show "500". "#,0.##" adds thousands separators and keeps at most
                    ' two decimals, so 1234.5 shows "1,234.5".
                    If strCtrlWorkStatus = "edit" Then
                        objTb.Text = Format(Val(objGrid2DT.Rows(intDG1).Item("VisaMoneyLeft") & "") + _
                                               Val(objGrid2DT.Rows(intDG1).Item("TotalPayThisTime") & ""), "#,0.##")
                    Else
                        objTb.Text = Format(Val(objGrid2DT.Rows(intDG1).Item("VisaMoneyLeft") & ""), "#,0.##")
                    End If
                    objTb.Enabled = bolEditFlag
                    ' Only the stored VisaMoneyLeft decides the flag, not the edit-mode sum shown
                    ' in the box.
                    If strVisaMoneyLeftFlag = "0" Then
                        If Val(objGrid2DT.Rows(intDG1).Item("VisaMoneyLeft") & "") > 0 Then
                            strVisaMoneyLeftFlag = "1"
                        End If
                    End If
                End If


                objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAcvMemo"), TextBox)
                If Not objTb Is Nothing Then
                    objTb.Text = objGrid2DT.Rows(intDG1).Item("acvMemo") & ""
                    objTb.Enabled = bolEditFlag
                    objTb.ToolTip = objGrid2DT.Rows(intDG1).Item("acvMemo") & ""
                End If
                objCbx = CType(objGrid.Items(intDG1).FindControl("CBdgPrePayFlag"), CheckBox)
                If Not objTb Is Nothing Then
                    objCbx.Checked = (objGrid2DT.Rows(intDG1).Item("acvPrePayFlag") & "" = "1")
                    objCbx.Enabled = bolEditFlag
                End If

                objCbx = CType(objGrid.Items(intDG1).FindControl("CBdgInspect"), CheckBox)
                If Not objCbx Is Nothing Then
                    objCbx.Checked = (objGrid2DT.Rows(intDG1).Item("inspect") & "" = "1")
                    objCbx.Enabled = bolEditFlag
                End If

                ' DDLBgtDep is handled once, at the last grid item. Outside add and edit it gets a
                ' single item from that row's BgtDepName and acmBgtUnitNo; in add or edit
                ' LoadDDLData fills the full list and selects that unit.
                If intDG1 = objGrid.Items.Count - 1 Then
                    If strCtrlWorkStatus <> "edit" And strCtrlWorkStatus <> "add" Then
                        objDdl = DirectCast(Me.FindControl("DDLBgtDep"), DropDownList)
                        If Not objDdl Is Nothing Then
                            objDdl.Items.Clear()
                            Dim cls As New ListItem()
                            cls.Text = objGrid2DT.Rows(intDG1).Item("BgtDepName") & ""
                            cls.Value = objGrid2DT.Rows(intDG1).Item("acmBgtUnitNo") & ""
                            objDdl.Items.Add(cls)
                        End If
                    Else
                        LoadDDLData(objGrid2DT.Rows(intDG1).Item("acmBgtUnitNo") & "")
                    End If
                End If
            Next intDG1
        End If
        objGrid = Nothing
    End Sub

#End Region

    '將DATAGrid1 data 存到DS,將改後存回來
    Public Sub SaveGrid2Data()
        ' Rebuilds objGrid2DT from the grid's posted controls, one row per grid item in item
        ' order. Clear drops the rows but keeps the columns, so NewRow still has every column the
        ' getter returned.
        Dim intDG1 As Integer
        Dim objDR As DataRow
        Dim objGrid As DataGrid
        Dim objTb As TextBox
        Dim objDdl As DropDownList
        Dim objCbx As CheckBox
        Dim strKeyAry() As String
        '清空資料
        objGrid2DT.Clear()

        objGrid = DataGrid2
        '逐一處理DataGrid 的每一筆Row
        For intDG1 = 0 To objGrid.Items.Count - 1
            objDR = objGrid2DT.NewRow()
            If Not CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label) Is Nothing Then
                With CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
                    ' The LBdgAcvNo ToolTip must hold the ten parts written by BindGrid2Data; with
                    ' fewer parts the indexes below fail.
                    strKeyAry = .ToolTip.Split(CChar(":"))
                    objDR.Item("acmYear") = strKeyAry(0)
                    objDR.Item("acmNo") = strKeyAry(1)
                    objDR.Item("acvNo") = strKeyAry(2)
                    objDR.Item("acmNo1") = strKeyAry(3)
                    objDR.Item("acvNo1") = strKeyAry(4)
                    objDR.Item("acmNo2") = strKeyAry(5)
                    objDR.Item("acvNo2") = strKeyAry(6)
                    objDR.Item("acpPayYear") = strKeyAry(7)
                    objDR.Item("acpPayNo") = strKeyAry(8)
                    objDR.Item("acvSubNo") = strKeyAry(9)


                End With
            End If
            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtYear"), TextBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvBgtYear") = objTb.Text
            End If
            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtMonth"), TextBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvBgtMonth") = objTb.Text
            End If

            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAccKindName"), TextBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvAccKind") = objTb.ToolTip
                objDR.Item("AccKindName") = objTb.Text

            End If

            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtSourName"), TextBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvBgtSourceCode") = objTb.ToolTip
                objDR.Item("orgName") = objTb.Text
            End If

            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBgtDepName"), TextBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvBgtDepCode") = objTb.ToolTip
                objDR.Item("acvBgtDepName") = objTb.Text
            End If

            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgBizName"), TextBox)
            If Not objTb Is Nothing Then
                ' A colon after the first character splits "year:code". A ToolTip without a colon,
                ' or starting with one, is stored whole as the code and leaves acvOutlayYear
                ' untouched. The business, plan and outlay boxes all write acvOutlayYear, so the
                ' last of them with a colon wins.
                If objTb.ToolTip.IndexOf(":") > 0 Then
                    objDR.Item("acvOutlayYear") = objTb.ToolTip.Split(":")(0)
                    objDR.Item("acvBizCode") = objTb.ToolTip.Split(":")(1)
                Else
                    objDR.Item("acvBizCode") = objTb.ToolTip
                End If
                objDR.Item("BizName") = objTb.Text
            End If

            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgPlanName"), TextBox)
            Dim strAry() As String
            If Not objTb Is Nothing Then
                If objTb.ToolTip.IndexOf(":") > 0 Then
                    objDR.Item("acvOutlayYear") = objTb.ToolTip.Split(":")(0)
                    objDR.Item("acvPlanCode") = objTb.ToolTip.Split(":")(1)
                Else
                    objDR.Item("acvPlanCode") = objTb.ToolTip
                End If
                ' The display text is "code name", so the name is everything after the first word.
                ' "A12 Road work" gives "Road work" (Mid from position 3 + 2); a single word is
                ' kept whole.
                strAry = Trim(objTb.Text).Split(" ")
                If UBound(strAry) > 0 Then
                    objDR.Item("PlanName") = Mid(Trim(objTb.Text), Trim(strAry(0)).Length + 2, Trim(objTb.Text).Length)
                Else
                    objDR.Item("PlanName") = Trim(objTb.Text)

                End If
            End If
            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgOulName"), TextBox)

            If Not objTb Is Nothing Then
                If objTb.ToolTip.IndexOf(":") > 0 Then
                    objDR.Item("acvOutlayYear") = objTb.ToolTip.Split(":")(0)
                    objDR.Item("acvOutlayCode") = objTb.ToolTip.Split(":")(1)
                Else
                    objDR.Item("acvOutlayCode") = objTb.ToolTip
                End If
                strAry = Trim(objTb.Text).Split(" ")
                If UBound(strAry) > 0 Then
                    objDR.Item("OulName") = Mid(Trim(objTb.Text), Trim(strAry(0)).Length + 2, Trim(objTb.Text).Length)
                Else
                    objDR.Item("OulName") = Trim(objTb.Text)
                End If
            End If

            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAcvMoney"), TextBox)
            If Not objTb Is Nothing Then
                ' Commas are stripped before Val, so "1,200" becomes 1200, and an empty box
                ' becomes 0.
                objDR.Item("VisaMoneyLeft") = Val(Replace(objTb.Text, ",", ""))
            End If
            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAcvMemo"), TextBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvMemo") = objTb.Text
            End If

            objCbx = CType(objGrid.Items(intDG1).FindControl("CBdgPrePayFlag"), CheckBox)
            If Not objTb Is Nothing Then
                objDR.Item("acvPrePayFlag") = IIf(objCbx.Checked, "1", "0")
            End If

            objCbx = CType(objGrid.Items(intDG1).FindControl("CBdgInspect"), CheckBox)
            If Not objCbx Is Nothing Then
                objDR.Item("inspect") = IIf(objCbx.Checked, "1", "0")
            End If

            ' The single DDLBgtDep selection is copied into every row.
            objDdl = DirectCast(Me.FindControl("DDLBgtDep"), DropDownList)
            If Not objDdl Is Nothing Then
                objDR.Item("BgtDepName") = objDdl.SelectedItem.Text
                objDR.Item("acmBgtUnitNo") = objDdl.SelectedValue
            End If
            objGrid2DT.Rows.Add(objDR)
        Next intDG1
        objGrid = Nothing
    End Sub

#End Region

#Region "Grid2 Data Method"

    '綁定DataGrid 事件
    Private Sub DataGrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid2.ItemDataBound
        ' When clicked, each close checkbox calls the page script GetAutoAdjMoney with itself and
        ' its grid item index. The attribute is added whenever the grid is data-bound, which
        ' PreRender does on every request.
        Const conClose = "CBdgClose"
        If Not CType(e.Item.FindControl(conClose), CheckBox) Is Nothing Then
            CType(e.Item.FindControl(conClose), CheckBox).Attributes.Add("onclick", "GetAutoAdjMoney(this," & e.Item.ItemIndex & ");")
        End If

    End Sub

    Protected Sub DataGrid2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid2.SelectedIndexChanged


    End Sub


#End Region


#Region "DataList1 Data Method"

#Region "BindData"

    ''' <summary>
    ''' Binds each grid item's DataList1 to the detail rows whose ten key columns equal the parts of
    ''' that item's LBdgAcvNo ToolTip. The values go into the filter unquoted, so every part must be
    ''' numeric; BindGrid2Data ensures this for the seven parts it passes through Val.
    ''' </summary>
    Private Sub LoadList1Data()
        Dim intDG1 As Integer
        Const conAcmYear = "acmYear"
        Const conAcmNo = "acmNo"
        Const conAcvNo = "acvNo"
        Const conAcmNo1 = "acmNo1"
        Const conAcvNo1 = "acvNo1"
        Const conAcmNo2 = "acmNo2"
        Const conAcvNo2 = "acvNo2"
        Const conAcpPayYear = "acpPayYear"
        Const conAcpPayNo = "acpPayNo"
        Const conAcvSubNo = "acvSubNo"

        Dim objGrid As DataGrid
        Dim strAry() As String
        Dim objLb As Label

        objGrid = DataGrid2
        For intDG1 = 0 To objGrid.Items.Count - 1
            objLb = CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
            If Not objLb Is Nothing Then
                strAry = objLb.ToolTip.Split(":")
                objList1DT.DefaultView.RowFilter = " " & conAcmYear & " =" & strAry(0) & " And " & _
                                                conAcmNo & "=" & strAry(1) & " And " & _
                                                conAcvNo & "=" & strAry(2) & " And " & _
                                                conAcmNo1 & "=" & strAry(3) & " And " & _
                                                conAcvNo1 & "= " & strAry(4) & " And " & _
                                                conAcmNo2 & "=" & strAry(5) & " And " & _
                                                conAcvNo2 & "= " & strAry(6) & " And " & _
                                                conAcpPayYear & "=" & strAry(7) & " And " & _
                                                conAcpPayNo & "=" & strAry(8) & " And " & _
                                                conAcvSubNo & "=" & strAry(9)
                ' The DataList reads the view during DataBind, so changing RowFilter for the next
                ' grid item does not affect items already bound.
                CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList).DataSource = objList1DT.DefaultView()
                CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList).DataBind()
            End If
        Next
        objGrid = Nothing
    End Sub

    ''' <summary>
    ''' Appends detail rows to objList1DT. With parIndex -1 it visits every grid item; with a grid
    ''' index it forces the loop variable to that index and leaves after one pass. It adds parQty
    ''' rows for each visited item, and only items with a positive amount box qualify unless
    ''' parAddZeroData is True.
    ''' </summary>
    Private Sub AddListRow(Optional ByVal parQty As Integer = 1, Optional ByVal parIndex As Integer = -1, Optional ByVal parCopyFlag As Boolean = False, Optional ByVal parAddZeroData As Boolean = False)
        '當有資料小於第一層要加於第二層
        Dim intDG1, intQtyTimes As Integer
        Dim objDr As DataRow
        Dim intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo As Integer
        Dim strAry() As String
        Dim objLb As Label
        Dim objTb As TextBox, objTbVisaMoney As TextBox
        Dim objCb As CheckBox
        Dim bolFirstWorkFlag As Boolean = False '第一個有值的Flag


        '有多筆列data時
        With DataGrid2
            For intDG1 = 0 To .Items.Count - 1
                If parIndex > -1 Then intDG1 = parIndex
                objLb = CType(.Items(intDG1).FindControl("LBdgAcvNo"), Label)
                objTbVisaMoney = CType(.Items(intDG1).FindControl("TBdgAcvMoney"), TextBox)
                ' Val stops at the first comma, so "1,200" reads as 1 here. That is enough for the
                ' positive test; the amounts stored below strip the commas first.
                If Val(objTbVisaMoney.Text) > 0 OrElse parAddZeroData Then
                    If Not objLb Is Nothing Then
                        strAry = objLb.ToolTip.Split(":")
                        intAcmYear = CInt(strAry(0))
                        intAcmNo = CInt(strAry(1))
                        intAcvNo = CInt(strAry(2))
                        intAcmNo1 = CInt(strAry(3))
                        intAcvNo1 = CInt(strAry(4))
                        intAcmNo2 = CInt(strAry(5))
                        intAcvNo2 = CInt(strAry(6))

                        intAcpPayYear = CInt(strAry(7))
                        intAcpPayNo = CInt(strAry(8))
                        intAcvSubNo = CInt(strAry(9))
                        For intQtyTimes = 1 To parQty
                            objDr = objList1DT.NewRow()
                            objDr.Item("acmYear") = strAry(0)
                            objDr.Item("acmNo") = strAry(1)
                            objDr.Item("acvNo") = strAry(2)
                            objDr.Item("acmNo1") = strAry(3)
                            objDr.Item("acvNo1") = strAry(4)
                            objDr.Item("acmNo2") = strAry(5)
                            objDr.Item("acvNo2") = strAry(6)

                            objDr.Item("acpPayYear") = intAcpPayYear
                            objDr.Item("acpPayNo") = intAcpPayNo
                            objDr.Item("acvSubNo") = intAcvSubNo
                            ' acvSubNo1 is one more than the largest value the default view shows,
                            ' found by sorting descending: existing 1, 2 and 5 give 6, and an
                            ' empty table gives 1. Rows are added inside the loop, so parQty 3
                            ' after a maximum of 2 yields 3, 4 and 5. The sort is then set back to
                            ' acvSubNo ascending.
                            objList1DT.DefaultView.Sort = " acvSubNo1 Desc "
                            If objList1DT.DefaultView.Count > 0 Then
                                objDr.Item("acvSubNo1") = objList1DT.DefaultView(0).Item("acvSubNo1") + 1
                            Else
                                objDr.Item("acvSubNo1") = 1
                            End If
                            objList1DT.DefaultView.Sort = " acvSubNo Asc "
                            ' bolFirstWorkFlag is set once per call, not once per grid item. Only
                            ' the first row created from a positive amount gets that amount
                            ' (commas stripped), and every later row in the call, including those
                            ' of later grid items, gets a null amount. The copy flag only adds
                            ' copying the grid memo into the first row of each item.
                            If parCopyFlag AndAlso intQtyTimes = 1 Then
                                If bolFirstWorkFlag = False AndAlso (Val(Replace(objTbVisaMoney.Text, ",", ""))) > 0 Then
                                    bolFirstWorkFlag = True
                                    objDr.Item("acvMoney") = Val(Replace(objTbVisaMoney.Text, ",", ""))
                                Else
                                    objDr.Item("acvMoney") = DBNull.Value
                                End If

                                objDr.Item("acvMemo") = CType(.Items(intDG1).FindControl("TBdgAcvMemo"), TextBox).Text
                            Else
                                If bolFirstWorkFlag = False AndAlso (Val(Replace(objTbVisaMoney.Text, ",", ""))) > 0 Then
                                    bolFirstWorkFlag = True
                                    objDr.Item("acvMoney") = Val(Replace(objTbVisaMoney.Text, ",", ""))
                                Else
                                    objDr.Item("acvMoney") = DBNull.Value
                                End If
                            End If
                            ' The grid item's adjustment, repayment number and close state are
                            ' copied into each new row. A ticked box keeps the final date held in
                            ' its ToolTip, or takes the current time when the ToolTip is empty.
                            objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgAdjustMoney"), TextBox)
                            If Not objTb Is Nothing Then
                                objDr.Item("acvAdjustMoney") = Val(Replace(objTb.Text, ",", ""))
                            End If
                            objTb = CType(DataGrid2.Items(intDG1).FindControl("TBPayBackNo"), TextBox)
                            If Not objTb Is Nothing Then
                                objDr.Item("acvRePayNo") = objTb.Text
                            End If
                            objCb = CType(DataGrid2.Items(intDG1).FindControl("CBdgClose"), CheckBox)
                            If Not objCb Is Nothing Then
                                If objCb.Checked Then
                                    objDr.Item("acvFinalKind") = "1"
                                    objDr.Item("acvFinalDate") = IIf(objCb.ToolTip = "", System.DateTime.Now, objCb.ToolTip)
                                Else
                                    objDr.Item("acvFinalKind") = "0"
                                    objDr.Item("acvFinalDate") = DBNull.Value
                                End If

                            End If
                            objList1DT.Rows.Add(objDr)
                        Next
                    End If
                End If
                If parIndex > -1 Then Exit For
            Next intDG1
        End With
    End Sub


    ''' <summary>
    ''' Fills every detail item's controls from objList1DT and sets the grid item's split,
    ''' adjustment, repayment and close controls. It finds each row as DefaultView(intDList1) under
    ''' the same ten-part filter that LoadList1Data bound with, so the view and the DataList must
    ''' list the same rows in the same order. Nothing may add rows to the table or clear it between
    ''' LoadList1Data and this call.
    ''' </summary>
    Private Sub BindList1Data()
        Const conAcmYear = "acmYear"
        Const conAcmNo = "acmNo"
        Const conAcvNo = "acvNo"
        Const conAcmNo1 = "acmNo1"
        Const conAcvNo1 = "acvNo1"
        Const conAcmNo2 = "acmNo2"
        Const conAcvNo2 = "acvNo2"

        Const conAcpPayYear = "acpPayYear"
        Const conAcpPayNo = "acpPayNo"

        Const conAcvSubNo = "acvSubNo"

        Dim intDG1, intDList1 As Integer
        Dim objGrid As DataGrid
        Dim objTb As TextBox
        Dim strAry() As String
        Dim objDL As DataList
        Dim objDdl As DropDownList
        Dim objCbx As CheckBox
        Dim objLb As Label
        Dim objBtn As Button
        Dim cls As ListItem
        Dim objImg As Image
        Dim strStopDateValue As String
        Dim dbTotalBgtMoney, dbOneTotalBgtMoney As Double
        Dim strDepCode As String = ""
        Dim intPlanYear As Integer = 0
        Dim strNewKey As String = ""
        Dim objOulSL, objPlanSL As SortedList
        Dim bolNewDataFlag As Boolean

        strStopDateValue = DB.BaseSql.DAT.BaseFun.GetBasicDataStopDate(intCtrlDefYear, intCtrlDefMonth)

        dbTotalBgtMoney = 0 : dbOneTotalBgtMoney = 0
        ' In editable mode two SortedList caches of lookup tables are kept in ViewState. Cached
        ' plan and outlay lists therefore travel with the page from one postback to the next
        ' instead of being requested again.
        If strCtrlWorkStatus <> "edit" And strCtrlWorkStatus <> "add" Then
            bolNewDataFlag = False
        Else
            bolNewDataFlag = True
            If ViewState("objOulSL") Is Nothing Then
                ViewState("objOulSL") = New SortedList
            End If
            objOulSL = ViewState("objOulSL")
            If ViewState("objPlanSL") Is Nothing Then
                ViewState("objPlanSL") = New SortedList
            End If
            objPlanSL = ViewState("objPlanSL")
        End If
        Dim objDT, objOulDT, objDepDT As DataTable

        '單位名稱
        If strLoadAllBgtDepFlag = "1" Then
            objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, Nothing, Nothing, strStopDateValue, 0, False, Nothing, Nothing)
        Else
            objDepDT = DB.BasicData.DAT.BasicDataDT.GetDepDT(Nothing, strCtrlBgtDepCode, Nothing, strStopDateValue, 0, False, Nothing, Nothing)
        End If

        objGrid = DataGrid2
        ' strDepCode starts as the DDLBgtDep selection and is then replaced by each detail row's
        ' own department at DLLdlBgtDepName. The plan, business and outlay lists of a row, and of
        ' the rows after it, therefore use the most recent department.
        objDdl = DirectCast(Me.FindControl("DDLBgtDep"), DropDownList)
        If objDdl IsNot Nothing Then
            strDepCode = objDdl.SelectedValue
        End If
        '--

        Dim strOlTerms As String = System.Configuration.ConfigurationManager.AppSettings("OulTerms")

        ' dbTotalBgtMoney is the grid item's displayed amount and dbOneTotalBgtMoney is the
        ' running sum of its detail amounts. The split button compares the two at the item's last
        ' detail row.
        For intDG1 = 0 To objGrid.Items.Count - 1
            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAcvMoney"), TextBox)
            If Not objTb Is Nothing Then
                dbTotalBgtMoney = Val(Replace(objTb.Text, ",", ""))
            End If
            dbOneTotalBgtMoney = 0
            objLb = CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
            If Not objLb Is Nothing Then
                strAry = objLb.ToolTip.Split(":")
                objList1DT.DefaultView.RowFilter = " " & conAcmYear & " =" & strAry(0) & " And " & _
                                                conAcmNo & "=" & strAry(1) & " And " & _
                                                conAcvNo & "=" & strAry(2) & " And " & _
                                                conAcmNo1 & "=" & strAry(3) & " And " & _
                                                conAcvNo1 & "= " & strAry(4) & " And " & _
                                                conAcmNo2 & "=" & strAry(5) & " And " & _
                                                conAcvNo2 & "= " & strAry(6) & " And " & _
                                                conAcpPayYear & "=" & strAry(7) & " And " & _
                                                conAcpPayNo & "=" & strAry(8) & " And " & _
                                                conAcvSubNo & "=" & strAry(9)
                objDL = CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList)
            End If
            If Not objDL Is Nothing Then

                For intDList1 = 0 To objDL.Items.Count - 1
                    If bolNewDataFlag Then
                        Dim intSearchOutLayBgtYear As Integer = 0
                        Dim strSearchOutLayBgtCode As String = ""
                        If CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox) IsNot Nothing Then
                            If CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox).ToolTip <> "" Then
                                strAry = CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox).ToolTip.Split(":")
                                If UBound(strAry) = 1 Then
                                    intSearchOutLayBgtYear = CInt(Val(strAry(0)))
                                    strSearchOutLayBgtCode = strAry(1)
                                End If
                            End If
                        End If
                        objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intCtrlDefYear, Nothing, Nothing, strStopDateValue, Nothing, ":", False, 1, Nothing, Nothing, False, False)

                        intSearchOutLayBgtYear = 0
                        strSearchOutLayBgtCode = ""
                        If CType(DataGrid2.Items(intDG1).FindControl("TBdgOulName"), TextBox) IsNot Nothing Then
                            If CType(DataGrid2.Items(intDG1).FindControl("TBdgOulName"), TextBox).ToolTip <> "" Then
                                strAry = CType(DataGrid2.Items(intDG1).FindControl("TBdgOulName"), TextBox).ToolTip.Split(":")
                                If UBound(strAry) = 1 Then
                                    intSearchOutLayBgtYear = CInt(Val(strAry(0)))
                                    strSearchOutLayBgtCode = strAry(1)
                                End If
                            End If
                        End If

                        objOulDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intSearchOutLayBgtYear, strDepCode, strSearchOutLayBgtCode, Nothing, strStopDateValue, Nothing, ":", False, 1, Nothing, Nothing)
                    End If

                    ' A detail with a voucher or transfer number sets bolExchNoFlag. For user
                    ' levels above 2 it also turns bolNewDataFlag off, and nothing turns it back
                    ' on, so that row and every row bound after it in this call are read-only.
                    If (objList1DT.DefaultView(intDList1).Item("acvExchNo") & "") <> "" OrElse (objList1DT.DefaultView(intDList1).Item("acvTranBNo") & "") <> "" Then
                        bolExchNoFlag = True
                        If strCtrlUserLevel > 2 Then bolNewDataFlag = False
                    Else
                        bolExchNoFlag = False
                    End If

                    ' The image appears only when acvExchNo is not blank, with the number shown in
                    ' its ToolTip after a fixed label.
                    objImg = CType(objDL.Items(intDList1).FindControl("IMdlacvExchNo"), Image)
                    If Not objImg Is Nothing Then
                        objImg.ToolTip = IIf(Trim(objList1DT.DefaultView(intDList1).Item("acvExchNo") & "") <> "", "傳票號碼：", "") & _
                                            Trim(objList1DT.DefaultView(intDList1).Item("acvExchNo") & "")

                        If Trim(objImg.ToolTip) = "" Then
                            objImg.Visible = False
                        Else
                            objImg.Visible = True
                        End If
                    End If

                    ' LBdlNo's ToolTip is "acpPayYear:acpPayNo1:acvSubNo1", with the middle part
                    ' passed through Val, so a row with 7, null and 3 gives "7:0:3". SaveList1Data
                    ' reads parts 0 and 2; the extra-row methods read parts 1 and 2.
                    If Not CType(objDL.Items(intDList1).FindControl("LBdlNo"), Label) Is Nothing Then
                        With objList1DT.DefaultView
                            CType(objDL.Items(intDList1).FindControl("LBdlNo"), Label).ToolTip = .Item(intDList1).Item("acpPayYear") & ":" & Val(.Item(intDList1).Item("acpPayNo1") & "") & ":" & .Item(intDList1).Item("acvSubNo1")

                        End With
                    End If

                    '編輯權
                    '------常態填寫要有的----------
                    '單位
                    '用途別
                    objDdl = CType(objDL.Items(intDList1).FindControl("DDLdlAccKind"), DropDownList)
                    ' The account kind is not chosen per detail. The dropdown always holds one
                    ' item copied from the grid item's text and code, which SaveList1Data reads
                    ' back.
                    If Not objDdl Is Nothing Then
                        objDdl.Enabled = bolNewDataFlag
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgAccKindName"), TextBox)
                        cls = New ListItem()
                        cls.Text = objTb.Text
                        cls.Value = objTb.ToolTip

                        objDdl.Items.Clear()
                        objDdl.Items.Add(cls)

                    End If
                    '預算來源
                    objDdl = CType(objDL.Items(intDList1).FindControl("DDLdlBgtSour"), DropDownList)
                    If Not objDdl Is Nothing Then
                        objDdl.Enabled = bolNewDataFlag
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgBgtSourName"), TextBox)
                        If Not objTb Is Nothing Then
                            cls = New ListItem()
                            cls.Text = objTb.Text
                            cls.Value = objTb.ToolTip

                            objDdl.Items.Clear()
                            objDdl.Items.Add(cls)
                        End If
                    End If
                    '預算科目編號
                    objDdl = CType(objDL.Items(intDList1).FindControl("DLLdlBgtDepName"), DropDownList)
                    ' The department list is always refilled. The detail's own code and name are
                    ' selected when present, otherwise the grid item's, and the resulting value
                    ' becomes strDepCode for the lookups that follow.
                    If Not objDdl Is Nothing Then
                        WebDDListFun.SetItems(objDdl, objDepDT, Nothing, Nothing, False, True)

                        objDdl.Enabled = bolNewDataFlag
                        If objList1DT.DefaultView(intDList1).Item("acvBgtDepCode") & "" <> "" Then
                            objDdl.SelectedIndex = -1
                            WebDDListFun.SetItem(objDdl.Items, objList1DT.DefaultView(intDList1).Item("acvBgtDepCode") & "", objList1DT.DefaultView(intDList1).Item("acvBgtDepName") & "", -1)
                        Else
                            objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgBgtDepName"), TextBox)
                            If Not objTb Is Nothing Then
                                objDdl.SelectedIndex = -1
                                WebDDListFun.SetItem(objDdl.Items, objTb.ToolTip, objTb.Text, -1)
                            End If
                        End If
                        strDepCode = objDdl.SelectedValue
                    End If
                    '業務計畫
                    objDdl = CType(objDL.Items(intDList1).FindControl("DLLdlBizName"), DropDownList)
                    ' In editable mode the business list is requested for strDepCode and for the
                    ' year from the grid item's "year:code" ToolTip (0 when it has none). The
                    ' detail's "year:code" is selected, falling back to the grid item's ToolTip.
                    ' Otherwise a single item shows the detail's business or, when the detail has
                    ' none, the grid item's.
                    If Not objDdl Is Nothing Then
                        objDdl.Enabled = bolNewDataFlag
                        If bolNewDataFlag Then
                            Dim intSearchOutLayBgtYear As Integer = 0
                            Dim strSearchOutLayBgtCode As String = ""
                            If CType(DataGrid2.Items(intDG1).FindControl("TBdgBizName"), TextBox) IsNot Nothing Then
                                If CType(DataGrid2.Items(intDG1).FindControl("TBdgBizName"), TextBox).ToolTip <> "" Then
                                    strAry = CType(DataGrid2.Items(intDG1).FindControl("TBdgBizName"), TextBox).ToolTip.Split(":")
                                    If UBound(strAry) = 1 Then
                                        intSearchOutLayBgtYear = CInt(Val(strAry(0)))
                                        strSearchOutLayBgtCode = strAry(1)
                                    End If
                                End If
                            End If
                            Dim objBizDT As DataTable

                            objBizDT = DB.LSBAct.DAT.BaseCodeDT.GetDepBizDT(Nothing, intSearchOutLayBgtYear, Nothing, strDepCode, strStopDateValue)
                            WebDDListFun.SetItems(objDdl, objBizDT, Nothing, Nothing, False, True)

                            Dim strBizCode As String
                            If objList1DT.DefaultView(intDList1).Item("acvBizCode") & "" <> "" Then
                                strBizCode = objList1DT.DefaultView(intDList1).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(intDList1).Item("acvBizCode") & ""
                            Else
                                Dim tb As TextBox = DataGrid2.Items(intDG1).FindControl("TBdgBizName")
                                If tb IsNot Nothing Then
                                    strBizCode = tb.ToolTip
                                End If
                            End If

                            If strBizCode <> "" Then
                                objDdl.SelectedIndex = -1
                                WebDDListFun.SetItem(objDdl.Items, strBizCode, Nothing, -1)
                            End If

                        Else
                            If objList1DT.DefaultView(intDList1).Item("acvBizCode") & "" = "" Then
                                objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgBizName"), TextBox)
                                If Not objTb Is Nothing Then
                                    cls = New ListItem()
                                    cls.Text = objTb.Text
                                    cls.Value = objTb.ToolTip

                                    objDdl.Items.Clear()
                                    objDdl.Items.Add(cls)
                                End If
                            Else
                                cls = New ListItem()
                                cls.Text = objList1DT.DefaultView(intDList1).Item("BizName") & ""
                                cls.Value = objList1DT.DefaultView(intDList1).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(intDList1).Item("acvBizCode") & ""

                                objDdl.Items.Clear()
                                objDdl.Items.Add(cls)
                            End If
                        End If
                    End If
                    '預算計畫
                    objDdl = CType(objDL.Items(intDList1).FindControl("DDLdlPlanName"), DropDownList)
                    ' In editable mode the plan list comes from objPlanSL under a key built from
                    ' strDepCode and intPlanYear. While the cache holds 10 or fewer tables a new
                    ' one is stored; after that, lookups are fetched but not stored, so the cache
                    ' stops at 11 entries. The selection is the detail's "year:code" or, when that
                    ' is blank, the grid item's plan ToolTip.
                    If Not objDdl Is Nothing Then
                        objDdl.Enabled = bolNewDataFlag
                        If bolNewDataFlag Then
                            Dim intSearchOutLayBgtYear As Integer = 0
                            Dim strSearchOutLayBgtCode As String = ""
                            If CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox) IsNot Nothing Then
                                If CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox).ToolTip <> "" Then
                                    strAry = CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox).ToolTip.Split(":")
                                    If UBound(strAry) = 1 Then
                                        intSearchOutLayBgtYear = CInt(Val(strAry(0)))
                                        strSearchOutLayBgtCode = strAry(1)
                                    End If
                                End If
                            End If


                            If objPlanSL("PlanDT_" & strDepCode & " _" & intPlanYear) Is Nothing Then
                                If objPlanSL.Count > 10 Then
                                    objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intSearchOutLayBgtYear, strDepCode, Nothing, strStopDateValue, Nothing, ":", False, 1, " A.plnCategory Like '%_2'", Nothing, False, True)
                                Else
                                    objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(Nothing, intSearchOutLayBgtYear, strDepCode, Nothing, strStopDateValue, Nothing, ":", False, 1, " A.plnCategory Like '%_2'", Nothing, False, True)
                                    objPlanSL("PlanDT_" & strDepCode & " _" & intPlanYear) = objDT

                                End If
                            Else
                                objDT = DirectCast(objPlanSL("PlanDT_" & strDepCode & " _" & intPlanYear), DataTable)
                            End If


                            WebDDListFun.SetItems(objDdl, objDT, Nothing, Nothing, False, True)

                            Dim strBindPlancode As String
                            If objList1DT.DefaultView(intDList1).Item("acvPlanCode") & "" = "" Then
                                strBindPlancode = DirectCast(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox).ToolTip
                            Else

                                strBindPlancode = objList1DT.DefaultView(intDList1).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(intDList1).Item("acvPlanCode") & ""
                            End If
                            objDdl.SelectedIndex = -1
                            WebDDListFun.SetItem(objDdl.Items, strBindPlancode, Nothing, -1)
                        Else
                            ' Read-only mode shows one item. It is the grid item's plan when the
                            ' detail has none; otherwise it is the detail's plan, labelled by the
                            ' same ShowCodeStyle rule as BindGrid2Data, with "year:code" as its
                            ' value.
                            If objList1DT.DefaultView(intDList1).Item("acvPlanCode") & "" = "" Then
                                objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox)
                                If Not objTb Is Nothing Then
                                    cls = New ListItem()
                                    cls.Text = objTb.Text
                                    cls.Value = objTb.ToolTip

                                    objDdl.Items.Clear()
                                    objDdl.Items.Add(cls)
                                End If
                            Else
                                cls = New ListItem()
                                If IsNothing(HttpContext.Current.Session("_ShowCodeStyle")) Then
                                    HttpContext.Current.Session("_ShowCodeStyle") = ConfigurationSettings.AppSettings("ShowCodeStyle") & ""
                                End If
                                If HttpContext.Current.Session("_ShowCodeStyle") = "1" Then
                                    cls.Text = objList1DT.DefaultView(intDList1).Item("plnAliasNo") & " " &
                                               objList1DT.DefaultView(intDList1).Item("PlanName") & ""
                                Else
                                    cls.Text = objList1DT.DefaultView(intDList1).Item("acvPlanCode") & " " &
                                               objList1DT.DefaultView(intDList1).Item("PlanName") & ""
                                End If
                                cls.Value = objList1DT.DefaultView(intDList1).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(intDList1).Item("acvPlanCode") & ""

                                objDdl.Items.Clear()
                                objDdl.Items.Add(cls)
                            End If
                        End If

                        ' The plan's selected value has the form "year:code". The year becomes
                        ' intPlanYear and the code becomes strNewKey, which the outlay lookup just
                        ' below uses. A value without a colon is used whole as the key and leaves
                        ' intPlanYear from the earlier row.
                        strNewKey = objDdl.SelectedValue

                        If strNewKey.IndexOf(":") > 0 Then

                            intPlanYear = strNewKey.Split(":")(0)
                            strNewKey = strNewKey.Split(":")(1)
                        End If


                    End If
                    '業務計畫用途別
                    objDdl = CType(objDL.Items(intDList1).FindControl("DDLdlOulName"), DropDownList)
                    ' The outlay list is cached in objOulSL under plan code, department and plan
                    ' year, with the same more-than-10 limit. The OulTerms setting is passed as an
                    ' extra condition, and "......" is handed to SetItems as the first-entry text.
                    ' The selection uses the detail's "year:code" or the grid item's outlay
                    ' ToolTip, but it is applied only when the grid item has an outlay code.
                    If Not objDdl Is Nothing Then
                        objDdl.Enabled = bolNewDataFlag
                        If bolNewDataFlag Then
                            Dim intSearchOutLayBgtYear As Integer = 0
                            Dim strSearchOutLayBgtCode As String = ""
                            If CType(DataGrid2.Items(intDG1).FindControl("TBdgOulName"), TextBox) IsNot Nothing Then
                                If CType(DataGrid2.Items(intDG1).FindControl("TBdgOulName"), TextBox).ToolTip <> "" Then
                                    strAry = CType(DataGrid2.Items(intDG1).FindControl("TBdgOulName"), TextBox).ToolTip.Split(":")
                                    If UBound(strAry) = 1 Then
                                        intSearchOutLayBgtYear = CInt(Val(strAry(0)))
                                        strSearchOutLayBgtCode = strAry(1)
                                    End If
                                End If
                            End If

                            If objOulSL("OutlayDT_" & strNewKey & "_" & strDepCode & "_" & intPlanYear) Is Nothing Then
                                If objOulSL.Count > 10 Then

                                    objDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intPlanYear, strDepCode, strNewKey, Nothing, strStopDateValue, Nothing, ":", False, 1, strOlTerms, Nothing)
                                    WebDDListFun.SetItems(objDdl, objDT, "......", Nothing, False, True)
                                Else
                                    objOulSL("OutlayDT_" & strNewKey & "_" & strDepCode & "_" & intPlanYear) = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT(" DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", intPlanYear, strDepCode, strNewKey, Nothing, strStopDateValue, Nothing, ":", False, 1, strOlTerms, Nothing)
                                    objDT = objOulSL("OutlayDT_" & strNewKey & "_" & strDepCode & "_" & intPlanYear)
                                    WebDDListFun.SetItems(objDdl, objDT, "......", Nothing, False, True)
                                    objOulSL("OutlayDT_" & strNewKey & "_" & strDepCode & "_" & intPlanYear) = objDT
                                End If
                            Else
                                objDT = objOulSL("OutlayDT_" & strNewKey & "_" & strDepCode & "_" & intPlanYear)
                                WebDDListFun.SetItems(objDdl, objDT, "......", Nothing, False, True)
                                objOulSL("OutlayDT_" & strNewKey & "_" & strDepCode & "_" & intPlanYear) = objDT
                            End If
                            Dim strBindOutlaycode As String = ""
                            If objList1DT.DefaultView(intDList1).Item("acvOutlayCode") & "" <> "" Then
                                strBindOutlaycode = objList1DT.DefaultView(intDList1).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(intDList1).Item("acvOutlayCode") & ""
                            Else
                                strBindOutlaycode = intSearchOutLayBgtYear & ":" & strSearchOutLayBgtCode
                            End If
                            If strSearchOutLayBgtCode <> "" Then
                                objDdl.SelectedIndex = -1
                                WebDDListFun.SetItem(objDdl.Items, strBindOutlaycode, Nothing, -1)
                            End If
                        Else
                            ' Read-only mode shows a single "code name" item whose value is
                            ' "year:code", or empty when the detail has no outlay, and repeats the
                            ' text in the dropdown's ToolTip.
                            cls = New ListItem()
                            Dim strItemVal As String = ""
                            If objList1DT.DefaultView(intDList1).Item("acvOutlayCode") & "" <> "" Then
                                strItemVal = objList1DT.DefaultView(intDList1).Item("acvOutlayYear") & ":" & objList1DT.DefaultView(intDList1).Item("acvOutlayCode") & ""
                            End If
                            cls.Text = objList1DT.DefaultView(intDList1).Item("acvOutlayCode") & " " & objList1DT.DefaultView(intDList1).Item("OulName") & ""
                            cls.Value = strItemVal
                            objDdl.Items.Clear()
                            objDdl.Items.Add(cls)
                            objDdl.ToolTip = objList1DT.DefaultView(intDList1).Item("acvOutlayCode") & " " & objList1DT.DefaultView(intDList1).Item("OulName") & ""
                        End If
                    End If
                    '----------可以後填的-------
                    objTb = CType(objDL.Items(intDList1).FindControl("TBdlAcvMoney"), TextBox)
                    If Not objTb Is Nothing Then
                        dbOneTotalBgtMoney = dbOneTotalBgtMoney + Val(objList1DT.DefaultView(intDList1).Item("acvMoney") & "")
                        ' The split button is decided at the last detail of an editable grid item.
                        ' It is disabled in mode "2" for levels 2 and below; otherwise it is
                        ' enabled only while the detail sum differs from the grid amount. A grid
                        ' amount of 1,000 with details 600 and 400 disables it, while 600 alone
                        ' leaves it enabled. Read-only rows always disable it.
                        If bolNewDataFlag Then
                            If intDList1 = objDL.Items.Count - 1 Then
                                If strCtrlUserLevel <= 2 AndAlso strCtrlModFlag = "2" Then
                                    CType(DataGrid2.Items(intDG1).FindControl("BtnSplit"), Button).Enabled = False
                                Else
                                    If dbTotalBgtMoney = dbOneTotalBgtMoney Then
                                        CType(DataGrid2.Items(intDG1).FindControl("BtnSplit"), Button).Enabled = False
                                    Else
                                        CType(DataGrid2.Items(intDG1).FindControl("BtnSplit"), Button).Enabled = True
                                    End If
                                End If
                            End If
                        Else
                            CType(DataGrid2.Items(intDG1).FindControl("BtnSplit"), Button).Enabled = False
                        End If
                        ' In add mode a detail with a null amount keeps the text the list binding
                        ' gave the box, so a blank stays blank. In other modes a null is formatted
                        ' as "0".
                        If strCtrlWorkStatus = "add" Then
                            If objList1DT.DefaultView(intDList1).Item("acvMoney") & "" <> "" Then objTb.Text = Format(Val(objList1DT.DefaultView(intDList1).Item("acvMoney") & ""), "#,0.##")
                        Else
                            objTb.Text = Format(Val(objList1DT.DefaultView(intDList1).Item("acvMoney") & ""), "#,0.##")
                        End If
                        objTb.Enabled = bolNewDataFlag
                    End If

                    objTb = CType(objDL.Items(intDList1).FindControl("TBdlAcvMemo"), TextBox)
                    If Not objTb Is Nothing Then
                        objTb.Text = objList1DT.DefaultView(intDList1).Item("acvMemo") & ""
                        objTb.Enabled = bolNewDataFlag
                        objTb.ToolTip = objList1DT.DefaultView(intDList1).Item("acvMemo") & ""
                    End If
                    objCbx = CType(objDL.Items(intDList1).FindControl("CBdlPrePayFlag"), CheckBox)
                    If Not objCbx Is Nothing Then
                        objCbx.Checked = (objList1DT.DefaultView(intDList1).Item("acvPrePayFlag") & "" = "1")
                        objCbx.Enabled = bolNewDataFlag
                    End If
                    objCbx = CType(objDL.Items(intDList1).FindControl("CBdlInspect"), CheckBox)
                    If Not objCbx Is Nothing Then
                        objCbx.Checked = (objList1DT.DefaultView(intDList1).Item("inspect") & "" = "1")
                        objCbx.Enabled = bolNewDataFlag
                    End If
                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlExchNo"), Label)
                    If Not objLb Is Nothing Then
                        objLb.Text = objList1DT.DefaultView(intDList1).Item("acvExchNo") & ""
                    End If

                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlTranID"), Label)
                    If Not objLb Is Nothing Then
                        objLb.Text = objList1DT.DefaultView(intDList1).Item("acvTranID") & ""
                    End If
                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlTranBNo"), Label)
                    If Not objLb Is Nothing Then
                        objLb.Text = objList1DT.DefaultView(intDList1).Item("acvTranBNo") & ""
                    End If
                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlTranDTime"), Label)
                    If Not objLb Is Nothing Then
                        If objList1DT.DefaultView(intDList1).Item("acvTranDTime") & "" <> "" Then
                            ' The transfer time is shown as yyyy/MM/dd HH:mm:ss, the pattern
                            ' SaveList1Data parses back.
                            objLb.Text = Format(CDate(objList1DT.DefaultView(intDList1).Item("acvTranDTime") & ""), "yyyy/MM/dd HH:mm:ss")
                        Else
                            objLb.Text = ""
                        End If
                    End If
                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlTranUser"), Label)
                    If Not objLb Is Nothing Then
                        objLb.Text = objList1DT.DefaultView(intDList1).Item("acvTranUser") & ""
                    End If

                    '拆分用fileds
                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlExchNo1"), Label)
                    If Not objLb Is Nothing Then
                        objLb.Text = objList1DT.DefaultView(intDList1).Item("acvExchNo1") & ""
                    End If
                    objLb = CType(objDL.Items(intDList1).FindControl("LBdlTranID1"), Label)
                    If Not objLb Is Nothing Then
                        objLb.Text = objList1DT.DefaultView(intDList1).Item("acvTranID1") & ""
                    End If
                    objBtn = CType(objDL.Items(intDList1).FindControl("BtnGBA"), Button)
                    If Not objBtn Is Nothing Then
                        ' The GBA button carries the row's EditFlag in its ToolTip and follows the
                        ' row's edit state.
                        objBtn.ToolTip = objList1DT.DefaultView(intDList1).Item("EditFlag") & ""
                        objBtn.Enabled = bolNewDataFlag
                    End If
                    ' The grid item's adjustment, repayment number and close box are rewritten for
                    ' each detail row, so the last detail row's values are what remain. This
                    ' matches SaveList1Data, which stores these fields only on the last detail
                    ' row. Add mode blanks the two text boxes.
                    objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgAdjustMoney"), TextBox)
                    If Not objTb Is Nothing Then
                        If strCtrlWorkStatus <> "add" Then
                            objTb.Text = Format(Val(objList1DT.DefaultView(intDList1).Item("acvAdjustMoney") & ""), "#,0")
                        Else
                            objTb.Text = ""
                        End If
                        objTb.Enabled = bolNewDataFlag
                    End If

                    objTb = CType(DataGrid2.Items(intDG1).FindControl("TBPayBackNo"), TextBox)
                    If Not objTb Is Nothing Then
                        If strCtrlWorkStatus <> "add" Then
                            objTb.Text = objList1DT.DefaultView(intDList1).Item("acvRePayNo") & ""
                        Else
                            objTb.Text = ""
                        End If
                        objTb.Enabled = bolNewDataFlag
                    End If

                    objCbx = CType(DataGrid2.Items(intDG1).FindControl("CBdgClose"), CheckBox)
                    If Not objCbx Is Nothing Then
                        objCbx.Checked = (objList1DT.DefaultView(intDList1).Item("acvFinalKind") & "" = "1")
                        ' The close box's ToolTip keeps the stored final date, so AddListRow and
                        ' SaveList1Data keep that date instead of stamping the current time again.
                        objCbx.ToolTip = objList1DT.DefaultView(intDList1).Item("acvFinalDate") & ""
                        objCbx.Enabled = bolNewDataFlag
                    End If
                Next
            End If
            ' A grid item with no details yet has its split button follow the edit state. This is
            ' how the first detail row of an item can be created.
            If objDL.Items.Count = 0 Then
                If Not CType(DataGrid2.Items(intDG1).FindControl("BtnSplit"), Button) Is Nothing Then
                    CType(DataGrid2.Items(intDG1).FindControl("BtnSplit"), Button).Enabled = bolNewDataFlag
                End If
            End If
        Next
        objGrid = Nothing
    End Sub

    '將DataList1 data 存到DS
    Public Sub SaveList1Data()
        ' Rebuilds objList1DT from the detail controls, one row per DataList1 item. Each row is
        ' keyed by its grid item's ten ToolTip parts, takes acmNoPrv from the control field and
        ' takes acpPayYear and acvSubNo1 from the item's LBdlNo ToolTip. Rows follow grid order,
        ' then list order, which LoadList1Data and BindList1Data later rely on.
        Dim objDR As DataRow
        Dim intDG1, intDL1 As Integer
        Dim objGrid As DataGrid
        Dim strAry() As String
        Dim objLb As Label
        Dim objTb As TextBox
        Dim objDL As DataList
        Dim objDdl As DropDownList
        Dim objCbx As CheckBox
        Dim intAcmYear, intAcmNo, intAcvNo, intAcmNo1, intAcvNo1, intAcmNo2, intAcvNo2, intAcpPayYear, intAcpPayNo, intAcvSubNo As Integer
        '清空資料
        objList1DT.Clear()

        objGrid = DataGrid2
        For intDG1 = 0 To objGrid.Items.Count - 1
            objLb = CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
            If Not objLb Is Nothing Then
                strAry = objLb.ToolTip.Split(":")
                intAcmYear = CInt(strAry(0))
                intAcmNo = CInt(strAry(1))
                intAcvNo = CInt(strAry(2))
                intAcmNo1 = CInt(strAry(3))
                intAcvNo1 = CInt(strAry(4))
                intAcmNo2 = CInt(strAry(5))
                intAcvNo2 = CInt(strAry(6))
                intAcpPayYear = CInt(strAry(7))
                intAcpPayNo = CInt(strAry(8))
                intAcvSubNo = CInt(strAry(9))
            End If
            objDL = CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList)
            If Not objDL Is Nothing Then
                For intDL1 = 0 To objDL.Items.Count - 1
                    objDR = objList1DT.NewRow()
                    objDR.Item("acmYear") = intAcmYear
                    objDR.Item("acmNo") = intAcmNo
                    objDR.Item("acvNo") = intAcvNo
                    objDR.Item("acmNo1") = intAcmNo1
                    objDR.Item("acvNo1") = intAcvNo1
                    objDR.Item("acmNo2") = intAcmNo2
                    objDR.Item("acvNo2") = intAcvNo2
                    objDR.Item("acpPayYear") = intAcpPayYear
                    objDR.Item("acpPayNo") = intAcpPayNo
                    objDR.Item("acvSubNo") = intAcvSubNo
                    objDR.Item("acmNoPrv") = intCtrlAcmNoPrv

                    If Not CType(objDL.Items(intDL1).FindControl("LBdlNo"), Label) Is Nothing Then
                        ' acpPayYear from the detail's LBdlNo replaces the grid item's value set
                        ' just above.
                        objDR.Item("acpPayYear") = Val(CType(objDL.Items(intDL1).FindControl("LBdlNo"), Label).ToolTip.Split(":")(0))
                        ' acpPayNo1 comes from the control field, not from LBdlNo, so every detail
                        ' saved in this request carries intCtrlAcpPayNo1.
                        objDR.Item("acpPayNo1") = intCtrlAcpPayNo1
                        objDR.Item("acvSubNo1") = Val(CType(objDL.Items(intDL1).FindControl("LBdlNo"), Label).ToolTip.Split(":")(2))
                    End If

                    objDdl = CType(objDL.Items(intDL1).FindControl("DDLdlAccKind"), DropDownList)
                    If objDdl IsNot Nothing OrElse objDdl.SelectedValue <> "" Then
                        objDR.Item("acvAccKind") = objDdl.SelectedValue
                        objDR.Item("AccKindName") = objDdl.SelectedItem.Text
                    Else
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgAccKindName"), TextBox)
                        If Not objTb Is Nothing Then
                            objDR.Item("acvAccKind") = objTb.ToolTip
                            objDR.Item("AccKindName") = objTb.Text
                        End If
                    End If

                    objDdl = CType(objDL.Items(intDL1).FindControl("DDLdlBgtSour"), DropDownList)
                    ' An empty selection falls back to the grid item's code in ToolTip and name in
                    ' Text; the department below follows the same rule.
                    If objDdl IsNot Nothing AndAlso objDdl.SelectedValue <> "" Then
                        objDR.Item("acvBgtSourceCode") = objDdl.SelectedValue
                        objDR.Item("orgName") = objDdl.SelectedItem.Text
                    Else
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgBgtSourName"), TextBox)
                        If Not objTb Is Nothing Then
                            objDR.Item("acvBgtSourceCode") = objTb.ToolTip
                            objDR.Item("orgName") = objTb.Text
                        End If
                    End If

                    objDdl = CType(objDL.Items(intDL1).FindControl("DLLdlBgtDepName"), DropDownList)
                    If objDdl IsNot Nothing AndAlso objDdl.SelectedValue <> "" Then
                        objDR.Item("acvBgtDepCode") = objDdl.SelectedValue
                        objDR.Item("acvBgtDepName") = objDdl.SelectedItem.Text
                    Else
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgBgtDepName"), TextBox)
                        If Not objTb Is Nothing Then
                            objDR.Item("acvBgtDepCode") = objTb.ToolTip
                            objDR.Item("acvBgtDepName") = objTb.Text
                        End If
                    End If

                    objDdl = CType(objDL.Items(intDL1).FindControl("DLLdlBizName"), DropDownList)
                    If Not objDdl Is Nothing Then
                        If objDdl.SelectedValue <> "" Then
                            ' A "year:code" business value sets both columns. In the grid fallback
                            ' only the code part is kept, and acvOutlayYear is left to the plan
                            ' and outlay steps.
                            If objDdl.SelectedValue.IndexOf(":") > 0 Then
                                objDR.Item("acvOutlayYear") = objDdl.SelectedValue.Split(":")(0)
                                objDR.Item("acvBizCode") = objDdl.SelectedValue.Split(":")(1)
                            Else
                                objDR.Item("acvBizCode") = objDdl.SelectedValue
                            End If
                            objDR.Item("BizName") = objDdl.SelectedItem.Text
                        Else
                            objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgBizName"), TextBox)
                            If Not objTb Is Nothing Then
                                If objTb.ToolTip.IndexOf(":") > 0 Then
                                    objDR.Item("acvBizCode") = objTb.ToolTip.Split(":")(1)
                                    objDR.Item("BizName") = objTb.Text
                                Else
                                    objDR.Item("acvBizCode") = objTb.ToolTip
                                    objDR.Item("BizName") = objTb.Text
                                End If
                            End If
                        End If
                    End If

                    objDdl = CType(objDL.Items(intDL1).FindControl("DDLdlPlanName"), DropDownList)
                    If Not objDdl Is Nothing Then
                        ' The plan value is expected in the form "year:code". It sets
                        ' acvOutlayYear, which a selected outlay then overwrites.
                        objDR.Item("acvOutlayYear") = objDdl.SelectedValue.Split(":")(0)
                        objDR.Item("acvPlanCode") = objDdl.SelectedValue.Split(":")(1)
                        objDR.Item("PlanName") = objDdl.SelectedItem.Text
                    End If

                    objDdl = CType(objDL.Items(intDL1).FindControl("DDLdlOulName"), DropDownList)
                    If Not objDdl Is Nothing Then
                        If objDdl.SelectedValue <> "" Then
                            objDR.Item("acvOutlayYear") = objDdl.SelectedValue.Split(":")(0)
                            objDR.Item("acvOutlayCode") = objDdl.SelectedValue.Split(":")(1)
                            objDR.Item("OulName") = objDdl.SelectedItem.Text
                        End If
                    End If

                    objTb = CType(objDL.Items(intDL1).FindControl("TBdlAcvMoney"), TextBox)
                    If Not objTb Is Nothing Then
                        ' An empty amount is stored as null, not 0, and UpdateAddData uses that to
                        ' skip blank details. A typed "0" is stored as 0.
                        If objTb.Text = "" Then
                            objDR.Item("acvMoney") = DBNull.Value
                        Else
                            objDR.Item("acvMoney") = Val(Replace(objTb.Text, ",", ""))
                        End If
                    End If
                    objTb = CType(objDL.Items(intDL1).FindControl("TBdlAcvMemo"), TextBox)
                    If Not objTb Is Nothing Then
                        objDR.Item("acvMemo") = objTb.Text
                    End If
                    objCbx = CType(objDL.Items(intDL1).FindControl("CBdlPrePayFlag"), CheckBox)
                    If Not objCbx Is Nothing Then
                        objDR.Item("acvPrePayFlag") = IIf(objCbx.Checked, "1", "0")
                    End If
                    objCbx = CType(objDL.Items(intDL1).FindControl("CBdlInspect"), CheckBox)
                    If Not objCbx Is Nothing Then
                        objDR.Item("inspect") = IIf(objCbx.Checked, "1", "0")
                    End If

                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlTranID"), Label)
                    If Not objLb Is Nothing Then
                        ' The label text is trimmed and any "&nbsp;" is removed before the blank
                        ' test; blanks become null.
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvTranID") = DBNull.Value
                        Else
                            objDR.Item("acvTranID") = Trim(Replace(objLb.Text, "&nbsp;", ""))
                        End If
                    End If
                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlTranBNo"), Label)
                    If Not objLb Is Nothing Then
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvTranBNo") = DBNull.Value
                        Else
                            objDR.Item("acvTranBNo") = Trim(Replace(objLb.Text, "&nbsp;", ""))
                        End If
                    End If
                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlTranDTime"), Label)
                    If Not objLb Is Nothing Then
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvTranDTime") = DBNull.Value
                        Else
                            ' The time text written by BindList1Data is parsed, formatted to whole
                            ' seconds and parsed again.
                            objDR.Item("acvTranDTime") = CDate(Format(CDate(Trim(Replace(objLb.Text, "&nbsp;", ""))), "yyyy/MM/dd HH:mm:ss"))
                        End If
                    End If
                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlTranUser"), Label)
                    If Not objLb Is Nothing Then
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvTranUser") = DBNull.Value
                        Else
                            objDR.Item("acvTranUser") = Trim(Replace(objLb.Text, "&nbsp;", ""))
                        End If
                    End If
                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlExchNo"), Label)
                    If Not objLb Is Nothing Then
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvExchNo") = DBNull.Value
                        Else
                            objDR.Item("acvExchNo") = Trim(Replace(objLb.Text, "&nbsp;", ""))
                        End If
                    End If
                    '拆分用fileds
                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlTranID1"), Label)
                    If Not objLb Is Nothing Then
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvTranID1") = DBNull.Value
                        Else
                            objDR.Item("acvTranID1") = Trim(Replace(objLb.Text, "&nbsp;", ""))
                        End If
                    End If
                    objLb = CType(objDL.Items(intDL1).FindControl("LBdlExchNo1"), Label)
                    If Not objLb Is Nothing Then
                        If Trim(Replace(objLb.Text, "&nbsp;", "")) = "" Then
                            objDR.Item("acvExchNo1") = DBNull.Value
                        Else
                            objDR.Item("acvExchNo1") = Trim(Replace(objLb.Text, "&nbsp;", ""))
                        End If
                    End If

                    ' Adjustment, repayment number and final state are stored only on the last
                    ' detail of a grid item, and earlier rows keep null there. A ticked close box
                    ' with an empty ToolTip stamps the current time.
                    If intDL1 = objDL.Items.Count - 1 Then
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBdgAdjustMoney"), TextBox)
                        If Not objTb Is Nothing Then
                            objDR.Item("acvAdjustMoney") = Val(Replace(objTb.Text, ",", ""))
                        End If
                        objTb = CType(DataGrid2.Items(intDG1).FindControl("TBPayBackNo"), TextBox)
                        If Not objTb Is Nothing Then
                            objDR.Item("acvRePayNo") = objTb.Text
                        End If
                        objCbx = CType(DataGrid2.Items(intDG1).FindControl("CBdgClose"), CheckBox)
                        If Not objCbx Is Nothing Then
                            If objCbx.Checked Then
                                objDR.Item("acvFinalKind") = "1"
                                objDR.Item("acvFinalDate") = IIf(objCbx.ToolTip = "", System.DateTime.Now, objCbx.ToolTip)
                            Else
                                objDR.Item("acvFinalKind") = "0"
                                objDR.Item("acvFinalDate") = DBNull.Value
                            End If
                        End If
                    End If
                    objList1DT.Rows.Add(objDR)
                Next
            End If
        Next
        objGrid = Nothing
    End Sub

    ''' <summary>
    ''' Adds a double-click handler to each memo box that calls the page script fnCallPhraseDialog
    ''' with the box's client id. ItemCreated also runs when items are rebuilt on postback, so the
    ''' attribute is present on every request.
    ''' </summary>
    Public Sub DataList1_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        Dim objTb As TextBox
        Const conOffSetMemo = "TBdlAcvMemo"
        objTb = DirectCast(e.Item.FindControl(conOffSetMemo), TextBox)
        If Not objTb Is Nothing Then
            objTb.Attributes.Add("ondblclick", "fnCallPhraseDialog(this.id);")
        End If
    End Sub

    ''' <summary>
    ''' sender is the DataList1, and its NamingContainer is the grid item that holds it.
    ''' MyParentIndex therefore gives the client scripts the grid item index of each amount box,
    ''' number label, plan dropdown and outlay dropdown.
    ''' </summary>
    Public Sub DataList1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        Dim objTb As TextBox
        Const conOffSetMoney = "TBdlAcvMoney"
        objTb = DirectCast(e.Item.FindControl(conOffSetMoney), TextBox)
        If Not objTb Is Nothing Then
            objTb.Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If

        Dim objLb As Label = CType(e.Item.FindControl("LBdlNo"), Label)
        If Not objLb Is Nothing Then
            objLb.Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
        Dim objDdl As DropDownList = CType(e.Item.FindControl("DDLdlPlanName"), DropDownList)
        If Not objDdl Is Nothing Then
            objDdl.Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
        Dim objDdlOul As DropDownList = CType(e.Item.FindControl("DDLdlOulName"), DropDownList)
        If Not objDdlOul Is Nothing Then
            objDdlOul.Attributes.Add("MyParentIndex", CType(sender.NamingContainer, DataGridItem).ItemIndex)
        End If
        Dim objBtn As Button = CType(e.Item.FindControl("BtnGBA"), Button)
        If Not objBtn Is Nothing Then
            ' The GBA button's CssClass carries "gridIndex:listIndex", for example "2:0", which
            ' BtnGBA_Click splits to find the detail the button belongs to.
            objBtn.CssClass = CType(sender.NamingContainer, DataGridItem).ItemIndex & ":" & e.Item.ItemIndex
        End If
    End Sub

    ''' <summary>
    ''' Adds one detail row to the clicked grid item even when that item's amount is zero; the
    ''' button's CssClass must hold the item's index. Page_Load has just rebuilt the tables from the
    ''' controls in add or edit mode, so the new row appears when PreRender binds. If the grid
    ''' amount is positive, the new row is prefilled with the whole amount.
    ''' </summary>
    Protected Sub BtnSplit_Click(ByVal sender As Object, ByVal e As EventArgs)

        AddListRow(parIndex:=sender.cssclass, parCopyFlag:=False, parAddZeroData:=True)
    End Sub

#End Region

    ''' <summary>
    ''' Toggles the extra row of one detail. The posted controls are copied to the tables first,
    ''' then the CssClass "gridIndex:listIndex" locates the detail. A button reading "GBA" adds an
    ''' extra row; any other caption deletes the first extra row that matches the detail's key.
    ''' PreRender then rebinds, and BindList2Data resets the caption from whether the detail has
    ''' extra rows.
    ''' </summary>
    Public Sub BtnGBA_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        SaveGrid2Data()
        SaveList1Data()
        SaveList2Data()
        Dim intDGIndexNo, intDLIndexNo As Integer
        If sender.CssClass <> "" Then
            intDGIndexNo = sender.CssClass.Split(":")(0)
            intDLIndexNo = sender.CssClass.Split(":")(1)
        End If
        ' With an empty CssClass both indexes stay 0, so the first detail of the first grid item
        ' is used.
        Dim objDL1 As DataList = CType(DataGrid2.Items(intDGIndexNo).FindControl("DataList1"), DataList)
        Dim objDL2 As DataList = CType(objDL1.Items(intDLIndexNo).FindControl("DataList2"), DataList)
        If sender.text = "GBA" Then
            If Not objDL2 Is Nothing AndAlso objDL2.Items.Count <> 0 Then
            Else
                ' An extra row is added only while the nested list is empty; if it already has
                ' rows, only the caption changes.
                AddList2Row(intDGIndexNo, intDLIndexNo)
            End If
            sender.text = "刪除"
        Else
            Const conAcmYear = "acmYear"
            Const conAcmNo = "acmNo"
            Const conAcvNo = "acvNo"
            Const conAcmNo1 = "acmNo1"
            Const conAcvNo1 = "acvNo1"
            Const conAcmNo2 = "acmNo2"
            Const conAcvNo2 = "acvNo2"
            Const conAcpPayNo As String = "acpPayNo"
            Const conAcvSubNo1 As String = "acvSubNo1"
            Dim objLB1, objLB2 As Label
            objLB1 = CType(DataGrid2.Items(intDGIndexNo).FindControl("LBdgAcvNo"), Label)
            Dim strAry1() As String = objLB1.ToolTip.Split(":")
            objLB2 = CType(objDL1.Items(intDLIndexNo).FindControl("LBdlNo"), Label)
            Dim strAry2() As String = objLB2.ToolTip.Split(":")
            ' This filter uses the control's acpPayNo and compares acvSubNo1 with the third part of
            ' LBdlNo.
            Dim strFilterStr As String
            strFilterStr = " " & conAcmYear & " = " & strAry1(0) & " And  " & _
                                            conAcmNo & " =" & strAry1(1) & " And  " & _
                                            conAcvNo & " =" & strAry1(2) & " And  " & _
                                            conAcmNo1 & " =" & strAry1(3) & " And  " & _
                                            conAcvNo1 & " =" & strAry1(4) & " And  " & _
                                            conAcmNo2 & " =" & strAry1(5) & " And  " & _
                                            conAcvNo2 & " =" & strAry1(6) & " And  " & _
                                            conAcpPayNo & " = " & Me.intCtrlAcpPayNo & " And " & _
                                            conAcvSubNo1 & " =  " & strAry2(2)
            objList2DT.DefaultView.RowFilter = strFilterStr
            If objList2DT.DefaultView.Count > 0 Then
                ' A row deleted through the view no longer shows in the default view that
                ' LoadList2Data binds, so the extra row disappears on the next render.
                objList2DT.DefaultView(0).Delete()
            End If
            sender.text = "GBA"
        End If
    End Sub


    ''' <summary>
    ''' Same sum as GetTotalOffSetMoney over the posted detail amounts, returned as a Double.
    ''' </summary>
    Private Function GetSumVisaMoney() As Double
        Dim dblTotalSum As Double = 0
        Dim n1, n2 As Integer
        Dim objGrid As DataGrid
        Dim objdl As DataList
        Dim objtxtbox As TextBox

        objGrid = DataGrid2

        For n1 = 0 To objGrid.Items.Count - 1

            objdl = CType(objGrid.Items(n1).FindControl("DataList1"), DataList)
            If Not objdl Is Nothing Then
                For n2 = 0 To objdl.Items.Count - 1
                    objtxtbox = CType(objdl.Items(n2).FindControl("TBdlAcvMoney"), TextBox)
                    If Not objtxtbox Is Nothing Then
                        dblTotalSum = dblTotalSum + Val(Replace(objtxtbox.Text, ",", ""))
                    End If
                Next
            End If
        Next
        objGrid = Nothing
        Return dblTotalSum
    End Function
#End Region

#Region "DataList2 Data Method"

#Region "Get Data"
    ''' <summary>
    ''' Binds each detail's DataList2 to the extra rows that match the grid item's ten key parts
    ''' plus acpPayNo1 and acvSubNo1 from the detail's LBdlNo ToolTip. Extra rows hang under a
    ''' detail by those twelve columns.
    ''' </summary>
    Private Sub LoadList2Data()
        Dim intDG1, intDList1 As Integer
        Const conAcmYear = "acmYear"
        Const conAcmNo = "acmNo"
        Const conAcvNo = "acvNo"
        Const conAcmNo1 = "acmNo1"
        Const conAcvNo1 = "acvNo1"
        Const conAcmNo2 = "acmNo2"
        Const conAcvNo2 = "acvNo2"
        Const conAcpPayYear = "acpPayYear"
        Const conAcpPayNo = "acpPayNo"
        Const conAcvSubNo = "acvSubNo"
        Const conAcpPayNo1 = "acpPayNo1"
        Const conAcvSubNo1 = "acvSubNo1"

        Dim objGrid As DataGrid
        Dim strAry() As String
        Dim strAry1() As String
        Dim objLb As Label
        Dim objLb1 As Label
        Dim objDL1 As DataList
        Dim objDL2 As DataList

        objGrid = DataGrid2
        For intDG1 = 0 To objGrid.Items.Count - 1
            objLb = CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
            If Not objLb Is Nothing Then
                strAry = objLb.ToolTip.Split(":")
                '先針對DataList1
                objDL1 = CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList)
                If Not objDL1 Is Nothing Then
                    For intDList1 = 0 To objDL1.Items.Count - 1
                        objLb1 = CType(objDL1.Items(intDList1).FindControl("LBdlNo"), Label)
                        If Not objLb1 Is Nothing Then
                            strAry1 = objLb1.ToolTip.Split(":")
                            Dim strFilterStr As String
                            strFilterStr = " " & conAcmYear & " =" & strAry(0) & " And " & _
                                            conAcmNo & "=" & strAry(1) & " And " & _
                                            conAcvNo & "=" & strAry(2) & " And " & _
                                            conAcmNo1 & "=" & strAry(3) & " And " & _
                                            conAcvNo1 & "=" & strAry(4) & " And " & _
                                            conAcmNo2 & "=" & strAry(5) & " And " & _
                                            conAcvNo2 & "= " & strAry(6) & " And " & _
                                            conAcpPayYear & "=" & strAry(7) & " And " & _
                                            conAcpPayNo & " =" & strAry(8) & " And " & _
                                            conAcvSubNo & "=" & strAry(9) & " And " & _
                                            conAcpPayNo1 & " =" & strAry1(1) & " And " & _
                                            conAcvSubNo1 & "=" & strAry1(2)
                            objList2DT.DefaultView.RowFilter = strFilterStr
                            objDL2 = CType(objDL1.Items(intDList1).FindControl("DataList2"), DataList)
                            ' The view is read at DataBind, so the next filter change does not
                            ' disturb lists already bound.
                            objDL2.DataSource = objList2DT.DefaultView
                            objDL2.DataBind()
                        End If
                    Next intDList1
                End If
            End If
        Next intDG1
        objGrid = Nothing
    End Sub

    ''' <summary>
    ''' Fills the extra-row controls. Add or edit mode loads full lists with a leading placeholder
    ''' text and selects the stored code; other modes show one item with the stored name or the
    ''' placeholder. Rows are indexed as DefaultView(intDList2) under a filter that uses
    ''' intCtrlAcpPayNo1 where LoadList2Data used LBdlNo's middle part. Both find the same rows when
    ''' the details carry the control's acpPayNo1, as SaveList1Data writes.
    ''' </summary>
    Private Sub BindList2Data(Optional ByVal parGridIndex As Integer = -1)
        Dim intDG1, intDList1, intDList2 As Integer
        Const conAcmYear = "acmYear"
        Const conAcmNo = "acmNo"
        Const conAcvNo = "acvNo"
        Const conAcmNo1 = "acmNo1"
        Const conAcvNo1 = "acvNo1"
        Const conAcmNo2 = "acmNo2"
        Const conAcvNo2 = "acvNo2"
        Const conAcpPayYear = "acpPayYear"
        Const conAcpPayNo = "acpPayNo"
        Const conAcvSubNo = "acvSubNo"
        Const conAcpPayNo1 = "acpPayNo1"
        Const conAcvSubNo1 = "acvSubNo1"
        Dim objLb, objLb1 As Label
        Dim objDdl As DropDownList
        Dim objCb As CheckBox
        Dim strKeyAry() As String
        Dim objDL1, objDL2 As DataList
        Dim strDateValue As String
        Dim cls As ListItem
        Dim bolEditFlag As Boolean
        If strCtrlWorkStatus = "add" OrElse strCtrlWorkStatus = "edit" Then
            bolEditFlag = True
        Else
            bolEditFlag = False
        End If

        ' strDateValue is intCtrlDefYear plus 1911, followed by today's month and day, joined with
        ' slashes and without zero padding. It is passed only to the outlay lookup.
        strDateValue = CStr(intCtrlDefYear + 1911) & "/" & CStr(Date.Today.Month) & "/" & CStr(Date.Today.Day)

        With DataGrid2
            For intDG1 = 0 To .Items.Count - 1
                objDL1 = CType(DataGrid2.Items(intDG1).FindControl("DataList1"), DataList)
                If Not objDL1 Is Nothing Then
                    objLb = CType(DataGrid2.Items(intDG1).FindControl("LBdgAcvNo"), Label)
                    strKeyAry = objLb.ToolTip.Split(":")
                    For intDList1 = 0 To objDL1.Items.Count - 1
                        objLb1 = CType(objDL1.Items(intDList1).FindControl("LBdlNo"), Label)
                        If Not objLb1 Is Nothing Then
                            Dim strFilterStr As String
                            strFilterStr = " " & conAcmYear & " = " & strKeyAry(0) & " And  " & _
                                            conAcmNo & " =" & strKeyAry(1) & " And  " & _
                                            conAcvNo & " =" & strKeyAry(2) & " And  " & _
                                            conAcmNo1 & " =" & strKeyAry(3) & " And  " & _
                                            conAcvNo1 & " =" & strKeyAry(4) & " And  " & _
                                            conAcmNo2 & " =" & strKeyAry(5) & " And  " & _
                                            conAcvNo2 & " =" & strKeyAry(6) & " And  " & _
                                            conAcpPayYear & " =" & strKeyAry(7) & " And  " & _
                                            conAcpPayNo & " = " & strKeyAry(8) & " And  " & _
                                            conAcvSubNo & " =" & strKeyAry(9) & " And  " & _
                                            conAcpPayNo1 & " = " & Me.intCtrlAcpPayNo1 & " And  " & _
                                            conAcvSubNo1 & " =" & objLb1.ToolTip.Split(":")(2)
                            objList2DT.DefaultView.RowFilter = strFilterStr
                            objDL2 = CType(objDL1.Items(intDList1).FindControl("DataList2"), DataList)
                            If Not objDL2 Is Nothing Then
                                If objDL2.Items.Count > 0 Then
                                    For intDList2 = 0 To objDL2.Items.Count - 1

                                        '用途別
                                        objDdl = CType(objDL2.Items(intDList2).FindControl("DDLdl2Kind"), DropDownList)

                                        If Not objDdl Is Nothing Then
                                            If bolEditFlag Then
                                                Dim objAccKindDT As DataTable
                                                objAccKindDT = DB.BasicData.DAT.BasicDataDT.GetAccKindDT(Nothing, Nothing, Nothing, Nothing, Nothing)
                                                WebDDListFun.SetItems(objDdl, objAccKindDT, "同上述報支經資門", Nothing, False, True)
                                                objDdl.SelectedIndex = WebDDListFun.FindIdx(objDdl.Items, objList2DT.DefaultView(intDList2).Item("acvAccKind") & "", False)
                                            Else
                                                cls = New ListItem()
                                                cls.Value = objList2DT.DefaultView(intDList2).Item("acvAccKind") & ""
                                                cls.Text = IIf(objList2DT.DefaultView(intDList2).Item("accKindName") & "" = "", "同上述報支經資門", objList2DT.DefaultView(intDList2).Item("accKindName") & "")

                                                objDdl.Items.Clear()
                                                objDdl.Items.Add(cls)
                                            End If
                                            objDdl.Enabled = bolEditFlag
                                        End If
                                        '預算來源
                                        objDdl = CType(objDL2.Items(intDList2).FindControl("DDLdl2bgtSource"), DropDownList)
                                        If Not objDdl Is Nothing Then
                                            If bolEditFlag Then
                                                Dim objBgtSourceDT As DataTable
                                                objBgtSourceDT = DB.BasicData.DAT.BasicDataDT.GetBgtSourceDT(Nothing, intCtrlDefYear, Nothing, Nothing, 1, Nothing, ":", Nothing, Nothing)
                                                WebDDListFun.SetItems(objDdl, objBgtSourceDT, "同上述報支預算來源", Nothing, False, True)
                                                objDdl.SelectedIndex = WebDDListFun.FindIdx(objDdl.Items, objList2DT.DefaultView(intDList2).Item("acvBgtSourceCode") & "", False)
                                            Else
                                                cls = New ListItem()
                                                cls.Value = objList2DT.DefaultView(intDList2).Item("acvBgtSourceCode") & ""
                                                cls.Text = IIf(objList2DT.DefaultView(intDList2).Item("OrgName") & "" = "", "同上述報支預算來源", objList2DT.DefaultView(intDList2).Item("OrgName") & "")

                                                objDdl.Items.Clear()
                                                objDdl.Items.Add(cls)
                                            End If
                                            objDdl.Enabled = bolEditFlag
                                        End If

                                        '業務計畫編號
                                        objDdl = CType(objDL2.Items(intDList2).FindControl("DDLdl2Plan"), DropDownList)
                                        If Not objDdl Is Nothing Then
                                            If bolEditFlag Then
                                                Dim objPlanDT As DataTable
                                                objPlanDT = DB.BasicData.DAT.BasicDataDT.GetPlanDT("", intCtrlDefYear, Nothing, Nothing, 1, Nothing, ":", False, Nothing, Nothing, Nothing, "codPlanCode")

                                                WebDDListFun.SetItems(objDdl, objPlanDT, "同上述報支計畫", Nothing, False, True)
                                                objDdl.SelectedIndex = WebDDListFun.FindIdx(objDdl.Items, objList2DT.DefaultView(intDList2).Item("acvOutlayYear") & ":" & objList2DT.DefaultView(intDList2).Item("acvPlanCode") & "", False)
                                            Else
                                                cls = New ListItem()
                                                cls.Value = IIf(objList2DT.DefaultView(intDList2).Item("PlanName") & "" = "", "", objList2DT.DefaultView(intDList2).Item("acvOutlayYear") & ":" & objList2DT.DefaultView(intDList2).Item("acvPlanCode") & "")
                                                cls.Text = IIf(objList2DT.DefaultView(intDList2).Item("PlanName") & "" = "", "同上述報支計畫", objList2DT.DefaultView(intDList2).Item("acvPlanCode") & " " & objList2DT.DefaultView(intDList2).Item("PlanName"))

                                                objDdl.Items.Clear()
                                                objDdl.Items.Add(cls)
                                            End If
                                            objDdl.Enabled = bolEditFlag
                                        End If

                                        '用途別
                                        objDdl = CType(objDL2.Items(intDList2).FindControl("DDLdl2Oul"), DropDownList)
                                        If Not objDdl Is Nothing Then

                                            Dim intOutlayYear As Integer = 0
                                            Dim strOutlayCode As String = ""

                                            ' When the dropdown's selected value at this point is
                                            ' "year:code", it narrows the outlay lookup to that
                                            ' code and year. Otherwise 0 and an empty code are
                                            ' passed.
                                            If objDdl.SelectedValue <> "" Then
                                                Dim strAry() As String = objDdl.SelectedValue.Split(":")
                                                If UBound(strAry) = 1 Then
                                                    intOutlayYear = CInt(Val(strAry(0)))
                                                    strOutlayCode = strAry(1)
                                                End If
                                            End If

                                            If bolEditFlag Then
                                                Dim objOulDT As DataTable
                                                objOulDT = DB.LSBAct.DAT.BasicData.GetOutlayDT(" Select DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ",
                                                                   intCtrlDefYear, strDateValue, strOutlayCode, intOutlayYear, Nothing, Nothing, 0, ":", True, Nothing, Nothing)
                                                WebDDListFun.SetItems(objDdl, objOulDT, "同上述報支用途別", Nothing, False, False)
                                                objDdl.SelectedIndex = WebDDListFun.FindIdx(objDdl.Items, objList2DT.DefaultView(intDList2).Item("acvOutlayYear") & ":" & objList2DT.DefaultView(intDList2).Item("acvOutlayCode"), False)
                                            Else

                                                cls = New ListItem()
                                                cls.Value = IIf(objList2DT.DefaultView(intDList2).Item("OulName") & "" = "", "", objList2DT.DefaultView(intDList2).Item("acvOutlayYear") & ":" & objList2DT.DefaultView(intDList2).Item("acvOutlayCode") & "")
                                                cls.Text = IIf(objList2DT.DefaultView(intDList2).Item("OulName") & "" = "", "同上述報支用途別", objList2DT.DefaultView(intDList2).Item("acvOutlayCode") & " " & objList2DT.DefaultView(intDList2).Item("OulName"))

                                                objDdl.Items.Clear()
                                                objDdl.Items.Add(cls)
                                            End If
                                            objDdl.Enabled = bolEditFlag
                                        End If
                                        '業務性質別
                                        objCb = CType(objDL2.Items(intDList2).FindControl("CBdl2PayKind"), CheckBox)
                                        If Not objCb Is Nothing Then
                                            objCb.Checked = (objList2DT.DefaultView(intDList2).Item("acvPrePayFlag") & "" = "1")
                                            objCb.Enabled = bolEditFlag
                                        End If
                                    Next intDList2
                                    ' The GBA button's caption shows whether the detail has extra
                                    ' rows, and BtnGBA_Click reads that caption to decide between
                                    ' adding and deleting.
                                    CType(objDL1.Items(intDList1).FindControl("BtnGBA"), Button).Text = "刪除"
                                Else
                                    CType(objDL1.Items(intDList1).FindControl("BtnGBA"), Button).Text = "GBA"
                                End If
                            End If
                        End If
                    Next intDList1
                End If
            Next intDG1
        End With
    End Sub

#End Region

#Region "Save Data"
    ''' <summary>
    ''' Rebuilds objList2DT from the extra-row controls, one row per DataList2 item, keyed by the
    ''' grid item's ten ToolTip parts and the detail's LBdlNo parts. An item whose plan and outlay
    ''' dropdowns are both empty is dropped, so an extra row that was added but never filled does
    ''' not survive the postback.
    ''' </summary>
    Private Sub SaveList2Data()


        Dim intDG1, intDList1, intDList2 As Integer
        Dim objDR As DataRow
        Dim objGrid As DataGrid
        Dim objLb As Label
        Dim objDL1, objDL2 As DataList
        Dim strAry() As String
        Dim strListAry() As String
        Dim bolUpdateFlag As Boolean

        '清空資料
        objList2DT.Clear()
        objGrid = DataGrid2
        For intDG1 = 0 To objGrid.Items.Count - 1
            If Not CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList) Is Nothing Then
                objDL1 = CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList)
                objLb = CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
                strAry = objLb.ToolTip.Split(":")
                For intDList1 = 0 To objDL1.Items.Count - 1
                    If Not CType(objDL1.Items(intDList1).FindControl("DataList2"), DataList) Is Nothing Then
                        objDL2 = CType(objDL1.Items(intDList1).FindControl("DataList2"), DataList)
                        For intDList2 = 0 To objDL2.Items.Count - 1
                            bolUpdateFlag = True
                            If CType(objDL2.Items(intDList2).FindControl("DDLdl2Plan"), DropDownList).SelectedValue = "" AndAlso _
                               CType(objDL2.Items(intDList2).FindControl("DDLdl2Oul"), DropDownList).SelectedValue = "" Then
                                bolUpdateFlag = False
                            End If

                            If bolUpdateFlag Then
                                With objList2DT
                                    objDR = .NewRow()
                                    objDR.Item("acmYear") = strAry(0)
                                    objDR.Item("acmNo") = strAry(1)
                                    objDR.Item("acmNoPrv") = Me.intCtrlAcmNoPrv
                                    objDR.Item("acvNo") = strAry(2)
                                    objDR.Item("acmNo1") = strAry(3)
                                    objDR.Item("acvNo1") = strAry(4)
                                    objDR.Item("acmNo2") = strAry(5)
                                    objDR.Item("acvNo2") = strAry(6)
                                    objDR.Item("acpPayYear") = strAry(7)
                                    objDR.Item("acpPayNo") = strAry(8)
                                    objDR.Item("acvSubNo") = strAry(9)

                                    ' acpPayNo1 and acvSubNo1 come from parts 1 and 2 of the
                                    ' detail's LBdlNo ToolTip.
                                    strListAry = CType(objDL1.Items(intDList1).FindControl("LBdlNo"), Label).ToolTip.Split(":")
                                    objDR.Item("acpPayNo1") = strListAry(1)
                                    objDR.Item("acvSubNo1") = strListAry(2)

                                    If CType(objDL2.Items(intDList2).FindControl("DDLdl2Plan"), DropDownList) IsNot Nothing Then

                                        If CType(objDL2.Items(intDList2).FindControl("DDLdl2Plan"), DropDownList).SelectedValue <> "" Then

                                            ' A plan equal to the grid item's plan ToolTip is
                                            ' stored as null, the same as no plan, so only a
                                            ' differing plan is kept. A selected outlay then
                                            ' overwrites acvOutlayYear.
                                            If CType(objDL2.Items(intDList2).FindControl("DDLdl2Plan"), DropDownList).SelectedValue <> CType(DataGrid2.Items(intDG1).FindControl("TBdgPlanName"), TextBox).ToolTip Then

                                                Dim strPlanAry() As String = CType(objDL2.Items(intDList2).FindControl("DDLdl2Plan"), DropDownList).SelectedValue.Split(":")
                                                objDR.Item("acvOutlayYear") = strPlanAry(0)
                                                objDR.Item("acvPlanCode") = strPlanAry(1)
                                            Else
                                                objDR.Item("acvOutlayYear") = DBNull.Value
                                                objDR.Item("acvPlanCode") = DBNull.Value
                                            End If

                                        Else
                                            objDR.Item("acvOutlayYear") = DBNull.Value
                                            objDR.Item("acvPlanCode") = DBNull.Value
                                        End If

                                    End If

                                    If CType(objDL2.Items(intDList2).FindControl("DDLdl2Oul"), DropDownList) IsNot Nothing Then

                                        If CType(objDL2.Items(intDList2).FindControl("DDLdl2Oul"), DropDownList).SelectedValue <> "" Then
                                            Dim stroul() As String = CType(objDL2.Items(intDList2).FindControl("DDLdl2Oul"), DropDownList).SelectedValue.Split(":")
                                            objDR.Item("acvOutlayYear") = stroul(0)
                                            objDR.Item("acvOutlayCode") = stroul(1)
                                        End If
                                    End If

                                    If CType(objDL2.Items(intDList2).FindControl("DDLdl2Kind"), DropDownList) IsNot Nothing Then
                                        ' Empty kind or source selections leave their columns
                                        ' null.
                                        If CType(objDL2.Items(intDList2).FindControl("DDLdl2Kind"), DropDownList).SelectedValue <> "" Then
                                            objDR.Item("acvAccKind") = CType(objDL2.Items(intDList2).FindControl("DDLdl2Kind"), DropDownList).SelectedValue
                                        End If
                                    End If
                                    If CType(objDL2.Items(intDList2).FindControl("DDLdl2bgtSource"), DropDownList) IsNot Nothing Then
                                        If CType(objDL2.Items(intDList2).FindControl("DDLdl2bgtSource"), DropDownList).SelectedValue <> "" Then
                                            objDR.Item("acvBgtSourceCode") = CType(objDL2.Items(intDList2).FindControl("DDLdl2bgtSource"), DropDownList).SelectedValue
                                        End If
                                    End If

                                    If CType(objDL2.Items(intDList2).FindControl("CBdl2PayKind"), CheckBox) IsNot Nothing Then
                                        If CType(objDL2.Items(intDList2).FindControl("CBdl2PayKind"), CheckBox).Checked Then
                                            objDR.Item("acvPrePayFlag") = "1"
                                        Else
                                            objDR.Item("acvPrePayFlag") = "0"
                                        End If
                                    End If
                                    .Rows.Add(objDR)
                                End With
                            End If
                        Next intDList2
                    End If
                Next intDList1
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Appends parQty extra rows that carry only keys. All other columns stay null, so
    ''' BindList2Data shows the placeholder texts for them. A grid or list index above -1 forces
    ''' that loop variable and exits after one pass, while -1 visits every grid item or detail.
    ''' </summary>
    Private Sub AddList2Row(Optional ByVal parGridIndex As Integer = -1, Optional ByVal parListIndex As Integer = -1, _
                            Optional ByVal parQty As Integer = 1, Optional ByVal parCopyFlag As Boolean = False)
        '當有資料小於第一層要加於第二層

        Dim intDG1, intDList1, intQtyTimes As Integer
        Dim objDr As DataRow
        Dim objGrid As DataGrid
        Dim strAry() As String
        Dim objLb As Label
        Dim objDL1, objDL2 As DataList

        objGrid = DataGrid2
        For intDG1 = 0 To objGrid.Items.Count - 1
            If parGridIndex > -1 Then intDG1 = parGridIndex
            If Not CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList) Is Nothing Then
                objDL1 = CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList)
                objLb = CType(objGrid.Items(intDG1).FindControl("LBdgAcvNo"), Label)
                strAry = objLb.ToolTip.Split(":")
                '有多筆列data時
                For intDList1 = 0 To objDL1.Items.Count - 1
                    If parListIndex > -1 Then intDList1 = parListIndex
                    If Not CType(objDL1.Items(intDList1).FindControl("DataList2"), DataList) Is Nothing Then
                        objDL2 = CType(objDL1.Items(intDList1).FindControl("DataList2"), DataList)

                        For intQtyTimes = 1 To parQty
                            objDr = objList2DT.NewRow()
                            objDr.Item("acmYear") = strAry(0)
                            objDr.Item("acmNo") = strAry(1)
                            objDr.Item("acmNoPrv") = intCtrlAcmNoPrv
                            objDr.Item("acvNo") = strAry(2)
                            objDr.Item("acmNo1") = strAry(3)
                            objDr.Item("acvNo1") = strAry(4)
                            objDr.Item("acmNo2") = strAry(5)
                            objDr.Item("acvNo2") = strAry(6)
                            ' acpPayYear and acpPayNo are the control's payment year and number,
                            ' which every grid row carries. acpPayNo1 is the control's, as in
                            ' SaveList1Data, and acvSubNo1 is the third part of LBdlNo, so the row
                            ' matches its detail row.
                            objDr.Item("acpPayYear") = intCtrlAcpPayYear
                            objDr.Item("acpPayNo") = intCtrlAcpPayNo
                            objDr.Item("acvSubNo") = strAry(9)
                            objDr.Item("acpPayNo1") = intCtrlAcpPayNo1
                            objDr.Item("acvSubNo1") = CType(objDL1.Items(intDList1).FindControl("LBdlNo"), Label).ToolTip.Split(":")(2)

                            objList2DT.Rows.Add(objDr)

                        Next intQtyTimes

                    End If
                    If parListIndex > -1 Then Exit For
                Next intDList1
            End If
            If parGridIndex > -1 Then Exit For
        Next intDG1
    End Sub
#End Region

    ''' <summary>
    ''' These events are Shared, so handlers attach to the class rather than to one instance.
    ''' ConvertDateMemoNumToDate is raised before each detail insert with the row's acvDateMemo, and
    ''' the string is passed ByVal, so a handler cannot change the value the insert receives.
    ''' </summary>
    Public Shared Event ConvertDateMemoNumToDate(ByVal parDateMemo As String)
    Public Shared Event ConvertDateMemoDateToNum(ByVal parDateMemo As String)

#Region "Data Check Method"
    ''' <summary>
    ''' Returns "OK" or the CRLF-joined error lines, and along the way ticks the close box of every
    ''' grid item whose details plus adjustment equal its amount. For each grid item it checks that
    ''' outlays are chosen in modes "2", "3" and "5", that the adjustment is not negative, and that
    ''' details plus adjustment do not exceed the grid amount. When CheckOverBudget is "1" it then
    ''' totals the detail amounts per budget key and asks FrieActCheckOverPayBudget about each
    ''' total. Without a caller transaction it opens its own connection and closes it.
    ''' </summary>
    Private Function CheckAllInputData(Optional ByVal parTrans As SqlTransaction = Nothing) As Object

        Dim strValue, strBudgetMessage, strWarningMessage As String
        strValue = "" : strBudgetMessage = "" : strWarningMessage = ""
        Dim intDG1, intDL1 As Integer
        Dim dbTotalVisaMoney, dbTotalBalance, dbAdjustMoney As Double
        Dim objDL As DataList
        Dim objTb As TextBox
        Dim dics As New SortedList

        Dim strKey As String
        Dim objGrid As DataGrid = DataGrid2
        Dim bolNeedSqlConn As Boolean = False
        Dim sqlCn As SqlConnection
        If parTrans Is Nothing Then
            sqlCn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            sqlCn.Open()
            bolNeedSqlConn = True
        Else
            sqlCn = parTrans.Connection
        End If

        Dim strSourceDBName, strDepCode, strOulCode As String


        ' strDepCode starts from DDLBgtDep and is replaced by each detail's department as the rows
        ' are read, so each budget key uses its own row's department.
        Dim objDDL As DropDownList = DirectCast(Me.FindControl("DDLBgtDep"), DropDownList)
        If objDDL IsNot Nothing Then
            strDepCode = objDDL.SelectedValue
        End If


        For intDG1 = 0 To objGrid.Items.Count - 1
            objDL = CType(objGrid.Items(intDG1).FindControl("DataList1"), DataList)
            dbTotalVisaMoney = Val(Replace(CType(objGrid.Items(intDG1).FindControl("TBdgAcvMoney"), TextBox).Text, ",", ""))

            ' The outlay is read from the grid box's display text, which BindGrid2Data writes as
            ' "code name", and cut to its first two characters, so "5201 Travel" gives "52". The
            ' getter is then asked for the level-1 outlay that fits that prefix (quotes doubled),
            ' and the first match replaces the prefix; with no match the two characters stay.
            strOulCode = CType(objGrid.Items(intDG1).FindControl("TBdgOulName"), TextBox).Text
            Dim intOutlayBgtYear As Integer = 0

            If strOulCode <> "" Then

                If strOulCode.IndexOf(":") > 0 Then
                    intOutlayBgtYear = CInt(strOulCode.Split(":")(0))
                    strOulCode = Left(strOulCode.Split(":")(1), 2)
                Else
                    strOulCode = Left(strOulCode, 2)
                End If
            End If

            ' Without a year from the text, the default year is used for the lookup.
            If intOutlayBgtYear = 0 Then
                intOutlayBgtYear = intCtrlDefYear
            End If

            Dim strWhere As String = " And  '" & Replace(strOulCode, "'", "''") &
                                "%' Like A.oulOutlayCode And oulLevel =1  "
            Dim objdt As DataTable = DB.BasicData.DAT.BasicDataDT.GetOutlayDT(" Select oulOutlayCode ", intOutlayBgtYear, strOulCode, Nothing, 1, Nothing, strWhere, 1, "codOutlayCode")
            If objdt.Rows.Count > 0 Then
                strOulCode = objdt.Rows(0).Item("oulOutlayCode")
            End If

            dbTotalBalance = 0
            For intDL1 = 0 To objDL.Items.Count - 1
                ' The condition holds for modes "2", "3" and "5", so mode "1" skips the check
                ' while mode "3" runs it. A dropdown with at most one item, nothing selected and
                ' nothing posted under its UniqueID is passed over; otherwise an empty selection
                ' adds an error naming the 1-based grid row.
                If Not (strCtrlModFlag <> "2" AndAlso strCtrlModFlag <> "3") OrElse strCtrlModFlag = "5" Then
                    objDDL = CType(objDL.Items(intDL1).FindControl("DDLdlOulName"), DropDownList)
                    If objDDL IsNot Nothing Then
                        If objDDL.Items.Count <= 1 And objDDL.SelectedValue = "" AndAlso Request(objDDL.UniqueID) & "" = "" Then
                        Else
                            If objDDL.SelectedValue = "" Then
                                If strValue <> "" Then strValue = strValue & vbCrLf
                                strValue = strValue & "第" & intDG1 + 1 & "筆 用途別不得為空白，請重新選擇用途別。"
                            End If
                        End If
                    End If

                End If
                ' Every detail amount, zero included, goes into the item's total before zero
                ' amounts are skipped for the budget totals.
                dbTotalBalance = dbTotalBalance + Val(Replace(CType(objDL.Items(intDL1).FindControl("TBdlAcvMoney"), TextBox).Text, ",", ""))
                objDDL = CType(objDL.Items(intDL1).FindControl("DLLdlBgtDepName"), DropDownList)
                If objDDL IsNot Nothing Then
                    strDepCode = objDDL.SelectedValue
                End If

                If Val(Replace(CType(objDL.Items(intDL1).FindControl("TBdlAcvMoney"), TextBox).Text, ",", "")) = 0 Then
                    Continue For
                End If

                ' The key is plan;outlay;;source;kind;department, with the third part always
                ' empty. SortedList.Add throws on a duplicate key, and the Catch then adds the
                ' amount to the existing entry, so two details with the same key and amounts 300
                ' and 200 give one entry of 500.
                Try
                    Dim strAcvBudgetPlanKind As String = ""
                    Dim acvBudgetPlanCode As String = ""
                    Dim acvBudgetPlanSourceCode As String = ""
                    Dim acvBudgetPlanAccKind As String = ""

                    objDDL = CType(objDL.Items(intDL1).FindControl("DDLdlPlanName"), DropDownList)
                    If objDDL IsNot Nothing Then
                        acvBudgetPlanCode = objDDL.SelectedValue
                    End If
                    objDDL = CType(objDL.Items(intDL1).FindControl("DDLdlBgtSour"), DropDownList)
                    If objDDL IsNot Nothing Then
                        acvBudgetPlanSourceCode = objDDL.SelectedValue
                    End If
                    objDDL = CType(objDL.Items(intDL1).FindControl("DDLdlAccKind"), DropDownList)
                    If objDDL IsNot Nothing Then
                        acvBudgetPlanAccKind = objDDL.SelectedValue
                    End If

                    strKey = acvBudgetPlanCode & ";" & strOulCode & ";" & strAcvBudgetPlanKind & ";" & acvBudgetPlanSourceCode & ";" & acvBudgetPlanAccKind & ";" & strDepCode
                    dics.Add(strKey, Val(Replace(CType(objDL.Items(intDL1).FindControl("TBdlAcvMoney"), TextBox).Text, ",", "")))
                Catch ex As Exception
                    dics.SetByIndex(dics.IndexOfKey(strKey), dics.GetByIndex(dics.IndexOfKey(strKey)) + Val(Replace(CType(objDL.Items(intDL1).FindControl("TBdlAcvMoney"), TextBox).Text, ",", "")))
                End Try
            Next
            dbAdjustMoney = 0
            objTb = CType(objGrid.Items(intDG1).FindControl("TBdgAdjustMoney"), TextBox)
            If Not objTb Is Nothing Then
                dbAdjustMoney = Val(Replace(objTb.Text, ",", ""))
            End If
            If dbAdjustMoney < 0 Then
                If strValue <> "" Then strValue = strValue & vbCrLf
                strValue = strValue & "第" & intDG1 + 1 & "筆調整數不得為負數。"
            End If
            ' The adjustment joins the detail total before the comparison. A grid amount of 1,000
            ' with details of 700 and an adjustment of 300 is exact and ticks the close box; an
            ' adjustment of 400 exceeds the amount and adds an error.
            dbTotalBalance = dbTotalBalance + Val(Replace(CType(objGrid.Items(intDG1).FindControl("TBdgAdjustMoney"), TextBox).Text, ",", ""))
            '金額不可大於原簽證撥款金額
            If dbTotalBalance > dbTotalVisaMoney Then
                If strValue <> "" Then strValue = strValue & vbCrLf
                strValue = strValue & "第" & intDG1 + 1 & "筆預算超出原簽證剩餘金額。"
            End If
            If dbTotalBalance = dbTotalVisaMoney Then
                CType(objGrid.Items(intDG1).FindControl("CBdgClose"), CheckBox).Checked = True
            End If
        Next
        Dim strCheckOverBudgetFlag As String = System.Configuration.ConfigurationSettings.AppSettings("CheckOverBudget")
        ' The extra condition passed to the budget check leaves out rows of other payment numbers
        ' that share strCtrlAcmWordNum.
        Dim strACSQLStr As String = " And Not ( EV.acpPayNo <>" & intCtrlAcpPayNo & " And M.AcmWordNum ='" & Replace(strCtrlAcmWordNum, "'", "''") & "')"
        If strCheckOverBudgetFlag & "" = "1" Then
            For intDG1 = 0 To dics.Count - 1
                Dim strOverBudgetArray() As String = dics.GetKey(intDG1).ToString().Split(";")
                strBudgetMessage = DB.LSBAct.DAT.CheckBudget.FrieActCheckOverPayBudget(Nothing, Nothing, -1, Date.Today.Month, intCtrlDefYear, Nothing,
                                                                                         strOverBudgetArray(0), 0, strOverBudgetArray(1), strOverBudgetArray(2),
                                                                                         strOverBudgetArray(3), strOverBudgetArray(4), strOverBudgetArray(5),
                                                                                         Nothing, 0, False, True, sqlCn, strSourceDBName, Nothing, 0, parTrans, True, strACSQLStr)
                ' An empty or "OK" answer counts as no warning; anything else is collected.
                If strBudgetMessage & "" <> "" AndAlso strBudgetMessage & "" <> "OK" Then
                    If strWarningMessage <> "" Then strWarningMessage = strWarningMessage & vbCrLf
                    strWarningMessage = strWarningMessage & strBudgetMessage
                End If
            Next
        End If
        ' Only the connection opened at the start of this method is closed; a caller's connection
        ' stays open.
        If bolNeedSqlConn Then ToolsFun.MsDbFun.CloseConn(sqlCn)
        objGrid = Nothing

        ' With OverBudgetSaveFlag "1", budget warnings are only shown and saving goes on.
        ' Otherwise they are appended to the errors, which blocks the save.
        Dim strCheckOverBudgetSaveFlag As String = System.Configuration.ConfigurationSettings.AppSettings("OverBudgetSaveFlag") & ""

        If strCheckOverBudgetSaveFlag = "1" Then
            If strWarningMessage <> "" Then WebMsgFun.Show(strWarningMessage)
        Else
            If strWarningMessage <> "" Then strValue = strValue & strWarningMessage
        End If

        '全部控制檢查通過- 執行各項動作
        If strValue & "" = "" Then strValue = "OK"
        Return strValue
    End Function
#End Region

#Region "執行新增時把資料新增進DB"
    ''' <summary>
    ''' Inserts the detail rows of objList1DT through InsertActPayVisa1Data, then every row of
    ''' objList2DT through InsertPayVisa1GBAData, and returns "Y". When CheckConnection returns
    ''' True, this method commits or rolls back the transaction and disposes the command and
    ''' connection itself, showing the error and returning "N" on failure. Otherwise the caller owns
    ''' the transaction and any error is rethrown.
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As String
        '新增
        Const conAcmYear = "acmYear"
        Const conPayYear = "acpPayYear"
        Const conPayNo = "acpPayNo"
        Const conSubNo = "acvSubNo"
        Const conPayNo1 = "acpPayNo1"
        Const conSubNo1 = "acvSubNo1"
        Const conAcmNo = "acmNo"
        Const conAcmNoPrv = "acmNoPrv"

        Dim bolConnFlag As Boolean
        bolConnFlag = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        Try
            Dim intDL1 As Integer
            Dim objDr As DataRow
            With objList1DT
                For intDL1 = 0 To .Rows.Count - 1
                    ' A detail is inserted when its amount is not null or its adjustment is
                    ' positive. A detail left blank is skipped unless it carries the adjustment,
                    ' while a typed 0 is written.
                    objDr = .Rows(intDL1)
                    '不新增为0 的金额
                    If objDr.Item("acvMoney") IsNot DBNull.Value OrElse _
                        Val(Replace(objDr.Item("acvAdjustMoney") & "", ",", "")) > 0 Then
                        ' The event fires before the insert and receives the row's acvDateMemo as
                        ' a copy.
                        RaiseEvent ConvertDateMemoNumToDate(objDr.Item("acvDateMemo"))
                        ' An acmNoPrv of 0 or empty falls back to the row's acmNo.
                        DB.OffSet.DAT.DML.InsertActPayVisa1Data _
                        (objDr.Item("acmYear"), objDr.Item("acmNo"), objDr.Item("acpPayYear"), objDr.Item("acpPayNo"),
                        objDr.Item("acvNo"), objDr.Item("acmNo1"), objDr.Item("acvNo1"), objDr.Item("acmNo2"), objDr.Item("acvNo2"),
                        objDr.Item("acvSubNo"), IIf(Val(objDr.Item("acmNoPrv") & "") = 0, objDr.Item("acmNo"), objDr.Item("acmNoPrv")),
                        objDr.Item("acpPayNo1"), objDr.Item("acvSubNo1"), objDr.Item("acvPlanCode") & "",
                        Val(objDr.Item("acvOutlayYear") & ""), objDr.Item("acvOutlayCode") & "", objDr.Item("acvBgtSourceCode") & "",
                        objDr.Item("acvAccKind") & "", objDr.Item("acvBizCode") & "", objDr.Item("acvPrePayFlag") & "",
                        Val(objDr.Item("acvVisaMoney") & ""), Val(objDr.Item("acvMoney") & ""), objDr.Item("acvMemo") & "",
                        objDr.Item("acvFinalKind") & "", objDr.Item("acvFinalDate") & "", Val(objDr.Item("acvAdjustMoney") & ""),
                        objDr.Item("acvRePayNo") & "", objDr.Item("acvTranID") & "", objDr.Item("acvTranBNo") & "",
                        objDr.Item("acvTranDTime") & "", objDr.Item("acvTranUser") & "" _
                        , objDr.Item("acvExchNo") & "", objDr.Item("acvTranID1") & "",
                        objDr.Item("acvExchNo1") & "",
                        Val(objDr.Item("acvPassMoney") & ""), Val(objDr.Item("acvPassAdjustMoney") & ""), objDr.Item("inspect") & "", parSqlCm, parSqlTrans, parSqlCn)

                    End If
                Next
            End With

            ' Extra rows are inserted without any amount test, because SaveList2Data has already
            ' dropped the unfilled ones.
            With objList2DT
                For intDL1 = 0 To .Rows.Count - 1
                    DB.OffSet.DAT.DML.InsertPayVisa1GBAData(.Rows(intDL1).Item(conAcmYear), .Rows(intDL1).Item(conAcmNo), .Rows(intDL1).Item("acvNo"),
                                            .Rows(intDL1).Item("acmNo1"), .Rows(intDL1).Item("acvNo1"), .Rows(intDL1).Item("acmNo2"), .Rows(intDL1).Item("acvNo2"),
                                        .Rows(intDL1).Item(conPayYear), .Rows(intDL1).Item(conPayNo), .Rows(intDL1).Item(conSubNo), .Rows(intDL1).Item(conPayNo1), .Rows(intDL1).Item(conSubNo1),
                                        .Rows(intDL1).Item(conAcmNoPrv),
                                        .Rows(intDL1).Item("acvPlanCode") & "", Val(.Rows(intDL1).Item("acvOutlayYear") & ""), .Rows(intDL1).Item("acvOutlayCode") & "",
                                        .Rows(intDL1).Item("acvBgtSourceCode") & "",
                                        .Rows(intDL1).Item("acvAccKind") & "", .Rows(intDL1).Item("acvPrePayFlag") & "", parSqlCm, parSqlTrans, parSqlCn)
                Next intDL1
            End With
            If bolConnFlag Then parSqlTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If bolConnFlag Then
                parSqlTrans.Rollback()
                WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If bolConnFlag Then
                parSqlCm.Dispose()
                parSqlCn.Close() : parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "執行刪除時把資料刪除進DB"
    ''' <summary>
    ''' Deletes the stored detail and extra rows for the control's year, acmNo, payment year,
    ''' payment numbers and acmNo1. Ownership of the transaction follows the same CheckConnection
    ''' rule as UpdateAddData.
    ''' </summary>
    Private Function UpdateDeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As String
        Dim bolConnFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parTrans, parSqlCn)
        Try
            DB.OffSet.DAT.DML.DeleteActPayVisa1Data(intCtrlDefYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, intCtrlAcmNo1, parSqlCm, parTrans, parSqlCn)
            DB.OffSet.DAT.DML.DeleteActPayVisa1GBAData(intCtrlDefYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, intCtrlAcmNo1, parSqlCm, parTrans, parSqlCn)

            If bolConnFlag Then parTrans.Commit()
            Return "Y"

        Catch ex As Exception
            If bolConnFlag Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If bolConnFlag Then
                parSqlCm.Dispose()
                parSqlCn.Close() : parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "執行修改時把資料修改進DB"
    ''' <summary>
    ''' An edit deletes every stored detail and extra row for these keys and then reinserts the
    ''' tables, with both steps given the same transaction, so the stored rows end up as the rebuilt
    ''' tables.
    ''' </summary>
    Private Function UpdateEditData(Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As String
        Dim bolConnFlag As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parTrans, parSqlCn)
        Try
            UpdateDeleteData(Nothing, parTrans, Nothing)
            UpdateAddData(Nothing, parTrans, Nothing)
            If bolConnFlag Then parTrans.Commit()
            Return "Y"

        Catch ex As Exception
            If bolConnFlag Then
                parTrans.Rollback()
                WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If bolConnFlag Then
                parSqlCm.Dispose()
                parSqlCn.Close() : parSqlCn.Dispose()
            End If
        End Try
    End Function
#End Region

#Region "Other Functions"
    ''' <summary>
    ''' Finds the grid row whose comma-separated acvDateMemo lists parDateMemo and returns its
    ''' 1-based row number through both ByRef arguments; the parts are trimmed before comparing.
    ''' With rows "A, B" and "C", passing "C" gives 2 and 2. The last matching row wins, no match
    ''' leaves the arguments unchanged, and the function itself returns Nothing.
    ''' </summary>
    Public Function GetPayVisaDataNo(ByVal parDateMemo As String, ByRef parAcvNo As Integer, ByRef parAcvSubNo As Integer)
        Dim intDG1, intDGDateMemo As Integer
        Dim strAryDateMemo() As String

        With objGrid2DT
            For intDG1 = 0 To .Rows.Count - 1
                strAryDateMemo = Trim(.Rows(intDG1).Item("acvDateMemo") & "").Split(",")
                For intDGDateMemo = 0 To UBound(strAryDateMemo)
                    If Trim(strAryDateMemo(intDGDateMemo)) = Trim(parDateMemo) Then
                        parAcvNo = intDG1 + 1 : parAcvSubNo = intDG1 + 1
                    End If
                Next
            Next
        End With
    End Function
#End Region


End Class
