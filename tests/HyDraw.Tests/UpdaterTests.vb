Imports System.IO
Imports HyDrawCADUpdate

''' <summary>
''' The updater (002) as a user starts it: a package folder holding the program and UpdatedFiles, a sample install
''' made in Mono's registry and in a temporary folder, the windows worked from outside.
''' </summary>
Public Class UpdaterTests
    Implements IDisposable

    Const EnKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{B6C4BEB7-B7AF-45B6-A6C4-D5379D93EB80}"
    Const ItKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{646F3CDB-4BA6-4A89-A31E-A3764C6A48E5}"
    Const HotfixKeyEn As String = "Software\VEST\HyDraw\R2024\HyDraw-7101:409\HyDrawVariable"
    Const HotfixKeyIt As String = "Software\VEST\HyDraw\R2024\HyDraw-7101:410\HyDrawVariable"

    ''' <summary>
    ''' Every test gets its own root under the temp folder, made unique by a GUID in "N" form (32
    ''' hex digits with no dashes), so parallel tests never share package or install files.
    ''' </summary>
    ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "hydraw-upd-" & Guid.NewGuid().ToString("N"))
    ReadOnly Package As String = Path.Combine(Root, "package")
    ''' <summary>
    ''' Install ends in "/" because later paths are joined to it by plain concatenation, e.g.
    ''' Install &amp; "HyDraw Bin" gives ".../install/HyDraw Bin", and the same string is written
    ''' into InstallLocation.
    ''' </summary>
    ReadOnly Install As String = Path.Combine(Root, "install") & "/"

    Public Sub New()
        ' Builds the package beside a copy of the updater (UpdatedFiles with a DLL and one
        ' Strings.xml per language) and an empty install with HyDraw Bin and both language
        ' folders.
        Directory.CreateDirectory(Package)
        ' CodeBase is a file URI; LocalPath turns it into a path, so GetDirectoryName gives the
        ' folder the updater assembly was loaded from.
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(FHyDrawUpdate).Assembly.CodeBase).LocalPath)
        ' StartsWith also picks up side files such as HyDrawCADUpdate.exe.config, so they travel
        ' with the exe.
        For Each f In Directory.GetFiles(bin).Where(Function(x) Path.GetFileName(x).StartsWith("HyDrawCADUpdate.exe") OrElse Path.GetFileName(x).StartsWith("System."))
            File.Copy(f, Path.Combine(Package, Path.GetFileName(f)))
        Next
        Directory.CreateDirectory(Path.Combine(Package, "UpdatedFiles/HyDrawBin/en-US"))
        Directory.CreateDirectory(Path.Combine(Package, "UpdatedFiles/HyDrawBin/it-IT"))
        ' Each file holds a distinct text so assertions can tell a copied file from anything else.
        File.WriteAllText(Path.Combine(Package, "UpdatedFiles/HyDrawBin/ObdeVex.dll"), "new build")
        File.WriteAllText(Path.Combine(Package, "UpdatedFiles/HyDrawBin/en-US/Strings.xml"), "en")
        File.WriteAllText(Path.Combine(Package, "UpdatedFiles/HyDrawBin/it-IT/Strings.xml"), "it")
        Directory.CreateDirectory(Install & "HyDraw Bin")
        Directory.CreateDirectory(Install & "en-US")
        Directory.CreateDirectory(Install & "it-IT")
    End Sub

    ''' <summary>
    ''' The folder of a key in Mono's registry (root's HKEY_LOCAL_MACHINE). The test writes and reads the files
    ''' themselves: Mono's Registry class keeps what it read in the process, and the updater is another process.
    ''' </summary>
    Private Shared Function RegistryFolder(key As String) As String
        ' Maps a key to its folder, e.g. HotfixKeyEn becomes
        ' "/etc/mono/registry/LocalMachine/software/vest/hydraw/r2024/hydraw-7101:409/hydrawvariable".
        Return "/etc/mono/registry/LocalMachine/" & key.ToLowerInvariant().Replace("\", "/")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Processes still running are killed before their folders are deleted.
        For Each p In Started.Where(Function(x) Not x.HasExited)
            p.Kill()
        Next
        ' Deleting "Software\VEST" removes both hotfix keys and every subkey the updater added
        ' beneath them.
        For Each k In {EnKey, ItKey, "Software\VEST"}
            If Directory.Exists(RegistryFolder(k)) Then Directory.Delete(RegistryFolder(k), True)
        Next
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Booleans are lowercased because Boolean.ToString gives "True"/"False". HotFixName and
    ''' HyDrawBuildVersion are fixed, and the first test expects that build number back in the
    ''' registry.
    ''' </summary>
    Private Sub WritePackageConfig(productVersion As String, isHotfix As Boolean, english As Boolean, Optional folder As String = Nothing)
        ' With no folder given, this writes the package's config; MakeInstall passes the install's
        ' HyDraw Bin instead.
        folder = If(folder, Path.Combine(Package, "UpdatedFiles/HyDrawBin"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "HyDrawCAD Config.xml"),
            "<configuration><appSettings>" &
            "<add key=""ProductVersion"" value=""" & productVersion & """/>" &
            "<add key=""isHotfix"" value=""" & isHotfix.ToString().ToLower() & """/>" &
            "<add key=""HotFixName"" value=""HyDraw CAD 2024 Hotfix 04""/>" &
            "<add key=""isEnglishPackage"" value=""" & english.ToString().ToLower() & """/>" &
            "<add key=""HyDrawBuildVersion"" value=""2024.0.3.68""/>" &
            "</appSettings></configuration>")
    End Sub

    ''' <summary>The sample install: the uninstall key of the product and its HyDraw Bin holding the installed config.</summary>
    Private Sub MakeInstall(uninstallKey As String, installedVersion As String, hotfixKey As String)
        Directory.CreateDirectory(RegistryFolder(uninstallKey))
        ' InstallLocation keeps Install's trailing slash, so the updater receives it in the same
        ' form the tests use.
        File.WriteAllText(Path.Combine(RegistryFolder(uninstallKey), "values.xml"),
            "<values><value name=""DisplayName"" type=""string"">HyDraw CAD 2024</value>" &
            "<value name=""InstallLocation"" type=""string"">" & Install & "</value></values>")
        ' The hotfix key starts with no subkeys, which the last test relies on to show that
        ' nothing was recorded.
        Directory.CreateDirectory(RegistryFolder(hotfixKey))
        ' The installed config always says English and not a hotfix; only its ProductVersion
        ' varies, set to SP 02 in the last test to force a version mismatch.
        WritePackageConfig(installedVersion, False, True, Install & "HyDraw Bin")
    End Sub

    Private ReadOnly Property Exe As String
        Get
            Return Path.Combine(Package, "HyDrawCADUpdate.exe")
        End Get
    End Property

    Private Function HotfixValue(hotfixKey As String, name As String) As Object
        ' Reads the subkey named after the hotfix plus a language suffix: HotfixKeyEn gives
        ' "...\HyDrawVariable\HyDraw CAD 2024 Hotfix 04 EN", and any other key gets "IT".
        Dim values = XDocument.Load(Path.Combine(RegistryFolder(hotfixKey & "\HyDraw CAD 2024 Hotfix 04 " & If(hotfixKey = HotfixKeyEn, "EN", "IT")), "values.xml"))
        ' First throws InvalidOperationException when no value carries that name, failing the test
        ' instead of returning Nothing.
        Return values.Root.Elements("value").First(Function(v) v.Attribute("name").Value = name).Value
    End Function

    <Fact>
    Public Sub Start_Next_InstallsThePackageAndRecordsTheHotfix_ThenFinishCloses()
        ' Package and install are both at SP 03, with an English hotfix: the matching case.
        WritePackageConfig("HyDraw CAD 2024 SP 03", True, True)
        MakeInstall(EnKey, "HyDraw CAD 2024 SP 03", HotfixKeyEn)
        Dim p = StartMono(Exe)
        Assert.True(WaitFor("Ready to install HyDraw CAD 2024 update."))
        Assert.Contains("HyDraw CAD 2024 Hotfix 04 EN", WindowNames())
        ' Next pressed: the success text shows, and the window stays until Finish.
        Assert.True(ClickUntil("Next", "Finish"))
        ' The process is still running after the files are copied, which shows the window waits
        ' for Finish.
        Assert.False(p.HasExited)
        Assert.Equal("new build", File.ReadAllText(Install & "HyDraw Bin/ObdeVex.dll"))
        Assert.Equal("en", File.ReadAllText(Install & "HyDraw Bin/en-US/Strings.xml"))
        RunToEnd(p, "Finish", "Finish", 20)
        Assert.True(p.HasExited)
        ' Mono writes the registry out by the program's end.
        Assert.Equal("2024.0.3.68", HotfixValue(HotfixKeyEn, "BuildNumber"))
        Assert.Equal("HyDraw CAD 2024 Hotfix 04 EN", HotfixValue(HotfixKeyEn, "Name"))
        ' The expected date uses the test process's culture and today's date, so the updater must
        ' run on the same day.
        Assert.Equal(Date.Today.ToShortDateString, HotfixValue(HotfixKeyEn, "InstallationDate"))
    End Sub

    <Fact>
    Public Sub NextAgainAfterAFailedCopy_InstallsIntoTheSameLanguageFolder()
        WritePackageConfig("HyDraw CAD 2024 SP 03", True, True)
        MakeInstall(EnKey, "HyDraw CAD 2024 SP 03", HotfixKeyEn)
        ' Without en-US in the install, the first copy fails and an OK box appears.
        Directory.Delete(Install & "en-US")
        Dim p = StartMono(Exe)
        Assert.True(WaitFor("Ready to install HyDraw CAD 2024 update."))
        ' The first Next stops at the product's missing language folder; the user makes it and presses Next again.
        Assert.True(ClickUntil("Next", "OK"))
        Click("OK")
        Directory.CreateDirectory(Install & "en-US")
        Assert.True(ClickUntil("Next", "Finish"))
        Assert.Equal("en", File.ReadAllText(Install & "HyDraw Bin/en-US/Strings.xml"))
        ' A second Next must copy into en-US again and must not nest the folder inside itself.
        Assert.False(Directory.Exists(Install & "HyDraw Bin/en-US/en-US"))
        RunToEnd(p, "Finish", "Finish", 20)
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheWindowAndInstallsNothing()
        WritePackageConfig("HyDraw CAD 2024 SP 03", True, True)
        MakeInstall(EnKey, "HyDraw CAD 2024 SP 03", HotfixKeyEn)
        Dim p = StartMono(Exe)
        Dim seen = RunToEnd(p, "Ready to install HyDraw CAD 2024 update.", "Cancel", 30)
        Assert.Contains("Ready to install HyDraw CAD 2024 update.", seen)
        ' No "OK" among what RunToEnd collected means that no message box came up before Cancel.
        Assert.DoesNotContain("OK", seen)
        Assert.True(p.HasExited)
        Assert.False(File.Exists(Install & "HyDraw Bin/ObdeVex.dll"))
    End Sub

    <Fact>
    Public Sub Silent_InstallsTheItalianPackageWithNoQuestionsAndCloses()
        ' A non-English package paired with the Italian uninstall and hotfix keys.
        WritePackageConfig("HyDraw CAD 2024 SP 03", True, False)
        MakeInstall(ItKey, "HyDraw CAD 2024 SP 03", HotfixKeyIt)
        Dim p = StartMono(Exe, "silent")
        Dim seen = RunToEnd(p, seconds:=30)
        Assert.True(p.HasExited)
        Assert.DoesNotContain("OK", seen)
        Assert.Equal("it", File.ReadAllText(Install & "HyDraw Bin/it-IT/Strings.xml"))
        ' Only the Italian folder is installed; the package's en-US never reaches HyDraw Bin.
        Assert.False(Directory.Exists(Install & "HyDraw Bin/en-US"))
        Assert.Equal("HyDraw CAD 2024 Hotfix 04 IT", HotfixValue(HotfixKeyIt, "Name"))
    End Sub

    <Fact>
    Public Sub GetProductDetails_NamesHotfixOrServicePack_AndPicksTheLanguage()
        ' GetProductDetails runs in the test process, so the config goes beside the test's own
        ' copy of the updater, and Finally removes it so later tests don't find it.
        Dim bin As String = Path.GetDirectoryName(New Uri(GetType(FHyDrawUpdate).Assembly.CodeBase).LocalPath)
        Dim folder = Path.Combine(bin, "UpdatedFiles/HyDrawBin")
        Try
            WritePackageConfig("HyDraw CAD 2024 SP 03", True, True, folder)
            ' Results land in shared members of RegFunctions, which the second call overwrites:
            ' isHotfix true with English gives "Hotfix 04 EN", and false with Italian turns "SP
            ' 03" into "Service Pack 03 IT".
            FHyDrawUpdate.GetProductDetails()
            Assert.Equal("HyDraw CAD 2024 Hotfix 04 EN", RegFunctions.FormName)
            Assert.True(RegFunctions.IsEnglishHotfix)

            WritePackageConfig("HyDraw CAD 2024 SP 03", False, False, folder)
            FHyDrawUpdate.GetProductDetails()
            Assert.Equal("HyDraw CAD 2024 Service Pack 03 IT", RegFunctions.hotfixname)
            Assert.False(RegFunctions.IsEnglishHotfix)
            Assert.Equal("2024.0.3.68", RegFunctions.buildversion)
        Finally
            Directory.Delete(Path.Combine(bin, "UpdatedFiles"), True)
        End Try
    End Sub

    <Fact>
    Public Sub EachMissingPiece_EndsInTheCodesOwnMessage_AndInstallsNothing()
        ' Installed, but no package config beside the program; then a package config without isEnglishPackage.
        MakeInstall(EnKey, "HyDraw CAD 2024 SP 03", HotfixKeyEn)
        ' The constructor writes no package config, so this run has none.
        Dim seen = RunToEnd(StartMono(Exe, "silent"), seconds:=30)
        Assert.Contains("HyDraw CAD Package Update", seen)
        ' A config that has only ProductVersion, with isEnglishPackage left out.
        File.WriteAllText(Path.Combine(Package, "UpdatedFiles/HyDrawBin/HyDrawCAD Config.xml"),
            "<configuration><appSettings><add key=""ProductVersion"" value=""HyDraw CAD 2024 SP 03""/></appSettings></configuration>")
        seen = RunToEnd(StartMono(Exe, "silent"), seconds:=30)
        Assert.Contains("HyDraw CAD Package Update", seen)

        ' No product installed.
        Directory.Delete(RegistryFolder(EnKey), True)
        ' With the uninstall key gone, a complete package finds no installed product.
        WritePackageConfig("HyDraw CAD 2024 SP 03", True, True)
        seen = RunToEnd(StartMono(Exe, "silent"), seconds:=30)
        Assert.Contains("Update HyDraw CAD 2024", seen)

        ' Installed, but not at SP 03: in the window and in silent.
        MakeInstall(EnKey, "HyDraw CAD 2024 SP 02", HotfixKeyEn)
        ' An SP 02 install against the SP 03 package is rejected both with the window ("") and in
        ' silent mode.
        For Each mode In {"", "silent"}
            seen = RunToEnd(StartMono(Exe, mode), seconds:=30)
            Assert.Contains("Update HyDraw CAD", seen)
        Next

        ' No run in this test copied the DLL or added a hotfix subkey.
        Assert.False(File.Exists(Install & "HyDraw Bin/ObdeVex.dll"))
        Assert.Empty(Directory.GetDirectories(RegistryFolder(HotfixKeyEn)))
    End Sub

End Class
