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

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the Theme elements of the settings; a theme without DefaultObject gets Nothing.
        ''' </summary>
        Public Sub New(ByVal Settings As XElement)
            For Each el As XElement In Settings.Element("Themes").Elements("Theme")
                OOCThemeColl.Add(New OOCTheme With {
                    .ID = CInt(el.Attribute("ID")), .Name = el.@Name, .Description = el.@Description, .Group = el.@Group,
                    .DefThemeTypeVID = CInt(el.Attribute("Type")), .OOCLayerName = el.@Layer,
                    .SendGeomDrawToThemeID = CInt(el.Attribute("SendGeomDrawToThemeID")),
                    .DefaultObject = el.@DefaultObject, .DefaultObjectVID = If(el.@DefaultObjectVID, "0"),
                    .IsGisControlled = CBool(el.Attribute("IsGisControlled"))})
            Next
        End Sub

    End Class

End Namespace
