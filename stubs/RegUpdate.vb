' Stand-in for the vendor's registration service (TORTERIO_RegUpdate). It is not the real licence
' check: it always refuses. No key, setting or date makes it answer otherwise.
Namespace TORTERIO.RegUpdate

    Public Class CodeInfo
    End Class

    Namespace Registration
        Public Class Registration
            Public Shared Function TORTERIO_isregistered(ByVal ModuleName As String, ByVal ModuleID As String, ByVal ModuleVersion As String, ByVal ModuleDate As String, _
                                                         ByVal ShowDialog As Boolean, ByVal Silent As Boolean, ByVal Key As String, ByVal Update As Boolean) As Boolean
                Return False
            End Function
        End Class
    End Namespace

End Namespace
