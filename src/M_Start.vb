''' <summary>
''' Start of the program: shows the test window.
''' </summary>
Module M_Start

    <STAThread>
    Sub Main()
        System.Windows.Forms.Application.Run(New F_Kernel)
    End Sub

End Module
