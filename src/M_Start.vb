''' <summary>
''' Start of the program: reads the settings, starts the kernel with its CAD-host and theme-store
''' stand-ins and shows the test window until it is closed.
''' </summary>
Public Module M_Start

    <STAThread>
    Sub Main()
        Dim app As OOCKernel.Application = StartKernel(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOOOC.settings.xml"))
        app.KernelFormShow()
        System.Windows.Forms.Application.Run(System.Windows.Forms.Application.OpenForms(0))
        app.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the kernel on the settings file, connects the stand-ins and loads every theme. The
    ''' theme store folder is relative to the settings file.
    ''' </summary>
    Public Function StartKernel(ByVal SettingsFile As String) As OOCKernel.Application
        Dim settings As XElement = XDocument.Load(SettingsFile).Root
        Dim ext As XElement = settings.Element("Extents")
        Dim extents As Double() = {CDbl(ext.Attribute("MinX")), CDbl(ext.Attribute("MinY")), CDbl(ext.Attribute("MaxX")), CDbl(ext.Attribute("MaxY"))}
        Dim app As New OOCKernel.Application(New OOCConfig.OOCConfigData(settings), extents)
        Dim host As New CadHostStandIn(app)
        Dim store As New OracleStandIn(app, IO.Path.Combine(IO.Path.GetDirectoryName(SettingsFile), settings.Element("ThemeStore").@Folder))
        app.InitializeValues()
        Return app
    End Function

End Module
