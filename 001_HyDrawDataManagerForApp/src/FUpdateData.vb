' A dialog that can back up the data folder and its sibling Subsystems\MenuData folder into a
' chosen backup folder, then run a fixed series of table updates on the data. The constructor
' settles the data path, Load proposes a backup folder beside it, and the OK button runs
' BackupFiles first (when the box is checked) and UpdateforCAD2018 second. BackupFiles tells
' butOK_Click through mvarBackupCancelled that the user stopped it. Any exception is shown in a
' message box and leaves the dialog open, so the user can retry.
Imports System.IO
Imports HyDrawSystem

Public Class FUpdateData


    Dim resManager As VestLocalization.ResManager = New VestLocalization.ResManager
    Dim oDataPath As String
    ''' <summary>
    ''' Reset to False before each backup and set to True only when the user picks Cancel after a
    ''' copy error; butOK_Click reads it to skip the update.
    ''' </summary>
    Dim mvarBackupCancelled As Boolean
    ''' <summary>
    ''' An empty DataPath is replaced by the utility object's DataPath, so the form always works on
    ''' some data folder.
    ''' </summary>
    Sub New(Optional ByVal DataPath As String = "")
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Dim oUtility As HyDrawLibraryManager_Utility.CUtility
        resManager.UpdateFromResourceFile(Me.Controls, Me.Text)
        If DataPath = "" Then
            oUtility = New HyDrawLibraryManager_Utility.CUtility
            DataPath = oUtility.DataPath
            oUtility = Nothing
        End If
        oDataPath = DataPath
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click
        Me.FolderBrowserDialog.Description = resManager.GetString("SelectFolder")
        If Me.FolderBrowserDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' One trailing backslash is dropped because BackupFiles appends "\data" itself; for
            ' example, a root such as "D:\" becomes "D:", giving "D:\data" rather than "D:\\data".
            Me.txtbackupPath.Text = UnqualifyPath(Me.FolderBrowserDialog.SelectedPath)
        End If
    End Sub
    ''' <summary>
    ''' Trims whitespace, then removes at most one trailing backslash. Because the parameter is
    ''' ByRef, the trimmed text also goes back to the caller's variable. Blank input returns "".
    ''' </summary>
    Private Function UnqualifyPath(ByRef strpath As String) As String
        strpath = strpath.Trim
        If strpath.Length > 0 Then
            If strpath.EndsWith("\") Then
                Return strpath.Substring(0, strpath.Length - 1)
            Else
                Return strpath
            End If
        Else
            Return strpath
        End If

    End Function

    Private Sub FUpdateData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The local hides the field. Replace removes every case-sensitive "\Data", so
        ' "C:\App\Data" gives the default backup folder "C:\App\Backup".
        Dim oDataPath As String = Me.oDataPath.Replace("\Data", "")
        Me.txtbackupPath.Text = oDataPath & "\Backup"
        Me.butOK.Enabled = True
    End Sub

    Private Sub butOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butOK.Click
        ' A backup that throws or is cancelled returns before any update runs, so the data is
        ' never changed without the backup the user asked for.
        If chkBackupFiles.Checked = True Then
            mvarBackupCancelled = False
            Try
                BackupFiles(oDataPath)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End Try
            If mvarBackupCancelled Then Exit Sub
        End If
        Try
            UpdateforCAD2018()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End Try
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    Private Sub UpdateforCAD2018()
        ' Each stage has its own Try, so its data object is disposed and an exception ends the
        ' update before the later stages.
        Dim oGenData As HyDrawGenData = Nothing
        Try
            oGenData = New HyDrawGenData(oDataPath, Nothing, 0)
            oGenData.UpdateConnectionLineAsperISO(oDataPath)
            oGenData.UpdateTablesToHyDrawDataForHyDrawCAD2018(oDataPath)
            oGenData.UpdateLibraryDetailsForHyDrawCAD2018()
            ' Disposing here and then clearing the variable means the Finally block disposes only
            ' when a stage failed part-way, never twice.
            oGenData.Dispose()
            oGenData = Nothing
        Catch ex As Exception
            Throw
        Finally
            If oGenData IsNot Nothing Then oGenData.Dispose()
        End Try
        Dim oComponentData As ComponentData = Nothing
        Try
            oComponentData = New ComponentData(oDataPath, Nothing, 0)
            oComponentData.UpdateTablesToComponentDataForHyDrawCAD2018()
            oComponentData.UpdateTablesToComponentDataForHyDrawCAD2018ComponentTypeGroup()
            oComponentData.InsertComponentGroupIDInComponentTable()
            InsertdefaultSubsysComponentGroup(oComponentData)
            oComponentData.Dispose()
            oComponentData = Nothing
        Catch ex As Exception
            Throw
        Finally
            If oComponentData IsNot Nothing Then oComponentData.Dispose()
        End Try
        Dim oSubSysData As SubSystemsData = Nothing
        Try
            ' TrimEnd is needed because GetDirectoryName of "C:\App\Data\" returns "C:\App\Data".
            ' With it, the result is "C:\App", and the Subsystems path becomes
            ' "C:\App\Subsystems".
            Dim oSDataPath As String = Path.Combine(Path.GetDirectoryName(oDataPath.TrimEnd("\"c)), "Subsystems")
            oSubSysData = New SubSystemsData(oSDataPath, oDataPath, Nothing, 0)
            oSubSysData.UpdateTablesToHyDrawDataForHyDrawCAD2018SubSystem(oDataPath, oSDataPath)
            oSubSysData.Dispose()
            oSubSysData = Nothing
        Catch ex As Exception
            Throw
        Finally
            If oSubSysData IsNot Nothing Then oSubSysData.Dispose()
        End Try


    End Sub
    ''' <summary>
    ''' Opens its own ComponentData on the data path for one update. Finally disposes it whether or
    ''' not the update throws, and the exception still reaches the caller.
    ''' </summary>
    Public Sub UpdateforCAD2019()
        Dim oComponentData As ComponentData = Nothing
        Try

            oComponentData = New ComponentData(oDataPath, Nothing, 0)
            oComponentData.UpdateComponentTypeGroupTableForHyDrawCAD2019()
        Catch ex As Exception
            Throw
        Finally
            If oComponentData IsNot Nothing Then oComponentData.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Inserts five fixed groups in order. Each description is the group name with its spaces
    ''' removed, and every call passes the same flag and number arguments.
    ''' </summary>
    Private Sub InsertdefaultSubsysComponentGroup(ByVal oCompData As ComponentData)
        Dim mvarCompGroupName As String
        Dim mvarCompGroupDescription As String
        mvarCompGroupName = "Manifold Assembly"
        mvarCompGroupDescription = "ManifoldAssembly"
        oCompData.InsertComponentGroup(mvarCompGroupName, mvarCompGroupDescription, True, 1, , , True)
        mvarCompGroupName = "Power Unit"
        mvarCompGroupDescription = "PowerUnit"
        oCompData.InsertComponentGroup(mvarCompGroupName, mvarCompGroupDescription, True, 1, , , True)
        mvarCompGroupName = "Sectional Valve Assembly"
        mvarCompGroupDescription = "SectionalValveAssembly"
        oCompData.InsertComponentGroup(mvarCompGroupName, mvarCompGroupDescription, True, 1, , , True)
        mvarCompGroupName = "Pump Motor Assembly"
        mvarCompGroupDescription = "PumpMotorAssembly"
        oCompData.InsertComponentGroup(mvarCompGroupName, mvarCompGroupDescription, True, 1, , , True)
        mvarCompGroupName = "Valve Stack Assembly"
        mvarCompGroupDescription = "ValveStackAssembly"
        oCompData.InsertComponentGroup(mvarCompGroupName, mvarCompGroupDescription, True, 1, , , True)

    End Sub

    ''' <summary>
    ''' Copies only the top-level files of the data folder and of Subsystems\MenuData, overwriting
    ''' copies of the same name. A failed file asks OK to skip it and go on, or Cancel to stop.
    ''' </summary>
    Private Sub BackupFiles(ByVal mvarDataPath As String)

        Dim sSourcePath As String = mvarDataPath
        ' Uses the same sibling-folder rule as UpdateforCAD2018, then goes one level deeper into
        ' MenuData.
        Dim sSourceSubSysPath As String = Path.Combine(Path.GetDirectoryName(mvarDataPath.TrimEnd("\"c)), "Subsystems")
        sSourceSubSysPath = sSourceSubSysPath + "\MenuData"
        Dim sBackupPath As String = Me.txtbackupPath.Text.Trim
        ' Any folder created here stays in place even if the copy is cancelled later.
        If Directory.Exists(sBackupPath) = False Then Directory.CreateDirectory(sBackupPath)
        Dim sBackupMainPath As String = sBackupPath & "\data"
        If Directory.Exists(sBackupMainPath) = False Then Directory.CreateDirectory(sBackupMainPath)
        Dim sBackupSubSysMenuPath As String = sBackupPath & "\Subsystems\MenuData"
        If Directory.Exists(sBackupSubSysMenuPath) = False Then Directory.CreateDirectory(sBackupSubSysMenuPath)

        Dim dir As DirectoryInfo = New DirectoryInfo(sSourcePath)
        ' GetFiles without options skips subfolders, so their contents are not backed up. A
        ' missing data folder throws here, and butOK_Click shows that error.
        Dim files() As FileInfo = dir.GetFiles()
        Dim file As FileInfo
        For Each file In files
            Try
                ' Overwrite is True, so a second backup into the same folder replaces the earlier
                ' copies.
                file.CopyTo(sBackupMainPath + "\" + file.Name, True)
            Catch ex As Exception
                Dim mvarMessage As String
                mvarMessage = resManager.GetString("FollowingErrorOccurredWhileCopying") & " " & file.Name & "."
                mvarMessage = mvarMessage + System.Environment.NewLine + ex.Message
                mvarMessage = mvarMessage + System.Environment.NewLine + System.Environment.NewLine
                mvarMessage = mvarMessage + resManager.GetString("ClickOkToContinue")
                ' Cancel leaves BackupFiles and the caller then skips the migration.
                If MsgBox(mvarMessage, MsgBoxStyle.OkCancel, Me.Text) = MsgBoxResult.Cancel Then
                    mvarBackupCancelled = True
                    Exit Sub
                End If
            End Try

        Next

        ' A missing MenuData folder ends the backup, after the data files have already
        ' been copied.
        dir = New DirectoryInfo(sSourceSubSysPath)
        If Not dir.Exists Then Exit Sub
        ' Files land in the MenuData folder created earlier, even when the backup path was typed
        ' by hand.
        files = dir.GetFiles()
        For Each file In files
            Try
                file.CopyTo(sBackupSubSysMenuPath + "\" + file.Name, True)
            Catch ex As Exception
                Dim mvarMessage As String
                mvarMessage = resManager.GetString("FollowingErrorOccurredWhileCopying") & " " & file.Name & "."
                mvarMessage = mvarMessage + System.Environment.NewLine + ex.Message
                mvarMessage = mvarMessage + System.Environment.NewLine + System.Environment.NewLine
                mvarMessage = mvarMessage + resManager.GetString("ClickOkToContinue")
                ' Same prompt as the first loop, so Cancel here also sets the flag that makes
                ' butOK_Click skip the update.
                If MsgBox(mvarMessage, MsgBoxStyle.OkCancel, Me.Text) = MsgBoxResult.Cancel Then
                    mvarBackupCancelled = True
                    Exit Sub
                End If
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Closes the dialog with Cancel, without backing up or changing any data.
    ''' </summary>
    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
