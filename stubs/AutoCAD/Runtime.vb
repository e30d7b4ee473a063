' Stand-in for the CAD host's runtime layer (Autodesk.AutoCAD.Runtime): command attributes, the
' plug-in entry interface, the host exception, runtime classes and the overrule registry.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        Session = &H200000
    End Enum

    ''' <summary>Marks a method as a host command; the host finds commands by this attribute.</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Private mvarName As String
        Private mvarFlags As CommandFlags
        Public Sub New(ByVal globalName As String)
            mvarName = globalName
        End Sub
        Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
            mvarName = globalName
            mvarFlags = flags
        End Sub
        Public ReadOnly Property GlobalName As String
            Get
                Return mvarName
            End Get
        End Property
        Public ReadOnly Property Flags As CommandFlags
            Get
                Return mvarFlags
            End Get
        End Property
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    Friend Enum ErrorStatus
        OK = 0
        InvalidInput = 3
        KeyNotFound = 23
        NullObjectId = 51
        WasErased = 83
        NotOpenForWrite = 85
        DuplicateKey = 164
        NotApplicable = 146
        InvalidKey = 62
        FileNotFound = 90
    End Enum

    ''' <summary>The host's exception, carrying an ErrorStatus.</summary>
    Public Class Exception
        Inherits System.Exception
        Private mvarStatus As ErrorStatus
        Friend Sub New(ByVal status As ErrorStatus, ByVal message As String)
            MyBase.New(message)
            mvarStatus = status
        End Sub
    End Class

    ''' <summary>Runtime class of a host object: its .NET type and DXF name.</summary>
    Public Class RXClass
        Private Shared mvarClasses As New Dictionary(Of Type, RXClass)
        Private mvarType As Type
        Private Sub New(ByVal t As Type)
            mvarType = t
        End Sub
        Friend Shared Function [Get](ByVal t As Type) As RXClass
            SyncLock mvarClasses
                If Not mvarClasses.ContainsKey(t) Then mvarClasses(t) = New RXClass(t)
                Return mvarClasses(t)
            End SyncLock
        End Function
        Friend ReadOnly Property ManagedType As Type
            Get
                Return mvarType
            End Get
        End Property
        Public ReadOnly Property DxfName As String
            Get
                Select Case mvarType.Name
                    Case "Polyline" : Return "LWPOLYLINE"
                    Case "Polyline2d" : Return "POLYLINE"
                    Case "BlockReference" : Return "INSERT"
                    Case "DBText" : Return "TEXT"
                    Case "AttributeReference" : Return "ATTRIB"
                    Case "AttributeDefinition" : Return "ATTDEF"
                    Case "DBDictionary" : Return "DICTIONARY"
                    Case Else : Return mvarType.Name.ToUpperInvariant()
                End Select
            End Get
        End Property
    End Class

    Public Class RXObject
        Implements IDisposable
        Public Shared Function GetClass(ByVal t As Type) As RXClass
            Return RXClass.Get(t)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub
    End Class

    ''' <summary>
    ''' Base of the overrules. AddOverrule registers one for a runtime class; the host asks
    ''' FindOverrule for the overrule that applies to an object (its class or a base class, and its
    ''' XData filter) when it draws, shows grips, snaps or transforms it.
    ''' </summary>
    Public MustInherit Class Overrule
        Inherits RXObject
        Private Shared mvarRegistry As New List(Of KeyValuePair(Of RXClass, Overrule))
        Private Shared mvarOverruling As Boolean
        Private mvarXDataFilter As String

        Public Shared Function AddOverrule(ByVal targetClass As RXClass, ByVal overrule As Overrule, ByVal addAtLast As Boolean) As Boolean
            Dim entry As New KeyValuePair(Of RXClass, Overrule)(targetClass, overrule)
            If addAtLast Then mvarRegistry.Add(entry) Else mvarRegistry.Insert(0, entry)
            Return True
        End Function
        Public Shared Function RemoveOverrule(ByVal targetClass As RXClass, ByVal overrule As Overrule) As Boolean
            Return mvarRegistry.RemoveAll(Function(kv) kv.Key Is targetClass AndAlso kv.Value Is overrule) > 0
        End Function
        Public Shared Property Overruling As Boolean
            Get
                Return mvarOverruling
            End Get
            Set(value As Boolean)
                mvarOverruling = value
            End Set
        End Property
        ''' <summary>Limits the overrule to objects that carry XData of this application.</summary>
        Public Sub SetXDataFilter(ByVal appName As String)
            mvarXDataFilter = appName
        End Sub
        Friend Overridable Function IsApplicable(ByVal overruledSubject As RXObject) As Boolean
            If mvarXDataFilter Is Nothing Then Return True
            Dim obj As DBObject = TryCast(overruledSubject, DBObject)
            Return obj IsNot Nothing AndAlso obj.HasXDataFor(mvarXDataFilter)
        End Function
        ''' <summary>Host side: the first registered overrule of type T that applies to subject, or Nothing.</summary>
        Public Shared Function FindOverrule(Of T As Overrule)(ByVal subject As RXObject) As T
            If Not mvarOverruling OrElse subject Is Nothing Then Return Nothing
            For Each kv As KeyValuePair(Of RXClass, Overrule) In mvarRegistry.ToArray()
                Dim o As T = TryCast(kv.Value, T)
                If o IsNot Nothing AndAlso kv.Key.ManagedType.IsInstanceOfType(subject) AndAlso o.IsApplicable(subject) Then Return o
            Next
            Return Nothing
        End Function
    End Class

End Namespace
