Option Explicit On

Imports TORTERIO.OOC.OOCKernel.OOCGeom
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace OOCKernel
	Partial Public Class Application
		Implements IDisposable

		''' <summary>
		''' Splittet ein Objekt (Polygon) anhand der Themengeometrie in mehrere Polygone auf.
		''' (Zerschneiden)
		''' </summary>
		''' <param name="TempThemeID">ThemenID des Themas, das die Polylinien enthält, 
		''' anhand derer die Objekte zerschnitten werden sollen, z.B. Leitungen. 
		''' Es wird davon ausgegangen, das alle Objekte in einen Wert aufgesplittet 
		''' werden sollen.</param>
		''' <param name="DestAssignIDs">Die Themen-IDs der zu zerschneidenden Themen,
		'''  also die Bestandsobjekte.</param>
		''' <param name="DestThemeID">Die ThemenID des Themas, dessen Objekte zerschnitten werden sollen und 
		''' danach nicht mehr dem Thema zugeordnet werden wollen wegen zu geringer Fläche.</param>
		''' <param name="DestAttributes">Die Attribute die die neuen Splittobjekte haben werden.</param>
		Public Sub TmpThemeSplit(ByVal TempThemeID As Integer, _
														ByVal DestAssignIDs As TORTERIOArray, _
														ByVal DestThemeID As Integer, _
														ByVal DestAttributes As Collection)
			Dim ThemeTemp As cOOCTheme
			Dim ThemeDest As cOOCTheme
			Dim MsgID As OOCKernelMessage
			Dim ExternalIDs As TORTERIOArray
			Dim ExternalVertizes As TORTERIOArray
			Dim ExternalAttributes As TORTERIOArray
			Dim ThemeIDs As TORTERIOArray
			Dim GeomObjTemp As OOCGeomPoly
			Dim ExternalIDsForReassign As TORTERIOArray
			Dim ExternalAttributesForAssign As TORTERIOArray

			Try
				ThemeTemp = TORTERIOArray.Theme_GetByID(Me.Themes, TempThemeID)
				ThemeDest = TORTERIOArray.Theme_GetByID(Me.Themes, DestThemeID)

				MsgID = New OOCKernelMessage
				' Vertices and attributes of the target theme are saved before the polylines are
				' added, so RestoreAtts can bring the old attributes back after GeomAdd has cut
				' the objects.
				Me.BackupVertsAtts(ThemeDest)

				ThemeIDs = New TORTERIOArray
				ExternalAttributes = New TORTERIOArray
				ExternalIDs = New TORTERIOArray
				ExternalVertizes = New TORTERIOArray
				' The three arrays are filled in step, so index i describes the same polyline, and
				' every polyline is added to the target theme.
				For Each GeomObjTemp In ThemeTemp.GeomObjects
					'As there is only one, no band sorting is used
					ThemeIDs.Add(ThemeDest.ID)
					ExternalAttributes.Add(GeomObjTemp.Attributes)
					ExternalIDs.Add(GeomObjTemp.ExternalID)
					ExternalVertizes.Add(GeomObjTemp.Vertizes)
				Next
				Me.GeomAdd(New OOCKernelMessage, ThemeIDs, ExternalIDs, ExternalVertizes, ExternalAttributes, Nothing, True, False, False, Nothing)
				Me.RestoreAtts()

				' These two lists stay parallel, with one attribute collection for each ID at the
				' same index.
				ExternalIDsForReassign = New TORTERIOArray
				ExternalAttributesForAssign = New TORTERIOArray
				'Für jedes Bestandsobjekt kontrollieren, ob die Koordinaten der Polyline im Bestandsobjekt liegen
				'Wenn ja, Reassign erzeugen 
				For Each GeomObjTemp In ThemeTemp.GeomObjects

					' Polylines whose attributes match the theme's standard values do not cause a
					' reassignment.
					If M_Math.MatchAttributes(GeomObjTemp.Attributes, ThemeTemp.StandardValCol) = False Then
						' Dest objects lying in or on the polyline's area: the pieces the cut left under it.
						Dim DestGeomObjects As TORTERIOArray = ThemeDest.GeomObjects.GetObjsByPolygon(GeomObjTemp.Vertizes)
						If Not DestGeomObjects Is Nothing AndAlso DestGeomObjects.Count > 0 Then
							' An object lying under several polylines is added once for each of
							' them.
							For Each GeomObjDest As OOCGeomPoly In DestGeomObjects
								If GeomObjTemp.ChildObjects Is Nothing OrElse GeomObjTemp.ChildObjects.Count = 0 Then
									ExternalIDsForReassign.Add(GeomObjDest.ExternalID)
									ExternalAttributesForAssign.Add(DestAttributes)
								Else
									' If a child object of the polyline lies in or on the found
									' object, that object keeps its attributes.
									Dim hasBlindCrossing As Boolean = False
									'Prüfen ob man in ein Blindobjekt geschnitten hat
									For Each tChild As OOCGeomPoly In GeomObjTemp.ChildObjects
										If M_Math.IsInOnArea(tChild.Vertizes, GeomObjDest.Vertizes, Nothing) Then
											hasBlindCrossing = True
											Exit For
										End If
									Next
									If hasBlindCrossing = False Then
										ExternalIDsForReassign.Add(GeomObjDest.ExternalID)
										ExternalAttributesForAssign.Add(DestAttributes)
									End If
								End If

							Next
						End If
					End If
				Next
				Me.GeomModified_Attributes(MsgID, ThemeDest.ID, ExternalIDsForReassign, ExternalAttributesForAssign, False)
			Catch ex As Exception
				' Errors are only reported and the caller gets no exception.
				MessageAdd2("Fehler bei zerschneiden des Themas", ex, MsgTypes.All, False, Nothing)
			End Try
		End Sub

#Region "Prototyp"
		Public Function AcadPoint_FromEditor(ByVal Pnt As OOCGeomBaseXYZR) As Integer
			Dim Theme As cOOCTheme
			Dim DoppelPoly As OOCGeomPoly
			Dim SelectedObjects As TORTERIOArray = Nothing
			Dim PointArea1 As Integer
			Dim I1 As Double
			Dim I2 As Double
			I1 = DateAndTime.Timer
			Theme = pThemes.Theme_GetByID(13)
			I1 = DateAndTime.Timer

			If Not Pnt Is Nothing AndAlso Not Theme Is Nothing Then
				' The tree lookup only narrows down the candidates, and each one is then tested
				' against its own vertices before it is highlighted.
				SelectedObjects = Theme.GeomObjects.TreeGetElementsByPoint(Pnt)
				I2 = DateAndTime.Timer

				' The result is the number of candidates found, not the number highlighted. If the
				' point, the theme or the candidate list is missing, the result stays 0.
				If Not SelectedObjects Is Nothing Then
					AcadPoint_FromEditor = SelectedObjects.Count
					For Each DoppelPoly In SelectedObjects
						PointArea1 = M_Math.PointInArea(Pnt, DoppelPoly.Vertizes, DoppelPoly.Extents)
						If PointArea1 = 1 Then
							EventStarter_GeomHighlight(Nothing, DoppelPoly)
						End If
					Next
				End If
			End If
			On Error GoTo 0

			Dim Ia1 As Double = DateAndTime.Timer

			Dim IaL1 As Double = I2 - I1
			Dim IaL2 As Double = Ia1 - I1
		End Function
#End Region

		Public Function AcadObject_FromEditor(ByVal ExternalID As Long) As Integer
			Dim EditorInfo As TORTERIOArray
			Dim ErrDist As Double
			Dim MaxHeight As Double
			Dim Theme As cOOCTheme
			Dim ExternalIDs() As Long = Nothing

			EditorInfo = New TORTERIOArray
			ErrDist = 120.0#
			MaxHeight = 70.0#
			EditorInfo.Add(ErrDist)
			EditorInfo.Add(MaxHeight)

			Theme = pThemes.Theme_GetByID(11)
			' The search runs on the theme that holds ExternalID, and the IDs it finds are looked
			' up in that same theme.
			ExternalIDs = Me.GetGISElementsByProp(Nothing, pThemes.Theme_GetByExtenalID(ExternalID).ID, 500.0#, 100.0#, Nothing)
			For Each ID1 As Long In ExternalIDs
				EventStarter_GeomHighlight(Nothing, pThemes.Theme_GetByExtenalID(ExternalID).GeomObjects.Geom_GetByExternalID(ID1))
			Next

		End Function

#Region "ObjectForm"

		''' <summary>
		''' Wird als Standardform auf dem oberen Toolbar oder F-Key angezeigt. Enthält standardmäßig 
		''' Elementbeschreibung, Historie und Ebenenauswahl.
		''' </summary>
		Public Sub KernelFormShow()
			Try
				' The form is created once and reused on later calls.
				If pKernelForm Is Nothing Then
					pKernelForm = New F_Kernel
				End If
				pKernelForm.BaseApp = Me
				' BaseApp and MABaseApp are set on every call, so the form and M_Math refer to
				' this instance.
				M_Math.MABaseApp = Me
				pKernelForm.Show()
			Catch ex As Exception
				' The reference is dropped so that the next call builds a new form.
				pKernelForm = Nothing
				MessageAdd2("Error creating the Kernelform.", Nothing, MsgTypes.All, False, Nothing)
			End Try
		End Sub

		''' <summary>
		''' Disposed das Kernelform
		''' </summary>
		Public Sub KernelFormDispose()
			Try
				' When no form exists, this throws and the error is only reported.
				pKernelForm.Dispose()
				' Clearing the field makes KernelFormShow create a new form instead of showing the
				' disposed one.
				pKernelForm = Nothing
			Catch ex As Exception
				MessageAdd2("Error disposing the Kernelform.", Nothing, MsgTypes.OOC, False, Nothing)
			End Try
		End Sub

		Public Delegate Sub DelegateDebugDrawPline(ByVal MsgID As OOCKernelMessage, _
															 ByVal GeomObjects As TORTERIOArray, _
															 ByVal ColorInd As Short)
		Public Delegate Sub DelegateDebugDrawPoints(ByVal MsgID As OOCKernelMessage, _
															 ByVal GeomObjects As TORTERIOArray, _
															 ByVal ColorInd As Short)
		Public Delegate Sub DelegateDebugDrawText(ByVal MsgID As OOCKernelMessage, _
															  ByVal GeomObjects As TORTERIOArray, _
															  ByVal TextHeight As Double, _
															  ByVal ColorInd As Short)
		Public Delegate Sub DelegateGeomChangedIDtoOr(ByVal oldID As Long, _
																		ByVal newID As Long)
		Public Delegate Sub DelegateGeomDeleteObjects(ByVal MsgID As OOCKernelMessage, _
															   ByVal GeomObjects As TORTERIOArray)
		Public Delegate Sub DelegateGeomDrawObjects(ByVal MsgID As OOCKernelMessage, _
															 ByVal GeomObjects As TORTERIOArray, _
															 ByVal DrawDispRep As Integer)
		''' <summary>
		''' CurrentElement and GesElements report progress within FunctionName.
		''' </summary>
		Public Delegate Sub DelegateKernelStatusMsg(ByVal FunctionName As String, _
																  ByVal CurrentElement As Integer, _
																  ByVal GesElements As Integer)
		''' <summary>
		''' GeomObjects is ByRef, so the handler can replace the array the caller sees.
		''' </summary>
		Public Delegate Sub DelegateObjectsGis(ByVal MsgID As OOCKernelMessage, _
															ByRef GeomObjects As TORTERIOArray, _
															ByVal GISObjectOnly As Boolean)

		Public Delegate Sub DelegateOracleLoadTheme(ByVal Theme As cOOCTheme)
		Public Delegate Sub DelegateOracleSaveTheme(ByVal Theme As cOOCTheme)

#End Region


	End Class
End Namespace
