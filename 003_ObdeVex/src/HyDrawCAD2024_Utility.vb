' Stands in for the HyDrawCAD2024_Utility assembly (the plug-in's drawing settings), which is not in
' the repository. Only the members that the plug-in calls are written here.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Global.HyDrawCAD2024_Utility

    ''' <summary>
    ''' The drawing settings of the plug-in. A new instance holds the defaults (metric sizes);
    ''' CUtility.ReadData fills it from the library and the drawing.
    ''' </summary>
    Public Class Settings
        ''' <summary>
        ''' The unit system of a drawing. Imperial and Metric have the values of
        ''' HyDrawSystem.Utilities.EnumUnitType; the other names are aliases used by the code.
        ''' </summary>
        Public Enum EnumUnitType
            Metric = HyDrawSystem.Utilities.EnumUnitType.Metric
            Imperial = HyDrawSystem.Utilities.EnumUnitType.Imperial
            SystemInternational = Metric
            Feet = Imperial
            _Imperial = Imperial
        End Enum

        Public Property DrawingUnit As EnumUnitType = EnumUnitType.Metric
        ''' <summary>
        ''' 1 draws connections point by point; any other value routes them between two picked ports.
        ''' </summary>
        Public Property IsManualConnection As Integer = 0
        Public Property AutoInsert As Boolean = False
        Public Property ChangeSymbolColor As Boolean = False
        ''' <summary>
        ''' Radius of the junction dot.
        ''' </summary>
        Public Property ConnectorSize As Double = 0.75
        Public Property JumperOnIntersection As Boolean = True
        Public Property JumperRadius As Double = 1.5
        Public Property DisplayTextSize As Double = 2.5
        Public Property DisplayDualUnit As Boolean = False
        Public Property DisplayTextBothSide As Boolean = False
        Public Property MinConLengthDualDispText As Double = 50
        Public Property LineDistance As Double = 5
        Public Property DistanceBwLinesMM As Double = 5
        Public Property DistanceBwLinesIN As Double = 0.2
    End Class

    ''' <summary>
    ''' Reads the settings of a drawing and the symbol library folder.
    ''' </summary>
    Public Class CUtility
        Private mvarSymbolLibraryPath As String = Nothing
        Private Shared ReadOnly SettingNames As String() = {"DrawingUnit", "IsManualConnection", "AutoInsert", "ChangeSymbolColor", "ConnectorSize", "JumperOnIntersection", "JumperRadius", "DisplayTextSize", "DisplayDualUnit", "DisplayTextBothSide", "MinConLengthDualDispText", "LineDistance", "DistanceBwLinesMM", "DistanceBwLinesIN"}

        ''' <summary>
        ''' The folder of the default symbol library of HyDrawData (read once per instance).
        ''' </summary>
        Public ReadOnly Property SymbolLibraryPath As String
            Get
                If mvarSymbolLibraryPath Is Nothing Then
                    Using oGenData As New HyDrawGenData
                        mvarSymbolLibraryPath = oGenData.GetLibraryPath(oGenData.GetDefaultLibrary())
                    End Using
                End If
                Return mvarSymbolLibraryPath
            End Get
        End Property

        ''' <summary>
        ''' The settings of the drawing: the defaults of Settings, the unit system of HyDrawData, then
        ''' every value that the drawing stores as an xrecord named after the setting (for example
        ''' "DrawingUnit") in the extension dictionary of its named objects dictionary.
        ''' </summary>
        Public Shared Function ReadData(ByVal acDocument As Document) As Settings
            Dim oSettings As New Settings
            Try
                Using oGenData As New HyDrawGenData
                    oSettings.DrawingUnit = oGenData.GetCurrentDataUnitType()
                End Using
            Catch ex As System.Exception
            End Try
            If acDocument Is Nothing Then Return oSettings

            Dim oValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Using acTrans As OpenCloseTransaction = acDocument.Database.TransactionManager.StartOpenCloseTransaction()
                Try
                    Dim oNOD As DBDictionary = acTrans.GetObject(acDocument.Database.NamedObjectsDictionaryId, OpenMode.ForRead)
                    If Not oNOD.ExtensionDictionary.IsNull Then
                        Dim oExtDict As DBDictionary = acTrans.GetObject(oNOD.ExtensionDictionary, OpenMode.ForRead)
                        For Each strName As String In SettingNames
                            If Not oExtDict.Contains(strName) Then Continue For
                            Dim oRecord As Xrecord = TryCast(acTrans.GetObject(oExtDict.GetAt(strName), OpenMode.ForRead), Xrecord)
                            If oRecord IsNot Nothing AndAlso oRecord.Data IsNot Nothing Then
                                Dim oData As TypedValue() = oRecord.Data.AsArray()
                                If oData.Length > 0 Then oValues(strName) = oData(0).Value
                            End If
                        Next
                    End If
                    acTrans.Commit()
                Catch ex As System.Exception
                    acTrans.Abort()
                End Try
            End Using

            With oSettings
                If oValues.ContainsKey("DrawingUnit") Then .DrawingUnit = CInt(oValues("DrawingUnit").ToString)
                If oValues.ContainsKey("IsManualConnection") Then .IsManualConnection = CInt(oValues("IsManualConnection"))
                If oValues.ContainsKey("AutoInsert") Then .AutoInsert = CBool(oValues("AutoInsert"))
                If oValues.ContainsKey("ChangeSymbolColor") Then .ChangeSymbolColor = CBool(oValues("ChangeSymbolColor"))
                If oValues.ContainsKey("ConnectorSize") Then .ConnectorSize = CDbl(oValues("ConnectorSize"))
                If oValues.ContainsKey("JumperOnIntersection") Then .JumperOnIntersection = CBool(oValues("JumperOnIntersection"))
                If oValues.ContainsKey("JumperRadius") Then .JumperRadius = CDbl(oValues("JumperRadius"))
                If oValues.ContainsKey("DisplayTextSize") Then .DisplayTextSize = CDbl(oValues("DisplayTextSize"))
                If oValues.ContainsKey("DisplayDualUnit") Then .DisplayDualUnit = CBool(oValues("DisplayDualUnit"))
                If oValues.ContainsKey("DisplayTextBothSide") Then .DisplayTextBothSide = CBool(oValues("DisplayTextBothSide"))
                If oValues.ContainsKey("MinConLengthDualDispText") Then .MinConLengthDualDispText = CDbl(oValues("MinConLengthDualDispText"))
                If oValues.ContainsKey("LineDistance") Then .LineDistance = CDbl(oValues("LineDistance"))
                If oValues.ContainsKey("DistanceBwLinesMM") Then .DistanceBwLinesMM = CDbl(oValues("DistanceBwLinesMM"))
                If oValues.ContainsKey("DistanceBwLinesIN") Then .DistanceBwLinesIN = CDbl(oValues("DistanceBwLinesIN"))
            End With
            Return oSettings
        End Function
    End Class

    ''' <summary>
    ''' The colours of the plug-in's layers.
    ''' </summary>
    Public Class LayerSettings
        ''' <summary>
        ''' The colour index (as text) of a layer: the colour of the layer in the drawing, else the
        ''' colour of the connection type drawn on that layer in HyDrawData, else "7".
        ''' </summary>
        Public Function ReadLayerColorFromLayerXData(ByVal acDocument As Document, ByVal acTrans As Transaction, ByVal LayerName As String) As String
            Dim acLyrTbl As LayerTable = acTrans.GetObject(acDocument.Database.LayerTableId, OpenMode.ForRead)
            If acLyrTbl.Has(LayerName) Then
                Dim acLyrTblRec As LayerTableRecord = acTrans.GetObject(acLyrTbl.Item(LayerName), OpenMode.ForRead)
                Return acLyrTblRec.Color.ColorIndex.ToString
            End If
            For Each oLine As ConnectionConfig.ConnectionLine In New ConnectionConfig().ConnectionLines.ConnectionTypes
                If String.Equals(oLine.Layer, LayerName, StringComparison.OrdinalIgnoreCase) AndAlso IsNumeric(oLine.LineColor) Then Return oLine.LineColor
            Next
            Return "7"
        End Function
    End Class

End Namespace
