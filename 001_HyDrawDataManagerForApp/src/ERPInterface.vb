Option Explicit On

Imports System
Imports System.Data.OleDb


''' <summary>
''' Wraps one OLE DB connection to an Excel workbook, opened in the constructor and held until
''' CloseConnection or Dispose, so ReadExcel queries run against it in between.
''' </summary>
Public Class ERPInterface
    Implements IDisposable
    Private oERPExcelPAth As String
    Private ODbConnection As OleDbConnection = Nothing
#Region "IDisposable Support"
    Private disposed As Boolean = False ' To detect redundant calls

    ''' <summary>
    ''' CloseConnection runs on every call, even repeated ones; the disposed flag only changes when
    ''' disposing is True.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                Me.disposed = True
            End If
        End If
        CloseConnection()

    End Sub
#End Region

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Function ReadExcel(ByVal sqlReadExcel As String) As DataTable

        Dim lDataTable As DataTable = Nothing

        Try
            ' Both Nothing and "" equal vbNullString, so either input skips the query and returns
            ' Nothing rather than an empty table.
            If sqlReadExcel <> vbNullString Then
                lDataTable = New DataTable("ModelProperties")

                ' Uses the shared connection opened by the constructor; the adapter is disposed in
                ' Finally while any fill error still propagates.
                Dim da As New OleDbDataAdapter(sqlReadExcel, ODbConnection)
                Try
                    da.Fill(lDataTable)
                Catch ex As Exception
                    Throw
                Finally
                    da.Dispose()
                    da = Nothing
                End Try
            End If

        Catch ex As Exception
            Throw
        End Try

        Return lDataTable
    End Function
    Public Sub New(ByVal ERPPath As String)
        MyBase.New()

        Try
            oERPExcelPAth = ERPPath
            Dim connStr As String = "Provider=Microsoft.ACE.OLEDB.16.0;" & _
                                   "OLE DB Services = -4;" & _
                                   "Data Source=" & ERPPath & _
                                   ";Extended Properties=excel 8.0;"

            ODbConnection = New OleDbConnection(connStr)
            ' Opening here means construction itself fails if the workbook or provider is
            ' unavailable.
            ODbConnection.Open()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub CloseConnection()
        Try
            If ODbConnection IsNot Nothing Then
                ODbConnection.Close()
                ' Clearing the field lets later calls skip Close.
                ODbConnection = Nothing
            End If

            ' Errors here and from Close are swallowed, so closing never throws.
            OleDbConnection.ReleaseObjectPool()
        Catch ex As Exception
        End Try

    End Sub
    Public Shared Sub Log(ByVal str As String)

    End Sub
End Class
