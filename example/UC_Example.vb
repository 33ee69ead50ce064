Imports System.Windows.Forms
Imports TORTERIO.OOC

''' <summary>
''' Example host program: places the user control UC_OOCKernel on a form and hands it a kernel
''' started as the program starts it.
''' </summary>
Module UC_Example

    <STAThread>
    Sub Main()
        Dim app As OOCKernel.Application = M_Start.StartKernel(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOOOC.settings.xml"))
        Dim form As New Form With {.Text = "UC_OOCKernel example", .ClientSize = New Drawing.Size(870, 640)}
        Dim uc As New UC_OOCKernel With {.Dock = DockStyle.Fill}
        uc.BaseApp = app
        form.Controls.Add(uc)
        Application.Run(form)
        app.Dispose()
    End Sub

End Module
