Imports System.Diagnostics
Imports System.IO
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' The plug-in started in the CAD host stand-in, as the README starts it: the host loads ObdeVex.dll,
''' opens a drawing, and takes its commands from its standard input.
''' </summary>
<Collection("CAD host")>
Public Class HostTests

    ''' <summary>Runs the host on a drawing with these input lines; returns what it printed.</summary>
    Private Shared Function RunHost(drawing As String, ParamArray input As String()) As String
        ' The host's build output, beside this one (artifacts or the default bin layout).
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        ' The host folder comes from this test's output folder by swapping path pieces, e.g.
        ' .../tests/HyDraw.Tests/bin/Debug/ becomes .../stubs/AutoCAD/Host/bin/Debug/; both
        ' patterns use forward slashes, and when neither matches the folder is left as it is.
        Dim strHost As String = strBin.Replace("tests/HyDraw.Tests", "stubs/AutoCAD/Host").Replace("bin/HyDraw.Tests", "bin/AcadHost")
        ' Host, plug-in and drawing are each quoted so spaces in paths survive; a Nothing drawing
        ' falls back to Sample.dwg.txt beside the host.
        Dim oStart As New ProcessStartInfo("mono", """" & Path.Combine(strHost, "AcadHost.exe") & """ """ & Path.Combine(strBin, "ObdeVex.dll") & """ """ &
                                           If(drawing, Path.Combine(strHost, "Sample.dwg.txt")) & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        Using oHost As Process = Process.Start(oStart)
            ' Every command goes in at once, one per line with a final line feed, and closing the
            ' stream gives the host end of input after the last one.
            oHost.StandardInput.Write(String.Join(vbLf, input) & vbLf)
            oHost.StandardInput.Close()
            ' Output is read to its end before waiting, so a full output pipe cannot stall the
            ' host while the test waits on it.
            Dim strOut As String = oHost.StandardOutput.ReadToEnd()
            Assert.True(oHost.WaitForExit(60000))
            Assert.True(oHost.ExitCode = 0, strOut)
            Return strOut
        End Using
    End Function

    ''' <summary>
    ''' With no drawing the host opens its sample; the input brackets one DUMP between the plug-in's
    ''' Initialize and Terminate reports.
    ''' </summary>
    <Fact>
    Public Sub PluginStartsListsTheDrawingAndStops()
        Using df As New DataFolder()
            Dim strOut As String = RunHost(Nothing, "DUMP", "QUIT")
            Assert.Contains("Initialize ObdeVex.ConnectionsManager: done (overruling on)", strOut)
            Assert.Contains("3C BlockReference layer=HyDraw_Symbols color=BYLAYER linetype=ByLayer block=PUMP at=0,30", strOut)
            Assert.Contains("xdata VESTHyDraw: <HyDrawSymbol><Property InternalName=""ComponentTypeGroup"" Value=""Pump"" />", strOut)
            Assert.Contains("Terminate ObdeVex.ConnectionsManager: done (overruling off)", strOut)
        End Using
    End Sub

    <Fact>
    Public Sub ASymbolMovedRightAfterOpeningTakesItsLineAndPickFirstReachesTheCommand()
        Dim file As String = Path.GetTempFileName()
        Using dwg As New PlugInDrawing()
            PlugInTests.DrawBehindCheck(dwg, "Pressure", "10.2,5", "39.8,25")
            Dim line As Polyline = dwg.Connections()(0)
            dwg.Doc.Database.SaveAs(file)
            ' MOVE takes SymbolB by handle, an empty line ending the selection, then 0,0 to 0,10,
            ' lifting B's left port from (40,25) to (40,35); PICKFIRST then preselects the line
            ' for STRETCHCON.
            Dim strOut As String = RunHost(file, "MOVE", dwg.SymbolB.Handle.ToString(), "", "0,0", "0,10", "DUMP",
                                           "PICKFIRST", line.Handle.ToString(), "", "STRETCHCON", "25,5", "QUIT")
            IO.File.Delete(file)
            ' The line must still start on A's port (10,5) and now end on B's moved port; [^\n]*
            ' keeps the match inside one dump row.
            Assert.Matches(line.Handle.ToString() & " Polyline .* 10,5 [^\n]* 40,35\n", strOut)
            Assert.DoesNotContain("Select a connection", strOut)
        End Using
    End Sub

    <Fact>
    Public Sub ALineBrokenByTheHostGivesTheNewPieceItsPropertiesAndLabel()
        Dim file As String = Path.GetTempFileName()
        Using dwg As New PlugInDrawing()
            PlugInTests.DrawBehindCheck(dwg, "Pressure", "10.2,5", "39.8,25")
            Dim line As Polyline = dwg.Connections()(0)
            Call New ObdeVex.ConnectionProperties(dwg.Doc).UpadateInternalPropertyValue(line, New HyDrawSystem.PropertySpec("ItemID", "Label", "L81"))
            dwg.Doc.Database.SaveAs(file)
            ' SAVE with an empty answer writes back to the same file, which is then reopened to
            ' inspect the new piece.
            Dim strOut As String = RunHost(file, "BREAKATPOINT", line.Handle.ToString(), "25,5", "DUMP", "SAVE", "", "QUIT")
            Assert.Contains("text=""{\H1x;L81}""", strOut)
            Dim doc2 = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Open(file)
            Try
                ' The test expects the piece the break makes at the handle three above the
                ' original line's.
                Dim piece As ObjectId = doc2.Database.GetObjectId(False, New Handle(line.Handle.Value + 3), 0)
                Assert.Equal("25,5 37.76,5 37.76,25 40,25 40,25", PlugInDrawing.Points(piece.GetObject(OpenMode.ForRead)))
                Dim props As String = PlugInDrawing.Props(piece)
                Assert.Contains("InternalName=""Connection"" DisplayName=""Connection"" Value=""Pressure""", props)
                Assert.Contains("InternalName=""ItemID"" DisplayName=""Label"" Value=""L81""", props)
            Finally
                ' In Finally, so a failed assert still closes the reopened drawing and removes the
                ' file.
                Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.Close(doc2)
                IO.File.Delete(file)
            End Try
        End Using
    End Sub

End Class
