Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.RendaVik.MachPanel.Utility
    ''' <summary>
    ''' Page helpers shared by the panel: the message label of the master page and the logged-in
    ''' role kept in the session.
    ''' </summary>
    Public Module Helper
        Public Const MessageLabelId As String = "Lbl_Message"

        Public Sub Msg_Error(ByVal Master As MasterPage, ByVal Message As String)
            ShowMessage(Master, Message, "msg-error")
        End Sub

        Public Sub Msg_Success(ByVal Master As MasterPage, ByVal Message As String)
            ShowMessage(Master, Message, "msg-success")
        End Sub

        Private Sub ShowMessage(ByVal Master As MasterPage, ByVal Message As String, ByVal CssClass As String)
            Dim Lbl As Label = Master.FindControl(MessageLabelId)
            Lbl.Text = Message
            Lbl.CssClass = CssClass
            Lbl.Visible = True
        End Sub

        ''' <summary>
        ''' Adds a link to the page where more of the resource can be bought: the customer's own
        ''' page in client mode, else the administration page for that customer.
        ''' </summary>
        Public Function AppendPurchaseMoreLinkToQuotaErrorMessage(ByVal Message As String, ByVal CustomerId As String, ByVal HostingId As String, ByVal ProductTypeId As Integer, ByVal ClientMode As Boolean) As String
            Dim Url As String = IIf(ClientMode, "~/Client/PurchaseMore.aspx", "~/Admin/PurchaseMore.aspx")
            Url = VirtualPathUtility.ToAbsolute(Url) & "?CustomerId=" & HttpUtility.UrlEncode(CustomerId) & "&HostingId=" & HttpUtility.UrlEncode(HostingId) & "&ProductTypeId=" & ProductTypeId
            Return Message & " <a href=""" & HttpUtility.HtmlAttributeEncode(Url) & """>" & Global.Workflows.Resources.Content.PurchaseMore & "</a>"
        End Function

        Public Function IsLoggedInAsCustomer() As Boolean
            Return LoggedInRole() = "Customer"
        End Function

        Public Function IsLoggedInAsReseller() As Boolean
            Return LoggedInRole() = "Reseller"
        End Function

        ''' <summary>The role the login page stores in Session("LoginRole").</summary>
        Private Function LoggedInRole() As String
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then
                Return ""
            End If
            Return CStr(HttpContext.Current.Session("LoginRole"))
        End Function
    End Module

    Public Class Utility
        ''' <summary>The application's base folder, ending in a separator.</summary>
        Public Shared Function GetBaseFolderPath() As String
            Dim BasePath As String = AppDomain.CurrentDomain.BaseDirectory
            If Not BasePath.EndsWith(IO.Path.DirectorySeparatorChar) Then
                BasePath &= IO.Path.DirectorySeparatorChar
            End If
            Return BasePath
        End Function
    End Class
End Namespace
