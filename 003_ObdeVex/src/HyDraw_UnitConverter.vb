' Stands in for HyDraw_UnitConverter.HyDrawUnit (unit conversion), part of an assembly that is not in
' the repository. The conversion factors and precisions are those of HyDrawData.

Namespace Global.HyDraw_UnitConverter

    Public Class HyDrawUnit

        ''' <summary>
        ''' Converts a value between two units given by internal name, for example "100", "mm", "in"
        ''' gives "3.94" (see HyDrawGenData.GetConvertedValue).
        ''' </summary>
        Public Function GetConvertedValue(ByVal Value As String, ByVal UnitInternalName As String, ByVal AlternateUnitInternalName As String) As String
            Using oGenData As New HyDrawCAD_DataInterface.HyDrawGenData
                Return oGenData.GetConvertedValue(Value, oGenData.GetUnitDisplayName(UnitInternalName), oGenData.GetUnitDisplayName(AlternateUnitInternalName))
            End Using
        End Function
    End Class

End Namespace
