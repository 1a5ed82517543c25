Imports System.Configuration
Imports TORTERIO.TORTERIOTools

Public Class OPModulesTests

    ''' <summary>
    ''' Calls Recorder.Load on each read, so any test may use Item first; the modules are still
    ''' loaded only once per process.
    ''' </summary>
    Private Shared ReadOnly Property Item As OPModules.OPModuleItem
        Get
            Recorder.Load()
            Return OPModules.getOPModuleItem(GetType(TestModule))
        End Get
    End Property

    <Fact> Public Sub LoadsModulesFromFilesAndRunTimeClasses()
        ' Load returns the cached result of the first Initialize; True means loading succeeded
        ' even though BrokenModule failed.
        Assert.True(Recorder.Load())
        Dim Keys = OPModules.OPModuleItems.Keys
        ' A module key is the group name, the separator "....", then the full type name.
        Assert.Contains("TORTERIO_ObjectProperties....TORTERIOObjectProperties_Tests.TestModule", Keys)
        ' BrokenModule throws in its constructor; Initialize reports it by its quoted full name
        ' and still registers the other modules.
        Assert.Contains(Recorder.Messages, Function(M) M.Contains("'TORTERIOObjectProperties_Tests.BrokenModule'"))
        For Each RunTimeClass In {"TestClassName", "DKM_GST", "LTG_STROM"}
            ' Runtime-class modules must be present exactly when the machine name starts with
            ' TORTERIO_, since the assertion compares the two booleans.
            Assert.Equal(My.Computer.Name.StartsWith("TORTERIO_"), Keys.Contains("TORTERIO_ObjectProperties...." & RunTimeClass))
        Next
        ' Assert.Same checks that loading by name resolves to the very assemblies these tests
        ' already use.
        Assert.Same(GetType(TORTERIO.RegUpdate.CodeInfo).Assembly, Reflection.Assembly.Load("TORTERIO_RegUpdate, Version=1.0.0.0"))
        Assert.Same(GetType(OPModules).Assembly, Reflection.Assembly.Load("TORTERIOAcadConn"))
    End Sub

    <Fact> Public Sub FillsComboBoxAndRemembersChoice()
        Recorder.Load()
        Dim CB As New ComboBox
        OPModules.QPTypeLastSelectedIndex = 1
        OPModules.fillComboBox(CB)
        Assert.Equal(OPModules.OPModuleItems.Count, CB.Items.Count)
        ' A saved index of 1 selects entry 1, or entry 0 when only one module is listed, hence
        ' Math.Min(1, Count - 1).
        Assert.Equal(Math.Min(1, CB.Items.Count - 1), CB.SelectedIndex)
        ' Each item is a DictionaryEntry of module name and module item, and the value is the same
        ' object as in OPModuleItems.
        Dim TestEntry = CB.Items.Cast(Of DictionaryEntry).Single(Function(E) E.Key.ToString = "TestModule")
        Assert.Same(Item, TestEntry.Value)

        CB.SelectedItem = TestEntry
        OPModules.QPTypeLastSelectedIndex = 0
        OPModules.fillComboBox(CB)
        ' After this refill the box shows TestModule even though the saved index is 0.
        Assert.Equal("TestModule", CB.Text)

        ' The private shared table is set to Nothing through reflection to imitate no loaded
        ' modules, then put back in Finally so other tests still see it.
        Dim Modules = GetType(OPModules).GetField("pOPModules", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim Loaded = Modules.GetValue(Nothing)
        Modules.SetValue(Nothing, Nothing)
        Try
            OPModules.fillComboBox(CB)
            Assert.Equal(-1, CB.SelectedIndex)
        Finally
            Modules.SetValue(Nothing, Loaded)
        End Try

        Dim Settings = CType(GetType(OPModules).Assembly.GetType("TORTERIO.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        For Each Saved In {3, 2}
            OPModules.QPTypeLastSelectedIndex = Saved
            ' Reload throws away the unsaved 5 and rereads the stored value, so the assertion
            ' proves that setting QPTypeLastSelectedIndex saved it; two different values rule out
            ' a leftover from the first pass.
            Settings("OPTypeIndex") = 5
            Settings.Reload()
            Assert.Equal(Saved, OPModules.QPTypeLastSelectedIndex)
        Next
    End Sub

    <Fact> Public Sub FindsModuleAndItsXDataNames()
        Assert.Same(Item, OPModules.OPModuleItems(Item.Key))
        ' getModuleByInstance maps an instance back to the registered item, and a type that is not
        ' a module gives Nothing.
        Assert.Same(Item, OPModules.OPModuleItem.getModuleByInstance(New TestModule))
        Assert.Null(OPModules.getOPModuleItem(GetType(String)))
        Assert.Equal("TORTERIO_ObjectProperties....TORTERIOObjectProperties_Tests.TestModule", Item.EEDAppNameFull)
        ' The label name is the full name plus the separator and OPLabel.
        Assert.Equal(Item.EEDAppNameFull & "....OPLabel", Item.EEDAppNameFull_LabelObj)
        Assert.Equal({"TORTERIO_ObjectProperties", "...."}, {OPModules.OPModuleItem.EEDAppNameGroup, OPModules.OPModuleItem.EEDAppNameSep})
        Assert.Equal(GetType(TestModule), Item.OPModulType)
        Assert.Equal("Test module", Item.OPModule_DisplayName)
    End Sub

    <Fact> Public Sub MakesNewInstanceUnlessInitAssemblyRefuses()
        Assert.IsType(Of TestModule)(Item.getNewInstance)
        Assert.NotSame(Item.getNewInstance, Item.getNewInstance)
        ' InitResult is shared, so it is restored in Finally; while initAssembly returns False,
        ' getNewInstance gives Nothing.
        TestModule.InitResult = False
        Try
            Assert.Null(Item.getNewInstance)
        Finally
            TestModule.InitResult = True
        End Try
    End Sub

    <Fact> Public Sub RegistrationRefusesFileAndRunTimeModules()
        ' The registration call in TORTERIO.RegUpdate returns False for any input, so neither a
        ' module from a file nor one from a runtime class is activated.
        Assert.False(Item.isActivated)
        Dim RC As New TORTERIORuntimeClass("Unregistered")
        Assert.False(New OPModules.OPModuleItem(RC.getAsm.GetExportedTypes.Single).isActivated)
    End Sub

    <Fact> Public Sub SetsLabelLookOnTemplateAndRefusesScaleOfZero()
        ' A new item rather than the registered one, so these changes do not reach other tests.
        Dim It = New OPModules.OPModuleItem(GetType(TestModule))
        Assert.Equal({OPCADTools.pLabelBlockName_EMPTY}, It.OPModule_LabelBlockNames)
        Assert.Equal(OPCADTools.pLabelBlockName_EMPTY, It.OPModule_LabelBlockName)
        It.OPModule_LabelBlockName = "LBL"
        It.OPModule_LabelBlockLayer = "Labels"
        It.OPModule_LabelBlockRot90 = 90
        It.OPModule_LabelBlockRotationOption = ObjectPropertiesBase.BlockRotationOption.AngleRelativeToLineSegment
        It.OPModule_LabelBlockScaleFactor = 2.5
        ' Zero is refused: the value stays 2.5 and a warning is traced.
        It.OPModule_LabelBlockScaleFactor = 0
        Assert.Equal(2.5, It.OPModule_LabelBlockScaleFactor)
        Assert.Contains(Recorder.Messages, Function(M) M.Contains("Warning") AndAlso M.Contains("BlockScaleFactor has to be > 0.0"))
        Assert.Equal({"LBL", "Labels", "90", "AngleRelativeToLineSegment"}, {It.OPModule_LabelBlockName, It.OPModule_LabelBlockLayer, It.OPModule_LabelBlockRot90.ToString, It.OPModule_LabelBlockRotationOption.ToString})
    End Sub

    <Fact> Public Sub RunsModuleFunctionsFromPictureBox()
        Dim Func = Item.OPUserDefFunctions("COUNT")
        Dim PB As New PictureBox
        ' assignToPicBox returns the description and puts the item in the box's Tag; COUNT was
        ' given no image, yet the box gets a 24 × 24 one.
        Assert.Equal("Counts the calls", Func.assignToPicBox(PB))
        Assert.Same(Func, PB.Tag)
        Assert.Equal(New Size(24, 24), PB.Image.Size)
        Dim Img As New Bitmap(16, 16)
        Dim Own As New OPModules.OPFlexModuleItem(" Own ", "", Img, Sub() TestModule.Calls += 10, True)
        Own.assignToPicBox(PB)
        ' A given image is used as the same object, not resized.
        Assert.Same(Img, PB.Image)
        ' The key is the trimmed name in capitals, so " Own " becomes OWN.
        Assert.Equal("OWN", Own.Key)
        Dim Before = TestModule.Calls
        Func.CallFunc()
        Own.CallFunc()
        ' COUNT adds 1 and Own adds 10, hence 11.
        Assert.Equal(Before + 11, TestModule.Calls)
    End Sub

    <Fact> Public Sub StringPartCountsFromEitherEnd()
        ' Index 0 is the first part and -1 the last; an index past either end, such as 2 or -3 for
        ' the two parts of a.b, gives an empty string, and so does Nothing.
        Assert.Equal("EPPlus", TORTERIOString.TORTERIO_StringPart("EPPlus, Version=4.5", 0, ","))
        Assert.Equal("B.dwg", TORTERIOString.TORTERIO_StringPart("C:\A\B.dwg", -1, "\"))
        Assert.Equal("", TORTERIOString.TORTERIO_StringPart("a.b", 2, "."))
        Assert.Equal("", TORTERIOString.TORTERIO_StringPart("a.b", -3, "."))
        Assert.Equal("", TORTERIOString.TORTERIO_StringPart(Nothing, 0, "."))
    End Sub

End Class
