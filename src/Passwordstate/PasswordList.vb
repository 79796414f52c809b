Namespace Passwordstate

    ' Folders and password lists stand in one tree (PasswordLists), and their access entries in one table (PasswordListACL).
    Public Module PasswordList

        ' The signed-in user's permissions on the folder: given to the account, or through a security group that it belongs to
        Public Function CheckPasswordListFolderPermission(ByVal PasswordListID As String) As DataTable
            Return Query("SELECT Permissions FROM PasswordListACL WHERE PasswordListID = @0 AND " &
                         "(UserID = @1 OR SecurityGroupID IN (SELECT SecurityGroupID FROM SecurityGroupMembers WHERE UserID = @1))",
                         PasswordListID, HttpContext.Current.Session("UserID"))
        End Function

        ' The node's upper-level folders, those that propagate their permissions down last
        ' (IsPasswordList: False for a folder; folders and lists share the tree, so the query is the same)
        Public Function QueryParentFolderPropagatingPermissions(ByVal PasswordListID As Integer, ByVal IsPasswordList As Boolean) As DataTable
            Return Query("WITH RECURSIVE Parents(ID) AS (SELECT ParentID FROM PasswordLists WHERE PasswordListID = @0 " &
                         "UNION SELECT ParentID FROM PasswordLists JOIN Parents ON PasswordListID = ID) " &
                         "SELECT PasswordListID, PropagatePermissions FROM PasswordLists WHERE PasswordListID IN (SELECT ID FROM Parents) ORDER BY PropagatePermissions",
                         PasswordListID)
        End Function

        Public Function QueryPasswordFolders_Admin(ByVal PasswordListIDs() As String) As DataTable
            Return QueryPasswordLists(PasswordListIDs)
        End Function

        Public Function QueryPasswordLists(ByVal PasswordListIDs() As String) As DataTable
            Return Query("SELECT PasswordListID, PasswordList, Folder, ManualFolderPermissions, PropagatePermissions, SiteID FROM PasswordLists " &
                         "WHERE PasswordListID IN (" & ParameterList(PasswordListIDs) & ")", PasswordListIDs)
        End Function

        ' The access entries, with the member's name (UserSecurityGroup) and the node's SiteID and PropagatePermissions in each row
        Public Function QueryPasswordListsACL(ByVal PasswordListIDs() As String) As DataTable
            Return Query("SELECT a.PasswordListACLID, a.Permissions, " &
                         "CASE a.Permissions WHEN 'V' THEN 'View' WHEN 'M' THEN 'Modify' WHEN 'A' THEN 'Admin' ELSE 'Guest' END AS Permission, " &
                         "a.UserID, a.SecurityGroupID, g.ADSecurityGroup, COALESCE(u.FullName, g.SecurityGroupName) AS UserSecurityGroup, g.Description, " &
                         "a.MobileAccess, a.AccessExpiresAt, l.SiteID, l.PropagatePermissions FROM PasswordListACL a " &
                         "JOIN PasswordLists l ON l.PasswordListID = a.PasswordListID LEFT JOIN UserAccounts u ON u.UserID = a.UserID " &
                         "LEFT JOIN SecurityGroups g ON g.SecurityGroupID = a.SecurityGroupID " &
                         "WHERE a.PasswordListID IN (" & ParameterList(PasswordListIDs) & ") ORDER BY UserSecurityGroup", PasswordListIDs)
        End Function

        ' The folder and every folder and password list nested under it, at any depth
        Public Function CFP_QueryNestedNodesToProcess(ByVal PasswordListID As String, ByVal NodeType As String) As DataTable
            Return Query("WITH RECURSIVE Nodes(ID) AS (SELECT CAST(@0 AS INTEGER) UNION SELECT PasswordListID FROM PasswordLists JOIN Nodes ON ParentID = ID) " &
                         "SELECT PasswordListID, PasswordList, Folder FROM PasswordLists WHERE PasswordListID IN (SELECT ID FROM Nodes)", PasswordListID)
        End Function

        Public Sub ModifyFolderAccess(ByVal PasswordListACLID As Integer, ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal NewPermission As String, ByVal MobileAccess As Boolean)
            ChangeAccess(MemberType, IDValue, PasswordListID, NewPermission, MobileAccess, Nothing)
        End Sub

        Public Sub RemoveFolderAccess(ByVal PasswordListACLID As Integer, ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal Permission As String)
            ChangeAccess(MemberType, IDValue, PasswordListID, Nothing, False, Nothing)
        End Sub

        Public Sub ModifyFolderAccess_FromFolderPropagation(ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal NewPermission As String, ByVal MobileAccess As Boolean, ByVal CurrentPermission As String)
            ChangeAccess(MemberType, IDValue, PasswordListID, NewPermission, MobileAccess, CurrentPermission)
        End Sub

        Public Sub ModifyListAccess_FromFolderPropagation(ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal NewPermission As String, ByVal MobileAccess As Boolean, ByVal CurrentPermission As String)
            ChangeAccess(MemberType, IDValue, PasswordListID, NewPermission, MobileAccess, CurrentPermission)
        End Sub

        Public Sub RemoveFolderAccess_FromFolderPropagation(ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal CurrentPermission As String)
            ChangeAccess(MemberType, IDValue, PasswordListID, Nothing, False, Nothing)
        End Sub

        Public Sub RemoveListAccess_FromFolderPropagation(ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal PasswordList As String, ByVal SecurityGroupName As String, ByVal CurrentPermission As String)
            ChangeAccess(MemberType, IDValue, PasswordListID, Nothing, False, Nothing)
        End Sub

        ' Sets the member's entry on the node to NewPermission, or removes it when there is none; a user account goes by UserID,
        ' a local or Active Directory security group by SecurityGroupID. With a CurrentPermission, only an entry that has it changes.
        Private Sub ChangeAccess(ByVal MemberType As String, ByVal IDValue As String, ByVal PasswordListID As Integer, ByVal NewPermission As String, ByVal MobileAccess As Boolean, ByVal CurrentPermission As String)
            Execute(If(NewPermission Is Nothing, "DELETE FROM PasswordListACL", "UPDATE PasswordListACL SET Permissions = @3, MobileAccess = @4") &
                    " WHERE PasswordListID = @0 AND " & If(MemberType = "User Account", "UserID", "SecurityGroupID") & " = @1 AND Permissions = COALESCE(@2, Permissions)",
                    PasswordListID, IDValue, CurrentPermission, NewPermission, MobileAccess)
        End Sub

    End Module

End Namespace
