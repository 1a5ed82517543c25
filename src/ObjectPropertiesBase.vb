Imports System.ComponentModel
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Base class of every object properties module. A module derives directly from this class and
''' hands its name, display name and ID to the constructor; its own properties are the data that is
''' attached to drawing objects. The members here are marked Browsable(False), so that none of them
''' becomes a label attribute.
''' </summary>
Public MustInherit Class ObjectPropertiesBase

    Public Enum BlockRotationOption
        FixedAngle
        AngleRelativeToLineSegment
    End Enum

    Private pOPModule_Name As String = ""
    Private pOPModule_DisplayName As String = ""
    Private pOPModule_ID As String = ""
    Private pOPUserDefFunctions As New Dictionary(Of String, OPModules.OPFlexModuleItem)

    Public Sub New(ByVal ModuleName As String, ByVal ModuleDisplayName As String, ByVal ModuleID As String)
        pOPModule_Name = ModuleName
        pOPModule_DisplayName = ModuleDisplayName
        pOPModule_ID = ModuleID
    End Sub

    <Browsable(False)> Public ReadOnly Property OPModule_Name As String
        Get
            Return pOPModule_Name
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property OPModule_DisplayName As String
        Get
            Return pOPModule_DisplayName
        End Get
    End Property

    <Browsable(False)> Public ReadOnly Property OPModule_ID As String
        Get
            Return pOPModule_ID
        End Get
    End Property

    <Browsable(False)> Public Property OPModule_LabelBlockName As String = OPCADTools.pLabelBlockName_EMPTY

    ''' <summary>
    ''' The label block names offered for this module, the automatic one first.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property OPModule_LabelBlockNames As New List(Of String)({OPCADTools.pLabelBlockName_EMPTY})

    ''' <summary>
    ''' Layer of the label blocks; an empty name means the current layer.
    ''' </summary>
    <Browsable(False)> Public Property OPModule_LabelBlockLayer As String = ""

    <Browsable(False)> Public Property OPModule_LabelBlockScale As Double = 1.0

    ''' <summary>
    ''' Fixed rotation of the label blocks in degrees.
    ''' </summary>
    <Browsable(False)> Public Property OPModule_LabelBlockRot90 As Double = 0.0

    <Browsable(False)> Public Property OPModule_LabelBlockRotationOption As BlockRotationOption = BlockRotationOption.FixedAngle

    ''' <summary>
    ''' The module's own functions by key; empty unless the module adds them.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property OPUserDefFunctions As Dictionary(Of String, OPModules.OPFlexModuleItem)
        Get
            Return pOPUserDefFunctions
        End Get
    End Property

    ''' <summary>
    ''' The drawing object that this instance describes.
    ''' </summary>
    <Browsable(False)> Public Property ObjectID As ObjectId = ObjectId.Null

    ''' <summary>
    ''' Prepares what the module needs before an instance is handed out; False stops
    ''' OPModuleItem.getNewInstance from handing one out.
    ''' </summary>
    Public Overridable Function initAssembly() As Boolean
        Return True
    End Function

End Class
