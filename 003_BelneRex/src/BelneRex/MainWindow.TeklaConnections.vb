Imports System.Windows
Imports Tekla.Common.Geometry
Imports TSM = Tekla.Structures.Model
Imports TSG = Tekla.Structures.Geometry3d
Imports TSD = Tekla.Structures.Drawing
Imports Resources2
Imports MemberTopology
Imports BoltExport

Namespace BelneRex
Partial Public Class MainWindow
	Inherits Fluent.RibbonWindow

	''' <summary>
	''' Adjusts the text begining by searching for whitespace.
	''' </summary>
	Private Shared Function WrapLines(ByVal baseString As String, ByVal lines As List(Of String), ByVal endSymbol As String) As List(Of String)
		Dim returnList As New List(Of String)

		' For Nothing or empty input, baseString plus the end symbol is returned as the only line.
		' baseString must not be Nothing.
		If (lines Is Nothing) OrElse (Not lines.Any()) Then 'Handle empty list case if needed
			returnList.Add(baseString + endSymbol)
			Return returnList
		End If

		Dim blankString = New String(" "c, baseString.Length)
		Dim currentString = baseString
		For i = 0 To lines.Count - 1

			Dim currentStr = lines(i)
			Dim IsLast = i = lines.Count - 1

			' A comma is only inserted when the text so far does not already end in a semicolon or
			' comma.
			Dim prevSymbol = If(currentString.EndsWith(ResourceStrings.SemiColon()) OrElse currentString.EndsWith(ResourceStrings.Comma()), currentStr, ResourceStrings.Comma() + currentStr)
			Dim postSymbol = If(IsLast, endSymbol, ResourceStrings.Blank())

			' The limit counts the separator and the closing symbol. The first item never wraps,
			' even past 75, because currentString still equals baseString. For example, a
			' 72-character line plus a comma and a 4-character item makes 77, so it wraps.
			If (currentString.Length + prevSymbol.Length + postSymbol.Length) > 75 AndAlso currentString <> baseString Then 'When going above line limit set by macro's unwritten rules.
				If Not currentString.EndsWith(ResourceStrings.Comma()) Then currentString += ResourceStrings.Comma()
				returnList.Add(currentString)
				' Continuation lines are indented to the width of baseString. Their leading comma
				' stays on the previous line.
				currentString = blankString + currentStr
			Else
				currentString += prevSymbol
			End If
		Next

		currentString += endSymbol
		returnList.Add(currentString)

		Return returnList

	End Function

	Private Shared Function FormatCoordinate(ByVal num As Double) As String
		' This snaps geometry noise within 1e-6 of zero to exactly 0 before formatting.
		If Math.Abs(num) < 0.000001 Then num = 0.0 'Dumb fix for precision errors.
		' Invariant culture keeps the decimal separator a period on any system locale.
		Return num.ToString(ResourceStrings.NumberShortPattern(), System.Globalization.CultureInfo.InvariantCulture())
	End Function

	Private Shared Function CreateDefaultPlane() As API_Interface.Geometry.Plane3D
		' These are the origin and points 1000 along X and Y, which gives the global XY plane.
		Return New API_Interface.Geometry.Plane3D(New API_Interface.Geometry.Point3D(0, 0, 0), New API_Interface.Geometry.Point3D(1000, 0, 0), New API_Interface.Geometry.Point3D(0, 1000, 0), API_Interface.Geometry.Plane3DType.GlobalXY)
	End Function

	Private Function ExecuteCommands(ByVal Label As Integer, ByVal PlateWidth As String) As Boolean
		' Non-positive labels are rejected before anything is sent.
		If Label <= 0 Then Return False

		' The entries are sent in this exact order and count.
		Dim returnString As New List(Of String) From {
			String.Format(ResourceStrings.CmdDefPG(), FormatDisplayValue(Label.ToString(System.Globalization.CultureInfo.InvariantCulture()), False)),
			String.Format(ResourceStrings.CmdBmWidth(), FormatDisplayValue(PlateWidth, False)),
			ResourceStrings.CmdBmHeight(), ResourceStrings.CmdBmRef(), ResourceStrings.CmdBmRef(), ResourceStrings.CmdBmRef(), ResourceStrings.CmdSave()
		}

		Try

			SylezaModel.Commands.ActionType = API_Interface.Geometry.CommandsActionType.Single
			SylezaModel.Commands.Initialize(CreateDefaultPlane(), API_Interface.Geometry.CoordinateType.Local, 1, ResourceStrings.Blank())

			' Clearing first keeps earlier commands from being executed again.
			SylezaModel.Commands.CommandList.Clear()
			SylezaModel.Commands.CommandList.AddRange(returnString)
			SylezaModel.Commands.Execute(2, True, True)

			Return True

		Catch ex As Exception
			AppGlobals.LoggerFor(ResourceStrings.CommandLogSource()).Error(ex, String.Format(ResourceStrings.CreateConnectionError(), Label, PlateWidth, ex.Message))
			Return False
		End Try
	End Function


	''' <summary>
	''' Converts the TG plane to a Command plane
	''' </summary>
	Private Shared Function PlaneFromSegment(ByVal member As AlreTor.IFCMemberSegment) As API_Interface.Geometry.Plane3D
		' A missing segment gives Nothing, so callers must check the result.
		If member Is Nothing Then Return Nothing

		Dim PStart = New API_Interface.Geometry.Point3D(Convert.ToDouble(member.StartP.x), Convert.ToDouble(member.StartP.y), Convert.ToDouble(member.StartP.z))
		Dim PEnd = New API_Interface.Geometry.Point3D(Convert.ToDouble(member.EndP.x), Convert.ToDouble(member.EndP.y), Convert.ToDouble(member.EndP.z))

		Dim PVector = ToApiVector3D(member.OrientationV)


		' The third point lies 200 along OrientationV from the start. OrientationV must not be
		' zero or parallel to the segment, or the three points are collinear and define no plane.
		Dim P3 = PStart + PVector * 200.0

		Dim newPlane = New API_Interface.Geometry.Plane3D(PStart, PEnd, P3, API_Interface.Geometry.Plane3DType.GlobalXY)

		Return newPlane

	End Function

	''' <summary>
	''' Sets the model that will be used throught the modelling process.
	''' </summary>
	Private Sub ConnectToTekla(ByVal silent As Boolean)
		Try
			'Sets a new connection so a new manipulation can begin.
			TeklaModel = New TSM.Model
			If TeklaModel.GetConnectionStatus() Then
				Dim modelInfo As TSM.ModelInfo = TeklaModel.GetInfo()

				DrawingExporter.DrawingHandler = New TSD.DrawingHandler()

				AppGlobals.ViewModel.TeklaModelName = ResourceStrings.OpenTeklaModelPrefix() + modelInfo.ModelName

				TSM.Operations.Operation.DisplayPrompt(ResourceStrings.TeklaModelFound())

				Dim handler = New Tekla.Structures.Catalogs.CatalogHandler()
				Dim matIt As Tekla.Structures.Catalogs.MaterialItemEnumerator = handler.GetMaterialItems

				' The lists are cleared first, so connecting again does not repeat the catalog
				' items. An exception midway leaves the lists partly filled.
				AppGlobals.ViewModel.TeklaSteelList.Clear()
				AppGlobals.ViewModel.TeklaProfileList.Clear()
				While matIt.MoveNext()
					Dim matItem = matIt.Current
					If matItem.Type = Tekla.Structures.Catalogs.MaterialItem.MaterialItemTypeEnum.MATERIAL_STEEL Then
						AppGlobals.ViewModel.TeklaSteelList.Add(matItem)
					End If
				End While

				Dim profIt As Tekla.Structures.Catalogs.ProfileItemEnumerator = handler.GetProfileItems

				While profIt.MoveNext()
					Dim profItem = profIt.Current
					' Only L profiles are loaded.
					If profItem.ProfileItemType = Tekla.Structures.Catalogs.ProfileItem.ProfileItemTypeEnum.PROFILE_L Then
						AppGlobals.ViewModel.TeklaProfileList.Add(profItem)
					End If
				End While

				If Not silent Then
					MessageBox.Show(String.Format(ResourceStrings.TeklaConnectionMessage(), ResourceStrings.LineBreak(), AppGlobals.ViewModel.TeklaModelName, ResourceStrings.LineBreak(), ResourceStrings.LineBreak()),
					ResourceStrings.TeklaConnectionCaption(), MessageBoxButton.OK, MessageBoxImage.Information)
				End If

			Else
				' silent only suppresses message boxes. Errors are still logged.
				If Not silent Then MessageBox.Show(ResourceStrings.NoTeklaModelMessage(), ResourceStrings.TeklaConnectionCaption(), MessageBoxButton.OK, MessageBoxImage.Warning)
				AppGlobals.ViewModel.TeklaModelName = ResourceStrings.LogOnModel()
			End If
		Catch ex As Exception
			AppGlobals.LoggerFor(ResourceStrings.TeklaLogSource()).Error(ex, ex.Message)
			If Not silent Then MessageBox.Show(ex.Message, ResourceStrings.TeklaConnectionCaption(), MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub

	''' <summary>
	''' Defines the attribute used in some Catalog elements
	''' </summary>
	Private Shared Sub SetBoltAttributes(ByRef aConnection As TSM.Connection, ByVal ElementName As String, ByVal beamHeight As Double, ByVal BoltDia As Double, ByVal numBolts As Integer, Optional UsesClips As Boolean = False)

		' Only the SQDT component is filled. Any other connection is returned unchanged.
		If aConnection.Name <> ResourceStrings.SQDT() Then
			Exit Sub
		End If

		Dim fpHoleSide = Convert.ToDouble(AppGlobals.ViewModel.BoltParameterLibrary.Resolve(BoltDia).HoleDiameter * 2)

		' And evaluates both sides. The plate is rotated only when the height exceeds 50 plus
		' twice the hole diameter and there are enough bolts. For example, hole diameter 18 gives
		' fpHoleSide 36, so the height must exceed 86.
		Dim fpRot As Boolean = beamHeight > 25 + fpHoleSide + 25 And If(InStr(ElementName, ResourceStrings.CRest()) <> 0, numBolts > 6, numBolts > 3)

		' With clips, RotateFP and hasClip are not touched and keep their current values.
		If Not UsesClips Then
			aConnection.SetAttribute(ResourceStrings.RotateFP(), 0)
			aConnection.SetAttribute(ResourceStrings.hasClip(), 0)
		End If

		aConnection.SetAttribute(ResourceStrings.boltqty1(), BoltDia)
		aConnection.SetAttribute(ResourceStrings.fpHoleWAY(), fpHoleSide)
		aConnection.SetAttribute(ResourceStrings.fpHoleWAYCOPE(), fpHoleSide)

		'local Flange plate dimension: along the way of element (X local). for splice/hinge : half of the height
		If fpRot Then
			aConnection.SetAttribute(ResourceStrings.LclFpWay(), 25)
		Else
			' Without rotation, the flange plate runs half the beam height. For example, a height
			' of 120 gives 60.
			aConnection.SetAttribute(ResourceStrings.LclFpWay(), beamHeight / 2)
		End If

		aConnection.SetAttribute(ResourceStrings.LclFpWTF(), fpHoleSide)
		aConnection.SetAttribute(ResourceStrings.LclWayfp1(), fpHoleSide)

		aConnection.SetAttribute(ResourceStrings.MatgChoisi(), 1)

		aConnection.SetAttribute(ResourceStrings.DispCoeff1(), If(numBolts > 1, 1, 0))
		' And binds tighter than Or, so this reads (fpRot And n > 4) Or (Not fpRot And n > 2).
		aConnection.SetAttribute(ResourceStrings.DispCoeff3(), If(fpRot And numBolts > 4 Or Not fpRot And numBolts > 2, 1, 0))
		aConnection.SetAttribute(ResourceStrings.GxVal10Loc(), If(fpRot, 1, 0))
		aConnection.SetAttribute(ResourceStrings.DispCoeff5(), If(fpRot And numBolts > 5, 1, 0))
		aConnection.SetAttribute(ResourceStrings.DispCoeff6(), If(fpRot And numBolts > 4, 1, 0))
		aConnection.SetAttribute(ResourceStrings.Decpx(), 0)
		aConnection.SetAttribute(ResourceStrings.Decpy(), 0)
		aConnection.SetAttribute(ResourceStrings.Decpz(), 0)   'integer because not defined as double

	End Sub

	''' <summary>
	''' Defines the attributes used in the Catalog elements
	''' </summary>
	Private Shared Sub ApplyConnectionAttributes(ByRef aConnection As TSM.Connection, Optional dgL As AlreTor.DesignGroup = Nothing, Optional dgB As AlreTor.DesignGroup = Nothing, Optional dgL12 As AlreTor.DesignGroup = Nothing)

		' dgB takes priority over dgL. If both are Nothing, this throws, and so does the boltParam
		' line below.
		Dim BoltDia = Convert.ToDouble(If(dgB IsNot Nothing, dgB.BoltDia, dgL.BoltDia))

		Dim boltParam = If(dgB, dgL).BoltParameters

		If aConnection.Name = ResourceStrings.C1A() Then
			aConnection.SetAttribute(ResourceStrings.weldse(), 10.0) 'Weld size between end plate and mid plats
			aConnection.SetAttribute(ResourceStrings.ChangeCorn(), 0) ' Type of Corner: Type 1 = Rectangle, 2= bevel, 3 = round
			aConnection.SetAttribute(ResourceStrings.xsens(), ResourceStrings.SensSign())
			aConnection.SetAttribute(ResourceStrings.ysens(), ResourceStrings.SensSign())

			' C1A reads dgL without a check, so this branch needs dgL.
			Dim dgproflstart = dgL.TGProfile
			Dim shapeNameStart As String
			' DesGrpA IS MAIN ARM
			If dgproflstart.BM31 <= 0 AndAlso dgproflstart.BM21 > 0 Then
				shapeNameStart = String.Format(ResourceStrings.ChannelProfileFormat(), dgproflstart.BM21, dgproflstart.BM22)

			ElseIf dgproflstart.BM31 <= 0 Then
				shapeNameStart = CStr(dgproflstart.BM11) ' FL
			Else
				shapeNameStart = String.Format(ResourceStrings.AngleProfileFormat(), dgproflstart.BM31, dgproflstart.BM32, dgproflstart.BM33)
			End If
			aConnection.SetAttribute(ResourceStrings.A1prof(), shapeNameStart)
			aConnection.SetAttribute(ResourceStrings.Nbpr_Tronc_L(), dgL.BoltCount)
			dgproflstart = Nothing

			' Common - Not Mesure Point handled in DesGrpA or DesGrpB
			aConnection.SetAttribute(ResourceStrings.NumBoulHaut(), 5.0) 'One each end of the profile piecewise function
			aConnection.SetAttribute(ResourceStrings.boltqty(), BoltDia) 'bolt diameter input

			' These are written after the per-group values, so a repeated key ends with the
			' mapper's value.
			For Each atrs In BoltParameterMapper.ToDictionary(boltParam, ResourceStrings.Blank())
				aConnection.SetAttribute(atrs.Key, atrs.Value)
			Next

		ElseIf aConnection.Name = ResourceStrings.C3A() Then
			aConnection.SetAttribute(ResourceStrings.tiplength(), Convert.ToDouble(AppGlobals.ViewModel.ArmTipPlateWidth)) 'Doesn't seem to be used.
			aConnection.SetAttribute(ResourceStrings.ysens(), ResourceStrings.SensSign())
			aConnection.SetAttribute(ResourceStrings.ChangeCorn(), 0) ' Type of Corner: Type 1 = Rectangle, 2= bevel, 3 = round
			aConnection.SetAttribute(ResourceStrings.Nis(), 1) ' Align the pitch measured for weird connection that use Design
			aConnection.SetAttribute(ResourceStrings.TrnWdthNis(), 1) ' Align the positioning for web to use for weird connection that use Design

			If dgL IsNot Nothing Then
				Dim dgproflstart = dgL.TGProfile
				Dim shapeNameStart As String
				' DesGrpA IS MAIN ARM
				If dgproflstart.BM31 <= 0 AndAlso dgproflstart.BM21 > 0 Then
					shapeNameStart = String.Format(ResourceStrings.ChannelProfileFormat(), dgproflstart.BM21, dgproflstart.BM22)

				ElseIf dgproflstart.BM31 <= 0 Then
					shapeNameStart = CStr(dgproflstart.BM11) ' FL
				Else
					shapeNameStart = String.Format(ResourceStrings.AngleProfileFormat(), dgproflstart.BM31, dgproflstart.BM32, dgproflstart.BM33)
				End If
				aConnection.SetAttribute(ResourceStrings.prof1(), shapeNameStart)
				aConnection.SetAttribute(ResourceStrings.nbBolts1(), dgL.BoltCount)
				dgproflstart = Nothing
			End If

			If dgB IsNot Nothing Then
				Dim dgprofBeam = dgB.TGProfile

				Dim shapeNameEnd As String
				If dgprofBeam.BM31 <= 0 AndAlso dgprofBeam.BM21 > 0 Then
					shapeNameEnd = String.Format(ResourceStrings.ChannelProfileFormat(), dgprofBeam.BM21, dgprofBeam.BM22)
				ElseIf dgprofBeam.BM31 <= 0 Then
					shapeNameEnd = CStr(dgprofBeam.BM11) ' FL
				Else
					shapeNameEnd = String.Format(ResourceStrings.AngleProfileFormat(), dgprofBeam.BM31, dgprofBeam.BM32, dgprofBeam.BM33)
				End If

				aConnection.SetAttribute(ResourceStrings.prof2(), shapeNameEnd)
				aConnection.SetAttribute(ResourceStrings.nbBolts2(), dgB.BoltCount)

				dgprofBeam = Nothing
			End If

			aConnection.SetAttribute(ResourceStrings.boltdia(), BoltDia)

			' Common - Not Mesure Point handled in DesGrpA or DesGrpB

			For Each atrs In BoltParameterMapper.ToDictionary(boltParam, ResourceStrings.BoltPc2())
				aConnection.SetAttribute(atrs.Key, atrs.Value)
			Next


		ElseIf aConnection.Name = ResourceStrings.C8BP() Then
			aConnection.SetAttribute(ResourceStrings.tiplength(), 10.0)
			aConnection.SetAttribute(ResourceStrings.ysens(), ResourceStrings.SensSign())
			aConnection.SetAttribute(ResourceStrings.ChangeCorn(), 0) ' Type of Corner: Type 1 = Rectangle, 2= bevel, 3 = round
			aConnection.SetAttribute(ResourceStrings.Nis(), 1)
			aConnection.SetAttribute(ResourceStrings.TrnWdthNis(), 1)

			If dgL IsNot Nothing Then
				Dim dgproflstart = dgL.TGProfile

				aConnection.SetAttribute(ResourceStrings.profWidth1(), Convert.ToDouble(dgproflstart.FirstBM))
				' Height falls back from BM32 to BM22 and then to 0. Thickness falls back from
				' BM33 to 0.
				aConnection.SetAttribute(ResourceStrings.height(), Convert.ToDouble(If(dgproflstart.BM32 > 0, dgproflstart.BM32, If(dgproflstart.BM22 > 0, dgproflstart.BM22, 0))))
				aConnection.SetAttribute(ResourceStrings.thickness(), Convert.ToDouble(If(dgproflstart.BM33 > 0, dgproflstart.BM33, 0)))
				aConnection.SetAttribute(ResourceStrings.Nis2(), 0)

				dgproflstart = Nothing
			End If

			If dgB IsNot Nothing Then
				Dim dgprofBeam = dgB.TGProfile

				aConnection.SetAttribute(ResourceStrings.profWidth2(), Convert.ToDouble(dgprofBeam.FirstBM))
				aConnection.SetAttribute(ResourceStrings.height2(), Convert.ToDouble(If(dgprofBeam.BM32 > 0, dgprofBeam.BM32, If(dgprofBeam.BM22 > 0, dgprofBeam.BM22, 0))))
				aConnection.SetAttribute(ResourceStrings.thickness2(), Convert.ToDouble(If(dgprofBeam.BM33 > 0, dgprofBeam.BM33, 0)))
				' In C8BP, the dgB bolt count goes to nbBolts1. prof2 and nbBolts2 come only from
				' dgL12.
				aConnection.SetAttribute(ResourceStrings.nbBolts1(), dgB.BoltCount)

				dgprofBeam = Nothing
			End If

			If dgL12 IsNot Nothing Then
				Dim dgprofL12 = dgL12.TGProfile

				Dim shapeNameEnd As String
				If dgprofL12.BM31 <= 0 AndAlso dgprofL12.BM21 > 0 Then
					shapeNameEnd = String.Format(ResourceStrings.ChannelProfileFormat(), dgprofL12.BM21, dgprofL12.BM22)
				ElseIf dgprofL12.BM31 <= 0 Then
					shapeNameEnd = CStr(dgprofL12.BM11) ' FL
				Else
					shapeNameEnd = String.Format(ResourceStrings.AngleProfileFormat(), dgprofL12.BM31, dgprofL12.BM32, dgprofL12.BM33)
				End If

				aConnection.SetAttribute(ResourceStrings.prof2(), shapeNameEnd)
				aConnection.SetAttribute(ResourceStrings.nbBolts2(), dgL12.BoltCount)

				dgprofL12 = Nothing
			End If

			aConnection.SetAttribute(ResourceStrings.boltdia(), BoltDia) 'bolt diameter input
			For Each atrs In BoltParameterMapper.ToDictionary(boltParam, ResourceStrings.BoltPc2())
				aConnection.SetAttribute(atrs.Key, atrs.Value)
			Next


		ElseIf aConnection.Name = ResourceStrings.L01() Then
			' Common
			Dim HNum As Double = dgB.BoltCount / 2
			' HNum is a floating division, so an odd BoltCount gives a half value. For example, 6
			' bolts give HNum 3 and one bolt per row, and 8 or 10 bolts give two bolts per row.
			Dim lc1 As Integer = If(HNum <= 3, 1, 2)
			' CInt rounds half to even, so an odd BoltCount such as 7 gives HNum 3.5, which is
			' read as 4 and counts as even here.
			Dim pairColumn As Boolean = AlreTor.Pat_Math.IsEven(CInt(HNum)) And lc1 = 2
			' With two bolts per row, one extra bolt is added along the row. For example, 8 bolts
			' give 4 \ 2 + 1 = 3, and 6 bolts give 3 \ 1 + 0 = 3.
			Dim nc1 As Integer = CInt(HNum \ lc1) + If(lc1 <> 1, 1, 0)

			Dim dist1 As Double = Convert.ToDouble(boltParam.ShearEdgeDistance)
			Dim p1 As Double = Convert.ToDouble(boltParam.Pitch)

			Dim pitch2 As String = ResourceStrings.Blank()
			' A missing profile or a non-positive SpliceGap falls back to a gap of 6.
			Dim gap2 As Decimal = If(dgB?.TGProfile IsNot Nothing AndAlso dgB.TGProfile.SpliceGap > 0, dgB.TGProfile.SpliceGap, 6)

			' This builds nc1 - 1 pitch entries, each followed by the separator. For nc1 = 3 and
			' pitch 70, that is 70 twice.
			For i = 1 To nc1 - 1
				pitch2 &= CStr(p1) & ResourceStrings.Spc()
			Next

			aConnection.SetAttribute(ResourceStrings.boltqty1(), BoltDia)
			aConnection.SetAttribute(ResourceStrings.spl1gap(), Convert.ToDouble(gap2))
			aConnection.SetAttribute(ResourceStrings.DispCoeff3(), 1)
			' Paired columns shift the edge distance back by half a pitch. For example, 40 - 70 /
			' 2 = 5.
			aConnection.SetAttribute(ResourceStrings.dec22(), dist1 - If(pairColumn, p1 / 2, 0))
			aConnection.SetAttribute(ResourceStrings.dec8(), dist1 - If(pairColumn, p1 / 2, 0))
			aConnection.SetAttribute(ResourceStrings.numRgs1(), If(lc1 = 1, 1, 3)) ' Number of bolt rows - 1 means 2 rows
			aConnection.SetAttribute(ResourceStrings.numBo1b(), lc1) ' Number of Bolt per row
			aConnection.SetAttribute(ResourceStrings.pitch10(), CStr(p1)) ' Pitch along Arm IN mm
			aConnection.SetAttribute(ResourceStrings.jambeor(), dist1) ' Distance between Bolted edge and column centerline in mm - flange Thickness of Arm.
			aConnection.SetAttribute(ResourceStrings.NumBoulHaut1(), nc1) ' Number of Bolt along one row - 2 because 2 rows are defined
			aConnection.SetAttribute(ResourceStrings.pitchList1(), pitch2)

			' The chaine attributes are only written for paired columns. Otherwise they keep
			' whatever value the connection already had.
			If pairColumn Then
				aConnection.SetAttribute(ResourceStrings.chaine229(), CStr(nc1 * 2 - 1)) 'chaine 200 + (gChamfer1)*2
			End If

			aConnection.SetAttribute(ResourceStrings.numRgs11(), If(lc1 = 1, 1, 4)) ' Number of bolt rows
			aConnection.SetAttribute(ResourceStrings.numBo11b(), lc1) ' Number of Bolt per row
			aConnection.SetAttribute(ResourceStrings.pitch11(), CStr(p1)) ' Pitch along Arm IN mm
			aConnection.SetAttribute(ResourceStrings.jambeor11(), dist1) ' Distance between Bolted edge and column centerline in mm - flange Thickness of Arm.
			aConnection.SetAttribute(ResourceStrings.NumBoulHaut11(), nc1) ' Number of Bolt along one row
			aConnection.SetAttribute(ResourceStrings.pitchList11(), pitch2)

			If pairColumn Then
				aConnection.SetAttribute(ResourceStrings.chaine246(), CStr(nc1)) 'chaine 200 + gEdgeDistanceL*2
			End If

			aConnection.SetAttribute(ResourceStrings.numRgs2(), If(lc1 = 1, 1, 3)) ' Number of bolt rows - 1 means 2 rows
			aConnection.SetAttribute(ResourceStrings.numBo2b(), lc1) ' Number of Bolt per row
			aConnection.SetAttribute(ResourceStrings.pitch2t(), CStr(p1)) ' Pitch along Arm IN mm
			aConnection.SetAttribute(ResourceStrings.jambeor2(), dist1) ' Distance between Bolted edge and column centerline in mm - flange Thickness of Arm.
			aConnection.SetAttribute(ResourceStrings.NumBoulHaut2(), nc1) ' Number of Bolt along one row - 2 because 2 rows are defined
			aConnection.SetAttribute(ResourceStrings.pitchList2(), pitch2)

			If pairColumn Then
				aConnection.SetAttribute(ResourceStrings.chaine247(), CStr(nc1 * 2 - 1)) 'chaine 200 + (gChamfer1)*2
			End If

			aConnection.SetAttribute(ResourceStrings.numRgs21(), If(lc1 = 1, 1, 4)) ' Number of bolt rows
			aConnection.SetAttribute(ResourceStrings.numBo21b(), lc1) ' Number of Bolt per row
			aConnection.SetAttribute(ResourceStrings.pitch21(), CStr(p1)) ' Pitch along Arm IN mm
			aConnection.SetAttribute(ResourceStrings.jambeor21(), dist1) ' Distance between Bolted edge and column centerline in mm - flange Thickness of Arm.
			aConnection.SetAttribute(ResourceStrings.NumBoulHaut21(), nc1) ' Number of Bolt along one row
			aConnection.SetAttribute(ResourceStrings.pitchList21(), pitch2)

			If pairColumn Then
				aConnection.SetAttribute(ResourceStrings.chaine248(), CStr(nc1))
			End If

		End If

	End Sub

	''' <summary>
	''' Converts the TG along vector to the catalog orientation vector
	''' </summary>
	Private Shared Function ComputeRotatedVector(ByVal Along As Double, ByVal lTilt As Double) As TSG.Vector

		' This starts from the Z axis, rotates by Along, then by lTilt, with both in degrees.
		' Rotations do not commute, so keep this order. The result stays unit length.
		Dim nVec = New Vector3(0, 0, 1)

		Dim rAlng = AlreTor.Pat_Math.ToRad(Along)
		Dim rTilt = AlreTor.Pat_Math.ToRad(lTilt)

		Dim rotAlong = New Matrix3(New Vector3(1, 0, 0), New Vector3(0, Math.Cos(rAlng), -Math.Sin(rAlng)), New Vector3(0, Math.Sin(rAlng), Math.Cos(rAlng)))
		Dim rotTilt = New Matrix3(New Vector3(Math.Cos(rTilt), 0, Math.Sin(rTilt)), New Vector3(0, 1, 0), New Vector3(-Math.Sin(rTilt), 0, Math.Cos(rTilt)))

		Dim VR1 = rotAlong * nVec

		Dim VR2 = rotTilt * VR1

		Return New TSG.Vector(VR2.X, VR2.Y, VR2.Z)

	End Function


End Class
End Namespace
