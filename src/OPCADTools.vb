' Static AutoCAD helpers, all Shared, that do four jobs: select entities by the application name
' of their extended entity data (XData), insert a label block for an object-property record next
' to its entity, decide which properties count as browsable, and copy one object's extension
' dictionary onto another. The public selection methods only choose an application name (group,
' module geometry or module label) and pass it to two private workers, which post failures through
' the messaging helper and return Nothing. insertLabelBlockBase works inside a transaction the
' caller opened and never commits it. When it has to build a default label definition, it uses
' isBrowsable to choose which properties become attributes.
Imports System.ComponentModel

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' The only state is the constant pLabelBlockName_EMPTY; every method works on the editor, document
''' or transaction passed in.
''' </summary>
Public Class OPCADTools
    '-------------------------------------------------------------------------------------------------
    'VARIABLES
    '-------------------------------------------------------------------------------------------------
    Public Const pLabelBlockName_EMPTY As String = "<automatic>"

    '-------------------------------------------------------------------------------------------------
    'FUNCTIONS
    '-------------------------------------------------------------------------------------------------
    Public Shared Function OPSelection_OPAll(ByRef AcadDocED As Editor, _
                                             ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectIdCollection
        '-------------------------------------------------------------------------------------------------
        'OPSelection_OPAll
        '   select all objects with EED for any module
        '-------------------------------------------------------------------------------------------------
        Return OPSelection_byEEDAppName(AcadDocED, OPModules.OPModuleItem.EEDAppNameGroup, False, "", ErrMsgType)
    End Function

    ''' <summary>
    ''' Differs from OPSelection_OPModule_Label only in which of the module's application names it
    ''' filters on; the result is Nothing after any selection failure, with a message already posted
    ''' using ErrMsgType.
    ''' </summary>
    Public Shared Function OPSelection_OPModule_Geom(ByRef AcadDocED As Editor, _
                                                       ByRef ModuleItem As OPModules.OPModuleItem, _
                                                       ByVal SelectManually As Boolean, _
                                                       ByVal SelectMsgStr As String, _
                                                       ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectIdCollection
        '-------------------------------------------------------------------------------------------------
        'OPSelection_OPModule_Geom
        '   select objects with EED for given module
        '-------------------------------------------------------------------------------------------------
        Return OPSelection_byEEDAppName(AcadDocED, ModuleItem.EEDAppNameFull, SelectManually, SelectMsgStr, ErrMsgType)
    End Function

    Public Shared Function OPSelection_OPModule_Label(ByRef AcadDocED As Editor, _
                                                       ByRef ModuleItem As OPModules.OPModuleItem, _
                                                       ByVal SelectManually As Boolean, _
                                                       ByVal SelectMsgStr As String, _
                                                       ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectIdCollection
        '-------------------------------------------------------------------------------------------------
        'OPSelection_OPModule_Label
        '   select label objects with EED for given module
        '-------------------------------------------------------------------------------------------------
        Return OPSelection_byEEDAppName(AcadDocED, ModuleItem.EEDAppNameFull_LabelObj, SelectManually, SelectMsgStr, ErrMsgType)
    End Function

    ''' <summary>
    ''' The result is the accepted pick, or Nothing when the user leaves the prompt without an
    ''' accepted entity or an error occurs.
    ''' </summary>
    Public Shared Function OPSelectSingle_OPAll(ByRef AcadDocED As Editor, _
                             ByVal SelectMessage As String, _
                             ByVal RejectMessage As String, _
                             ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As PromptEntityResult
        '-------------------------------------------------------------------------------------------------
        'OPSelectSingle_OPAll
        '   select single object with EED for any module
        '-------------------------------------------------------------------------------------------------
        Return OPSelectSingle_byEEDAppName(AcadDocED, OPModules.OPModuleItem.EEDAppNameGroup, SelectMessage, RejectMessage, ErrMsgType)
    End Function
    Public Shared Function OPSelectSingle_OPModule(ByRef AcadDocED As Editor, _
                 ByRef ModuleItem As OPModules.OPModuleItem, _
                 ByVal SelectMessage As String, _
                 ByVal RejectMessage As String, _
                 ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As PromptEntityResult
        '-------------------------------------------------------------------------------------------------
        'OPSelectSingle_OPModule
        '   select single object with EED for given module
        '-------------------------------------------------------------------------------------------------
        Return OPSelectSingle_byEEDAppName(AcadDocED, ModuleItem.EEDAppNameFull, SelectMessage, RejectMessage, ErrMsgType)
    End Function
    ''' <summary>
    ''' Shared worker for the three bulk selection methods; callers must check the result for
    ''' Nothing rather than for an empty collection.
    ''' </summary>
    Private Shared Function OPSelection_byEEDAppName(ByRef AcadDocED As Editor, _
                                                           ByVal EEDAppName As String, _
                                                           ByVal SelectManually As Boolean, _
                                                           ByVal SelectMsgStr As String, _
                                                           ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectIdCollection
        '-------------------------------------------------------------------------------------------------
        'OPSelection_byEEDAppName
        '   select objects with EED for given application name
        '-------------------------------------------------------------------------------------------------
        Dim ObjColl As ObjectIdCollection = Nothing

        Try
            ' The helper returning Nothing is treated as a failure and reported, distinct from a
            ' selection that simply found nothing.
            Dim SelSetOPModule As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByEEDAppName(AcadDocED, EEDAppName, SelectManually, SelectMsgStr)
            If Not SelSetOPModule Is Nothing Then
                ' The selection set's ids are copied into a new ObjectIdCollection, which is what
                ' callers receive.
                ObjColl = New ObjectIdCollection(SelSetOPModule.GetObjectIds())
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error selecting entities with TORTERIO_ObjectProperty info's.", _
                                                       "TORTERIO.OPCADTools.OPSelection_byEED", _
                                                       Nothing, _
                                           ErrMsgType)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error selecting entities with TORTERIO_ObjectProperty info's.", _
                                                   "TORTERIO.OPCADTools.OPSelection_byEED", _
                                                   ex, _
                                                   ErrMsgType)
            ' The exception path also gives Nothing, so both failure routes look the same to the
            ' caller.
            ObjColl = Nothing
        End Try

        Return ObjColl
    End Function

    ''' <summary>
    ''' Prompts repeatedly until the picked entity carries XData for EEDAppName, or until the prompt
    ''' ends without a valid pick; entities without that XData are rejected with RejectMessage and
    ''' the user is asked again.
    ''' </summary>
    Private Shared Function OPSelectSingle_byEEDAppName(ByRef AcadDocED As Editor, _
                                                           ByVal EEDAppName As String, _
                                                           ByVal SelectMessage As String, _
                                                           ByVal RejectMessage As String, _
                                                           ByVal ErrMsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As PromptEntityResult
        '-------------------------------------------------------------------------------------------------
        'OPSelectSingle_byEEDAppName
        '   select single object with EED for given application name
        '-------------------------------------------------------------------------------------------------
        Dim pEntResult As PromptEntityResult = Nothing
        ' Declared outside the Try so the Finally block can dispose it whichever way the method
        ' leaves.
        Dim TrAct As Transaction = Nothing

        Try
            Dim pEntOpts As PromptEntityOptions = New PromptEntityOptions(SelectMessage)
            Dim redoPick As Boolean = True

            While redoPick

                ' Cleared at the start of each pass; only a rejected pick sets it again, so
                ' Cancel, None, Other or an invalid id ends the loop with pEntResult still
                ' Nothing.
                redoPick = False
                Dim pRes As PromptEntityResult = AcadDocED.GetEntity(pEntOpts)

                ' The empty branches for Cancel, None and Other leave the result Nothing and let
                ' the loop end.
                If pRes.Status = PromptStatus.OK AndAlso pRes.ObjectId.IsValid Then
                    Dim acEnt As ObjectId = pRes.ObjectId

                    ' Started lazily on the first valid pick and reused for every retry, so at
                    ' most one open-close transaction exists per call.
                    If TrAct Is Nothing Then
                        TrAct = acEnt.Database.TransactionManager.StartOpenCloseTransaction()
                    End If
                    Dim dbEnt As DBObject = TrAct.GetObject(acEnt, OpenMode.ForRead)

                    ' GetXDataForApplication gives Nothing when the object has no XData registered
                    ' under that name, which is the rejection test.
                    Dim ResBfr As ResultBuffer = dbEnt.GetXDataForApplication(EEDAppName)
                    If Not ResBfr Is Nothing Then
                        pEntResult = pRes
                    Else
                        ' After the message, redoPick makes the While loop prompt again with the
                        ' same options.
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(RejectMessage, True, True, True)
                        redoPick = True
                    End If

                ElseIf pRes.Status = PromptStatus.Cancel Then
                ElseIf pRes.Status = PromptStatus.None Then
                ElseIf pRes.Status = PromptStatus.Other Then
                End If

            End While

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error selecting entities with TORTERIO_ObjectProperty info's.", _
                                                   "TORTERIO.OPCADTools.OPSelectSingle_byEEDAppName", _
                                                   ex, _
                               ErrMsgType)
            pEntResult = Nothing
        Finally
            ' Runs on success and after exceptions, so the read-only transaction is always
            ' disposed; nothing is written, so nothing needs committing.
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try

        Return pEntResult
    End Function
    ''' <summary>
    ''' Places the label block for OPData's entity inside the caller's transaction. It tries, in
    ''' order: the configured or generated name in the drawing, then a file found on the search
    ''' paths, then, for generated names only, a newly built definition. Returns the new
    ''' BlockReference or Nothing.
    ''' </summary>
    Public Shared Function insertLabelBlockBase(ByRef AcadDoc As Document, _
                                                ByRef TrAct As Transaction, _
                                                ByVal OPData As ObjectPropertiesBase, _
                                                ByVal InsPoint As Point3d) As BlockReference
        '----------------------------------------------------------------
        'insertLabelBlockBase
        ' insert base function for list of object selection
        '----------------------------------------------------------------
        Dim BlockRef As BlockReference = Nothing
        ' Trimmed so a name of only spaces counts as empty in the next test.
        Dim LabelBlockName As String = OPData.OPModule_LabelBlockName.Trim
        Dim BlockDef As BlockTableRecord = Nothing
        Dim BlockAutoCreation As Boolean = False
        Dim BlockID As ObjectId = ObjectId.Null

        ' An empty name or the placeholder "<automatic>" means a generated name; for example,
        ' display name Pipe gives ISHOP_Pipe. Only generated names may later be auto-created.
        If LabelBlockName.Length = 0 OrElse LabelBlockName = pLabelBlockName_EMPTY Then
            LabelBlockName = "ISHOP_" & OPData.OPModule_DisplayName
            BlockAutoCreation = True
        End If

        ' '' ''load block def from current drawing

        If LabelBlockName.Length > 0 Then
            ' The current drawing's block table is searched first, so an existing definition wins
            ' over any file on disk.
            BlockDef = TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDoc.Database, LabelBlockName, OpenMode.ForRead)
        End If

        ' '' ''load block from symbol path
        If BlockDef Is Nothing AndAlso LabelBlockName.Trim.Length > 0 Then
            ' Reached only when the drawing has no such definition: the folder above the
            ' application directory, and its Symbols subfolder.
            Dim SearchPaths As String() = New String() {My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, ".."), _
                                                        My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, ".."), "Symbols")}
            ' Resolves the label name, configured or generated, searching the folder above the
            ' application and its Symbols subfolder. The result replaces the label name only when it
            ' is non-empty.
            Dim blockname As String = TORTERIOAcadConn.TORTERIOAcTools.BlockNameToFullName(TrAct, _
                                                                                 AcadDoc, _
                                                                                 LabelBlockName, _
                                                                                 SearchPaths, _
                                                                                 True)
            If blockname.Trim.Length > 0 Then
                LabelBlockName = blockname
            End If
        End If

        ' ''insert block
        If LabelBlockName.Trim.Length > 0 Then

            'bl definition
            Dim blckRec As BlockTableRecord
            ' The reference goes into the block table record that owns OPData's entity, opened for
            ' write, so the label lands in the same space as the object it describes.
            blckRec = TrAct.GetObject(CType(TrAct.GetObject(OPData.ObjectID, OpenMode.ForRead), Entity).BlockId, OpenMode.ForWrite)

            'layer of label block
            Dim LayerID_BlockRef As ObjectId = AcadDoc.Database.Clayer
            ' Without a configured layer the label uses the drawing's current layer; otherwise
            ' createLayer supplies the id for the named layer.
            If Not OPData.OPModule_LabelBlockLayer Is Nothing AndAlso OPData.OPModule_LabelBlockLayer.Trim.Length > 0 Then
                LayerID_BlockRef = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, OPData.OPModule_LabelBlockLayer)
            End If

            'block scale (for blocks inserted for the first time
            Dim Scale3D As Scale3d = New Scale3d(OPData.OPModule_LabelBlockScale, OPData.OPModule_LabelBlockScale, OPData.OPModule_LabelBlockScale)
            ' TryCast gives Nothing for non-curve entities, which keeps InsPoint unchanged and
            ' skips the tangent-based rotation.
            Dim CrvEnt As Curve = TryCast(TrAct.GetObject(OPData.ObjectID, OpenMode.ForRead), Curve)

            Dim BlockInsPoint As Point3d = InsPoint
            If Not CrvEnt Is Nothing Then
                ' The pick point is snapped onto the curve itself (no extension), so the label
                ' sits on the line even if the user clicked beside it.
                BlockInsPoint = CrvEnt.GetClosestPointTo(InsPoint, False)
            End If

            ' Degrees to radians, e.g. 90 becomes π/2; this offset is the whole rotation unless
            ' the relative option applies to a curve.
            Dim BlockRot As Double = OPData.OPModule_LabelBlockRot90 / 180.0 * Math.PI
            If Not CrvEnt Is Nothing AndAlso OPData.OPModule_LabelBlockRotationOption = ObjectPropertiesBase.BlockRotationOption.AngleRelativeToLineSegment Then
                Dim Derivative As Vector3d = CrvEnt.GetFirstDerivative(BlockInsPoint)
                ' Adds the direction angle of the curve's tangent at the snapped point, projected
                ' onto the default plane, so the label follows the segment.
                BlockRot += Derivative.Convert2d(New Autodesk.AutoCAD.Geometry.Plane).Angle
                ' These two loops bring the sum into the range 0 to 2π before the
                ' reading-direction test.
                While BlockRot < 0
                    BlockRot += 2 * Math.PI
                End While
                While BlockRot > 2 * Math.PI
                    BlockRot -= 2 * Math.PI
                End While
                ' Angles that would show the text upside down are turned by π. Example: offset 0
                ' and tangent 135° gives 3π/4, which is in range and becomes 7π/4 (315°). A
                ' tangent of 45° stays at π/4.
                If BlockRot > Math.PI / 2.0 AndAlso _
                   BlockRot <= 3 * Math.PI / 2.0 Then
                    BlockRot += Math.PI
                End If
            End If

            ' First attempt is silent, so a missing definition produces no dialog and can fall
            ' through to auto-creation below.
            BlockID = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, _
                                                            blckRec, _
                                                            LabelBlockName, _
                                                            BlockInsPoint, _
                                                            LayerID_BlockRef, _
                                                            Scale3D, _
                                                            BlockRot, _
                                                            True, _
                                                            TORTERIOTools.TORTERIOMessaging.MsgTypes.Silent)

            'create default label block of not found
            If Not BlockID.IsValid Then
                ' A configured block name that cannot be inserted is not auto-created; it goes
                ' straight to the error message at the end.
                If BlockAutoCreation Then
                    ' The resolver may have returned a file name, so any backslash-separated
                    ' prefix is cut off with the string helper, and a .DWG suffix (any letter
                    ' case) loses its last four characters, leaving a plain record name.
                    If LabelBlockName.Contains("\") Then
                        LabelBlockName = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(LabelBlockName, -1, "\")
                    End If
                    If LabelBlockName.ToUpper.EndsWith(".DWG") Then
                        LabelBlockName = Left(LabelBlockName, LabelBlockName.Length - 4)
                    End If
                    'add block definition to block table
                    Dim blckTbl As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForWrite)
                    ' The new definition is added to the block table and registered with the
                    ' transaction, so it commits or rolls back with the caller's work.
                    Dim BlockDefEntity As New BlockTableRecord
                    BlockDefEntity.Name = LabelBlockName
                    blckTbl.Add(BlockDefEntity)
                    TrAct.AddNewlyCreatedDBObject(BlockDefEntity, True)

                    'create block attributes in label block
                    Dim BlockCenter As DBPoint = New DBPoint(Point3d.Origin)
                    ' A point at the origin on layer 0 marks the block base; the attribute
                    ' definitions reuse its layer.
                    BlockCenter.LayerId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, "0")
                    BlockDefEntity.AppendEntity(BlockCenter)
                    TrAct.AddNewlyCreatedDBObject(BlockCenter, True)

                    'add attributes
                    Dim attInsPt As Point3d = Point3d.Origin
                    ' Text height 1.0 with 1.2 line spacing stacks attributes downward at Y = 0,
                    ' -1.2, -2.4 and so on, before the reference's scale is applied.
                    Dim attSize As Double = 1.0
                    Dim attLineDist As Double = 1.2
                    ' One attribute definition is created per browsable property of OPData, in
                    ' TypeDescriptor order; the property name serves as both tag and prompt, with
                    ' an empty default value.
                    For Each PropDesc As System.ComponentModel.PropertyDescriptor In TypeDescriptor.GetProperties(OPData)

                        If isBrowsable(PropDesc) Then

                            Dim attDef As AttributeDefinition = _
                                New AttributeDefinition(attInsPt, "", PropDesc.Name, PropDesc.Name, AcadDoc.Database.Textstyle)
                            attDef.Height = attSize
                            attDef.Rotation = 0.0
                            attDef.LayerId = BlockCenter.LayerId
                            BlockDefEntity.AppendEntity(attDef)
                            TrAct.AddNewlyCreatedDBObject(attDef, True)

                            'move to next point
                            attInsPt = New Point3d(attInsPt.X, attInsPt.Y - attLineDist, 0.0)
                        End If

                    Next

                    ' Second attempt against the definition just built; this one reports through a
                    ' dialog, since failure here is not expected.
                    BlockID = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, _
                                                                    blckRec, _
                                                                    LabelBlockName, _
                                                                    BlockInsPoint, _
                                                                    LayerID_BlockRef, _
                                                                    Scale3D, _
                                                                    BlockRot, _
                                                                    True, _
                                                                    TORTERIOTools.TORTERIOMessaging.MsgTypes.Dialog)
                End If

            End If
        End If

        ' TryCast leaves BlockRef Nothing if the id does not open as a BlockReference, even though
        ' insertion reported a valid id.
        If BlockID.IsValid Then
            Dim Ent As Entity = TrAct.GetObject(BlockID, OpenMode.ForRead)
            BlockRef = TryCast(Ent, BlockReference)
        Else
            ' The message names the final label name, which may be the resolved file name or the
            ' stripped auto-created name.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error inserting Block '" & LabelBlockName & "'.", _
                               "TORTERIO.OPCADTools.insertBlockBase", _
                               Nothing, _
               TORTERIOTools.TORTERIOMessaging.MsgTypes.Dialog)
        End If

        ' Nothing means no label was placed; the caller's transaction still holds any definition
        ' or layer created above.
        Return BlockRef

    End Function

    ''' <summary>
    ''' Looks the property up by name, ignoring letter case, and returns False when Obj has no
    ''' property of that name.
    ''' </summary>
    Public Shared Function isBrowsable(ByRef Obj As Object, ByVal PropName As String) As Boolean

        Dim retVal As Boolean = False

        Dim Properties = System.ComponentModel.TypeDescriptor.GetProperties(Obj)
        For Each PropDesc As System.ComponentModel.PropertyDescriptor In Properties
            If PropDesc.Name.ToUpper = PropName.ToUpper Then
                retVal = isBrowsable(PropDesc)
                Exit For
            End If
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' A property counts as browsable when its Browsable attribute reads True and its category is
    ''' not OpInternal; the default label definition and property-name checks both use this rule.
    ''' </summary>
    Public Shared Function isBrowsable(ByRef PropDesc As PropertyDescriptor) As Boolean
        isBrowsable = False
        'If not marked with browsable attribute it is false
        Dim browsableAttr As BrowsableAttribute = PropDesc.Attributes(GetType(BrowsableAttribute))
        If Not browsableAttr Is Nothing AndAlso browsableAttr.Browsable Then
            'if Browsable but Category = OpInternal, then overwrite to false
            Dim categoryAttr As CategoryAttribute = PropDesc.Attributes(GetType(CategoryAttribute))
            ' The category test ignores letter case, and a property with no Category attribute
            ' stays browsable.
            If categoryAttr Is Nothing OrElse categoryAttr.Category.ToUpper <> "OPINTERNAL" Then
                isBrowsable = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Deep-clones every entry of SourceEnt's extension dictionary into DestEnt's, creating that
    ''' dictionary if needed, and gives each clone its source entry's name. Does nothing if either
    ''' object is Nothing or the source has no dictionary. Returns True in every case reached.
    ''' </summary>
    Public Shared Function transferExtensionDictionary(ByRef TrAct As Transaction, _
                                                       ByRef SourceEnt As DBObject, _
                                                       ByRef DestEnt As DBObject) As Boolean

        Dim retVal As Boolean = True

        If Not SourceEnt Is Nothing AndAlso Not DestEnt Is Nothing Then
            Dim CurrDb As Database = SourceEnt.Database

            ' '' Open the source object and check if it has an extension dictionary.
            If SourceEnt.ExtensionDictionary.IsValid Then
                ' Opened through the caller's transaction, which must stay active until the
                ' renaming loop finishes.
                Dim DictSource As DBDictionary = TrAct.GetObject(SourceEnt.ExtensionDictionary, OpenMode.ForRead)
                Dim AllIds As ObjectIdCollection = New ObjectIdCollection

                ' '' Get all entries present in the dictionary.
                For Each entry As DBDictionaryEntry In DictSource
                    ' Only the entry object ids are gathered; the names are read back from
                    ' DictSource after cloning.
                    AllIds.Add(entry.Value)
                Next

                ' DestEnt may arrive open for read; creating an extension dictionary needs it open
                ' for write.
                If Not DestEnt.IsWriteEnabled Then
                    DestEnt.UpgradeOpen()
                End If

                If Not DestEnt.ExtensionDictionary.IsValid Then
                    DestEnt.CreateExtensionDictionary()
                End If

                Dim DictDestId As ObjectId = DestEnt.ExtensionDictionary
                ' IdMap records each source id against its clone's id, which is how clones are
                ' matched to their original names below.
                Dim IdMap As IdMapping = New IdMapping

                ' '' Deep clone all the XRecord objects.
                CurrDb.DeepCloneObjects(AllIds, DictDestId, IdMap, False)

                ' '' Rename all the copied dictionary entries to match the names
                ' '' from the source object.
                Dim DictDest As DBDictionary = TrAct.GetObject(DictDestId, OpenMode.ForWrite)

                ' Pairs marked primary are the objects passed in AllIds; dependent objects cloned
                ' along with them are skipped.
                For Each IdPair As IdPair In IdMap

                    If IdPair.IsPrimary Then
                        Dim DestObj As DBObject = TrAct.GetObject(IdPair.Value, OpenMode.ForWrite)

                        ' The clone's current key in the destination dictionary is replaced by the
                        ' key its source object had, so lookups by the original entry names work
                        ' on DestEnt.
                        DictDest.SetName(DictDest.NameAt(IdPair.Value), DictSource.NameAt(IdPair.Key))
                    End If

                Next
            End If
        End If

        Return retVal
    End Function


End Class
