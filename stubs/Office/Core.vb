' Stand-in for Microsoft Office's shared core types (Microsoft.Office.Core): the host program
' Microsoft Office is not to be had here. Only what the project uses.
Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoFalse = 0
        msoTrue = -1
    End Enum

End Namespace
