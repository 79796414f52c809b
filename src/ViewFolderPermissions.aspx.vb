Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports Passwordstate

Partial Public Class passwords_shared_viewfolderpermissions
    Inherits Page

    ''' <summary>
    ''' Runs only on the first GET; postbacks rely on the session values it leaves behind. The order
    ''' matters. QueryFolderSettings reads Session("InheritingPermissions"), which
    ''' QueryIfInheritingPermissions sets. The button checks below read
    ''' Session("ManualFolderPermissions"), which QueryFolderSettings sets. Each of the three calls
    ''' needs Session("PasswordListID") to be in place first.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Common.QuerySessionStatus(Me.Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine & Common.ReturnCSSStyling()

            ' When the page is opened from a context menu, the folder ID comes in the SortSeed
            ' query value and is decoded with Crypto.XORDecryption before being stored in session.
            ' Without this flag, the PasswordListID already in session from earlier navigation is
            ' used unchanged.
            If Request.QueryString("ContextMenu") = "True" Then
                Session("PasswordListID") = Crypto.XORDecryption("9119", Request.QueryString("SortSeed"))
            End If

            ' CheckFolderPermissions may call Response.Redirect with endResponse False, which does
            ' not stop this method, so the following queries still run in that case.
            CheckFolderPermissions()

            QueryIfInheritingPermissions()

            QueryFolderSettings()

            ' The grid layout is keyed by the grid name plus the screen resolution in session.
            ' GridActionsComboBox_SelectedIndexChanged saves it under the same pair, so both names
            ' must stay in step.
            GridSetting.LoadGridSettings("PasswordListPermissions", CStr(Session("ScreenResolution")), RadGrid1)

            ' Active Directory Stuff ..
            If HttpContext.Current.Session("FormsBasedAuthentication") = True Then
                ' Under forms-based authentication the directory-related user control is hidden.
                AD_UI1.Visible = False
            End If


            ' The button checks below only ever disable the button and never re-enable it, so any
            ' one of them is enough to block it. When several apply, the tooltip left is the one
            ' set last. Clearing OnClientClick stops the button's client script from running, and
            ' the CSS class gives it the disabled look.
            If Session("ManualFolderPermissions") = False Then
                GrantPermissionsButton.Enabled = False
                GrantPermissionsButton.OnClientClick = Nothing
                GrantPermissionsButton.CssClass = "stLink_Disabled"

                ' Session("InheritingPermissions") holds either the literal "False" or the raw
                ' PropagatePermissions value copied by QueryIfInheritingPermissions, and it is
                ' compared here as text.
                If Session("InheritingPermissions") = "True" Then
                    GrantPermissionsButton.ToolTip = "This folder Is inheriting permissions from its upper-level folder, preventing the management of permissions here"
                Else
                    GrantPermissionsButton.ToolTip = "Permissions are not being managed manually on the Folder"
                End If
            End If

            ' determine what functionality is available to the user on this page, based on their folder permissions ...
            If Session("FolderPermissions") <> "A" And Session("NavigatedFromAdministration") <> "True" Then
                ' Granting needs the "A" (Admin) folder right, unless the user reached the page
                ' from the administration area.
                GrantPermissionsButton.Enabled = False
                GrantPermissionsButton.OnClientClick = Nothing
                GrantPermissionsButton.CssClass = "stLink_Disabled"
            End If

            If Session("ImpersonatingUser") = "True" Then
                ' Impersonation overrides every earlier tooltip with its own message.
                GrantPermissionsButton.Enabled = False
                GrantPermissionsButton.OnClientClick = Nothing
                GrantPermissionsButton.CssClass = "stLink_Disabled"
                GrantPermissionsButton.ToolTip = "You cannot use this feature when impersonating another user's account"
            End If

            ' if this node is a Passive Directory node, then granting permissions and grid actions are disabled ...
            If Session("PassiveNode") = True Then
                ' A passive node also disables the grid actions combo box, so grid layouts cannot
                ' be saved from this page.
                GrantPermissionsButton.Enabled = False
                GrantPermissionsButton.OnClientClick = Nothing
                GrantPermissionsButton.CssClass = "stLink_Disabled"

                GridActionsComboBox.Enabled = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' Decides whether the user may see this folder at all. Arriving from administration grants "A"
    ''' without a query. Otherwise the folder-permission query runs, and if several rows come back,
    ''' the last row's Permissions value wins. AllowedTo is used only for the empty check at the
    ''' end; the page's other permission checks read Session("FolderPermissions"), which this method
    ''' does not set.
    ''' </summary>
    Sub CheckFolderPermissions()

        Dim AllowedTo As String = ""
        Dim rPerms As DataTable = New DataTable

        If Session("NavigatedFromAdministration") = "True" Then
            AllowedTo = "A"
        Else
            rPerms = PasswordList.CheckPasswordListFolderPermission(CStr(Session("PasswordListID")))

            If rPerms.Rows.Count = 0 Then
                ' Records the page path and method name in session before redirecting to the error
                ' page.
                HttpContext.Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodInfo.GetCurrentMethod.Name

                ' Passing False leaves the response running, so AllowedTo stays "" and the check
                ' below redirects again, this time ending the response.
                Response.Redirect("/error/insufficientpermissions.aspx", False)
            Else
                For Each pr As DataRow In rPerms.Rows
                    AllowedTo = pr.Item("Permissions").ToString
                Next
            End If
        End If


        ' The table is disposed before the final check because a Redirect without False ends the
        ' response and skips everything after it.
        rPerms.Dispose()

        ' AllowedTo is also empty when the returned Permissions column itself is an empty string.
        ' Removing PasswordListID from session means the folder ID does not stay in session after
        ' access is refused.
        If AllowedTo = "" Then
            Session.Remove("PasswordListID")
            Response.Redirect("/error/insufficientpermissions.aspx")
        End If

    End Sub


    ''' <summary>
    ''' Works out whether this folder inherits from a parent that pushes permissions down. No rows
    ''' stores the literal "False". Otherwise the last row's PropagatePermissions value is stored as
    ''' the column's own value, not converted to text.
    ''' </summary>
    Sub QueryIfInheritingPermissions()

        Dim dt As New DataTable

        ' CInt throws if the session ID is missing or not numeric, so CheckFolderPermissions'
        ' redirect does not protect this call when endResponse is False.
        dt = PasswordList.QueryParentFolderPropagatingPermissions(CInt(Session("PasswordListID")), False)

        If dt.Rows.Count = 0 Then
            Session("InheritingPermissions") = "False"
        Else
            For Each dr As DataRow In dt.Rows
                Session("InheritingPermissions") = dr("PropagatePermissions")
            Next
        End If

        dt.Dispose()

    End Sub


    ''' <summary>
    ''' Loads the folder's own settings into session for the later event handlers: name,
    ''' manual-permission flag, propagate flag and site. It also sets the inheritance banner and
    ''' button state. The admin query is used when arriving from administration, and the regular
    ''' query otherwise.
    ''' </summary>
    Sub QueryFolderSettings()

        Dim PasswordListPermissions As DataTable = New DataTable

        If Session("NavigatedFromAdministration") = "True" Then
            PasswordListPermissions = PasswordList.QueryPasswordFolders_Admin(New String() {CStr(Session("PasswordListID"))})
        Else
            PasswordListPermissions = PasswordList.QueryPasswordLists(New String() {CStr(Session("PasswordListID"))})
        End If


        If PasswordListPermissions.Rows.Count = 0 Then
            HttpContext.Current.Session("FunctionCall") = "Page = " & Page.Request.Url.AbsolutePath & ", Method = " & System.Reflection.MethodInfo.GetCurrentMethod.Name

            ' As in CheckFolderPermissions, the redirect passes False, so Page_Load keeps running
            ' after it.
            Response.Redirect("/error/recordnotfound.aspx", False)
        Else
            ' Each row overwrites the same session keys, so with several rows the last one's
            ' values remain.
            For Each dr As DataRow In PasswordListPermissions.Rows
                Session("PasswordList") = dr("PasswordList")
                Session("ManualFolderPermissions") = dr("ManualFolderPermissions")
                Session("PropagatePermissions") = dr("PropagatePermissions")
                Session("SiteID") = dr("SiteID")


                ' Labels on the page ..
                If Session("InheritingPermissions") = "True" Then

                    ' Inheriting from a parent takes priority over this folder's own propagate
                    ' flag; the ElseIf below is only tried when the parent is not pushing
                    ' permissions.
                    PropPermissionsDiv.Visible = True

                    GrantPermissionsButton.Enabled = False
                    GrantPermissionsButton.OnClientClick = Nothing
                    GrantPermissionsButton.CssClass = "stLink_Disabled"
                    GrantPermissionsButton.ToolTip = "The Parent folder is configured to propagate permissions down, preventing you from making changes here."

                    InheritanceLabel.Text = "This folder Is inheriting permissions from its upper-level folder, preventing the management of permissions here."

                ElseIf dr("PropagatePermissions").ToString <> "True" Then

                    ' A folder that neither propagates nor is managed manually is shown as taking
                    ' its permissions from its nested lists. Propagating folders and manually
                    ' managed folders leave the button alone here.
                    If Session("ManualFolderPermissions") <> "True" Then
                        InheritanceLabel.Text = "This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here."
                        PropPermissionsDiv.Visible = True

                        GrantPermissionsButton.Enabled = False
                        GrantPermissionsButton.OnClientClick = Nothing
                        GrantPermissionsButton.CssClass = "stLink_Disabled"
                        GrantPermissionsButton.ToolTip = "This folder is not configured to have its permissions managed manually."
                    End If

                End If
            Next
        End If

        PasswordListPermissions.Dispose()

    End Sub


    ''' <summary>
    ''' Each menu item's Value holds eight fields joined by ChrW(191), packed by
    ''' RadGrid1_ItemDataBound. The fields are: 0 ACL ID, 1 security group ID, 2 user ID, 3 member
    ''' type, 4 group name, 5 expiry, 6 mobile access, 7 current permission. For example, fields 12,
    ''' empty, 45, "User Account", empty, empty, "True", "V" mean ctxMenuOption(0)="12", (2)="45",
    ''' (3)="User Account", (6)="True" and (7)="V".
    ''' </summary>
    Protected Sub RadMenu1_ItemClick(sender As Object, e As RadMenuEventArgs)

        Dim KeyValues As String = e.Item.Value
        Dim ctxMenuOption() = KeyValues.Split(ChrW(191))
        Dim NewPermission As String = ""
        Dim script As String, url As String
        Dim script2 As String, url2 As String

        ' changing and removing access takes Administrator rights, as the menu shows
        If e.Item.Text <> "View Local Security Group Membership" And e.Item.Text <> "View Active Directory Security Group Membership" And Session("FolderPermissions") <> "A" And Session("NavigatedFromAdministration") <> "True" Then
            ' This server-side check mirrors the menu disabling done in ItemDataBound. Anyone may
            ' view group membership, but changing or removing access needs "A", unless the user
            ' came from administration.
            Exit Sub
        End If

        ' This Select only records the new permission for the three Change items; they are applied
        ' after it, in the If block further down, because NewPermission must be set first.
        Select Case e.Item.Text
            Case "Change Access to 'View'"
                NewPermission = "V"
            Case "Change Access to 'Modify'"
                NewPermission = "M"
            Case "Change Access to 'Admin'"
                NewPermission = "A"
            Case "View Local Security Group Membership"
                ' The group ID goes into both session and the query string. Only the group name is
                ' URL-encoded; the member type is appended as is.
                Session("SecurityGroupID") = ctxMenuOption(1)
                url = "/passwords/shared/viewsecuritygroupmembership.aspx?SecurityGroupID=" & ctxMenuOption(1) & "&SecurityGroupName=" & Server.UrlEncode(ctxMenuOption(4)) & "&MemberType=" & ctxMenuOption(3)
                script = "top.openMyRadWindow('" & url & "', 450, 550);"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "OpenWindow", script, True)

                ' Rebinding refreshes the grid around the popup that opens on the client.
                RadGrid1.Rebind()
            Case "View Active Directory Security Group Membership"
                Session("SecurityGroupID") = ctxMenuOption(1)
                url2 = "/passwords/shared/viewsecuritygroupmembership.aspx?SecurityGroupID=" & ctxMenuOption(1) & "&SecurityGroupName=" & Server.UrlEncode(ctxMenuOption(4)) & "&MemberType=" & ctxMenuOption(3)
                script2 = "top.openMyRadWindow('" & url2 & "', 450, 550);"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "OpenWindow", script2, True)

                RadGrid1.Rebind()
            Case "Remove Access"
                ' User accounts are identified by the user ID (field 2) with no group name, and
                ' groups by the group ID (field 1) plus the group name (field 4). NewPermission is
                ' still "" on this path, because Remove does not set it.
                Select Case ctxMenuOption(3)
                    Case "User Account"
                        PasswordList.RemoveFolderAccess(CInt(ctxMenuOption(0)), "User Account", ctxMenuOption(2), CInt(Session("PasswordListID")), CStr(Session("PasswordList")), "", NewPermission)

                        ' Only folders that push permissions down repeat the removal on their
                        ' nested nodes. Field 7, the row's current permission, is passed along.
                        If Session("PropagatePermissions") = "True" Then
                            PropagateFolderDeletePermissions("User Account", ctxMenuOption(2), "", ctxMenuOption(7))
                        End If

                    Case "Active Directory Security Group"
                        PasswordList.RemoveFolderAccess(CInt(ctxMenuOption(0)), "Active Directory Security Group", ctxMenuOption(1), CInt(Session("PasswordListID")), CStr(Session("PasswordList")), ctxMenuOption(4), NewPermission)

                        If Session("PropagatePermissions") = "True" Then
                            PropagateFolderDeletePermissions("Active Directory Security Group", ctxMenuOption(1), ctxMenuOption(4), ctxMenuOption(7))
                        End If

                    Case "Local Security Group"
                        PasswordList.RemoveFolderAccess(CInt(ctxMenuOption(0)), "Local Security Group", ctxMenuOption(1), CInt(Session("PasswordListID")), CStr(Session("PasswordList")), ctxMenuOption(4), NewPermission)

                        If Session("PropagatePermissions") = "True" Then
                            PropagateFolderDeletePermissions("Local Security Group", ctxMenuOption(1), ctxMenuOption(4), ctxMenuOption(7))
                        End If
                End Select

                RadGrid1.Rebind()
        End Select

        ' Applies the permission chosen above, using the same member-type split as Remove. CBool
        ' on field 6 requires the row's MobileAccess text to convert to a Boolean, so an empty
        ' value there throws.
        If e.Item.Text = "Change Access to 'View'" Or e.Item.Text = "Change Access to 'Modify'" Or e.Item.Text = "Change Access to 'Admin'" Then

            Select Case ctxMenuOption(3)
                Case "User Account"
                    PasswordList.ModifyFolderAccess(CInt(ctxMenuOption(0)), "User Account", ctxMenuOption(2), CInt(Session("PasswordListID")), CStr(Session("PasswordList")), "", NewPermission, CBool(ctxMenuOption(6)))

                    If Session("PropagatePermissions") = "True" Then
                        ' The propagation helper receives MobileAccess as text and converts it
                        ' again for each nested node.
                        PropagateFolderModifyPermissions("User Account", ctxMenuOption(2), "", NewPermission, ctxMenuOption(6), ctxMenuOption(7))
                    End If

                Case "Active Directory Security Group"
                    PasswordList.ModifyFolderAccess(CInt(ctxMenuOption(0)), "Active Directory Security Group", ctxMenuOption(1), CInt(Session("PasswordListID")), CStr(Session("PasswordList")), ctxMenuOption(4), NewPermission, CBool(ctxMenuOption(6)))

                    If Session("PropagatePermissions") = "True" Then
                        PropagateFolderModifyPermissions("Active Directory Security Group", ctxMenuOption(1), ctxMenuOption(4), NewPermission, ctxMenuOption(6), ctxMenuOption(7))
                    End If

                Case "Local Security Group"
                    PasswordList.ModifyFolderAccess(CInt(ctxMenuOption(0)), "Local Security Group", ctxMenuOption(1), CInt(Session("PasswordListID")), CStr(Session("PasswordList")), ctxMenuOption(4), NewPermission, CBool(ctxMenuOption(6)))

                    If Session("PropagatePermissions") = "True" Then
                        PropagateFolderModifyPermissions("Local Security Group", ctxMenuOption(1), ctxMenuOption(4), NewPermission, ctxMenuOption(6), ctxMenuOption(7))
                    End If
            End Select

            ' This rebind lets the grid show the new permission and lets ItemDataBound disable the
            ' option that now matches it.
            RadGrid1.Rebind()
        End If

    End Sub


    ''' <summary>
    ''' Repeats a removal on every nested node returned for the current folder, skipping the
    ''' folder's own row. Nested folders and nested password lists go through different removal
    ''' calls. Only lists also trigger a password-reset recommendation, because the member has lost
    ''' access to the passwords they hold. The query returns the whole set at once, so there is no
    ''' recursion here.
    ''' </summary>
    Sub PropagateFolderDeletePermissions(ByVal MemberType As String, ByVal IDValue As String, ByVal SecurityGroupName As String, ByVal CurrentPermission As String)

        Dim dtNodesToModifyPermissions As New DataTable

        dtNodesToModifyPermissions = PasswordList.CFP_QueryNestedNodesToProcess(CStr(Session("PasswordListID")), "")

        For Each dr As DataRow In dtNodesToModifyPermissions.Rows
            ' The comparison is between the row's ID and the session object, so the current folder
            ' is skipped even though the query may include it.
            If dr("PasswordListID") <> Session("PasswordListID") Then

                ' Folder is tested as text, so anything other than "True" (including DBNull) is
                ' treated as a password list.
                If dr("Folder").ToString = "True" Then
                    Select Case MemberType
                        Case "User Account"
                            PasswordList.RemoveFolderAccess_FromFolderPropagation("User Account", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), "", CurrentPermission)

                        Case "Active Directory Security Group"
                            PasswordList.RemoveFolderAccess_FromFolderPropagation("Active Directory Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, CurrentPermission)

                        Case "Local Security Group"
                            PasswordList.RemoveFolderAccess_FromFolderPropagation("Local Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, CurrentPermission)
                    End Select

                Else
                    ' It's a Password List - not a folder ...
                    Select Case MemberType
                        Case "User Account"
                            PasswordList.RemoveListAccess_FromFolderPropagation("User Account", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), "", CurrentPermission)

                        Case "Active Directory Security Group"
                            PasswordList.RemoveListAccess_FromFolderPropagation("Active Directory Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, CurrentPermission)

                        Case "Local Security Group"
                            PasswordList.RemoveListAccess_FromFolderPropagation("Local Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, CurrentPermission)
                    End Select


                    ' Recommend reset of password since the account has been dropped from the list
                    Email.RecommendPasswordReset(CStr(dr("PasswordListID")), "", CStr(dr("PasswordList")), "", "")
                End If

            End If
        Next

        ' Disposing the table releases it once every nested node has been processed.
        dtNodesToModifyPermissions.Dispose()

    End Sub


    ''' <summary>
    ''' Mirrors PropagateFolderDeletePermissions, but applies a permission change to each nested
    ''' node. It passes the new permission, the mobile flag converted by CBool and the previous
    ''' permission, and sends no reset email.
    ''' </summary>
    Sub PropagateFolderModifyPermissions(ByVal MemberType As String, ByVal IDValue As String, ByVal SecurityGroupName As String, ByVal NewPermission As String, ByVal MobileAccess As String, ByVal CurrentPermission As String)

        Dim dtNodesToModifyPermissions As New DataTable

        dtNodesToModifyPermissions = PasswordList.CFP_QueryNestedNodesToProcess(CStr(Session("PasswordListID")), "")

        For Each dr As DataRow In dtNodesToModifyPermissions.Rows
            ' The current folder is skipped here as well; its change was already applied directly
            ' in RadGrid1_ItemClick.
            If dr("PasswordListID") <> Session("PasswordListID") Then

                If dr("Folder").ToString = "True" Then
                    Select Case MemberType
                        Case "User Account"
                            PasswordList.ModifyFolderAccess_FromFolderPropagation("User Account", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), "", NewPermission, CBool(MobileAccess), CurrentPermission)

                        Case "Active Directory Security Group"
                            PasswordList.ModifyFolderAccess_FromFolderPropagation("Active Directory Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, NewPermission, CBool(MobileAccess), CurrentPermission)

                        Case "Local Security Group"
                            PasswordList.ModifyFolderAccess_FromFolderPropagation("Local Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, NewPermission, CBool(MobileAccess), CurrentPermission)
                    End Select

                Else
                    ' It's a Password List - not a folder ...
                    Select Case MemberType
                        Case "User Account"
                            PasswordList.ModifyListAccess_FromFolderPropagation("User Account", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), "", NewPermission, CBool(MobileAccess), CurrentPermission)

                        Case "Active Directory Security Group"
                            PasswordList.ModifyListAccess_FromFolderPropagation("Active Directory Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, NewPermission, CBool(MobileAccess), CurrentPermission)

                        Case "Local Security Group"
                            PasswordList.ModifyListAccess_FromFolderPropagation("Local Security Group", IDValue, CInt(dr("PasswordListID")), CStr(dr("PasswordList")), SecurityGroupName, NewPermission, CBool(MobileAccess), CurrentPermission)
                    End Select
                End If

            End If
        Next

        dtNodesToModifyPermissions.Dispose()

    End Sub


    ''' <summary>
    ''' For each data row, reads the row's data keys, derives the member type, packs the key fields
    ''' into every menu item's Value and then disables options. The disabling checks are cumulative:
    ''' none re-enables an item, and a later check's tooltip replaces an earlier one.
    ''' </summary>
    Protected Sub RadGrid1_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles RadGrid1.ItemDataBound

        Dim KeyValues As String

        If TypeOf e.Item Is GridDataItem Then
            Dim menu As RadMenu = CType(e.Item.FindControl("RadMenu1"), RadMenu)
            ' DataKeyValues is indexed by ItemIndex, so every field read here must be listed among
            ' the grid's data key names, or the lookup fails.
            Dim PwListAclID As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("PasswordListACLID").ToString
            Dim PermType As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("Permissions").ToString
            Dim SecurityGroupID As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("SecurityGroupID").ToString
            Dim IsAdGroup As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("ADSecurityGroup").ToString
            Dim UserID As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("UserID").ToString
            Dim SecurityGroupName As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("UserSecurityGroup").ToString
            Dim MemberType As String = ""
            Dim SiteID As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("SiteID").ToString

            Dim AccessExpiresAt As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("AccessExpiresAt").ToString
            Dim MobileAccess As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("MobileAccess").ToString
            Dim PropagatePermissions As String = CType(e.Item, GridDataItem).OwnerTableView.DataKeyValues(e.Item.ItemIndex)("PropagatePermissions").ToString

            ' A non-empty UserID means a user account. Otherwise ADSecurityGroup "True" means a
            ' directory group, and anything else a local group. For example, UserID "",
            ' SecurityGroupID "7", ADSecurityGroup "False" gives "Local Security Group".
            If UserID <> "" Then
                MemberType = "User Account"
            Else
                If IsAdGroup = "True" Then
                    MemberType = "Active Directory Security Group"
                Else
                    MemberType = "Local Security Group"
                End If
            End If


            ' The option matching the current permission is disabled, since choosing it would
            ' change nothing; a "G" permission matches none of these cases.
            Select Case PermType
                Case "V"
                    CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                Case "M"
                    CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                Case "A"
                    CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
            End Select

            ' Membership items are only made visible for rows that have a security group ID, with
            ' the directory or local variant chosen by ADSecurityGroup.
            If SecurityGroupID <> "" Then
                If IsAdGroup = "True" Then
                    CType(menu.FindItemByText("View Active Directory Security Group Membership"), RadMenuItem).Visible = True
                Else
                    CType(menu.FindItemByText("View Local Security Group Membership"), RadMenuItem).Visible = True
                End If
            End If

            ' The field order here must match the indexes read in RadGrid1_ItemClick; adding or
            ' reordering a field means changing both.
            KeyValues = PwListAclID & ChrW(191) & SecurityGroupID & ChrW(191) & UserID & ChrW(191) & MemberType & ChrW(191) & SecurityGroupName & ChrW(191) & AccessExpiresAt & ChrW(191) & MobileAccess & ChrW(191) & PermType

            ' Every item carries the same packed value, so whichever item is clicked delivers the
            ' full row.
            CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Value = KeyValues
            CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Value = KeyValues
            CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Value = KeyValues
            CType(menu.FindItemByText("View Local Security Group Membership"), RadMenuItem).Value = KeyValues
            CType(menu.FindItemByText("View Active Directory Security Group Membership"), RadMenuItem).Value = KeyValues
            CType(menu.FindItemByText("Remove Access"), RadMenuItem).Value = KeyValues

            ' Add tooltip on image for if the users permissions are going to expire at some point
            If TypeOf e.Item Is GridDataItem Then
                Dim dataItem As GridDataItem = CType(e.Item, GridDataItem)
                Dim imgExpiresAt As System.Web.UI.WebControls.Image = DirectCast(dataItem("AccessExpiresAt").FindControl("ExpiresAtImage"), System.Web.UI.WebControls.Image)

                ' With no expiry value, the image keeps no tooltip.
                If dataItem.GetDataKeyValue("AccessExpiresAt").ToString <> "" Then

                    ' The user's own culture is preferred, with the session CultureInfo as the
                    ' fallback. The format is built from the culture's short date and short time
                    ' patterns; for en-US that gives "{0:M/d/yyyy h:mm tt}". Passing False to
                    ' CultureInfo ignores machine-level user overrides.
                    If Session("UserCultureInfo").ToString <> "" Then
                        Dim culture As CultureInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False)
                        Dim dateTimeFormat As DateTimeFormatInfo = culture.DateTimeFormat
                        imgExpiresAt.ToolTip = "Access will expire at " & String.Format("{0:" & dateTimeFormat.ShortDatePattern & " " & dateTimeFormat.ShortTimePattern & "}", CDate(dataItem.GetDataKeyValue("AccessExpiresAt")))
                    Else
                        Dim culture As CultureInfo = New CultureInfo(Session("CultureInfo").ToString(), False)
                        Dim dateTimeFormat As DateTimeFormatInfo = culture.DateTimeFormat
                        imgExpiresAt.ToolTip = "Access will expire at " & String.Format("{0:" & dateTimeFormat.ShortDatePattern & " " & dateTimeFormat.ShortTimePattern & "}", CDate(dataItem.GetDataKeyValue("AccessExpiresAt")))
                    End If

                End If
            End If

            ' This block matches an InheritingPermissions value that converts to Boolean True, and
            ' the next block matches the text "True". Both disable all four change and remove
            ' items with the same tooltip.
            If Session("InheritingPermissions") = True Then
                CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'View'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
                CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
                CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
                CType(menu.FindItemByText("Remove Access"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Remove Access"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
            End If

            If Session("InheritingPermissions") = "True" Then
                CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'View'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
                CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
                CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
                CType(menu.FindItemByText("Remove Access"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Remove Access"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as it is inheriting permissions from its parent folder"
            Else
                ' The row's PropagatePermissions and the folder's manual flag decide the
                ' nested-lists case, the same rule QueryFolderSettings applies to the label.
                If PropagatePermissions <> "True" Then

                    If Session("ManualFolderPermissions") <> "True" Then
                        InheritanceLabel.Text = "This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here."

                        CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Change Access to 'View'"), WebControls.WebControl).ToolTip = "This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here"
                        CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here"
                        CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here"
                        CType(menu.FindItemByText("Remove Access"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Remove Access"), WebControls.WebControl).ToolTip = "This folder is inheriting permissions from its nested Password Lists, preventing the management of permissions here"
                    End If
                End If
            End If


            ' This is the same admin rule as the button in Page_Load; RadGrid1_ItemClick repeats
            ' it on the server.
            If Session("FolderPermissions") <> "A" And Session("NavigatedFromAdministration") <> "True" Then
                CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'View'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as your require Administrator rights to do this"
                CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as your require Administrator rights to do this"
                CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as your require Administrator rights to do this"
                CType(menu.FindItemByText("Remove Access"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Remove Access"), WebControls.WebControl).ToolTip = "You cannot make changes to this Folder as your require Administrator rights to do this"
            End If

            ' The empty Then branch means users coming from administration skip the Guest check
            ' below.
            If Session("NavigatedFromAdministration") = "True" Then
            Else
                If Session("PropagatePermissions") = "True" Then
                    ' In a folder that pushes permissions down, a Guest ("G") row cannot have its
                    ' level changed, but Remove Access stays available.
                    If PermType = "G" Then
                        CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Change Access to 'View'"), WebControls.WebControl).ToolTip = "You cannot make changes to Guest permissions"
                        CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "You cannot make changes to Guest permissions"
                        CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                        CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "You cannot make changes to Guest permissions"
                    End If
                End If
            End If


            ' if we have impersonated another user account, then prevent the following features from being available ...
            If Session("ImpersonatingUser") = "True" Then
                CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'View'"), WebControls.WebControl).ToolTip = "You cannot use this feature when impersonating another user's account"
                CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "You cannot use this feature when impersonating another user's account"
                CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "You cannot use this feature when impersonating another user's account"
                CType(menu.FindItemByText("Remove Access"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Remove Access"), WebControls.WebControl).ToolTip = "You cannot use this feature when impersonating another user's account"
            End If

            ' If this folder is in a non-Internal Site Location, then we only allow 'View' Permissions for local Users and Security Groups (so remove options to elevate permissions) ...
            If SiteID <> "0" Then
                CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Modify'"), WebControls.WebControl).ToolTip = "Users And Security Groups for non 'Internal' Site Locations can only have View access."
                CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Admin'"), WebControls.WebControl).ToolTip = "Users And Security Groups for non 'Internal' Site Locations can only have View access."
            End If

            ' If this node is a Passive Directory node, then all permission changes are disabled
            If Session("PassiveNode") = True Then
                ' A passive node disables all four items without setting a tooltip, so the last
                ' tooltip set above stays.
                CType(menu.FindItemByText("Change Access to 'View'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Modify'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Change Access to 'Admin'"), RadMenuItem).Enabled = False
                CType(menu.FindItemByText("Remove Access"), RadMenuItem).Enabled = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' "0" turns paging off and saves 0. "Save" keeps the current page size and saves it. Any other
    ''' value is parsed as a page size, so "50" turns paging on, sets the size to 50 and saves 50.
    ''' CInt throws on a value that is not numeric.
    ''' </summary>
    Protected Sub GridActionsComboBox_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged

        Dim SelectedValue As String = GridActionsComboBox.SelectedValue
        Dim script As String

        Select Case SelectedValue
            Case "0"
                RadGrid1.AllowPaging = False
            Case "Save"
                SelectedValue = CStr(RadGrid1.PageSize)
            Case Else
                RadGrid1.AllowPaging = True
                RadGrid1.PageSize = CInt(SelectedValue)
        End Select

        ' The settings are saved under the same grid name and screen resolution that Page_Load
        ' loads them with.
        GridSetting.SaveGridSettings("PasswordListPermissions", CStr(Session("ScreenResolution")), RadGrid1, CInt(SelectedValue))

        ' Going back to the first page avoids a page index beyond the last page after the page
        ' size changes.
        RadGrid1.CurrentPageIndex = 0
        RadGrid1.Rebind() ' rebind to set grid To saved settings

        ' Resetting the combo box to its prompt text lets the same action fire
        ' SelectedIndexChanged again.
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        script = "displayPopupMessage('Grid Settings Successfully Saved.');"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", script, True)

    End Sub


    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        ' The grid calls this whenever it needs data, including on every Rebind, so it always
        ' reads the folder ID currently in session.
        RadGrid1.DataSource = PasswordList.QueryPasswordListsACL(New String() {CStr(Session("PasswordListID"))})
    End Sub

    ''' <summary>
    ''' Keeps only the listed filter functions in the column filter menu. The index only advances
    ''' when an item is kept, because RemoveAt shifts the later items down one place.
    ''' </summary>
    Private Sub RadGrid1_Init(ByVal sender As Object, ByVal e As EventArgs) Handles RadGrid1.Init
        ' Make sure other filter choices aren't available in the grid column filtering menu
        Dim filter As GridFilterMenu = Me.RadGrid1.FilterMenu
        Dim i As Integer = 0
        While i < filter.Items.Count
            If filter.Items(i).Text = "NoFilter" Or filter.Items(i).Text = "Contains" Or filter.Items(i).Text = "DoesNotContain" Or filter.Items(i).Text = "StartsWith" Or filter.Items(i).Text = "EndsWith" Or filter.Items(i).Text = "EqualTo" Or filter.Items(i).Text = "NotEqualTo" Or filter.Items(i).Text = "GreaterThan" Or filter.Items(i).Text = "LessThan" Or filter.Items(i).Text = "GreaterThanOrEqualTo" Or filter.Items(i).Text = "LessThanOrEqualTo" Then
                i += 1
            Else
                filter.Items.RemoveAt(i)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns to the folder page the user came from, chosen by the same administration flag used
    ''' throughout the page.
    ''' </summary>
    Protected Sub BackButton_Click(sender As Object, e As EventArgs) Handles BackButton.Click

        If Session("NavigatedFromAdministration") = "True" Then
            Response.Redirect("/admin/passwords/folders.aspx")
        Else
            Response.Redirect("/passwords/shared/folder.aspx")
        End If

    End Sub

    ''' <summary>
    ''' Clearing sorting and grouping before rebinding brings the grid back to a plain, ungrouped
    ''' and unsorted list on each client-side AJAX request.
    ''' </summary>
    Protected Sub RadAjaxManager1_AjaxRequest(ByVal sender As Object, ByVal e As Telerik.Web.UI.AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest

        RadGrid1.MasterTableView.SortExpressions.Clear()
        RadGrid1.MasterTableView.GroupByExpressions.Clear()

        RadGrid1.Rebind()

    End Sub


    Protected Sub GrantPermissionsButton_Click(sender As Object, e As EventArgs) Handles GrantPermissionsButton.Click
        ' No folder ID is added to the URL, so the target page depends on
        ' Session("PasswordListID") being set.
        Response.Redirect("/passwords/shared/addfolderpermissions.aspx")
    End Sub

    ''' <summary>
    ''' Runs after data binding. For each nested detail view whose Label1 is empty, it clears the
    ''' parent row's expand cell so that no expander is shown for rows without detail text.
    ''' </summary>
    Protected Sub RadGrid1_PreRender(sender As Object, e As EventArgs) Handles RadGrid1.PreRender

        For Each item As GridItem In Me.RadGrid1.MasterTableView.GetItems(GridItemType.NestedView)
            Dim nestedViewItem As GridNestedViewItem = CType(item, GridNestedViewItem)
            Dim lbl As System.Web.UI.WebControls.Label = CType(nestedViewItem.FindControl("Label1"), System.Web.UI.WebControls.Label)

            If lbl.Text = "" Then
                Dim parentItem As GridDataItem = nestedViewItem.ParentItem
                Dim cell As TableCell = parentItem("ExpandColumn")
                cell.Controls.Clear()
            End If
        Next

    End Sub

End Class
