' Stand-in for the CAD host (the drawing program that hosts the kernel; not rebuilt here). Its
' handlers write one line per call to standard output; a delete is answered with GeomRemoved, as
' the host does once its entities are erased.
Imports TORTERIO.OOC.OOCKernel
Imports TORTERIO.OOC.OOCKernel.OOCGeom

Public Class CadHostStandIn

    Private ReadOnly pApp As OOCKernel.Application

    Public Sub New(ByVal App As OOCKernel.Application)
        pApp = App
        App.GeomDrawHandlerAdress = AddressOf GeomDraw
        App.GeomDeleteHandlerAdress = AddressOf GeomDelete
        App.GeomHighlightHandlerAdress = AddressOf GeomHighlight
        App.DebugDrawPlineHandlerAdress = AddressOf DebugDrawPline
        App.DebugDrawPointsHandlerAdress = AddressOf DebugDrawPoints
        App.DebugDrawTextHandlerAdress = AddressOf DebugDrawText
        App.KernelStatusMsg = AddressOf StatusMsg
    End Sub

    ''' <summary>"n objects [theme:ExternalID ...]"; points as (x y), objects without theme as -:ID.</summary>
    Private Shared Function Describe(ByVal Objs As TORTERIOArray) As String
        If Objs Is Nothing Then Return "0 objects []"
        Dim items As New List(Of String)
        For Each obj As Object In Objs
            If TypeOf obj Is OOCGeomBase Then
                Dim geom As OOCGeomBase = CType(obj, OOCGeomBase)
                items.Add(If(geom.Theme Is Nothing, "-", geom.Theme.ID.ToString) & ":" & geom.ExternalID)
            ElseIf TypeOf obj Is OOCGeomBaseXYZR Then
                items.Add("(" & CType(obj, OOCGeomBaseXYZR).X & " " & CType(obj, OOCGeomBaseXYZR).Y & ")")
            End If
        Next
        Return Objs.Count & " objects [" & String.Join(" ", items) & "]"
    End Function

    Private Shared Sub Say(ByVal Kind As String, ByVal MsgID As OOCKernelMessage, ByVal Text As String)
        Console.WriteLine(Kind & " msg " & If(MsgID Is Nothing, "-", MsgID.ID.ToString) & ": " & Text)
    End Sub

    Public Sub GeomDraw(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal DrawDispRep As Integer)
        Say("DRAW", MsgID, Describe(GeomObjects) & " rep " & DrawDispRep)
    End Sub

    Public Sub GeomDelete(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray)
        Say("DELETE", MsgID, Describe(GeomObjects))
        Dim themeIDs As New TORTERIOArray
        Dim externalIDs As New TORTERIOArray
        For Each geom As OOCGeomBase In GeomObjects
            themeIDs.Add(geom.Theme.ID)
            externalIDs.Add(geom.ExternalID)
        Next
        If externalIDs.Count > 0 Then pApp.GeomRemoved(MsgID, themeIDs, externalIDs)
    End Sub

    Public Sub GeomHighlight(ByVal MsgID As OOCKernelMessage, ByRef GeomObjects As TORTERIOArray, ByVal GISObjectOnly As Boolean)
        Say("HIGHLIGHT", MsgID, Describe(GeomObjects))
    End Sub

    Public Sub DebugDrawPline(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal ColorInd As Short)
        Say("DEBUGPLINE", MsgID, Describe(GeomObjects) & " colour " & ColorInd)
    End Sub

    Public Sub DebugDrawPoints(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal ColorInd As Short)
        Say("DEBUGPOINTS", MsgID, Describe(GeomObjects) & " colour " & ColorInd)
    End Sub

    Public Sub DebugDrawText(ByVal MsgID As OOCKernelMessage, ByVal GeomObjects As TORTERIOArray, ByVal TextHeight As Double, ByVal ColorInd As Short)
        Say("DEBUGTEXT", MsgID, Describe(GeomObjects) & " height " & TextHeight & " colour " & ColorInd)
    End Sub

    Public Sub StatusMsg(ByVal FunctionName As String, ByVal CurrentElement As Integer, ByVal GesElements As Integer)
        Console.WriteLine("STATUS " & FunctionName & " " & CurrentElement & "/" & GesElements)
    End Sub

End Class
