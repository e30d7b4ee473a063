' Stands in for the part of the HyDrawSystem assembly (the HyDraw object model) that only the CAD
' plug-in (003) uses: a connection line with its properties and display properties.
Namespace Global.HyDrawSystem

    Partial Public Class PropertySpec
        ''' <summary>
        ''' When set, the property is edited by picking one value of SelectionList.
        ''' </summary>
        Public ShowList As Boolean = False
        Public SelectionList As String() = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal internalName As String, ByVal name As String, ByVal value As String)
            Me.InternalName = internalName
            Me.Name = name
            Me.Value = value
            Me.InitalValue = value
        End Sub
    End Class

    Partial Public Class Properties
        Public ReadOnly Property Count() As Integer
            Get
                Return PropertyCount
            End Get
        End Property
    End Class

    Partial Public Class Accessories
        ''' <summary>
        ''' With OnlyIfAbsent set, an accessory that the collection already holds is not added again.
        ''' </summary>
        Public Overloads Sub Add(ByVal oAccessory As Accessory, ByVal OnlyIfAbsent As Boolean)
            If OnlyIfAbsent AndAlso Contains(oAccessory) Then Exit Sub
            Add(oAccessory)
        End Sub
    End Class

    ''' <summary>
    ''' The design properties of a connection, with its design note.
    ''' </summary>
    Public Class DesignData
        Inherits Properties
        Public DesignNote As String = String.Empty
    End Class

    ''' <summary>
    ''' The internal properties of a connection (Connection, ConnectionType, ConnectorType, ItemID, ...).
    ''' </summary>
    Public Class InternalProps
        Inherits Properties

        ''' <summary>
        ''' The first property whose display name or internal name is Name (case ignored), or Nothing.
        ''' </summary>
        Public Function GetPropertyByName(ByVal Name As String) As PropertySpec
            For Each oProperty As PropertySpec In Me
                If String.Equals(oProperty.Name, Name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(oProperty.InternalName, Name, StringComparison.OrdinalIgnoreCase) Then Return oProperty
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Whether a display property is shown in the drawing. The values are those of a Boolean
    ''' converted to a number (True -1, False 0).
    ''' </summary>
    Public Enum DisplayState
        Hidden = 0
        Visible = -1
        Shown = -1
    End Enum

    ''' <summary>
    ''' One display property (a label shown beside a connection).
    ''' </summary>
    Public Class DisplayPropertySpec
        Public InternalName As String = String.Empty
        Public Name As String = String.Empty
        Public Visible As DisplayState = DisplayState.Hidden
        Public IsDesignProperty As Boolean = False

        Public Sub New()
        End Sub

        Public Sub New(ByVal internalName As String, ByVal name As String, ByVal visible As DisplayState)
            Me.InternalName = internalName
            Me.Name = name
            Me.Visible = visible
        End Sub
    End Class

    ''' <summary>
    ''' The display properties of a connection, in the order they were added.
    ''' </summary>
    Public Class DisplayProperties
        Implements IEnumerable

        Private mvarItems As New List(Of DisplayPropertySpec)

        Public Sub Add(ByVal oDisplayProperty As DisplayPropertySpec)
            mvarItems.Add(oDisplayProperty)
        End Sub

        Public Sub Add(ByVal internalName As String, ByVal name As String, ByVal visible As DisplayState)
            mvarItems.Add(New DisplayPropertySpec(internalName, name, visible))
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return mvarItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As DisplayPropertySpec
            Get
                Return mvarItems(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mvarItems.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' What a connection shows in the drawing: its shape (the polyline handle), type, label,
    ''' display properties and the net it belongs to.
    ''' </summary>
    Public Class Symbol
        Public ShapeID As Long = 0
        Public SymbolType As New PropertySpec
        Public PhysicalConnection As New PropertySpec
        Public ItemID As New PropertySpec
        Public ConnectionNet As String = String.Empty
        Public DisplayProperties As New DisplayProperties
    End Class

    ''' <summary>
    ''' A connection line of a HyDraw system with its model, design and internal properties.
    ''' </summary>
    Public Class Connection
        Public InternalProperties As New InternalProps
        Public ModelData As New ModelData
        Public DesignData As New DesignData
        Public Symbol As New Symbol
        Public Accessories As New Accessories
    End Class

End Namespace
