' Stand-in for the CAD host's API (Teigha.DatabaseServices): a real in-memory drawing database with
' tables, dictionaries, entities, transactions that roll back, and its own plain file format
' (binary serialization of the object table), written by SaveAs and read by ReadDwgFile.
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
        ForNotify
    End Enum

    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
        LayoutName = 410
    End Enum

    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
    End Enum

    Public Enum PlotPaperUnit
        Inches = 0
        Millimeters = 1
        Pixels = 2
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
        Replace = 2
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
    End Enum

    Public Enum DwgVersion
        Current
    End Enum

    Public Enum DynamicBlockReferencePropertyUnitsType
        NoUnits
        Angular
        Distance
        Area
    End Enum

    Public Enum HatchPatternType
        UserDefined
        PreDefined
        CustomDefined
    End Enum

    Public Enum LineWeight
        ByLayer = -1
        ByBlock = -2
        ByLineWeightDefault = -3
    End Enum

    Public NotInheritable Class SymbolUtilityServices
        Public Shared ReadOnly Property LinetypeByLayerName As String = "ByLayer"
    End Class

    Public NotInheritable Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    <Serializable>
    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>Refers to one object of a database; Null refers to none.</summary>
    <Serializable>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return Obj.GetRXClass
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return Obj.Handle
            End Get
        End Property
        Public ReadOnly Property OldId As Long
            Get
                Return If(Obj Is Nothing, 0, Obj.Handle.Value)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return Obj?.Database
            End Get
        End Property
        ''' <summary>Opens the object through the database's top transaction.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Dim tr = Obj.Database?.TransactionManager.TopTransaction
            Return If(tr Is Nothing, Obj, tr.GetObject(Me, mode))
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso CType(o, ObjectId).Obj Is Obj
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return If(Obj Is Nothing, 0, Obj.GetHashCode)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & OldId & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable
        Private ReadOnly pIds As New List(Of ObjectId)
        Public Sub Add(id As ObjectId)
            pIds.Add(id)
        End Sub
        Public Sub Remove(id As ObjectId)
            pIds.Remove(id)
        End Sub
        Public Function Contains(id As ObjectId) As Boolean
            Return pIds.Contains(id)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pIds.GetEnumerator
        End Function
    End Class

    Public Class DBObjectCollection
        Implements IEnumerable
        Private ReadOnly pItems As New List(Of DBObject)
        Public Sub Add(o As DBObject)
            pItems.Add(o)
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pItems.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pItems.GetEnumerator
        End Function
    End Class

    Public Class IdMapping
    End Class

#Region "Database, transactions"

    <Serializable>
    Public Class Database
        Implements IDisposable
        Friend Objects As New List(Of DBObject)
        Friend NextHandle As Long = 1
        Friend pBlockTableId, pLayerTableId, pLayoutDictionaryId As ObjectId
        Friend CurrentLayoutName As String = "Model"
        Public Property Clayer As ObjectId
        Public Property Insunits As UnitsValue = UnitsValue.Millimeters
        <NonSerialized> Private pTransactionManager As TransactionManager

        ''' <summary>With buildDefaultDrawing: block table with model space, layer 0 and the Model layout.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            If Not buildDefaultDrawing Then Return
            pBlockTableId = AddObject(New BlockTable, Nothing)
            pLayerTableId = AddObject(New LayerTable, Nothing)
            pLayoutDictionaryId = AddObject(New DBDictionary, Nothing)
            Clayer = CType(pLayerTableId.Obj, LayerTable).Add(New LayerTableRecord With {.Name = "0"})
            Dim ms As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
            CType(pBlockTableId.Obj, BlockTable).Add(ms)
            Dim model As New Layout With {.pName = "Model", .BlockTableRecordId = ms.ObjectId}
            ms.LayoutId = CType(pLayoutDictionaryId.Obj, DBDictionary).SetAt("Model", model)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                If pTransactionManager Is Nothing Then pTransactionManager = New TransactionManager
                Return pTransactionManager
            End Get
        End Property
        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTableId
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTableId
            End Get
        End Property
        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return pLayoutDictionaryId
            End Get
        End Property
        ''' <summary>Model space, or the block record of the current paper layout.</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Dim dict = CType(pLayoutDictionaryId.Obj, DBDictionary)
                Return CType(dict(CurrentLayoutName).Obj, Layout).BlockTableRecordId
            End Get
        End Property

        Friend Function AddObject(o As DBObject, owner As DBObject) As ObjectId
            o.pDatabase = Me
            o.pHandle = NextHandle
            o.pOwner = owner
            NextHandle += 1
            Objects.Add(o)
            TransactionManager.TopTransaction?.Added.Add(o)
            Return o.ObjectId
        End Function

        ''' <summary>
        ''' createIfNotFound and identifier are ignored in this stub, so a handle that no object
        ''' carries gives ObjectId.Null even when createIfNotFound is True, whereas the host then
        ''' makes a new id for that handle.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim o = Objects.FirstOrDefault(Function(x) x.pHandle = objHandle.Value)
            Return If(o Is Nothing, ObjectId.Null, o.ObjectId)
        End Function

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Using fs As New IO.FileStream(fileName, IO.FileMode.Create)
                Call New BinaryFormatter().Serialize(fs, Me)
            End Using
        End Sub

        ''' <summary>Reads a drawing written by SaveAs into this (empty) database.</summary>
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            Dim loaded As Database
            ' share, allowCPConversion and password are ignored in this stub, which always opens
            ' the file with FileShare.ReadWrite and needs no password, whereas the host opens it
            ' with the sharing asked for and uses the password for an encrypted drawing.
            Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                loaded = CType(New BinaryFormatter().Deserialize(fs), Database)
            End Using
            For Each f In GetType(Database).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                f.SetValue(Me, f.GetValue(loaded))
            Next
            For Each o In Objects
                o.pDatabase = Me
            Next
        End Sub

        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            ReadDwgFile(fileName, IO.FileShare.Read, allowCPConversion, password)
        End Sub

        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>
        ''' Copies the entities into the block record owner (of any database). Layers are taken by
        ''' name: a layer the target lacks is copied, an existing one is kept (Ignore).
        ''' </summary>
        Public Sub WblockCloneObjects(ids As ObjectIdCollection, owner As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            ' mapping gets no id pairs and cloning is not used in this stub, so an existing layer
            ' is kept even with Replace, whereas the host fills the mapping with source and clone
            ' ids and overwrites records of the same name on Replace.
            Dim target = CType(owner.Obj, BlockTableRecord)
            Dim targetDb = target.Database
            For Each id As ObjectId In ids
                Dim source = CType(id.Obj, Entity)
                ' Only the layer is brought across in this stub, so a copied block reference still
                ' names the source database's block record, whereas the host also clones the block
                ' definitions the entities refer to into the target.
                Dim copy = CType(source.Clone, Entity)
                copy.Layer = targetDb.ImportLayer(source.Database.LayerTable(source.Layer).Obj)
                Dim vp = TryCast(copy, Viewport)
                If vp IsNot Nothing Then
                    vp.Frozen = vp.Frozen.Select(Function(l) targetDb.LayerTable(targetDb.ImportLayer(l.Obj))).ToList
                End If
                target.AppendEntity(copy)
            Next
        End Sub

        Friend ReadOnly Property LayerTable As LayerTable
            Get
                Return CType(pLayerTableId.Obj, LayerTable)
            End Get
        End Property

        ''' <summary>Returns the name of this database's layer matching the record, copying it when missing.</summary>
        Private Function ImportLayer(record As DBObject) As String
            Dim layer = CType(record, LayerTableRecord)
            If Not LayerTable.Has(layer.Name) Then
                LayerTable.Add(New LayerTableRecord With {.Name = layer.Name, .Color = layer.Color, .IsFrozen = layer.IsFrozen})
            End If
            Return layer.Name
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Friend ReadOnly Open As New List(Of Transaction)
        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Open.Add(tr)
            Return tr
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Commit hands the changes on to the enclosing transaction (or keeps them); Dispose without
    ''' Commit restores every object opened for write and removes every object added.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly pManager As TransactionManager
        Friend ReadOnly Added As New List(Of DBObject)
        Friend ReadOnly Saved As New Dictionary(Of DBObject, Dictionary(Of FieldInfo, Object))

        Friend Sub New(manager As TransactionManager)
            pManager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If id.IsNull Then Throw New ArgumentException("eNullObjectId")
            If id.IsErased Then Throw New InvalidOperationException("eWasErased")
            If mode = OpenMode.ForWrite Then Save(id.Obj)
            Return id.Obj
        End Function

        ''' <summary>
        ''' Empty in this stub, because AddObject already puts every appended or added object in the
        ''' top transaction's Added list, whereas the host needs this call before the transaction
        ''' takes charge of a new object.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(o As DBObject, add As Boolean)
        End Sub

        Friend Sub Save(o As DBObject)
            If Added.Contains(o) OrElse Saved.ContainsKey(o) Then Return
            Saved(o) = DBObject.Fields(o).ToDictionary(Function(f) f, Function(f) DBObject.CopyValue(f.GetValue(o)))
        End Sub

        Public Sub Commit()
            If Not pManager.Open.Remove(Me) Then Return
            Dim outer = pManager.TopTransaction
            If outer Is Nothing Then Return
            outer.Added.AddRange(Added)
            For Each s In Saved
                If Not outer.Added.Contains(s.Key) AndAlso Not outer.Saved.ContainsKey(s.Key) Then outer.Saved(s.Key) = s.Value
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not pManager.Open.Remove(Me) Then Return
            For Each s In Saved
                For Each f In s.Value
                    f.Key.SetValue(s.Key, f.Value)
                Next
            Next
            For Each o In Added
                o.pErased = True
                o.Database?.Objects.Remove(o)
            Next
        End Sub
    End Class

#End Region

#Region "Objects and tables"

    <Serializable>
    Public MustInherit Class DBObject
        Implements IDisposable
        Friend pDatabase As Database
        Friend pHandle As Long
        Friend pOwner As DBObject
        Friend pErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDatabase Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property

        ''' <summary>Records the object's state in the open transaction before it changes.</summary>
        Friend Sub Touch()
            pDatabase?.TransactionManager.TopTransaction?.Save(Me)
        End Sub

        Public Sub [Erase]()
            Touch()
            pErased = True
        End Sub

        Public Sub UpgradeOpen()
            Touch()
        End Sub

        Friend Overridable ReadOnly Property DxfName As String
            Get
                Return Me.GetType.Name.ToUpper
            End Get
        End Property

        Public Function GetRXClass() As RXClass
            Return New RXClass("AcDb" & Me.GetType.Name.Replace("DB", ""), DxfName)
        End Function

        ''' <summary>A copy outside any database; its lists are copied, the objects they name are shared.</summary>
        Public Overridable Function Clone() As Object
            Dim copy = CType(MemberwiseClone(), DBObject)
            For Each f In Fields(copy)
                f.SetValue(copy, CopyValue(f.GetValue(copy)))
            Next
            copy.pDatabase = Nothing
            copy.pHandle = 0
            copy.pOwner = Nothing
            copy.pErased = False
            Return copy
        End Function

        Friend Shared Function Fields(o As DBObject) As IEnumerable(Of FieldInfo)
            Dim all As New List(Of FieldInfo)
            Dim t = o.GetType
            While t IsNot GetType(Object)
                all.AddRange(t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return all
        End Function

        Friend Shared Function CopyValue(v As Object) As Object
            If TypeOf v Is ICollection AndAlso Not TypeOf v Is Array Then Return Activator.CreateInstance(v.GetType, v)
            Return v
        End Function

        Public Shared Operator =(a As DBObject, b As DBObject) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As DBObject, b As DBObject) As Boolean
            Return a IsNot b
        End Operator

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    <Serializable>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable
        Friend Records As New List(Of ObjectId)

        Public Function Has(name As String) As Boolean
            Return Not Find(name).IsNull
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id = Find(name)
                If id.IsNull Then Throw New KeyNotFoundException("eKeyNotFound: " & name)
                Return id
            End Get
        End Property
        Private Function Find(name As String) As ObjectId
            Return Records.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(CType(r.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
        ''' <summary>
        ''' No check on names in this stub, so a second record with an existing name is added and
        ''' Find then returns the first, whereas the host throws eDuplicateRecordName.
        ''' </summary>
        Public Function Add(record As SymbolTableRecord) As ObjectId
            Touch()
            Dim id = pDatabase.AddObject(record, Me)
            Records.Add(id)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Records.Where(Function(r) Not r.IsErased).GetEnumerator
        End Function
    End Class

    <Serializable>
    Public Class BlockTable
        Inherits SymbolTable
    End Class

    <Serializable>
    Public Class LayerTable
        Inherits SymbolTable
    End Class

    <Serializable>
    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    <Serializable>
    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Public Property IsFrozen As Boolean
    End Class

    <Serializable>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable
        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Public Shared ReadOnly PaperSpace As String = "*Paper_Space"
        Friend Entities As New List(Of ObjectId)
        Public Property LayoutId As ObjectId
        ''' <summary>Stand-in for a dynamic block's angular parameters (names); each turns the content about the base point.</summary>
        Public Property DynamicAngularProperties As New List(Of String)

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return DynamicAngularProperties.Count > 0
            End Get
        End Property
        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Entities.Any(Function(e) TypeOf e.Obj Is AttributeDefinition)
            End Get
        End Property
        Public Function AppendEntity(entity As Entity) As ObjectId
            Touch()
            If entity.Layer = "" Then entity.Layer = "0"
            Dim id = pDatabase.AddObject(entity, Me)
            Entities.Add(id)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entities.Where(Function(e) Not e.IsErased).GetEnumerator
        End Function
    End Class

    <Serializable>
    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId
        Public Sub New(key As String, value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub
    End Structure

    <Serializable>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable
        Friend Entries As New List(Of DBDictionaryEntry)

        Private Function IndexOf(key As String) As Integer
            Return Entries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not e.Value.IsErased)
        End Function
        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function
        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim i = IndexOf(key)
                If i < 0 Then Throw New KeyNotFoundException("eKeyNotFound: " & key)
                Return Entries(i).Value
            End Get
        End Property
        ''' <summary>
        ''' An existing key is not replaced in this stub: a second entry is appended and lookups
        ''' keep finding the first, whereas the host replaces the object stored under that key.
        ''' </summary>
        Public Function SetAt(key As String, value As DBObject) As ObjectId
            Touch()
            Dim id = If(value.Database Is Nothing, pDatabase.AddObject(value, Me), value.ObjectId)
            Entries.Add(New DBDictionaryEntry(key, id))
            Return id
        End Function
        Friend Sub Rename(oldKey As String, newKey As String)
            Touch()
            Dim i = IndexOf(oldKey)
            Entries(i) = New DBDictionaryEntry(newKey, Entries(i).Value)
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Entries.Where(Function(e) Not e.Value.IsErased).GetEnumerator
        End Function
    End Class

    <Serializable>
    Public Class CustomScale
        Public ReadOnly Property Numerator As Double
        Public ReadOnly Property Denominator As Double
        Public Sub New(numerator As Double, denominator As Double)
            Me.Numerator = numerator
            Me.Denominator = denominator
        End Sub
    End Class

    <Serializable>
    Public Class Layout
        Inherits DBObject
        Friend pName As String
        Public Property BlockTableRecordId As ObjectId
        Public Property PlotPaperSize As Point2d
        Public Property PlotPaperUnits As PlotPaperUnit = PlotPaperUnit.Millimeters
        Public Property CustomPrintScale As New CustomScale(1, 1)

        ''' <summary>Renaming also renames the layout's entry in the layout dictionary.</summary>
        Public Property LayoutName As String
            Get
                Return pName
            End Get
            Set(value As String)
                Touch()
                TryCast(pOwner, DBDictionary)?.Rename(pName, value)
                pName = value
            End Set
        End Property

        ''' <summary>Copies the plot settings.</summary>
        Public Sub CopyFrom(other As Layout)
            Touch()
            PlotPaperSize = other.PlotPaperSize
            PlotPaperUnits = other.PlotPaperUnits
            CustomPrintScale = other.CustomPrintScale
        End Sub
    End Class

    ''' <summary>Works on HostApplicationServices.WorkingDatabase; layout names are case-insensitive.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager

        Private ReadOnly Property Db As Database
            Get
                Return HostApplicationServices.WorkingDatabase
            End Get
        End Property
        Private ReadOnly Property Dict As DBDictionary
            Get
                Return CType(Db.LayoutDictionaryId.Obj, DBDictionary)
            End Get
        End Property

        Public Function GetLayoutId(name As String) As ObjectId
            Return If(Dict.Contains(name), Dict(name), ObjectId.Null)
        End Function

        Public ReadOnly Property LayoutCount As Integer
            Get
                Return Dict.Cast(Of DBDictionaryEntry).Count
            End Get
        End Property

        ''' <summary>
        ''' A new paper layout: its block record holds its own paper-space viewport first, and one
        ''' default viewport more unless CREATEVIEWPORTS is 0.
        ''' </summary>
        Public Function CreateLayout(name As String) As ObjectId
            If Dict.Contains(name) Then Throw New ArgumentException("eDuplicateKey: " & name)
            Dim btr As New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace & Db.NextHandle}
            CType(Db.BlockTableId.Obj, BlockTable).Add(btr)
            Dim layout As New Layout With {.pName = name, .BlockTableRecordId = btr.ObjectId}
            btr.LayoutId = Dict.SetAt(name, layout)
            btr.AppendEntity(New Viewport)
            If CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("CREATEVIEWPORTS")) <> 0 Then
                btr.AppendEntity(New Viewport With {.Width = 250, .Height = 180})
            End If
            Return btr.LayoutId
        End Function

        Public Sub DeleteLayout(name As String)
            Dim id = GetLayoutId(name)
            If id.IsNull OrElse String.Equals(name, "Model", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("eInvalidInput: " & name)
            If String.Equals(Db.CurrentLayoutName, name, StringComparison.OrdinalIgnoreCase) Then Db.CurrentLayoutName = "Model"
            Dim layout = CType(id.Obj, Layout)
            Dim btr = CType(layout.BlockTableRecordId.Obj, BlockTableRecord)
            For Each e As ObjectId In btr
                e.Obj.Erase()
            Next
            btr.Erase()
            layout.Erase()
        End Sub

        Public Property CurrentLayout As String
            Get
                Return Db.CurrentLayoutName
            End Get
            Set(value As String)
                Db.CurrentLayoutName = CType(Dict(value).Obj, Layout).LayoutName
            End Set
        End Property
    End Class

#End Region

#Region "Entities"

    <Serializable>
    Public MustInherit Class Entity
        Inherits DBObject
        Private pLayer As String = ""
        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
        Public Property Linetype As String = "ByLayer"
        Public Property LineWeight As LineWeight = LineWeight.ByLayer

        Public Property Layer As String
            Get
                Return pLayer
            End Get
            Set(value As String)
                ' Any name is taken in this stub, even one with no layer record, whereas the host
                ' throws eKeyNotFound for a layer that is not in the drawing; LayerId then fails
                ' only when it is read.
                pLayer = value
            End Set
        End Property
        Public Property LayerId As ObjectId
            Get
                Return pDatabase.LayerTable(pLayer)
            End Get
            Set(value As ObjectId)
                pLayer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property

        ''' <summary>Throws where the entity has no extents, as the host does.</summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                ' DBText, AttributeDefinition, AttributeReference and Hatch do not override this
                ' in this stub, so asking for their extents always throws here, whereas the host
                ' gives these entities real extents.
                Throw New InvalidOperationException("eInvalidExtents")
            End Get
        End Property

        ''' <summary>
        ''' Hatch, Viewport and any other entity without an override keep this empty body in this
        ''' stub and stay where they are, whereas the host moves, turns and scales every entity by
        ''' the matrix.
        ''' </summary>
        Public Overridable Sub TransformBy(m As Matrix3d)
        End Sub

        ''' <summary>Takes the current layer of the working database.</summary>
        Public Sub SetDatabaseDefaults()
            Dim db = HostApplicationServices.WorkingDatabase
            ' Only the layer is set in this stub, whereas the host also takes colour, linetype,
            ' lineweight and the other entity defaults from the database.
            pLayer = CType(db.Clayer.Obj, LayerTableRecord).Name
        End Sub

        ''' <summary>Nothing is displayed by the stand-in, so highlighting and drawing change nothing.</summary>
        Public Sub Highlight()
        End Sub
        Public Sub Draw()
        End Sub

        Friend Shared Function ExtentsOf(points As IEnumerable(Of Point3d)) As Extents3d
            If Not points.Any Then Throw New InvalidOperationException("eInvalidExtents")
            Dim e As New Extents3d(points.First, points.First)
            For Each p In points
                e.AddPoint(p)
            Next
            Return e
        End Function
    End Class

    <Serializable>
    Public MustInherit Class Curve
        Inherits Entity
        Public MustOverride ReadOnly Property StartPoint As Point3d
    End Class

    <Serializable>
    Public Class Polyline
        Inherits Curve
        Friend Vertices As New List(Of Point2d)

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property
        ''' <summary>
        ''' bulge, startWidth and endWidth are dropped in this stub, so every segment stays straight
        ''' with no width, whereas the host stores them on the vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Touch()
            Vertices.Insert(index, pt)
        End Sub
        Public Sub RemoveVertexAt(index As Integer)
            Touch()
            Vertices.RemoveAt(index)
        End Sub
        Public Sub SetPointAt(index As Integer, pt As Point2d)
            Touch()
            Vertices(index) = pt
        End Sub
        Public Function GetPoint3dAt(index As Integer) As Point3d
            Return New Point3d(Vertices(index).X, Vertices(index).Y, 0)
        End Function
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return ExtentsOf(Enumerable.Range(0, Vertices.Count).Select(AddressOf GetPoint3dAt))
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Vertices = Vertices.Select(Function(v) New Point3d(v.X, v.Y, 0).TransformBy(m)).Select(Function(p) New Point2d(p.X, p.Y)).ToList
        End Sub
    End Class

    <Serializable>
    Public Class Circle
        Inherits Curve
        Public Property Center As Point3d
        Public Property Radius As Double
        Public Overrides ReadOnly Property StartPoint As Point3d
            Get
                Return New Point3d(Center.X + Radius, Center.Y, Center.Z)
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(New Point3d(Center.X - Radius, Center.Y - Radius, Center.Z), New Point3d(Center.X + Radius, Center.Y + Radius, Center.Z))
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Radius *= New Vector3d(1, 0, 0).TransformBy(m).Length
            Center = Center.TransformBy(m)
        End Sub
    End Class

    <Serializable>
    Public Class DBPoint
        Inherits Entity
        Public Property Position As Point3d
        Public Sub New()
        End Sub
        Public Sub New(position As Point3d)
            Me.Position = position
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POINT"
            End Get
        End Property
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(Position, Position)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    <Serializable>
    Public Class Hatch
        Inherits Entity
        Public Property PatternType As HatchPatternType
        Public Property PatternName As String = ""
        Public Property PatternAngle As Double
        Public Property PatternScale As Double = 1
        Public Property Associative As Boolean
        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            Me.PatternType = patternType
            Me.PatternName = patternName
        End Sub
        ''' <summary>Nothing is displayed by the stand-in, so there are no pattern lines to compute.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub
    End Class

    <Serializable>
    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    <Serializable>
    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Constant As Boolean
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property
    End Class

    <Serializable>
    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag
            TextString = definition.TextString
            Position = definition.Position.TransformBy(blockTransform)
            Layer = definition.Layer
        End Sub
    End Class

    ''' <summary>The attribute references of one block reference.</summary>
    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly pOwner As BlockReference
        Friend Sub New(owner As BlockReference)
            pOwner = owner
        End Sub
        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            pOwner.Touch()
            Dim id = pOwner.Database.AddObject(attribute, pOwner)
            pOwner.Attributes.Add(id)
            Return id
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pOwner.Attributes.Where(Function(a) Not a.IsErased).GetEnumerator
        End Function
    End Class

    Public Class DynamicBlockReferenceProperty
        Private ReadOnly pOwner As BlockReference
        Public ReadOnly Property PropertyName As String
        Friend Sub New(owner As BlockReference, name As String)
            pOwner = owner
            PropertyName = name
        End Sub
        Public ReadOnly Property UnitsType As DynamicBlockReferencePropertyUnitsType
            Get
                ' Always Angular in this stub, for every property, whereas the host reports each
                ' property's own kind, such as distance or no units.
                Return DynamicBlockReferencePropertyUnitsType.Angular
            End Get
        End Property
        ''' <summary>The angle in radians.</summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                Return If(pOwner.DynamicValues.TryGetValue(PropertyName, v), v, 0.0)
            End Get
            Set(v As Object)
                pOwner.Touch()
                pOwner.DynamicValues(PropertyName) = CDbl(v)
            End Set
        End Property
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Implements IEnumerable
        Private ReadOnly pItems As List(Of DynamicBlockReferenceProperty)
        Friend Sub New(items As List(Of DynamicBlockReferenceProperty))
            pItems = items
        End Sub
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pItems.GetEnumerator
        End Function
    End Class

    <Serializable>
    Public Class BlockReference
        Inherits Entity
        Private pBlockTableRecord As ObjectId
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Friend Attributes As New List(Of ObjectId)
        Friend DynamicValues As New Dictionary(Of String, Object)

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            pBlockTableRecord = blockTableRecord
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return pBlockTableRecord
            End Get
        End Property
        Private ReadOnly Property Definition As BlockTableRecord
            Get
                Return CType(pBlockTableRecord.Obj, BlockTableRecord)
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Displacement(Position - Point3d.Origin) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) * Matrix3d.Scaling(ScaleFactors)
            End Get
        End Property
        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return Definition.IsDynamicBlock
            End Get
        End Property
        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Return New DynamicBlockReferencePropertyCollection(Definition.DynamicAngularProperties.Select(Function(n) New DynamicBlockReferenceProperty(Me, n)).ToList)
            End Get
        End Property

        ''' <summary>Copies of the definition's entities, turned by the dynamic angles about the base point, then placed by BlockTransform.</summary>
        Public Sub Explode(entitySet As DBObjectCollection)
            Dim angle = DynamicValues.Values.Sum(Function(v) CDbl(v))
            Dim m = BlockTransform * Matrix3d.Rotation(angle, Vector3d.ZAxis, Point3d.Origin)
            For Each id As ObjectId In Definition
                Dim copy = CType(id.Obj.Clone, Entity)
                copy.TransformBy(m)
                entitySet.Add(copy)
            Next
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim parts As New DBObjectCollection
                Explode(parts)
                Dim corners As New List(Of Point3d)
                For Each e As Entity In parts
                    Try
                        corners.Add(e.GeometricExtents.MinPoint)
                        corners.Add(e.GeometricExtents.MaxPoint)
                    Catch ex As InvalidOperationException
                    End Try
                Next
                Return ExtentsOf(corners)
            End Get
        End Property

        ''' <summary>Applies m on top of the block transform and reads position, rotation and scale back.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim t = m * BlockTransform
            Dim xAxis = New Vector3d(1, 0, 0).TransformBy(t)
            ScaleFactors = New Scale3d(xAxis.Length, New Vector3d(0, 1, 0).TransformBy(t).Length, New Vector3d(0, 0, 1).TransformBy(t).Length)
            Rotation = Math.Atan2(xAxis.Y, xAxis.X)
            Position = Point3d.Origin.TransformBy(t)
        End Sub
    End Class

    <Serializable>
    Public Class Viewport
        Inherits Entity
        Public Property Width As Double
        Public Property Height As Double
        Public Property CustomScale As Double = 1
        Public Property CenterPoint As Point3d
        Public Property ViewCenter As Point2d
        Public Property ViewTarget As Point3d
        Public Property TwistAngle As Double
        Public Property Locked As Boolean
        Friend Frozen As New List(Of ObjectId)

        Public Function GetFrozenLayers() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Frozen.ForEach(AddressOf ids.Add)
            Return ids
        End Function
        Public Sub FreezeLayersInViewport(layerIds As IEnumerator)
            Touch()
            While layerIds.MoveNext
                If Not Frozen.Contains(CType(layerIds.Current, ObjectId)) Then Frozen.Add(CType(layerIds.Current, ObjectId))
            End While
        End Sub
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(New Point3d(CenterPoint.X - Width / 2, CenterPoint.Y - Height / 2, 0), New Point3d(CenterPoint.X + Width / 2, CenterPoint.Y + Height / 2, 0))
            End Get
        End Property
    End Class

    <Serializable>
    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property Height As Double
        Public Property Width As Double
        Public Property Target As Point3d
        Public Property CenterPoint As Point2d
    End Class

#End Region

End Namespace
