Imports System.IO
Imports Microsoft.Win32
Imports System.Xml
Imports System.Security.Principal
Imports System.Security.AccessControl

''' <summary>
''' Applies a packaged update to an installed application through a Windows Forms wizard. It copies
''' files from the UpdatedFiles folder beside the executable into the install's root, bin, language,
''' font and per-user profile folders, optionally imports a .reg file, and records the update under
''' a registry key. The constructor first reads the bundled config XML through GetProductDetails,
''' which fills shared RegFunctions fields (display name, build, language flag). The Load handler
''' uses those fields to check that the required service pack and the matching language edition are
''' installed, and to choose the registry addresses and the culture folder. InstallUpdate runs
''' either from the Next button or directly from Load when a "silent" argument is given, and it sets
''' installsuccess for the button handler to report. OpenRegKey opens HKLM keys by walking up to an
''' existing ancestor and back down, keeping the pending tail in the rmvdPart field between
''' recursive calls.
''' </summary>
Public Class FHyDrawUpdate
    ''' <summary>
    ''' Set in Load to the registry install path plus the bin subfolder, ending in a backslash, so
    ''' file names are appended directly with no separator.
    ''' </summary>
    Dim strInsPath As String
    ''' <summary>
    ''' Install root with its trailing backslash, kept before strInsPath is extended; the files in
    ''' UpdatedFiles\HyDrawCAD are copied here.
    ''' </summary>
    Dim iconpath As String
    Public installsuccess As Boolean = False
    ''' <summary>
    ''' Holds the path segments that OpenRegKey stripped while looking for an existing ancestor. It
    ''' is a field so it survives the recursive calls, and it is not reset between separate calls.
    ''' </summary>
    Dim rmvdPart As String = String.Empty
    ''' <summary>
    ''' Vaultadrs, keyAdrs and the two fields below are all assigned by CheckHydrawLanguage from the
    ''' English or Italian RegFunctions values; keyAdrs is the parent key under which InstallUpdate
    ''' writes the update record.
    ''' </summary>
    Dim Vaultadrs As String = String.Empty
    Dim keyAdrs As String = String.Empty

    Dim SupportAdrs As String = String.Empty
    ''' <summary>
    ''' Culture folder name, "en-US" or "it-IT", used as a subfolder of both the source bin folder
    ''' and the install folders.
    ''' </summary>
    Dim Language As String = String.Empty

    ''' <summary>
    ''' GetProductDetails runs before InitializeComponent so that RegFunctions.FormName is ready
    ''' when Load sets the title; a missing or malformed config ends the process here, before any
    ''' window is shown.
    ''' </summary>
    Public Sub New()
        GetProductDetails()
        InitializeComponent()
    End Sub

    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        Close()
    End Sub
    ''' <summary>
    ''' Builds the display name from the config keys. For example, ProductVersion "X SP 03" with
    ''' isHotfix "false" becomes "X Service Pack 03", and isEnglishPackage "true" then gives "X
    ''' Service Pack 03 EN". A hotfix takes its whole name from HotFixName instead. If the language
    ''' flag is neither true nor false, no suffix is added and IsEnglishHotfix is left as it was.
    ''' </summary>
    Public Shared Function GetProductDetails()
        Dim ProductName As String = String.Empty
        Dim isHotfix As String = String.Empty
        Dim isEN As String = String.Empty
        Try
            Dim APPFilePath As String = String.Empty
            ' CodeBase is a URI, so it is turned into a local path before the config is looked for
            ' next to the executable.
            Dim APPDT As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase()

            APPDT = New Uri(APPDT).LocalPath
            Dim dirpath As String = Path.GetDirectoryName(APPDT)
            APPDT = dirpath & "\UpdatedFiles\HyDrawBin\HyDrawCAD Config"
            APPFilePath = APPDT & ".xml"
            Dim doc As New XmlDocument
            If Not File.Exists(APPFilePath) Then
                ' End stops the whole process at once, so the constructor never returns a form.
                MsgBox("Unable to detect HyDraw CAD Config.", vbOKOnly, "HyDraw CAD Package Update")
                End
            End If
            doc.Load(APPFilePath)
            ' SelectSingleNode returns Nothing when a key is absent, and the .Value access then
            ' throws; the Catch below reports every such case as an incorrect config and ends the
            ' process.
            ProductName = doc.SelectSingleNode("//add[@key='ProductVersion']/@value").Value
            isHotfix = doc.SelectSingleNode("//add[@key='isHotfix']/@value").Value
            isEN = doc.SelectSingleNode("//add[@key='isEnglishPackage']/@value").Value

            ' The "SP" expansion applies only to non-hotfix packages; the text comparisons are
            ' made case-insensitive by lowercasing both sides.
            If ProductName.Contains("SP") And isHotfix.ToLowerInvariant().Equals("false") Then
                ProductName = ProductName.Replace("SP", "Service Pack")
            ElseIf isHotfix.ToLowerInvariant().Equals("true") Then
                ProductName = doc.SelectSingleNode("//add[@key='HotFixName']/@value").Value
            End If
            If isEN.ToLowerInvariant().Equals("true") Then
                ProductName &= " EN"
                RegFunctions.IsEnglishHotfix = True
            ElseIf isEN.ToLowerInvariant().Equals("false") Then
                ProductName = ProductName & " " & "IT"
                RegFunctions.IsEnglishHotfix = False
            End If

            ' The same name is used as the form title and as the registry subkey name that
            ' InstallUpdate creates or updates.
            RegFunctions.hotfixname = ProductName
            RegFunctions.FormName = RegFunctions.hotfixname
            RegFunctions.buildversion = doc.SelectSingleNode("//add[@key='HyDrawBuildVersion']/@value").Value

        Catch ex As Exception
            MsgBox("Incorrect HyDraw CAD Config.", vbOKOnly, "HyDraw CAD Package Update")
            End
        End Try
    End Function

    ''' <summary>
    ''' Runs the install on the UI thread. Disabling the button first stops a second click while the
    ''' copy is running, and it is re-enabled only on failure so the user can retry.
    ''' </summary>
    Private Sub BtnNxt_Click(sender As Object, e As EventArgs) Handles BtnNxt.Click
        BtnNxt.Enabled = False
        InstallUpdate()
        If installsuccess = True Then
            Label2.Text = ""
            Label3.Visible = True
            Label1.Visible = False
            Label2.Visible = False
            BtnFinish.Text = "Finish"
        Else
            Label3.Visible = False
            Label1.Visible = True
            Label2.Visible = True
            BtnNxt.Enabled = True
        End If
        ' Each DoEvents processes the messages queued so far, letting the label and button changes
        ' repaint before the handler returns.
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Works in a fixed order: top-level files to the install root, bin files, fonts and culture
    ''' files, profile XML files, the .reg import, then the registry record. A copy stage that fails
    ''' shows a message and exits without setting installsuccess. Files already copied by earlier
    ''' stages stay in place.
    ''' </summary>
    Private Sub InstallUpdate()
        Try
            Dim oldfilename As String = ""
            ' strInsPath already includes the bin subfolder, so this tests that the installed bin
            ' folder exists, not just the root.
            If Not Directory.Exists(strInsPath) Then
                MsgBox("Please install HyDraw CAD 2024 and try again.", vbOKOnly, Me.Text)
                Exit Sub
            End If
            Dim strFrom As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\HyDrawCAD"
            Dim cuiFile As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\CUI"
            Dim regFile As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\RegFile"
            Dim XMLFile As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\XMLFile"
            Dim SourceFile As String
            If RegFunctions.is64BitProcess Then
                SourceFile = My.Application.Info.DirectoryPath & "\UpdatedFiles\HyDrawBin"
            Else
                SourceFile = My.Application.Info.DirectoryPath & "\UpdatedFiles\HyDrawBin"
            End If
            Dim fontFile As Object = My.Application.Info.DirectoryPath & "\UpdatedFiles\Fonts"
            Dim strFiles() As String
            If Directory.Exists(strFrom) Then
                strFiles = Directory.GetFiles(strFrom)
                Try
                    For i = 0 To strFiles.Length - 1
                        ' With a full path, Dir returns only the file name, which is appended to
                        ' the root path; existing files are overwritten, and the first locked file
                        ' aborts the whole install.
                        File.Copy(strFiles(i), iconpath & Dir(strFiles(i)), True)
                    Next
                Catch exc As Exception
                    MsgBox("Unable to copy files. Please close the HyDraw CAD 2024 and try again.", vbOKOnly, Me.Text)
                    Exit Sub
                End Try
            End If

            writeLog("Before Cui file Copying")
            writeLog("Before copying hydraw files to hydraw bin")
            writeLog("SourceFile: " & SourceFile)
            writeLog("strInsPath: " & strInsPath)
            Try
                writeLog("1")
                ' GetFiles is not recursive, so the culture subfolder is handled separately below;
                ' the bundled config XML sits in this folder and is copied into the installed bin
                ' as well.
                strFiles = Directory.GetFiles(SourceFile)
                writeLog("str length " & strFiles.Length.ToString)
                For i = 0 To strFiles.Length - 1
                    File.Copy(strFiles(i), strInsPath & Dir(strFiles(i)), True)
                Next
                ' For example, ...\UpdatedFiles\HyDrawBin plus "en-US" gives the culture source
                ' folder; fonts are only copied when that folder exists.
                SourceFile = SourceFile & "\" & Language
                Dim HydrawInstallPath As String = RegFunctions.InstallationPath
                If Directory.Exists(SourceFile) Then
                    If Directory.Exists(fontFile) Then
                        Dim fonts() As String = Directory.GetFiles(fontFile)
                        For i = 0 To fonts.Length - 1
                            ' InstallationPath is assumed to end with a backslash, as in Load, so
                            ' "Fonts\" joins directly onto it.
                            File.Copy(fonts(i), HydrawInstallPath & "Fonts\" & Dir(fonts(i)), True)
                        Next
                    End If
                    ' The bin culture folder is created if missing, but the second target under
                    ' the install root is not created, so that folder must already exist or the
                    ' copy throws and the install stops.
                    Dim strLanguagePath As String = strInsPath & Language & "\"
                    strFiles = Directory.GetFiles(SourceFile)
                    If Not Directory.Exists(strLanguagePath) Then
                        Directory.CreateDirectory(strLanguagePath)
                    End If
                    For i = 0 To strFiles.Length - 1

                        File.Copy(strFiles(i), strLanguagePath & Dir(strFiles(i)), True)
                        File.Copy(strFiles(i), RegFunctions.InstallationPath & Language & "\" & Dir(strFiles(i)), True)

                    Next
                End If
            Catch exc As Exception
                MsgBox("Unable to copy files. Please close the HyDraw CAD 2024 and try again.", vbOKOnly, Me.Text)

                writeLog("Exception in copy-paste: " & exc.Message)
                Exit Sub
            End Try
            writeLog("After copying hydraw files to hydraw bin")
            ' CopyXMLFiles handles its own errors, so a failure there does not stop the registry
            ' steps.
            CopyXMLFiles()
            writeLog("After copying hydraw files to hydraw bin")


            ' The "runas" verb asks for elevation, and -s makes regedit import without prompting.
            ' Start returns without waiting for the import to finish. If elevation is refused,
            ' Start throws, and the outer Catch marks the install as failed.
            If Directory.Exists(regFile) Then
                Dim regPath As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\RegFile\HyDrawauto.reg"
                Dim RegistStartInfo As New ProcessStartInfo()
                RegistStartInfo.Verb = "runas"
                RegistStartInfo.FileName = "regedit.exe"
                RegistStartInfo.Arguments = String.Format("-s ""{0}""", regPath)
                Dim regeditProcess As New Process()
                regeditProcess.StartInfo = RegistStartInfo
                regeditProcess.Start()
            End If
            writeLog("End Regedit run")
            Try
                ' Every exception in this registry block is swallowed, including one raised when
                ' OpenRegKey returns Nothing, so installsuccess is still set below.
                Dim key As RegistryKey = OpenRegKey(keyAdrs)
                ' An existing record for this name only has its three values rewritten; the access
                ' rules are changed only when the subkey is new.
                If key.GetSubKeyNames().Contains(RegFunctions.hotfixname) Then
                    Dim key1 As RegistryKey = OpenRegKey(Path.Combine(keyAdrs, RegFunctions.hotfixname))
                    key1.SetValue("BuildNumber", RegFunctions.buildversion)
                    ' ToShortDateString uses the current culture's format, so the stored date text
                    ' varies with the machine's locale.
                    key1.SetValue("InstallationDate", Date.Today.ToShortDateString)
                    key1.SetValue("Name", RegFunctions.hotfixname)
                    writeLog("if cond. registry key")
                Else

                    ' Gives the built-in Users group full control of the parent key before the new
                    ' subkey is created; if this fails, the failure is ignored and creation is
                    ' still attempted.
                    Dim sid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
                    Dim rule As New RegistryAccessRule(sid,
                                               RegistryRights.FullControl,
                                               InheritanceFlags.None,
                                               PropagationFlags.None,
                                               AccessControlType.Allow)
                    Try
                        Dim ruleSec As RegistrySecurity = key.GetAccessControl(AccessControlSections.All)
                        ruleSec.AddAccessRule(rule)
                        key.SetAccessControl(ruleSec)
                    Catch ex As Exception
                    End Try
                    '' Create new Subkey under the specified path
                    Dim newSubKey As RegistryKey = key.CreateSubKey(RegFunctions.hotfixname)
                    '' Give every user full control of each subkey
                    Dim subKeys() As String = key.GetSubKeyNames()
                    For Each strSubKeyName As String In subKeys
                        Dim ssubkey As RegistryKey = OpenRegKey(Path.Combine(keyAdrs, strSubKeyName))
                        Dim ssid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
                        Dim rulessubkey As New RegistryAccessRule(ssid,
                                                       RegistryRights.FullControl,
                                                       InheritanceFlags.None,
                                                       PropagationFlags.None,
                                                       AccessControlType.Allow)
                        Try
                            Dim ruleSecsubkey As RegistrySecurity = ssubkey.GetAccessControl(AccessControlSections.All)
                            ruleSecsubkey.AddAccessRule(rulessubkey)
                            ssubkey.SetAccessControl(ruleSecsubkey)
                        Catch ex As Exception
                        End Try
                    Next

                    newSubKey.SetValue("BuildNumber", RegFunctions.buildversion)
                    newSubKey.SetValue("InstallationDate", Date.Today.ToShortDateString)
                    newSubKey.SetValue("Name", RegFunctions.hotfixname)

                    writeLog("Else cond. registry key")
                End If
            Catch ex As Exception

            End Try

            installsuccess = True

        Catch ex As Exception
            MessageBox.Show("Please Close HyDrawCad." & ex.StackTrace)
            installsuccess = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies the array into a new List in the same order; an empty array gives an empty list.
    ''' </summary>
    Private Function returnlist(val() As String) As List(Of String)
        writeLog("Before returnlist function")
        Dim lstvalue As List(Of String) = New List(Of String)
        For Each Item As String In val
            lstvalue.Add(Item)
        Next
        writeLog("After returnlist function")
        Return lstvalue
    End Function

    ''' <summary>
    ''' Lists every user hive loaded under HKEY_USERS and reads that user's AppData folder from the
    ''' Shell Folders key. It then appends the fixed company and product folder names, and adds the
    ''' same two names under ProgramData. Hives without the value, where Registry.GetValue returns
    ''' Nothing, are skipped. Files are copied only into folders that already exist, and each
    ''' per-file failure is ignored.
    ''' </summary>
    Private Sub CopyXMLFiles()
        Dim wndCompName As String = "VEST"
        Dim ProductName As String = "HyDraw CAD 2024 SP 03"
        Dim subkeyNames = Registry.Users.GetSubKeyNames()
        Dim UserProfilePath As New List(Of String)
        For Each sid In subkeyNames
            Dim appDataPath As String = TryCast(Registry.GetValue("HKEY_USERS\$SID$\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders".Replace("$SID$", sid), "AppData", Nothing), String)
            If Not String.IsNullOrWhiteSpace(appDataPath) Then
                UserProfilePath.Add(appDataPath & "\" & wndCompName.Trim() & "\" & ProductName.Trim())
            End If
        Next
        UserProfilePath.Add(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & wndCompName.Trim() & "\" & ProductName.Trim())
        Dim XMLFile As String = My.Application.Info.DirectoryPath & "\UpdatedFiles\XMLFile"
        If Directory.Exists(XMLFile) Then
            Dim xmlstrFiles As String() = Directory.GetFiles(XMLFile)
            Try
                For Each pathitem In UserProfilePath
                    If Directory.Exists(pathitem) Then
                        For i = 0 To xmlstrFiles.Length - 1
                            Try
                                File.Copy(xmlstrFiles(i), pathitem & "\" & Dir(xmlstrFiles(i)), True)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Next
            Catch exc As Exception
                MsgBox("Unable to copy files. Please close the HyDraw CAD 2024 and try again.", vbOKOnly, Me.Text)
            End Try
        End If
    End Sub

    Public Shared Sub writeLog(ByVal ErrorMessage As String)
    End Sub
    ''' <summary>
    ''' Opens keyAdrs under HKLM, or under parentKey, with read-write access. If the key is missing,
    ''' it strips the last segment into rmvdPart and retries; when an ancestor opens, it recurses
    ''' into the stored tail. For example, with "SOFTWARE\A\B\C" where only SOFTWARE\A exists,
    ''' rmvdPart grows to "\B\C", SOFTWARE\A opens, and the call recurses with "B\C". That walk ends
    ''' at "B", which is absent, and returns Nothing, so the function never creates keys.
    ''' </summary>
    Private Function OpenRegKey(keyAdrs As String, Optional ByVal parentKey As RegistryKey = Nothing) As RegistryKey
        writeLog("Before OpenRegKey function")
        Try
            If IsNothing(parentKey) Then
                ' Choosing the view explicitly keeps a 32-bit process on a 64-bit OS from being
                ' redirected to the Wow6432Node copy of the key.
                Dim regView As RegistryView = If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32)
                parentKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView)
            End If
            keyAdrs = If(keyAdrs.StartsWith("\"), keyAdrs.Remove(0, 1), keyAdrs)
            ' ToString of a base key is its hive name, such as "HKEY_LOCAL_MACHINE", so a full
            ' path passed by a caller is reduced to one relative to parentKey.
            keyAdrs = keyAdrs.Replace(parentKey.ToString(), String.Empty)
            Dim subKey As RegistryKey = parentKey.OpenSubKey(keyAdrs, RegistryKeyPermissionCheck.ReadWriteSubTree)
            If IsNothing(subKey) Then
                ' A single segment that the parent does not list cannot be opened, so the search
                ' stops there.
                If Not keyAdrs.Contains("\") AndAlso Not parentKey.GetSubKeyNames().Contains(keyAdrs) Then Return Nothing
                Dim partToRemove As String = keyAdrs.Split("\").Last()
                keyAdrs = keyAdrs.Replace("\" & partToRemove, String.Empty)
                If Not rmvdPart.Contains(partToRemove) Then
                    rmvdPart = "\" & partToRemove & rmvdPart
                End If
                Return OpenRegKey(keyAdrs, parentKey)
            Else
                ' When the ancestor opened and a tail is pending, the tail is opened beneath it.
                ' If the tail becomes empty, control reaches the end of the function and it
                ' returns Nothing.
                If Not String.IsNullOrWhiteSpace(rmvdPart) Then
                    rmvdPart = rmvdPart.Replace("\" & keyAdrs, String.Empty)
                    rmvdPart = If(rmvdPart.StartsWith("\"), rmvdPart.Remove(0, 1), rmvdPart)
                    If Not rmvdPart.Equals(String.Empty) Then
                        Return OpenRegKey(rmvdPart, subKey)
                    End If
                Else
                    Return subKey
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: install path, then the service pack in the installed
    ''' config, then the language edition. Each failing check closes the form, and the silent path
    ''' installs without showing the wizard.
    ''' </summary>
    Private Sub FHyDrawUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        writeLog("Before FHyDrawUpdate_Load function")

        Dim silentInstall As Boolean = False

        Text = RegFunctions.FormName

        strInsPath = RegFunctions.InstallationPath
        If strInsPath = "" Then
            MsgBox("You must have HyDraw CAD 2024 installed " & vbCrLf & "on your system to run this update.", MsgBoxStyle.Information, "Update HyDraw CAD 2024")
            Me.Close()
        Else
            iconpath = strInsPath
            ' iconpath keeps the root before strInsPath is extended to the bin folder, so both
            ' targets come from one registry value.
            strInsPath += "HyDraw Bin\"

            If Not CheckSPInstalled() Then
                MsgBox("You must have HyDraw CAD 2024 Service pack installed " & vbCrLf & "on your system to run this update.", MsgBoxStyle.Information, "Update HyDraw CAD")
                Me.Close()
                Exit Sub
            End If
            If Not CheckHydrawLanguage() Then
                Me.Close()
            Else
                ' The argument list starts with the executable path; the "silent" match ignores
                ' case and needs the whole argument to equal the word.
                For Each s As String In System.Environment.GetCommandLineArgs()

                    If s.ToLowerInvariant.Equals("silent") Then
                        silentInstall = True
                        Exit For
                    End If
                Next
                If silentInstall Then
                    InstallUpdate()
                    Me.Close()
                Else
                    Label3.Visible = False
                    Label1.Visible = True
                    Label2.Visible = True
                End If
                writeLog("After FHyDrawUpdate_Load function")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the edition from IsEnglishHotfix, which GetProductDetails set from the config. It
    ''' confirms that edition's uninstall entry through CheckInstalledHCAD, then sets the registry
    ''' addresses and culture folder that InstallUpdate depends on. Any exception is logged and
    ''' treated as a failed check.
    ''' </summary>
    Private Function CheckHydrawLanguage() As Boolean
        writeLog("Before CheckHydrawLanguage function")
        Try
            If RegFunctions.IsEnglishHotfix Then
                If Not CheckInstalledHCAD(RegFunctions.EnglishInstallationpath) Then

                    MsgBox("Unable to detect HyDraw CAD English version.", vbOKOnly, Me.Text)
                    Return False
                End If
                Vaultadrs = RegFunctions.vaultAdrs_EN
                keyAdrs = RegFunctions.keyAdrs_EN
                SupportAdrs = RegFunctions.SupportAdrs_EN
                Language = "en-US"

                Return True
            Else

                If Not CheckInstalledHCAD(RegFunctions.ItalianInstallationpath) Then
                    MsgBox("Unable to detect HyDraw CAD Italian version.", vbOKOnly, Me.Text)
                    Return False
                End If
                Vaultadrs = RegFunctions.vaultAdrs_IT
                keyAdrs = RegFunctions.keyAdrs_IT
                SupportAdrs = RegFunctions.SupportAdrs_IT
                Language = "it-IT"
                Return True

            End If

        Catch ex As Exception
            writeLog(ex.StackTrace)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Reads the installed config XML from the bin folder. It returns True only when
    ''' ProductVersion, uppercased, contains "SP 03", so "2024 sp 03" passes. A missing file, a
    ''' missing node or a load error gives False.
    ''' </summary>
    Public Function CheckSPInstalled() As Boolean
        writeLog("Before CheckSPInstalled function")
        Dim ProductName As String = ""
        Dim appPath As String = strInsPath & "\HyDrawCAD Config.xml"
        Dim APPFilePath As String = appPath
        Try
            If Not File.Exists(appPath) Then
                Return False
            End If
            Dim doc As New XmlDocument
            doc.Load(appPath)
            ProductName = doc.SelectSingleNode("//add[@key='ProductVersion']/@value").Value
            If ProductName.ToUpperInvariant.Contains("SP 03") Then
                Return True
            End If
        Catch ex As Exception
            writeLog(ex.StackTrace)
        End Try
        writeLog("After CheckSPInstalled function")
        Return False
    End Function
    ''' <summary>
    ''' Passes when the UninstallPath found by CheckInstalled contains the culture name; a missing
    ''' value leaves returnLanguage as Nothing, so Contains throws and the Catch returns False.
    ''' </summary>
    Private Function CheckHyDrawEN() As Boolean
        writeLog("Before CheckHyDrawEN function")
        Dim returnLanguage As Object
        Try
            If CheckInstalled(returnLanguage) Then
                If returnLanguage.Contains("en-US") Then
                    Return True
                End If
            End If
        Catch ex As Exception
            writeLog(ex.StackTrace)
            Return False
        End Try
        writeLog("After CheckHyDrawEN function")
        Return False

    End Function
    ''' <summary>
    ''' Same test as CheckHyDrawEN, for the "it-IT" culture name.
    ''' </summary>
    Private Function CheckHyDrawIT() As Boolean
        writeLog("Before CheckHyDrawIT function")
        Dim returnLanguage As String
        Try
            If CheckInstalled(returnLanguage) Then
                If returnLanguage.Contains("it-IT") Then
                    Return True
                End If
            End If
        Catch ex As Exception
            writeLog(ex.StackTrace)
            Return False
        End Try
        writeLog("After CheckHyDrawIT function")
        Return False
    End Function

    ''' <summary>
    ''' Opens the given path read-only in the 64-bit HKLM view, whatever the process bitness. It
    ''' returns True only when DisplayName is a string containing RegFunctions.ProductNameHydraw; a
    ''' missing key or a non-string value gives False.
    ''' </summary>
    Public Shared Function CheckInstalledHCAD(EnglishInstallationpath As String) As Boolean
        Dim regKey As RegistryKey
        Dim ReadValue As String
        Dim Registry64 As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
        regKey = Registry64.OpenSubKey(EnglishInstallationpath, False)
        If regKey IsNot Nothing Then
            ReadValue = TryCast(regKey.GetValue("DisplayName"), String)
            If ReadValue IsNot Nothing Then
                If ReadValue.Contains(RegFunctions.ProductNameHydraw) Then
                    Return True
                End If

            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Scans the native uninstall list and then the Wow6432Node list. The first subkey whose
    ''' DisplayName contains the product name wins, and its UninstallPath string (Nothing if that
    ''' value is not a string) is returned through the ByRef argument. Registry.LocalMachine follows
    ''' the process's own view, which is why the second list is named explicitly.
    ''' </summary>
    Public Shared Function CheckInstalled(ByRef Language As String) As Boolean
        writeLog("Before CheckHyDrawIT function")
        Dim regKey As RegistryKey
        Dim ReadValue As String
        Dim Uninstallpath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        regKey = Registry.LocalMachine.OpenSubKey(Uninstallpath)
        If regKey IsNot Nothing Then
            For Each Folder As RegistryKey In (From keyName In regKey.GetSubKeyNames() Select regKey.OpenSubKey(keyName))
                ReadValue = TryCast(Folder.GetValue("DisplayName"), String)
                If ReadValue IsNot Nothing Then
                    If ReadValue.Contains(RegFunctions.ProductNameHydraw) Then
                        Language = TryCast(Folder.GetValue("UninstallPath"), String)
                        Return True
                    End If

                End If
            Next
            regKey.Close()

        End If
        Uninstallpath = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall"
        regKey = Registry.LocalMachine.OpenSubKey(Uninstallpath)
        If regKey IsNot Nothing Then
            For Each Folder As RegistryKey In (From keyName In regKey.GetSubKeyNames() Select regKey.OpenSubKey(keyName))
                ReadValue = TryCast(Folder.GetValue("DisplayName"), String)
                If ReadValue IsNot Nothing Then
                    If ReadValue.Contains(RegFunctions.ProductNameHydraw) Then
                        Language = TryCast(Folder.GetValue("UninstallPath"), String)

                        Return True
                    End If

                End If
            Next
            regKey.Close()
        End If

        writeLog("After CheckHyDrawIT function")
        Return False
    End Function
End Class
