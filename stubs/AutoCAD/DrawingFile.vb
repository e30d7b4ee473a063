' Stand-in for the CAD host's drawing file (Autodesk.AutoCAD.DatabaseServices): a plain text format
' of the stand-in's own, written by Database.SaveAs and read by Database.ReadDwgFile.
'
'   HYDRAW-DRAWING 1
'   blocktable=1            (header: table ids, current layer, colour, USERR1; optional)
'   OBJECT <Type> <handle> [<owner handle>]
'   key=value               (one field a line; \\ and \n escape backslash and newline)
'   END
'
' Points are "x,y,z"; ids are hex handles; XData is "xdata=<app>" followed by its "xd=<code>|<tag>|<value>"
' lines (tag s string, d double, i integer, h short, p point, b hex bytes, id handle). A file without
' table ids gets the default tables; an entity that no block lists goes to model space, and missing
' layers and regapps are added, so a short hand-written drawing loads too.
Imports System.Collections.Generic
Imports System.Globalization
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Friend Class DrawingFileWriter
        Private mvarLines As New List(Of String)
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Sub Write(ByVal db As Database, ByVal fileName As String)
            Dim w As New DrawingFileWriter()
            w.mvarLines.Add("HYDRAW-DRAWING 1")
            ' Only these table ids, CLAYER, CECOLOR and USERR1 are saved from the header, while a
            ' DWG saved by AutoCAD keeps every header system variable.
            w.Field("blocktable", db.BlockTableId) : w.Field("layertable", db.LayerTableId) : w.Field("linetypetable", db.LinetypeTableId)
            w.Field("regapptable", db.RegAppTableId) : w.Field("textstyletable", db.TextStyleTableId) : w.Field("viewporttable", db.ViewportTableId)
            w.Field("nod", db.NamedObjectsDictionaryId) : w.Field("clayer", db.Clayer) : w.Field("cecolor", db.Cecolor.ToString()) : w.Field("userr1", db.Userr1)
            For Each obj As DBObject In db.AllObjects()
                If obj.ObjectId.IsEffectivelyErased Then Continue For
                w.mvarLines.Add("OBJECT " & obj.GetType().Name & " " & obj.Handle.ToString() & " " & obj.OwnerId.Handle.ToString())
                obj.WriteFields(w)
                w.mvarLines.Add("END")
            Next
            IO.File.WriteAllLines(fileName, w.mvarLines)
        End Sub

        Private Shared Function Escape(ByVal s As String) As String
            ' Carriage returns are dropped from every string that is written, so a value holding
            ' one is read back without it, whereas a DWG file keeps such strings as they were.
            Return s.Replace("\", "\\").Replace(vbCr, "").Replace(vbLf, "\n")
        End Function
        Friend Sub Field(ByVal key As String, ByVal value As String)
            mvarLines.Add(key & "=" & Escape(If(value, "")))
        End Sub
        Friend Sub Field(ByVal key As String, ByVal value As Double)
            Field(key, value.ToString("R", Inv))
        End Sub
        Friend Sub Field(ByVal key As String, ByVal value As Integer)
            Field(key, value.ToString(Inv))
        End Sub
        Friend Sub Field(ByVal key As String, ByVal value As Boolean)
            Field(key, If(value, "1", "0"))
        End Sub
        Friend Sub Field(ByVal key As String, ByVal value As Point3d)
            Field(key, value.X.ToString("R", Inv) & "," & value.Y.ToString("R", Inv) & "," & value.Z.ToString("R", Inv))
        End Sub
        Friend Sub Field(ByVal key As String, ByVal value As ObjectId)
            Field(key, value.Handle.ToString())
        End Sub
        ''' <summary>A typed value as "code|tag|value".</summary>
        Friend Sub Value(ByVal key As String, ByVal tv As TypedValue)
            Dim v As Object = tv.Value
            Dim s As String
            If TypeOf v Is Double OrElse TypeOf v Is Single Then
                s = "d|" & CDbl(v).ToString("R", Inv)
            ElseIf TypeOf v Is Short Then
                s = "h|" & CShort(v).ToString(Inv)
            ElseIf TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Byte Then
                s = "i|" & Convert.ToInt64(v).ToString(Inv)
            ElseIf TypeOf v Is Point3d Then
                Dim p As Point3d = CType(v, Point3d)
                s = "p|" & p.X.ToString("R", Inv) & "," & p.Y.ToString("R", Inv) & "," & p.Z.ToString("R", Inv)
            ElseIf TypeOf v Is Byte() Then
                s = "b|" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
            ElseIf TypeOf v Is ObjectId Then
                s = "id|" & CType(v, ObjectId).Handle.ToString()
            Else
                s = "s|" & Convert.ToString(v, Inv)
            End If
            Field(key, tv.TypeCode.ToString(Inv) & "|" & s)
        End Sub
    End Class

    Friend Class DrawingFileReader
        Private mvarDb As Database
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Sub Read(ByVal db As Database, ByVal fileName As String)
            Dim r As New DrawingFileReader With {.mvarDb = db}
            Dim header As New List(Of KeyValuePair(Of String, String))
            Dim objectFields As New List(Of KeyValuePair(Of DBObject, List(Of KeyValuePair(Of String, String))))
            Dim owners As New Dictionary(Of DBObject, String)
            Dim current As List(Of KeyValuePair(Of String, String)) = header
            Dim asm As Reflection.Assembly = GetType(DBObject).Assembly
            ' Pass 1: create every object under its handle.
            For Each raw As String In IO.File.ReadAllLines(fileName)
                Dim line As String = raw.Trim()
                If line = "" OrElse line.StartsWith("HYDRAW-DRAWING") OrElse line.StartsWith("#") Then Continue For
                If line.StartsWith("OBJECT ") Then
                    Dim parts As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim t As Type = asm.GetType("Autodesk.AutoCAD.DatabaseServices." & parts(1), True, True)
                    Dim obj As DBObject = CType(Activator.CreateInstance(t, True), DBObject)
                    obj.mvarHandle = Convert.ToInt64(parts(2), 16)
                    db.AddObject(obj, ObjectId.Null)
                    If parts.Length > 3 Then owners(obj) = parts(3)
                    current = New List(Of KeyValuePair(Of String, String))
                    objectFields.Add(New KeyValuePair(Of DBObject, List(Of KeyValuePair(Of String, String)))(obj, current))
                ElseIf line = "END" Then
                    current = header
                Else
                    Dim eq As Integer = line.IndexOf("="c)
                    If eq > 0 Then current.Add(New KeyValuePair(Of String, String)(line.Substring(0, eq).Trim(), Unescape(line.Substring(eq + 1))))
                End If
            Next
            ' Header: table ids (or default tables when the file has none).
            For Each kv As KeyValuePair(Of String, String) In header
                Select Case kv.Key
                    Case "blocktable" : db.mvarBlockTable = r.IdOf(kv.Value)
                    Case "layertable" : db.mvarLayerTable = r.IdOf(kv.Value)
                    Case "linetypetable" : db.mvarLinetypeTable = r.IdOf(kv.Value)
                    Case "regapptable" : db.mvarRegAppTable = r.IdOf(kv.Value)
                    Case "textstyletable" : db.mvarTextStyleTable = r.IdOf(kv.Value)
                    Case "viewporttable" : db.mvarViewportTable = r.IdOf(kv.Value)
                    Case "nod" : db.mvarNod = r.IdOf(kv.Value)
                    Case "clayer" : db.mvarClayer = r.IdOf(kv.Value)
                    Case "cecolor" : db.mvarCecolor = Colors.Color.Parse(kv.Value)
                    Case "userr1" : db.mvarUserr1 = r.Dbl(kv.Value)
                End Select
            Next
            If db.mvarBlockTable.IsNull Then db.BuildDefault()
            ' Pass 2: owners and fields.
            Dim listed As New HashSet(Of DBObject)
            For Each b As KeyValuePair(Of DBObject, List(Of KeyValuePair(Of String, String))) In objectFields
                If owners.ContainsKey(b.Key) Then b.Key.mvarOwnerId = r.IdOf(owners(b.Key))
                For Each kv As KeyValuePair(Of String, String) In b.Value
                    b.Key.ReadField(kv.Key, kv.Value, r)
                Next
                If TypeOf b.Key Is BlockTableRecord Then
                    For Each id As ObjectId In CType(b.Key, BlockTableRecord).mvarEntities : listed.Add(id.mvarObject) : id.mvarObject.mvarOwnerId = b.Key.ObjectId : Next
                End If
                If TypeOf b.Key Is BlockReference Then
                    For Each a As AttributeReference In CType(b.Key, BlockReference).mvarAttributes.mvarItems : listed.Add(a) : a.mvarOwnerId = b.Key.ObjectId : Next
                End If
            Next
            ' Entities no block lists go to model space; missing layers and regapps are added.
            Dim ms As BlockTableRecord = CType(db.CurrentSpaceId.mvarObject, BlockTableRecord)
            Dim layers As LayerTable = CType(db.LayerTableId.mvarObject, LayerTable)
            Dim apps As RegAppTable = CType(db.RegAppTableId.mvarObject, RegAppTable)
            For Each b As KeyValuePair(Of DBObject, List(Of KeyValuePair(Of String, String))) In objectFields
                Dim ent As Entity = TryCast(b.Key, Entity)
                If ent Is Nothing Then Continue For
                If Not listed.Contains(ent) AndAlso ent.mvarOwnerId.IsNull Then ms.mvarEntities.Add(ent.ObjectId) : ent.mvarOwnerId = ms.ObjectId
                If Not layers.Has(ent.mvarLayer) Then layers.Add(New LayerTableRecord With {.mvarName = ent.mvarLayer})
                For Each app As KeyValuePair(Of String, List(Of TypedValue)) In ent.mvarXData
                    If Not apps.Has(app.Key) Then apps.Add(New RegAppTableRecord With {.mvarName = app.Key})
                Next
            Next
        End Sub

        Private Shared Function Unescape(ByVal s As String) As String
            Dim sb As New Text.StringBuilder()
            Dim i As Integer = 0
            While i < s.Length
                If s(i) = "\"c AndAlso i + 1 < s.Length Then
                    i += 1
                    sb.Append(If(s(i) = "n"c, vbLf, s(i).ToString()))
                Else
                    sb.Append(s(i))
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function
        Friend Function IdOf(ByVal hex As String) As ObjectId
            Dim h As Long
            If Not Long.TryParse(hex.Trim(), NumberStyles.HexNumber, Inv, h) OrElse h = 0 Then Return ObjectId.Null
            Return mvarDb.GetObjectId(False, New Handle(h), 0)
        End Function
        Friend Function Dbl(ByVal s As String) As Double
            Return Double.Parse(s.Trim(), NumberStyles.Float, Inv)
        End Function
        ''' <summary>"x,y" or "x,y,z".</summary>
        Friend Function Pt(ByVal s As String) As Point3d
            Dim p As String() = s.Split(","c)
            Return New Point3d(Dbl(p(0)), Dbl(p(1)), If(p.Length > 2, Dbl(p(2)), 0))
        End Function
        Friend Function TypedValueOf(ByVal s As String) As TypedValue
            Dim p As String() = s.Split(New Char() {"|"c}, 3)
            Dim code As Integer = CInt(p(0))
            Dim v As String = If(p.Length > 2, p(2), "")
            Select Case If(p.Length > 2, p(1), "s")
                Case "d" : Return New TypedValue(code, Dbl(v))
                Case "h" : Return New TypedValue(code, Short.Parse(v, Inv))
                Case "i" : Return New TypedValue(code, Integer.Parse(v, Inv))
                Case "p" : Return New TypedValue(code, Pt(v))
                Case "id" : Return New TypedValue(code, IdOf(v))
                Case "b"
                    Dim bytes(v.Length \ 2 - 1) As Byte
                    For i As Integer = 0 To bytes.Length - 1 : bytes(i) = Convert.ToByte(v.Substring(2 * i, 2), 16) : Next
                    Return New TypedValue(code, bytes)
                Case Else : Return New TypedValue(code, If(p.Length > 2, v, p(1)))
            End Select
        End Function
    End Class

End Namespace
