' Stands in for the HyDrawLibraryManager_Utility assembly (the HyDraw Library Manager settings), which is
' not in the repository. Only the settings that the data library reads are written here.
Imports System.IO

Namespace Global.HyDrawLibraryManager_Utility

    ''' <summary>
    ''' The library settings, read on New from a settings file of "Name=Value" lines: the file named by
    ''' the environment variable HYDRAW_SETTINGS, else data\Settings.txt beside this assembly. A relative
    ''' DataPath or GlobalSettingsPath is taken from the folder of the settings file. A missing file or
    ''' name leaves the default (Access mode, the usual catalog names).
    ''' </summary>
    Public Class CUtility
        Public ReadOnly DataPath As String = String.Empty
        Public ReadOnly GlobalSettingsPath As String = String.Empty
        Public ReadOnly UseSQLLibrary As Boolean = False
        Public ReadOnly SQLServerName As String = String.Empty
        ''' <summary>
        ''' Encrypted, as MiscFunctions.DecryptText reads it.
        ''' </summary>
        Public ReadOnly SQLUserName As String = String.Empty
        ''' <summary>
        ''' Encrypted, as MiscFunctions.DecryptText reads it.
        ''' </summary>
        Public ReadOnly SQLPassword As String = String.Empty
        Public ReadOnly SQLComponentData As String = "ComponentData"
        Public ReadOnly SQLHyDrawData As String = "HyDrawData"
        Public ReadOnly SQLGeometryData As String = "GeometryData"
        Public ReadOnly ReleaseYear As String = "2022"

        Public Sub New()
            Dim oFile As String = Environment.GetEnvironmentVariable("HYDRAW_SETTINGS")
            If String.IsNullOrEmpty(oFile) Then oFile = Path.Combine(Path.GetDirectoryName(GetType(CUtility).Assembly.Location), "data", "Settings.txt")
            If Not File.Exists(oFile) Then Exit Sub
            Dim oFolder As String = Path.GetDirectoryName(Path.GetFullPath(oFile))
            For Each oLine As String In File.ReadAllLines(oFile)
                Dim nPos As Integer = oLine.IndexOf("="c)
                If nPos <= 0 OrElse oLine.StartsWith("#") Then Continue For
                Dim oValue As String = oLine.Substring(nPos + 1).Trim
                Select Case oLine.Substring(0, nPos).Trim.ToUpperInvariant
                    Case "DATAPATH" : DataPath = Path.GetFullPath(Path.Combine(oFolder, oValue))
                    Case "GLOBALSETTINGSPATH" : GlobalSettingsPath = Path.GetFullPath(Path.Combine(oFolder, oValue))
                    Case "USESQLLIBRARY" : UseSQLLibrary = (oValue.ToUpperInvariant = "TRUE" OrElse oValue = "1")
                    Case "SQLSERVERNAME" : SQLServerName = oValue
                    Case "SQLUSERNAME" : SQLUserName = oValue
                    Case "SQLPASSWORD" : SQLPassword = oValue
                    Case "SQLCOMPONENTDATA" : SQLComponentData = oValue
                    Case "SQLHYDRAWDATA" : SQLHyDrawData = oValue
                    Case "SQLGEOMETRYDATA" : SQLGeometryData = oValue
                    Case "RELEASEYEAR" : ReleaseYear = oValue
                End Select
            Next
        End Sub
    End Class

End Namespace
