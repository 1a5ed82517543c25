Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' The caller's part: a drawing with a line tagged for a module built at run time, and the label
''' block that the library puts beside it.
''' </summary>
Module Program

    Sub Main()
        ' A default drawing, so the BlockTableId and model space that the transaction below opens
        ' already exist.
        Dim Db As New Database(True, True)
        Dim Doc As New Document(Db)
        ' TORTERIOAcConn.AcSendMessage writes through the active document's editor, so the
        ' document must be made active before any message goes out.
        Application.DocumentManager.MdiActiveDocument = Doc

        Dim Manhole As New TORTERIORuntimeClass("Manhole")
        Manhole.addPropertyStr("Cover", "Cover class", "D400", "Class of the cover", 1)
        Manhole.addPropertyDbl("Depth", "Depth", 2.5, "Depth in metres", 2)
        ' Index 0 takes the first exported type of the built assembly; an assembly that exports no
        ' type makes this throw IndexOutOfRangeException.
        Dim ManholeType As Type = Manhole.getAsm.GetExportedTypes()(0)
        Dim Item As New OPModules.OPModuleItem(ManholeType)

        Using Tr As Transaction = Db.TransactionManager.StartTransaction()
            Dim BT As BlockTable = Tr.GetObject(Db.BlockTableId, OpenMode.ForRead)
            Dim ModelSpace As BlockTableRecord = Tr.GetObject(BT(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            Dim Pipe As New Line(New Point3d(0, 0, 0), New Point3d(10, 5, 0))
            ModelSpace.AppendEntity(Pipe)
            Tr.AddNewlyCreatedDBObject(Pipe, True)
            ' Each 1001 application name opens an xdata group, and the 1000 string after it
            ' belongs to that group, so the pairs must keep this order. Here the first group holds
            ' Item.Key and the second holds "D400".
            Pipe.XData = New ResultBuffer(New TypedValue(1001, OPModules.OPModuleItem.EEDAppNameGroup), New TypedValue(1000, Item.Key),
                                          New TypedValue(1001, Item.EEDAppNameFull), New TypedValue(1000, "D400"))

            Dim Found As ObjectIdCollection = OPCADTools.OPSelection_OPModule_Geom(Doc.Editor, Item, False, "", TORTERIOTools.TORTERIOMessaging.MsgTypes.Dialog)
            Dim Data As ObjectPropertiesBase = Item.getNewInstance
            ' Found(0) assumes the search returned at least one object.
            Data.ObjectID = Found(0)
            Dim Label As BlockReference = OPCADTools.insertLabelBlockBase(Doc, Tr, Data, New Point3d(2, 4, 0))
            Console.WriteLine("Label block: " & Label.Name & " at (" & Label.Position.X & ", " & Label.Position.Y & ")")
            For Each AttId As ObjectId In Label.AttributeCollection
                Console.WriteLine("Attribute tag: " & CType(Tr.GetObject(AttId, OpenMode.ForRead), AttributeReference).Tag)
            Next
            ' In the CAD program, disposing the transaction at End Using without Commit would roll
            ' back the pipe and the label.
            Tr.Commit()
        End Using
    End Sub

End Module
