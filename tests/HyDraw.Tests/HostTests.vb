Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The plug-in started in the CAD host stand-in, as the README starts it: the host loads ObdeVex.dll,
''' opens the sample drawing, and takes DUMP and QUIT from its standard input.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub PluginStartsListsTheDrawingAndStops()
        Using df As New DataFolder()
            ' The host's build output, beside this one (artifacts or the default bin layout).
            Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
            Dim strHost As String = strBin.Replace("tests/HyDraw.Tests", "stubs/AutoCAD/Host").Replace("bin/HyDraw.Tests", "bin/AcadHost")
            Dim oStart As New ProcessStartInfo("mono", """" & Path.Combine(strHost, "AcadHost.exe") & """ """ & Path.Combine(strBin, "ObdeVex.dll") & """ """ &
                                               Path.Combine(strHost, "Sample.dwg.txt") & """") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            oStart.EnvironmentVariables("MONO_IOMAP") = "all"
            Using oHost As Process = Process.Start(oStart)
                oHost.StandardInput.Write("DUMP" & vbLf & "QUIT" & vbLf)
                oHost.StandardInput.Close()
                Dim strOut As String = oHost.StandardOutput.ReadToEnd()
                Assert.True(oHost.WaitForExit(60000))

                Assert.Contains("Initialize ObdeVex.ConnectionsManager: done (overruling on)", strOut)
                Assert.Contains("3C BlockReference layer=HyDraw_Symbols color=BYLAYER linetype=ByLayer block=PUMP at=0,30", strOut)
                Assert.Contains("xdata VESTHyDraw: <HyDrawSymbol><Property InternalName=""ComponentTypeGroup"" Value=""Pump"" />", strOut)
                Assert.Contains("Terminate ObdeVex.ConnectionsManager: done (overruling off)", strOut)
                Assert.Equal(0, oHost.ExitCode)
            End Using
        End Using
    End Sub

End Class
