''' <summary>
''' A web user control whose public fields carry state set and read by its host page, plus a
''' read-only property that returns the selected drop-down value as an integer.
''' </summary>
Public Class UCActPay1
    Inherits System.Web.UI.UserControl

    Public intActPayNo As Integer
    Public strCtrlWorkStatus As String
    Public strCtrlModFlag As String
    Public intCtrlDefYear As Integer
    Public intCtrlDefMonth As Integer
    Public intCtrlAcmNo As Integer
    Public intCtrlAcmNo1 As Integer
    Public intCtrlAcpPayYear As Integer
    Public intCtrlAcpPayNo As Integer

    Public strGetUnitFlagVal As String
    Public strGetAllowanceFlagVal As String
    Public strGetPassFlagVal As String

    Public strAutoUnitPass As String
    Public strAcpUnitPassFlag As String
    Public strAcpAccPassFlag As String


    Public ReadOnly Property GetAcpPayNo1() As Integer
        Get
            ' Appending "" turns a Nothing value into text, and Val reads only the leading digits,
            ' so empty text gives 0 and "12abc" gives 12; CInt then rounds Val's Double.
            Return CInt(Val(DDLAcpPayNo1.SelectedValue & ""))
        End Get
    End Property

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
