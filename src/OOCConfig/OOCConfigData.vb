Namespace OOCConfig

    ''' <summary>
    ''' Configuration of the kernel: the themes it registers at start.
    ''' </summary>
    Public Class OOCConfigData

        ''' <summary>1-based Collection of OOCTheme.</summary>
        Public OOCThemeColl As New Collection

        Public Class OOCTheme
            Public ID As Integer
            Public Name As String
            Public Description As String
            Public Group As String
            Public DefThemeTypeVID As Integer
            Public OOCLayerName As String
            Public SendGeomDrawToThemeID As Integer = -1
            Public DefaultObject As String
            Public DefaultObjectVID As Long
            Public IsGisControlled As Boolean
        End Class

    End Class

End Namespace
