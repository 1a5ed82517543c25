Imports System.ComponentModel
Imports System.Drawing.Design

''' <summary>
''' Attributes, editor and converters for properties shown in a PropertyGrid. The grid sorts
''' categories and display names by their text, so the sorted attributes put (Total - Order) tab
''' characters before it: Order 1 comes first, and the tabs don't show.
''' </summary>
Namespace TORTERIOPropGridTools

    Public Class TORTERIOSortedCategoryAttribute
        Inherits CategoryAttribute

        Public Sub New(ByVal Category As String, ByVal Order As Integer, ByVal Total As Integer)
            MyBase.New(New String(ControlChars.Tab, Total - Order) & Category)
        End Sub
    End Class

    Public Class TORTERIOSortedDisplayName
        Inherits DisplayNameAttribute

        Public Sub New(ByVal DisplayName As String, ByVal Order As Integer, ByVal Total As Integer)
            MyBase.New(New String(ControlChars.Tab, Total - Order) & DisplayName)
        End Sub
    End Class

    Public Class TORTERIOEditorMOBJ
        Inherits UITypeEditor
    End Class

    Public Class TORTERIOTypeConverterMINT32
        Inherits Int32Converter
    End Class

    Public Class TORTERIOTypeConverterMDOUBLE
        Inherits DoubleConverter
    End Class

    Public Class TORTERIOTypeConverterMBOOL
        Inherits BooleanConverter
    End Class

    Public Class TORTERIOTypeConverterMOBJ
        Inherits StringConverter
    End Class

End Namespace
