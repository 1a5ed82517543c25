' The resources of the project: the images built into the library (see TORTERIO.vbproj).
Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        ''' <summary>
        ''' Blank 24x24 placeholder, the picture of a module function that was given none.
        ''' </summary>
        Friend ReadOnly Property CircleLetter_emtpy_ISHC_24x24() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("CircleLetter_emtpy_ISHC_24x24.png"))
            End Get
        End Property
    End Module
End Namespace
