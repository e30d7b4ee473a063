' Stand-in for the CAD host's internal utilities (Autodesk.AutoCAD.Internal.Utils) that the plug-in
' calls after a command: a fresh command prompt and focus back to the drawing.
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.Internal

    Public NotInheritable Class Utils
        Private Sub New()
        End Sub
        ''' <summary>Writes a new "Command: " prompt to the host's output.</summary>
        Public Shared Sub PostCommandPrompt()
            Editor.Output.Write(vbLf & "Command: ")
            Editor.Output.Flush()
        End Sub
        ''' <summary>There is no drawing window to focus in the console host.</summary>
        Public Shared Sub SetFocusToDwgView()
        End Sub
    End Class

End Namespace
