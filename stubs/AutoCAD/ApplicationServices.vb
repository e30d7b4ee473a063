' Stand-in for the CAD host's application layer (Autodesk.AutoCAD.ApplicationServices): the
' Application with its system variables, the DocumentCollection with one active Document, document
' locks and the document/command events. The Public "host side" members (Open, Close,
' RunCommand, BeginCommand/EndCommand) are how the console host drives it.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports RtException = Autodesk.AutoCAD.Runtime.Exception

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Enum DocumentLockMode
        NotLocked = 0
        AutoWrite = 1
        NotLockedAutoWrite = 2
        ProtectedAutoWrite = 4
        Read = 8
        Write = 16
        ExclusiveWrite = 32
    End Enum

    Public Class CommandEventArgs
        Inherits EventArgs
        Private mvarName As String
        Public Sub New(ByVal globalCommandName As String)
            mvarName = globalCommandName
        End Sub
        Public ReadOnly Property GlobalCommandName As String
            Get
                Return mvarName
            End Get
        End Property
    End Class

    Public Class DocumentCollectionEventArgs
        Inherits EventArgs
        Private mvarDocument As Document
        Public Sub New(ByVal doc As Document)
            mvarDocument = doc
        End Sub
        Public ReadOnly Property Document As Document
            Get
                Return mvarDocument
            End Get
        End Property
    End Class

    Public Delegate Sub CommandEventHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
    Public Delegate Sub DocumentCollectionEventHandler(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

    Public Class DocumentLock
        Implements IDisposable
        Private mvarDocument As Document
        Friend Sub New(ByVal doc As Document)
            mvarDocument = doc
            doc.mvarLocks += 1
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If mvarDocument Is Nothing Then Return
            mvarDocument.mvarLocks -= 1
            mvarDocument = Nothing
        End Sub
    End Class

    ''' <summary>An open drawing: its Database, Editor and command state.</summary>
    Public Class Document
        Private mvarDatabase As Database
        Private mvarEditor As Editor
        Private mvarName As String
        Private mvarUserData As New Hashtable()
        Private mvarCommand As String = ""
        Private mvarDbmodStack As New Stack(Of Object)
        Friend mvarLocks As Integer
        Friend mvarCancelled As Boolean

        Public Event CommandWillStart As CommandEventHandler
        Public Event CommandEnded As CommandEventHandler
        Public Event CommandFailed As CommandEventHandler
        Public Event CommandCancelled As CommandEventHandler

        Friend Sub New(ByVal db As Database, ByVal name As String)
            mvarDatabase = db
            mvarName = name
            mvarEditor = New Editor(Me)
        End Sub
        Public ReadOnly Property Database As Database
            Get
                Return mvarDatabase
            End Get
        End Property
        Public ReadOnly Property Editor As Editor
            Get
                Return mvarEditor
            End Get
        End Property
        Public ReadOnly Property TransactionManager As DatabaseServices.TransactionManager
            Get
                Return mvarDatabase.TransactionManager
            End Get
        End Property
        ''' <summary>Names of the running commands (the empty string when none runs).</summary>
        Public ReadOnly Property CommandInProgress As String
            Get
                Return mvarCommand
            End Get
        End Property
        Public ReadOnly Property IsActive As Boolean
            Get
                Return Application.DocumentManager.MdiActiveDocument Is Me
            End Get
        End Property
        Public ReadOnly Property UserData As Hashtable
            Get
                Return mvarUserData
            End Get
        End Property
        ''' <summary>
        ''' Both overloads ignore their arguments in this stub: lockMode, the command names and
        ''' promptIfFails have no effect, and the lock only raises the document's lock count. In
        ''' AutoCAD the requested mode is honoured, and changing a document from the application
        ''' context without a write lock throws eLockViolation.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function
        Public Function LockDocument(ByVal lockMode As DocumentLockMode, ByVal globalCommandName As String, ByVal localCommandName As String, ByVal promptIfFails As Boolean) As DocumentLock
            Return New DocumentLock(Me)
        End Function
        ''' <summary>Saves DBMOD (the drawing's modified flag); PopDbmod restores it.</summary>
        Public Sub PushDbmod()
            mvarDbmodStack.Push(Application.GetSystemVariable("DBMOD"))
        End Sub
        Public Sub PopDbmod()
            If mvarDbmodStack.Count > 0 Then Application.SetSystemVariable("DBMOD", mvarDbmodStack.Pop())
        End Sub

        ''' <summary>Host side: a command starts (CommandWillStart is raised).</summary>
        Public Sub BeginCommand(ByVal globalName As String)
            mvarCommand = globalName.ToUpperInvariant()
            mvarCancelled = False
            RaiseEvent CommandWillStart(Me, New CommandEventArgs(mvarCommand))
        End Sub
        ''' <summary>
        ''' Host side: the command ends; CommandFailed when it threw, CommandCancelled when a prompt
        ''' was cancelled, otherwise CommandEnded.
        ''' </summary>
        Public Sub EndCommand(ByVal failed As Boolean)
            Dim e As New CommandEventArgs(mvarCommand)
            mvarCommand = ""
            If failed Then
                RaiseEvent CommandFailed(Me, e)
            ElseIf mvarCancelled Then
                RaiseEvent CommandCancelled(Me, e)
            Else
                RaiseEvent CommandEnded(Me, e)
            End If
        End Sub
        ''' <summary>Host side: runs body as command globalName between BeginCommand and EndCommand.</summary>
        Public Sub RunCommand(ByVal globalName As String, ByVal body As Action)
            BeginCommand(globalName)
            Dim failed As Boolean = False
            Try
                body()
            Catch ex As System.Exception
                failed = True
                mvarEditor.WriteMessage(vbLf & "Command " & globalName & " failed: " & ex.Message & vbLf)
            Finally
                EndCommand(failed)
            End Try
        End Sub
    End Class

    ''' <summary>The open documents; one is active.</summary>
    Public Class DocumentCollection
        Implements IEnumerable
        Private mvarDocs As New List(Of Document)
        Private mvarActive As Document

        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Event DocumentToBeDestroyed As DocumentCollectionEventHandler
        Public Event DocumentToBeDeactivated As DocumentCollectionEventHandler
        Public Event DocumentBecameCurrent As DocumentCollectionEventHandler

        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return mvarActive
            End Get
        End Property
        Public Function GetDocument(ByVal db As Database) As Document
            Return mvarDocs.Find(Function(d) d.Database Is db)
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mvarDocs.ToArray().GetEnumerator()
        End Function

        ''' <summary>
        ''' Host side: opens a drawing (a new empty one when fileName is Nothing or missing) and makes
        ''' it the active document, raising DocumentCreated and DocumentBecameCurrent.
        ''' </summary>
        Public Function Open(ByVal fileName As String) As Document
            Dim db As Database
            ' In this stub, a path that does not exist gives a new empty drawing that still
            ' carries that path as its name. AutoCAD's Open fails on a missing file.
            If Not String.IsNullOrEmpty(fileName) AndAlso IO.File.Exists(fileName) Then
                db = New Database(False, False)
                db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            Else
                db = New Database(True, False)
            End If
            Dim doc As New Document(db, If(fileName, "Drawing1"))
            mvarDocs.Add(doc)
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(doc))
            Activate(doc)
            Return doc
        End Function
        ''' <summary>Host side: makes doc active (DocumentToBeDeactivated, then DocumentBecameCurrent).</summary>
        Public Sub Activate(ByVal doc As Document)
            If mvarActive Is doc Then Return
            If mvarActive IsNot Nothing Then RaiseEvent DocumentToBeDeactivated(Me, New DocumentCollectionEventArgs(mvarActive))
            mvarActive = doc
            HostApplicationServices.WorkingDatabase = doc.Database
            RaiseEvent DocumentBecameCurrent(Me, New DocumentCollectionEventArgs(doc))
        End Sub
        ''' <summary>Host side: closes doc (DocumentToBeDestroyed); another document becomes active.</summary>
        Public Sub Close(ByVal doc As Document)
            RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(doc))
            mvarDocs.Remove(doc)
            If mvarActive Is doc Then
                mvarActive = Nothing
                HostApplicationServices.WorkingDatabase = Nothing
                If mvarDocs.Count > 0 Then Activate(mvarDocs(mvarDocs.Count - 1))
            End If
            doc.Database.Dispose()
        End Sub
    End Class

    ''' <summary>Reference edits in progress; this host starts none.</summary>
    Public Class LongTransactionManager
        ''' <summary>
        ''' This stub always gives ObjectId.Null, so no document ever reports a reference edit in
        ''' progress. AutoCAD returns the id of the current long transaction while one runs.
        ''' </summary>
        Public Function CurrentLongTransactionFor(ByVal doc As Document) As ObjectId
            Return ObjectId.Null
        End Function
    End Class

    ''' <summary>The host application: documents and system variables.</summary>
    Public NotInheritable Class Application
        Private Shared mvarDocs As New DocumentCollection()
        Private Shared mvarLtm As New LongTransactionManager()
        Private Shared mvarSysVars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"OSMODE", CShort(4133)}, {"ORTHOMODE", CShort(0)}, {"SNAPMODE", CShort(0)}, {"AUTOSNAP", CShort(63)},
            {"APBOX", CShort(0)}, {"BLOCKEDITOR", CShort(0)}, {"DBMOD", CShort(0)},
            {"GRIDUNIT", New Geometry.Point2d(0.5, 0.5)}, {"SNAPUNIT", New Geometry.Point2d(0.5, 0.5)}}

        Private Sub New()
        End Sub
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return mvarDocs
            End Get
        End Property
        Public Shared ReadOnly Property LongTransactionManager As LongTransactionManager
            Get
                Return mvarLtm
            End Get
        End Property
        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            ' Only the nine names seeded in mvarSysVars are known here. Any other system variable
            ' throws eInvalidInput in this stub, even one that AutoCAD has.
            If Not mvarSysVars.ContainsKey(name) Then Throw New RtException(ErrorStatus.InvalidInput, "eInvalidInput: unknown system variable " & name)
            Return mvarSysVars(name)
        End Function
        ''' <summary>Sets a known system variable, keeping the type it has (host side: any name).</summary>
        Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
            ' In this stub an unknown name is added rather than rejected, whereas AutoCAD throws
            ' for an unknown name. DBMOD can also be set here, though it is read-only in AutoCAD.
            ' A convertible value of another type is converted to the type already stored.
            If mvarSysVars.ContainsKey(name) AndAlso mvarSysVars(name) IsNot Nothing AndAlso value IsNot Nothing AndAlso TypeOf value Is IConvertible AndAlso TypeOf mvarSysVars(name) Is IConvertible Then
                value = Convert.ChangeType(value, mvarSysVars(name).GetType(), Globalization.CultureInfo.InvariantCulture)
            End If
            mvarSysVars(name) = value
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The same application services, as the Core namespace offers them.</summary>
    Public NotInheritable Class Application
        Private Sub New()
        End Sub
        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return ApplicationServices.Application.DocumentManager
            End Get
        End Property
        Public Shared ReadOnly Property LongTransactionManager As LongTransactionManager
            Get
                Return ApplicationServices.Application.LongTransactionManager
            End Get
        End Property
        Public Shared Function GetSystemVariable(ByVal name As String) As Object
            Return ApplicationServices.Application.GetSystemVariable(name)
        End Function
        Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
            ApplicationServices.Application.SetSystemVariable(name, value)
        End Sub
    End Class

End Namespace
