' Stores and reads XML text in AutoCAD extended data, and classifies entities by type and by which
' registered application's xdata they carry. GetBufferFromString encodes a string as UTF-8 binary
' chunks, and GetStrFromBuffer joins them back into text. The handle readers parse that text as
' XML and take an attribute from the first display-text element; the handles they return can be
' turned into ObjectIds in the active document's database. The selection helpers use the prompted
' or pickfirst selection to find connection polylines. Most readers swallow exceptions and return
' an empty string, False or Nothing.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports HyDrawCAD_InsertSymbol
Imports VestLocalization
Imports System.Xml

Partial Public Module PublicFunctions

    ''' <summary>
    ''' Reads the xdata stored under ConXdataAppName as XML and returns the value of the attribute
    ''' named "Text" on the first strDisplayText element. No xdata, no such element, no matching
    ''' attribute or any parse error all end in String.Empty.
    ''' </summary>
    Friend Function GetDisplayTextHandle(ByVal acEnt As Polyline) As String
        Dim str As String = "Text"
        Try
            Dim myResBuffer As ResultBuffer = acEnt.GetXDataForApplication(ConXdataAppName)
            If myResBuffer IsNot Nothing Then
                Dim strData As String = GetStrFromBuffer(myResBuffer)
                Dim SymbolDocument As XDocument = XDocument.Parse(strData)
                Dim SymbolRoot As XElement = SymbolDocument.Descendants(strDisplayText)(0)
                ' A missing element is handled here; every other failure falls to the empty Catch
                ' and the String.Empty at the end.
                If SymbolRoot Is Nothing Then Return String.Empty
                For Each Att As XAttribute In SymbolRoot.Attributes()
                    ' Both sides are upper-cased, so the match ignores case: an attribute named
                    ' "text" or "TEXT" also matches.
                    If Att.Name.LocalName.ToUpperInvariant() = str.ToUpperInvariant() Then
                        Return Att.Value
                    End If
                Next
            End If
        Catch
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same lookup as the overload above, but the attribute name comes from the caller and is also
    ''' matched without regard to case.
    ''' </summary>
    Friend Function GetDisplayTextHandle(ByVal acEnt As Polyline, ByVal InternalName As String) As String
        Try
            Dim myResBuffer As ResultBuffer = acEnt.GetXDataForApplication(ConXdataAppName)
            If myResBuffer IsNot Nothing Then
                Dim strData As String = GetStrFromBuffer(myResBuffer)
                Dim SymbolDocument As XDocument = XDocument.Parse(strData)
                Dim SymbolRoot As XElement = SymbolDocument.Descendants(strDisplayText)(0)
                If SymbolRoot Is Nothing Then Return String.Empty
                For Each Att As XAttribute In SymbolRoot.Attributes()
                    If Att.Name.LocalName.ToUpperInvariant() = InternalName.ToUpperInvariant() Then
                        Return Att.Value
                    End If
                Next
            End If
        Catch
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' The first entry of xdata read for one application is its registered-application name, so
    ''' index 1 is the first stored value. Xdata with fewer than two entries throws, and the Catch
    ''' turns that into String.Empty.
    ''' </summary>
    Public Function GetOtherDisplayTextHandle(ByVal DisplayText As MText) As String
        Try
            Dim resbuf = DisplayText.GetXDataForApplication(strOtherDisplayText)
            If resbuf IsNot Nothing Then
                Return resbuf.AsArray(1).Value
            End If
        Catch
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Reads the strEnvelopeHandle attribute of a DBText's display-text XML, which is stored under
    ''' EnvDisplayTextAppName rather than ConXdataAppName.
    ''' </summary>
    Friend Function GetEnvHandleOfDisplayText(ByVal acEnt As DBText) As String
        Try
            Dim myResBuffer As ResultBuffer = acEnt.GetXDataForApplication(EnvDisplayTextAppName)
            If myResBuffer IsNot Nothing Then
                Dim strData As String = GetStrFromBuffer(myResBuffer)
                Dim SymbolDocument As XDocument = XDocument.Parse(strData)
                Dim SymbolRoot As XElement = SymbolDocument.Descendants(strDisplayText)(0)
                If SymbolRoot Is Nothing Then Return String.Empty
                ' Takes the first attribute with that name. If it is absent, the check below fails
                ' and the method falls through to String.Empty.
                Dim EnvHandleAtt As XAttribute = SymbolRoot.Attributes(strEnvelopeHandle)(0)
                If EnvHandleAtt IsNot Nothing Then
                    Return EnvHandleAtt.Value
                End If
            End If
        Catch
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns the strLineHandle attribute from an MText's DisplayTextAppName xdata. This is the
    ''' handle that GetObjectIDFromHandle can turn into an ObjectId.
    ''' </summary>
    Public Function GetLineHandleOfDisplayText(ByVal acEnt As MText) As String
        Try
            Dim myResBuffer As ResultBuffer = acEnt.GetXDataForApplication(DisplayTextAppName)
            If myResBuffer IsNot Nothing Then
                Dim strData As String = GetStrFromBuffer(myResBuffer)
                Dim SymbolDocument As XDocument = XDocument.Parse(strData)
                Dim SymbolRoot As XElement = SymbolDocument.Descendants(strDisplayText)(0)
                If SymbolRoot Is Nothing Then Return String.Empty
                Dim LineHandleAtt As XAttribute = SymbolRoot.Attributes(strLineHandle)(0)
                If LineHandleAtt IsNot Nothing Then
                    Return LineHandleAtt.Value
                End If
            End If
        Catch
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same lookup as GetLineHandleOfDisplayText, but it accepts a DBText instead of an MText.
    ''' </summary>
    Public Function GetLineHandleOfDisplayTextOLD(ByVal acEnt As DBText) As String
        Try
            Dim myResBuffer As ResultBuffer = acEnt.GetXDataForApplication(DisplayTextAppName)
            If myResBuffer IsNot Nothing Then
                Dim strData As String = GetStrFromBuffer(myResBuffer)
                Dim SymbolDocument As XDocument = XDocument.Parse(strData)
                Dim SymbolRoot As XElement = SymbolDocument.Descendants(strDisplayText)(0)
                If SymbolRoot Is Nothing Then Return String.Empty
                Dim LineHandleAtt As XAttribute = SymbolRoot.Attributes(strLineHandle)(0)
                If LineHandleAtt IsNot Nothing Then
                    Return LineHandleAtt.Value
                End If
            End If
        Catch
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Resolves a handle string against the active document's database, not against the working
    ''' database. A blank or whitespace string returns Nothing, which is the default (null)
    ''' ObjectId. Any exception from the lookup also gives that default.
    ''' </summary>
    Friend Function GetObjectIDFromHandle(ByVal ObjectHandle As String) As ObjectId
        Dim oID As ObjectId
        Dim errorStatus As Integer
        If ObjectHandle.Trim = String.Empty Then
            Return Nothing
        End If
        Try
            oID = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.GetObjectId(False, New Handle(ObjectHandle), errorStatus)
        Catch ex As Exception
            oID = Nothing
        End Try
        Return oID
    End Function
    ''' <summary>
    ''' Builds xdata from a string: the application name first, then the string's UTF-8 bytes in
    ''' binary chunks of at most 127 bytes, the size limit for one xdata binary chunk.
    ''' GetStrFromBuffer is the reader for this layout.
    ''' </summary>
    Friend Function GetBufferFromString(ByVal Str As String, ByVal AppName As String) As ResultBuffer
        Dim rbString As New ResultBuffer
        rbString.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, AppName))
        Dim ByteArr() As Byte
        Dim utfcode As New System.Text.UTF8Encoding()
        Dim i As Integer
        Dim ArraySize As Integer = 127
        Dim bValue(ArraySize - 1) As Byte
        Dim lValue As Integer = 0
        ByteArr = utfcode.GetBytes(Str)
        ' The Double limit is rounded to Integer, so the loop may run one pass more than there are
        ' chunks. Example for 350 bytes: 349/127 is about 2.75, rounded to 3, giving four passes
        ' that make chunks of 127, 127 and 96 bytes. The fourth pass adds nothing.
        For i = 0 To (ByteArr.Length - 1) / (ArraySize)
            ' While more than a full chunk remains, copy 127 bytes. For 300 bytes this gives
            ' chunks of 127, 127 and then 46 bytes from the Else branch.
            If lValue < ByteArr.Length - ArraySize Then
                Array.Copy(ByteArr, lValue, bValue, 0, ArraySize)
                rbString.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, bValue))
                lValue += ArraySize
            Else
                ' This guard stops an extra pass from adding an empty chunk. For an empty string
                ' nothing is added, and the buffer holds only the application name.
                If lValue < ByteArr.Length Then
                    Dim lastbyte As Integer = ByteArr.Length - lValue
                    ' The final chunk is sized to exactly the bytes left over, so no zero padding
                    ' reaches the decoded text.
                    ReDim bValue(lastbyte - 1)
                    Array.Copy(ByteArr, lValue, bValue, 0, lastbyte)
                    rbString.Add(New TypedValue(DxfCode.ExtendedDataBinaryChunk, bValue))
                    lValue += ArraySize
                End If
            End If
        Next
        Return rbString

    End Function
    ''' <summary>
    ''' Joins every ExtendedDataBinaryChunk in buffer order and decodes the result as UTF-8. Other
    ''' entries, such as the application-name entry, are skipped. A Nothing buffer, or one with no
    ''' chunks, gives String.Empty.
    ''' </summary>
    Friend Function GetStrFromBuffer(ByVal myResBuffer As ResultBuffer) As String
        If myResBuffer Is Nothing Then Return String.Empty
        Dim MyEnumerator As ResultBufferEnumerator = myResBuffer.GetEnumerator()
        Dim bytval() As Byte
        Dim Dbytes() As Byte
        Dim strVar As Integer = 1
        Dim lstart As Integer
        Dim lend As Integer
        Dim strValue As String = String.Empty
        Do While (MyEnumerator.MoveNext())
            Dim tVal As TypedValue = MyEnumerator.Current
            Try
                If tVal.TypeCode = DxfCode.ExtendedDataBinaryChunk Then
                    bytval = CType(tVal.Value, Byte())
                    ' strVar marks the first chunk: the first chunk starts at offset 0, and each
                    ' later chunk is appended at the current end of Dbytes.
                    If strVar = 1 Then
                        lstart = 0
                        strVar = 2
                    Else
                        lstart = Dbytes.Length
                        strVar += 1
                    End If
                    lend = lstart + bytval.Length - 1
                    ' Grows the array and keeps the existing bytes. Example: after a 127-byte
                    ' chunk, a 46-byte chunk gives lstart 127 and lend 172, for a total of 173
                    ' bytes.
                    ReDim Preserve Dbytes(lend)
                    bytval.CopyTo(Dbytes, lstart)
                End If
            Catch ex As Exception
            End Try
        Loop
        ' Dbytes stays Nothing when no binary chunk was seen, and then the empty string is
        ' returned.
        If Not IsNothing(Dbytes) Then
            strValue = ByteArrayToStr(Dbytes)
        End If
        Return strValue
    End Function
    ''' <summary>
    ''' Decodes the joined bytes with UTF-8, the same encoding GetBufferFromString uses to write
    ''' them.
    ''' </summary>
    Private Function ByteArrayToStr(ByVal dBytes() As Byte) As String
        Dim strText As String
        Dim utf As New System.Text.UTF8Encoding()
        strText = utf.GetString(dBytes)
        Return strText
    End Function
    ''' <summary>
    ''' Makes sure AppName is in the working database's registered-application table, within the
    ''' caller's transaction. Xdata can only be attached under a registered name, so this must run
    ''' before xdata under AppName is written. If the name already exists, nothing changes.
    ''' </summary>
    Friend Sub RegisterApplication(ByVal acTrans As Transaction, ByVal AppName As String)
        ' Open the Registered Applications table for read
        Dim acRegAppTbl As RegAppTable = acTrans.GetObject(HostApplicationServices.WorkingDatabase.RegAppTableId, OpenMode.ForRead)

        If Not acRegAppTbl.Has(AppName) Then
            Dim acRegAppTblRec As New RegAppTableRecord
            acRegAppTblRec.Name = AppName

            ' Upgrade the Registered Applications table to write and add the new registered application
            acRegAppTbl.UpgradeOpen()
            acRegAppTbl.Add(acRegAppTblRec)
            ' Passing the new record to the transaction lets it be committed or rolled back along
            ' with the caller's other changes.
            acTrans.AddNewlyCreatedDBObject(acRegAppTblRec, True)
            acRegAppTbl.DowngradeOpen()
        End If
        acRegAppTbl.Dispose()
    End Sub
    ''' <summary>
    ''' True only when the entity has xdata under ConnDotAppName; the entity type is not checked.
    ''' </summary>
    Friend Function IsValidConDot(ByVal oEntity As Entity, ByVal oTrans As Transaction) As Boolean
        IsValidConDot = False
        Try
            Dim ResultBuf As ResultBuffer = oEntity.GetXDataForApplication(ConnDotAppName)
            If ResultBuf Is Nothing Then
                IsValidConDot = False
            Else
                IsValidConDot = True
            End If
        Catch ex As Exception
            IsValidConDot = False
        End Try
    End Function
    ''' <summary>
    ''' A connection is a Polyline that carries xdata under ConXdataAppName.
    ''' </summary>
    Friend Function IsValidConnection(ByVal oEntity As Entity) As Boolean
        If Not TypeOf oEntity Is Polyline Then Return False
        Try
            Dim ResultBuf As ResultBuffer = oEntity.GetXDataForApplication(ConXdataAppName)
            If ResultBuf Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same xdata test as IsValidConnection but rejects polylines, so one entity can never
    ''' pass both checks.
    ''' </summary>
    Public Function IsValidSymbol(ByVal oEntity As Entity) As Boolean
        If TypeOf oEntity Is Polyline Then Return False
        Try
            Dim ResultBuf As ResultBuffer = oEntity.GetXDataForApplication(ConXdataAppName)
            If ResultBuf Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True when the entity's owning block definition is not model space and has at least one
    ''' direct block reference, meaning the entity sits inside an inserted block. Any exception
    ''' leaves the result False.
    ''' </summary>
    Public Function IsParentASubSystem(ByVal oSymbolID As ObjectId, ByVal acTrans As Transaction) As Boolean
        IsParentASubSystem = False
        Try
            Dim oEntity As Entity = acTrans.GetObject(oSymbolID, OpenMode.ForRead)
            Dim oBlock As BlockTableRecord = acTrans.GetObject(oEntity.OwnerId, OpenMode.ForRead)
            Dim BlockRefIds As ObjectIdCollection = oBlock.GetBlockReferenceIds(True, False)
            If BlockRefIds.Count > 0 Then
                Dim model As ObjectId = SymbolUtilityServices.GetBlockModelSpaceId(oEntity.Database)
                If Not model = oEntity.OwnerId Then
                    Return True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Uses the same test as IsParentASubSystem but returns the first reference of the owning
    ''' block. If the block is inserted several times, only the first reference returned by
    ''' GetBlockReferenceIds is used. Otherwise it returns Nothing.
    ''' </summary>
    Public Function GetParentBlockForConnection(ByVal oSymbolID As ObjectId, ByVal acTrans As Transaction) As BlockReference
        Try
            Dim oEntity As Entity = acTrans.GetObject(oSymbolID, OpenMode.ForRead)
            Dim oBlock As BlockTableRecord = acTrans.GetObject(oEntity.OwnerId, OpenMode.ForRead)
            Dim BlockRefIds As ObjectIdCollection = oBlock.GetBlockReferenceIds(True, False)
            If BlockRefIds.Count > 0 Then
                Dim model As ObjectId = SymbolUtilityServices.GetBlockModelSpaceId(oEntity.Database)
                If Not model = oEntity.OwnerId Then
                    Return acTrans.GetObject(BlockRefIds(0), OpenMode.ForRead)
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens the entity and reads its "IsSubSystem" property. Any error, including one thrown by
    ''' GetSubSysPropertyStoredInXData, leaves the result False.
    ''' </summary>
    Public Function IsValidSubSystem(ByVal oSymbolID As ObjectId, ByVal acTrans As Transaction) As Boolean
        IsValidSubSystem = False
        Try
            Dim oEntity As Entity = acTrans.GetObject(oSymbolID, OpenMode.ForRead)
            IsValidSubSystem = GetSubSysPropertyStoredInXData(oEntity, "IsSubSystem")
        Catch ex As Exception
        End Try
    End Function
    Public Function IsValidSubSystem(ByVal oEntity As Entity) As Boolean
        Try
            Return GetSubSysPropertyStoredInXData(oEntity, "IsSubSystem")
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only block references qualify; returning Nothing from a Boolean function gives False. The
    ''' ConXdataAppName xdata is parsed with XmlDocument, and each child of the first top-level node
    ''' is treated as a property with strInternalName and strValue attributes.
    ''' </summary>
    Public Function GetSubSysPropertyStoredInXData(ByVal selEnt As Entity, ByVal InternalName As String) As Boolean
        Dim strPropertyValue As Boolean = False
        If Not TypeOf selEnt Is BlockReference Then Return Nothing
        Dim myResBuffer As ResultBuffer = selEnt.GetXDataForApplication(ConXdataAppName)
        Dim strData As String = GetStrFromBuffer(myResBuffer)
        Dim SymbolDocument As New XmlDocument
        Try
            SymbolDocument.LoadXml(strData)
        Catch ex As Exception
            Return False
        End Try

        ' Exceptions from here on are not caught in this method, for example a child with no
        ' strInternalName attribute; both IsValidSubSystem overloads catch them and return False.
        If SymbolDocument.ChildNodes.Item(0).ChildNodes.Count > 0 Then
            For Each propItem As XmlNode In SymbolDocument.ChildNodes.Item(0).ChildNodes
                ' Unlike the display-text lookups, this name match is case-sensitive.
                If propItem.Attributes.GetNamedItem(strInternalName).InnerText = InternalName Then
                    ' The attribute text is converted to Boolean implicitly: "True" gives True,
                    ' and text that is not a Boolean throws.
                    Return propItem.Attributes.GetNamedItem(strValue).InnerText
                End If
            Next
        End If

        Return strPropertyValue
    End Function
    Friend Function IsValidConnectionPropText(ByVal oEntity As Entity) As Boolean
        If Not TypeOf oEntity Is MText Then Return False
        Try
            Dim ResultBuf As ResultBuffer = oEntity.GetXDataForApplication(DisplayTextAppName)
            If ResultBuf Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Prompts for a selection and keeps only polylines that SymbolProperty.IsHyDrawConnector
    ''' accepts, reading them in its own transaction. Cancel returns Nothing, while any other prompt
    ''' result returns the collection, which may be empty.
    ''' </summary>
    Friend Function SelectSymbolsPortConnectionLines(ByVal acDoc As Document, ByVal Prompt As String) As ObjectIdCollection
        Dim LineID As ObjectId
        Dim ObjColl As New ObjectIdCollection
        Dim acTrans As Transaction
        acTrans = acDoc.Database.TransactionManager.StartTransaction
        Dim oResManager As New ResManager()
        Dim SymProp As SymbolProperty
        Try
            SymProp = New SymbolProperty(acDoc)
            Dim op As PromptSelectionOptions = New PromptSelectionOptions()
            op.MessageForAdding = Prompt
            Dim res As PromptSelectionResult = acDoc.Editor.GetSelection(op)
            If res.Status = PromptStatus.OK Then
                Dim selSet As SelectionSet = res.Value
                Dim selIds As ObjectId() = selSet.GetObjectIds()
                For Each LineID In selIds
                    Dim oEnt As Entity = acTrans.GetObject(LineID, OpenMode.ForRead)
                    If TypeOf oEnt Is Polyline Then
                        If SymProp.IsHyDrawConnector(oEnt) Then
                            ObjColl.Add(oEnt.ObjectId)
                        End If
                    End If
                Next
                ' A selection that held no connectors gets a localized message, and the empty
                ' collection is still returned.
                If ObjColl.Count = 0 Then
                    acDoc.Editor.WriteMessage(oResManager.GetString("InvalidSelection") & vbCrLf)
                End If
            ElseIf res.Status = PromptStatus.Cancel Then
                ' Returning here still runs Finally, which disposes the uncommitted read-only
                ' transaction.
                Return Nothing
            End If
            SymProp = Nothing
            acTrans.Commit()
        Catch ex As Exception
            acTrans.Abort()
        Finally
            acTrans.Dispose()
        End Try
        oResManager = Nothing
        Return ObjColl
    End Function
    ''' <summary>
    ''' Fills in the localized default prompt when none is given, then delegates to the overload
    ''' that also returns the pick point, which is discarded here.
    ''' </summary>
    Friend Function SelectAConnection(ByVal acDoc As Document, ByRef LineID As ObjectId, Optional ByVal Prompt As String = "") As Boolean
        Dim oResManager As New VestLocalization.ResManager()
        If Prompt Is String.Empty Then
            Prompt = oResManager.GetString("PromptoptionSelectAConnection")
        End If
        oResManager = Nothing
        Dim PickPoint As Point3d
        Return SelectAConnection(acDoc, LineID, PickPoint, Prompt)
    End Function

    ''' <summary>
    ''' Returns the ids of the pickfirst (implied) selection, or Nothing when nothing was
    ''' preselected.
    ''' </summary>
    Public Function getActiveSelection() As ObjectId()
        Dim acDoc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim res As PromptSelectionResult = acDoc.Editor.SelectImplied
        If res.Status = PromptStatus.OK Then
            Dim selSet As SelectionSet = res.Value
            Dim selIds As ObjectId() = selSet.GetObjectIds()
            Return selIds
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes the pickfirst selection, clears it, and picks the first object that is a valid
    ''' connection polyline. It returns True with LineID set and PickedPoint at the middle of that
    ''' polyline's second segment.
    ''' </summary>
    Friend Function getActiveSelectedConnection(ByVal acDoc As Document, ByRef PickedPoint As Point3d, ByRef LineID As ObjectId) As Boolean
        Dim result As Boolean = False
        If acDoc Is Nothing Then acDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim acSSPrevC As ObjectId()
        Dim res As PromptSelectionResult

        res = acDoc.Editor.SelectImplied
        If res.Status = PromptStatus.OK Then
            acSSPrevC = res.Value.GetObjectIds
            Dim acSSClear As ObjectId()
            ' acSSClear is never assigned, so this clears the implied selection.
            acDoc.Editor.SetImpliedSelection(acSSClear) ' can create problem if another selection was made earlier
        End If

        'select the object automatically
        Dim acSS As ObjectId()
        If acSSPrevC IsNot Nothing Then
            Dim acTrans As Transaction
            acTrans = acDoc.Database.TransactionManager.StartTransaction
            Try
                For Each tempID As ObjectId In acSSPrevC
                    Dim oEnt As Entity = acTrans.GetObject(tempID, OpenMode.ForRead)
                    If TypeOf oEnt Is Polyline Then
                        If IsValidConnection(oEnt) Then
                            Dim SelLine As Polyline
                            Dim ln As LineSegment3d
                            SelLine = CType(oEnt, Polyline)
                            ' LineID is set before the vertices are read, so a polyline with fewer
                            ' than three vertices throws below, leaves LineID set, and the method
                            ' returns False.
                            LineID = tempID
                            ' Vertices 1 and 2 bound the second segment. Example: vertices (0,0),
                            ' (10,0), (10,20), (20,20) give the segment (10,0)–(10,20) with
                            ' midpoint (10,10).
                            Dim ptLine1 As Point3d = SelLine.GetPoint3dAt(1)
                            Dim ptLine2 As Point3d = SelLine.GetPoint3dAt(2)
                            ln = New LineSegment3d(ptLine1, ptLine2)
                            PickedPoint = ln.MidPoint
                            result = True
                            Exit For
                        End If
                    End If
                Next
                acTrans.Commit()
            Catch ex As Exception
                acTrans.Abort()
            Finally
                acTrans.Dispose()
            End Try
        End If
        acSSPrevC = Nothing
        ' acSS is never assigned, so this leaves the implied selection empty when the method
        ' returns.
        acDoc.Editor.SetImpliedSelection(acSS) 'set selection
        Return result
    End Function
End Module
