' Shared constants and a theme-type enum, visible only within this assembly because the module is
' Friend.
Option Strict On
Option Explicit On

Namespace OOCKernel
Friend Module M_Declarations
#Region "Constant declarations"
    Public Const CKP As String = "TORTERIOKey_"

    Public Const AppFormUse As Boolean = True
#End Region

#Region "Enums"
    Public Enum OOCThemeTypes
        ''' <summary>
        ''' An unassigned OOCThemeTypes variable defaults to unknown.
        ''' </summary>
        unknown = 0
        Node = 1
        Arc = 2
        Polygon = 3
    End Enum

#End Region

#Region "Property declaration constants"
    ''' <summary>
    ''' Repeats the CKP text literally, so changing CKP leaves this key unchanged.
    ''' </summary>
    Public Const OOCObjectID_Bez As String = "TORTERIOKey_OOCObjectID"
#End Region

End Module
End Namespace
