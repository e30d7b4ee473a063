' Stands in for the VestLocalization assembly (the UI text resources), which is not in the repository.
Imports System.IO

Namespace Global.VestLocalization

    ''' <summary>
    ''' Gives UI text by key from the English strings file data\Strings.en.txt beside this assembly
    ''' (one "Key=Text" per line). The file is read once per process. A key is the English text in
    ''' Pascal case, e.g. "Select folder" has the key SelectFolder.
    ''' </summary>
    Partial Public Class ResManager
        Private Shared mvarStrings As Dictionary(Of String, String)

        Public Sub New()
            If mvarStrings Is Nothing Then mvarStrings = ReadStrings()
        End Sub

        ''' <summary>
        ''' A key that the file lacks is returned as it is.
        ''' </summary>
        Public Function GetString(ByVal key As String) As String
            Dim oText As String = Nothing
            If key IsNot Nothing AndAlso mvarStrings.TryGetValue(key, oText) Then Return oText
            Return key
        End Function

        ''' <summary>
        ''' Replaces the text of every control (nested ones too) and the window title by the
        ''' resource text whose key is made from that text; text without a resource stays.
        ''' </summary>
        Public Sub UpdateFromResourceFile(ByVal oControls As Control.ControlCollection, ByRef text As String)
            text = Translate(text)
            For Each oControl As Control In oControls
                oControl.Text = Translate(oControl.Text)
                UpdateFromResourceFile(oControl.Controls, oControl.Text)
            Next
        End Sub

        Private Function Translate(ByVal text As String) As String
            Dim oText As String = Nothing
            If mvarStrings.TryGetValue(KeyOf(text), oText) Then Return oText
            Return text
        End Function

        ''' <summary>
        ''' "Browse..." gives Browse, "Location for backup" gives LocationForBackup.
        ''' </summary>
        Private Shared Function KeyOf(ByVal text As String) As String
            Dim oKey As New System.Text.StringBuilder
            For Each oWord As String In System.Text.RegularExpressions.Regex.Split(If(text, String.Empty), "[^A-Za-z0-9]+")
                If oWord <> String.Empty Then oKey.Append(Char.ToUpperInvariant(oWord(0))).Append(oWord.Substring(1))
            Next
            Return oKey.ToString
        End Function

        Private Shared Function ReadStrings() As Dictionary(Of String, String)
            Dim oStrings As New Dictionary(Of String, String)(StringComparer.Ordinal)
            Dim oFile As String = Path.Combine(Path.GetDirectoryName(GetType(ResManager).Assembly.Location), "data", "Strings.en.txt")
            If File.Exists(oFile) Then
                For Each oLine As String In File.ReadAllLines(oFile)
                    Dim nPos As Integer = oLine.IndexOf("="c)
                    If nPos > 0 AndAlso Not oLine.StartsWith("#") Then oStrings(oLine.Substring(0, nPos).Trim) = oLine.Substring(nPos + 1)
                Next
            End If
            Return oStrings
        End Function
    End Class

End Namespace
