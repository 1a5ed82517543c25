Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Application

' Connection to the CAD program: command line messages and drawing helpers.
Namespace TORTERIOAcadConn

    Public Class TORTERIOAcConn
        ''' <summary>Writes to the active document's command line.</summary>
        Public Shared Sub AcSendMessage(ByVal Message As String, ByVal NewLineBefore As Boolean, ByVal NewLineAfter As Boolean, ByVal UpdateScreen As Boolean)
            ' With no active document, MdiActiveDocument is Nothing and reading .Editor throws
            ' NullReferenceException.
            Dim ED As Editor = AcApp.DocumentManager.MdiActiveDocument.Editor
            ' The flags only wrap the text in line feeds. For example, NewLineBefore True and
            ' NewLineAfter False turn "Done" into vbLf & "Done".
            ED.WriteMessage(If(NewLineBefore, vbLf, "") & Message & If(NewLineAfter, vbLf, ""))
            If UpdateScreen Then ED.UpdateScreen()
        End Sub
    End Class

    Public Class TORTERIOAcTools

        ''' <summary>The objects with xdata for AppName, picked by hand or all at once; Nothing when none.</summary>
        Public Shared Function getSelectionSet_ByEEDAppName(ByVal ED As Editor, ByVal AppName As String, ByVal SelectManually As Boolean, ByVal Message As String) As SelectionSet
            ' A filter with a single 1001 entry keeps only the objects that carry xdata under
            ' AppName.
            Dim Filter As New SelectionFilter(New TypedValue() {New TypedValue(1001, AppName)})
            Dim Res As PromptSelectionResult
            If SelectManually Then
                Res = ED.GetSelection(New PromptSelectionOptions With {.MessageForAdding = Message}, Filter)
            Else
                Res = ED.SelectAll(Filter)
            End If
            ' Any status other than OK gives Nothing, whether the user cancelled or nothing
            ' matched, so callers must check for Nothing before using the set.
            Return If(Res.Status = PromptStatus.OK, Res.Value, Nothing)
        End Function

        ''' <summary>The block definition Name opened in Mode; Nothing when the drawing has none.</summary>
        Public Shared Function getBlockDef(ByVal TrAct As Transaction, ByVal Db As Database, ByVal Name As String, ByVal Mode As OpenMode) As BlockTableRecord
            Dim BlkTbl As BlockTable = TrAct.GetObject(Db.BlockTableId, OpenMode.ForRead)
            ' Has is checked first because the table's indexer throws for a name the drawing
            ' lacks.
            If Not BlkTbl.Has(Name) Then Return Nothing
            Return TrAct.GetObject(BlkTbl(Name), Mode)
        End Function

        ''' <summary>Name when the drawing holds that block, else the first Name.dwg or Name in SearchPaths, else "".</summary>
        Public Shared Function BlockNameToFullName(ByVal TrAct As Transaction, ByVal Doc As Document, ByVal Name As String, ByVal SearchPaths As String(), ByVal SearchFiles As Boolean) As String
            ' A definition already in the drawing wins over any file of the same name.
            If getBlockDef(TrAct, Doc.Database, Name, OpenMode.ForRead) IsNot Nothing Then Return Name
            ' A name with invalid path characters is never searched as a file, so Path.Combine is
            ' not handed text it would reject. If SearchPaths is Nothing while SearchFiles is
            ' True, the For Each throws.
            If SearchFiles AndAlso Name.IndexOfAny(IO.Path.GetInvalidPathChars()) < 0 Then
                For Each Folder As String In SearchPaths
                    ' Folders are tried in SearchPaths order, and in each folder Name.dwg comes
                    ' before the bare Name. For "Tag", that is Folder\Tag.dwg and then Folder\Tag,
                    ' before the next folder is tried.
                    For Each FileName As String In {Name & ".dwg", Name}
                        Dim FullName As String = IO.Path.Combine(Folder, FileName)
                        ' GetFullPath resolves a relative folder against the current directory, so
                        ' the result can be handed to BlockRefInsert's File.Exists check.
                        If IO.File.Exists(FullName) Then Return IO.Path.GetFullPath(FullName)
                    Next
                Next
            End If
            ' Reached when nothing matched or when SearchFiles is False.
            Return ""
        End Function

        ''' <summary>The layer Name, made when missing.</summary>
        Public Shared Function createLayer(ByVal TrAct As Transaction, ByVal Db As Database, ByVal Name As String) As ObjectId
            Dim LayTbl As LayerTable = TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead)
            If LayTbl.Has(Name) Then Return LayTbl(Name)
            ' The table was opened ForRead for the lookup and is upgraded only when a layer really
            ' has to be added.
            LayTbl.UpgradeOpen()
            Dim Layer As New LayerTableRecord With {.Name = Name}
            Dim LayerId As ObjectId = LayTbl.Add(Layer)
            TrAct.AddNewlyCreatedDBObject(Layer, True)
            Return LayerId
        End Function

        ''' <summary>Inserts block Name (of the drawing, or a drawing file) into Owner; ObjectId.Null and a message on failure.</summary>
        Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal Owner As BlockTableRecord, ByVal Name As String, ByVal Position As Point3d, _
                                              ByVal LayerId As ObjectId, ByVal Scale As Scale3d, ByVal Rotation As Double, ByVal AddAttributes As Boolean, _
                                              ByVal MsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectId
            Try
                Dim Db As Database = Owner.Database
                ' Name may be a block name or a file path, matching the two kinds of result that
                ' BlockNameToFullName returns. The drawing's own definition is tried first.
                Dim BlockDef As BlockTableRecord = getBlockDef(TrAct, Db, Name, OpenMode.ForRead)
                If BlockDef Is Nothing AndAlso IO.File.Exists(Name) Then
                    ' A file path is mapped to a block named after the file without its extension,
                    ' so "Label.dwg" becomes block "Label". An existing "Label" definition is
                    ' reused rather than read from the file again.
                    Dim BlockName As String = IO.Path.GetFileNameWithoutExtension(Name)
                    BlockDef = getBlockDef(TrAct, Db, BlockName, OpenMode.ForRead)
                    If BlockDef Is Nothing Then
                        ' An empty database that ReadDwgFile fills. Using disposes it once Insert
                        ' has copied its model space into the new definition.
                        Using SourceDb As New Database(False, True)
                            SourceDb.ReadDwgFile(Name, IO.FileShare.Read, True, "")
                            BlockDef = TrAct.GetObject(Db.Insert(BlockName, SourceDb, True), OpenMode.ForRead)
                        End Using
                    End If
                End If
                ' Reached when Name is neither a block of the drawing nor an existing file.
                If BlockDef Is Nothing Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Block '" & Name & "' not found.", "TORTERIO.TORTERIOAcadConn.BlockRefInsert", Nothing, MsgType)
                    Return ObjectId.Null
                End If

                ' BlockReference.Rotation is in radians, so a degree value such as
                ' OPModule_LabelBlockRot90 has to be converted before it is passed here.
                Dim BlockRef As New BlockReference(Position, BlockDef.ObjectId) With {.LayerId = LayerId, .ScaleFactors = Scale, .Rotation = Rotation}
                ' Owner must be open for write, or AppendEntity throws and the Catch below returns
                ' ObjectId.Null.
                Dim BlockRefId As ObjectId = Owner.AppendEntity(BlockRef)
                TrAct.AddNewlyCreatedDBObject(BlockRef, True)

                ' A new BlockReference gets no attributes of its own, so each AttributeDefinition
                ' of the block is copied into an AttributeReference here.
                If AddAttributes AndAlso BlockDef.HasAttributeDefinitions Then
                    For Each EntId As ObjectId In BlockDef
                        Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(EntId, OpenMode.ForRead), AttributeDefinition)
                        If AttDef IsNot Nothing Then
                            Dim AttRef As New AttributeReference
                            ' BlockTransform already includes the position, scale and rotation set
                            ' in the initializer above, so each attribute lands where the
                            ' definition's attribute sits in the placed block.
                            AttRef.SetAttributeFromBlock(AttDef, BlockRef.BlockTransform)
                            ' AppendAttribute needs the reference to be in the database already,
                            ' which is why AppendEntity comes before this loop.
                            BlockRef.AttributeCollection.AppendAttribute(AttRef)
                            TrAct.AddNewlyCreatedDBObject(AttRef, True)
                        End If
                    Next
                End If
                Return BlockRefId
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error inserting block '" & Name & "'.", "TORTERIO.TORTERIOAcadConn.BlockRefInsert", ex, MsgType)
                Return ObjectId.Null
            End Try
        End Function

    End Class

End Namespace
