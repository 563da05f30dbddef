Imports System.Data.OleDb
Imports System.Text

Public Class WebForm1
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents ltReportList As System.Web.UI.WebControls.Literal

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

    End Sub

    ''' <summary>
    ''' Returns a token only when the security token mode is "1", "2" or "3"; otherwise it returns
    ''' "" without querying for a token.
    ''' </summary>
    Public Function GetToken(ByVal iSecurityLevel As Integer) As String

        Dim sMode As String = GetSecurityTokenMode()

        If sMode = "1" Or sMode = "2" Or sMode = "3" Then
            ' The integer level is concatenated directly, so a level of 2 gives "exec
            ' GetSecurityToken @SecurityLevel=2".
            Dim sSql As String = "exec GetSecurityToken @SecurityLevel=" & iSecurityLevel
            Return GetSingleSqlValue(sSql)
        Else
            Return ""
        End If

    End Function

    Public Function GetSecurityTokenMode() As String
        Return GetSetting("SecurityTokenMode")
    End Function

    Private Function GetSetting(ByVal sKey As String) As String
        ' A missing Param row makes GetSingleSqlValue return Nothing, so GetSecurityTokenMode
        ' matches no mode and GetToken returns "".
        Dim sSql As String = "SELECT ParamValue FROM AppSettings WHERE Param ='" & sKey & "'"
        Return GetSingleSqlValue(sSql)
    End Function

    Public Function GetSingleSqlValue(ByVal sSql As String) As String

        ' Each call opens a fresh connection, so GetToken's two queries use two separate
        ' connections.
        Dim oConnection As System.Data.OleDb.OleDbConnection = GetConnection()
        Dim oCommand As New System.Data.OleDb.OleDbCommand(sSql, oConnection)

        Try
            ' The scalar result is converted implicitly to String on assignment; the function's
            ' return value is set through its own name.
            GetSingleSqlValue = oCommand.ExecuteScalar()
        Catch e As Exception
            oConnection.Close()
            Throw New Exception(e.Message & "; SQL: " & sSql)
        End Try

        ' Reached only on success; the Catch path has already closed the connection and rethrown.
        oConnection.Close()

    End Function


    Private Function GetConnection() As System.Data.OleDb.OleDbConnection

        Dim sUdlPath As String = Server.MapPath("xmla.udl")
        Dim sConnection As String = "File Name=" & sUdlPath

        GetConnection = New System.Data.OleDb.OleDbConnection(sConnection)
        Try
            GetConnection.Open()
        Catch e As Exception
            ' Here a failed open throws with setup instructions, so the error reaches the caller
            ' rather than being written into the page.
            Throw New Exception("Could not connect to the database.  Please double click " & sUdlPath & " and point it to ReportPortal database.  Make sure to save the connection and check the option to 'Allow saving password'.")
        End Try

    End Function


    ''' <summary>
    ''' Builds option tags from AppUser, in the order the query returns rows, with one option per
    ''' user.
    ''' </summary>
    Public Function GetUserList() As String

        Dim sb As New StringBuilder
        Dim sSql As String
        Dim oCommand As System.Data.OleDb.OleDbCommand
        Dim sUserName As String
        Dim sUserId As String
        Dim oReader As System.Data.OleDb.OleDbDataReader

        sSql = "SELECT UserId, UserName FROM AppUser"
        oCommand = New System.Data.OleDb.OleDbCommand(sSql, GetConnection())
        ' CloseConnection lets oReader.Close below also release the connection.
        oReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)

        While oReader.Read()
            sUserId = oReader.GetValue(oReader.GetOrdinal("UserId"))
            sUserName = oReader.GetValue(oReader.GetOrdinal("UserName"))
            ' The value is the UserId, so a form posting this list sends ids rather than names;
            ' the text is the HTML-encoded name.
            sb.Append("<option value=" & sUserId & ">" & Server.HtmlEncode(sUserName) & "</option>" & vbCrLf)
        End While

        oReader.Close()
        Return sb.ToString()

    End Function

End Class
