Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.IO
Module RegFunctions

    ' PURPOSE: This API call executes the file assigned to
    ' to the lpFile argument
    ' PARAMETERS: hWnd - Owner window handle
    ' lpOperation - Leave as a null string to launch
    ' the application associated to the lpFile extension
    ' lpFile - The application or file to be opened
    ' lpParameters - Any command line arguments you want
    ' to launch your app with
    ' lpDirectory - Starting directory
    ' RETURNS   : If the function succeeds, it returns the instance
    Public Declare Function ShellExecute Lib "shell32.dll" _
        Alias "ShellExecuteA" _
        (ByVal hWnd As Integer,
      ByVal lpOperation As String,
      ByVal lpFile As String,
      ByVal lpParameters As String,
      ByVal lpDirectory As String,
      ByVal nShowCmd As Integer) As Integer

    ' PURPOSE: This API call retrieves the name and handle of an
    ' executable (.exe) file associated with a specific document file
    ' PARAMETERS: lpFile - "Root" path/file
    ' lpDirectory - Default directory for search
    ' lpResult - (Output) path/file of associated executable
    ' lpResult <= MAX_PATH (260)
    ' RETURNS   : If the function succeeds, the return value is > 32
    ' 0 = System out of memory
    ' 2 = No associated file found
    ' 3 = Invalid path
    ' 31 = No association found
    ' 0-32 = Other error
    Public Declare Function FindExecutable Lib "shell32.dll" _
        Alias "FindExecutableA" _
        (ByVal lpFile As String,
      ByVal lpDirectory As String,
      ByVal lpResult As String) As Integer

    ' PURPOSE: This API call sets the value of the specified value
    ' (used automatically by SetRegValueEx() )
    ' PARAMETERS: hKey - Handle to the key to be set/modified
    ' lpValueName - Name of value to set
    ' Reserved - Reserved, set to zero
    ' dwType - registry type. This function sets REG_SZ type
    ' szData - data to be stored
    ' cbData - size of data to be stored in szData
    ' RETURNS   : If the function succeeds, it returns 0
    Public Declare Function RegSetValueEx Lib "advapi32" _
        Alias "RegSetValueExA" _
        (ByVal hKey As IntPtr,
      ByVal lpValueName As String,
      ByVal Reserved As Integer,
      ByVal dwType As Integer,
      ByVal szData As String,
      ByVal cbData As Integer) As Integer

    ' PURPOSE: This API call will create the requested Registry key and
    ' return the appropriate result
    ' PARAMETERS: hKey - Main Key
    ' lpSubKey - Name of SubKey to open
    ' Reserved - Reserved, set to zero
    ' lookback: ms-help://MS.MSDNQTR.2005FEB.1033/winui/winui/windowsuserinterface/windowsregistry/registrytools/registrysyntax.htm
    ' lpClass - Class names for subkeys (generally vbNullSting)
    ' dwOptions - Optional settings - Generally set to... REG_OPTION_NON_VOLATILE
    ' samDesired - Determines the Permissions granted to accessing users
    ' (Use KEY_ALL_ACCESS to allow for full access)
    ' lpSecurityAttributes - Usually set directly "ByVal vbNullString"
    ' phKResult - Returned value. Holds the result of creating the Key
    ' lpSecurityAttribute - Used to determine whether the key is inherited
    ' by any child processes
    ' phkResult - Returned call to registry key. This value is referenced
    ' when adding new values to the registry key.
    ' lpdwDisposition - Determines if a new key is created or an existing
    ' key is opened (see RegCreateKeyEx() for return values)
    Public Declare Function RegCreateKeyEx Lib "advapi32.dll" _
        Alias "RegCreateKeyExA" _
        (ByVal hKey As Integer,
      ByVal lpSubKey As String,
      ByVal Reserved As Integer,
      ByVal lpClass As String,
      ByVal dwOptions As Integer,
      ByVal samDesired As Integer,
      ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES,
      ByRef phkResult As IntPtr,
      ByRef lpdwDisposition As Integer) As Integer

    ' PURPOSE: This API call closes a currently open Registry Key
    ' PARAMETERS: hKey – Hive of key to close
    ' RETURNS  : If the function succeeds, it returns 0. Otherwise
    ' it returns a nonzero error code defined in WINERROR.H
    Public Declare Function RegCloseKey Lib "advapi32" _
        (ByVal hKey As IntPtr) As Integer

    ' PURPOSE: This API call opens the requested Registry key and
    ' return the appropriate result
    ' PARAMETERS: hKey - Main Key
    ' lpSubKey - Name of SubKey to open
    ' ulOptions - Reserved - set to zero
    ' samDesired - Determines the Permissions granted to accessing users
    ' (Use KEY_ALL_ACCESS to allow for full access)
    ' phKResult - Returned value. Holds the result of creating the Key.
    ' RETURNS: ERROR_SUCCESS (or zero if successful)
    Public Declare Function RegOpenKeyEx Lib "advapi32" _
        Alias "RegOpenKeyExA" _
        (ByVal hKey As Integer,
      ByVal lpSubKey As String,
      ByVal ulOptions As Integer,
      ByVal samDesired As Integer,
      ByRef phkResult As IntPtr) As Integer

    ' PURPOSE: This API retrieves the type and data for the specified
    ' value name associated with an open registry key.
    ' PARAMETERS: lhKey  - Key Handle to query
    ' szValueName - Name of value
    ' lpReserved - Reserved – set to zero
    ' lpType - Will hold returned value type
    ' szData - Will hold returned value data
    ' lpcbData - Length of szData
    ' RETURNS: If the function succeeds, the return value is ERROR_SUCCESS
    ' Otherwise it is one of the nonzero error codes defined in WinError.h
    Public Declare Function RegQueryValueEx Lib "advapi32" _
        Alias "RegQueryValueExA" _
        (ByVal hKey As IntPtr,
      ByVal lpValueName As String,
      ByVal lpReserved As Integer,
      ByRef lpType As Integer,
      ByVal szData As String,
      ByRef lpcbData As Integer) As Integer


    ''' <summary>
    ''' Predefined hive handles passed to the Reg* declarations. As Integer literals, these values
    ''' are negative.
    ''' </summary>
    Public Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Public Const HKEY_CURRENT_USER As Integer = &H80000001
    Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Public Const HKEY_USERS As Integer = &H80000003

    Public Const KEY_QUERY_VALUE As Short = 1S
    Public Const KEY_SET_VALUE As Short = 2S
    Public Const KEY_CREATE_SUB_KEY As Short = 4S
    Public Const KEY_ALL_ACCESS As Short = 63S
    Public Const REG_SZ As Short = 1S
    Public Const ERROR_SUCCESS As Short = 0S
    Public Const REG_OPTION_NON_VOLATILE As Short = 0S
    Public Const CREATE_NEW As Short = 1S
    Public Const OPEN_EXISTING As Short = 3S
    Public Const SW_SHOW As Short = 5S
    Public Const SW_SHOWNORMAL As Short = 1S


    ''' <summary>
    ''' Passed ByRef to RegCreateKeyEx. SetRegValue leaves it zero-initialised.
    ''' </summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Boolean
    End Structure

    ''' <summary>
    ''' Selects which uninstall key InstallationPath reads. All the _EN and _IT pairs below follow
    ''' the same split.
    ''' </summary>
    Public IsEnglishHotfix As Boolean = True
    Public hotfixname As String = "HyDraw CAD 2024 Hotfix 04 EN"
    Public FormName As String = "HyDraw CAD 2024 Hotfix 04 EN"
    Public ProductNameHydraw As String = "HyDraw CAD 2024"
    Public buildversion As String = "2024.0.3.68"
    ''' <summary>
    ''' The two editions differ only in the segment after "HyDraw-7101:", 409 for English and 410
    ''' for Italian.
    ''' </summary>
    Public keyAdrs_EN = "Software\VEST\HyDraw\R2024\HyDraw-7101:409\HyDrawVariable"
    Public keyAdrs_IT = "Software\VEST\HyDraw\R2024\HyDraw-7101:410\HyDrawVariable"
    Public vaultAdrs_EN = "SOFTWARE\VEST\HyDraw\R2024\HyDraw-7101:409\Applications"
    Public vaultAdrs_IT = "Software\VEST\HyDraw\R2024\HyDraw-7101:410\Applications"
    Public SupportAdrs_EN = "\VEST\HyDraw CAD 2024\R2024\enu\Support\"
    Public SupportAdrs_IT = "\VEST\HyDraw CAD 2024\R2024\ita\Support\"

    Public EnglishInstallationpath As Object = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{B6C4BEB7-B7AF-45B6-A6C4-D5379D93EB80}"
    Public ItalianInstallationpath As Object = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{646F3CDB-4BA6-4A89-A31E-A3764C6A48E5}"

    ''' <summary>
    ''' IntPtr is 4 bytes in a 32-bit process and 8 in a 64-bit one, so 8 * 8 = 64. This reports the
    ''' process bitness, not the operating system's.
    ''' </summary>
    Public ReadOnly Property is64BitProcess As Boolean
        Get
            Dim PtrSize As Integer = Marshal.SizeOf(GetType(IntPtr)) * 8
            If PtrSize = 64 Then
                Return True
            Else
                Return False


            End If
        End Get
    End Property

    Public ReadOnly Property InstallationPath As String
        Get
            Dim appDir As String

            ' A 32-bit process reading HKLM\SOFTWARE is redirected by Windows to the WOW6432Node
            ' view, so the uninstall key must be visible in that view.
            If IsEnglishHotfix = True Then

                ' Returns "" when the key exists without InstallLocation, and Nothing when the key
                ' itself is absent.
                appDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" + EnglishInstallationpath, "InstallLocation", "")

            Else

                appDir = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\" + ItalianInstallationpath, "InstallLocation", "")

            End If

            Return appDir

        End Get
    End Property

    Public ReadOnly Property InstallPath As String
        Get

            Dim Adrs As String
            Dim CodeBase As String
            Dim sKeyName As String
            Dim defPath As String = vbNullString

            ' The default value of the ProgID's CLSID subkey holds the class GUID that is used to
            ' build the paths below.
            defPath = GetRegValue(HKEY_CLASSES_ROOT, "HyDrawCAD2024_LicenseCheck.CLicenseCheck\CLSID", "")

            ' When no GUID is found, none of the lookups run and CodeBase is returned unassigned,
            ' as Nothing.
            If Not defPath = "" Then
                'Finds entory path
                Adrs = "CLSID\" & defPath & "\InprocServer32"
                sKeyName = "CodeBase"
                CodeBase = GetRegValue(HKEY_CLASSES_ROOT, Adrs, sKeyName)
                ' Tries the 64-bit CLSID view first, then the Wow6432Node view, and then the
                ' versioned subkey under Wow6432Node.
                If CodeBase Is String.Empty Then
                    Adrs = "Wow6432Node\CLSID\" & defPath & "\InprocServer32"
                    sKeyName = "CodeBase"
                    CodeBase = GetRegValue(HKEY_CLASSES_ROOT, Adrs, sKeyName)
                End If

                If CodeBase Is String.Empty Then
                    Adrs = "Wow6432Node\CLSID\" & defPath & "\InprocServer32\8.0.0.0"
                    sKeyName = "CodeBase"
                    CodeBase = GetRegValue(HKEY_CLASSES_ROOT, Adrs, sKeyName)
                End If

            End If

            Return CodeBase

        End Get
    End Property

    ''' <summary>
    ''' Creates the key if it is absent or opens it if present, then writes sValue as REG_SZ. cbData
    ''' counts the terminating null, so "abc" is stored with a size of 4.
    ''' </summary>
    Public Sub SetRegValue(ByRef hKey As Integer, ByRef lpszSubKey As String, sName As String, sValue As String)

        Dim hNewKey As IntPtr
        Dim lRetVal As Integer
        Dim TempArgSA As SECURITY_ATTRIBUTES


        lRetVal = RegCreateKeyEx(hKey, lpszSubKey, 0, "", REG_OPTION_NON_VOLATILE, KEY_ALL_ACCESS, TempArgSA, hNewKey, 1)
        If lRetVal = ERROR_SUCCESS Then lRetVal = RegSetValueEx(hNewKey, sName, 0, REG_SZ, sValue, Len(sValue) + 1)
        RegCloseKey(hNewKey)
        If lRetVal <> ERROR_SUCCESS Then MsgBox("ERROR #" & Str(lRetVal) & " : The registry value could not be stored." & vbCrLf & "Please exit and try again.")

    End Sub

    ''' <summary>
    ''' Reads a string value through the ANSI API into a 255-character buffer. An empty szKeyName
    ''' reads the key's default value.
    ''' </summary>
    Function GetRegValue(ByRef hKey As Integer, ByRef lpszSubKey As String, ByRef szKeyName As String) As Object
        On Error GoTo GetRegError_Err
        Dim ln As Integer

        Dim hKeyValue As IntPtr

        Dim szBuffer As String

        Dim lBufferSize As Integer

        Dim lResult As Integer


        ' lBufferSize goes in as the buffer capacity and comes back as the number of bytes
        ' written, including the terminating null.
        szBuffer = Space(255)
        lBufferSize = Len(szBuffer)
        ' If the key cannot be opened, hKeyValue stays 0, the query then fails, and the result is
        ' "".
        lResult = RegOpenKeyEx(hKey, lpszSubKey, 0, KEY_QUERY_VALUE, hKeyValue)
        lResult = RegQueryValueEx(hKeyValue, szKeyName, 0, REG_SZ, szBuffer, lBufferSize)

        ln = RegCloseKey(hKeyValue)

        'Check for an error

        If lResult = ERROR_SUCCESS Then

            ' Drops the terminating null. For example, "C:\App" comes back with a size of 7, and
            ' Left keeps its 6 characters.
            GetRegValue = Left(szBuffer, lBufferSize - 1)

        Else

            GetRegValue = ""

        End If

GetRegError_CleanUp:

        On Error GoTo 0

        Exit Function


' Any runtime error shows a message box and leaves the return value at Nothing rather than "".
GetRegError_Err:

        MsgBox("ERROR #" & Str(Err.Number) & " : " & ErrorToString() & vbCrLf & "Please exit and try again.")


        GoTo GetRegError_CleanUp


    End Function

End Module
