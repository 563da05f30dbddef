''' <summary>
''' Signs a user in by name. When the login button is posted, the chosen name goes to a stored
''' procedure that returns a security token. The token is stored in the "token" cookie and the
''' browser is redirected. GetUserList supplies the name options, and each query opens and closes
''' its own connection through GetConnection.
''' </summary>
Public Class Login
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' A field that was not posted reads as Nothing, which VB treats as equal to "", so this
        ' branch runs only when the login button's value arrives.
        If Request.Form("btnLogin") <> "" Then

            Dim sToken As String = GetToken(Request.Form("selUserName"))

            ' If the procedure gives no token, no cookie is set and no redirect happens, so the
            ' page renders again.
            If sToken <> "" Then
                Response.Cookies("token").Value = sToken
                Response.Redirect("../ReportPortal/login.aspx")
            End If
        End If

    End Sub

    Public Function GetToken(ByVal sUserName As String) As String

        ' Appending "" turns a missing name into an empty string before Replace. Doubling quotes
        ' keeps the name inside the literal; for example, O'Brien becomes @UserName='O''Brien'.
        Dim sSql As String = "exec GetSecurityTokenForUser @UserName='" & (sUserName & "").Replace("'", "''") & "'"
        Return GetSingleSqlValue(sSql)

    End Function

    Private Function GetConnection() As System.Data.OleDb.OleDbConnection

        Dim sUdlPath As String = Server.MapPath("xmla.udl")
        Dim sConnection As String = "File Name=" & sUdlPath

        GetConnection = New System.Data.OleDb.OleDbConnection(sConnection)
        Try
            GetConnection.Open()
        Catch e As Exception
            ' Any open failure is replaced by setup instructions that include the mapped file
            ' path, and the original error text is dropped.
            Throw New Exception("Could not connect to the database.  Please double click " & sUdlPath & " and point it to ReportPortal database.  Make sure to save the connection and check the option to 'Allow saving password'.")
        End Try

    End Function

    Public Function GetSingleSqlValue(ByVal sSql As String) As String

        Dim oConnection As System.Data.OleDb.OleDbConnection = GetConnection()
        Dim oCommand As New System.Data.OleDb.OleDbCommand(sSql, oConnection)

        Try
            GetSingleSqlValue = oCommand.ExecuteScalar()
        Catch e As Exception
            ' The connection is closed before rethrowing, and the new message carries the failing
            ' SQL.
            oConnection.Close()
            Throw New Exception(e.Message & "; SQL: " & sSql)
        End Try

        oConnection.Close()

    End Function

    Public Function GetUserList() As String

        Dim sb As New System.Text.StringBuilder
        Dim sSql As String
        Dim oCommand As System.Data.OleDb.OleDbCommand
        Dim sUserName As String
        Dim oReader As System.Data.OleDb.OleDbDataReader

        sSql = "SELECT UserId, UserName FROM AppUser"
        oCommand = New System.Data.OleDb.OleDbCommand(sSql, GetConnection())
        ' CloseConnection ties the connection to the reader, so closing the reader below also
        ' closes it.
        oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

        While oReader.Read()
            sUserName = oReader.GetValue(oReader.GetOrdinal("UserName"))
            ' The name is both the option value and its text, which is what Page_Load passes to
            ' GetToken.
            sb.Append("<option value=""" & Server.HtmlEncode(sUserName) & """>" & Server.HtmlEncode(sUserName) & "</option>" & vbCrLf)
        End While

        oReader.Close()
        Return sb.ToString()

    End Function
End Class
