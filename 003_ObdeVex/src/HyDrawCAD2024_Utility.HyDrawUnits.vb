' Stands in for HyDrawCAD2024_Utility.HyDrawUnits (the unit categories and units), part of an
' assembly that is not in the repository. The units are read from HyDrawData through the data library.
Imports System.Data
Imports Autodesk.AutoCAD.ApplicationServices
Imports HyDrawSystem.Utilities

Namespace Global.HyDrawCAD2024_Utility

    ''' <summary>
    ''' The unit categories of HyDrawData. A category is read the first time it is asked for.
    ''' </summary>
    Public Class HyDrawUnits
        Private mvarShowErrors As Boolean
        Private mvarCategories As UnitCategories

        ''' <summary>
        ''' A unit of a category.
        ''' </summary>
        Public Class Unit
            Public InternalName As String = String.Empty
            Public DisplayName As String = String.Empty
            Public Precision As Integer = 0
        End Class

        ''' <summary>
        ''' A unit category with its default units. The primary unit of a unit system is its default
        ''' unit; the alternate unit is the default unit of the other system, or empty when both are
        ''' the same unit.
        ''' </summary>
        Public Class UnitCategory
            Public ID As Integer
            Public InternalName As String = String.Empty
            Public DisplayName As String = String.Empty
            Public PrimaryUnitImperial As String = String.Empty
            Public AlternateUnitImperial As String = String.Empty
            Public PrimaryUnitMetric As String = String.Empty
            Public AlternateUnitMetric As String = String.Empty
            Private mvarUnits As New Dictionary(Of String, Unit)(StringComparer.OrdinalIgnoreCase)

            Public Sub AddUnit(ByVal oUnit As Unit)
                mvarUnits(oUnit.InternalName) = oUnit
            End Sub

            ''' <summary>
            ''' The unit of the category with this internal name, or Nothing.
            ''' </summary>
            Public Function UnitByInternalName(ByVal InternalName As String) As Unit
                Dim oUnit As Unit = Nothing
                If InternalName IsNot Nothing Then mvarUnits.TryGetValue(InternalName, oUnit)
                Return oUnit
            End Function
        End Class

        ''' <summary>
        ''' The categories read so far, by ID.
        ''' </summary>
        Public Class UnitCategories
            Private mvarOwner As HyDrawUnits
            Private mvarItems As New Dictionary(Of Integer, UnitCategory)

            Public Sub New(ByVal oOwner As HyDrawUnits)
                mvarOwner = oOwner
            End Sub

            ''' <summary>
            ''' The category with this ID, or Nothing when HyDrawData has none.
            ''' </summary>
            Public Function UnitCategory(ByVal CategoryID As Integer) As UnitCategory
                If Not mvarItems.ContainsKey(CategoryID) Then mvarItems(CategoryID) = mvarOwner.ReadCategory(CategoryID)
                Return mvarItems(CategoryID)
            End Function
        End Class

        ''' <summary>
        ''' The units are those of HyDrawData, the same for every drawing. With ShowErrors, a failure
        ''' to read HyDrawData is shown in a message box.
        ''' </summary>
        Public Sub New(ByVal acDocument As Document, Optional ByVal ShowErrors As Boolean = True)
            mvarShowErrors = ShowErrors
            mvarCategories = New UnitCategories(Me)
        End Sub

        Public ReadOnly Property Categories As UnitCategories
            Get
                Return mvarCategories
            End Get
        End Property

        Private Function ReadCategory(ByVal CategoryID As Integer) As UnitCategory
            Try
                Using oGenData As New HyDrawCAD_DataInterface.HyDrawGenData
                    Dim oCategoryName As String = oGenData.GetUnitCategory(CategoryID)
                    If String.IsNullOrEmpty(oCategoryName) Then Return Nothing
                    Dim oCategory As New UnitCategory
                    oCategory.ID = CategoryID
                    oCategory.DisplayName = oCategoryName
                    Dim iImperialID As Integer = oGenData.GetDefaultUnitID(CategoryID, EnumUnitType.Imperial)
                    Dim iMetricID As Integer = oGenData.GetDefaultUnitID(CategoryID, EnumUnitType.Metric)
                    oCategory.PrimaryUnitImperial = oGenData.GetUnitInternalName(iImperialID)
                    oCategory.PrimaryUnitMetric = oGenData.GetUnitInternalName(iMetricID)
                    If iImperialID <> iMetricID Then
                        oCategory.AlternateUnitImperial = oCategory.PrimaryUnitMetric
                        oCategory.AlternateUnitMetric = oCategory.PrimaryUnitImperial
                    End If
                    Dim oUnits As DataTable = oGenData.GetUnitsByCategoryID(CategoryID)
                    If oUnits IsNot Nothing Then
                        For Each oRow As DataRow In oUnits.Rows
                            Dim oUnit As New Unit
                            oUnit.DisplayName = oRow("Unit").ToString
                            oUnit.InternalName = oRow("InternalName").ToString
                            If Not IsDBNull(oRow("UnitPrecision")) Then oUnit.Precision = CInt(oRow("UnitPrecision"))
                            oCategory.AddUnit(oUnit)
                        Next
                    End If
                    Return oCategory
                End Using
            Catch ex As System.Exception
                If mvarShowErrors Then MsgBox(ex.Message, MsgBoxStyle.OkOnly, "HyDraw")
                Return Nothing
            End Try
        End Function
    End Class

End Namespace
