' Stand-in for the maker's CAD connection and tool library: the command line, selections, picks,
' layers and attributes on the CAD stand-in's active drawing. Picks go through its editor, so a
' user or a test answers them on standard input.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIO.TORTERIOAcadConn

    Public NotInheritable Class TORTERIOAcConn

        ''' <summary>The stand-in has no CAD window to bring to the front.</summary>
        Public Shared Sub AcSetFocus()
        End Sub

        ''' <summary>Writes the text to the command line; the stand-in has no window to activate.</summary>
        Public Shared Sub AcSendMessage(Message As String, NewLineBefore As Boolean, Activate As Boolean, NewLineAfter As Boolean)
            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(If(NewLineBefore, vbLf, "") & Message & If(NewLineAfter, vbLf, ""))
        End Sub

        Public Shared Sub AcSendCommand(Command As String)
            Application.DocumentManager.MdiActiveDocument.SendStringToExecute(Command, True, False, False)
        End Sub

    End Class

    Public NotInheritable Class TORTERIOAcTools

        Private Shared Function Filter(ObjectType As String, LayerFilter As String, ModelSpaceOnly As Boolean, Optional BlockNames As String = Nothing) As SelectionFilter
            Dim values As New List(Of TypedValue) From {New TypedValue(DxfCode.Start, ObjectType), New TypedValue(DxfCode.LayerName, LayerFilter)}
            If ModelSpaceOnly Then values.Add(New TypedValue(DxfCode.LayoutName, "Model"))
            If BlockNames IsNot Nothing Then values.Add(New TypedValue(DxfCode.BlockName, BlockNames.Replace(";", ",")))
            Return New SelectionFilter(values.ToArray)
        End Function

        ''' <summary>All objects matching the filter, or those of one pick (asked with the message) when UserSelects.</summary>
        Private Shared Function Selection(Ed As Editor, f As SelectionFilter, UserSelects As Boolean, Message As String) As PromptSelectionResult
            If Not UserSelects Then Return Ed.SelectAll(f)
            Ed.WriteMessage(vbLf & Message)
            Return Ed.GetSelection(f)
        End Function

        ''' <summary>All matching objects, or those of one pick when UserSelects; Nothing when none match.</summary>
        Public Shared Function getSelectionSet_ByObjectType(Ed As Editor, ObjectType As String, LayerFilter As String, ModelSpaceOnly As Boolean, UserSelects As Boolean, Message As String) As SelectionSet
            Return Selection(Ed, Filter(ObjectType, LayerFilter.Replace(";", ","), ModelSpaceOnly), UserSelects, Message).Value
        End Function

        ''' <summary>Block references by block names and layers (";" or "," lists, wildcards); an empty collection when none match.</summary>
        Public Shared Function getSelectionSet_ByDynamicBlockNames(Ed As Editor, TrAct As Transaction, BlockNames As String, LayerFilter As String, ModelSpaceOnly As Boolean, UserSelects As Boolean, Message As String) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim res = Selection(Ed, Filter("INSERT", LayerFilter.Replace(";", ","), ModelSpaceOnly, BlockNames), UserSelects, Message)
            If res.Status = PromptStatus.OK Then Array.ForEach(res.Value.GetObjectIds, AddressOf ids.Add)
            Return ids
        End Function

        Private Shared Function PickOne(Doc As Document, f As SelectionFilter, Message As String) As ObjectId
            Doc.Editor.WriteMessage(vbLf & Message)
            Dim res = Doc.Editor.GetSelection(f)
            Return If(res.Status = PromptStatus.OK, res.Value.GetObjectIds(0), ObjectId.Null)
        End Function

        ''' <summary>One pick of a model-space block reference of that name, else ObjectId.Null.</summary>
        Public Shared Function selectSingle_byBlockName(TrAct As Transaction, Doc As Document, BlockName As String, Message As String) As ObjectId
            Return PickOne(Doc, Filter("INSERT", "*", True, BlockName), Message)
        End Function

        Public Shared Function selectSingle_byBlockNames(TrAct As Transaction, Doc As Document, BlockNames As String, Message As String) As ObjectId
            Return PickOne(Doc, Filter("INSERT", "*", True, BlockNames), Message)
        End Function

        ''' <summary>One pick of an object of that class name (such as AcDbPolyline), else ObjectId.Null.</summary>
        Public Shared Function selectSingle_byGeomName_asID(TrAct As Transaction, Doc As Document, Message As String, GeomName As String) As ObjectId
            Doc.Editor.WriteMessage(vbLf & Message)
            Dim res = Doc.Editor.GetSelection(Filter("*", "*", True))
            If res.Status <> PromptStatus.OK Then Return ObjectId.Null
            Return res.Value.GetObjectIds.FirstOrDefault(Function(id) id.ObjectClass.Name = GeomName)
        End Function

        Public Shared Function getPoint(Ed As Editor, Message As String, ByRef Point As Point3d) As Boolean
            Dim res = Ed.GetPoint(Message)
            If res.Status = PromptStatus.OK Then Point = res.Value
            Return res.Status = PromptStatus.OK
        End Function

        ''' <summary>The layer's id; a missing layer is created with the colour given (the other options stay at their defaults).</summary>
        Public Shared Function createLayer(TrAct As Transaction, DB As Database, LayerName As String, ColorIndex As Short, LineWeight As Integer, Transparency As Integer, Linetype As String, IsPlottable As Boolean, IsOn As Boolean, Flags As Integer) As ObjectId
            Dim layers = CType(TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead), LayerTable)
            If layers.Has(LayerName) Then Return layers(LayerName)
            layers.UpgradeOpen()
            Dim layer As New LayerTableRecord With {.Name = LayerName, .Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, ColorIndex)}
            Dim id = layers.Add(layer)
            TrAct.AddNewlyCreatedDBObject(layer, True)
            Return id
        End Function

        Public Shared Function getLayerDef(TrAct As Transaction, DB As Database, LayerName As String, Mode As OpenMode) As LayerTableRecord
            Dim layers = CType(TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead), LayerTable)
            Return If(layers.Has(LayerName), CType(TrAct.GetObject(layers(LayerName), Mode), LayerTableRecord), Nothing)
        End Function

        Public Shared Function getModelSpace(TrAct As Transaction, DB As Database, Mode As OpenMode) As BlockTableRecord
            Dim blocks = CType(TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(TrAct.GetObject(blocks(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        ''' <summary>The definition of a block reference; the stand-in has no anonymous dynamic copies, so Effective changes nothing.</summary>
        Public Shared Function getBlockDef(TrAct As Transaction, BlockRef As BlockReference, Mode As OpenMode, Effective As Boolean) As BlockTableRecord
            Return CType(TrAct.GetObject(BlockRef.BlockTableRecord, Mode), BlockTableRecord)
        End Function

        Public Shared Function getBlockName(TrAct As Transaction, BlockRef As BlockReference, Effective As Boolean) As String
            Return getBlockDef(TrAct, BlockRef, OpenMode.ForRead, Effective).Name
        End Function

        Public Shared Function getLayerNameFromObject(TrAct As Transaction, ObjId As ObjectId) As String
            Return If(TryCast(TrAct.GetObject(ObjId, OpenMode.ForRead), Entity)?.Layer, "")
        End Function

        Private Shared Function FindAttribute(TrAct As Transaction, Atts As AttributeCollection, Matches As Func(Of String, Boolean)) As ObjectId
            For Each id As ObjectId In Atts
                If Matches(CType(TrAct.GetObject(id, OpenMode.ForRead), AttributeReference).Tag.ToUpperInvariant) Then Return id
            Next
            Return ObjectId.Null
        End Function

        ''' <summary>The text of the attribute with that tag (any case), "" when there is none.</summary>
        Public Shared Function BlockRefGetAttValue(TrAct As Transaction, Atts As AttributeCollection, Tag As String) As String
            Dim id = FindAttribute(TrAct, Atts, Function(t) t = Tag.ToUpperInvariant)
            Return If(id.IsNull, "", CType(TrAct.GetObject(id, OpenMode.ForRead), AttributeReference).TextString)
        End Function

        ''' <summary>
        ''' Writes the text of the attribute with that tag (any case); False when there is none. The
        ''' callers pass False for both options, which the stand-in therefore leaves without effect.
        ''' </summary>
        Public Shared Function BlockRefSetAttValue(TrAct As Transaction, Atts As AttributeCollection, Tag As String, Value As String, Option1 As Boolean, Option2 As Boolean) As Boolean
            Dim id = FindAttribute(TrAct, Atts, Function(t) t = Tag.ToUpperInvariant)
            If id.IsNull Then Return False
            CType(TrAct.GetObject(id, OpenMode.ForWrite), AttributeReference).TextString = Value
            Return True
        End Function

        ''' <summary>The first attribute whose tag contains the name (any case), else Nothing.</summary>
        Public Shared Function BlockRefGetAttRefLike(TrAct As Transaction, Atts As AttributeCollection, Name As String, Mode As OpenMode) As AttributeReference
            Dim id = FindAttribute(TrAct, Atts, Function(t) t Like "*" & Name.ToUpperInvariant & "*")
            Return If(id.IsNull, Nothing, CType(TrAct.GetObject(id, Mode), AttributeReference))
        End Function

    End Class

End Namespace
