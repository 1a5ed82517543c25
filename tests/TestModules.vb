Imports System.ComponentModel

''' <summary>
''' A module of this test assembly, which OPModules.Initialize finds as a module file.
''' </summary>
Public Class TestModule
    Inherits ObjectPropertiesBase

    Public Shared InitResult As Boolean = True
    Public Shared Calls As Integer = 0

    Public Sub New()
        MyBase.New("TestModule", "Test module", "42")
        OPUserDefFunctions.Add("COUNT", New OPModules.OPFlexModuleItem("Count", "Counts the calls", Nothing, Sub() Calls += 1, False))
    End Sub

    Public Overrides Function initAssembly() As Boolean
        Return InitResult
    End Function

    <Browsable(True)> Public Property Width As Double
    <Browsable(True), Category("OpInternal")> Public Property Internal As String
End Class

''' <summary>
''' A module that cannot be made: Initialize reports it and loads the rest.
''' </summary>
Public Class BrokenModule
    Inherits ObjectPropertiesBase

    Public Sub New()
        MyBase.New("Broken", "Broken", "0")
        Throw New InvalidOperationException("cannot be made")
    End Sub
End Class

''' <summary>
''' Records the messages of the library and loads the modules once for all tests.
''' </summary>
Friend Class Recorder
    Inherits TraceListener

    Public Shared ReadOnly Messages As New List(Of String)
    Private Shared pLoaded As Boolean? = Nothing

    Public Shared Function Load() As Boolean
        If pLoaded Is Nothing Then
            Trace.Listeners.Add(New Recorder)
            pLoaded = OPModules.Initialize(MsgTypes.Silent)
        End If
        Return pLoaded
    End Function

    Private pPending As String = ""

    Public Overrides Sub Write(message As String)
        pPending &= message
    End Sub

    Public Overrides Sub WriteLine(message As String)
        Messages.Add(pPending & message)
        pPending = ""
    End Sub
End Class
