' Stand-in for the CAD host's API (Bricscad.EditorInput): the command line. Messages go to standard
' output; the user's picks come as typed lines on standard input: "x,y" (or "x,y,z") is a point,
' an entity pick takes the entities whose extents hold that point, an empty line or the end of
' input cancels.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectionSet
        Implements IDisposable
        Private ReadOnly pIds As ObjectId()
        Friend Sub New(ids As ObjectId())
            pIds = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(ids As IEnumerable(Of ObjectId), status As PromptStatus)
            Me.Status = If(status = PromptStatus.OK AndAlso Not ids.Any, PromptStatus.Error, status)
            If Me.Status = PromptStatus.OK Then Value = New SelectionSet(ids.ToArray)
        End Sub
    End Class

    Public Class PromptPointResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As Point3d
        Friend Sub New(status As PromptStatus, value As Point3d)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly pDocument As ApplicationServices.Document
        Private pView As ViewTableRecord

        Friend Sub New(document As ApplicationServices.Document)
            pDocument = document
        End Sub

        Public Sub WriteMessage(message As String)
            Console.Out.Write(message)
            Console.Out.Flush()
        End Sub

        ''' <summary>Nothing is displayed by the stand-in, so there is nothing to regenerate.</summary>
        Public Sub Regen()
        End Sub

        Public Sub SetCurrentView(view As ViewTableRecord)
            pView = view
        End Sub

        Public Function GetCurrentView() As ViewTableRecord
            ' This returns Nothing until SetCurrentView has been called. The host instead returns
            ' a record that describes the active view.
            Return pView
        End Function

        ''' <summary>
        ''' Entities of every layout matching all filter values: 0 the DXF name, 8 the layer, 410 the
        ''' layout name, 2 the block name; each with the CAD wildcards (* ? #, comma lists, any case).
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return New PromptSelectionResult(Matching(filter), PromptStatus.OK)
        End Function

        ''' <summary>One pick on standard input: the matching entities whose extents hold the point, topmost first.</summary>
        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Dim pick = GetPoint("Objekte wählen: ")
            If pick.Status <> PromptStatus.OK Then Return New PromptSelectionResult({}, pick.Status)
            Dim hits = Enumerable.Reverse(Matching(filter)).Where(Function(id) Holds(CType(id.GetObject(OpenMode.ForRead), Entity), pick.Value))
            Return New PromptSelectionResult(hits.ToList, PromptStatus.OK)
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            WriteMessage(vbLf & message)
            Dim line = Console.In.ReadLine()
            If String.IsNullOrWhiteSpace(line) Then Return New PromptPointResult(PromptStatus.Cancel, Point3d.Origin)
            Dim c(2) As Double
            Dim parts = line.Split(","c)
            For i = 0 To Math.Min(parts.Length, 3) - 1
                If Not Double.TryParse(parts(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, c(i)) Then
                    Return New PromptPointResult(PromptStatus.Error, Point3d.Origin)
                End If
            Next
            Return New PromptPointResult(PromptStatus.OK, New Point3d(c(0), c(1), c(2)))
        End Function

        Private Shared Function Holds(e As Entity, p As Point3d) As Boolean
            Try
                Dim ext = e.GeometricExtents
                Return p.X >= ext.MinPoint.X AndAlso p.X <= ext.MaxPoint.X AndAlso p.Y >= ext.MinPoint.Y AndAlso p.Y <= ext.MaxPoint.Y
            Catch ex As InvalidOperationException
                Return False
            End Try
        End Function

        Private Function Matching(filter As SelectionFilter) As List(Of ObjectId)
            Dim result As New List(Of ObjectId)
            For Each entry As DBDictionaryEntry In CType(pDocument.Database.LayoutDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)
                Dim layout = CType(entry.Value.GetObject(OpenMode.ForRead), Layout)
                For Each id As ObjectId In CType(layout.BlockTableRecordId.GetObject(OpenMode.ForRead), BlockTableRecord)
                    Dim e = CType(id.GetObject(OpenMode.ForRead), Entity)
                    If filter.Values.All(Function(v) WcMatch(Field(e, layout, v.TypeCode), CStr(v.Value))) Then result.Add(id)
                Next
            Next
            Return result
        End Function

        Private Shared Function Field(e As Entity, layout As Layout, code As Short) As String
            Select Case code
                Case DxfCode.Start : Return e.ObjectId.ObjectClass.DxfName
                Case DxfCode.LayerName : Return e.Layer
                Case DxfCode.LayoutName : Return layout.LayoutName
                Case DxfCode.BlockName : Return TryCast(e, BlockReference)?.Name
            End Select
            ' Filter codes other than these four throw here. The host's selection filters accept
            ' many more DXF group codes, plus operator entries under code -4.
            Throw New NotSupportedException("DXF code " & code)
        End Function

        ''' <summary>
        ''' This uses Visual Basic's Like operator, so the CAD wildcards @, ., ~ and the backquote
        ''' escape match only themselves here, and a leading ~ does not negate the pattern as it
        ''' does in the host.
        ''' </summary>
        Friend Shared Function WcMatch(value As String, pattern As String) As Boolean
            If value Is Nothing Then Return False
            Return pattern.Split(","c).Any(Function(p) value.ToUpperInvariant Like p.Trim.ToUpperInvariant)
        End Function
    End Class

End Namespace
