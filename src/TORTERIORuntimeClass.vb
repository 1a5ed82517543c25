' Builds a Visual Basic class at runtime from a list of typed property definitions and compiles it
' into an in-memory assembly, so the resulting type can be shown in a property grid. Callers
' create an instance with a class name, add properties through the typed add methods, then call
' getAsm. Each add method wraps its property in a TORTERIORuntimeClassPropItem and stores it under
' an upper-cased key. getAsm reads a template file next to the running assembly, fills in the
' class name, and replaces its closing "End Class" with the source each item emits through
' getPropCode. The compiler provider and parameters are shared across instances: the provider
' lives for the process, while the parameters are rebuilt after each successful compile.
Imports System.CodeDom.Compiler
Imports System.ComponentModel

Public Class TORTERIORuntimeClass
    ''' <summary>
    ''' Keyed by the upper-cased property name, so names that differ only in case count as
    ''' duplicates; each value holds the full item used later to emit code.
    ''' </summary>
    Private pProperties As New Dictionary(Of String, TORTERIORuntimeClassPropItem)
    Private pClassName As String = ""
    ''' <summary>
    ''' Created on the first getAsm call and then reused by every instance for the rest of the
    ''' process.
    ''' </summary>
    Private Shared pCompiler As System.CodeDom.Compiler.CodeDomProvider = Nothing
    ''' <summary>
    ''' Built in getAsm when absent and set back to Nothing after a successful compile, so each
    ''' successful build starts from freshly created parameters.
    ''' </summary>
    Private Shared pParams As System.CodeDom.Compiler.CompilerParameters = Nothing

    ''' <summary>
    ''' The class name fills every template placeholder except the module id, and it appears in the
    ''' duplicate-property error message.
    ''' </summary>
    Public Sub New(ByVal ClassName As String)
        pClassName = ClassName
    End Sub

    ''' <summary>
    ''' Wraps a String property; StringLengthMax defaults to -1, the same value the item uses when
    ''' no length is given.
    ''' </summary>
    Public Sub addPropertyStr(ByVal PropName As String, ByVal PropDisplayName As String, ByVal PropDefaultValue As String, ByVal PropDescription As String, Optional ByVal PropSortOrder As Integer = 0, _
                              Optional ByVal StringLengthMax As Integer = -1)
        Dim Prop As New TORTERIORuntimeClassPropItem(PropName, Type.GetType("System.String"), PropDisplayName, PropDefaultValue, PropDescription, PropSortOrder, StringLengthMax)
        addProperty(Prop)
    End Sub

    ''' <summary>
    ''' Wraps an Int32 property; omitted bounds fall back to the full Integer range, which the item
    ''' stores as Double values.
    ''' </summary>
    Public Sub addPropertyInt(ByVal PropName As String, ByVal PropDisplayName As String, ByVal PropDefaultValue As Integer, ByVal PropDescription As String, Optional ByVal PropSortOrder As Integer = 0, _
                              Optional ByVal ValMin As Integer = Integer.MinValue, Optional ByVal ValMax As Integer = Integer.MaxValue)
        Dim Prop As New TORTERIORuntimeClassPropItem(PropName, Type.GetType("System.Int32"), PropDisplayName, PropDefaultValue, PropDescription, PropSortOrder, -1, ValMin, ValMax)
        addProperty(Prop)
    End Sub

    ''' <summary>
    ''' The default bounds are the Integer limits widened to Double, -2147483648 and 2147483647, not
    ''' the Double limits.
    ''' </summary>
    Public Sub addPropertyDbl(ByVal PropName As String, ByVal PropDisplayName As String, ByVal PropDefaultValue As Double, ByVal PropDescription As String, Optional ByVal PropSortOrder As Integer = 0, _
                               Optional ByVal ValMin As Double = Integer.MinValue, Optional ByVal ValMax As Double = Integer.MaxValue)
        Dim Prop As New TORTERIORuntimeClassPropItem(PropName, Type.GetType("System.Double"), PropDisplayName, PropDefaultValue, PropDescription, PropSortOrder, -1, ValMin, ValMax)
        addProperty(Prop)
    End Sub

    ''' <summary>
    ''' Boolean properties pass no bounds, so the item's Nothing bounds convert to 0 for both
    ''' ValueMin and ValueMax.
    ''' </summary>
    Public Sub addPropertyBool(ByVal PropName As String, ByVal PropDisplayName As String, ByVal PropDefaultValue As Boolean, ByVal PropDescription As String, Optional ByVal PropSortOrder As Integer = 0)
        Dim Prop As New TORTERIORuntimeClassPropItem(PropName, Type.GetType("System.Boolean"), PropDisplayName, PropDefaultValue, PropDescription, PropSortOrder)
        addProperty(Prop)
    End Sub

    ''' <summary>
    ''' A Nothing item is ignored without error. A second item with a matching Key, e.g. "Width"
    ''' after "WIDTH", throws and leaves the first one in place.
    ''' </summary>
    Public Sub addProperty(ByRef Prop As TORTERIORuntimeClassPropItem)
        If Not Prop Is Nothing Then
            If Not pProperties.ContainsKey(Prop.Key()) Then
                pProperties.Add(Prop.Key, Prop)
            Else
                Throw New Exception("Property '" & Prop.Name & "' already exists in Class '" & pClassName & "'.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compiles the generated source on every call, so properties added after one call appear from
    ''' the next call on; each call yields a new in-memory assembly.
    ''' </summary>
    Public Function getAsm() As System.Reflection.Assembly
        Dim NewAsm As System.Reflection.Assembly = Nothing

        If pCompiler Is Nothing Then
            pCompiler = CodeDomProvider.CreateProvider("VisualBasic")
        End If

        ' The runtime's Major, MajorRevision and Build parts are joined with dots and appended to
        ' the framework folder to form the library path option.
        Dim RTDN As String = System.Environment.Version.Major & "." & System.Environment.Version.MajorRevision & "." & System.Environment.Version.Build

        ' Parameters are built only when none exist. On a compile error the Throw below runs
        ' before the reset, so the same parameters are reused on the next call.
        If pParams Is Nothing Then
            pParams = New System.CodeDom.Compiler.CompilerParameters()
            pParams.CompilerOptions = "/libpath:C:\WINDOWS\Microsoft.NET\Framework64\v" & RTDN
            pParams.ReferencedAssemblies.Add("System.Drawing.dll")
            Dim ExeFileName As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            ' The generated code uses TORTERIO attributes, editors and converters, so it must
            ' reference this assembly.
            pParams.ReferencedAssemblies.Add(ExeFileName)
            pParams.WarningLevel = 3
            pParams.TreatWarningsAsErrors = False
            ' Appended after the libpath option, so both options end up in one string separated by
            ' a space.
            pParams.CompilerOptions &= " /optimize"
            pParams.TempFiles = New System.CodeDom.Compiler.TempFileCollection
            ' Because the assembly is generated in memory, it is taken straight from
            ' CompiledAssembly rather than loaded from an output path.
            pParams.GenerateInMemory = True
            pParams.IncludeDebugInformation = True
            pParams.GenerateExecutable = False
        End If

        Dim CL As String = getClassCode()

        Dim res As System.CodeDom.Compiler.CompilerResults
        res = pCompiler.CompileAssemblyFromSource(pParams, {CL})
        ' All errors are gathered into one message, each as "Line: n - text", so every failing
        ' line of the template or property code shows at once. Warnings alone do not block, since
        ' TreatWarningsAsErrors is off.
        If res.Errors.HasErrors Then
            Dim ErrMessage As String = ""
            ErrMessage = res.Errors.Count.ToString & " Errors:"
            For x = 0 To res.Errors.Count - 1
                ErrMessage = ErrMessage & vbCrLf & _
                        "Line: " & res.Errors(x).Line.ToString & " - " & _
                        res.Errors(x).ErrorText
            Next
            Throw New Exception("Compiler Error: " & ErrMessage)
        Else
            NewAsm = res.CompiledAssembly
        End If

        ' Clearing the shared parameters forces the next call to rebuild them, including a new
        ' temp file collection.
        pParams = Nothing

        Return NewAsm
    End Function

    ''' <summary>
    ''' Produces complete class source from the template. The template must sit in the same folder
    ''' as the running assembly, or the read fails.
    ''' </summary>
    Private Function getClassCode() As String
        Dim CL As String = ""

        Dim FI As System.IO.FileInfo
        FI = My.Computer.FileSystem.GetFileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim TemplateDir As String = FI.DirectoryName

        CL = My.Computer.FileSystem.ReadAllText(My.Computer.FileSystem.CombinePath(TemplateDir, "TEMPLATE_CLASS.vb.template"))
        ' The class name, module name, display name, description and group name placeholders all
        ' receive the class name; the module id placeholder is cleared.
        CL = Replace(CL, "TEMPLATE_CLASSNAME", pClassName)
        CL = Replace(CL, "TEMPLATE_MODULENAME", pClassName)
        CL = Replace(CL, "TEMPLATE_MODULEDISPLAYNAME", pClassName)
        CL = Replace(CL, "TEMPLATE_MODULEID", "")
        CL = Replace(CL, "TEMPLATE_MODULEDESCRIPTION", pClassName)
        CL = Replace(CL, "TEMPLATE_MODULEGROUPNAME", pClassName)

        Dim PLST As String = ""
        ' Each item emits a private backing field plus a public property with its attributes,
        ' appended in the order the dictionary yields them.
        For Each P As TORTERIORuntimeClassPropItem In pProperties.Values
            ' The total count goes to every property so that TORTERIOSortedDisplayName gets the
            ' same total each time.
            PLST &= P.getPropCode(pProperties.Count)
        Next
        PLST &= vbCrLf
        PLST &= "End Class" & vbCrLf
        ' Replace changes every occurrence, so the property block plus a new "End Class" takes the
        ' place of each "End Class" in the template text.
        CL = Replace(CL, "End Class", PLST)

        Return CL
    End Function

    ''' <summary>
    ''' Holds one property's definition, and getPropCode turns it into source. Its own members carry
    ''' property-grid attributes, so the definition itself can be edited in a grid.
    ''' </summary>
    <Serializable()> Public Class TORTERIORuntimeClassPropItem
        Private pType As Type
        Private pName As String = ""
        Private pDisplayName As String = ""
        Private pDescription As String = ""
        Private pSortOrder As Integer = 0
        Private pDefaultValue As Object = Nothing
        Private pValueStrMaxLength As Integer = -1
        Private pValueMin As Double
        Private pValueMax As Double

        ''' <summary>
        ''' Fields are set directly, bypassing the property setters, so the trimming and range
        ''' checks below apply only to later edits. Nothing bounds convert to 0 when stored as
        ''' Double.
        ''' </summary>
        Public Sub New(ByVal PropName As String, ByVal PropType As Type, ByVal PropDisplayName As String, ByVal PropDefaultValue As Object, ByVal PropDescription As String, Optional ByVal PropSortOrder As Integer = 0, _
                       Optional ByVal StringLengthMax As Integer = -1, Optional ByVal ValMin As Object = Nothing, Optional ByVal ValMax As Object = Nothing)
            pType = PropType
            pName = PropName
            pDisplayName = PropDisplayName
            pDescription = PropDescription
            pSortOrder = PropSortOrder
            pDefaultValue = PropDefaultValue
            pValueStrMaxLength = StringLengthMax
            pValueMin = ValMin
            pValueMax = ValMax
        End Sub

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property", 1, 3)>
        Public Property Name As String
            Get
                Return pName
            End Get
            Set(value As String)
                ' Blank or whitespace-only names are rejected. Accepted names are stored trimmed,
                ' so " Width " becomes "Width".
                If value.Trim.Length = 0 Then
                    Throw New Exception("Property Name not valid (length of Name = 0)")
                Else
                    pName = value.Trim
                End If
            End Set
        End Property

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property", 1, 3)>
        Public Property DisplayName As String
            Get
                Return pDisplayName
            End Get
            Set(value As String)
                pDisplayName = value.Trim
            End Set
        End Property

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property", 1, 3)>
        Public Property Description As String
            Get
                Return pDescription
            End Get
            Set(value As String)
                pDescription = value.Trim
            End Set
        End Property

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property", 1, 3)>
        Public Property SortOrder As Integer
            Get
                Return pSortOrder
            End Get
            Set(value As Integer)
                ' Zero is allowed and makes getPropCode emit a plain DisplayName instead of a
                ' sorted one.
                If value >= 0 Then
                    pSortOrder = value
                Else
                    Throw New Exception("SortOrder " & value.ToString & "not allowed, has to be >= 0")
                End If
            End Set
        End Property

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property", 1, 3)>
        Public Property DefaultValue As Object
            Get
                Return pDefaultValue
            End Get
            Set(value As Object)
                pDefaultValue = value
            End Set
        End Property

        <DisplayName("String - MaxLength")>
        <Description("Defines the maximum length of a string-value (0 means 'not checked')")>
        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property - StringOptions", 2, 3)>
        Public Property StrMaxLength As Integer
            Get
                Return pValueStrMaxLength
            End Get
            Set(value As Integer)
                If value >= 0 Then
                    pValueStrMaxLength = value
                Else
                    Throw New Exception("Property StrMaxLength has to be >= 0")
                End If
            End Set
        End Property

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedDisplayName("Number - MinValue", 1, 2)>
        <Description("Defines the minimum numeric value allowed for input.")>
        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property - NumericOptions", 3, 3)>
        Public Property ValueMin() As Double
            Get
                Return pValueMin
            End Get
            Set(value As Double)
                pValueMin = value
            End Set
        End Property

        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedDisplayName("Number - MaxValue", 2, 2)>
        <Description("Defines the maximum numeric value allowed for input.")>
        <TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategoryAttribute("Property - NumericOptions", 3, 3)>
        Public Property ValueMax() As Double
            Get
                Return pValueMax
            End Get
            Set(value As Double)
                pValueMax = value
            End Set
        End Property

        ''' <summary>
        ''' Used as the dictionary key, so uniqueness within a class ignores case.
        ''' </summary>
        Public Function Key() As String
            Return pName.ToUpper
        End Function

        ''' <summary>
        ''' NumberOfProperties is the total count in the owning class and is written into the sorted
        ''' display name attribute beside this item's SortOrder.
        ''' </summary>
        Public Function getPropCode(ByVal NumberOfProperties As Integer) As String
            Dim PCL As String = ""

            ' The trailing spaces only pad the generated lines; Visual Basic ignores them,
            ' including after the line-continuation underscores.
            PCL &= "                                                                                                            " & vbCrLf
            PCL &= "   Private p" & pName & " As " & pType.FullName & _
                                              "                                                         " & vbCrLf
            PCL &= "                                                                                                            " & vbCrLf
            PCL &= "   <   Browsable(True), _                                                                                   " & vbCrLf
            ' With no default value, the DefaultValue attribute is left out entirely.
            If Not Me.DefaultValue Is Nothing Then
                If pType.Equals(GetType(String)) Then
                    ' Double quotes in a default string, display name or description are doubled,
                    ' as a Visual Basic string literal needs.
                    PCL &= " DefaultValue(""" & Replace(pDefaultValue.ToString, """", """""") & """), _                                                  " & vbCrLf
                Else
                    ' The invariant-culture text becomes a source literal here, so a Double keeps
                    ' its decimal point. Boolean gives True or False, which are valid Visual Basic.
                    PCL &= " DefaultValue(" & Convert.ToString(pDefaultValue, System.Globalization.CultureInfo.InvariantCulture) & "), _                                                      " & vbCrLf
                End If
            End If
            ' Example: DisplayName "Width" with SortOrder 2 in a class of 5 properties emits
            ' TORTERIOSortedDisplayName("Width", 2, 5); with SortOrder 0 it emits
            ' DisplayName("Width").
            If Not pDisplayName Is Nothing AndAlso pDisplayName.Trim.Length > 0 Then
                If pSortOrder > 0 Then
                    PCL &= " TORTERIO.TORTERIOPropGridTools.TORTERIOSortedDisplayName(""" & Replace(pDisplayName, """", """""") & """, " & pSortOrder.ToString & ", " & NumberOfProperties.ToString & "), _ " & vbCrLf
                Else
                    PCL &= " DisplayName(""" & Replace(pDisplayName, """", """""") & """), _                                                             " & vbCrLf
                End If
            Else
                ' Without a display name, a positive SortOrder falls back to the raw property name
                ' as the shown text. With SortOrder 0, no display name attribute is emitted.
                If pSortOrder > 0 Then
                    PCL &= "    TORTERIO.TORTERIOPropGridTools.TORTERIOSortedDisplayName(""" & pName & """, " & pSortOrder.ToString & ", " & NumberOfProperties.ToString & "), _        " & vbCrLf
                End If
            End If
            Dim desc As String = pDescription
            ' Appends the name in parentheses unless it is already there. For example, "Width in
            ' mm" with name Width becomes "Width in mm (Width)", while a description already
            ' ending in "(Width)" stays as is.
            If Not desc.EndsWith(Me.Name & ")") Then
                desc &= " (" & pName & ")"
            End If
            PCL &= "       Description(""" & Replace(desc, """", """""") & """), _                                                             " & vbCrLf
            PCL &= "       TORTERIO.TORTERIOPropGridTools.TORTERIOSortedCategory(""OPFlex - Details"", 1, 2), _                                " & vbCrLf
            PCL &= "       Editor(GetType(TORTERIO.TORTERIOPropGridTools.TORTERIOEditorMOBJ), GetType(System.Drawing.Design.UITypeEditor)), _  " & vbCrLf
            ' The switch uses the CLR type name, so Int32, Double and Boolean get their own
            ' converters. String is a reference type and always gets the object converter.
            If pType.IsValueType Then
                Select Case pType.Name
                    Case "Integer", "Int16", "Int32", "Int64"
                        PCL &= "       TypeConverter(GetType(TORTERIO.TORTERIOPropGridTools.TORTERIOTypeConverterMINT32))> _                      " & vbCrLf
                    Case "Double"
                        PCL &= "       TypeConverter(GetType(TORTERIO.TORTERIOPropGridTools.TORTERIOTypeConverterMDOUBLE))> _                     " & vbCrLf
                    Case "Boolean"
                        PCL &= "       TypeConverter(GetType(TORTERIO.TORTERIOPropGridTools.TORTERIOTypeConverterMBOOL))> _                       " & vbCrLf
                    Case Else
                        PCL &= "       TypeConverter(GetType(TORTERIO.TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _                        " & vbCrLf
                End Select
            Else
                PCL &= "       TypeConverter(GetType(TORTERIO.TORTERIOPropGridTools.TORTERIOTypeConverterMOBJ))> _                              " & vbCrLf
            End If
            ' The property uses the full CLR type name, e.g. System.Int32, so the generated code
            ' does not depend on Imports in the template.
            PCL &= "   Public Property " & Me.Name & " As " & pType.FullName & _
                                      "                                                   " & vbCrLf
            PCL &= "      Get                                                                                                   " & vbCrLf
            ' The backing field name is "p" plus the property name, matching the field declared at
            ' the top of the emitted block.
            PCL &= "         Return p" & pName & "                                                                              " & vbCrLf
            PCL &= "      End Get                                                                                               " & vbCrLf
            PCL &= "      Set(value as " & pType.FullName & ")                                                                  " & vbCrLf
            PCL &= "         p" & pName & " = value                                                                             " & vbCrLf
            PCL &= "      End Set                                                                                               " & vbCrLf
            PCL &= "   End Property                                                                                             " & vbCrLf
            PCL &= "                                                                                                            " & vbCrLf

            Return PCL

        End Function

    End Class

End Class
