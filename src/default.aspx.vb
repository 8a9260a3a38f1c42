Imports System.Configuration
Imports System.IO
Imports System.Net
Imports AngleSharp
Imports Ganss.XSS
Imports Newtonsoft.Json

Partial Public Class selfdestruct_default
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Session("LastActiveSessionTime") = GetCurrentDateTime()

            'Check if we're using SSL/TLS
            If Not System.Web.HttpContext.Current.Request.IsSecureConnection Then
                Response.Redirect("sslerror.aspx", True)
            End If

            '****************************************
            QuerySystemSettings()

            ' Sets the style of the web page
            litHead.Text = Environment.NewLine & ReturnCSSStyling()
            '****************************************

            If ConfigurationManager.AppSettings("PassiveNode").ToString.ToLower = "true" Then
                System.Web.HttpContext.Current.Session("PassiveNode") = True
            Else
                System.Web.HttpContext.Current.Session("PassiveNode") = False
            End If

            System.Web.HttpContext.Current.Session("FirstName") = ""
            System.Web.HttpContext.Current.Session("Surname") = ""

            QuerySelfDestructMessage()

        End If

    End Sub

    Sub QuerySelfDestructMessage()
        Dim strDatabaseSQLInfo As String = ""
        Dim strSelfDestructMessage As String = ""
        Dim apiResponse As WebResponse = Nothing

        Try

            ' setup the code to talk with a self signed SSL certificate
            ' we need to trap and trust everything on this API request alone - because we're the ones who created the token to be passed

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            Dim SiteURL As String = Session("SiteURL").TrimEnd("/") & "/"

            Dim APIURL As String = SiteURL & "api/selfdestruct/" & Request.QueryString("id")

            Dim apiRequest As WebRequest = WebRequest.Create(APIURL)
            CType(apiRequest, HttpWebRequest).ServerCertificateValidationCallback = Function(sender As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Security.SslPolicyErrors) True

            ' We're passing a "GET" request
            apiRequest.Method = "GET"
            ' Set the ContentType property of the WebRequest.
            apiRequest.ContentType = "application/json; charset=utf-8"
            ' Get the response.
            apiResponse = apiRequest.GetResponse()
            ' Get the stream containing content returned by the server.
            Dim dataStream As Stream = apiResponse.GetResponseStream()
            ' Open the stream using a StreamReader for easy access.
            Dim reader As New StreamReader(dataStream)
            ' Read the content.
            Dim responseFromServer As String = reader.ReadToEnd()

            ' At this point we can start using the datatable

            Dim dataTable As DataTable = JsonConvert.DeserializeObject(Of DataTable)(responseFromServer)


            ' Clean up the streams.
            reader.Dispose()
            dataStream.Dispose()
            apiResponse.Dispose()
            apiRequest = Nothing

            If dataTable.Rows.Count > 0 Then

                For Each dr As DataRow In dataTable.Rows

                    ' Once we read the contents of the message and are going to browse away from this page
                    ' we will get the web server to delete the self destruct message.

                    ' Sanzitize the Self Destruct Message so we now get the full "<" of the hyperlink html tag in the message
                    Dim sanitizer As New HtmlSanitizer()
                    SelfDestrucMessage.Text = sanitizer.Sanitize(CStr(dr("Message")))

                    'Insert into the Auditing table that at this point in time, the self destruct message was read
                    AddAuditingData(dr("SelfDestructID").ToString, dr("FromUserID").ToString, dr("FromFirstName").ToString, dr("FromSurname").ToString, dr("ToEmailAddress").ToString, dr("PasswordID").ToString, dr("PasswordListID").ToString)

                    If dr("NoViews").ToString = "1" Then
                        NoViewsLabel.Text = "This Message cannot be viewed again."
                    End If

                    If dr("NoViews").ToString = "2" Then
                        NoViewsLabel.Text = "This Message can only be viewed one more time."
                    End If

                    If dr("NoViews").ToString = "3" Then
                        NoViewsLabel.Text = "This Message can only be viewed two more times."
                    End If

                Next

            Else
                SelfDestrucMessage.Text = "Sorry, this Self Destruct Message no longer appears to exist."
                NoViewImage.Visible = False
                NoViewsLabel.Visible = False

            End If

            If strSelfDestructMessage = "" Then Exit Sub

            SelfDestrucMessage.Text = strSelfDestructMessage


        Catch ex As Exception


            If ex.Message.ToString.Contains("TLS secure channel") Or ex.Message.ToString.Contains("because they do not possess a common algorithm") Or ex.Message.ToString.Contains("underlying connection was closed") Then
                AddDebugInfoDataNoRedirect("General Error", "Error Code = " & ex.Message.ToString & ", StackTrace = " & ex.StackTrace.ToString, "Error")
                Response.Redirect("/error/tlserror.aspx")

            Else
                System.Web.HttpContext.Current.Session("ErrorCode") = ex.Message.ToString
                System.Web.HttpContext.Current.Session("stacktrace") = ex.StackTrace.ToString
                System.Web.HttpContext.Current.Response.Redirect("customerror.aspx", True)
            End If
        Finally
            If apiResponse IsNot Nothing Then apiResponse.Dispose()
        End Try
    End Sub

    Public Shared Sub AddDebugInfoDataNoRedirect(ByVal Category As String, ByVal DebugInformation As String, ByVal EventType As String)
        Dim strSQL As String = ""
        Dim intRecordAffected As Integer = 0

        ' Don't add auditing information for Passive Node, 
        If System.Web.HttpContext.Current.Session("PassiveNode") = False Then

            Using objConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)


                Dim objCommand As OleDb.OleDbCommand

                strSQL = "INSERT INTO [DebugInfo] (DebugDateTime, Category, DebugInformation, EventType) "
                strSQL = strSQL & "VALUES (?, ?, ?, ?)"

                ' Pass the Query and Connection to the Command object.
                objCommand = New OleDb.OleDbCommand(strSQL, objConnection)

                objCommand.Parameters.AddWithValue("DebugDateTime", GetCurrentDateTime())
                objCommand.Parameters.AddWithValue("Category", Left(Category, 100))
                objCommand.Parameters.AddWithValue("DebugInformation", DebugInformation)
                objCommand.Parameters.AddWithValue("EventType", Left(EventType, 20))

                objConnection.Open()
                intRecordAffected = objCommand.ExecuteNonQuery()
                objConnection.Close()

            End Using
        End If

    End Sub

    Sub AddAuditingData(ByVal SelfDestructID As String, ByVal FromUserID As String, ByVal FromFirstName As String, ByVal FromSurname As String, ByVal ToEmailAddress As String, ByVal PasswordID As String, ByVal PasswordListID As String)

        Dim strAuditDescription As String = ""

        If PasswordID = "" Then

            ' This may be the case where the password no longer exists but a self destruct message may exists
            ' Or, if the person used a common URL with a token for password retrieval

            If ToEmailAddress = "" Then

                ' If there is no email address in the database, record it as unknown
                strAuditDescription = FromFirstName & " " & FromSurname & "'s  (" & FromUserID & ") Self Destruct Message of ID (" & SelfDestructID & ") was read by the email address of " & "'Unknown Email Address'."

            Else
                strAuditDescription = FromFirstName & " " & FromSurname & "'s  (" & FromUserID & ") Self Destruct Message of ID (" & SelfDestructID & ") was read by the email address of " & ToEmailAddress & "."
            End If

            ' Add the auditing data - no password list or password is linked here

            AddAuditing("Self Destruct Message Read", strAuditDescription, 0, 0, FromUserID, FromFirstName, FromSurname)

        Else

            ' If there is no email address in the database, record it as unknown
            If ToEmailAddress = "" Then
                strAuditDescription = FromFirstName & " " & FromSurname & "'s  (" & FromUserID & ") Self Destruct Message of ID (" & SelfDestructID & ") was read by the email address of " & "'Unknown Email Address'."
            Else
                strAuditDescription = FromFirstName & " " & FromSurname & "'s  (" & FromUserID & ") Self Destruct Message of ID (" & SelfDestructID & ") was read by the email address of " & ToEmailAddress & "."
            End If

            ' Add the auditing date
            AddAuditing("Self Destruct Message Read", strAuditDescription, CType(PasswordListID, Integer), CType(PasswordID, Integer), FromUserID, FromFirstName, FromSurname)


        End If


    End Sub
    Public Shared Function GetCurrentDateTime() As DateTime
        Dim d As DateTime = DateTime.Now

        Return New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second, d.Kind)
    End Function
    Public Shared Sub AddAuditing(ByVal strActivity As String, ByVal strDescription As String, ByVal intPasswordListID As Integer, ByVal intPasswordID As Integer, ByVal FromUserID As String, ByVal FromFirstName As String, ByVal FromSurname As String)
        Dim strSQL As String = ""
        Dim strErrorInformation As String = ""
        Dim objCommand As OleDb.OleDbCommand
        Dim objConnection As OleDb.OleDbConnection = Nothing
        Dim intResult As Integer = 0
        Dim intRecordAffected As Integer = 0
        Dim intPasswordID2 As Object = Nothing
        Dim intPasswordListID2 As Object = Nothing
        Dim strIPAddress As String = ""

        Try

            ' Get the IP address of the user, to stick into the auditing table
            strIPAddress = GetIPAddress()

            ' Don't add auditing information for Passive Node, 
            If System.Web.HttpContext.Current.Session("PassiveNode") = False Then


                objConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)


                strSQL = "SET NOCOUNT ON "
                strSQL = strSQL & "INSERT INTO [Auditing] (AuditDate, UserID, FirstName, Surname, Activity, Description, IPAddress, PasswordListID, PasswordID, Platform) "
                strSQL = strSQL & "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                strSQL = strSQL & "SELECT @@IDENTITY "
                strSQL = strSQL & "SET NOCOUNT OFF"

                ' Pass the Query and Connection to the Command object.
                objCommand = New OleDb.OleDbCommand(strSQL, objConnection)
                objCommand.Parameters.AddWithValue("AuditDate", GetCurrentDateTime())
                objCommand.Parameters.AddWithValue("UserID", FromUserID)
                objCommand.Parameters.AddWithValue("FirstName", FromFirstName)
                objCommand.Parameters.AddWithValue("Surname", FromSurname)
                objCommand.Parameters.AddWithValue("Activity", Left(strActivity, 50))
                objCommand.Parameters.AddWithValue("Description", Left(strDescription, 1000))
                objCommand.Parameters.AddWithValue("IPAddress", strIPAddress)

                If intPasswordListID <> 0 Then
                    intPasswordListID2 = intPasswordListID
                Else
                    intPasswordListID2 = DBNull.Value
                End If

                If intPasswordID <> 0 Then
                    intPasswordID2 = intPasswordID
                Else
                    intPasswordID2 = DBNull.Value
                End If

                objCommand.Parameters.AddWithValue("PasswordListID", intPasswordListID2)
                objCommand.Parameters.AddWithValue("PasswordID", intPasswordID2)
                objCommand.Parameters.AddWithValue("Platform", 0)

                objConnection.Open()

                intResult = CInt(objCommand.ExecuteScalar)

                objConnection.Close()

                ' Cleanup
                objCommand.Dispose()
                objConnection.Dispose()



            End If

        Catch ex As Exception

            If ex.Message = "RedirectException" Then

                System.Web.HttpContext.Current.Response.Redirect(strErrorInformation, True)

            Else
                System.Web.HttpContext.Current.Session("ErrorCode") = ex.Message.ToString
                System.Web.HttpContext.Current.Session("stacktrace") = ex.StackTrace.ToString
                System.Web.HttpContext.Current.Response.Redirect("/error/customerror.aspx", False)
                Throw
            End If

        Finally
            If objConnection IsNot Nothing Then objConnection.Dispose()
        End Try

    End Sub
    Public Shared Function GetIPAddress() As String
        Dim context As System.Web.HttpContext = System.Web.HttpContext.Current
        Dim sIPAddress As String = context.Request.ServerVariables("HTTP_X_FORWARDED_FOR")

        ' See if the user is connecting via a proxy server (ie Akamai)
        If String.IsNullOrEmpty(sIPAddress) Then
            Return System.Web.HttpContext.Current.Request.UserHostAddress
        Else
            Dim ipArray As String() = sIPAddress.Split(New [Char]() {","c})
            Return ipArray(0)
        End If

    End Function
    Public Shared Sub QuerySystemSettings()

        Dim strSQL As String = ""
        Dim strSiteURL As String = ""
        Dim objConnection As OleDb.OleDbConnection = Nothing

        Try

            objConnection = New OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)

            objConnection.Open()

            strSQL = "SELECT BaseColor, BackgroundColor, SiteURL FROM [SystemSettings]"

            Dim objCommand As New OleDb.OleDbCommand(strSQL, objConnection)
            Dim objDataReader As OleDb.OleDbDataReader = objCommand.ExecuteReader()

            If objDataReader.HasRows Then

                Do While objDataReader.Read()

                    System.Web.HttpContext.Current.Session("BaseColor") = objDataReader("BaseColor")
                    System.Web.HttpContext.Current.Session("BackgroundColor") = objDataReader("BackgroundColor")

                    System.Web.HttpContext.Current.Session("SiteURL") = objDataReader("SiteURL")

                Loop
            End If

            ' Cleanup
            objDataReader.Dispose()
            objCommand.Dispose()
            objConnection.Dispose()

        Catch ex As Exception

            System.Web.HttpContext.Current.Response.Redirect("/error/customerror.aspx?ErrorCode=" & System.Web.HttpContext.Current.Server.UrlEncode(ex.Message) & "&stacktrace=" & System.Web.HttpContext.Current.Server.UrlEncode(ex.StackTrace), True)

        Finally
            If objConnection IsNot Nothing Then objConnection.Dispose()
        End Try

    End Sub
    Public Shared Function ReturnCSSStyling() As String
        Dim strHeader As String = ""

        strHeader = strHeader & "<style type=""text/css"">"

        strHeader = strHeader & "body { background-color: [BackgroundColor] !important; }"
        strHeader = strHeader & ".BaseColor { background-color: [BaseColor] !important; }"

        strHeader = strHeader & ".popupmessage { background: [BaseColor] !important; }"

        strHeader = strHeader & "a.stLink { color: [BaseColor] !important; }"
        strHeader = strHeader & "a.stLink:hover { background-color: [BaseColor] !important; }"

        strHeader = strHeader & "a.GridHyperlink { text-decoration: none; color: [BaseColor] !important; }"

        strHeader = strHeader & "a.stLink2:hover { border-color: [BaseColor]; background-color: [BaseColor]; }"

        ' CSS Changes for RadTreeView
        strHeader = strHeader & ".RadTreeView_Metro .rtSelected .rtIn { border-color: [BaseColor] !important; background-color: [BaseColor] !important; }"

        ' CSS Changes for Splitter Controls
        strHeader = strHeader & ".RadSplitter_Metro .rspResizeBarOver { background-color: [BaseColor] !important; }"

        ' CSS Changes for Tabstrip Controls
        strHeader = strHeader & ".RadTabStrip_Metro .rtsLevel1 .rtsUL { background-color: [BaseColor] !important; }"
        strHeader = strHeader & ".RadTabStrip_Metro .rtsLevel1 .rtsLink { color: #fff; border-left: 1px solid [BaseColor] !important; border-top: 1px solid [BaseColor] !important; border-right: 1px solid [BaseColor] !important; }"

        strHeader = strHeader & ".RadTabStripTop_Metro .rtsLevel1 { background-color: [BaseColor] !important; }"

        ' CSS ComboxBox Styling (note - Shared Passwords Combox in Remote Credentials popup)
        strHeader = strHeader & ".RadComboBox_Metro .rcbFocused .rcbReadOnly .rcbInputCell { border-color: [BaseColor] !important; background-color: [BaseColor] !important; }"
        strHeader = strHeader & ".RadComboBox_Metro .rcbFocused .rcbInputCell { border-color: [BaseColor] !important; background-color: white; }"
        strHeader = strHeader & ".RadComboBox_Metro .rcbFocused .rcbArrowCell { border-color: [BaseColor] !important; background-color: [BaseColor] !important; }"


        ' Changes for RadWindows
        strHeader = strHeader & ".RadWindow_Metro .rwTopLeft, .RadWindow_Metro .rwTopRight, .RadWindow_Metro .rwTitlebar, .RadWindow_Metro .rwTopResize { background: [BaseColor] !important; }"

        'Changes for Ribbon Bar
        strHeader = strHeader & ".RadRibbonBar_Metro { background-color: [BaseColor] !important; }"
        strHeader = strHeader & ".RadRibbonBar_Metro .rrbTabs { background: [BaseColor] !important; }"
        strHeader = strHeader & ".Metro .reTool.reSplitButton:hover { background: [BaseColor] !important; }" ' Use in Rich Text Editors
        strHeader = strHeader & ".RadRibbonBar_Metro .rrbButtonClicked, .RadRibbonBar_Metro .rrbButtonClicked .rrbButtonMid, .RadRibbonBar_Metro div.rrbButtonGroup .rrbToggled, .RadRibbonBar_Metro div.rrbButtonGroup .rrbToggled .rrbButtonMid, .RadRibbonBar_Metro a.rrbExpanded, .RadRibbonBar_Metro a.rrbExpanded .rrbButtonMid, .RadRibbonBar_Metro a.rrbButtonClicked:hover, .RadRibbonBar_Metro a.rrbButtonClicked:hover .rrbButtonMid, .RadRibbonBar_Metro a.rrbButtonClicked:hover .rrbButtonOut { border-color: [BaseColor] !important; background-color: [BaseColor] !important; }"

        'Changes for ButtonControl
        strHeader = strHeader & ".RadWindow_Metro .rwControlButtons a { background-color: [BaseColor] !important; border: 1px solid [BaseColor] !important; }"

        'Change Font Color for Calendar Day Headers
        strHeader = strHeader & ".RadCalendar_Metro .rcRow th { color: [BaseColor] !important; }"

        'Changes for Selected items in Date and Time Calendar
        strHeader = strHeader & ".RadCalendarMonthView_Metro .rcSelected a { border-color: [BaseColor] !important; background: [BaseColor] !important; }"
        strHeader = strHeader & ".RadCalendar_Metro .rcSelected { background: [BaseColor] !important; }"
        strHeader = strHeader & ".RadCalendarTimeView_Metro .rcSelected { background: [BaseColor] !important; }"
        strHeader = strHeader & ".RadCalendarTimeView_Metro .rcSelected a { border-color: [BaseColor] !important; background: [BaseColor] !important; }"

        'CSS Changes for RadGrid
        strHeader = strHeader & ".RadGrid_Metro .rgPager .rgPagerButton { border-color: [BaseColor] !important; background: [BaseColor] !important; }"

        'CSS Changes for ListBox Control
        strHeader = strHeader & ".RadListBox_Metro .rlbList .rlbSelected { background-color: [BaseColor] !important; }"

        'CSS Changes for Color Slider
        strHeader = strHeader & ".RadSlider_Metro .rslHorizontal .rslSelectedregion { background: [BaseColor] !important; }"

        'CSS Changes for highlighed rows in RadGrid (such as when filter options are active), hovering over calendar control, and Numeric Control increase/decrease arrows on mouse hover
        strHeader = strHeader & ".RadSlider_Metro .rslHorizontal .rslSelectedregion { background: [BaseColor] !important; }"
        strHeader = strHeader & "div.RadGrid_Metro .rgFilterActive, div.RadPicker_Metro a.rcCalPopup:hover, div.RadPicker_Metro a.rcCalPopup:focus, div.RadPicker_Metro a.rcCalPopup:active, div.RadPicker_Metro a.rcTimePopup:hover, div.RadPicker_Metro a.rcTimePopup:focus, div.RadPicker_Metro a.rcTimePopup:active { background-color: [BaseColor] !important; }"


        'Changes for Buttons
        strHeader = strHeader & "span.RadButton_Metro.rbSkinnedButton:active, span.RadButton_Metro.rbVerticalButton:active, span.RadButton_Metro.rbSkinnedButton:active .rbDecorated, span.RadButton_Metro.rbVerticalButton:active .rbDecorated, span.RadButton_Metro.rbPressedButton.rbSkinnedButton, span.RadButton_Metro.rbPressedButton .rbDecorated { background-color: [BaseColor] !important; border: 1px solid [BaseColor] !important; }"

        'Changes for Editor against Code/Design/Preview Tabs at the bottom
        strHeader = strHeader & ".Metro.RadEditor .reEditorModes a.reMode_selected { background-color: [BaseColor] !important; }"

        'RadScheduler Top Background
        strHeader = strHeader & ".RadScheduler_Metro .rsHeader { border: 1px solid [BaseColor] !important; background-color: [BaseColor] !important; }"

        'Changes for RadDock (Expand collapse Left/Right of Passwords Page)
        strHeader = strHeader & ".RadDock_Metro .rdTop .rdLeft, .RadDock_Metro .rdTitleBar, .RadDock_Metro .rdTop .rdRight { background: [BaseColor] !important; }"

        strHeader = strHeader & ".vMenuBackground:hover { background-color: [BaseColor] !important; color: white; cursor: pointer; }"
        strHeader = strHeader & ".RadMenu_MetroTouch .rmGroup { border: none; background: [BaseColor]; }"

        strHeader = strHeader & "</style>"

        If System.Web.HttpContext.Current.Session("BaseColor") = "" Then
            System.Web.HttpContext.Current.Session("BaseColor") = "#0080af" ' If No BaseColor exists - default to system color (in light blue)
            System.Web.HttpContext.Current.Session("BackgroundColor") = "#FFFFFF" ' If No Background Color exists - default to white
        End If

        If System.Web.HttpContext.Current.Session("UserBaseColor") = "" Then
            strHeader = strHeader.Replace("[BaseColor]", System.Web.HttpContext.Current.Session("BaseColor"))
            strHeader = strHeader.Replace("[BackgroundColor]", System.Web.HttpContext.Current.Session("BackgroundColor"))
        Else
            strHeader = strHeader.Replace("[BaseColor]", System.Web.HttpContext.Current.Session("UserBaseColor"))
            strHeader = strHeader.Replace("[BackgroundColor]", System.Web.HttpContext.Current.Session("UserBackgroundColor"))
        End If

        Return strHeader
    End Function
End Class
