Imports Telerik.Web.UI
Imports System.Web
Imports System.Web.UI
Imports System.Globalization
Imports Telerik.Web.UI.GridExpandColumn
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Passwordstate

Partial Class passwords_documents_passwordlistdocuments
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Runs only on the first request, not on postbacks. It resolves the list name into
    ''' Session("PasswordList"), which RadGrid1_ItemDataBound and DownloadDocument read later, and
    ''' then loads the saved grid layout. It also switches off editing controls according to session
    ''' flags. Any exception is stored in session and logged rather than rethrown, so the page still
    ''' renders.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = System.Environment.NewLine & Common.ReturnCSSStyling()

            Try
                ' Sessions that came from administration resolve the list name without the
                ' permission check. All other sessions use the permission-checked lookup.
                If Session("NavigatedFromAdministration") = "True" Then
                    Session("PasswordList") = PasswordList.ReturnPasswordListNameWithoutPermissionCheck(Session("PasswordListID"))
                Else
                    Session("PasswordList") = PasswordList.ReturnPasswordListName(Session("PasswordListID"))
                End If

                ' The layout is keyed by "PasswordListDocuments" plus the screen resolution.
                ' GridActionsComboBox_SelectedIndexChanged saves under the same key, so the two
                ' calls must stay in step.
                GridSetting.LoadGridSettings("PasswordListDocuments", Session("ScreenResolution"), RadGrid1)

                ' If the user only has View access for this Password List, disable the add button
                If Session("PasswordListPermissions") = "V" Then
                    ' "V" means view-only access. Clearing OnClientClick as well as disabling the
                    ' button removes the client handler that would otherwise still run on click.
                    AddButton.Enabled = False
                    AddButton.OnClientClick = Nothing
                    AddButton.CssClass = "stLink_Disabled"
                    AddButton.ToolTip = "You do not have the required permissions to make changes to this password record."
                End If

                If Session("NavigatedFromAdministration") = "True" Then
                    ' Administration navigation also disables the grid layout combo box, which the
                    ' view-only case leaves usable.
                    AddButton.Enabled = False
                    AddButton.OnClientClick = Nothing
                    AddButton.CssClass = "stLink_Disabled"
                    GridActionsComboBox.Enabled = False
                End If

                If Session("PassiveNode") = True Then
                    AddButton.Enabled = False
                    AddButton.OnClientClick = Nothing
                    AddButton.CssClass = "stLink_Disabled"
                    GridActionsComboBox.Enabled = False
                End If
            Catch ex As Exception
                ' The error details go to Session("ErrorCode") and Session("stacktrace") and to
                ' the debug log.
                Context.Session("ErrorCode") = ex.Message
                Context.Session("stacktrace") = ex.StackTrace
                Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Each menu item's Value is the string built in RadGrid1_ItemDataBound:
    ''' DocumentID¿DocumentName¿PasswordListID¿PasswordListName. For example,
    ''' "42¿Report.pdf¿7¿Servers" splits into arrValues(0)="42" and arrValues(1)="Report.pdf". The
    ''' handler dispatches on the item text, so these cases must match the menu text in the markup
    ''' and the FindItemByText calls.
    ''' </summary>
    Protected Sub RadMenu1_ItemClick(sender As Object, e As Telerik.Web.UI.RadMenuEventArgs)
        Dim arrValues As String()
        arrValues = e.Item.Value.Split("¿")

        Dim SelectedItem As String = e.Item.Text
        Select Case SelectedItem
            Case "Download Document"
                ' The ID is passed through the session, not the script. DownloadDocument reads it
                ' back from Session("DocumentID"), so it must be set before the download request
                ' arrives.
                Session("DocumentID") = arrValues(0)
                Dim Script As String = "initiateDownloadDocument();"
                ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "OpenWindow", Script, True)
            Case "Upload Updated Document"
                Session("DocumentID") = arrValues(0)
                ' LinkID is overwritten with an empty value, so nothing from an earlier action
                ' carries over into the upload or edit pages.
                Session("LinkID") = ""
                Dim Script As String = "UploadUpdatedDocument();"
                ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "OpenWindow", Script, True)
            Case "Edit Properties"
                Session("DocumentID") = arrValues(0)
                Session("LinkID") = ""
                ' The document ID is not in the query string; the edit page gets it from
                ' Session("DocumentID"). The dialog opens in the top window at 600 by 410.
                Dim url As String = "/passwords/documents/editdocument.aspx?PasswordListDocument=True&Folder=False&LinkID="
                Dim Script As String = "top.openMyRadWindow('" & url & "', 600, 410);"
                ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "OpenWindow", Script, True)
            Case "Delete"
                ' arrValues(0) is converted to Integer by the DeleteDocument parameter, so a
                ' non-numeric ID throws here. Rebind then raises NeedDataSource again, so the
                ' deleted row drops out of the grid.
                DeleteDocument(arrValues(0), arrValues(1))
                RadGrid1.Rebind()
        End Select

    End Sub

    ''' <summary>
    ''' For each data row, builds the ¿-separated value string that RadMenu1_ItemClick splits.
    ''' DocumentName and DocumentID must be among the grid's data keys, or the DataKeyValues lookups
    ''' fail and the catch below handles the error.
    ''' </summary>
    Protected Sub RadGrid1_ItemDataBound(sender As Object, e As GridItemEventArgs) Handles RadGrid1.ItemDataBound
        Try
            If TypeOf e.Item Is GridDataItem Then
                Dim item As GridDataItem = e.Item

                Dim ActionsMenu As RadMenu = DirectCast(e.Item.FindControl("RadMenu1"), RadMenu)

                Dim PasswordListName As String = Session("PasswordList").ToString()
                Dim DocumentName As String = item.OwnerTableView.DataKeyValues.Item(e.Item.ItemIndex).Item("DocumentName").ToString()
                Dim DocumentID As String = item.OwnerTableView.DataKeyValues.Item(e.Item.ItemIndex).Item("DocumentID").ToString()
                Dim PasswordListID As String = Session("PasswordListID").ToString()
                Dim Values As String = DocumentID & "¿" & DocumentName & "¿" & PasswordListID & "¿" & PasswordListName
                ActionsMenu.FindItemByText("Edit Properties").Value = Values
                ActionsMenu.FindItemByText("Delete").Value = Values
                ActionsMenu.FindItemByText("Download Document").Value = Values
                ActionsMenu.FindItemByText("Upload Updated Document").Value = Values

                ' View-only access disables all four actions, including Download Document.
                If Session("PasswordListPermissions") = "V" Then
                    ActionsMenu.FindItemByText("Edit Properties").Enabled = False
                    ActionsMenu.FindItemByText("Delete").Enabled = False
                    ActionsMenu.FindItemByText("Download Document").Enabled = False
                    ActionsMenu.FindItemByText("Upload Updated Document").Enabled = False
                End If

                If Session("PassiveNode") = True Then
                    ActionsMenu.FindItemByText("Edit Properties").Enabled = False
                    ActionsMenu.FindItemByText("Delete").Enabled = False
                    ActionsMenu.FindItemByText("Download Document").Enabled = False
                    ActionsMenu.FindItemByText("Upload Updated Document").Enabled = False
                End If

            End If
        Catch ex As Exception
            ' A date conversion failure sends the user to the date error page. Every other error
            ' is only logged, and binding continues for the remaining rows.
            If ex.Message.Contains("'Date' is not valid") Then
                Response.Redirect("/error/dateerror.aspx")
            Else
                Context.Session("ErrorCode") = ex.Message
                Context.Session("stacktrace") = ex.StackTrace
                Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Handles three kinds of value. "0" turns paging off. "Save" keeps the current page size and
    ''' stores it. Any other value is used as the new page size. For example, choosing "50" sets
    ''' PageSize to 50 and saves 50, while "Save" with PageSize 25 saves 25. Choosing "0" saves 0,
    ''' and CInt throws if the value is not numeric.
    ''' </summary>
    Protected Sub GridActionsComboBox_SelectedIndexChanged(sender As Object, e As Telerik.Web.UI.RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged

        Dim SelectedValue As String = GridActionsComboBox.SelectedValue

        If SelectedValue = "0" Then
            RadGrid1.AllowPaging = False
        Else
            If SelectedValue = "Save" Then
                SelectedValue = RadGrid1.PageSize
            Else
                RadGrid1.AllowPaging = True
                RadGrid1.PageSize = SelectedValue
            End If
        End If

        GridSetting.SaveGridSettings("PasswordListDocuments", Session("ScreenResolution"), RadGrid1, CInt(SelectedValue))

        ' The view returns to page one because the old page index may lie past the last page under
        ' the new size.
        RadGrid1.CurrentPageIndex = 0
        RadGrid1.Rebind()

        ' The combo box is put back on its prompt entry after each action.
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        Dim Script As String = "displayPopupMessage('Grid Settings Successfully Saved.');"
        ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "runJavaScript", Script, True)
    End Sub

    Protected Sub RadGrid1_NeedDataSource(source As Object, e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        ' The grid raises this event whenever it needs data, including after every Rebind call in
        ' this page.
        Get_RadGrid1_Data()
    End Sub

    Protected Sub Get_RadGrid1_Data()
        Try
            ' Loads the documents for the list in Session("PasswordListID"). It then formats the
            ' Modified column with the user's short date pattern, falling back to
            ' Session("CultureInfo") when Session("UserCultureInfo") is empty.
            Dim dt As DataTable = Document.QueryPasswordListDocuments(Session("PasswordListID"))

            RadGrid1.DataSource = dt

            Dim col As GridBoundColumn = DirectCast(RadGrid1.Columns.FindByUniqueName("Modified"), GridBoundColumn)
            If Not Session("UserCultureInfo").ToString() = "" Then
                ' Passing False ignores any user overrides of the culture's settings. For example,
                ' "en-GB" has ShortDatePattern "dd/MM/yyyy", giving the format "{0:dd/MM/yyyy}".
                Dim datetimeformatinfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                col.DataFormatString = "{0:" + datetimeformatinfo.ShortDatePattern + "}"
            Else
                Dim datetimeformatinfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                col.DataFormatString = "{0:" + datetimeformatinfo.ShortDatePattern + "}"
            End If
        Catch ex As Exception
            Context.Session("ErrorCode") = ex.Message
            Context.Session("stacktrace") = ex.StackTrace
            Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
        End Try
    End Sub

    Private Sub RadGrid1_Init(ByVal sender As Object, ByVal e As EventArgs) Handles RadGrid1.Init
        ' Trims the filter menu to the eleven listed entries. RemoveAt shifts later items down one
        ' place, so i only advances when the item at i is kept; otherwise the next item would be
        ' skipped.
        Dim filterMenu As GridFilterMenu = RadGrid1.FilterMenu
        Dim i As Integer = 0
        Do While i < filterMenu.Items.Count
            If filterMenu.Items(i).Text = "NoFilter" Or filterMenu.Items(i).Text = "Contains" Or filterMenu.Items(i).Text = "DoesNotContain" Or filterMenu.Items(i).Text = "StartsWith" Or filterMenu.Items(i).Text = "EndsWith" Or filterMenu.Items(i).Text = "EqualTo" Or filterMenu.Items(i).Text = "NotEqualTo" Or filterMenu.Items(i).Text = "GreaterThan" Or filterMenu.Items(i).Text = "LessThan" Or filterMenu.Items(i).Text = "GreaterThanOrEqualTo" Or filterMenu.Items(i).Text = "LessThanOrEqualTo" Then
                i = i + 1
            Else
                filterMenu.Items.RemoveAt(i)
            End If
        Loop
    End Sub

    Protected Sub RadAjaxManager1_AjaxRequest(sender As Object, e As Telerik.Web.UI.AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest
        ' Sorting and grouping are cleared before rebinding, so the grid returns to its unsorted,
        ' ungrouped view.
        RadGrid1.MasterTableView.SortExpressions.Clear()
        RadGrid1.MasterTableView.GroupByExpressions.Clear()
        RadGrid1.Rebind()
    End Sub

    Protected Sub ReturnPasswordsButton_Click(sender As Object, e As System.EventArgs) Handles ReturnPasswordsButton.Click
        ' The list ID reaches the passwords page through the SortSeed parameter, encoded by
        ' Crypto.XOREncryption rather than sent raw.
        Dim SortSeed As String = Crypto.XOREncryption("9119", Session("PasswordListID"))
        Response.Redirect("/passwords/shared/viewpasswords.aspx?SortSeed=" & SortSeed)
    End Sub

    ''' <summary>
    ''' The hidden field holds ¿-separated document properties with the ID first. The ID and the
    ''' type "PasswordList" are left in the session for the page that the new tab loads.
    ''' </summary>
    Public Sub OpenDocument() Handles OpenDocumentButton.ServerClick
        Dim arrValues As String()
        arrValues = hiddenDocumentProperties.Value.Split("¿")

        Session("DocumentID") = arrValues(0)
        Session("DocumentType") = "PasswordList"

        Dim Script As String = "openInNewTab();"
        ScriptManager.RegisterStartupScript(Me.Page, Me.GetType(), "CloseWindow", Script, True)
    End Sub

    Public Sub DownloadDocument() Handles DownloadDocumentButton.ServerClick
        ' Reads the ID set by the Download Document menu action. If no row matches, FunctionCall
        ' records the page and method, and the user is redirected to the not-found page with
        ' endResponse False.
        Dim DocumentID As String = Session("DocumentID")

        Dim dt As DataTable = Document.QueryPasswordListDocument(DocumentID)

        If dt.Rows.Count = 0 Then
            HttpContext.Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodBase.GetCurrentMethod().Name
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            For Each dr As DataRow In dt.Rows
                ' The audit entry is written before any content is sent, so it is recorded even if
                ' streaming fails.
                Audit.AddAuditing("Document Viewed", HttpContext.Current.Session("FirstName") & " " & HttpContext.Current.Session("Surname") & " (" & HttpContext.Current.Session("UserID") & ") downloaded the document '" & dr("DocumentName") & "' from the Password List '" & Session("PasswordList") & "'.", Session("PasswordListID"), 0)
                Response.Clear()
                Response.Buffer = True
                ' The filename is quoted so that names containing spaces stay whole in the
                ' download.
                Response.AddHeader("Content-Disposition", "attachment; filename=" & """" + dr("DocumentName") + """")

                ' HTML-type files are passed through HtmlSanitizer before sending. In both
                ' branches the stored text is turned into bytes with Encoding.Default, the
                ' system's default code page.
                Dim isHTML As Boolean = Common.CheckIfHTMLTypeFile(dr("DocumentName").ToString())
                If isHTML Then
                    ' we do not want to allow the download or opening of .html function, as it allows malicious content to be injected to other users' browsers
                    Dim HtmlSanitizer As New Ganss.XSS.HtmlSanitizer()
                    Response.BinaryWrite(System.Text.Encoding.Default.GetBytes(HtmlSanitizer.Sanitize(dr("DocumentContent"))))
                Else
                    Response.BinaryWrite(System.Text.Encoding.Default.GetBytes(dr("DocumentContent")))
                End If
                ' Response.End stops the request here, so at most one row is ever sent.
                Response.End()
                Response.Flush()
            Next
        End If

        dt.Dispose()

    End Sub

    Public Sub DeleteDocument(DocumentID As Integer, DocumentName As String)
        ' The list ID and list name for the delete come from the session, not from the menu value
        ' string.
        Document.DeletePasswordListDocument(DocumentID, Session("PasswordListID"), Session("PasswordList"), DocumentName, False)
    End Sub

    Protected Sub RadGrid1_PreRender(sender As Object, e As System.EventArgs) Handles RadGrid1.PreRender
        ' Runs after every bind. It removes the expand control from rows whose nested Label1 is
        ' empty, so rows with no detail text show no expander.
        For Each item As GridNestedViewItem In RadGrid1.MasterTableView.GetItems(GridItemType.NestedView)
            Dim nestedLabel = DirectCast(item.FindControl("Label1"), Label)

            If nestedLabel.Text = "" Then
                Dim gridDataItem = item.ParentItem
                Dim cell As TableCell = gridDataItem("ExpandColumn")
                cell.Controls.Clear()
            End If
        Next

        ' DocumentID column visibility follows Session("ShowPasswordListIDs") on each render, so
        ' ToggleIDsButton_Click only needs to flip the flag and rebind.
        If Session("ShowPasswordListIDs") = True Then
            RadGrid1.MasterTableView.GetColumn("DocumentID").Visible = True
        Else
            RadGrid1.MasterTableView.GetColumn("DocumentID").Visible = False
        End If

    End Sub

    Protected Sub ToggleIDsButton_Click(sender As Object, e As System.EventArgs) Handles ToggleIDsButton.Click
        ' An unset flag does not compare equal to True, so the first click sets it to True and
        ' shows the IDs.
        If Session("ShowPasswordListIDs") = True Then
            Session("ShowPasswordListIDs") = False
            RadGrid1.Rebind()
        Else
            Session("ShowPasswordListIDs") = True
            RadGrid1.Rebind()
        End If
    End Sub

End Class
