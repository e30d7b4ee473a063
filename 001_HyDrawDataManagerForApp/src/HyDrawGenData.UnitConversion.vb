Partial Public Class HyDrawGenData

    ''' <summary>
    ''' Converts a value from one unit to another, both given by display name (Unit.Unit), with the
    ''' UnitConversion factor and rounded to the precision of the target unit. Example: "100", "mm",
    ''' "in" with factor 0.03937 and precision 2 gives "3.94". A value that is not a number is
    ''' returned as it is.
    ''' </summary>
    Public Function GetConvertedValue(ByVal Value As String, ByVal Unit As String, ByVal AlternateUnit As String) As String
        Dim dblValue As Double
        If Not Double.TryParse(Value, dblValue) Then Return Value
        Dim iToUnitID As Integer = GetUnitID(AlternateUnit)
        Return Math.Round(dblValue * GetUnitConversionFactor(GetUnitID(Unit), iToUnitID), GetUnitPrecision(iToUnitID)).ToString
    End Function

End Class
