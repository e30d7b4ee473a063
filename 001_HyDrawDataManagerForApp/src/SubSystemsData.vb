Imports System.IO

''' <summary>
''' The data of the subsystems folder (beside the data folder: "C:\App\Data" gives "C:\App\Subsystems"),
''' which has a HyDrawData.mdb of its own. It is opened only in Access mode, when that file exists and
''' the folder is not the data folder itself; otherwise there is nothing of its own to migrate.
''' </summary>
Public Class SubSystemsData
    Implements IDisposable

    Private mvarHyDrawGenData As HyDrawGenData
    Private disposed As Boolean = False

    Public Sub New(ByVal SubSystemPath As String, ByVal DataPath As String, Optional ByVal HydrawUtility As Object = Nothing, Optional ByVal showMsg As Short = 0)
        Try
            If HydrawUtility Is Nothing Then
                GetUtility()
            Else
                UseSQLLibrary = HydrawUtility.UseSQLLibrary
            End If
        Catch ex As Exception
            UseSQLLibrary = False
        End Try
        If UseSQLLibrary OrElse IsSameFolder(SubSystemPath, DataPath) Then Exit Sub
        If Not File.Exists(SubSystemPath & "\HyDrawData.mdb") Then Exit Sub
        mvarHyDrawGenData = New HyDrawGenData(SubSystemPath, HydrawUtility, showMsg)
    End Sub

    ''' <summary>
    ''' Brings the subsystems' HyDrawData to the HyDrawCAD 2018 layout, as the data folder's HyDrawData
    ''' was (the ISO "Working" connection type, the physical connection tables and line types). Each
    ''' step checks its own state, so a second run changes nothing.
    ''' </summary>
    Public Sub UpdateTablesToHyDrawDataForHyDrawCAD2018SubSystem(ByVal DataPath As String, ByVal SubSystemPath As String)
        If mvarHyDrawGenData Is Nothing OrElse IsSameFolder(SubSystemPath, DataPath) Then Exit Sub
        mvarHyDrawGenData.UpdateConnectionLineAsperISO(SubSystemPath)
        mvarHyDrawGenData.UpdateTablesToHyDrawDataForHyDrawCAD2018(SubSystemPath)
    End Sub

    Private Shared Function IsSameFolder(ByVal Folder1 As String, ByVal Folder2 As String) As Boolean
        Return String.Equals(If(Folder1, "").TrimEnd("\"c, "/"c), If(Folder2, "").TrimEnd("\"c, "/"c), StringComparison.OrdinalIgnoreCase)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not disposed AndAlso mvarHyDrawGenData IsNot Nothing Then mvarHyDrawGenData.Dispose()
        mvarHyDrawGenData = Nothing
        disposed = True
        GC.SuppressFinalize(Me)
    End Sub

End Class
