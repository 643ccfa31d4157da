Imports System.Data.SqlClient

' The larger program's data layer, with the members that the controls call. Every value goes in as
' a parameter; the SQL fragments that the controls pass in go into the SQL as given.
Namespace Global.DB.BaseSql.DAT

    Public NotInheritable Class BaseFun

        ''' <summary>
        ''' The date at which basic data must still be valid: the last day of the month of the ROC
        ''' year (AD less 1911), as "yyyy/MM/dd".
        ''' </summary>
        Public Shared Function GetBasicDataStopDate(ByVal parYear As Integer, ByVal parMonth As Integer) As String
            ' DateSerial with day 0 gives the day before the first of the next month, so the last
            ' day comes out without knowing the month's length: year 112, month 2 gives
            ' DateSerial(2023, 3, 0), that is 2023/02/28. Month 12 rolls to 31 December and month
            ' 0 to 31 December of the year before. In the format the slash is the current
            ' culture's date separator.
            Return Format(DateSerial(parYear + 1911, parMonth + 1, 0), "yyyy/MM/dd")
        End Function

    End Class

    ''' <summary>
    ''' Runs SQL on the transaction, command or connection handed in, or else on a new connection.
    ''' parPars holds name and value pairs; Nothing goes in as NULL.
    ''' </summary>
    Friend NotInheritable Class DBFun

        ''' <summary>
        ''' Builds the command through NewCommand, so its connection and parameter rules apply, and
        ''' returns the filled table; a query that matches nothing gives a table with its columns
        ''' and no rows.
        ''' </summary>
        Friend Shared Function GetDT(ByVal parSql As String, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parSqlCn As SqlConnection, ByVal ParamArray parPars() As Object) As DataTable
            Dim objDT As New DataTable

            ' Fill opens a closed connection and closes it again.
            Using objDA As New SqlDataAdapter(NewCommand(parSql, parSqlCm, parTrans, parSqlCn, parPars))
                ' An open connection, such as one under a transaction, is left open, which lets
                ' GetDT run inside a caller's transaction.
                objDA.Fill(objDT)
            End Using
            Return objDT
        End Function

        Friend Shared Function ExecSql(ByVal parSql As String, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parSqlCn As SqlConnection, ByVal ParamArray parPars() As Object) As Integer
            Dim objCm As SqlCommand = NewCommand(parSql, parSqlCm, parTrans, parSqlCn, parPars)
            ' Only a connection that this call opens is closed again; a caller's open connection,
            ' and its transaction, stay open for later commands.
            Dim bolOwnConn As Boolean = objCm.Connection.State <> ConnectionState.Open

            If bolOwnConn Then objCm.Connection.Open()
            Try
                ' Returns the row count from ExecuteNonQuery; the Finally runs after the Return
                ' and also when the statement throws, so a connection opened here is closed either
                ' way.
                Return objCm.ExecuteNonQuery()
            Finally
                If bolOwnConn Then objCm.Connection.Close()
            End Try
        End Function

        ''' <summary>
        ''' Picks the connection in this order: a transaction's connection, then parSqlCm's
        ''' connection with its transaction, then parSqlCn, then a new one from
        ''' ToolsFun.MsDbFun.NewConn. When parTrans and parSqlCn are both given, parSqlCn is
        ''' ignored.
        ''' </summary>
        Private Shared Function NewCommand(ByVal parSql As String, ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parSqlCn As SqlConnection, ByVal parPars() As Object) As SqlCommand
            Dim objCm As New SqlCommand(parSql)
            Dim intI As Integer

            If parTrans IsNot Nothing Then
                objCm.Connection = parTrans.Connection
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command carries that transaction, so Transaction is set
                ' together with Connection here and in the next branch.
                objCm.Transaction = parTrans
            ElseIf parSqlCm IsNot Nothing AndAlso parSqlCm.Connection IsNot Nothing Then
                ' parSqlCm itself is never run; only its connection and transaction are borrowed,
                ' and a parSqlCm without a connection falls through to parSqlCn.
                objCm.Connection = parSqlCm.Connection
                objCm.Transaction = parSqlCm.Transaction
            ElseIf parSqlCn IsNot Nothing Then
                objCm.Connection = parSqlCn
            Else
                ' Nothing was handed in; ExecSql and Fill both open this connection themselves
                ' when it arrives closed.
                objCm.Connection = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
            End If
            ' parPars is read as name, value pairs: index 0 a name, 1 its value, 2 the next name,
            ' and so on. An empty array has UBound -1, so no parameter is added; an odd count puts
            ' the last value index outside the array and throws.
            For intI = 0 To UBound(parPars) Step 2
                ' Nothing becomes DBNull so the value goes as SQL NULL, while an empty string goes
                ' as ''. AddWithValue takes the SQL type from the value's .NET type. Parameters
                ' the SQL never names are still added, which lets the callers below pass one fixed
                ' list whatever filters they append.
                objCm.Parameters.AddWithValue(CStr(parPars(intI)), IIf(parPars(intI + 1) Is Nothing, DBNull.Value, parPars(intI + 1)))
            Next
            Return objCm
        End Function

        ''' <summary>
        ''' A date text, or NULL for empty text.
        ''' </summary>
        Friend Shared Function DateOrNull(ByVal parValue As String) As Object
            ' Trim(parValue & "") treats Nothing, "" and blank text alike, so all three give NULL.
            If Trim(parValue & "") = "" Then Return DBNull.Value
            ' CDate parses with the current culture; text it cannot read, such as "abc", throws
            ' InvalidCastException before any SQL runs.
            Return CDate(parValue)
        End Function

    End Class

End Namespace

Namespace Global.DB.OffSet.DAT

    ''' <summary>
    ''' Query side of the offset tables: each function builds one SELECT with optional filters and
    ''' returns the table that DBFun.GetDT fills.
    ''' </summary>
    Public NotInheritable Class DQL

        ' The ten key parts that join a payment's visa line (V) with its offsets.
        Private Const conKeyJoin As String = " {0}.acmYear = {1}.acmYear AND {0}.acmNo = {1}.acmNo AND {0}.acvNo = {1}.acvNo AND {0}.acmNo1 = {1}.acmNo1 AND {0}.acvNo1 = {1}.acvNo1" & _
                                             " AND {0}.acmNo2 = {1}.acmNo2 AND {0}.acvNo2 = {1}.acvNo2 AND {0}.acpPayYear = {1}.acpPayYear AND {0}.acpPayNo = {1}.acpPayNo AND {0}.acvSubNo = {1}.acvSubNo "

        ''' <summary>
        ''' The prepaid visa lines of a record's payment. VisaMoneyLeft is the line's amount less all
        ''' the offsets saved against it; TotalPayThisTime is the part of those offsets that belongs
        ''' to the offsetting payment parAcpPayNo1. parAcmWordNum and parWordNum each, when given, keep
        ''' only the lines of records under that word number (AddData and EditData pass it in the
        ''' first place, PreRender in the second). parWhere is added as given.
        ''' </summary>
        Public Shared Function GetActPayVisaDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                               Optional ByVal parPrePayFlag As String = "1", Optional ByVal parMonth As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
                                               Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parAcmWordNum As String = Nothing, Optional ByVal parWhere As String = Nothing, Optional ByVal parWordNum As String = Nothing) As DataTable
            ' String.Format(conKeyJoin, "T", "V") fills {0} and {1} with the two aliases, giving "
            ' T.acmYear = V.acmYear AND ..."; the leading and trailing spaces keep it apart from
            ' ON before it and WHERE after it. The INNER JOIN to ActMain drops visa lines without
            ' a record and brings in M.acmWordNum for the word-number filters.
            Dim strSql As String

            ' T sums each visa line's offsets, money plus adjustment, over all offsetting
            ' payments, and ThisMoney keeps only those of @acpPayNo1; with the LEFT JOIN and
            ' COALESCE a line without offsets shows its full amount and 0. Example: a line of 1000
            ' with 300 from payment 1 and 200 with a -50 adjustment from payment 2, asked for
            ' payment 2, gives PaidMoney 450, VisaMoneyLeft 550 and TotalPayThisTime 150, so 700
            ' was left before payment 2's own offsets.
            strSql = "SELECT V.acmYear, V.acmNo, V.acvNo, V.acmNo1, V.acvNo1, V.acmNo2, V.acvNo2, V.acpPayYear, V.acpPayNo, V.acvSubNo," & _
                     " V.acvBgtYear, V.acvBgtMonth, V.acvAccKind, K.akdAccKindName AS AccKindName, V.acvBgtSourceCode, S.orgName," & _
                     " V.acvBgtDepCode, D.depDepName AS acvBgtDepName, V.acvOutlayYear, V.acvBizCode, B.bizBizName AS BizName," & _
                     " V.acvPlanCode, P.plnPlanName AS PlanName, P.plnAliasNo, V.acvOutlayCode, O.oulOutlayName AS OulName," & _
                     " V.acvMoney - COALESCE(T.PaidMoney, 0) AS VisaMoneyLeft, COALESCE(T.ThisMoney, 0) AS TotalPayThisTime," & _
                     " V.acvMemo, V.acvPrePayFlag, V.inspect, V.acvDateMemo, M.acmBgtUnitNo, U.depDepName AS BgtDepName" & _
                     " FROM ActPayVisa V INNER JOIN ActMain M ON M.acmYear = V.acmYear AND M.acmNo = V.acmNo" & _
                     " LEFT JOIN codAccKind K ON K.akdAccKind = V.acvAccKind" & _
                     " LEFT JOIN codBgtSource S ON S.codCodeVer = V.acvOutlayYear AND S.orgCode = V.acvBgtSourceCode" & _
                     " LEFT JOIN codDepCode D ON D.depDepCode = V.acvBgtDepCode" & _
                     " LEFT JOIN codDepCode U ON U.depDepCode = M.acmBgtUnitNo" & _
                     " LEFT JOIN codBizCode B ON B.codCodeVer = V.acvOutlayYear AND B.bizBizCode = V.acvBizCode" & _
                     " LEFT JOIN codPlanCode P ON P.codCodeVer = V.acvOutlayYear AND P.plnPlanCode = V.acvPlanCode" & _
                     " LEFT JOIN codOutlayCode O ON O.codCodeVer = V.acvOutlayYear AND O.oulOutlayCode = V.acvOutlayCode" & _
                     " LEFT JOIN (SELECT acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo," & _
                     "   SUM(COALESCE(acvMoney, 0) + COALESCE(acvAdjustMoney, 0)) AS PaidMoney," & _
                     "   SUM(CASE WHEN acpPayNo1 = @acpPayNo1 THEN COALESCE(acvMoney, 0) + COALESCE(acvAdjustMoney, 0) ELSE 0 END) AS ThisMoney" & _
                     "   FROM ActPayVisa1 GROUP BY acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo) T ON" & String.Format(conKeyJoin, "T", "V") & _
                     " WHERE V.acmYear = @acmYear AND V.acmNo = @acmNo AND V.acmNo1 = @acmNo1 AND V.acpPayYear = @acpPayYear AND V.acpPayNo = @acpPayNo AND V.acvPrePayFlag = @acvPrePayFlag"
            ' The month filter is cumulative: parMonth 3 keeps lines of budget months up to 3; 0
            ' or less adds nothing, though @acvBgtMonth is still sent.
            If parMonth > 0 Then strSql = strSql & " AND V.acvBgtMonth <= @acvBgtMonth"
            ' Both word-number filters test M.acmWordNum, each with its own parameter; Nothing or
            ' "" leaves a filter out, and when both are given with different values no line
            ' passes.
            If parAcmWordNum & "" <> "" Then strSql = strSql & " AND M.acmWordNum = @acmWordNum"
            If parWordNum & "" <> "" Then strSql = strSql & " AND M.acmWordNum = @wordNum"
            ' parWhere lands straight after the last condition, so it must start with " AND";
            ' Nothing adds nothing.
            strSql = strSql & parWhere & " ORDER BY V.acvNo, V.acvSubNo"
            ' parPrePayFlag & "" turns Nothing into '', so the flag never goes as NULL, which =
            ' could not match; with the default "1" only lines flagged "1" come back.
            Return BaseSql.DAT.DBFun.GetDT(strSql, parSqlCm, parTrans, parSqlCn, "@acpPayNo1", parAcpPayNo1, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, _
                                           "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo, "@acvPrePayFlag", parPrePayFlag & "", "@acvBgtMonth", parMonth, _
                                           "@acmWordNum", parAcmWordNum, "@wordNum", parWordNum)
        End Function

        ''' <summary>
        ''' The offset details that the offsetting payment parAcpPayNo1 saved against a record's
        ''' prepaid visa lines, with the codes' names. parAcvSubNo1 above 0 keeps that detail only.
        ''' </summary>
        Public Shared Function GetActPayVisa1DT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                                Optional ByVal parPrePayFlag As String = "1", Optional ByVal parAcvSubNo1 As Integer = 0, Optional ByVal parWhere As String = Nothing, _
                                                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            Dim strSql As String

            ' The INNER JOIN to ActPayVisa on all ten key parts keeps only details whose visa line
            ' exists, applies the prepaid flag to that line, and takes the department code and
            ' date memo from it. Code names come through LEFT JOINs, so a missing code gives a
            ' NULL name rather than a lost row. EditFlag is '1' when acvExchNo is NULL or empty,
            ' '0' otherwise.
            strSql = "SELECT A.acmYear, A.acmNo, A.acvNo, A.acmNo1, A.acvNo1, A.acmNo2, A.acvNo2, A.acpPayYear, A.acpPayNo, A.acvSubNo, A.acpPayNo1, A.acvSubNo1, A.acmNoPrv," & _
                     " A.acvAccKind, K.akdAccKindName AS AccKindName, A.acvBgtSourceCode, S.orgName, V.acvBgtDepCode, D.depDepName AS acvBgtDepName," & _
                     " A.acvOutlayYear, A.acvBizCode, B.bizBizName AS BizName, A.acvPlanCode, P.plnPlanName AS PlanName, P.plnAliasNo, A.acvOutlayCode, O.oulOutlayName AS OulName," & _
                     " A.acvPrePayFlag, A.acvVisaMoney, A.acvMoney, A.acvMemo, A.acvFinalKind, A.acvFinalDate, A.acvAdjustMoney, A.acvRePayNo, A.acvTranID, A.acvTranBNo," & _
                     " A.acvTranDTime, A.acvTranUser, A.acvExchNo, A.acvTranID1, A.acvExchNo1, A.acvPassMoney, A.acvPassAdjustMoney, A.inspect, V.acvDateMemo," & _
                     " CASE WHEN COALESCE(A.acvExchNo, '') = '' THEN '1' ELSE '0' END AS EditFlag" & _
                     " FROM ActPayVisa1 A INNER JOIN ActPayVisa V ON" & String.Format(conKeyJoin, "A", "V") & _
                     " LEFT JOIN codAccKind K ON K.akdAccKind = A.acvAccKind" & _
                     " LEFT JOIN codBgtSource S ON S.codCodeVer = A.acvOutlayYear AND S.orgCode = A.acvBgtSourceCode" & _
                     " LEFT JOIN codDepCode D ON D.depDepCode = V.acvBgtDepCode" & _
                     " LEFT JOIN codBizCode B ON B.codCodeVer = A.acvOutlayYear AND B.bizBizCode = A.acvBizCode" & _
                     " LEFT JOIN codPlanCode P ON P.codCodeVer = A.acvOutlayYear AND P.plnPlanCode = A.acvPlanCode" & _
                     " LEFT JOIN codOutlayCode O ON O.codCodeVer = A.acvOutlayYear AND O.oulOutlayCode = A.acvOutlayCode" & _
                     " WHERE A.acmYear = @acmYear AND A.acmNo = @acmNo AND A.acmNo1 = @acmNo1 AND A.acpPayNo = @acpPayNo AND A.acpPayNo1 = @acpPayNo1 AND V.acvPrePayFlag = @acvPrePayFlag"
            ' 0 or less returns every detail of the offsetting payment; @acvSubNo1 is sent either
            ' way.
            If parAcvSubNo1 > 0 Then strSql = strSql & " AND A.acvSubNo1 = @acvSubNo1"
            ' Sorted by visa line, then line sub number, then detail number; parWhere must begin
            ' with " AND".
            strSql = strSql & parWhere & " ORDER BY A.acvNo, A.acvSubNo, A.acvSubNo1"
            ' As in GetActPayVisaDT, & "" keeps the flag from going as NULL.
            Return BaseSql.DAT.DBFun.GetDT(strSql, parSqlCm, parTrans, parSqlCn, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, "@acpPayNo", parAcpPayNo, _
                                           "@acpPayNo1", parAcpPayNo1, "@acvPrePayFlag", parPrePayFlag & "", "@acvSubNo1", parAcvSubNo1)
        End Function

        ''' <summary>
        ''' The GBA rows of the offsetting payment parAcpPayNo1, with the codes' names.
        ''' </summary>
        Public Shared Function GetActPayVisa1GBADT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, _
                                                   Optional ByVal parAcvSubNo1 As Integer = 0, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As DataTable
            Dim strSql As String

            ' There is no join to ActPayVisa here, so GBA rows come back even without a matching
            ' visa line; the LEFT JOINs only add names. Callers reading columns by name must use
            ' the aliases as spelled here, such as accKindName and OrgName.
            strSql = "SELECT G.acmYear, G.acmNo, G.acvNo, G.acmNo1, G.acvNo1, G.acmNo2, G.acvNo2, G.acpPayYear, G.acpPayNo, G.acvSubNo, G.acpPayNo1, G.acvSubNo1, G.acmNoPrv," & _
                     " G.acvAccKind, K.akdAccKindName AS accKindName, G.acvBgtSourceCode, S.orgName AS OrgName, G.acvOutlayYear, G.acvPlanCode, P.plnPlanName AS PlanName," & _
                     " G.acvOutlayCode, O.oulOutlayName AS OulName, G.acvPrePayFlag" & _
                     " FROM ActPayVisa1GBA G LEFT JOIN codAccKind K ON K.akdAccKind = G.acvAccKind" & _
                     " LEFT JOIN codBgtSource S ON S.codCodeVer = G.acmYear AND S.orgCode = G.acvBgtSourceCode" & _
                     " LEFT JOIN codPlanCode P ON P.codCodeVer = G.acvOutlayYear AND P.plnPlanCode = G.acvPlanCode" & _
                     " LEFT JOIN codOutlayCode O ON O.codCodeVer = G.acvOutlayYear AND O.oulOutlayCode = G.acvOutlayCode" & _
                     " WHERE G.acmYear = @acmYear AND G.acmNo = @acmNo AND G.acmNo1 = @acmNo1 AND G.acpPayYear = @acpPayYear AND G.acpPayNo = @acpPayNo AND G.acpPayNo1 = @acpPayNo1"
            ' 0 or less returns all detail numbers of the offsetting payment.
            If parAcvSubNo1 > 0 Then strSql = strSql & " AND G.acvSubNo1 = @acvSubNo1"
            ' There is no command argument, so Nothing takes its place and the connection comes
            ' from parTrans, else parSqlCn, else a new one; rows sort by visa line, then detail
            ' number.
            Return BaseSql.DAT.DBFun.GetDT(strSql & " ORDER BY G.acvNo, G.acvSubNo1", Nothing, parTrans, parSqlCn, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1, _
                                           "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo, "@acpPayNo1", parAcpPayNo1, "@acvSubNo1", parAcvSubNo1)
        End Function

    End Class

    ''' <summary>
    ''' Write side: each statement is one ExecSql call, so it joins whatever transaction, command or
    ''' connection the caller hands in and commits nothing itself.
    ''' </summary>
    Public NotInheritable Class DML

        ''' <summary>
        ''' Inserts one offset detail with every column as a parameter. String arguments that are
        ''' Nothing go as NULL and empty ones as ''; the two date texts go through DateOrNull, so
        ''' empty text gives NULL and unreadable text throws before the insert runs. The row count
        ''' from ExecSql is dropped.
        ''' </summary>
        Public Shared Sub InsertActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
                                                ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, _
                                                ByVal parAcvSubNo As Integer, ByVal parAcmNoPrv As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer, ByVal parAcvPlanCode As String, _
                                                ByVal parAcvOutlayYear As Integer, ByVal parAcvOutlayCode As String, ByVal parAcvBgtSourceCode As String, _
                                                ByVal parAcvAccKind As String, ByVal parAcvBizCode As String, ByVal parAcvPrePayFlag As String, _
                                                ByVal parAcvVisaMoney As Decimal, ByVal parAcvMoney As Decimal, ByVal parAcvMemo As String, _
                                                ByVal parAcvFinalKind As String, ByVal parAcvFinalDate As String, ByVal parAcvAdjustMoney As Decimal, _
                                                ByVal parAcvRePayNo As String, ByVal parAcvTranID As String, ByVal parAcvTranBNo As String, _
                                                ByVal parAcvTranDTime As String, ByVal parAcvTranUser As String, ByVal parAcvExchNo As String, ByVal parAcvTranID1 As String, _
                                                ByVal parAcvExchNo1 As String, ByVal parAcvPassMoney As Decimal, ByVal parAcvPassAdjustMoney As Decimal, ByVal parInspect As String, _
                                                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' Each name in the VALUES list needs its pair in the list below; a missing pair makes
            ' SQL Server reject the statement for an undeclared variable, while extra pairs do no
            ' harm.
            BaseSql.DAT.DBFun.ExecSql("INSERT INTO ActPayVisa1 (acmYear, acmNo, acpPayYear, acpPayNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acvSubNo, acmNoPrv, acpPayNo1, acvSubNo1," & _
                                      " acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvBizCode, acvPrePayFlag, acvVisaMoney, acvMoney, acvMemo," & _
                                      " acvFinalKind, acvFinalDate, acvAdjustMoney, acvRePayNo, acvTranID, acvTranBNo, acvTranDTime, acvTranUser, acvExchNo, acvTranID1, acvExchNo1," & _
                                      " acvPassMoney, acvPassAdjustMoney, inspect)" & _
                                      " VALUES (@acmYear, @acmNo, @acpPayYear, @acpPayNo, @acvNo, @acmNo1, @acvNo1, @acmNo2, @acvNo2, @acvSubNo, @acmNoPrv, @acpPayNo1, @acvSubNo1," & _
                                      " @acvPlanCode, @acvOutlayYear, @acvOutlayCode, @acvBgtSourceCode, @acvAccKind, @acvBizCode, @acvPrePayFlag, @acvVisaMoney, @acvMoney, @acvMemo," & _
                                      " @acvFinalKind, @acvFinalDate, @acvAdjustMoney, @acvRePayNo, @acvTranID, @acvTranBNo, @acvTranDTime, @acvTranUser, @acvExchNo, @acvTranID1, @acvExchNo1," & _
                                      " @acvPassMoney, @acvPassAdjustMoney, @inspect)", parSqlCm, parTrans, parSqlCn, _
                                      "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo, "@acvNo", parAcvNo, "@acmNo1", parAcmNo1, _
                                      "@acvNo1", parAcvNo1, "@acmNo2", parAcmNo2, "@acvNo2", parAcvNo2, "@acvSubNo", parAcvSubNo, "@acmNoPrv", parAcmNoPrv, "@acpPayNo1", parAcpPayNo1, _
                                      "@acvSubNo1", parAcvSubNo1, "@acvPlanCode", parAcvPlanCode, "@acvOutlayYear", parAcvOutlayYear, "@acvOutlayCode", parAcvOutlayCode, _
                                      "@acvBgtSourceCode", parAcvBgtSourceCode, "@acvAccKind", parAcvAccKind, "@acvBizCode", parAcvBizCode, "@acvPrePayFlag", parAcvPrePayFlag, _
                                      "@acvVisaMoney", parAcvVisaMoney, "@acvMoney", parAcvMoney, "@acvMemo", parAcvMemo, "@acvFinalKind", parAcvFinalKind, _
                                      "@acvFinalDate", BaseSql.DAT.DBFun.DateOrNull(parAcvFinalDate), "@acvAdjustMoney", parAcvAdjustMoney, "@acvRePayNo", parAcvRePayNo, _
                                      "@acvTranID", parAcvTranID, "@acvTranBNo", parAcvTranBNo, "@acvTranDTime", BaseSql.DAT.DBFun.DateOrNull(parAcvTranDTime), "@acvTranUser", parAcvTranUser, _
                                      "@acvExchNo", parAcvExchNo, "@acvTranID1", parAcvTranID1, "@acvExchNo1", parAcvExchNo1, "@acvPassMoney", parAcvPassMoney, _
                                      "@acvPassAdjustMoney", parAcvPassAdjustMoney, "@inspect", parInspect)
        End Sub

        ''' <summary>
        ''' Inserts one GBA row: the key parts, acpPayNo1, acvSubNo1, acmNoPrv and the code columns;
        ''' there are no money columns.
        ''' </summary>
        Public Shared Sub InsertPayVisa1GBAData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcvNo As Integer, ByVal parAcmNo1 As Integer, ByVal parAcvNo1 As Integer, _
                                                ByVal parAcmNo2 As Integer, ByVal parAcvNo2 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcvSubNo As Integer, _
                                                ByVal parAcpPayNo1 As Integer, ByVal parAcvSubNo1 As Integer, ByVal parAcmNoPrv As Integer, ByVal parAcvPlanCode As String, ByVal parAcvOutlayYear As Integer, _
                                                ByVal parAcvOutlayCode As String, ByVal parAcvBgtSourceCode As String, ByVal parAcvAccKind As String, ByVal parAcvPrePayFlag As String, _
                                                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing)
            ' Runs on the caller's transaction, command or connection by the NewCommand rules;
            ' every value is a parameter.
            BaseSql.DAT.DBFun.ExecSql("INSERT INTO ActPayVisa1GBA (acmYear, acmNo, acvNo, acmNo1, acvNo1, acmNo2, acvNo2, acpPayYear, acpPayNo, acvSubNo, acpPayNo1, acvSubNo1, acmNoPrv," & _
                                      " acvPlanCode, acvOutlayYear, acvOutlayCode, acvBgtSourceCode, acvAccKind, acvPrePayFlag)" & _
                                      " VALUES (@acmYear, @acmNo, @acvNo, @acmNo1, @acvNo1, @acmNo2, @acvNo2, @acpPayYear, @acpPayNo, @acvSubNo, @acpPayNo1, @acvSubNo1, @acmNoPrv," & _
                                      " @acvPlanCode, @acvOutlayYear, @acvOutlayCode, @acvBgtSourceCode, @acvAccKind, @acvPrePayFlag)", parSqlCm, parTrans, parSqlCn, _
                                      "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acvNo", parAcvNo, "@acmNo1", parAcmNo1, "@acvNo1", parAcvNo1, "@acmNo2", parAcmNo2, _
                                      "@acvNo2", parAcvNo2, "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo, "@acvSubNo", parAcvSubNo, "@acpPayNo1", parAcpPayNo1, _
                                      "@acvSubNo1", parAcvSubNo1, "@acmNoPrv", parAcmNoPrv, "@acvPlanCode", parAcvPlanCode, "@acvOutlayYear", parAcvOutlayYear, _
                                      "@acvOutlayCode", parAcvOutlayCode, "@acvBgtSourceCode", parAcvBgtSourceCode, "@acvAccKind", parAcvAccKind, "@acvPrePayFlag", parAcvPrePayFlag)
        End Sub

        ''' <summary>
        ''' Removes the offset details of the offsetting payment parAcpPayNo1 against a record's
        ''' payment.
        ''' </summary>
        Public Shared Function DeleteActPayVisa1Data(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcmNo1 As Integer, _
                                                     Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As Integer
            ' Deletes every detail of that offsetting payment under the record and payment,
            ' whatever its visa line or sub numbers, and returns the number of rows removed.
            Return DeleteRows("ActPayVisa1", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo1, parSqlCm, parTrans, parSqlCn)
        End Function

        ''' <summary>
        ''' Removes the GBA rows of the offsetting payment parAcpPayNo1 against a record's payment.
        ''' </summary>
        Public Shared Function DeleteActPayVisa1GBAData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcmNo1 As Integer, _
                                                        Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing) As Integer
            ' Uses the same key as DeleteActPayVisa1Data, so calling both with the same arguments
            ' clears the details and the GBA rows of one offsetting payment together.
            Return DeleteRows("ActPayVisa1GBA", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNo, parAcpPayNo1, parAcmNo1, parSqlCm, parTrans, parSqlCn)
        End Function

        ''' <summary>
        ''' Shared body of the two deletes. parTable is joined into the SQL as text; the method is
        ''' Private, and its two callers pass only the literal names ActPayVisa1 and ActPayVisa1GBA.
        ''' </summary>
        Private Shared Function DeleteRows(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAcmNo1 As Integer, _
                                           ByVal parSqlCm As SqlCommand, ByVal parTrans As SqlTransaction, ByVal parSqlCn As SqlConnection) As Integer
            ' Six key values select the rows; a key that matches nothing removes 0 rows without
            ' error.
            Return BaseSql.DAT.DBFun.ExecSql("DELETE FROM " & parTable & " WHERE acmYear = @acmYear AND acmNo = @acmNo AND acpPayYear = @acpPayYear AND acpPayNo = @acpPayNo AND acpPayNo1 = @acpPayNo1 AND acmNo1 = @acmNo1", _
                                             parSqlCm, parTrans, parSqlCn, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo, _
                                             "@acpPayNo1", parAcpPayNo1, "@acmNo1", parAcmNo1)
        End Function

    End Class

End Namespace

Namespace Global.DB.BasicData.DAT

    ''' <summary>
    ''' Basic data lookups. Each returns Code and Name and keeps only the entries still valid at the
    ''' stop date when one is given.
    ''' </summary>
    Public NotInheritable Class BasicDataDT

        Public Shared Function GetDepDT(Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parDepCode As String = Nothing, Optional ByVal parDepName As String = Nothing, Optional ByVal parStopDate As String = Nothing, _
                                        Optional ByVal parCodeVer As Integer = 0, Optional ByVal parShowCodeFlag As Boolean = False, Optional ByVal parWhere As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            ' WHERE 1 = 1 lets every optional filter below start with AND. With parShowCodeFlag
            ' True, Name reads code, a space, then name; otherwise the name alone.
            Dim strSql As String = "SELECT A.depDepCode AS Code, " & IIf(parShowCodeFlag, "A.depDepCode + ' ' + ", "") & "A.depDepName AS Name FROM codDepCode A WHERE 1 = 1"

            ' A NULL stop date never expires, and >= keeps an entry that stops on the stop date
            ' itself; the text goes through DateOrNull.
            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.depStopDate IS NULL OR A.depStopDate >= @stopDate)"
            If parDepCode & "" <> "" Then strSql = strSql & " AND A.depDepCode = @depDepCode"
            ' A prefix match: parDepName "ab" is sent as "ab%" and matches names that begin with
            ' ab.
            If parDepName & "" <> "" Then strSql = strSql & " AND A.depDepName LIKE @depDepName"
            ' parWhere follows the last filter and must begin with " AND"; rows sort by code.
            Return BaseSql.DAT.DBFun.GetDT(strSql & parWhere & " ORDER BY Code", Nothing, parTrans, parSqlCn, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate), _
                                           "@depDepCode", parDepCode, "@depDepName", parDepName & "%")
        End Function

        Public Shared Function GetAccKindDT(Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parAccKind As String = Nothing, Optional ByVal parSep As String = Nothing, _
                                            Optional ByVal parWhere As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            ' A non-empty parSep puts code, parSep and name together in Name, so parSep " " gives
            ' the code, a space and the name; the separator travels as a parameter, not in the SQL
            ' text.
            Dim strSql As String = "SELECT A.akdAccKind AS Code, " & IIf(parSep & "" <> "", "A.akdAccKind + @sep + ", "") & "A.akdAccKindName AS Name FROM codAccKind A WHERE 1 = 1"

            If parAccKind & "" <> "" Then strSql = strSql & " AND A.akdAccKind = @akdAccKind"
            ' Without parAccKind all account kinds come back.
            Return BaseSql.DAT.DBFun.GetDT(strSql & parWhere & " ORDER BY Code", Nothing, parTrans, parSqlCn, "@sep", parSep, "@akdAccKind", parAccKind)
        End Function

        ''' <summary>
        ''' Budget sources of the code version parCodeVer; Code is the source code, and parSep joins
        ''' it before the name.
        ''' </summary>
        Public Shared Function GetBgtSourceDT(Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parCodeVer As Integer = 0, Optional ByVal parOrgCode As String = Nothing, Optional ByVal parStopDate As String = Nothing, _
                                              Optional ByVal parShowCodeFlag As Integer = 1, Optional ByVal parWhere As String = Nothing, Optional ByVal parSep As String = ":", _
                                              Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            ' The code version is always a filter, so the default 0 matches only rows stored with
            ' version 0. parShowCodeFlag 1 puts the code and @sep before the name; the default ":"
            ' gives "code:name", and a parSep of Nothing becomes '', so code and name run
            ' together.
            Dim strSql As String = "SELECT A.orgCode AS Code, " & IIf(parShowCodeFlag = 1, "A.orgCode + @sep + ", "") & "A.orgName AS Name FROM codBgtSource A WHERE A.codCodeVer = @codCodeVer"

            If parOrgCode & "" <> "" Then strSql = strSql & " AND A.orgCode = @orgCode"
            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.orgStopDate IS NULL OR A.orgStopDate >= @stopDate)"
            Return BaseSql.DAT.DBFun.GetDT(strSql & parWhere & " ORDER BY Code", parSqlCm, parTrans, parSqlCn, "@sep", parSep & "", "@codCodeVer", parCodeVer, _
                                           "@orgCode", parOrgCode, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate))
        End Function

        ''' <summary>
        ''' Plans of the code version from the code table parTable. With no select list, Code is
        ''' "year" + parSep + "plan code".
        ''' </summary>
        Public Shared Function GetPlanDT(Optional ByVal parSelect As String = "", Optional ByVal parCodeVer As Integer = 0, Optional ByVal parPlanCode As String = Nothing, Optional ByVal parStopDate As String = Nothing, _
                                         Optional ByVal parShowCodeFlag As Integer = 1, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSep As String = ":", Optional ByVal parAliasFlag As Boolean = False, _
                                         Optional ByVal parWhere As String = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTable As String = "codPlanCode") As DataTable
            Dim strSql As String = parSelect

            ' An empty parSelect means the default list; any other parSelect replaces it entirely
            ' and must hold the whole SELECT list, since FROM is added next. In the default, STR
            ' gives the version as right-aligned text ten wide and LTRIM strips the padding, so
            ' version 112 and plan P1 with ":" make Code "112:P1"; parAliasFlag shows plnAliasNo
            ' instead of the plan code in Name.
            If strSql & "" = "" Then strSql = "SELECT LTRIM(STR(A.codCodeVer)) + @sep + A.plnPlanCode AS Code, " & IIf(parShowCodeFlag = 1, IIf(parAliasFlag, "A.plnAliasNo", "A.plnPlanCode") & " + ' ' + ", "") & "A.plnPlanName AS Name"
            ' parTable goes into the SQL as text and must have the plan columns used here, under
            ' alias A.
            strSql = strSql & " FROM " & parTable & " A WHERE A.codCodeVer = @codCodeVer"
            If parPlanCode & "" <> "" Then strSql = strSql & " AND A.plnPlanCode = @plnPlanCode"
            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.plnStopDate IS NULL OR A.plnStopDate >= @stopDate)"
            ' ORDER BY 1 sorts on the first selected column, so it also works with a caller's own
            ' select list.
            Return BaseSql.DAT.DBFun.GetDT(strSql & parWhere & " ORDER BY 1", parSqlCm, parTrans, parSqlCn, "@sep", parSep & "", "@codCodeVer", parCodeVer, _
                                           "@plnPlanCode", parPlanCode, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate))
        End Function

        ''' <summary>
        ''' Outlays of the code version from the code table parTable, with the caller's select list
        ''' and condition. parLevel above 0 keeps that level only.
        ''' </summary>
        Public Shared Function GetOutlayDT(ByVal parSelect As String, Optional ByVal parCodeVer As Integer = 0, Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parStopDate As String = Nothing, _
                                           Optional ByVal parLevel As Integer = 0, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parWhere As String = Nothing, _
                                           Optional ByVal parSortFlag As Integer = 1, Optional ByVal parTable As String = "codOutlayCode", Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            ' parSelect must be a full SELECT list using alias A, and parTable a table with the
            ' outlay columns; the code version is always a filter.
            Dim strSql As String = parSelect & " FROM " & parTable & " A WHERE A.codCodeVer = @codCodeVer"

            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.oulStopDate IS NULL OR A.oulStopDate >= @stopDate)"
            ' Keeps levels up to parLevel: 2 keeps levels 1 and 2, and 0 keeps all levels.
            If parLevel > 0 Then strSql = strSql & " AND A.oulLevel <= @oulLevel"
            strSql = strSql & parWhere
            ' Any parSortFlag other than 1 leaves the row order to the database.
            If parSortFlag = 1 Then strSql = strSql & " ORDER BY 1"
            Return BaseSql.DAT.DBFun.GetDT(strSql, Nothing, parTrans, parSqlCn, "@codCodeVer", parCodeVer, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate), "@oulLevel", parLevel)
        End Function

    End Class

End Namespace

Namespace Global.DB.LSBAct.DAT

    Public NotInheritable Class BaseCodeDT

        ''' <summary>
        ''' Plans of a department (all when none is given) with Code "year" + parSep + "plan code".
        ''' parWhere is a condition on the plan table A, added after AND.
        ''' </summary>
        Public Shared Function GetDepPlanDT(Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parCodeVer As Integer = 0, Optional ByVal parDepCode As String = Nothing, Optional ByVal parPlanCode As String = Nothing, _
                                            Optional ByVal parStopDate As String = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSep As String = ":", Optional ByVal parAliasFlag As Boolean = False, _
                                            Optional ByVal parShowCodeFlag As Integer = 1, Optional ByVal parWhere As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, _
                                            Optional ByVal parDistinctFlag As Boolean = False, Optional ByVal parSortByCodeFlag As Boolean = False) As DataTable
            Dim strSql As String

            ' DISTINCT is added only on request. Code is built as in GetPlanDT, for example
            ' "112:P1"; with parShowCodeFlag 1, Name starts with the plan code, or the alias, and
            ' a space.
            strSql = "SELECT " & IIf(parDistinctFlag, "DISTINCT ", "") & "LTRIM(STR(A.codCodeVer)) + @sep + A.plnPlanCode AS Code, " & _
                     IIf(parShowCodeFlag = 1, IIf(parAliasFlag, "A.plnAliasNo", "A.plnPlanCode") & " + ' ' + ", "") & "A.plnPlanName AS Name FROM codPlanCode A WHERE 1 = 1"
            ' parCodeVer 0 or less leaves the version open, so plans of all years come back.
            If parCodeVer > 0 Then strSql = strSql & " AND A.codCodeVer = @codCodeVer"
            If parDepCode & "" <> "" Then strSql = strSql & " AND A.plnDepCode = @plnDepCode"
            If parPlanCode & "" <> "" Then strSql = strSql & " AND A.plnPlanCode = @plnPlanCode"
            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.plnStopDate IS NULL OR A.plnStopDate >= @stopDate)"
            ' This function supplies the AND itself, so parWhere here is a bare condition on A,
            ' not one that starts with AND.
            If parWhere & "" <> "" Then strSql = strSql & " AND " & parWhere
            ' Name order by default; with parShowCodeFlag 1 Name begins with the code, so this
            ' also follows the shown code.
            strSql = strSql & IIf(parSortByCodeFlag, " ORDER BY Code", " ORDER BY Name")
            Return BaseSql.DAT.DBFun.GetDT(strSql, parSqlCm, parTrans, parSqlCn, "@sep", parSep & "", "@codCodeVer", parCodeVer, "@plnDepCode", parDepCode, _
                                           "@plnPlanCode", parPlanCode, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate))
        End Function

        ''' <summary>
        ''' Outlays (A) that a department's plan has a budget for (B), with the caller's select list.
        ''' parWhere is added as given.
        ''' </summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parDepCode As String, ByVal parPlanCode As String, _
                                                  Optional ByVal parOutlayCode As String = Nothing, Optional ByVal parStopDate As String = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, _
                                                  Optional ByVal parSep As String = ":", Optional ByVal parAliasFlag As Boolean = False, Optional ByVal parSortFlag As Integer = 1, _
                                                  Optional ByVal parWhere As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Dim strSql As String

            ' parSelect carries no SELECT keyword here, since it is prepended. An outlay passes
            ' when some budget row of that year, department and plan has an outlay code that is a
            ' prefix of it: a budget on "A1" admits "A1" and "A101". With no budget row nothing
            ' comes back.
            strSql = "SELECT " & parSelect & " FROM codOutlayCode A WHERE A.codCodeVer = @codCodeVer" & _
                     " AND EXISTS (SELECT 1 FROM ActBudget B WHERE B.abgYear = A.codCodeVer AND B.abgDepCode = @abgDepCode AND B.abgPlanCode = @abgPlanCode" & _
                     " AND A.oulOutlayCode LIKE B.abgOutlayCode + '%')"
            ' parOutlayCode narrows the result to one exact code after the budget check.
            If parOutlayCode & "" <> "" Then strSql = strSql & " AND A.oulOutlayCode = @oulOutlayCode"
            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.oulStopDate IS NULL OR A.oulStopDate >= @stopDate)"
            strSql = strSql & parWhere
            If parSortFlag = 1 Then strSql = strSql & " ORDER BY 1"
            ' & "" sends a missing department or plan as '' rather than NULL, so the EXISTS test
            ' then looks for budget rows with empty codes.
            Return BaseSql.DAT.DBFun.GetDT(strSql, Nothing, parTrans, parSqlCn, "@codCodeVer", parCodeVer, "@abgDepCode", parDepCode & "", "@abgPlanCode", parPlanCode & "", _
                                           "@oulOutlayCode", parOutlayCode, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate))
        End Function

        ''' <summary>
        ''' Business plans of a department with Code "year:business code"; all years for 0.
        ''' </summary>
        Public Shared Function GetDepBizDT(Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parCodeVer As Integer = 0, Optional ByVal parBizCode As String = Nothing, _
                                           Optional ByVal parDepCode As String = Nothing, Optional ByVal parStopDate As String = Nothing) As DataTable
            ' The separator is fixed as ":" here, and Name is always code, a space and name.
            Dim strSql As String = "SELECT LTRIM(STR(A.codCodeVer)) + ':' + A.bizBizCode AS Code, A.bizBizCode + ' ' + A.bizBizName AS Name FROM codBizCode A WHERE 1 = 1"

            ' 0 or less gives all years.
            If parCodeVer > 0 Then strSql = strSql & " AND A.codCodeVer = @codCodeVer"
            If parBizCode & "" <> "" Then strSql = strSql & " AND A.bizBizCode = @bizBizCode"
            If parDepCode & "" <> "" Then strSql = strSql & " AND A.bizDepCode = @bizDepCode"
            If parStopDate & "" <> "" Then strSql = strSql & " AND (A.bizStopDate IS NULL OR A.bizStopDate >= @stopDate)"
            ' Command and transaction go in as Nothing, so the query runs on parSqlCn or, without
            ' it, on a new connection.
            Return BaseSql.DAT.DBFun.GetDT(strSql & " ORDER BY Code", Nothing, Nothing, parSqlCn, "@codCodeVer", parCodeVer, "@bizBizCode", parBizCode, _
                                           "@bizDepCode", parDepCode, "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parStopDate))
        End Function

    End Class

    Public NotInheritable Class BasicData

        ''' <summary>
        ''' Outlays (A) of the code version still valid at parDate, with the caller's select list;
        ''' parOutlayCode keeps the codes under it, in its own year parOutlayYear when above 0.
        ''' </summary>
        Public Shared Function GetOutlayDT(ByVal parSelect As String, ByVal parCodeVer As Integer, Optional ByVal parDate As String = Nothing, Optional ByVal parOutlayCode As String = Nothing, _
                                           Optional ByVal parOutlayYear As Integer = 0, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parWhere As String = Nothing, _
                                           Optional ByVal parLevel As Integer = 0, Optional ByVal parSep As String = ":", Optional ByVal parSortFlag As Boolean = True, _
                                           Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            ' parSelect must be a full SELECT list using alias A.
            Dim strSql As String = parSelect & " FROM codOutlayCode A WHERE A.codCodeVer = @codCodeVer"

            If parDate & "" <> "" Then strSql = strSql & " AND (A.oulStopDate IS NULL OR A.oulStopDate >= @stopDate)"
            ' A prefix match: parOutlayCode "A1" is sent as "A1%" and keeps A1 and every code
            ' under it.
            If parOutlayCode & "" <> "" Then strSql = strSql & " AND A.oulOutlayCode LIKE @oulOutlayCode"
            ' An exact level here, unlike the <= test in BasicDataDT.GetOutlayDT.
            If parLevel > 0 Then strSql = strSql & " AND A.oulLevel = @oulLevel"
            strSql = strSql & parWhere
            ' parSortFlag False leaves the order to the database.
            If parSortFlag Then strSql = strSql & " ORDER BY 1"
            ' The version parameter takes parOutlayYear when it is above 0, else parCodeVer:
            ' version 112 with outlay year 111 queries version 111.
            Return BaseSql.DAT.DBFun.GetDT(strSql, parSqlCm, parTrans, parSqlCn, "@codCodeVer", IIf(parOutlayYear > 0, parOutlayYear, parCodeVer), "@stopDate", BaseSql.DAT.DBFun.DateOrNull(parDate), _
                                           "@oulOutlayCode", parOutlayCode & "%", "@oulLevel", parLevel)
        End Function

    End Class

    Public NotInheritable Class CheckBudget

        ''' <summary>
        ''' "OK" when the budget (ActBudget) of the key, in the year up to the month, covers what has
        ''' been paid against it (the offsets EV of records M, plus parPayMoney); otherwise a message
        ''' that names the key and the amount over. The plan may come as "year:code". parWhere is a
        ''' condition on EV and M, added as given. Runs on the connection and transaction handed in.
        ''' </summary>
        Public Shared Function FrieActCheckOverPayBudget(ByVal parSqlCm As SqlCommand, ByVal parAcmNo As Object, ByVal parAcvNo As Integer, ByVal parMonth As Integer, ByVal parYear As Integer, _
                                                         ByVal parAcmWordNum As String, ByVal parPlanCode As String, ByVal parPlanYear As Integer, ByVal parOutlayCode As String, _
                                                         ByVal parPlanKind As String, ByVal parBgtSourceCode As String, ByVal parAccKind As String, ByVal parDepCode As String, _
                                                         ByVal parBizCode As String, ByVal parPayMoney As Double, ByVal parShowZeroFlag As Boolean, ByVal parUpToMonthFlag As Boolean, _
                                                         ByVal parSqlCn As SqlConnection, ByVal parSourceDBName As String, ByVal parTableName As String, ByVal parAdjustMoney As Double, _
                                                         ByVal parTrans As SqlTransaction, ByVal parMessageFlag As Boolean, ByVal parWhere As String) As String
            Dim objDT As DataTable
            Dim strSql As String
            Dim dblOver As Double

            ' Like "*:*" is true for any text holding a colon, and Split keeps the second piece,
            ' so "112:P1" becomes "P1"; text without a colon, Nothing included, passes unchanged.
            If parPlanCode & "" Like "*:*" Then parPlanCode = Split(parPlanCode, ":")(1)
            ' An outer SELECT with no FROM returns exactly one row, and COALESCE makes both sums 0
            ' rather than NULL when nothing matches. The budget side matches the outlay code
            ' exactly and limits the month only when parUpToMonthFlag is set; the paid side
            ' matches every outlay under the code by prefix, has no month filter, and tests the
            ' department against M.acmBgtUnitNo. parWhere sits inside the paid subquery and may
            ' refer to EV and M.
            strSql = "SELECT (SELECT COALESCE(SUM(B.abgMoney), 0) FROM ActBudget B WHERE B.abgYear = @year" & IIf(parUpToMonthFlag, " AND B.abgMonth <= @month", "") & _
                     " AND B.abgPlanCode = @plan AND B.abgOutlayCode = @outlay AND B.abgBgtSourceCode = @source AND B.abgAccKind = @accKind AND B.abgDepCode = @dep) AS BgtMoney," & _
                     " (SELECT COALESCE(SUM(COALESCE(EV.acvMoney, 0) + COALESCE(EV.acvAdjustMoney, 0)), 0) FROM ActPayVisa1 EV" & _
                     " INNER JOIN ActMain M ON M.acmYear = EV.acmYear AND M.acmNo = EV.acmNo WHERE EV.acmYear = @year AND EV.acvPlanCode = @plan" & _
                     " AND EV.acvOutlayCode LIKE @outlayLike AND EV.acvBgtSourceCode = @source AND EV.acvAccKind = @accKind AND M.acmBgtUnitNo = @dep " & parWhere & ") AS PaidMoney"
            ' Text arguments pass through & "" so Nothing goes as '' and the = tests never meet
            ' NULL; @outlayLike is the outlay code with % added.
            objDT = BaseSql.DAT.DBFun.GetDT(strSql, parSqlCm, parTrans, parSqlCn, "@year", parYear, "@month", parMonth, "@plan", parPlanCode & "", "@outlay", parOutlayCode & "", _
                                            "@source", parBgtSourceCode & "", "@accKind", parAccKind & "", "@dep", parDepCode & "", "@outlayLike", parOutlayCode & "%")
            ' Rows(0) always exists, as the query returns one row. Example: paid 800, parPayMoney
            ' 300, parAdjustMoney -50 and budget 1000 give 1050 - 1000 = 50 over, so the message
            ' comes back.
            dblOver = CDbl(objDT.Rows(0).Item("PaidMoney")) + parPayMoney + parAdjustMoney - CDbl(objDT.Rows(0).Item("BgtMoney"))
            ' Spending exactly equal to the budget gives 0 and counts as OK.
            If dblOver <= 0 Then Return "OK"
            ' The amount over is formatted "#,0.##", so 1234.5 shows as "1,234.5"; the plan code
            ' shown has any year part already removed.
            Return "計畫" & parPlanCode & " 用途別" & parOutlayCode & " 預算來源" & parBgtSourceCode & " 經資門" & parAccKind & " 單位" & parDepCode & _
                   " 已支用超出預算 " & Format(dblOver, "#,0.##") & " 元。"
        End Function

    End Class

End Namespace
