' Finds object-property module types, wraps each one, and serves them to the UI and to other
' callers. Initialize scans the application folder once for matching libraries and loads them. It
' keeps every exported type whose direct base is ObjectPropertiesBase in a shared sorted list, and
' a later call reuses that list. It also hooks AssemblyResolve so that the dependencies of those
' libraries can be found. OPModuleItem wraps one module type around a template instance and
' exposes that instance's names, label settings and user-defined functions; OPFlexModuleItem holds
' one such function. fillComboBox, getOPModuleItem and getModuleByInstance only read the shared
' list, so they find nothing until Initialize has built it.
Imports TORTERIO.TORTERIOTools
Imports System.Reflection
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Public Class OPModules

#Region "Module-Variables"
	''' <summary>
	''' Stays Nothing until a scan finds at least one library. Entries are sorted by key
	''' ("TORTERIO_ObjectProperties....&lt;type full name&gt;"), so list and combo box order follow
	''' type names, not display names.
	''' </summary>
	Private Shared pOPModules As SortedList(Of String, OPModuleItem) = Nothing
	''' <summary>
	''' Set once the AssemblyResolve handler is added, so a later scan never subscribes it a second
	''' time.
	''' </summary>
	Private Shared pResolveEventHandlerActive As Boolean = False

#End Region
	''' <summary>
	''' Initialisiert die Modulliste
	''' </summary>
	''' <returns>True, wenn erfolgreich</returns>
	''' <remarks></remarks>
	Public Shared Function Initialize(ByVal ErrMsgType As MsgTypes) As Boolean
		Dim rv As Boolean

		' A list that is not Nothing means an earlier scan found library files, so the folder is
		' not scanned again and the result depends only on the list's count.
		rv = Not pOPModules Is Nothing
		If Not rv Then
			Dim BaseDir As String = My.Application.Info.DirectoryPath
			' Only the top level of the application directory is searched, and only by file name
			' pattern.
			Dim dllFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(BaseDir, FileIO.SearchOption.SearchTopLevelOnly, "TORTERIOObjectProperties_*.dll")
			If Not dllFiles Is Nothing AndAlso dllFiles.Count > 0 Then
				' The handler is registered before any LoadFile, so dependencies requested while
				' loading or listing types reach resolveEventHandler.
				If Not pResolveEventHandlerActive Then
					AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf resolveEventHandler
					pResolveEventHandlerActive = True
				End If
				' The list is created as soon as files exist, so even if every load fails, later
				' calls skip the scan and return False because the count is 0.
				pOPModules = New SortedList(Of String, OPModuleItem)

				For Each dllFile As String In dllFiles
					' The test is case-insensitive through ToUpper; types in libraries ending in
					' _BASE never become modules.
					If Not dllFile.ToUpper.EndsWith("_BASE.DLL") Then
						Try
							Dim newAsm As Reflection.Assembly = Reflection.Assembly.LoadFile(dllFile)
							If Not newAsm Is Nothing Then
								Dim allTypes As Type() = newAsm.GetExportedTypes
								For Each T1 As Type In allTypes
									Try
										' Only direct subclasses qualify, and they are matched by
										' full name rather than by type identity. Constructing the
										' item throws when the type cannot be instantiated, and
										' the inner Try reports that type and moves on to the
										' next.
										If T1.BaseType.FullName = GetType(ObjectPropertiesBase).FullName Then
											Dim newOPModuleItem As New OPModuleItem(T1)
											newOPModuleItem.addMeToModulesList(pOPModules)
										End If
									Catch ex As Exception
										MessageAdd("Error loading TORTERIO_ObjectProperties-module: '" & T1.FullName & "'", "TORTERIO.OPModules.Initialize", ex, ErrMsgType)
									End Try
								Next
							End If
						Catch ex As Exception
							' A library that fails to load or to list its types is reported and
							' skipped, and the remaining files are still processed.
							MessageAdd("Error loading TORTERIO_ObjectProperties-modules: '" & dllFile & "'", "TORTERIO.OPModules.Initialize", ex, ErrMsgType)
						End Try
					End If
				Next

				' Runtime-built classes are added only on computers whose name starts with this
				' prefix. Each one is given its properties first, and getAsm then yields an
				' assembly whose exported types pass the same base-type filter and duplicate rule
				' as file libraries.
				If My.Computer.Name.StartsWith("TORTERIO_") Then
					Dim myQPExtAsm As System.Reflection.Assembly = Nothing
					Dim OPFlexClass As New TORTERIORuntimeClass("TestClassName")
					OPFlexClass.addPropertyStr("PropName_STR", "PropDisplayName1", "defVal", "PropDescription1", 1, 10)
					OPFlexClass.addPropertyInt("PropName_INT", "PropDisplayName2", 5, "PropDescription2", 2, 10, 15)
					OPFlexClass.addPropertyDbl("PropName_DBL", "PropDisplayName3", 5, "PropDescription3", 3, 10, 15)
					OPFlexClass.addPropertyBool("PropName_BOOL", "PropDisplayName4", False, "PropDescription3", 4)
					myQPExtAsm = OPFlexClass.getAsm

					For Each T1 As Type In myQPExtAsm.GetExportedTypes
						Try
							If T1.BaseType.FullName = GetType(ObjectPropertiesBase).FullName Then
								Dim newQPExtModuleItem As New OPModuleItem(T1)
								newQPExtModuleItem.addMeToModulesList(pOPModules)
							End If
						Catch ex As Exception
							MessageAdd("Error loading TORTERIO_ObjectProperties-module from QPFlex: '" & T1.FullName & "'", "TORTERIO.OPModules.Initialize", ex, ErrMsgType)
						End Try
					Next

					Dim myQPBKMVAsm As System.Reflection.Assembly = Nothing
					Dim BKMVClass As New TORTERIORuntimeClass("DKM_GST")
					BKMVClass.addPropertyStr("GNR", "Grundstücknummer", "", "Grundstücknummer", 1, 10)
					BKMVClass.addPropertyStr("GNR_T", "Grundstücknummer-Teilung", "", "Grundstücknummer-Teilung", 2, 10)
					BKMVClass.addPropertyStr("KGNR", "Katastralgemeindenummer", "", "Katastralgemeindenummer des Grundstücks", 3, 10)
					BKMVClass.addPropertyStr("EZ", "Einlagezahl", "", "Einlagezahl", 4, 10)
					myQPBKMVAsm = BKMVClass.getAsm

					For Each T1 As Type In myQPBKMVAsm.GetExportedTypes
						Try
							If T1.BaseType.FullName = GetType(ObjectPropertiesBase).FullName Then
								Dim newQPExtModuleItem As New OPModuleItem(T1)
								newQPExtModuleItem.addMeToModulesList(pOPModules)
							End If
						Catch ex As Exception
							MessageAdd("Error loading TORTERIO_ObjectProperties-module from QPFlex: '" & T1.FullName & "'", "TORTERIO.OPModules.Initialize", ex, ErrMsgType)
						End Try
					Next

					Dim myQPLtgsTrmAsm As System.Reflection.Assembly = Nothing
					Dim LtgsTrmClass As New TORTERIORuntimeClass("LTG_STROM")
					LtgsTrmClass.addPropertyInt("LTG_ID", "Leitung-ID", 0, "Leitung-ID", 1, 10)
					LtgsTrmClass.addPropertyInt("LTG_U", "Spannung", 0, "Nennspannung (V)", 2, 10)
					LtgsTrmClass.addPropertyInt("LTG_A", "Stromstärke", 0, "Stromstärke max. (A)", 3, 10)
					LtgsTrmClass.addPropertyStr("LTG_BETREIBER", "Betreiber", "", "Betreiber", 4, 10)
					myQPLtgsTrmAsm = LtgsTrmClass.getAsm

					For Each T1 As Type In myQPLtgsTrmAsm.GetExportedTypes
						Try
							If T1.BaseType.FullName = GetType(ObjectPropertiesBase).FullName Then
								Dim newQPExtModuleItem As New OPModuleItem(T1)
								newQPExtModuleItem.addMeToModulesList(pOPModules)
							End If
						Catch ex As Exception
							MessageAdd("Error loading TORTERIO_ObjectProperties-module from QPFlex: '" & T1.FullName & "'", "TORTERIO.OPModules.Initialize", ex, ErrMsgType)
						End Try
					Next
				End If


				' Message (2) means library files existed but none held a usable module; message
				' (1) below means no files were found and the list stays Nothing.
				If pOPModules.Count = 0 Then
					MessageAdd("No TORTERIO_ObjectProperties-modules installed (2)", "TORTERIO.OPModules.Initialize", , ErrMsgType)
				End If

			Else
				MessageAdd("No TORTERIO_ObjectProperties-modules installed (1)", "TORTERIO.OPModules.Initialize", , ErrMsgType)
			End If
		End If
		' True only when the list exists and holds at least one module.
		Return (Not pOPModules Is Nothing AndAlso pOPModules.Count > 0)
	End Function

	''' <summary>
	''' Items are DictionaryEntry values with the module name as Key and the OPModuleItem as Value,
	''' which matches the DisplayMember and ValueMember set here.
	''' </summary>
	Public Shared Sub fillComboBox(ByRef ComboBox As ComboBox)
		' Captured before Clear, because clearing the items loses the current text.
		Dim LastSelectedText As String = ComboBox.Text
		ComboBox.Items.Clear()
		ComboBox.DisplayMember = "key"
		ComboBox.ValueMember = "value"
		If Not pOPModules Is Nothing Then
			For Each oPModuleItem1 As OPModuleItem In pOPModules.Values
				oPModuleItem1.addMeToComboBox(ComboBox)
			Next
		End If
		' If several entries share the previous text, the last one stays selected.
		For Each CBItem As DictionaryEntry In ComboBox.Items
			If CBItem.Key.ToString = LastSelectedText Then
				ComboBox.SelectedItem = CBItem
			End If
		Next

        ' The stored index is only a fallback when no item matches the previous text. An
        ' out-of-range index falls back to 0, and a negative index or an empty list leaves nothing
        ' selected.
        Dim newIndex As Integer = My.Settings.OPTypeIndex
        If ComboBox.SelectedIndex < 0 Then
            If ComboBox.Items.Count > newIndex Then
                ComboBox.SelectedIndex = newIndex
            ElseIf ComboBox.Items.Count > 0 Then
                ComboBox.SelectedIndex = 0
            End If
        End If
    End Sub


    ''' <summary>
    ''' The setter saves the settings immediately; fillComboBox reads the same setting as its
    ''' fallback index.
    ''' </summary>
    Public Shared Property QPTypeLastSelectedIndex As Integer
        Get
            Return My.Settings.OPTypeIndex
        End Get
        Set(ByVal value As Integer)
            My.Settings.OPTypeIndex = value
            My.Settings.Save()
        End Set
    End Property

    ''' <summary>
    ''' Returns the shared list itself, which is Nothing before a scan has found files, so changes
    ''' made through it are seen by every other member.
    ''' </summary>
    Public Shared ReadOnly Property OPModuleItems As SortedList(Of String, OPModuleItem)
		Get
			Return pOPModules
		End Get
	End Property

	''' <summary>
	''' Builds the same key as addMeToModulesList from the type's full name; returns Nothing when
	''' the list is not built or the type was not loaded.
	''' </summary>
	Public Shared Function getOPModuleItem(ByRef OPModType As Type) As OPModuleItem
		Dim rv As OPModuleItem = Nothing

		If Not pOPModules Is Nothing Then
			Dim key As String = OPModuleItem.getKeyFromType(OPModType)
			If pOPModules.ContainsKey(key) Then
				rv = pOPModules.Item(key)
			End If
		End If
		Return rv
	End Function

#Region "Assembly-Resolve"
	''' <summary>
	''' Uses the part of the requested name before the first comma, so version and culture details
	''' are ignored. Returning Nothing leaves the request unresolved by this handler.
	''' </summary>
	Private Shared Function resolveEventHandler(sender As Object, args As System.ResolveEventArgs) As System.Reflection.Assembly
		Dim rv As System.Reflection.Assembly = Nothing
		Dim shortAsmName As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(args.Name, 0, ",")
		' Requests for pre-generated serializer assemblies are answered with the assembly that
		' contains XmlSerializer.
		If shortAsmName.EndsWith(".XmlSerializers") Then
			rv = GetType(System.Xml.Serialization.XmlSerializer).Assembly
		ElseIf shortAsmName.Contains(".XmlSerializers.") Then
			rv = GetType(System.Xml.Serialization.XmlSerializer).Assembly
		ElseIf shortAsmName.StartsWith("TORTERIOObjectProperties_") Then
			' Resource lookups for module libraries get Nothing, so only code libraries are loaded
			' from the application folder.
			If shortAsmName.ToUpper.EndsWith(".RESOURCES") Then
				rv = Nothing
			Else
				' Unlike the Interop branch below, a LoadFile exception here is not caught inside
				' the handler.
				rv = System.Reflection.Assembly.LoadFile(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, shortAsmName & ".dll"))
			End If
			' Support for EPPlus-dll
		ElseIf shortAsmName = "EPPlus" Then
			rv = System.Reflection.Assembly.LoadFile(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, shortAsmName & ".dll"))
		ElseIf shortAsmName.Contains("MapTips") Then
			rv = Nothing
		Else
			Select Case shortAsmName
				' Known tool library names map to assemblies already referenced here, and both
				' names in a pair resolve to the same assembly.
				Case "TORTERIOAcadConn", "TORTERIOBricsCADConn" : rv = GetType(TORTERIO.TORTERIOAcadConn.TORTERIOAcConn).Assembly
				Case "TORTERIOMessaging" : rv = GetType(TORTERIOMessaging).Assembly
				Case "TORTERIOString", "TORTERIOStringLib" : rv = GetType(TORTERIOString).Assembly
				Case "TORTERIO_RegUpdate" : rv = GetType(RegUpdate.CodeInfo).Assembly
				Case Else
					' Interop libraries are loaded from the application folder when present; any
					' load failure becomes Nothing instead of an exception.
					If shortAsmName.StartsWith("Interop.") Then
						Try
							rv = System.Reflection.Assembly.LoadFile(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, shortAsmName & ".dll"))
						Catch ex As Exception
							rv = Nothing
						End Try
					Else
						rv = Nothing
					End If
			End Select
		End If

		Return rv
	End Function
#End Region

#Region "Nested ClassModuleClass"

	Public Class OPModuleItem
#Region "Module-Variables"
		Private pType As Type = Nothing
		''' <summary>
		''' The template instance made in the constructor supplies the module names, and every
		''' label-block getter and setter below reads or writes it.
		''' </summary>
		Private pEmptyOPBaseInstance As ObjectPropertiesBase = Nothing

		''' <summary>
		''' Taken from the template once at construction, and the property returns this same
		''' dictionary.
		''' </summary>
		Private pOPUserDefFunctions As Dictionary(Of String, OPFlexModuleItem) = Nothing
		Private Const pEEDAppNameGroup As String = "TORTERIO_ObjectProperties"
		''' <summary>
		''' Example keys: type "A.B" gives "TORTERIO_ObjectProperties....A.B", and its label key is
		''' "TORTERIO_ObjectProperties....A.B....OPLabel".
		''' </summary>
		Private Const pEEDAppNameSep As String = "...."
		Private Const pEEDAppNameLabelPrefix As String = "OPLabel"

        ''' <summary>
        ''' Together with pIsActivationTested this caches the activation result: only the first
        ''' isActivated read queries the registration.
        ''' </summary>
        Private pIsActivated As Boolean = False
		Private pIsActivationTested As Boolean = False
#End Region

		Public Sub New(ByRef OPType As Type)
			pType = OPType
			' TryCast gives Nothing when the created object is not an ObjectPropertiesBase, and
			' the constructor then throws, which Initialize catches and reports per type.
			pEmptyOPBaseInstance = TryCast(pType.Assembly.CreateInstance(pType.FullName), ObjectPropertiesBase)
			If pEmptyOPBaseInstance Is Nothing Then Throw New Exception("OPItem could not be instanced (Type: '" & pType.FullName & "').")
			pOPUserDefFunctions = pEmptyOPBaseInstance.OPUserDefFunctions
		End Sub

#Region "EED-AppName"
		Public Shared ReadOnly Property EEDAppNameGroup As String
			Get
				Return OPModuleItem.pEEDAppNameGroup
			End Get
		End Property
		Public Shared ReadOnly Property EEDAppNameSep As String
			Get
				Return OPModuleItem.pEEDAppNameSep
			End Get
		End Property
		Public ReadOnly Property EEDAppNameFull As String
			Get
				Return OPModuleItem.getKeyFromType(pType)
			End Get
		End Property
		Public ReadOnly Property EEDAppNameFull_LabelObj As String
			Get
				Return OPModuleItem.getKeyFromType(pType) & OPModuleItem.pEEDAppNameSep & pEEDAppNameLabelPrefix
			End Get
		End Property
		Public ReadOnly Property Key As String
			Get
				Return OPModuleItem.getKeyFromType(pType)
			End Get
		End Property
		''' <summary>
		''' Serves both as the list key and as the lookup key, so two types with the same full name
		''' in different assemblies share one key and only the first one added is kept.
		''' </summary>
		Public Shared Function getKeyFromType(ByRef myType As Type) As String
			Return OPModuleItem.EEDAppNameGroup & OPModuleItem.EEDAppNameSep & myType.FullName
		End Function
#End Region

#Region "User Defined Funcs"
		Public ReadOnly Property OPUserDefFunctions As Dictionary(Of String, OPFlexModuleItem)
			Get
				Return Me.pOPUserDefFunctions
			End Get
		End Property
#End Region

		Public ReadOnly Property OPModulType As Type
			Get
				Return pType
			End Get
		End Property

		''' <summary>
		''' Creates a fresh instance on every call; returns Nothing if creation fails or
		''' initAssembly returns False.
		''' </summary>
		Public Function getNewInstance() As ObjectPropertiesBase
			Dim rv As ObjectPropertiesBase = TryCast(pType.Assembly.CreateInstance(pType.FullName), ObjectPropertiesBase)
			If Not rv Is Nothing AndAlso rv.initAssembly Then
				Return rv
			Else
				Return Nothing
			End If
		End Function

		Public Sub addMeToComboBox(ByRef ComboBox As ComboBox)
			If Not ComboBox.Items.Contains(Me) Then
				' The visible text is the template's OPModule_Name, paired with this item as the
				' entry's value.
				ComboBox.Items.Add(New DictionaryEntry(pEmptyOPBaseInstance.OPModule_Name, Me))
			End If
		End Sub

		Public Sub addMeToModulesList(ByRef OPModules As SortedList(Of String, OPModuleItem))
			' Because the list is passed ByRef, a Nothing list is replaced and the caller's
			' variable receives the new one.
			If OPModules Is Nothing Then OPModules = New SortedList(Of String, OPModuleItem)
			' An existing key leaves the list unchanged, so the first item added for a type stays.
			If OPModules.ContainsKey(Key) Then
				'do nothing
			Else
				OPModules.Add(Key, Me)
			End If
		End Sub

		''' <summary>
		''' Same lookup as getOPModuleItem, but from an instance's runtime type; returns Nothing for
		''' a Nothing instance or an unknown type.
		''' </summary>
		Public Overloads Shared Function getModuleByInstance(ByRef OPInstance As ObjectPropertiesBase) As OPModuleItem
			Dim rv As OPModuleItem = Nothing

			If Not OPModules.OPModuleItems Is Nothing AndAlso Not OPInstance Is Nothing Then
				Dim key As String = OPModuleItem.getKeyFromType(OPInstance.GetType)
				If OPModules.OPModuleItems.ContainsKey(key) Then
					rv = OPModules.OPModuleItems.Item(key)
				End If
			End If

			Return rv
		End Function

		Public Function OPModule_DisplayName() As String
			Return pEmptyOPBaseInstance.OPModule_DisplayName
		End Function
		Public ReadOnly Property isActivated As Boolean
			Get
				If Not pIsActivationTested Then
					Dim AsmPath As String = pType.Assembly.Location
					' Runtime-built types have an empty Location, so they are checked under one
					' fixed registration name.
					If AsmPath.Trim.Length = 0 Then
						pIsActivated = TORTERIO.RegUpdate.Registration.Registration.TORTERIO_isregistered("TORTERIO_ObjectProperties_OPFlex", "5803", "1", "", False, False, "", False)
					Else
						Dim dummy As New System.IO.FileInfo(pType.Assembly.Location)
						Dim ModuleVersion As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(FileVersionInfo.GetVersionInfo(AsmPath).FileVersion, 0, ".")
						pIsActivated = TORTERIO.RegUpdate.Registration.Registration.TORTERIO_isregistered(pEmptyOPBaseInstance.OPModule_Name, pEmptyOPBaseInstance.OPModule_ID, ModuleVersion, dummy.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False)
					End If
					pIsActivationTested = True
				End If
				Return pIsActivated
			End Get
		End Property

        Public ReadOnly Property OPModule_LabelBlockNames As Generic.List(Of String)
            Get
                Return pEmptyOPBaseInstance.OPModule_LabelBlockNames
            End Get
        End Property

        Public Property OPModule_LabelBlockName As String
			Get
				Return pEmptyOPBaseInstance.OPModule_LabelBlockName
			End Get
			Set(value As String)
				pEmptyOPBaseInstance.OPModule_LabelBlockName = value
			End Set
		End Property
		Public Property OPModule_LabelBlockLayer As String
			Get
				Return pEmptyOPBaseInstance.OPModule_LabelBlockLayer
			End Get
			Set(value As String)
				pEmptyOPBaseInstance.OPModule_LabelBlockLayer = value
			End Set
		End Property
		Public Property OPModule_LabelBlockScaleFactor As Double
			Get
				Return pEmptyOPBaseInstance.OPModule_LabelBlockScale
			End Get
			Set(value As Double)
				' Zero or negative values are rejected with a message, and the previous scale
				' stays.
				If value > 0 Then
					pEmptyOPBaseInstance.OPModule_LabelBlockScale = value
				Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("OPLabel BlockScaleFactor has to be > 0.0", "TORTERIO.OPModules.OPModuleItem.OPModule_LabelBlockScaleFactor.set", , , True)
                End If
			End Set
		End Property
		Public Property OPModule_LabelBlockRot90 As Double
			Get
				Return pEmptyOPBaseInstance.OPModule_LabelBlockRot90
			End Get
			Set(value As Double)
				pEmptyOPBaseInstance.OPModule_LabelBlockRot90 = value
			End Set
		End Property
		Public Property OPModule_LabelBlockRotationOption As ObjectPropertiesBase.BlockRotationOption
			Get
				Return pEmptyOPBaseInstance.OPModule_LabelBlockRotationOption
			End Get
			Set(value As ObjectPropertiesBase.BlockRotationOption)
				pEmptyOPBaseInstance.OPModule_LabelBlockRotationOption = value
			End Set
		End Property
	End Class

	''' <summary>
	''' Holds one user-defined function: its name, description, image, and a parameterless delegate
	''' that runs it.
	''' </summary>
	Public Class OPFlexModuleItem
#Region "Module-Variables"
		Private pFuncName As String = ""
		Private pFuncDescription As String = ""
		Private pFuncImg As System.Drawing.Image = Nothing
		Private pFuncDefAdr As Threading.ThreadStart = Nothing
		Private pFuncCallNeedsUpdateDGV As Boolean = True
#End Region

		Public Sub New(ByVal FuncName As String, ByVal FuncDesc As String, ByVal FuncImg As System.Drawing.Image, ByVal FuncDefAdr As Threading.ThreadStart, ByVal FuncCallNeedsUpdateDatagridview As Boolean)
			pFuncName = FuncName.Trim
			pFuncDescription = FuncDesc.Trim
			pFuncImg = FuncImg
            ' A missing image is replaced by a default resource image, so assignToPicBox always
            ' has one to show.
            If pFuncImg Is Nothing Then pFuncImg = My.Resources.CircleLetter_emtpy_ISHC_24x24
			pFuncDefAdr = FuncDefAdr
			pFuncCallNeedsUpdateDGV = FuncCallNeedsUpdateDatagridview
		End Sub

		Public Function Key() As String
			' The trimmed name in upper case, so " Export " gives "EXPORT".
			Return pFuncName.ToUpper
		End Function

		Public Function assignToPicBox(ByRef PicBox As PictureBox) As String
			' The Tag carries this item, so code handling the picture box can get back to the
			' function; the description is returned to the caller.
			PicBox.Tag = Me
			PicBox.Image = pFuncImg
			PicBox.Enabled = True
			PicBox.Refresh()
			Return pFuncDescription
		End Function

		Public Sub CallFunc()
			' Runs the delegate synchronously on the calling thread; ThreadStart serves only as a
			' parameterless signature, and no thread is started.
			pFuncDefAdr.Invoke()
		End Sub

		Public Property FuncCallNeedsUpdateDGV As Boolean
			Get
				Return pFuncCallNeedsUpdateDGV
			End Get
			Set(ByVal value As Boolean)
				pFuncCallNeedsUpdateDGV = value
			End Set
		End Property
	End Class

#End Region
End Class
