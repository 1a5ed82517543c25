Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' xUnit builds a new instance for each Fact, so every test gets its own drawing, transaction and
''' captured console, and Dispose runs after each test.
''' </summary>
Public Class OPCADToolsTests
    Implements IDisposable

    Private ReadOnly Doc As New Document(New Database(True, True))
    ''' <summary>
    ''' One transaction serves the whole test for every GetObject and new object; Dispose only
    ''' disposes it and never commits it.
    ''' </summary>
    Private ReadOnly Tr As Transaction = Doc.Database.TransactionManager.StartTransaction()
    ''' <summary>
    ''' Collects everything written to Console during the test; the pick tests compare prompts
    ''' against this text.
    ''' </summary>
    Private ReadOnly CommandLine As New IO.StringWriter
    ''' <summary>
    ''' A field initializer runs before the constructor redirects Console, so this holds the real
    ''' writer for Dispose to restore.
    ''' </summary>
    Private ReadOnly OldOut As IO.TextWriter = Console.Out
    Private ReadOnly Item As OPModules.OPModuleItem

    Public Sub New()
        Application.DocumentManager.MdiActiveDocument = Doc
        Console.SetOut(CommandLine)
        ' Load runs OPModules.Initialize only on its first call in the process and caches the
        ' result, so later test instances reuse the same module table.
        Recorder.Load()
        Item = OPModules.getOPModuleItem(GetType(TestModule))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(OldOut)
        Tr.Dispose()
    End Sub

    ''' <summary>A line in model space, with one xdata group for each application name.</summary>
    Private Function AddLine(ByVal X2 As Double, ByVal Y2 As Double, ParamArray AppNames As String()) As ObjectId
        Dim BT As BlockTable = Tr.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
        Dim MS As BlockTableRecord = Tr.GetObject(BT(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
        Dim Ln As New Line(Point3d.Origin, New Point3d(X2, Y2, 0))
        MS.AppendEntity(Ln)
        Tr.AddNewlyCreatedDBObject(Ln, True)
        If AppNames.Length > 0 Then
            Ln.XData = New ResultBuffer(AppNames.SelectMany(Function(A) {New TypedValue(1001, A), New TypedValue(1000, "tag")}).ToArray)
        End If
        Return Ln.ObjectId
    End Function

    Private Function AttributeTags(ByVal Ref As BlockReference) As IEnumerable(Of String)
        ' Tags come in the order of the attribute collection, so Assert.Equal on this result also
        ' checks their order.
        Return Ref.AttributeCollection.Cast(Of ObjectId).Select(Function(Id) CType(Tr.GetObject(Id, OpenMode.ForRead), AttributeReference).Tag)
    End Function

    <Fact> Public Sub SelectsTaggedObjectsByHandAndAllAtOnce()
        ' Geom carries the group name and this module's full name, OtherGeom the group name and
        ' another module's name, Label only this module's label name, and Untagged nothing.
        Dim Group = OPModules.OPModuleItem.EEDAppNameGroup
        Dim Geom = AddLine(1, 0, Group, Item.EEDAppNameFull)
        Dim OtherGeom = AddLine(2, 0, Group, Group & "....Other")
        Dim Label = AddLine(3, 0, Item.EEDAppNameFull_LabelObj)
        Dim Untagged = AddLine(4, 0)

        ' Selecting all tagged objects matches on the group name, so Label and Untagged are left
        ' out; results come in creation order.
        Assert.Equal({Geom, OtherGeom}, OPCADTools.OPSelection_OPAll(Doc.Editor, MsgTypes.Silent).Cast(Of ObjectId))
        ' Geometry selection needs this module's full name, so OtherGeom drops out even though it
        ' shares the group name.
        Assert.Equal({Geom}, OPCADTools.OPSelection_OPModule_Geom(Doc.Editor, Item, False, "", MsgTypes.Silent).Cast(Of ObjectId))
        Assert.Equal({Label}, OPCADTools.OPSelection_OPModule_Label(Doc.Editor, Item, False, "", MsgTypes.Silent).Cast(Of ObjectId))
        ' The queued picks stand for the user's clicks; of the four, only Geom passes this
        ' module's geometry filter.
        For Each Pick In {Untagged, Label, OtherGeom, Geom}
            Doc.Editor.Picks.Enqueue(Pick)
        Next
        Assert.Equal({Geom}, OPCADTools.OPSelection_OPModule_Geom(Doc.Editor, Item, True, "Pick pipes", MsgTypes.Silent).Cast(Of ObjectId))
        Assert.Contains("Pick pipes", CommandLine.ToString)
        ' Here a pick-mode label selection gives Nothing and reports the failure through Trace,
        ' where Recorder collects it.
        Assert.Null(OPCADTools.OPSelection_OPModule_Label(Doc.Editor, Item, True, "", MsgTypes.Silent))
        Assert.Contains(Recorder.Messages, Function(M) M.Contains("Error selecting entities"))
    End Sub

    <Fact> Public Sub PicksOneTaggedObjectAndRejectsOthers()
        Dim Geom = AddLine(1, 0, Item.EEDAppNameFull)
        ' The untagged line is picked first and must be rejected before Geom is taken.
        Doc.Editor.Picks.Enqueue(AddLine(2, 0))
        Doc.Editor.Picks.Enqueue(Geom)
        Dim Res = OPCADTools.OPSelectSingle_OPModule(Doc.Editor, Item, "Pick a pipe", "Not a pipe", MsgTypes.Silent)
        Assert.Equal(Geom, Res.ObjectId)
        ' Expected console text: the prompt, the rejection message, then the prompt again, each
        ' after a line feed, with one extra empty line before the repeated prompt.
        Assert.Equal(vbLf & "Pick a pipe" & vbLf & "Not a pipe" & vbLf & vbLf & "Pick a pipe", CommandLine.ToString)
        Assert.Null(OPCADTools.OPSelectSingle_OPAll(Doc.Editor, "Pick", "Not tagged", MsgTypes.Silent))
    End Sub

    <Fact> Public Sub InsertsAutomaticLabelBlockAlongTheLine()
        Dim RC As New TORTERIORuntimeClass("Cable")
        RC.addPropertyStr("Owner", "Owner", "", "Owner of the cable", 1)
        RC.addPropertyInt("Volts", "Voltage", 230, "Voltage", 2)
        Dim CableType As Type = RC.getAsm.GetExportedTypes.Single
        Dim Data = New OPModules.OPModuleItem(CableType).getNewInstance
        ' 200° is about 3.491 rad, so the line runs from the origin to about (-9.397, -3.420).
        Dim Angle = 200 / 180 * Math.PI
        Data.ObjectID = AddLine(10 * Math.Cos(Angle), 10 * Math.Sin(Angle))
        Data.OPModule_LabelBlockLayer = "Labels"
        Data.OPModule_LabelBlockScale = 2
        Data.OPModule_LabelBlockRotationOption = ObjectPropertiesBase.BlockRotationOption.AngleRelativeToLineSegment

        ' The point (-5, 1) projects onto the segment 4.357 units from the origin, at about
        ' (-4.094, -1.490), which is where the assertion below expects the block.
        Dim Ref = OPCADTools.insertLabelBlockBase(Doc, Tr, Data, New Point3d(-5, 1, 0))
        ' With no block name set, the name is ISHOP_ followed by the module's name, here Cable,
        ' and the attributes follow the property sort order.
        Assert.Equal("ISHOP_Cable", Ref.Name)
        Assert.Equal({"Owner", "Volts"}, AttributeTags(Ref))
        Assert.Equal("Labels", CType(Tr.GetObject(Ref.LayerId, OpenMode.ForRead), LayerTableRecord).Name)
        Dim Line As Line = Tr.GetObject(Data.ObjectID, OpenMode.ForRead)
        Assert.Equal(0, Ref.Position.DistanceTo(Line.GetClosestPointTo(New Point3d(-5, 1, 0), False)), 9)
        Assert.Equal(2, Ref.ScaleFactors.X)
        ' The expected rotation is the line angle plus half a turn: 200° + 180° = 380°, about
        ' 6.632 rad, compared without wrapping to 20°.
        Assert.Equal(Angle + Math.PI, Ref.Rotation, 9)
    End Sub

    <Fact> Public Sub InsertsLabelBlockFromSymbolsFolder()
        ' The Symbols folder sits one level above the test assembly's folder, and the label
        ' drawings are looked up there by file name.
        Dim Symbols = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(TestModule).Assembly.Location), "..", "Symbols")
        IO.Directory.CreateDirectory(Symbols)
        ' One drawing with a single attribute definition, tag NR, is saved under the explicit
        ' block name and again as ISHOP_ plus the module's display name.
        Using Source As New Database(True, True), TrSrc = Source.TransactionManager.StartTransaction()
            Dim BT As BlockTable = TrSrc.GetObject(Source.BlockTableId, OpenMode.ForRead)
            Dim MS As BlockTableRecord = TrSrc.GetObject(BT(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            MS.AppendEntity(New AttributeDefinition(Point3d.Origin, "", "NR", "Number", ObjectId.Null))
            Source.SaveAs(IO.Path.Combine(Symbols, "PIPELABEL.dwg"), DwgVersion.Current)
            Source.SaveAs(IO.Path.Combine(Symbols, "ISHOP_Test module.dwg"), DwgVersion.Current)
        End Using
        Dim Data = Item.getNewInstance
        Data.ObjectID = AddLine(10, 0)
        Data.OPModule_LabelBlockName = "PIPELABEL"
        Try
            Dim Ref = OPCADTools.insertLabelBlockBase(Doc, Tr, Data, New Point3d(4, 3, 0))
            Assert.Equal("PIPELABEL", Ref.Name)
            Assert.Equal(1, Ref.AttributeCollection.Count)
            ' No layer was set on the data, so the reference goes on the drawing's current layer.
            Assert.Equal(Doc.Database.Clayer, Ref.LayerId)
            Data.OPModule_LabelBlockName = ""
            Ref = OPCADTools.insertLabelBlockBase(Doc, Tr, Data, New Point3d(4, 3, 0))
            Assert.Equal("ISHOP_Test module", Ref.Name)
            Assert.Equal({"NR"}, AttributeTags(Ref))
        Finally
            ' The folder is removed even when an assertion fails, so later runs start without
            ' leftover drawings.
            IO.Directory.Delete(Symbols, True)
        End Try
    End Sub

    <Fact> Public Sub TellsWhichPropertiesGoOnLabels()
        Dim Data As New TestModule
        ' Matching ignores case: WIDTH finds the property Width.
        Assert.True(OPCADTools.isBrowsable(Data, "WIDTH"))
        ' Internal is marked Browsable but sits in category OpInternal, and it still counts as not
        ' browsable.
        Assert.False(OPCADTools.isBrowsable(Data, "Internal"))
        Assert.False(OPCADTools.isBrowsable(Data, "OPModule_Name"))
        ' A name with no property gives False instead of throwing.
        Assert.False(OPCADTools.isBrowsable(Data, "Missing"))
    End Sub

    <Fact> Public Sub CopiesExtensionDictionaryEntries()
        Dim Source As DBObject = Tr.GetObject(AddLine(1, 0), OpenMode.ForWrite)
        Source.CreateExtensionDictionary()
        Dim Dict As DBDictionary = Tr.GetObject(Source.ExtensionDictionary, OpenMode.ForWrite)
        For Each Name In {"Depth", "Material"}
            Dict.SetAt(Name, New Xrecord With {.Data = New ResultBuffer(New TypedValue(1000, Name & " value"))})
        Next
        Dim Dest As DBObject = Tr.GetObject(AddLine(2, 0), OpenMode.ForRead)

        ' Source is passed reopened for read, and Dest has no extension dictionary before the
        ' call.
        Assert.True(OPCADTools.transferExtensionDictionary(Tr, Tr.GetObject(Source.ObjectId, OpenMode.ForRead), Dest))
        Dim Copied As DBDictionary = Tr.GetObject(Dest.ExtensionDictionary, OpenMode.ForRead)
        ' Both keys arrive in their original order, and the Xrecord data comes along with them.
        Assert.Equal({"Depth", "Material"}, Copied.Cast(Of DBDictionaryEntry).Select(Function(E) E.Key))
        Dim Rec As Xrecord = Tr.GetObject(Copied.GetAt("Material"), OpenMode.ForRead)
        Assert.Equal("Material value", Rec.Data.AsArray.Single.Value)
    End Sub

End Class
