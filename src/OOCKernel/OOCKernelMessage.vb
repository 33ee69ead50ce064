' Gives each message a sequential ID drawn from a counter shared by all instances, plus a free
' text slot that starts empty.
Namespace OOCKernel
    ''' <summary>
    ''' Dummy, da die Message 'von' klasse nicht ben?tigt wird.
    ''' </summary>
    Public Class OOCKernelMessage
        ''' <summary>
        ''' Shared across every instance. It starts at 0, so the first message gets ID 1.
        ''' </summary>
        Private Shared pMsgIDCounter As Long
        Private pID As Long
        Private pTempStr As String

        Public Sub New()
            ' Incremented before copying, so IDs start at 1 and rise by one per construction.
            pMsgIDCounter += 1
            pTempStr = ""
            pID = pMsgIDCounter
        End Sub

        Public ReadOnly Property ID() As Long
            Get
                ' Assigning to the property name sets the value returned.
                ID = Me.pID
            End Get
        End Property

        Public Property TempStr() As String
            Get
                Return pTempStr
            End Get
            Set(ByVal Value As String)
                pTempStr = Value
            End Set
        End Property
    End Class
End Namespace
