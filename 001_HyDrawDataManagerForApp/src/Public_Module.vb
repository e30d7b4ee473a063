' Checks whether a named database exists on the configured SQL Server over OLE DB and tells the
' user when it does not. CheckDBExistence opens a connection and passes it to RunExecuteScalar,
' which closes and disposes it afterwards.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports HyDrawDAL
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports VestLocalization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.Data.SqlClient

Public Module Public_Module
    Private resManager As New VestLocalization.ResManager
    Public IsLoginFailMsgShownSubSys As Boolean = False
    Public SelApplicationID As Integer = 1
    Public Function RunExecuteScalar(ByVal query As String, ByVal oConn As OleDbConnection) As Boolean
        Try
            Dim oCmd As New OleDbCommand(query, oConn)
            ' With no matching row ExecuteScalar returns Nothing, which converts to False; any
            ' nonzero database_id converts to True.
            Dim bRet As Boolean = oCmd.ExecuteScalar
            Return bRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on rethrow, so the caller's connection is always closed and
            ' disposed.
            oConn.Close()
            oConn.Dispose()
            ' Clears only this ByVal copy; the caller's variable still holds the disposed
            ' connection.
            oConn = Nothing
        End Try
    End Function
    Public Function CheckDBExistence(dbName As String, plainTextUserName As String, plainTextPwd As String) As Boolean
        Try
            Dim connStr As String = "Provider= SQLOLEDB; Data Source=" + SQLServerName + "; User id=" + plainTextUserName + "; Password=" + plainTextPwd + ";"
            Dim oConnX As New OleDbConnection(connStr)
            oConnX.Open()
            ' Doubling quotes keeps the name inside the literal, e.g. O'Brien becomes 'O''Brien'.
            Dim queryCmd As String = "SELECT database_id FROM sys.databases WHERE Name = '" + Replace(dbName, "'", "''") + "'"
            Dim bExisting As Boolean = RunExecuteScalar(queryCmd, oConnX)


            If bExisting = False Then
                MsgBox(dbName + " " + resManager.GetString("DoesNotExist") + " " + resManager.GetString("PleaseChooseACorrectDatabase"), MsgBoxStyle.OkOnly, "HyDraw Library Manager " + outility.ReleaseYear)
                Return False

            End If
            Return True
        Catch
            ' Login, connection or query failures return False without showing the message.
            Return False
        End Try
    End Function


End Module
