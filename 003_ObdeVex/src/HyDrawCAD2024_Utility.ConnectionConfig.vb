' Stands in for HyDrawCAD2024_Utility.ConnectionConfig (the connection types the plug-in draws), part
' of an assembly that is not in the repository. The types are read from the ConnectionType table of
' HyDrawData through the data library.
Imports System.Data

Namespace Global.HyDrawCAD2024_Utility

    ''' <summary>
    ''' The connection types of HyDrawData, read on New.
    ''' </summary>
    Public Class ConnectionConfig
        Private mvarConnectionLines As New Connections

        ''' <summary>
        ''' One configured connection type (a ConnectionType row).
        ''' </summary>
        Public Class ConnectionLine
            Public InternalName As String = String.Empty
            ''' <summary>
            ''' The display name.
            ''' </summary>
            Public ConnectionTypeName As String = String.Empty
            ''' <summary>
            ''' The connector type written to a drawn line: the internal name (Pressure, Tank, ...).
            ''' </summary>
            Public ConnectionType As String = String.Empty
            ''' <summary>
            ''' 1 Hydraulic, 2 Pneumatic, 3 Electrical.
            ''' </summary>
            Public ApplicationID As Integer = 1
            Public Layer As String = String.Empty
            ''' <summary>
            ''' A colour index as text, or BYLAYER.
            ''' </summary>
            Public LineColor As String = "BYLAYER"
            Public ConnectionLineColor As String = "BYLAYER"
            Public LinePattern As String = "CONTINUOUS"
            ''' <summary>
            ''' The weight in mm as text, or BYLAYER (stored as 9999).
            ''' </summary>
            Public LineWeight As String = "BYLAYER"
            Public LineTypeScale As String = "1"
        End Class

        ''' <summary>
        ''' The configured connection types, looked up by name.
        ''' </summary>
        Public Class Connections
            Public ConnectionTypes As ConnectionLine() = New ConnectionLine() {}

            ''' <summary>
            ''' The internal name of the type whose display name is Name (case ignored), or Name.
            ''' </summary>
            Public Function InternalNameByName(ByVal Name As String) As String
                For Each oLine As ConnectionLine In ConnectionTypes
                    If String.Equals(oLine.ConnectionTypeName, Name, StringComparison.OrdinalIgnoreCase) Then Return oLine.InternalName
                Next
                Return Name
            End Function

            ''' <summary>
            ''' The application ID of the type with this internal name (case ignored), or 0.
            ''' </summary>
            Public Function GetApplicationType(ByVal InternalName As String) As Integer
                For Each oLine As ConnectionLine In ConnectionTypes
                    If String.Equals(oLine.InternalName, InternalName, StringComparison.OrdinalIgnoreCase) Then Return oLine.ApplicationID
                Next
                Return 0
            End Function
        End Class

        Public Sub New()
            Dim oTable As DataTable = Nothing
            Try
                Using oConnectionData As New HyDrawCAD_DataInterface.ConnectionLineData
                    oTable = oConnectionData.GetConnectionTypesForAPPS(HyDrawSystem.Utilities.EnumUnitType.Metric)
                End Using
            Catch ex As System.Exception
            End Try
            If oTable Is Nothing Then Exit Sub

            Dim oLines As New List(Of ConnectionLine)
            For Each oRow As DataRow In oTable.Rows
                Dim oLine As New ConnectionLine
                oLine.InternalName = oRow("InternalName").ToString
                oLine.ConnectionTypeName = oRow("ConnectionType").ToString
                oLine.ConnectionType = oLine.InternalName
                If Not IsDBNull(oRow("ApplicationID")) Then oLine.ApplicationID = CInt(oRow("ApplicationID"))
                oLine.Layer = oRow("Layer").ToString
                If oRow("Color").ToString <> String.Empty Then oLine.LineColor = oRow("Color").ToString
                oLine.ConnectionLineColor = oLine.LineColor
                If oRow("LinePattern").ToString <> String.Empty Then oLine.LinePattern = oRow("LinePattern").ToString
                If oRow("LineWeight").ToString <> String.Empty AndAlso oRow("LineWeight").ToString <> "9999" Then oLine.LineWeight = oRow("LineWeight").ToString
                If oTable.Columns.Contains("LineTypeScale") AndAlso oRow("LineTypeScale").ToString <> String.Empty Then oLine.LineTypeScale = Convert.ToString(oRow("LineTypeScale"), System.Globalization.CultureInfo.InvariantCulture)
                oLines.Add(oLine)
            Next
            mvarConnectionLines.ConnectionTypes = oLines.ToArray
        End Sub

        Public ReadOnly Property ConnectionLines As Connections
            Get
                Return mvarConnectionLines
            End Get
        End Property

        ''' <summary>
        ''' The display names of the connection types.
        ''' </summary>
        Public ReadOnly Property ConnectionLinesLst As String()
            Get
                Return Array.ConvertAll(mvarConnectionLines.ConnectionTypes, Function(oLine) oLine.ConnectionTypeName)
            End Get
        End Property
    End Class

End Namespace
