' Stand-in for the maker's CBox CAD tool library: group names, layers and block insertion on the
' CAD stand-in's drawing.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public NotInheritable Class CBoxToolsCAD

    Public NotInheritable Class CBoxConstants
        ''' <summary>Group name per language index (0 German, 1 English).</summary>
        Public Shared ReadOnly CBoxGroupName_USERSPECCARPET As String() = {"Benutzerspezifisch CARPET", "User specific CARPET"}
    End Class

    ''' <summary>The layer's id, the layer created when missing; SetCurrent makes it the current layer.</summary>
    Public Shared Function createLayer(TrAct As Transaction, DB As Database, LayerName As String, SetCurrent As Boolean) As ObjectId
        Dim layers = CType(TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead), LayerTable)
        Dim id As ObjectId
        If layers.Has(LayerName) Then
            id = layers(LayerName)
        Else
            layers.UpgradeOpen()
            Dim layer As New LayerTableRecord With {.Name = LayerName}
            id = layers.Add(layer)
            TrAct.AddNewlyCreatedDBObject(layer, True)
        End If
        If SetCurrent Then DB.Clayer = id
        Return id
    End Function

    ''' <summary>
    ''' The block definition of that name in the drawing, or ObjectId.Null. The stand-in has no
    ''' symbol library to load a missing block from, so both flags change nothing.
    ''' </summary>
    Public Shared Function getBlockDefByBlockName(BlockName As String, LoadIfMissing As Boolean, Quiet As Boolean, DB As Database, TrAct As Transaction) As ObjectId
        Dim blocks = CType(TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead), BlockTable)
        Return If(blocks.Has(BlockName), blocks(BlockName), ObjectId.Null)
    End Function

    ''' <summary>Inserts a block reference with attribute references for the definition's non-constant attribute definitions.</summary>
    Public Shared Function insertBlockRef(BlockDefId As ObjectId, Space As BlockTableRecord, Position As Point3d, Rotation As Double, Scale As Scale3d, LayerId As ObjectId, DB As Database, TrAct As Transaction) As ObjectId
        Dim blockRef As New BlockReference(Position, BlockDefId) With {.Rotation = Rotation, .ScaleFactors = Scale}
        Dim id = Space.AppendEntity(blockRef)
        blockRef.LayerId = LayerId
        TrAct.AddNewlyCreatedDBObject(blockRef, True)
        For Each defId As ObjectId In CType(TrAct.GetObject(BlockDefId, OpenMode.ForRead), BlockTableRecord)
            Dim attDef = TryCast(TrAct.GetObject(defId, OpenMode.ForRead), AttributeDefinition)
            If attDef IsNot Nothing AndAlso Not attDef.Constant Then
                Dim attRef As New AttributeReference
                attRef.SetAttributeFromBlock(attDef, blockRef.BlockTransform)
                blockRef.AttributeCollection.AppendAttribute(attRef)
                TrAct.AddNewlyCreatedDBObject(attRef, True)
            End If
        Next
        Return id
    End Function

End Class
