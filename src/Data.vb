Namespace Passwordstate

    Friend Module Database
        ' Runs one statement with its values as the parameters @p0, @p1, … and returns its rows.
        Function Query(sql As String, ParamArray values As Object()) As DataTable
            ' The Using block disposes the command and the connection even when the statement
            ' throws, and each call opens a connection of its own, so no connection is shared
            ' between calls.
            Using connection As New SqliteConnection(WebConfigurationManager.ConnectionStrings("App").ConnectionString), command = connection.CreateCommand()
                connection.Open()
                command.CommandText = sql
                ' Parameter names follow argument position: Query(sql, 5, "x") binds @p0 = 5 and
                ' @p1 = "x". Scalar passes its ParamArray on as the same array, so positions carry
                ' over.
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim table As New DataTable
                ' Load reads every row before the connection closes, so the table stays usable
                ' after the Using block. A statement with no result set, such as INSERT or DELETE,
                ' gives an empty table, which the callers here discard.
                table.Load(command.ExecuteReader())
                Return table
            End Using
        End Function

        Function Scalar(sql As String, ParamArray values As Object()) As Object
            Dim table = Query(sql, values)
            ' Gives Nothing when there is no row. Otherwise it gives the first column of the first
            ' row, which is DBNull.Value when that column holds NULL.
            Return If(table.Rows.Count = 0, Nothing, table.Rows(0)(0))
        End Function

        Function UserID() As Object
            Return HttpContext.Current.Session("UserID")
        End Function
    End Module

    Public Class Common
        ' Sends a request whose session has no signed-in user to the sign-in page, which sends it back to path.
        Public Shared Sub QuerySessionStatus(path As String)
            ' Appending "" turns a missing session value (Nothing) into "", so a missing UserID
            ' and an empty one both redirect. UrlEncode writes "/" as lowercase %2f, so
            ' "/passwordlistdocuments.aspx" becomes "ReturnUrl=%2fpasswordlistdocuments.aspx".
            If UserID() & "" = "" Then HttpContext.Current.Response.Redirect("/logon.aspx?ReturnUrl=" & HttpUtility.UrlEncode(path))
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            ' stLink_Disabled is the class that the menu controls put on disabled items, and it
            ' makes them grey and unclickable.
            Return "<style>td,th{padding:4px;text-align:left} .stLink_Disabled{color:#999;pointer-events:none}</style>"
        End Function

        Public Shared Sub AddDebugInfoData(title As String, details As String, type As String)
            ' datetime('now') is SQLite's current UTC time, so the database sets Created, not the
            ' web server's clock.
            Query("INSERT INTO DebugInfo (Title, Details, Type, Created) VALUES (@p0, @p1, @p2, datetime('now'))", title, details, type)
        End Sub

        Public Shared Function CheckIfHTMLTypeFile(fileName As String) As Boolean
            ' The extension is lowercased, so "page.HTML" counts as HTML. A name without an
            ' extension gives "" and returns False.
            Dim extension = IO.Path.GetExtension(fileName).ToLowerInvariant()
            Return extension = ".htm" OrElse extension = ".html"
        End Function
    End Class

    Public Class PasswordList
        ' The list's name, when the signed-in user holds a permission on it.
        Public Shared Function ReturnPasswordListName(passwordListID As Integer) As String
            ' The join keeps the list only when a PasswordListPermissions row links it to the
            ' session's user. Otherwise Scalar returns Nothing and the caller gets Nothing.
            Return Scalar("SELECT PasswordList FROM PasswordLists JOIN PasswordListPermissions USING (PasswordListID) WHERE PasswordListID = @p0 AND UserID = @p1", passwordListID, UserID())
        End Function

        Public Shared Function ReturnPasswordListNameWithoutPermissionCheck(passwordListID As Integer) As String
            Return Scalar("SELECT PasswordList FROM PasswordLists WHERE PasswordListID = @p0", passwordListID)
        End Function
    End Class

    Public Class GridSetting
        ' Applies the page size that the user saved for this grid and screen resolution; 0 means no paging.
        Public Shared Sub LoadGridSettings(gridName As String, screenResolution As String, grid As RadGrid)
            ' Scalar returns Nothing when this user has no saved row for this grid and resolution,
            ' and the grid then keeps its own settings.
            Dim pageSize = Scalar("SELECT PageSize FROM GridSettings WHERE UserID = @p0 AND GridName = @p1 AND ScreenResolution = @p2", UserID(), gridName, screenResolution)
            If pageSize Is Nothing Then Return
            ' A saved 0 turns paging off and leaves PageSize untouched. A saved 25 turns paging on
            ' with pages of 25 rows.
            grid.AllowPaging = pageSize <> 0
            If pageSize <> 0 Then grid.PageSize = pageSize
        End Sub

        Public Shared Sub SaveGridSettings(gridName As String, screenResolution As String, grid As RadGrid, pageSize As Integer)
            ' INSERT OR REPLACE deletes any existing row that conflicts on the table's unique or
            ' primary key, then inserts this one.
            Query("INSERT OR REPLACE INTO GridSettings (UserID, GridName, ScreenResolution, PageSize) VALUES (@p0, @p1, @p2, @p3)", UserID(), gridName, screenResolution, pageSize)
        End Sub
    End Class

    Public Class Document
        Public Shared Function QueryPasswordListDocuments(passwordListID As Integer) As DataTable
            Return Query("SELECT DocumentID, DocumentName, DocumentDescription, Modified FROM Documents WHERE PasswordListID = @p0 ORDER BY DocumentName", passwordListID)
        End Function

        Public Shared Function QueryPasswordListDocument(documentID As Integer) As DataTable
            ' Gives an empty table when no document has this ID, so callers must check Rows.Count
            ' before reading a row.
            Return Query("SELECT DocumentName, DocumentContent FROM Documents WHERE DocumentID = @p0", documentID)
        End Function

        Public Shared Sub DeletePasswordListDocument(documentID As Integer, passwordListID As Integer, passwordListName As String, documentName As String, suppressAudit As Boolean)
            ' The PasswordListID condition means a document of another list is not deleted. The
            ' audit row below is still written, because nothing checks how many rows were deleted.
            Query("DELETE FROM Documents WHERE DocumentID = @p0 AND PasswordListID = @p1", documentID, passwordListID)
            Dim session = HttpContext.Current.Session
            ' Missing session names concatenate as empty text. With Jane, Doe and u7 the text
            ' begins "Jane Doe (u7) deleted the document 'notes.txt'…".
            If Not suppressAudit Then Audit.AddAuditing("Document Deleted", session("FirstName") & " " & session("Surname") & " (" & UserID() & ") deleted the document '" & documentName & "' from the Password List '" & passwordListName & "'.", passwordListID, 0)
        End Sub
    End Class

    Public Class Audit
        Public Shared Sub AddAuditing(activity As String, description As String, passwordListID As Integer, passwordID As Integer)
            ' The user is read from the session when this is called, so the row records whoever is
            ' signed in to the current request.
            Query("INSERT INTO Auditing (Activity, Description, PasswordListID, PasswordID, UserID, Created) VALUES (@p0, @p1, @p2, @p3, @p4, datetime('now'))", activity, description, passwordListID, passwordID, UserID())
        End Sub
    End Class

    Public Class Crypto
        ' XORs each character of text with the key's character at that place, the key repeated, as hexadecimal.
        Public Shared Function XOREncryption(key As String, text As String) As String
            Dim result As New Text.StringBuilder
            For i = 0 To text.Length - 1
                ' The key repeats through i Mod key.Length. With key "9119" and text "12": 0x31
                ' Xor 0x39 = 0x08 and 0x32 Xor 0x31 = 0x03, so the result is "0803". An empty key
                ' throws DivideByZeroException. X2 only sets a minimum width, so a code above 0xFF
                ' gives more than two digits.
                result.Append((AscW(text(i)) Xor AscW(key(i Mod key.Length))).ToString("X2"))
            Next
            Return result.ToString()
        End Function
    End Class

End Namespace
