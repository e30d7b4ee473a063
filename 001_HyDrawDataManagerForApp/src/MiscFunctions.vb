Imports System.Security.Cryptography
Imports System.Text
Imports HyDrawLibraryManager_Utility

''' <summary>
''' Settings and SQL helpers shared by the data classes. The SQL-mode globals are set by every data
''' class constructor (the last one constructed wins, process-wide). Each SQL helper gives the text
''' for the Access database in Access mode and for SQL Server when UseSQLLibrary is True.
''' </summary>
Public Module MiscFunctions

    ''' <summary>
    ''' The data library type: the Access database files when False, SQL Server when True.
    ''' </summary>
    Public UseSQLLibrary As Boolean = False
    Public outility As CUtility
    Public SQLServerName As String = String.Empty
    ''' <summary>
    ''' Encrypted; see DecryptText.
    ''' </summary>
    Public SQLUserName As String = String.Empty
    ''' <summary>
    ''' Encrypted; see DecryptText.
    ''' </summary>
    Public SQLPassword As String = String.Empty
    ''' <summary>
    ''' Set once a connection error has been shown, so that only one message box appears.
    ''' </summary>
    Public ConnErrorMsgShown As Boolean = False
    ''' <summary>
    ''' The last data folder given to ComponentData or LibrariesData; used when a data class gets no folder.
    ''' </summary>
    Public DataFodlerPath As String = New CUtility().DataPath

    Private mvarEncryptor As TripleDES

    ''' <summary>
    ''' The PropertyDataType IDs of HyDrawData.
    ''' </summary>
    Public Enum EnumPropertyDataType
        Text = 1
        Number = 2
        Currency = 3
        YesNo = 4
    End Enum

    Public ReadOnly Property is64BitProcess() As Boolean
        Get
            Return Environment.Is64BitProcess
        End Get
    End Property

    ''' <summary>
    ''' True when the Access database engine (ACE 16.0 OLE DB provider) is registered for 32-bit
    ''' programs only.
    ''' </summary>
    Public Function Is32BitAccess() As Boolean
        Const ProviderKey As String = "SOFTWARE\Classes\Microsoft.ACE.OLEDB.16.0"
        Try
            Using oKey32 = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey(ProviderKey),
                  oKey64 = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64).OpenSubKey(ProviderKey)
                Return oKey32 IsNot Nothing AndAlso oKey64 Is Nothing
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the settings into outility and the SQL-mode globals. Any failure falls back to Access mode.
    ''' </summary>
    Public Sub GetUtility()
        Try
            outility = New CUtility
            UseSQLLibrary = outility.UseSQLLibrary
            SQLServerName = outility.SQLServerName
            SQLUserName = outility.SQLUserName
            SQLPassword = outility.SQLPassword
        Catch ex As Exception
            UseSQLLibrary = False
            SQLServerName = String.Empty
            SQLUserName = String.Empty
            SQLPassword = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Prepares DecryptText (TripleDES, key and IV made from the product's key phrase).
    ''' </summary>
    Public Sub SetEncryptor()
        If mvarEncryptor IsNot Nothing Then Exit Sub
        Using oHash As MD5 = MD5.Create
            mvarEncryptor = TripleDES.Create
            mvarEncryptor.Key = oHash.ComputeHash(Encoding.UTF8.GetBytes("HyDraw Library Manager"))
            mvarEncryptor.IV = oHash.ComputeHash(Encoding.UTF8.GetBytes("VEST")).Take(8).ToArray
        End Using
    End Sub

    ''' <summary>
    ''' Decrypts a Base64 TripleDES text of the settings. Text that is not such a text (e.g. a plain
    ''' user name) is returned as it is.
    ''' </summary>
    Public Function DecryptText(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return String.Empty
        Try
            SetEncryptor()
            Dim oBytes() As Byte = Convert.FromBase64String(text)
            Using oDecryptor As ICryptoTransform = mvarEncryptor.CreateDecryptor
                Return Encoding.UTF8.GetString(oDecryptor.TransformFinalBlock(oBytes, 0, oBytes.Length))
            End Using
        Catch ex As Exception
            Return text
        End Try
    End Function

    ''' <summary>
    ''' A SQL text literal: 'O''Neil' for O'Neil.
    ''' </summary>
    Public Function AddQuotes(ByVal value As String) As String
        Return "'" & Replace(If(value, String.Empty), "'", "''") & "'"
    End Function

    ''' <summary>
    ''' A SQL Boolean literal: True/False for Access, 1/0 for SQL Server.
    ''' </summary>
    Public Function GetBooleanValue(ByVal value As Boolean) As String
        If UseSQLLibrary Then Return If(value, "1", "0")
        Return If(value, "True", "False")
    End Function

    ''' <summary>
    ''' The SQL Boolean literal of a "Yes"/"No" text (Yes or True, any case, is True).
    ''' </summary>
    Public Function GetYesNoValue(ByVal value As String) As String
        Dim oValue As String = If(value, String.Empty).Trim.ToUpperInvariant
        Return GetBooleanValue(oValue = "YES" OrElse oValue = "TRUE")
    End Function

    ''' <summary>
    ''' The column type for DDL. The code names Access types (COUNTER, long, Integer, Number, Double,
    ''' TEXT(n), LOGICAL, YESNO, GUID); they are given as they are for Access and mapped for SQL Server.
    ''' </summary>
    Public Function GetDataType(ByVal accessType As String) As String
        If Not UseSQLLibrary Then Return accessType
        Dim oType As String = accessType.Trim.ToUpperInvariant
        If oType.StartsWith("TEXT(") Then Return "NVARCHAR" & oType.Substring(4)
        Select Case oType
            Case "COUNTER" : Return "INT IDENTITY(1,1)"
            Case "LONG", "INTEGER" : Return "INT"
            Case "NUMBER", "DOUBLE" : Return "FLOAT"
            Case "LOGICAL", "YESNO" : Return "BIT"
            Case "GUID" : Return "UNIQUEIDENTIFIER"
        End Select
        Return accessType
    End Function

    Public Function IsYesNoDataType(ByVal dataTypeID As Integer) As Boolean
        Return dataTypeID = EnumPropertyDataType.YesNo
    End Function

End Module
