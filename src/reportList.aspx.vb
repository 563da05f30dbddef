Imports System.Data
Imports System.Text
Imports System.Data.OleDb

Public Class ReportList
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

    End Sub


    ''' <summary>
    ''' Builds an HTML table with one row per report. Each row has an icon link and a name link,
    ''' both calling the client-side GetReport(id, 0). With edit=1 in the query string, a third cell
    ''' calls GetReport(id, 1). Nothing is listed unless the URLIntegration setting is exactly
    ''' "True"; a missing setting comes back as Nothing and also fails that test.
    ''' </summary>
    Public Function GetReportList() As String

        Dim sUrlIntegration As String = GetSetting("URLIntegration")
        Dim sReportType As String     = Request.QueryString("reportType")
        Dim sFolderId As String       = Request.QueryString("folderId")
        Dim bEditMode As Boolean      = (Request.QueryString("edit") = "1")

        If sUrlIntegration <> "True" Then
            Return "URL Integration is not enabled.  Please go to Admin > Settings > Security"
        End If

        Dim sSql As String _
        = "SELECT r.ReportId, r.ReportName, r.ReportType, t.DesignImg" _
        & " FROM Report r INNER JOIN ReportType t ON r.ReportType = t.ReportType"

        ' folderId takes precedence over reportType, and with neither every report is listed. CLng
        ' forces a number, so folderId=7 appends " WHERE FolderId = 7", while a non-numeric value
        ' throws before any query runs.
        If sFolderId <> "" Then
            sSql = sSql & " WHERE FolderId = " & CLng(sFolderId)
        ElseIf sReportType <> "" Then
            sSql = sSql & " WHERE r.ReportType = " & CLng(sReportType)
        End If
        sSql = sSql & " ORDER BY ReportName"

        Dim oCommand As New System.Data.OleDb.OleDbCommand(sSql, GetConnection())
        ' CloseConnection means the reader.Close call after the loop also closes the connection
        ' opened by GetConnection.
        Dim oReader As System.Data.OleDb.OleDbDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Dim sb As New StringBuilder

        sb.Append("<table border=0>" & vbCrLf)

        While oReader.Read()

            Dim sReportName As String       = oReader.GetValue(oReader.GetOrdinal("ReportName"))
            ' Concatenating "" turns a null DesignImg into an empty file name, so the image path
            ' falls back to the images/ext/ folder itself.
            Dim sDesignImg As String        = oReader.GetValue(oReader.GetOrdinal("DesignImg")) & ""
            Dim sReportId As String         = oReader.GetValue(oReader.GetOrdinal("ReportId"))
            ' Both links in a row share this script call, so clicking the icon or the name opens
            ' the same report.
            Dim sJsFunc As String           = GetJsFunction(sReportId, 0)
            Dim sImg As String              = "<IMG SRC='images/ext/" & sDesignImg & "' width=18 height=16 BORDER='0'>"

            sb.Append("<tr>" & vbCrLf)
            sb.Append("<td><a href=" & Chr(34) & "javascript:" & sJsFunc & Chr(34) & ">" & sImg & "</a></td>" & vbCrLf)
            sb.Append("<td><a href=" & Chr(34) & "javascript:" & sJsFunc & Chr(34) & ">" & Server.HtmlEncode(sReportName) & "</a></td>" & vbCrLf)

            If bEditMode Then
                Dim sEditImg As String          = "<IMG SRC='images/edit.gif' width=17 height=14 BORDER='0' title='Edit'>"
                Dim sEditFunc As String = GetJsFunction(sReportId, 1)
                sb.Append("<td><a href=" & Chr(34) & "javascript:" & sEditFunc & Chr(34) & ">" & sEditImg & "</a></td>" & vbCrLf)
            End If

            sb.Append("</tr>" & vbCrLf)

        End While

        sb.Append("</table>" & vbCrLf)

        oReader.Close()

        Return sb.ToString()

    End Function

    Public Function GetSecurityTokenMode() As String
        ' Returns the raw setting text, which GetToken compares against "1", "2" and "3".
        Return GetSetting("SecurityTokenMode")
    End Function


    Private Function GetJsFunction(ByVal sReportId As String, ByVal iViewMode As Integer) As String
        ' For example, report 42 in edit mode gives GetReport(42,1); the id is placed unquoted, as
        ' a script number.
        Return "GetReport(" & sReportId & "," & iViewMode & ")"
    End Function

    Private Function GetConnection() As System.Data.OleDb.OleDbConnection

        Dim sUdlPath As String = Server.MapPath("xmla.udl")
        Dim sConnection As String = "File Name=" & sUdlPath

        GetConnection = New System.Data.OleDb.OleDbConnection(sConnection)
        Try
            GetConnection.Open()
        Catch e As Exception
            ' Instead of throwing, this writes the instructions into the response and ends the
            ' request, so callers never receive an unopened connection.
            Response.Write("Could not connect to the database.  Please double click " & sUdlPath & " and point it to ReportPortal database.  Make sure to save the connection and check the option to 'Allow saving password'.")
            Response.End()
        End Try

    End Function


    ''' <summary>
    ''' Only modes "1", "2" and "3" request a token for the given level; any other value, including
    ''' an empty or missing setting, yields "". Each call runs two queries, each on its own
    ''' connection.
    ''' </summary>
    Public Function GetToken(ByVal iSecurityLevel As Integer) As String

        Dim sMode As String = GetSecurityTokenMode()

        If sMode = "1" Or sMode = "2" Or sMode = "3" Then
            Dim sSql As String = "exec GetSecurityToken @SecurityLevel=" & iSecurityLevel
            Return GetSingleSqlValue(sSql)
        Else
            Return ""
        End If

    End Function

    Private Function GetSetting(ByVal sKey As String) As String
        ' The key is placed inside quotes without escaping; every caller here passes a fixed
        ' setting name.
        Dim sSql As String = "SELECT ParamValue FROM AppSettings WHERE Param ='" & sKey & "'"
        Return GetSingleSqlValue(sSql)
    End Function

    Public Function GetSingleSqlValue(ByVal sSql As String) As String

        Dim oConnection As System.Data.OleDb.OleDbConnection = GetConnection()
        Dim oCommand As New System.Data.OleDb.OleDbCommand(sSql, oConnection)

        Try
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches, which callers compare as "".
            GetSingleSqlValue = oCommand.ExecuteScalar()
        Catch e As Exception
            ' Closed before rethrowing, so a failed statement does not leave the connection open;
            ' the message carries the SQL.
            oConnection.Close()
            Throw New Exception(e.Message & "; SQL: " & sSql)
        End Try

        oConnection.Close()

    End Function


End Class
