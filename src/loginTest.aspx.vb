Imports System.Data
Imports System.Text
Imports System.Data.OleDb

Public Class LoginTest
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Request.Form("btnLogin") <> "" Then
            If Login(Request.Form("txtUserName"), Request.Form("txtPassword")) Then
                Response.Write("<p>Success :)<p>")
            Else
                Response.Write("<p>Unable to Login :(<p>")
            End If

            Response.Write("<p><a href='?'>Try Again</a><p>")
            Response.End()
        End If

    End Sub

    Private Function Login(ByVal sUserName As String, ByVal sPassword As String) As Boolean

        Dim oReader As System.Data.OleDb.OleDbDataReader
        Dim sDecryptedPwd As String

        Dim sSql As String _
            = " SELECT u.UserId, u.UserName, u.Password " _
            & " FROM AppUser u LEFT JOIN [Language] l ON l.LanguageId = u.LanguageId" _
            & " WHERE u.UserName = '" & PadQuotes(sUserName) & "'"

        oReader = GetDataReader(sSql)
        If oReader.Read Then
            sDecryptedPwd = Decrypt(oReader.GetValue(oReader.GetOrdinal("Password")) & "")
            If UCase(Trim(sDecryptedPwd)) = UCase(Trim(sPassword)) Then
                Login = True
            Else
                Login = False
            End If
        Else
            Login = False
        End If

        oReader.Close()

    End Function

    Private Function PadQuotes(ByVal s As String) As String
        PadQuotes = If(s = "", "", (s & "").Replace("'", "''"))
    End Function

    Public Function GetDataReader(ByVal sSql As String) As System.Data.OleDb.OleDbDataReader

        Dim oConnection As System.Data.OleDb.OleDbConnection = GetConnection()
        Dim oCommand As New OleDbCommand(sSql, oConnection)

        Try
            Return oCommand.ExecuteReader(CommandBehavior.CloseConnection)
        Catch e As Exception
            Dim sError As String = e.Message
            Try
                oConnection.Close()
            Catch e2 As Exception
                ' Nothing to do, connection probably not open
            End Try
            Throw New Exception(sError & "; SQL: " & sSql)
        End Try

    End Function

    Private Function GetConnection() As System.Data.OleDb.OleDbConnection

        Dim sUdlPath As String = Server.MapPath("xmla.udl")
        Dim sConnection As String = "File Name=" & sUdlPath

        GetConnection = New System.Data.OleDb.OleDbConnection(sConnection)
        Try
            GetConnection.Open()
        Catch e As Exception
            Throw New Exception("Could not connect to the database.  Please double click " & sUdlPath & " and point it to ReportPortal database.  Make sure to save the connection and check the option to 'Allow saving password'.")
        End Try

    End Function

    Public Function Decrypt(ByVal Message As String) As String

        ' This function decrypts a stream of hex digit pairs into a message,
        ' using the characters of the key.

        Dim iLoop As Integer
        Dim iCode As Short

        Dim iKey As Short

        Dim iMsgLen As Integer
        Dim iKeyLen As Integer
        Dim iNewCode As Short
        Dim Starter As Byte

        Dim Result As String = ""

        Dim Key As String = "Secret"

        If Message = "" Or Key = "" Then
            Return Message
        End If

        ' Get the number of hex digit pairs in Message (the String to decrypt)
        iMsgLen = Len(Message) \ 2

        ' Get the length of Key (the String used to decrypt the Message)
        iKeyLen = Len(Key)

        On Error Resume Next

        For iLoop = 1 To iMsgLen
            iCode = Val("&h" & Mid(Message, ((iLoop - 1) * 2) + 1, 2)) ' Get the value of the hex digit pair
            ' being decrypted in Message (one pair at a time).

            iKey = Asc(Mid(Key, (iLoop Mod iKeyLen) + 1, 1)) ' Get the ASCII value of the character being
            ' used to decrypt Message from
            ' Key.

            iNewCode = iCode - iKey ' Subtract that value from the Message value to get the
            ' decrypted value.

            If iNewCode < 0 Then
                iNewCode = Starter + 255
            End If

            Result = Result & Chr(iNewCode) ' Append the decrypted character to the
            ' result String.
        Next iLoop

        Return Result

    End Function


End Class
