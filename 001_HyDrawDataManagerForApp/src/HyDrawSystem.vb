' Stands in for the HyDrawSystem assembly (the HyDraw object model), which is not in the repository.
' Only the members that the data library calls are written here.
Namespace Global.HyDrawSystem

    Namespace Utilities
        ''' <summary>
        ''' The unit system in which values are shown and stored.
        ''' </summary>
        Public Enum EnumUnitType
            Metric = 0
            Imperial = 1
        End Enum
    End Namespace

    ''' <summary>
    ''' One named property of a model, a design or a connection.
    ''' </summary>
    Partial Public Class PropertySpec
        ''' <summary>
        ''' Data type of a property. The values are the PropertyDataType IDs of HyDrawData
        ''' (1 Text, 2 Number, 3 Currency, 4 Yes/No); the other names are aliases that the code uses.
        ''' </summary>
        Public Enum EnumDataType
            Text = 1
            Number = 2
            Currency = 3
            YesNo = 4
            ' Numbers with a unit.
            dtNumeric = 2
            DtReal = 2
            NumericEng = 2
            ListType_R = 2
            Designnumber = 2
            Numeric = 2
            [Double] = 2
            vDouble = 2
            DualUnitList = 2
            ' A value picked from a selection list.
            List = 5
            Logical = 4
        End Enum

        Public InternalName As String = String.Empty
        Public Name As String = String.Empty
        Public Value As String = String.Empty
        Public InitalValue As String = String.Empty
        Public Datatype As EnumDataType = EnumDataType.Text
        Public Visible As Boolean = True
        Public Displayable As Boolean = False
        Public SortKey As Integer = 0
        Public UnitCategory As Integer = 0

        ''' <summary>
        ''' Yes/True/1 (any case) give True; anything else gives False.
        ''' </summary>
        Public Function ValueToBoolean() As Boolean
            Dim oValue As String = If(Value, String.Empty).Trim.ToUpperInvariant
            Return oValue = "YES" OrElse oValue = "TRUE" OrElse oValue = "1" OrElse oValue = "-1"
        End Function
    End Class

    ''' <summary>
    ''' An ordered set of PropertySpec, looked up by index or by internal name (case ignored).
    ''' </summary>
    Partial Public Class Properties
        Implements IEnumerable

        Private mvarItems As New List(Of PropertySpec)

        Public Sub AddProperty(ByVal oProperty As PropertySpec)
            mvarItems.Add(oProperty)
        End Sub

        Public ReadOnly Property PropertyCount() As Integer
            Get
                Return mvarItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As PropertySpec
            Get
                Return mvarItems(index)
            End Get
        End Property

        ''' <summary>
        ''' Throws KeyNotFoundException when no property has this internal name.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal internalName As String) As PropertySpec
            Get
                Dim oProperty As PropertySpec = Find(internalName)
                If oProperty Is Nothing Then Throw New KeyNotFoundException("Property " & internalName & " not found.")
                Return oProperty
            End Get
        End Property

        Public Function PropertyExists(ByVal internalName As String) As Boolean
            Return Find(internalName) IsNot Nothing
        End Function

        Private Function Find(ByVal internalName As String) As PropertySpec
            Return mvarItems.Find(Function(p) String.Equals(p.InternalName, internalName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mvarItems.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The model properties of a component, accessory or port.
    ''' </summary>
    Partial Public Class ModelData
        Inherits Properties
    End Class

    Partial Public Class Accessory
        Public ModelData As New ModelData
        Public ComponentType As String = String.Empty
    End Class

    Partial Public Class Accessories
        Inherits System.Collections.ObjectModel.Collection(Of Accessory)
    End Class

End Namespace
