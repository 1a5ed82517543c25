' Stand-in for the CAD program's .NET API (Autodesk.AutoCAD.DatabaseServices), not the real one: a
' plain in-memory drawing. SaveAs/ReadDwgFile use the stand-in's own format (BinaryFormatter), not
' DWG. Changes take effect at once; a transaction that is not committed does not undo them.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

	Public Enum OpenMode
		ForRead
		ForWrite
	End Enum

	Public Enum DwgVersion
		Current
	End Enum

	' Refers to its object; equal ids are the same object.
	<Serializable()> Public Structure ObjectId
		Friend ReadOnly Obj As DBObject
		Friend Sub New(o As DBObject)
			Obj = o
		End Sub
		Public Shared ReadOnly Property Null As ObjectId
		Public ReadOnly Property IsValid As Boolean
			Get
				Return Database IsNot Nothing
			End Get
		End Property
		Public ReadOnly Property Database As Database
			Get
				Return Obj?.Database
			End Get
		End Property
		Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
			Return a.Obj Is b.Obj
		End Operator
		Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
			Return a.Obj IsNot b.Obj
		End Operator
		Public Overrides Function Equals(o As Object) As Boolean
			Return TypeOf o Is ObjectId AndAlso CType(o, ObjectId) = Me
		End Function
		Public Overrides Function GetHashCode() As Integer
			Return If(Obj Is Nothing, 0, Obj.GetHashCode())
		End Function
	End Structure

	Public Class ObjectIdCollection
		Implements IEnumerable
		Private ReadOnly Ids As New List(Of ObjectId)
		Public Sub New() : End Sub
		Public Sub New(values As ObjectId())
			Ids.AddRange(values)
		End Sub
		Public Function Add(value As ObjectId) As Integer
			Ids.Add(value) : Return Ids.Count - 1
		End Function
		Public ReadOnly Property Count As Integer
			Get
				Return Ids.Count
			End Get
		End Property
		Default Public ReadOnly Property Item(index As Integer) As ObjectId
			Get
				Return Ids(index)
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Ids.ToArray().GetEnumerator()
		End Function
	End Class

	<Serializable()> Public Structure TypedValue
		Public ReadOnly Property TypeCode As Short
		Public ReadOnly Property Value As Object
		Public Sub New(typeCode As Integer, value As Object)
			_TypeCode = CShort(typeCode) : _Value = value
		End Sub
	End Structure

	<Serializable()> Public Class ResultBuffer
		Implements IEnumerable
		Private ReadOnly Items As New List(Of TypedValue)
		Public Sub New(ParamArray values As TypedValue())
			Items.AddRange(values)
		End Sub
		Public Sub Add(value As TypedValue)
			Items.Add(value)
		End Sub
		Public Function AsArray() As TypedValue()
			Return Items.ToArray()
		End Function
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return AsArray().GetEnumerator()
		End Function
	End Class

	<Serializable()> Public MustInherit Class DBObject
		Public ReadOnly Property Database As Database
		Public ReadOnly Property OwnerId As ObjectId
		Public ReadOnly Property IsWriteEnabled As Boolean = True   ' new objects are write enabled
		Public ReadOnly Property ExtensionDictionary As ObjectId
		Private XGroups As New List(Of List(Of TypedValue))   ' each begins with (1001, application name)

		Public ReadOnly Property ObjectId As ObjectId
			Get
				Return If(_Database Is Nothing, New ObjectId(), New ObjectId(Me))
			End Get
		End Property
		Public Sub UpgradeOpen()
			_IsWriteEnabled = True
		End Sub
		Friend Sub Open(forWrite As Boolean)
			_IsWriteEnabled = forWrite
		End Sub
		' Symbol, dictionary and application names compare without case.
		Friend Shared Function SameName(a As String, b As String) As Boolean
			Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
		End Function
		Friend Sub CheckWrite()
			If Not _IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
		End Sub

		' Set replaces the groups of the applications it names; a group of only (1001, name)
		' removes that application's xdata.
		Public Property XData As ResultBuffer
			Get
				Return If(XGroups.Count = 0, Nothing, New ResultBuffer(XGroups.SelectMany(Function(g) g).ToArray()))
			End Get
			Set(value As ResultBuffer)
				' This setter neither requires the object to be open for write nor checks that
				' each 1001 name is registered in the drawing's RegAppTable. The CAD program
				' throws in both of those cases.
				Dim grp As List(Of TypedValue) = Nothing
				For Each tv As TypedValue In value.AsArray()
					If tv.TypeCode = 1001 Then
						XGroups.RemoveAll(Function(x) SameName(x(0).Value, tv.Value))
						grp = New List(Of TypedValue) : XGroups.Add(grp)
					End If
					If grp Is Nothing Then Throw New ArgumentException("eBadDxfSequence")
					grp.Add(tv)
				Next
				XGroups.RemoveAll(Function(x) x.Count = 1)
			End Set
		End Property
		Public Function GetXDataForApplication(applicationName As String) As ResultBuffer
			Dim grp As List(Of TypedValue) = XGroups.FirstOrDefault(Function(x) SameName(x(0).Value, applicationName))
			Return If(grp Is Nothing, Nothing, New ResultBuffer(grp.ToArray()))
		End Function

		Public Sub CreateExtensionDictionary()
			CheckWrite()
			If Not _ExtensionDictionary.IsValid Then _ExtensionDictionary = Own(New DBDictionary)
		End Sub

		' Puts a new object into this object's database, owned by this object.
		Friend Function Own(child As DBObject) As ObjectId
			If _Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
			child.Attach(_Database, New ObjectId(Me))
			Return child.ObjectId
		End Function
		Friend Sub Attach(db As Database, owner As ObjectId)
			If _Database IsNot db Then db.Objects.Add(Me)
			_Database = db : _OwnerId = owner
		End Sub
		' A copy outside any database (no owner, no extension dictionary).
		Friend Function Copy() As DBObject
			Dim c As DBObject = MemberwiseClone()
			c._Database = Nothing : c._OwnerId = Nothing : c._ExtensionDictionary = Nothing : c._IsWriteEnabled = True
			c.XGroups = New List(Of List(Of TypedValue))(XGroups)
			Return c
		End Function
	End Class

	<Serializable()> Public Class Xrecord
		Inherits DBObject
		Private Values As TypedValue() = {}
		Public Property Data As ResultBuffer
			Get
				Return New ResultBuffer(Values)
			End Get
			Set(value As ResultBuffer)
				Values = value.AsArray()
			End Set
		End Property
	End Class

	<Serializable()> Public Structure DBDictionaryEntry
		Public ReadOnly Property Key As String
		Public ReadOnly Property Value As ObjectId
		Public Sub New(key As String, value As ObjectId)
			_Key = key : _Value = value
		End Sub
	End Structure

	<Serializable()> Public Class DBDictionary
		Inherits DBObject
		Implements IEnumerable
		Private ReadOnly Entries As New List(Of DBDictionaryEntry)
		Private Function IndexOf(key As String) As Integer
			Return Entries.FindIndex(Function(e) SameName(e.Key, key))
		End Function
		Public Function SetAt(searchKey As String, newValue As DBObject) As ObjectId
			CheckWrite()
			Return Put(searchKey, newValue)
		End Function
		Friend Function Put(key As String, value As DBObject) As ObjectId
			Dim entry As New DBDictionaryEntry(key, Own(value)), i As Integer = IndexOf(key)
			If i < 0 Then Entries.Add(entry) Else Entries(i) = entry
			Return entry.Value
		End Function
		Public Function GetAt(entryName As String) As ObjectId
			If Not Contains(entryName) Then Throw New KeyNotFoundException(entryName)
			Return Entries(IndexOf(entryName)).Value
		End Function
		Public Function Contains(entryName As String) As Boolean
			Return IndexOf(entryName) >= 0
		End Function
		Public Function NameAt(id As ObjectId) As String
			Return Entries.First(Function(e) e.Value = id).Key
		End Function
		Public Sub SetName(oldName As String, newName As String)
			CheckWrite()
			If Not SameName(oldName, newName) AndAlso Contains(newName) Then Throw New ArgumentException("eDuplicateKey: " & newName)
			Dim i As Integer = IndexOf(oldName)
			Entries(i) = New DBDictionaryEntry(newName, Entries(i).Value)
		End Sub
		Public ReadOnly Property Count As Integer
			Get
				Return Entries.Count
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Entries.ToArray().GetEnumerator()
		End Function
	End Class

	<Serializable()> Public MustInherit Class SymbolTable
		Inherits DBObject
		Implements IEnumerable
		Private ReadOnly Ids As New List(Of ObjectId)
		Public Function Has(key As String) As Boolean
			Return Ids.Any(Function(i) SameName(CType(i.Obj, SymbolTableRecord).Name, key))
		End Function
		Default Public ReadOnly Property Item(key As String) As ObjectId
			Get
				If Not Has(key) Then Throw New KeyNotFoundException(key)
				Return Ids.First(Function(i) SameName(CType(i.Obj, SymbolTableRecord).Name, key))
			End Get
		End Property
		Public Function Add(value As SymbolTableRecord) As ObjectId
			CheckWrite()
			Return Put(value)
		End Function
		Friend Function Put(value As SymbolTableRecord) As ObjectId
			If Has(value.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & value.Name)
			Ids.Add(Own(value))
			Return value.ObjectId
		End Function
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Ids.ToArray().GetEnumerator()
		End Function
	End Class
	<Serializable()> Public NotInheritable Class BlockTable : Inherits SymbolTable : End Class
	<Serializable()> Public NotInheritable Class LayerTable : Inherits SymbolTable : End Class

	<Serializable()> Public MustInherit Class SymbolTableRecord
		Inherits DBObject
		Public Property Name As String = ""
	End Class
	<Serializable()> Public NotInheritable Class LayerTableRecord : Inherits SymbolTableRecord : End Class

	<Serializable()> Public NotInheritable Class BlockTableRecord
		Inherits SymbolTableRecord
		Implements IEnumerable
		Public Shared ReadOnly ModelSpace As String = "*Model_Space"
		Private ReadOnly Ids As New List(Of ObjectId)
		Public Function AppendEntity(entity As Entity) As ObjectId
			CheckWrite()
			Return Put(entity)
		End Function
		' An entity without a layer goes on the current layer.
		Friend Function Put(entity As Entity) As ObjectId
			Ids.Add(Own(entity))
			If entity.LayerId.Obj Is Nothing Then entity.LayerId = Database.Clayer
			Return entity.ObjectId
		End Function
		Public ReadOnly Property HasAttributeDefinitions As Boolean
			Get
				Return Ids.Any(Function(i) TypeOf i.Obj Is AttributeDefinition)
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Ids.ToArray().GetEnumerator()
		End Function
	End Class

	<Serializable()> Public MustInherit Class Entity
		Inherits DBObject
		Public Property LayerId As ObjectId
		Public ReadOnly Property BlockId As ObjectId
			Get
				Return OwnerId
			End Get
		End Property
	End Class

	<Serializable()> Public MustInherit Class Curve
		Inherits Entity
		Public MustOverride Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
		Public MustOverride Function GetFirstDerivative(point As Point3d) As Vector3d
	End Class

	<Serializable()> Public Class Line
		Inherits Curve
		Public Property StartPoint As Point3d
		Public Property EndPoint As Point3d
		Public Sub New() : End Sub
		Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
			StartPoint = pointer1 : EndPoint = pointer2
		End Sub
		' The nearest point of the segment (of the whole line when extend).
		Public Overrides Function GetClosestPointTo(givenPoint As Point3d, extend As Boolean) As Point3d
			Dim d As Vector3d = EndPoint - StartPoint
			If d.Length = 0 Then Return StartPoint
			Dim t As Double = (givenPoint - StartPoint).DotProduct(d) / d.DotProduct(d)
			If Not extend Then t = Math.Max(0, Math.Min(1, t))
			Return StartPoint + d * t
		End Function
		Public Overrides Function GetFirstDerivative(point As Point3d) As Vector3d
			Return EndPoint - StartPoint
		End Function
	End Class

	<Serializable()> Public Class DBPoint
		Inherits Entity
		Public Property Position As Point3d
		Public Sub New(position As Point3d)
			Me.Position = position
		End Sub
	End Class

	<Serializable()> Public Class DBText
		Inherits Entity
		Public Property Position As Point3d
		Public Property TextString As String = ""
		Public Property Height As Double
		Public Property Rotation As Double
		Public Property TextStyleId As ObjectId
	End Class

	<Serializable()> Public Class AttributeDefinition
		Inherits DBText
		Public Property Tag As String = ""
		Public Property Prompt As String = ""
		Public Sub New(position As Point3d, text As String, tag As String, prompt As String, style As ObjectId)
			Me.Position = position : TextString = text : Me.Tag = tag : Me.Prompt = prompt : TextStyleId = style
		End Sub
	End Class

	<Serializable()> Public Class AttributeReference
		Inherits DBText
		Public Property Tag As String = ""
		' Tag, text, height and style from the definition, its position through the transform.
		Public Sub SetAttributeFromBlock(attdef As AttributeDefinition, blkXform As Matrix3d)
			Tag = attdef.Tag : TextString = attdef.TextString : Height = attdef.Height : TextStyleId = attdef.TextStyleId
			Position = attdef.Position.TransformBy(blkXform)
		End Sub
	End Class

	<Serializable()> Public Class AttributeCollection
		Implements IEnumerable
		Private ReadOnly Ref As BlockReference, Ids As New List(Of ObjectId)
		Friend Sub New(owner As BlockReference)
			Ref = owner
		End Sub
		Public Function AppendAttribute(attributeToAdd As AttributeReference) As ObjectId
			Ref.CheckWrite()
			Ids.Add(Ref.Own(attributeToAdd))
			Return attributeToAdd.ObjectId
		End Function
		Public ReadOnly Property Count As Integer
			Get
				Return Ids.Count
			End Get
		End Property
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Ids.ToArray().GetEnumerator()
		End Function
	End Class

	<Serializable()> Public Class BlockReference
		Inherits Entity
		Public Property Position As Point3d
		Public Property ScaleFactors As New Scale3d(1, 1, 1)
		Public Property Rotation As Double
		Public ReadOnly Property BlockTableRecord As ObjectId
		Public ReadOnly Property AttributeCollection As AttributeCollection
		Public Sub New(position As Point3d, blockTableRecord As ObjectId)
			Me.Position = position : _BlockTableRecord = blockTableRecord : _AttributeCollection = New AttributeCollection(Me)
		End Sub
		Public ReadOnly Property Name As String
			Get
				Return CType(BlockTableRecord.Obj, BlockTableRecord).Name
			End Get
		End Property
		' Scale, then rotate about Z, then move to Position.
		Public ReadOnly Property BlockTransform As Matrix3d
			Get
				Dim s As Scale3d = ScaleFactors
				Return Matrix3d.Displacement(Position - Point3d.Origin) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) *
					   New Matrix3d({s.X, 0, 0, 0, 0, s.Y, 0, 0, 0, 0, s.Z, 0, 0, 0, 0, 1})
			End Get
		End Property
	End Class

	<Serializable()> Public Structure IdPair
		Public ReadOnly Property Key As ObjectId
		Public ReadOnly Property Value As ObjectId
		Public ReadOnly Property IsPrimary As Boolean
		Public Sub New(key As ObjectId, value As ObjectId, isPrimary As Boolean)
			_Key = key : _Value = value : _IsPrimary = isPrimary
		End Sub
	End Structure

	Public Class IdMapping
		Implements IEnumerable
		Friend ReadOnly Pairs As New List(Of IdPair)
		Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
			Return Pairs.ToArray().GetEnumerator()
		End Function
	End Class

	<Serializable()> Public Class TransactionManager
		Public Function StartTransaction() As Transaction
			Return New Transaction()
		End Function
		Public Function StartOpenCloseTransaction() As Transaction
			Return New Transaction()
		End Function
	End Class

	' Hands out the objects themselves; ForRead leaves an object write enabled only when this
	' transaction opened or added it for write.
	Public Class Transaction
		Implements IDisposable
		Private ReadOnly Written As New HashSet(Of DBObject)
		Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
			' A null id throws ArgumentException here, whereas the CAD program throws its own
			' Autodesk.AutoCAD.Runtime.Exception with eNullObjectId.
			If id.Obj Is Nothing Then Throw New ArgumentException("eNullObjectId")
			If mode = OpenMode.ForWrite Then Written.Add(id.Obj)
			id.Obj.Open(Written.Contains(id.Obj))
			Return id.Obj
		End Function
		Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
			If add Then Written.Add(obj)
		End Sub
		Public Sub Commit() : End Sub
		Public Sub Dispose() Implements IDisposable.Dispose : End Sub
	End Class

	<Serializable()> Public Class Database
		Implements IDisposable
		Friend Objects As New List(Of DBObject)
		Public ReadOnly Property BlockTableId As ObjectId
		Public ReadOnly Property LayerTableId As ObjectId
		Public Property Clayer As ObjectId
		Public Property Textstyle As ObjectId
		Public ReadOnly Property TransactionManager As New TransactionManager

		' A default drawing has a block table with model space and a layer table with layer "0".
		Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
			' The CAD program's default drawing also holds paper space, the other symbol tables
			' and a Standard text style that Textstyle points to. In this stub, Textstyle stays
			' ObjectId.Null.
			If Not buildDefaultDrawing Then Return
			Dim bTable As New BlockTable, lTable As New LayerTable
			bTable.Attach(Me, Nothing) : _BlockTableId = bTable.ObjectId
			lTable.Attach(Me, Nothing) : _LayerTableId = lTable.ObjectId
			bTable.Put(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
			Clayer = lTable.Put(New LayerTableRecord With {.Name = "0"})
		End Sub
		Friend Function ModelSpace() As BlockTableRecord
			Return CType(BlockTableId.Obj, BlockTable)(BlockTableRecord.ModelSpace).Obj
		End Function

		' Copies each object into the owner dictionary under a new name "*An"; source -> copy is a
		' primary pair.
		Public Sub DeepCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, deferXlation As Boolean)
			Dim owner As DBDictionary = id.Obj
			For Each source As ObjectId In identifiers
				Dim n As Integer = owner.Count
				While owner.Contains("*A" & n) : n += 1 : End While
				mapping.Pairs.Add(New IdPair(source, owner.Put("*A" & n, source.Obj.Copy()), True))
			Next
		End Sub

		Public Sub SaveAs(fileName As String, version As DwgVersion)
			Using fs As New FileStream(fileName, FileMode.Create)
				Call New BinaryFormatter().Serialize(fs, Me)
			End Using
		End Sub
		Public Sub ReadDwgFile(fileName As String, fileSharing As FileShare, allowCPConversion As Boolean, password As String)
			Dim d As Database
			Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read, fileSharing)
				d = New BinaryFormatter().Deserialize(fs)
			End Using
			Objects = New List(Of DBObject)
			d.Objects.ForEach(Sub(o) o.Attach(Me, o.OwnerId))
			_BlockTableId = d.BlockTableId : _LayerTableId = d.LayerTableId : Clayer = d.Clayer : Textstyle = d.Textstyle
		End Sub

		' A new block definition from copies of the source's model space entities; their layers
		' are found (or made) here by name.
		Public Function Insert(blockName As String, source As Database, preserveSourceDatabase As Boolean) As ObjectId
			Dim rec As New BlockTableRecord With {.Name = blockName}, lTable As LayerTable = LayerTableId.Obj
			CType(BlockTableId.Obj, BlockTable).Put(rec)
			For Each id As ObjectId In source.ModelSpace()
				' The CAD program's Insert also copies the definitions of nested blocks, where
				' this stub throws instead.
				If TypeOf id.Obj Is BlockReference Then Throw New NotSupportedException("nested block references")
				Dim ent As Entity = id.Obj.Copy(), layer As String = CType(ent.LayerId.Obj, LayerTableRecord).Name
				If Not lTable.Has(layer) Then lTable.Put(New LayerTableRecord With {.Name = layer})
				ent.LayerId = lTable(layer)
				rec.Put(ent)
			Next
			Return rec.ObjectId
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose : End Sub
	End Class

End Namespace
