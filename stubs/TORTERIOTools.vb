' Stand-in for the maker's tool library TORTERIO.TORTERIOTools (not available here): the messaging
' module writes each message as one line to standard error, the string module splits strings.
Namespace Global.TORTERIO.TORTERIOTools

    Public Module TORTERIOMessaging

        ''' <summary>Message kinds as flags in one byte; 160 and 255 are also cast to it.</summary>
        Public Enum MsgTypes As Byte
            ShortInfo = 1
            OOC = 2
            mt = 4
            iError = 8
            ErrorMsg = 16
            mtError = 32
            Err = 64
            MsgErrInternal = 128
            AllError = 248
            All = 255
        End Enum

        ''' <summary>Ex may be an Exception or the ErrObject of Err.</summary>
        Public Sub MessageAdd2(ByVal Message As String, Optional ByVal Ex As Object = Nothing,
                               Optional ByVal MsgType As MsgTypes = MsgTypes.All, Optional ByVal Flag As Boolean = False,
                               Optional ByVal Tag As Object = Nothing)
            Dim errText As String = ""
            If TypeOf Ex Is Exception Then
                errText = CType(Ex, Exception).Message
            ElseIf TypeOf Ex Is ErrObject AndAlso CType(Ex, ErrObject).Number <> 0 Then
                errText = CType(Ex, ErrObject).Description
            End If
            Dim line As String = "[" & MsgType.ToString & "] " & Message
            If errText <> "" Then line &= ": " & errText
            Console.Error.WriteLine(line.Replace(vbCr, " ").Replace(vbLf, " "))
        End Sub

        Public Sub MessageAdd(ByVal Message As String, ByVal Source As String, ByVal Ex As Exception)
            MessageAdd2(Message & " (" & Source & ")", Ex)
        End Sub

    End Module

    Public Module TORTERIOString

        ''' <summary>The 0-based Part-th piece of Str split at SplitChar, "" when there is none.</summary>
        Public Function TORTERIO_StringPart(ByVal Str As String, ByVal Part As Integer, ByVal SplitChar As String) As String
            If Str Is Nothing Then Return ""
            Dim parts As String() = Str.Split({SplitChar}, StringSplitOptions.None)
            If Part < 0 OrElse Part >= parts.Length Then Return ""
            Return parts(Part)
        End Function

    End Module

End Namespace
