Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

' The larger program's helper libraries, with the members that the controls call.
Namespace Global.ToolsFun

    Public NotInheritable Class WebDDListFun

#Region "DropDownList"
        ''' <summary>
        ''' Fills the list from the table's Code and Name columns, after a leading item when a first
        ''' text is given.
        ''' </summary>
        Public Shared Sub SetItems(ByVal parDDL As DropDownList, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing, Optional ByVal parShowCodeFlag As Boolean = False, Optional ByVal parClearFlag As Boolean = True)
            Dim objDR As DataRow

            If parClearFlag Then parDDL.Items.Clear()
            If parFirstText & "" <> "" Then parDDL.Items.Add(New ListItem(parFirstText, parFirstValue & ""))
            If parDT Is Nothing Then Exit Sub
            For Each objDR In parDT.Rows
                If parShowCodeFlag Then
                    parDDL.Items.Add(New ListItem(objDR.Item("Code") & " " & objDR.Item("Name"), objDR.Item("Code") & ""))
                Else
                    parDDL.Items.Add(New ListItem(objDR.Item("Name") & "", objDR.Item("Code") & ""))
                End If
            Next
        End Sub

        ''' <summary>
        ''' The index of the item with the value, or -1.
        ''' </summary>
        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parIgnoreCaseFlag As Boolean = False) As Integer
            Dim intI As Integer

            For intI = 0 To parItems.Count - 1
                If String.Compare(parItems(intI).Value, parValue & "", parIgnoreCaseFlag) = 0 Then Return intI
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Selects the item with the value. A value not in the list is added with the given text at
        ''' parIndex (-1: at the end); with no text nothing is selected.
        ''' </summary>
        Public Shared Sub SetItem(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parText As String = Nothing, Optional ByVal parIndex As Integer = -1)
            Dim intIdx As Integer = FindIdx(parItems, parValue)
            Dim objItem As ListItem

            If intIdx = -1 Then
                If parText & "" = "" Then Exit Sub
                objItem = New ListItem(parText, parValue & "")
                If parIndex > -1 Then
                    parItems.Insert(parIndex, objItem)
                Else
                    parItems.Add(objItem)
                End If
                intIdx = parItems.IndexOf(objItem)
            End If
            parItems(intIdx).Selected = True
        End Sub
#End Region

    End Class

    Public NotInheritable Class MsDbFun

        ''' <summary>
        ''' A new, closed connection on the connection string named parConnName (default
        ''' "ConnectionString"), or on parConnStr when given.
        ''' </summary>
        Public Shared Function NewConn(Optional ByVal parConnName As String = Nothing, Optional ByVal parConnStr As String = Nothing) As SqlConnection
            If parConnStr & "" = "" Then
                If parConnName & "" = "" Then parConnName = "ConnectionString"
                parConnStr = ConfigurationManager.ConnectionStrings(parConnName).ConnectionString
            End If
            Return New SqlConnection(parConnStr)
        End Function

        Public Shared Sub CloseConn(ByVal parSqlCn As SqlConnection)
            If parSqlCn Is Nothing Then Exit Sub
            parSqlCn.Close()
            parSqlCn.Dispose()
        End Sub

    End Class

    Public NotInheritable Class WebMsgFun

        ''' <summary>
        ''' Shows the message in the browser as an alert registered on the current page.
        ''' </summary>
        Public Shared Sub Show(ByVal parMessage As String)
            Dim objPage As Page = TryCast(HttpContext.Current.Handler, Page)

            If objPage Is Nothing Then Exit Sub
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), "WebMsgFun" & Guid.NewGuid().ToString("N"), _
                                                        "alert(""" & HttpUtility.JavaScriptStringEncode(parMessage & "") & """);", True)
        End Sub

    End Class

End Namespace

Namespace Global.MyDBTools

    Public NotInheritable Class DBSQLTool

        ''' <summary>
        ''' With no transaction: opens a connection, begins a transaction, makes a command on it and
        ''' returns True, so the caller commits or rolls back and disposes. Given a transaction: fills
        ''' the command and the connection from it and returns False.
        ''' </summary>
        Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
            If parTrans Is Nothing Then
                parSqlCn = ToolsFun.MsDbFun.NewConn(Nothing, Nothing)
                parSqlCn.Open()
                parTrans = parSqlCn.BeginTransaction()
                parSqlCm = parSqlCn.CreateCommand()
                parSqlCm.Transaction = parTrans
                Return True
            End If
            parSqlCn = parTrans.Connection
            If parSqlCm Is Nothing Then parSqlCm = parSqlCn.CreateCommand()
            parSqlCm.Transaction = parTrans
            Return False
        End Function

    End Class

End Namespace
