Imports Telerik.Web.UI

Namespace Passwordstate

    ' A grid's saved layout, its page size (0 for all rows), per user, grid and screen resolution
    Public Module GridSetting

        Public Sub LoadGridSettings(ByVal GridName As String, ByVal ScreenResolution As String, ByVal Grid As RadGrid)
            ' With no saved row the loop does nothing, and the grid keeps the paging set in its
            ' markup.
            For Each Setting As DataRow In Query("SELECT PageSize FROM GridSettings WHERE UserID = @0 AND GridName = @1 AND ScreenResolution = @2",
                                                 HttpContext.Current.Session("UserID"), GridName, ScreenResolution).Rows
                ' A stored 0 turns paging off and leaves PageSize alone. A stored 25 turns paging
                ' on with 25 rows a page.
                Grid.AllowPaging = CInt(Setting("PageSize")) > 0
                If Grid.AllowPaging Then Grid.PageSize = CInt(Setting("PageSize"))
            Next
        End Sub

        Public Sub SaveGridSettings(ByVal GridName As String, ByVal ScreenResolution As String, ByVal Grid As RadGrid, ByVal PageSize As Integer)
            ' When the grid is not paging, 0 is stored whatever PageSize says, so LoadGridSettings
            ' later turns paging off again.
            Execute("INSERT OR REPLACE INTO GridSettings (UserID, GridName, ScreenResolution, PageSize) VALUES (@0, @1, @2, @3)",
                    HttpContext.Current.Session("UserID"), GridName, ScreenResolution, If(Grid.AllowPaging, PageSize, 0))
        End Sub

    End Module

End Namespace
