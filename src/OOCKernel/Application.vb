Imports TORTERIO.OOC.OOCConfig
Imports TORTERIO.TORTERIOTools

Namespace OOCKernel

Partial Public Class Application : Implements IDisposable

#Region "Private Attrbutes und Properties"
    'Kommunikationselemente
    Private pOOCConfigData As OOCConfigData
    Private pIsInitialized As Boolean = False
    '-----------------------------old Attributs--------------------------------------
    Private pThemes As TORTERIO.OOC.OOCKernel.TORTERIOArray
    Private pKernelForm As F_Kernel
    'Variables
    Private pDWGExtents(3) As Double
    'defaults
    Private pGeomAdd_CalcParentEnable As Boolean = True
    Private pGeomDrawEnable As Boolean = True
    Private pGeomModifyEnable As Boolean = True
    Private pDebugDrawEnable As Boolean = False
    Private pMAxBulgeDist As Double = 0.01
    Public GeomTolerance As Double = 0.0001

    Private pMinCircleSegments As Integer = 16
    Private pCurrentRef As Integer
    Private Shared pRefCount As Integer = 0
    Private pConnDocSetFirstID As String = Nothing
    Private pDoSelfCut As Boolean = True
    Private pNEwObjID As Long = 2
    'MsgStuff
    Private pSegmentPolyAngleSpeed As Double = 0.7
    Private pStatusTimerTime As Int32 = 10
    Private pStatusTimerEnabled As Boolean = True
    Private pStatusTimerElapsed As Boolean = False
    Private pDeleteFromKernelActive As Boolean = False

#Region "Properties"
    Public Property SegmentPolyAngleSpeed() As Double
        Get
            Return pSegmentPolyAngleSpeed
        End Get
        Set(ByVal value As Double)
            pSegmentPolyAngleSpeed = value
            ' Negative values become 0.001 and values above 1 become 1. Exactly 0 is kept. For
            ' example -2 gives 0.001, 1.5 gives 1, and 0.4 stays 0.4.
            If pSegmentPolyAngleSpeed < 0 Then
                pSegmentPolyAngleSpeed = 0.001
            ElseIf pSegmentPolyAngleSpeed > 1 Then
                pSegmentPolyAngleSpeed = 1
            End If
        End Set
    End Property

    Public Property DoSelfCut() As Boolean
        Get
            Return pDoSelfCut
        End Get
        Set(ByVal value As Boolean)
            pDoSelfCut = value
        End Set
    End Property

    Public ReadOnly Property Themes() As TORTERIOArray
        Get
            Return pThemes
        End Get
    End Property

    Public Property GeomAdd_CalcParentEnable() As Boolean
        Get
            Return pGeomAdd_CalcParentEnable
        End Get
        Set(ByVal value As Boolean)
            pGeomAdd_CalcParentEnable = value
        End Set
    End Property

    Public Property GeomDrawEnable() As Boolean
        Get
            Return pGeomDrawEnable
        End Get
        Set(ByVal value As Boolean)
            pGeomDrawEnable = value
        End Set
    End Property
    Public Property GeomModifyEnable() As Boolean
        Get
            Return pGeomModifyEnable
        End Get
        Set(ByVal value As Boolean)
            pGeomModifyEnable = value
        End Set
    End Property
    Public Property DebugDrawEnable() As Boolean
        Get
            Return pDebugDrawEnable
        End Get
        Set(ByVal value As Boolean)
            pDebugDrawEnable = value
        End Set
    End Property

    Public Property MaxBulgeDist() As Double
        Get
            Return pMAxBulgeDist
        End Get
        Set(ByVal value As Double)
            pMAxBulgeDist = value
        End Set
    End Property

    Public Property MinCircleSegments() As Integer
        Get
            Return pMinCircleSegments
        End Get
        Set(ByVal value As Integer)
            pMinCircleSegments = value
        End Set
    End Property
    Public Property StatusTimerTime() As Int32
        Get
            Return pStatusTimerTime
        End Get
        Set(ByVal value As Int32)
            pStatusTimerTime = value
        End Set
    End Property
    Public Property StatusTimerEnabled As Boolean
        Get
            Return pStatusTimerEnabled
        End Get
        Set(ByVal value As Boolean)
            pStatusTimerEnabled = value
        End Set
    End Property
#End Region

#End Region

#Region "Constructor and Destructor"

    Public Sub New(ByRef OOCConfigData As OOCConfigData, ByVal AcadDrawingextents As Double())

        ' A failure here is only logged. The instance still gets a reference number and may be
        ' left without themes.
        Try
            pOOCConfigData = OOCConfigData
            ' The caller's array reference is stored, so later changes the caller makes to that
            ' array are seen here.
            pDWGExtents = AcadDrawingextents
            pThemes = New TORTERIOArray
            pThemes.TreeToBuild = False
            ' MABaseApp is the global instance the math module works on. The last constructed
            ' kernel holds it until Activate or a draw call sets it again.
            MABaseApp = Me ' from Math Module!
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error Creating the Kernel!")
        End Try

        ' pRefCount is shared and only counts up, so each instance gets a distinct number starting
        ' at 1.
        pRefCount += 1
        pCurrentRef = pRefCount

    End Sub

    ''' <summary>
    ''' Initialize an AcadApplication
    ''' since other Appllications, Socnoco etc, have been started
    ''' we must reset all references.
    ''' We say do it from VBa
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Activate()

        'set GlobalMathObject 
        'actionsource: creation from OOCUserINterface
        MABaseApp = Me

    End Sub

    ''' <summary>
    ''' destructor. delete everything and remove references
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements System.IDisposable.Dispose

        'delete all Geoms
        On Error Resume Next

        ' Errors are skipped so one failing theme does not stop the others. A second call finds
        ' pThemes Nothing, and those errors are skipped the same way.
        Dim itm As cOOCTheme
        For Each itm In pThemes
            itm.GeomObjects.Dispose()
        Next

        'delete themes
        pThemes.Dispose()
        pThemes = Nothing

        ' Err.Number holds the last error raised since Resume Next was set, so a failure anywhere
        ' above logs the error message.
        If Err.Number = 0 Then
            TORTERIOMessaging.MessageAdd2("Kernel.dispose was sucessfull.")
        Else
            TORTERIOMessaging.MessageAdd2("Error in Kernel.dispose.")
        End If
        On Error GoTo 0
    End Sub
#End Region 'temp für test und api

    ''' <summary>
    ''' initializes the themes from the config data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InitializeValues() As Boolean
        'startwerte initialisierung
        'wird von der gis pallete gesteuert aufrufbar um daten neu aus der datenbank zu laden
        'fügt theme hinzu und importiert diese auch nach kernel bzw. lädt seine geometrien

        'add themes to kernel from config data
        InitThemes()

        ' Always True. Failures in InitThemes are only logged.
        Return True

    End Function
    Public ReadOnly Property IsInitialized As Boolean
        Get
            Return pIsInitialized
        End Get
    End Property


    ''' <summary>
    ''' add standard ooc themes to App kernel 
    ''' the UI alos adds the themes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitThemes()


        Try
            If Not pOOCConfigData Is Nothing Then
                ' OOCThemeColl is read from 1 to Count, as a one-based Collection.
                For i As Long = 1 To pOOCConfigData.OOCThemeColl.Count

                    Dim part_tmpoutcol As Collection = Nothing

                    Dim tttheme As OOCConfigData.OOCTheme
                    tttheme = pOOCConfigData.OOCThemeColl.Item(i)

                    ' A theme without a default object gets Nothing as StandardAttributeCol.
                    ' Otherwise one attribute with the default object ID is stored under the key
                    ' TORTERIOKey_OOCObjectID.
                    If Not tttheme.DefaultObject Is Nothing Then 'nth connections has no default obj.
                        part_tmpoutcol = New Collection
                        Dim newattr As New TORTERIOAttribute("OOCObjectID", tttheme.DefaultObjectVID.ToString)
                        part_tmpoutcol.Add(newattr, "TORTERIOKey_OOCObjectID")
                    End If

                    ' The layer name is passed as Options. The result of ThemeAdd is not checked
                    ' here, so a duplicate ID is only logged there and the loop goes on.
                    ThemeAdd(New OOCKernelMessage, tttheme.ID, tttheme.Name, tttheme.Description, tttheme.Group, tttheme.DefThemeTypeVID, pDWGExtents,
                             tttheme.OOCLayerName, tttheme.SendGeomDrawToThemeID, part_tmpoutcol, tttheme.IsGisControlled)
                    eventstarter_OracleLoadTheme(TORTERIOArray.Theme_GetByID(pThemes, tttheme.ID))

                    'attributeCollectio could be moved to theme later ... or even better to geom 'just keep them in config data

                    part_tmpoutcol = Nothing
                Next
            Else
                TORTERIOMessaging.MessageAdd2("pOOCConfigData ist Nothing")
            End If
            ' This is set even when pOOCConfigData is Nothing. It stays False only if an exception
            ' left the loop.
            pIsInitialized = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("An Error occured while adding Theme", Err, TORTERIOMessaging.MsgTypes.Err)
        End Try

    End Sub

#Region " *************  Anbindung ********************* "

#Region "Eventhandleradressen"

    Private pEventGeomChangedIDtoOr As DelegateGeomChangedIDtoOr
    Private pEventGeomDraw As DelegateGeomDrawObjects
    Private pEventGeomdelete As DelegateGeomDeleteObjects
    Private pEventGeomHighlight As DelegateObjectsGis
    Private pEventDebugDrawPline As DelegateDebugDrawPline
    Private pEventDebugDrawPoints As DelegateDebugDrawPoints
    Private pEventDebugDrawText As DelegateDebugDrawText
    Private pEventOracleLoadTheme As DelegateOracleLoadTheme
    Private pEventOracleSaveTheme As DelegateOracleSaveTheme
    Private pEventKernelStatusMsg As DelegateKernelStatusMsg

    Public Property OracleSaveThemeHandlerAdress() As DelegateOracleSaveTheme
        Get
            Return pEventOracleSaveTheme
        End Get
        Set(ByVal value As DelegateOracleSaveTheme)
            pEventOracleSaveTheme = value
        End Set
    End Property
    Public Property OracleLoadThemeHandlerAdress() As DelegateOracleLoadTheme
        Get
            Return pEventOracleLoadTheme
        End Get
        Set(ByVal value As DelegateOracleLoadTheme)
            pEventOracleLoadTheme = value
        End Set
    End Property

    Public Property OracleGeomChangedIDAdress() As DelegateGeomChangedIDtoOr
        Get
            Return pEventGeomChangedIDtoOr
        End Get
        Set(ByVal value As DelegateGeomChangedIDtoOr)
            pEventGeomChangedIDtoOr = value
        End Set
    End Property

    Public Property GeomDrawHandlerAdress() As DelegateGeomDrawObjects
        Get
            Return pEventGeomDraw
        End Get
        Set(ByVal value As DelegateGeomDrawObjects)
            pEventGeomDraw = value
        End Set
    End Property

    Public Property GeomDeleteHandlerAdress() As DelegateGeomDeleteObjects
        Get
            Return pEventGeomdelete
        End Get
        Set(ByVal value As DelegateGeomDeleteObjects)
            pEventGeomdelete = value
        End Set
    End Property

    Public Property GeomHighlightHandlerAdress() As DelegateObjectsGis
        Get
            Return pEventGeomHighlight
        End Get
        Set(ByVal value As DelegateObjectsGis)
            pEventGeomHighlight = value
        End Set
    End Property

    Public Property DebugDrawPlineHandlerAdress() As DelegateDebugDrawPline
        Get
            Return pEventDebugDrawPline
        End Get
        Set(ByVal value As DelegateDebugDrawPline)
            pEventDebugDrawPline = value
        End Set
    End Property

    Public Property DebugDrawPointsHandlerAdress() As DelegateDebugDrawPoints
        Get
            Return pEventDebugDrawPoints
        End Get
        Set(ByVal value As DelegateDebugDrawPoints)
            pEventDebugDrawPoints = value
        End Set
    End Property

    Public Property DebugDrawTextHandlerAdress() As DelegateDebugDrawText
        Get
            Return pEventDebugDrawText
        End Get
        Set(ByVal value As DelegateDebugDrawText)
            pEventDebugDrawText = value
        End Set
    End Property
    ''' <summary>
    ''' EventHandler for Statuschange 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property KernelStatusMsg() As DelegateKernelStatusMsg
        Get
            Return pEventKernelStatusMsg
        End Get
        Set(ByVal value As DelegateKernelStatusMsg)
            pEventKernelStatusMsg = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Shared between draw calls. It is Nothing after each send and is created again on first use.
    ''' </summary>
    Private tBufferedDrawObjects As TORTERIOArray
    Private pOrElements As TORTERIOArray
    Public pOrTheme As cOOCTheme
    Private tthemeBackAr As Collection


    ''' <summary>
    ''' Event to redraw the geometry 
    ''' Bubblesort to put together al geoms in close range
    ''' </summary>
    ''' <param name="MsgID">the message id to send</param>
    ''' <param name="GeomObject">the geom to draw</param>
    ''' <param name="DrawDispRep">The Representation that is to be drawn</param>
    ''' <remarks></remarks>
    Public Sub EventStarter_GeomDraw(ByVal MsgID As OOCKernelMessage, ByVal GeomObject As OOCGeom.OOCGeomBase,
                                     Optional ByVal DrawDispRep As Integer = 1, Optional ByVal doBuffer As Boolean = False)
        ' The global instance is set before anything else, so math-module code reached while
        ' drawing works on this kernel.
        MABaseApp = Me 'set to current app instance (for other methods in math module)
        On Error Resume Next

        Dim tTmpArr As New TORTERIOArray
        Dim tMsgId As OOCKernelMessage
        ' A Nothing MsgID is replaced by a new message, so the handler never receives Nothing as
        ' the message.
        If MsgID Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = MsgID
        tTmpArr.Add(GeomObject)
        EventStarter_GeomDraw(tMsgId, tTmpArr, DrawDispRep, doBuffer)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Event to redraw the geometry 
    ''' Bubblesort to put together al geoms in close range
    ''' </summary>
    ''' <param name="MsgID">the message id to send</param>
    ''' <param name="GeomObject">the geoms to draw</param>
    ''' <param name="DrawDispRep">The Representation that is to be drawn</param>
    ''' <remarks></remarks>
    Public Sub EventStarter_GeomDraw(ByVal MsgID As OOCKernelMessage, ByVal GeomObject As TORTERIOArray,
                                     Optional ByVal DrawDispRep As Integer = 1, Optional ByVal doBuffer As Boolean = False)
        ' Resume Next lets a failing geom or lookup pass without stopping the draw. Such failures
        ' are not logged here.
        On Error Resume Next
        'find all Objects in area of geom-described by extends
        'put them together into a TORTERIOArray
        'call Eventstarter_GeomDraw(MsgID, TORTERIOArrayliste, DrawDispRep, doBuffer)


        Dim tMsgId As OOCKernelMessage
        If MsgID Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = MsgID

        If Not pEventGeomDraw Is Nothing Then
            If pGeomDrawEnable = True Then
                If (Not GeomObject Is Nothing) AndAlso (GeomObject.Count > 0) Then
                    For i = 0 To GeomObject.Count - 1
                        Dim tmpGeom As OOCGeom.OOCGeomBase = TryCast(GeomObject(i), OOCGeom.OOCGeomBase)
                        Dim tmpTheme As cOOCTheme
                        'wird ureigenes geom gezeichnet, dann hier unbedingt prüfen ob die bursche wirklich vertizes haben
                        'sonst macht ja find ojbsbyline krachen....
                        If Not tmpGeom Is Nothing AndAlso Not tmpGeom.Vertizes Is Nothing AndAlso tmpGeom.Theme.SendGeomDrawToThemeID <> -1 Then
                            ' Only geoms with vertices and a SendGeomDrawToThemeID other than -1
                            ' get here. With -1 no neighbours are collected, but the geom itself
                            ' is still drawn below.
                            Dim tmpVertex As OOCKernel.OOCGeom.OOCGeomBaseXYZR = Nothing
                            ' Area themes collect every geom of the target theme that crosses the
                            ' window given by the first two Extents entries. Other theme types
                            ' collect by a single point instead.
                            If tmpGeom.Theme.Type = OOCThemeTypes.Polygon Then
                                tmpTheme = TORTERIOArray.Theme_GetByID(pThemes, tmpGeom.Theme.SendGeomDrawToThemeID)

                                If Not tmpTheme Is Nothing Then
                                    If (Not tmpTheme.GeomObjects Is Nothing) AndAlso (tmpTheme.GeomObjects.Count > 0) Then
                                        Dim tmpelemarr As TORTERIOArray
                                        tmpelemarr = tmpTheme.GeomObjects.GetObjsByCrossingWindow(DirectCast(tmpGeom.Extents.Item(0), OOCGeom.OOCGeomBaseXYZR), DirectCast(tmpGeom.Extents.Item(1), OOCGeom.OOCGeomBaseXYZR))
                                        If (Not tmpelemarr Is Nothing) AndAlso (tmpelemarr.Count > 0) Then
                                            If tBufferedDrawObjects Is Nothing Then tBufferedDrawObjects = New TORTERIOArray
                                            TORTERIOArray.ArrayAdd(tBufferedDrawObjects, tmpelemarr)
                                        End If
                                    End If
                                End If
                            Else
                                ' The point is the second vertex when there are two or more,
                                ' otherwise the first. With an empty vertex list the Item call
                                ' fails, the error is skipped and tmpVertex stays Nothing, so no
                                ' neighbours are collected.
                                If tmpGeom.Vertizes.Count > 1 Then
                                    tmpVertex = DirectCast(tmpGeom.Vertizes.Item(1), OOCGeom.OOCGeomBaseXYZR)
                                Else
                                    tmpVertex = DirectCast(tmpGeom.Vertizes.Item(0), OOCGeom.OOCGeomBaseXYZR)
                                End If
                                If Not tmpVertex Is Nothing Then
                                    tmpTheme = TORTERIOArray.Theme_GetByID(pThemes, tmpGeom.Theme.SendGeomDrawToThemeID)
                                    If Not tmpTheme Is Nothing Then
                                        Dim tmpelemarr As TORTERIOArray
                                        tmpelemarr = pThemes.GetElementsByPoint(tmpTheme, tmpVertex)
                                        If (Not tmpelemarr Is Nothing) AndAlso (tmpelemarr.Count > 0) Then
                                            If tBufferedDrawObjects Is Nothing Then tBufferedDrawObjects = New TORTERIOArray
                                            TORTERIOArray.ArrayAdd(tBufferedDrawObjects, tmpelemarr)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If

                If doBuffer = False Then ' Then bufferedobjectsdraw to avoid flickering of selected obj in UI

                    ' The buffer may already hold neighbours from earlier buffered calls and from
                    ' the loop above. All of them go out with GeomObject in one handler call. The
                    ' buffer is then left Nothing, and the next call creates it again on first
                    ' use.
                    If tBufferedDrawObjects Is Nothing Then tBufferedDrawObjects = New TORTERIOArray
                    TORTERIOArray.ArrayAdd(tBufferedDrawObjects, GeomObject)

                    pEventGeomDraw.Invoke(tMsgId, tBufferedDrawObjects, DrawDispRep)
                    tBufferedDrawObjects = New TORTERIOArray
                    tBufferedDrawObjects = Nothing
                Else
                    ' With doBuffer set, nothing is drawn here. The passed geoms and their
                    ' collected neighbours stay in tBufferedDrawObjects until
                    ' Eventstarter_DrawBufferedGeoms sends them, so the UI does not redraw the
                    ' selection on every step.
                    If tBufferedDrawObjects Is Nothing Then tBufferedDrawObjects = New TORTERIOArray
                    TORTERIOArray.ArrayAdd(tBufferedDrawObjects, GeomObject)
                    ' Each passed geom is looked up by ExternalID and one matching entry is
                    ' removed. The passed object is then appended again, so the passed geoms end
                    ' up at the end of the buffer in input order.
                    For i = 0 To GeomObject.Count - 1
                        If tBufferedDrawObjects.Geom_GetByExternalID(DirectCast(GeomObject(i), OOCGeom.OOCGeomBase).ExternalID) IsNot Nothing Then
                            tBufferedDrawObjects.Remove(tBufferedDrawObjects.Geom_GetByExternalID(DirectCast(GeomObject(i), OOCGeom.OOCGeomBase).ExternalID))

                        End If
                        tBufferedDrawObjects.Add(GeomObject(i)) 'allways add the changed one
                    Next
                End If
            Else
                ' With drawing disabled the geoms are marked as neither new nor changed, as if
                ' they had been drawn. The buffer is left as it is.
                For Each tmpgeom As OOCGeom.OOCGeomBase In GeomObject
                    tmpgeom.IsNew = False
                    tmpgeom.IsChanged = False
                Next
            End If
        Else
            ' Without a draw handler only a message is logged. Geoms keep their IsNew and
            ' IsChanged flags and the buffer is unchanged.
            TORTERIOMessaging.MessageAdd2("No Eventhandleraddress for pGeomDrawHandlerAdress defined!")
        End If
        On Error GoTo 0
    End Sub

    Public Sub Eventstarter_DrawBufferedGeoms(ByVal msgid As OOCKernelMessage, Optional ByVal drawdisprep As Integer = 1)
        'fired from Geomupdate
        Dim tMsgId As OOCKernelMessage
        If msgid Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = msgid
        'restore atts from "bubbleSort" ... whatevere this will cause ;-)
        If (Not tBufferedDrawObjects Is Nothing AndAlso tBufferedDrawObjects.Count > 0) AndAlso (Not tthemeBackAr Is Nothing AndAlso tthemeBackAr.Count > 0) Then
            RestoreAtts()
        End If
        ' The buffer is cleared only after it has been sent. Without a handler, or with drawing
        ' disabled, it is kept for a later call. If nothing was buffered the handler receives
        ' Nothing. Exceptions from the handler are not caught in this method.
        If Not pEventGeomDraw Is Nothing Then
            If pGeomDrawEnable = True Then
                pEventGeomDraw.Invoke(tMsgId, tBufferedDrawObjects, drawdisprep)
                tBufferedDrawObjects = New TORTERIOArray
                tBufferedDrawObjects = Nothing

            End If
        End If
    End Sub

    ''' <summary>
    ''' Event to erase the geometry in geom-lay.
    ''' </summary>
    ''' <param name="MsgID">the message id to send</param>
    ''' <param name="GeomObjects">the geoms to erase</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_GeomDelete(ByRef MsgID As OOCKernelMessage, ByRef GeomObjects As TORTERIOArray)

        On Error Resume Next
        Dim tMsgId As OOCKernelMessage
        Dim tmpTorterioAr As New TORTERIOArray
        If MsgID Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = MsgID


        Dim i As Integer
        For i = 0 To GeomObjects.Count - 1
            'BUGFIX 440
            'geoms that where not part of their original theme were stored in tbufferedDrawobjetcs
            'if are deleted then, they lay around on the screen
            '-> remove from tbufferedDrawobjjects

            'geometen die im bild mit geom_create gezeichnet wurden und später ins add objekt wandern 
            'werden auch als "neu" detektiert wenn sie nach begründen dung des geomobjectes gelöscht werden
            'das bedeutet sie dürfen ewig nicht gelöscht werden wenn sie neu erzeugt wurden! es darf also hier keine geom
            'in die remove zum anwendungsprogramm schicken die neu sind, also noch garnicht schestanden haben 
            If (Not tBufferedDrawObjects Is Nothing) AndAlso (tBufferedDrawObjects.Count > 0) _
                AndAlso (Not tBufferedDrawObjects.Geom_GetByExternalID(DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase).ExternalID) Is Nothing) Then
                ' A buffered geom is dropped from the buffer so it is not redrawn after it is
                ' deleted. A new geom never existed in the host, so it is not sent to the delete
                ' handler. It is removed from its theme here instead, because no delete event will
                ' come back for it.
                tBufferedDrawObjects.Remove(tBufferedDrawObjects.Geom_GetByExternalID(DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase).ExternalID))
                ' deletet from kernerls buffered drawliste
                'remove form all (buffered obj are allwayts all objects --> i=0 always
                'if geom nicht new, dann erst zum anwendungsprogramm senden
                'wieso ist er sicher , dass neu == nicht in der gisdatenbank ist : oracledbid = -1
                If Not DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase).IsNew Then
                    tmpTorterioAr.Add(GeomObjects(i))
                Else 'neue obj sofort aus theme entfernen da ja kein event loeschen erzeugt 
                    DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase).Theme.GeomObjects.GeomObject_Remove(MsgID, DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase).Theme.GeomObjects, DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase))
                End If
                '3D add check for objects never added to any theme but stored in AddtoTheme
            ElseIf DirectCast(GeomObjects(i), OOCGeom.OOCGeomBase).Theme.ID >= 0 Then 'geom not yet opharned to a theme --> not pallete raising event
                tmpTorterioAr.Add(GeomObjects(i))
            End If

        Next

        If (Not pEventGeomdelete Is Nothing) Then
            ' pDeleteFromKernelActive is True only while the host handles the delete. Under Resume
            ' Next it is reset even when the handler throws.
            pDeleteFromKernelActive = True
            pEventGeomdelete.Invoke(tMsgId, tmpTorterioAr)
            pDeleteFromKernelActive = False
        Else
            TORTERIOMessaging.MessageAdd2("Eventhandler for Event pEventGeomDelete not set!", , TORTERIOMessaging.MsgTypes.Err)
        End If
        ' Err still holds the last error raised anywhere in this method, so one message covers
        ' every failed item.
        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Error in Sub EventStarter_GeomDelete!", , TORTERIOMessaging.MsgTypes.Err)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Event to erase the geometries in gis-lay.
    ''' </summary>
    ''' <param name="MsgID">the message id to send</param>
    ''' <param name="GeomObject">the geom to erase</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_GeomDelete(ByVal MsgID As OOCKernelMessage, ByVal GeomObject As OOCGeom.OOCGeomBase)

        On Error Resume Next
        Dim tTmpArr As New TORTERIOArray
        Dim tMsgId As OOCKernelMessage
        If MsgID Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = MsgID
        ' Wraps the single geom so it takes the same buffered and new-geom rules as a list.
        tTmpArr.Add(GeomObject)
        EventStarter_GeomDelete(tMsgId, tTmpArr)

        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Error in Sub EventStarter_GeomDelete!", , TORTERIOMessaging.MsgTypes.Err)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Event to Highlight Geometriesin gis-lay.
    ''' </summary>
    ''' <param name="MsgID">the message id to send</param>
    ''' <param name="GeomObjects">the geoms to highlight</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_GeomHighlight(ByRef MsgID As OOCKernelMessage, ByRef GeomObjects As TORTERIOArray)

        Dim tMsgId As OOCKernelMessage
        On Error Resume Next
        If MsgID Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = MsgID
        If (Not pEventGeomHighlight Is Nothing) Then

            pEventGeomHighlight.Invoke(tMsgId, GeomObjects, False)
        Else
            TORTERIOMessaging.MessageAdd2("Eventhandler for Event pEventGeomHighlight not set!", , TORTERIOMessaging.MsgTypes.Err)
        End If

        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Error in Sub EventStarter_GeomHighlight!", , TORTERIOMessaging.MsgTypes.Err)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Event to Highlight Geometery in gis-lay.
    ''' </summary>
    ''' <param name="MsgID">the message id to send</param>
    ''' <param name="GeomObject">the geom to highlight</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_GeomHighlight(ByRef MsgID As OOCKernelMessage, ByRef GeomObject As Object)

        On Error Resume Next
        Dim tTmpArr As New TORTERIOArray
        Dim tMsgId As OOCKernelMessage
        If MsgID Is Nothing Then tMsgId = New OOCKernelMessage Else tMsgId = MsgID
        tTmpArr.Add(GeomObject)
        If Not pEventGeomHighlight Is Nothing Then
            pEventGeomHighlight.Invoke(tMsgId, tTmpArr, False)
        Else
            TORTERIOMessaging.MessageAdd2("Eventhandler for Event pEventGeomHighlight not set!", , TORTERIOMessaging.MsgTypes.Err)
        End If

        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Error in Sub EventStarter_GeomHighlight!", , TORTERIOMessaging.MsgTypes.Err)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Event to draw Testpoint in gis-lay.
    ''' </summary>
    ''' <param name="tPoint">the Testpoint to draw</param>
    ''' <param name="AcadColorIndex">the acad color index to use for the testpoint</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_GeomDrawTest(ByRef tPoint As OOCGeom.OOCGeomBaseXYZR, ByRef AcadColorIndex As Integer)

        On Error Resume Next
        Dim tTmpArr As New TORTERIOArray

        ' The point is added twice so it forms a two-vertex geom of zero length, which can be
        ' drawn as a line.
        tTmpArr.Add(tPoint)
        tTmpArr.Add(tPoint)
        EventStarter_GeomDrawTest(tTmpArr, AcadColorIndex, False)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Event to draw Test Vertizes in gis-lay.
    ''' </summary>
    ''' <param name="tVertizes">the Vertizes to draw</param>
    ''' <param name="AcadColorIndex">the acad color index to use for the testpoint</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_GeomDrawTest(ByRef tVertizes As TORTERIOArray, ByRef AcadColorIndex As Integer, Optional ByVal Pointed As Boolean = False)
        On Error Resume Next
        Dim testTheme As cOOCTheme
        ' Each point goes back through the single-point overload, which calls this one with
        ' Pointed False, so the recursion is only one level deep.
        If Pointed = True Then
            For Each tmppoint As OOCGeom.OOCGeomBaseXYZR In tVertizes
                EventStarter_GeomDrawTest(tmppoint, AcadColorIndex)
            Next
        Else
            ' The test geom goes through the normal draw path with theme 11. It therefore depends
            ' on GeomDrawEnable rather than DebugDrawEnable. If there is no theme 11, the arc gets
            ' Nothing as its theme.
            testTheme = pThemes.Theme_GetByID(11)
            Dim newArc As New OOCGeom.OOCGeomArc(testTheme, -1, tVertizes, Nothing)
            EventStarter_GeomDraw(Nothing, newArc)

        End If

        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Event to draw Test Vertizes in gis-lay.
    ''' </summary>
    ''' <param name="vertizeArs">the Vertizes to draw</param>
    ''' <remarks></remarks>
    Public Sub Eventstarter_DebugDrawPolyAr(ByVal vertizeArs As TORTERIOArray, Optional ByVal colorInd As Short = 6)
        If Not pDebugDrawEnable Then Exit Sub
        Dim tGeomAr As New TORTERIOArray
        For Each tmpArr As TORTERIOArray In vertizeArs
            ' Uses the counter of the instance in MABaseApp, which need not be Me. Each geom gets
            ' a negative ID and is marked new.
            Dim tmpGeom As New OOCKernel.OOCGeom.OOCGeomPoly(Nothing, -MABaseApp.GetNewObjID, tmpArr, Nothing, 0)
            tmpGeom.IsNew = True
            tGeomAr.Add(tmpGeom)
        Next
        ' The handler is not checked for Nothing. With DebugDrawEnable set, pEventDebugDrawPline
        ' must be registered.
        pEventDebugDrawPline.Invoke(Nothing, tGeomAr, colorInd)
    End Sub


    ''' <summary>
    ''' Event to draw lines
    ''' </summary>
    ''' <param name="StPnts">the start points to draw </param>
    ''' <param name="EndPoints">the end points to draw </param>
    ''' <remarks></remarks>
    Public Sub Eventstarter_DebugDrawIslandLines(ByVal StPnts As TORTERIOArray, ByVal EndPoints As TORTERIOArray, Optional ByVal colorInd As Short = 6)
        If Not pDebugDrawEnable Then Exit Sub
        Dim tTmpArr As New TORTERIOArray

        ' Pairs are matched by index, so EndPoints needs at least as many items as StPnts.
        For i As Integer = 0 To StPnts.Count - 1
            Dim twertarr As New TORTERIOArray
            twertarr.Add(StPnts(i))
            twertarr.Add(EndPoints(i))

            Dim tArc As New OOCKernel.OOCGeom.OOCGeomArc(Nothing, -MABaseApp.GetNewObjID, twertarr, Nothing)
            tArc.IsNew = True
            tTmpArr.Add(tArc)
        Next
        pEventDebugDrawPline.Invoke(Nothing, tTmpArr, colorInd)

    End Sub

    ''' <summary>
    ''' Event to draw Test Vertizes in gis-lay.
    ''' </summary>
    ''' <param name="vertizes">the Vertizes to draw</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_DebugDrawPoly(ByVal vertizes As TORTERIOArray, Optional ByVal colorInd As Short = 6)


        Dim tTmpArr As New TORTERIOArray
        Dim tmpGeom As New OOCGeom.OOCGeomArc(Nothing, 0, vertizes, Nothing)

        ' Only the upper bound is capped. 300 becomes 255, and negative values pass through
        ' unchanged.
        If colorInd > 255 Then colorInd = 255
        tTmpArr.Add(tmpGeom)
        If pDebugDrawEnable Then
            pEventDebugDrawPline.Invoke(Nothing, tTmpArr, colorInd)
        End If

    End Sub

    ''' <summary>
    ''' Event to draw debug poly
    ''' </summary>
    ''' <param name="P1">the start Point </param>
    ''' <param name="P2">the end Point </param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_DebugDrawPoly(ByVal P1 As OOCGeom.OOCGeomBaseXYZR, ByVal P2 As OOCGeom.OOCGeomBaseXYZR, Optional ByVal ColorInd As Short = 6)

        Dim twertarr As New TORTERIOArray
        twertarr.Add(P1)
        twertarr.Add(P2)
        EventStarter_DebugDrawPoly(twertarr, ColorInd)

    End Sub

    ''' <summary>
    ''' Event to draw debug points
    ''' </summary>
    ''' <param name="vertizes">the Vertizes to draw</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_DebugDrawPoints(ByVal vertizes As TORTERIOArray, Optional ByVal ColorInd As Short = 6)
        On Error Resume Next

        ' Errors, including a missing handler, are logged instead of raised.
        If DebugDrawEnable Then
            pEventDebugDrawPoints.Invoke(Nothing, vertizes, ColorInd)
        End If

        If Err.Number <> 0 Then
            TORTERIOMessaging.MessageAdd2("Error sending Debug-Points to UI", Err)
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Event to draw Test Point in gis-lay.
    ''' </summary>
    ''' <param name="tPnt">the points to draw</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_DebugDrawPoints(ByVal tPnt As OOCGeom.OOCGeomBaseXYZR, Optional ByVal ColorInd As Short = 6)

        Dim twertarr As New TORTERIOArray
        twertarr.Add(tPnt)
        EventStarter_DebugDrawPoints(twertarr, ColorInd)

    End Sub
    ''' <summary>
    ''' Event to draw Test Point in gis-lay.
    ''' </summary>
    ''' <param name="tPnt1">LineStartpoint</param>
    ''' <param name="tPnt2">LineEndpoint</param>
    ''' <remarks></remarks>
    Friend Sub EventStarter_DebugDrawLine(ByVal tPnt1 As OOCGeom.OOCGeomBaseXYZR, ByVal tPnt2 As OOCGeom.OOCGeomBaseXYZR, Optional ByVal ColorInd As Short = 6)

        Dim twertarr As New TORTERIOArray
        twertarr.Add(tPnt1)
        twertarr.Add(tPnt2)
        EventStarter_DebugDrawPoly(twertarr, ColorInd)

    End Sub


    Friend Sub eventstarter_OracleLoadTheme(tTheme As cOOCTheme)

        ' Unlike the draw and delete events, a missing handler here is skipped without a message.
        If Not pEventOracleLoadTheme Is Nothing Then
            pEventOracleLoadTheme.Invoke(tTheme)
        End If

    End Sub


    Friend Sub EventStarter_OracleSaveTheme(ByVal Theme As cOOCTheme)
        ' A missing handler is skipped without a message.
        If Not pEventOracleSaveTheme Is Nothing Then
            pEventOracleSaveTheme.Invoke(Theme)
        End If
    End Sub
    Friend Sub Eventstarter_GeomChangedIDtoOr(ByVal oldID As Long, ByVal NewID As Long)

        ' A missing handler is skipped without a message.
        If Not pEventGeomChangedIDtoOr Is Nothing Then
            pEventGeomChangedIDtoOr.Invoke(oldID, NewID)
        End If

    End Sub

    Friend Sub Eventstarter_KernelStatusMsg(ByVal functionName As String, ByVal CurElem As Int32, Optional ByVal GesElCnt As Int32 = -1)
        Try
            ' Only StatusTimerEnabled gates this; pStatusTimerElapsed is not checked. GesElCnt is
            ' -1 when the caller gives no total. Handler exceptions are logged, not raised.
            If Me.pStatusTimerEnabled Then
                If Not pEventKernelStatusMsg Is Nothing Then
                    pEventKernelStatusMsg.Invoke(functionName, CurElem, GesElCnt)
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error raising KernelStatusEvent.", ex, TORTERIOMessaging.MsgTypes.Err)
        End Try

    End Sub

#End Region

    Private Sub TimerElapsed(ByVal sender As Object, ByVal e As EventArgs)
        ' This only sets the flag to True; nothing in this method clears it.
        pStatusTimerElapsed = True
    End Sub
#Region "Function"
#Region "private Functions"

    'Liefert eine neue InternalGeomID 
    Public Function GetNewObjID() As Long
        ' The counter starts at 2, so the first ID returned is 3, then 4, and so on. It belongs to
        ' this instance and is not shared. Debug geoms use the negated value, for example -3.
        pNEwObjID += 1
        Return pNEwObjID
    End Function

#End Region
    ''' <summary>
    ''' Adda a theme to pthemes key=ID
    ''' </summary>
    ''' <param name="MsgID">msgid</param>
    ''' <param name="ID">the id</param>
    ''' <param name="Name">name</param>
    ''' <param name="Description">description</param>
    ''' <param name="Group">group</param>
    ''' <param name="Type">themetype</param>
    ''' <param name="Options">options</param>
    ''' <returns>0 or error</returns>
    ''' <remarks></remarks>
    Public Function ThemeAdd(MsgID As OOCKernelMessage, ID As Integer, Name As String, Description As String, Group As String, Type As Integer, GeomExtents As Double(),
                             ByRef Options As Object, SendGeomDrawToThemeID As Integer, StandardAttributeCol As Collection, Optional ByVal IsGisControlled As Boolean = True) As Integer

        Dim tmpTheme As cOOCTheme
        Dim mTeErr As Integer = 0
        On Error Resume Next

        ' Theme IDs are unique. An existing ID returns -1 and the theme already in the list is
        ' kept.
        tmpTheme = TORTERIOArray.Theme_GetByID(pThemes, ID)

        'test if theme allready in List
        If tmpTheme IsNot Nothing Then
            mTeErr = -1
            TORTERIOMessaging.MessageAdd2("Theme " & Name & " allready in List!")
        Else
            ' Clears any error from the lookup, so the check below only sees errors from creating
            ' the theme.
            Err.Clear()

            tmpTheme = New cOOCTheme(ID, Name, Description, Group, Type, GeomExtents, Options, SendGeomDrawToThemeID, StandardAttributeCol, IsGisControlled)

            If Not tmpTheme Is Nothing AndAlso Err.Number = 0 Then
                TORTERIOArray.Theme_Add(pThemes, tmpTheme)
                ' The result is Err.Number from Theme_Add, which is 0 on success.
                mTeErr = Err.Number
            End If
            tmpTheme = Nothing
        End If
        ThemeAdd = mTeErr
        On Error GoTo 0

    End Function


#End Region

End Class
End Namespace
