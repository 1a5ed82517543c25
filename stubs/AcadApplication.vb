' Stand-in for the CAD program's .NET API (Autodesk.AutoCAD.ApplicationServices, .EditorInput), not
' the real one. Host side: New Document(database), setting DocumentManager.MdiActiveDocument, and
' Editor.Picks (what the user picks next). The command line is standard output; there is no screen.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

	Public NotInheritable Class Application
		Public Shared ReadOnly Property DocumentManager As New DocumentCollection
	End Class

	Public Class DocumentCollection
		Public Property MdiActiveDocument As Document
	End Class

	Public Class Document
		Public ReadOnly Property Database As Database
		Public ReadOnly Property Editor As EditorInput.Editor
		''' <summary>
		''' The CAD program's Document has no public constructor; its documents come from the
		''' DocumentManager, for example by opening or adding a drawing.
		''' </summary>
		Public Sub New(database As Database)
			_Database = database : _Editor = New EditorInput.Editor(Me)
		End Sub
	End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

	Public Enum PromptStatus
		None
		OK
		Cancel
		[Error]
		Other
	End Enum

	Public Class PromptEntityOptions
		Public Property Message As String
		Public Sub New(message As String)
			Me.Message = message
		End Sub
	End Class

	Public Class PromptSelectionOptions
		Public Property MessageForAdding As String = ""
	End Class

	Public Class PromptResult
		Public ReadOnly Property Status As PromptStatus
		Friend Sub New(status As PromptStatus)
			_Status = status
		End Sub
	End Class

	Public NotInheritable Class PromptEntityResult
		Inherits PromptResult
		Public ReadOnly Property ObjectId As ObjectId
		Friend Sub New(status As PromptStatus, id As ObjectId)
			MyBase.New(status)
			_ObjectId = id
		End Sub
	End Class

	Public NotInheritable Class PromptSelectionResult
		Inherits PromptResult
		Public ReadOnly Property Value As SelectionSet
		Friend Sub New(status As PromptStatus, value As SelectionSet)
			MyBase.New(status)
			_Value = value
		End Sub
	End Class

	Public Class SelectionFilter
		Private ReadOnly Values As TypedValue()
		Public Sub New(value As TypedValue())
			Values = value
		End Sub
		Public Function GetFilter() As TypedValue()
			Return Values
		End Function
	End Class

	Public Class SelectionSet
		Private ReadOnly Ids As ObjectId()
		Friend Sub New(ids As ObjectId())
			Me.Ids = ids
		End Sub
		Public Function GetObjectIds() As ObjectId()
			Return CType(Ids.Clone(), ObjectId())
		End Function
	End Class

	Public Class Editor
		Public ReadOnly Property Document As Document
		Public ReadOnly Property Picks As New Queue(Of ObjectId)
		Friend Sub New(doc As Document)
			_Document = doc
		End Sub

		Public Sub WriteMessage(message As String, ParamArray parameter As Object())
			Console.Out.Write(If(parameter.Length > 0, String.Format(message, parameter), message))
		End Sub
		Public Sub UpdateScreen() : End Sub

		' Prompts, then takes the next pick; Cancel when none is left.
		Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
			WriteMessage(vbLf & options.Message)
			If Picks.Count = 0 Then Return New PromptEntityResult(PromptStatus.Cancel, ObjectId.Null)
			Return New PromptEntityResult(PromptStatus.OK, Picks.Dequeue())
		End Function
		' Prompts, then takes all picks left.
		Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
			WriteMessage(vbLf & options.MessageForAdding)
			Dim ids As ObjectId() = Picks.ToArray()
			Picks.Clear()
			Return Filtered(ids, filter)
		End Function
		Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
			Return Filtered(Document.Database.ModelSpace().Cast(Of ObjectId)(), filter)
		End Function
		' Keeps the objects with xdata for every 1001 name of the filter (the only code the stand-in
		' filters on); Error when none is kept.
		Private Shared Function Filtered(ids As IEnumerable(Of ObjectId), filter As SelectionFilter) As PromptSelectionResult
			Dim apps As TypedValue() = filter.GetFilter()
			If apps.Any(Function(tv) tv.TypeCode <> 1001) Then Throw New NotSupportedException("the stand-in filters on 1001 only")
			Dim kept As ObjectId() = ids.Where(Function(id) id.IsValid AndAlso
				apps.All(Function(tv) id.Obj.GetXDataForApplication(tv.Value) IsNot Nothing)).ToArray()
			If kept.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
			Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(kept))
		End Function
	End Class

End Namespace
