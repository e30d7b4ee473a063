Imports System.Data
Imports HyDrawSystem
Imports HyDrawSystem.Utilities

''' <summary>
''' The reads that the CAD plug-in (003) asks of a connection type by application and library:
''' Electrical lines take the wire properties, the INTERNAL and HYBRID libraries the drill-hole
''' properties, and any other library the pipe properties.
''' </summary>
Partial Public Class ConnectionLineData

    ''' <summary>
    ''' Model properties of the connection type for the application and library. An empty
    ''' LibraryName is replaced by the default library of HyDrawData, which the caller then sees.
    ''' </summary>
    Public Function GetConnectionModelPropertiesTable(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType, ByVal Application As String, ByRef LibraryName As String) As Properties
        Select Case GetLineKind(Application, LibraryName)
            Case "Electrical"
                Return GetConnectionModelPropertiesForAppsElectrical(ConnectionTypeIntName, unitType)
            Case "Internal"
                Return GetConnectionModelPropertiesForAppsInternal(ConnectionTypeIntName, unitType)
            Case Else
                Return GetConnectionModelPropertiesForAppsExternal(ConnectionTypeIntName, unitType)
        End Select
    End Function

    ''' <summary>
    ''' Design properties of the connection type, chosen as in GetConnectionModelPropertiesTable.
    ''' </summary>
    Public Function GetConnectionDesignPropertiesNew(ByVal ConnectionTypeIntName As String, ByVal unitType As Utilities.EnumUnitType, ByVal Application As String, ByRef LibraryName As String) As Properties
        Select Case GetLineKind(Application, LibraryName)
            Case "Electrical"
                Return GetConnectionDesignPropertiesForAppsNewElectrical(ConnectionTypeIntName, unitType)
            Case "Internal"
                Return GetConnectionDesignPropertiesForAppsInternal(ConnectionTypeIntName, unitType)
            Case Else
                Return GetConnectionDesignPropertiesForAppsExternal(ConnectionTypeIntName, unitType)
        End Select
    End Function

    ''' <summary>
    ''' PropertyID, InternalName and DisplayName of the display properties linked to the
    ''' connection type, chosen as in GetConnectionModelPropertiesTable.
    ''' </summary>
    Public Function GetConnectionLinkedDisplayPropertiesNew(ByVal ConnID As Integer, ByVal Application As String, ByRef LibraryName As String) As DataTable
        Select Case GetLineKind(Application, LibraryName)
            Case "Electrical"
                Return GetConnectionLinkedDisplayPropertiesNewElectrical(ConnID)
            Case "Internal"
                Return GetConnectionLinkedDisplayPropertiesInternal(ConnID)
            Case Else
                Return GetConnectionLinkedDisplayPropertiesExternal(ConnID)
        End Select
    End Function

    ''' <summary>
    ''' The ConnectionDisplayPropertyInfo rows (ordered by PropIndex) of every display property
    ''' whose ID is in the first column of DisplayPropIDs, one display property after the other.
    ''' </summary>
    Public Function GetDisplayPropertyInfo(ByVal DisplayPropIDs As DataTable) As DataTable
        Dim oInfo As New DataTable("DisplayPropertyInfo")
        For Each oRow As DataRow In DisplayPropIDs.Rows
            Dim oRows As DataTable = GetDisplayPropertyInfo(CInt(oRow.Item(0)))
            If oRows IsNot Nothing Then oInfo.Merge(oRows)
        Next
        Return oInfo
    End Function

    ''' <summary>
    ''' InternalName and isVisible of every link of a connection display property to a line type.
    ''' </summary>
    Public Function GetConnectionDisplayPropertyVisibility() As DataTable
        Dim strSQL As String = "Select ConnectionDisplayProperties.InternalName, LinkedPhysicalConnectionDisplayProperties.isVisible FROM ConnectionDisplayProperties, LinkedPhysicalConnectionDisplayProperties WHERE ConnectionDisplayProperties.PropertyID = LinkedPhysicalConnectionDisplayProperties.PropertyID"
        Return FillUsingAdapterAndReturnDataTable(strSQL, "ConnectionDisplayPropertyVisibility")
    End Function

    Private Function GetLineKind(ByVal Application As String, ByRef LibraryName As String) As String
        If String.IsNullOrEmpty(LibraryName) AndAlso mvarHyDrawGenData IsNot Nothing Then
            LibraryName = mvarHyDrawGenData.GetDefaultLibrary()
        End If
        Dim strApplication As String = If(Application, String.Empty).Trim.ToUpperInvariant
        If strApplication = "ELECTRICAL" OrElse strApplication = oResManager.GetString("Electrical").ToUpperInvariant Then Return "Electrical"
        Dim strLibrary As String = If(LibraryName, String.Empty).Trim.ToUpperInvariant
        If strLibrary = "INTERNAL" OrElse strLibrary = "HYBRID" Then Return "Internal"
        Return "External"
    End Function

End Class
