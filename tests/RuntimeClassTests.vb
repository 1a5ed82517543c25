Imports System.ComponentModel
Imports TORTERIO.TORTERIOPropGridTools

Public Class RuntimeClassTests

    <Fact> Public Sub BuildsModuleClassWithOnePropertyPerDefinition()
        Dim RC As New TORTERIORuntimeClass("Pipe")
        ' Quotes in the default and the description must survive into the generated source and
        ' back out unchanged.
        RC.addPropertyStr("Material", "Material", "PE ""100""", "Pipe ""material""", 1, 10)
        RC.addPropertyInt("Diameter", "", 100, "Nominal width", 2)
        RC.addPropertyDbl("Depth", "Depth ""t""", 1.5, "Depth below ground")
        RC.addPropertyBool("Used", "In use", True, "Still in use", 4)
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The class is compiled under a culture with a decimal comma, so the Depth default of 1.5
        ' must still come out as 1.5; the old culture is restored in Finally.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim T As Type
        Try
            T = RC.getAsm.GetExportedTypes.Single
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        ' The generated class is the only exported type and derives from ObjectPropertiesBase.
        Assert.Equal(GetType(ObjectPropertiesBase), T.BaseType)
        Dim Props = TypeDescriptor.GetProperties(Activator.CreateInstance(T))

        Dim Material = Props("Material")
        Assert.Equal(GetType(String), Material.PropertyType)
        Assert.Equal("PE ""100""", CType(Material.Attributes(GetType(DefaultValueAttribute)), DefaultValueAttribute).Value)
        ' Leading tabs follow the sort order: 1 gives three tabs, 2 gives two, while Used at 4 and
        ' Depth with no order get none. A tab sorts before letters, so more tabs put a property
        ' earlier in an ordinal sort by name.
        Assert.Equal(New String(ControlChars.Tab, 3) & "Material", Material.DisplayName)
        ' The description is followed by the property name in brackets.
        Assert.Equal("Pipe ""material"" (Material)", Material.Description)
        Assert.Equal(vbTab & "OPFlex - Details", Material.Category)
        Assert.Equal(GetType(TORTERIOEditorMOBJ).AssemblyQualifiedName, CType(Material.Attributes(GetType(EditorAttribute)), EditorAttribute).EditorTypeName)
        Assert.IsType(Of TORTERIOTypeConverterMOBJ)(Material.Converter)

        ' An empty display name falls back to the property name.
        Assert.Equal(New String(ControlChars.Tab, 2) & "Diameter", Props("Diameter").DisplayName)
        Assert.IsType(Of TORTERIOTypeConverterMINT32)(Props("Diameter").Converter)
        Assert.Equal("Depth ""t""", Props("Depth").DisplayName)
        Assert.Equal(1.5, CType(Props("Depth").Attributes(GetType(DefaultValueAttribute)), DefaultValueAttribute).Value)
        Assert.IsType(Of TORTERIOTypeConverterMDOUBLE)(Props("Depth").Converter)
        Assert.Equal("In use", Props("Used").DisplayName)
        Assert.IsType(Of TORTERIOTypeConverterMBOOL)(Props("Used").Converter)
        Assert.True(Props("Used").IsBrowsable)
    End Sub

    <Fact> Public Sub RefusesDuplicateNamesAndCodeThatDoesNotCompile()
        Dim RC As New TORTERIORuntimeClass("Dup")
        RC.addPropertyInt("Width", "Width", 1, "")
        ' Names are compared ignoring case, so WIDTH clashes with Width.
        Dim ex = Assert.Throws(Of Exception)(Sub() RC.addPropertyDbl("WIDTH", "Width", 1, ""))
        Assert.Contains("already exists", ex.Message)

        Dim Bad As New TORTERIORuntimeClass("Bad")
        ' A name with a space gives source that does not compile; getAsm then throws a message
        ' with the error count and the line of each error.
        Bad.addPropertyStr("Two Words", "", "", "")
        ex = Assert.Throws(Of Exception)(Sub() Bad.getAsm())
        Assert.Matches("^Compiler Error: \d+ Errors:\r\nLine: \d+ - ", ex.Message)
    End Sub

    <Fact> Public Sub PropertyDefinitionSortsAndChecksInGrid()
        Dim Item As New TORTERIORuntimeClass.TORTERIORuntimeClassPropItem("Name1", GetType(String), "", "", "", 0, 5)
        Dim Props = TypeDescriptor.GetProperties(Item)
        ' Categories are sorted ordinally with their tabs and only then trimmed, so StringOptions
        ' coming before NumericOptions shows that the tabs set the order, not the words.
        Dim Categories = Props.Cast(Of PropertyDescriptor).Select(Function(P) P.Category).Distinct.OrderBy(Function(C) C, StringComparer.Ordinal)
        Assert.Equal({"Property", "Property - StringOptions", "Property - NumericOptions"}, Categories.Select(Function(C) C.Trim(ControlChars.Tab)))
        Assert.True(String.CompareOrdinal(Props("ValueMin").DisplayName, Props("ValueMax").DisplayName) < 0)

        ' A blank name, a negative sort order and a negative maximum length each throw, and the
        ' last assertion checks that the values stay as constructed.
        Assert.ThrowsAny(Of Exception)(Sub() Item.Name = " ")
        Assert.ThrowsAny(Of Exception)(Sub() Item.SortOrder = -1)
        Assert.ThrowsAny(Of Exception)(Sub() Item.StrMaxLength = -1)
        Assert.Equal({"Name1", "0", "5"}, {Item.Name, Item.SortOrder.ToString, Item.StrMaxLength.ToString})
    End Sub

End Class
