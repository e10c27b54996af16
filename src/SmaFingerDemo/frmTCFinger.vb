Imports System.Runtime.InteropServices
Imports CYTEREN
Imports CYTEREN.Common
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>
''' Modal dialog run by one of three timers: enrol, verify or identify. Each tick tries to open the
''' reader and runs one operation. It then either raises the result on m_oResult and closes, or
''' re-arms itself to retry.
''' </summary>
Friend Class frmTCFinger
	Inherits System.Windows.Forms.Form
	
	
	Const PT_GUIMSG_GOOD_IMAGE As Short = &H0s 'Good image. Continue the acquisition or finish if the minimum numnber of good iamges has been already reached.
	Const PT_GUIMSG_NO_FINGER As Short = &H1s 'There is no finger over the sensortor startthe acquisition
	Const PT_GUIMSG_TOO_LIGHT As Short = &H2s 'Image status is: Too light. Remove and place back the finger
	Const PT_GUIMSG_TOO_DRY As Short = &H3s 'Image status is: Too dry. Dampen your finger or breath on the sensor
	Const PT_GUIMSG_TOO_DARK As Short = &H4s 'Image status is: Too dark. Press the finger less heavily.
	Const PT_GUIMSG_TOO_HIGH As Short = &H5s 'Image status is: Too high. Center the finger
	Const PT_GUIMSG_TOO_LOW As Short = &H6s 'Image status is: Too low. Center the finger
	Const PT_GUIMSG_TOO_LEFT As Short = &H7s 'Image status is: Too left. Center the finger
	Const PT_GUIMSG_TOO_RIGHT As Short = &H8s 'Image status is: Too right. Center the fimrer
	Const PT_GUIMSG_TOO_SMALL As Short = &H9s 'Image status is: Too small. Press down your finger lightly
	Const PT_GUIMSG_TOO_STRANGE As Short = &HAs 'Image status is: Noisy. Wash and dry your finger
	Const PT_GUIMSG_BAD_QUALITY As Short = &HBs 'Image quality is bad, clean the sensor and the finger surface
	Const PT_GUIMSG_PUT_FINGER As Short = &HCs 'Apply the same finger
	Const PT_GUIMSG_PUT_FINGER2 As Short = &HDs 'Apply the same finger
	Const PT_GUIMSG_PUT_FINGER3 As Short = &HEs 'Apply the same finger
	Const PT_GUIMSG_REMOVE_FINGER As Short = &HFs 'Remove your finger
	Const PT_GUIMSG_CONSOLIDATION_FAIL As Short = &H10s 'Both enrollment fingerprint images are different. Start the enrollment process back
	Const PT_GUIMSG_CONSOLIDATION_SUCCEED As Short = &H11s 'Enrollment fingerprint consolidation succeeded. Remove the finger
	Const PT_GUIMSG_CLEAN_SENSOR As Short = &H12s 'Clean the sensor surface and the finger and start the acquisition process back
	Const PT_GUIMSG_KEEP_FINGER As Short = &H13s 'Keep the finger placed. It is needed to continue the acquisition
	Const PT_GUIMSG_START As Short = &H14s 'The ptNGetFingerprintEx function has stared
	Const PT_GUIMSG_VERIFY_START As Short = &H15s ' // The pfNVerifyFingerImage function has started
	Const PT_GUIMSG_ENROLL_START As Short = &H16s ' // The pfEnrollFingerprintEx function has started
	Const PT_GUIMSG_FINGER_DETECT_START As Short = &H17s ' // The pfDetectFingerEx function has started
	Const PT_GUIMSG_GUI_FINISH As Short = &H18s ' // The corresponding attached thread has finished
	Const PT_GUIMSG_GUI_FINISH_SUCCEED As Short = &H19s ' // The corresponding attached thread has finished with succeed (PermitToProduceAcceptableResult == FALSE)
	Const PT_GUIMSG_GUI_FINISH_FAIL As Short = &H1As ' // The corresponding attached thread has finished just providing an acceptable result (PermitToProduceAcceptableResult == TRUE and there was enough image quality but not sufficient to avoid FRR)
	Const PT_GUIMSG_CALIB_START As Short = &H1Bs ' // The pfCalibrate function has started
	Const PT_GUIMSG_TOO_FAST As Short = &H1Cs '// Image status is: The image has been acquired too fast. Press the finger a little bit longer
    Const PT_GUIMSG_TOO_SKEWED As Short = &H1Ds ' // Image status is: The finger presented is skewed. Center the finger
    Const PT_GUIMSG_TOO_SHORT As Short = &H1Es ' // Not used, for compatibility issues //_Too_SHORT_Status: Too short. Press the finger heavier
    Const PT_GUIMSG_TOUCH_SENSOR As Short = &H1Fs ' // Touch the sensor.
    Const PT_GUIMSG_PROCESSING_IMAGE As Short = &H20s '// Processing image.
    Const PT_GUIMSG_SWIPE_IN_PROGRESS As Short = &H21s '// Pointing device swipe in progress.
    Private WithEvents m_oSF500x As SFReader
    Private WithEvents m_oResult As clsResult
    Dim m_bFingerBuffer As Byte()
    Private m_lPutFingerTime As Integer
    Private m_lFlashIndex As Integer
    Private m_lStopFlashIndex As Integer
    Private m_szResult As String
    Private m_bShowResult As Boolean
    Private m_bVerify As Boolean
    Private m_bCancel As Boolean
    Public m_oParent As System.Windows.Forms.Form
    Private m_unloadTime As String
	Private Declare Function Beep_Renamed Lib "kernel32" (ByVal dwFreq As Integer, ByVal dwDuration As Integer) As Integer
	Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
	Private Declare Function GetTickCount Lib "kernel32" () As Integer
	Private Function BytesSize(ByRef bBuffer() As Byte) As Integer
		On Error GoTo L1
		' For a buffer indexed 0 to 511 this gives 512. An unallocated buffer makes UBound raise
		' an error, handled by returning 0.
		BytesSize = UBound(bBuffer) - LBound(bBuffer) + 1
L0: 
		Exit Function
L1: 
		BytesSize = 0
		Resume L0
	End Function
	Private Sub SoundC(ByVal lIndex As Integer, ByVal dwDuration As Integer)
		Dim dwFreq As Integer
		Dim D As Integer
		Dim i As Integer
		
		
	End Sub
	Private Sub BeepOK()
		SoundC(12, 350)
	End Sub
	Private Sub BeepNG()
		SoundC(5, 50)
		Sleep(10)
		SoundC(4, 60)
		Sleep(10)
		SoundC(3, 70)
		Sleep(10)
		SoundC(2, 80)
		Sleep(10)
		SoundC(1, 150)
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' The caller gets the failed result before the reader is cancelled. This button is also
		' the form's CancelButton, so Esc runs the same path.
		m_oResult.Result = False
		m_oResult.RaiseResult()
		m_oSF500x.SF500Cancel()
		Me.Close()
	End Sub
	
	Private Sub frmTCFinger_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
	End Sub
	
	Private Sub frmTCFinger_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		Dim bBusy As Boolean
		' Only the first close attempt is recorded; later attempts measure against it.
		If m_unloadTime = "" Then m_unloadTime = Now
		' Once set, the retry paths in the three timers no longer re-enable themselves.
		m_bCancel = True
		bBusy = If(m_oSF500x Is Nothing, False, m_oSF500x.IsBusy())
		' The close is held back only when the reader is busy and more than 30 seconds have passed
		' since the first close attempt. The port is then closed and TimerCancel tries the close
		' again on its next tick.
		If bBusy And (DateDiff(DateInterval.Second, CDate(m_unloadTime), Now) > 30) Then
			m_oSF500x.PortOpen = False
			e.Cancel = True
			TimerCancel.Enabled = True
		Else
			m_oSF500x = Nothing
			m_oResult = Nothing
		End If
	End Sub
	
	Private Sub frmTCFinger_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		' At 15 twips per pixel (96 DPI) this is about 243 by 124 pixels, just the framed area of
		' Shape1 (241 by 120). The guidance pictures and ImageTimeout below it stay out of view
		' and only serve as image sources for picState.
		Me.Width = VB6.TwipsToPixelsX(3640)
		Me.Height = VB6.TwipsToPixelsY(1860)
		Me.Left = m_oParent.Left + (m_oParent.Width - Me.Width) / 2
		Me.Top = m_oParent.Top + (m_oParent.Height - Me.Height) / 2
		
		
		
		m_bCancel = False
		m_unloadTime = ""
		' Cancel closes the dialog itself once it has raised the result and cancelled the reader.
		' Under Mono a button's DialogResult would close the dialog before its Click handler runs.
		cmdCancel.DialogResult = System.Windows.Forms.DialogResult.None
		' m_oSF500x must already be set, which only ShowFinger, VerifyFinger and Identify do
		' before ShowDialog.
		Call chLightPos(m_oSF500x.MachineModal)
	End Sub
	
	''' <summary>
	''' On SF600 each group of three lights (0-2, 3-5, 6-8, 9-11) is reduced to its first light,
	''' moved to the middle position; SF500 keeps the layout.
	''' </summary>
	Private Sub chLightPos(ByRef iReaderType As SFReader.ReaderModal)
		Dim i As Short
		Select Case iReaderType
			Case CYTEREN.SFReader.ReaderModal.SF500
				'No LED light
			Case CYTEREN.SFReader.ReaderModal.SF600
				For i = 0 To 3
					ImageLight.Item(i * 3).Left = ImageLight.Item(1 + i * 3).Left
					ImageLight.Item(1 + i * 3).Visible = False
					ImageLight.Item(2 + i * 3).Visible = False
					ImageLight.Item(1 + i * 3).SendToBack()
					ImageLight.Item(2 + i * 3).SendToBack()
				Next 
		End Select
	End Sub
	
	Private Sub ShowMsg(ByVal szMsg As String, Optional ByRef szAction As String = "")
		labMessage.Text = szMsg
		' An empty action keeps the previous top line.
		If szAction <> "" Then labMessage0.Text = szAction
	End Sub
	
	Public Sub ShowFinger(ByRef oSF500x As SFReader, ByRef oResult As clsResult, Optional ByVal bVerify As Boolean = False)
		m_oSF500x = oSF500x
		m_oResult = oResult
		m_bVerify = bVerify
		' Started before ShowDialog because ShowDialog blocks until the form closes; the first
		' tick runs inside the modal loop about 50 ms later.
		TimerEnroll.Enabled = True
		m_lPutFingerTime = 0
		m_bShowResult = False
		Me.ShowDialog()
	End Sub
	Public Sub VerifyFinger(ByRef oSF500x As SFReader, ByRef oResult As clsResult, ByRef bVerifyBuffer() As Byte)
		m_oSF500x = oSF500x
		m_oResult = oResult
		' The template is copied, so later changes to the caller's array do not change what is
		' verified.
		ReDim m_bFingerBuffer(bVerifyBuffer.Length - 1)
		Array.Copy(bVerifyBuffer, m_bFingerBuffer, bVerifyBuffer.Length)
		TimerVerify.Enabled = True
		m_lPutFingerTime = 0
		m_bShowResult = False
		Me.ShowDialog()
	End Sub
	
	Public Sub Identify(ByRef oSF500x As SFReader, ByRef oResult As clsResult)
		m_oSF500x = oSF500x
		m_oResult = oResult
		TimerIdentify.Enabled = True
		m_lPutFingerTime = 0
		m_bShowResult = False
		Me.ShowDialog()
	End Sub
	
	Private Sub frmTCFinger_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
		
	End Sub
	
	Private Sub m_oSF500x_OnMessage(ByVal dwMessage As Long, ByVal szMessage As String) Handles m_oSF500x.OnMessage
		Dim I As Integer
		Dim bHide As Boolean
		Dim iControl As System.Windows.Forms.PictureBox
		bHide = False
		
		' Any reader message cancels the pending three-second reset, so the reader's text and
		' picture are not wiped.
		TimerClear.Enabled = False
		Call ShowMsg(szMessage)
		Select Case dwMessage
			Case PT_GUIMSG_ENROLL_START
				
			Case PT_GUIMSG_PUT_FINGER
				' m_lPutFingerTime counts the enrolment placement (0 to 3). The first PUT_FINGER
				' clears lights 3 to 11 and shows ImageLight(6); later placements show 7 and 8.
				If m_lPutFingerTime <> 1 Then
					For I = 3 To 11
						ImageLight.Item(I).Visible = False
						ImageLight.Item(I).SendToBack()
					Next I
					m_lPutFingerTime = 1
					ImageLight.Item(5 + m_lPutFingerTime).Visible = True
					ImageLight.Item(5 + m_lPutFingerTime).BringToFront()
				Else
					If m_oSF500x.MachineModal = CYTEREN.SFReader.ReaderModal.SF500 Then bHide = True
				End If
				
				Call SoundC(7, 300)
			Case PT_GUIMSG_PUT_FINGER2
				If m_lPutFingerTime <> 2 Then
					m_lPutFingerTime = 2
					ImageLight.Item(5 + m_lPutFingerTime).Visible = True
					ImageLight.Item(5 + m_lPutFingerTime).BringToFront()
				Else
					bHide = True
				End If
			Case PT_GUIMSG_PUT_FINGER3
				If m_lPutFingerTime <> 3 Then
					m_lPutFingerTime = 3
					ImageLight.Item(5 + m_lPutFingerTime).Visible = True
					ImageLight.Item(5 + m_lPutFingerTime).BringToFront()
				Else
					bHide = True
				End If
			Case PT_GUIMSG_REMOVE_FINGER
				If m_lPutFingerTime > 0 Then
					For I = 9 To 11
						ImageLight.Item(I).Visible = False
						ImageLight.Item(I).SendToBack()
					Next I
					Call SoundC(7 + m_lPutFingerTime, 300)
					m_lPutFingerTime = 0
				End If
			Case PT_GUIMSG_KEEP_FINGER
				ImageLight.Item(2 + m_lPutFingerTime).Visible = True
				ImageLight.Item(2 + m_lPutFingerTime).BringToFront()
				
			Case PT_GUIMSG_NO_FINGER
				bHide = True
			Case PT_GUIMSG_CLEAN_SENSOR
				bHide = True
			Case PT_GUIMSG_TOO_SMALL, PT_GUIMSG_TOO_LEFT, PT_GUIMSG_TOO_RIGHT
				bHide = True
			Case PT_GUIMSG_TOO_LOW, PT_GUIMSG_TOO_HIGH
				bHide = True
			Case PT_GUIMSG_TOO_DRY, PT_GUIMSG_TOO_LIGHT
				bHide = True
			Case PT_GUIMSG_GOOD_IMAGE, PT_GUIMSG_GUI_FINISH_SUCCEED
				m_lPutFingerTime = 0
				Call BeepOK()
			Case PT_GUIMSG_BAD_QUALITY, PT_GUIMSG_GUI_FINISH_FAIL
				Call BeepNG()
		End Select
		' A repeated message blinks ImageLight(5 + m_lPutFingerTime) by toggling it, light 5 when
		' no placement is active; at placement 3 nothing blinks.
		If bHide = True Then
			Select Case m_lPutFingerTime
				Case 0, 1, 2
					iControl = ImageLight.Item(5 + m_lPutFingerTime)
					iControl.Visible = Not iControl.Visible
					If iControl.Visible = True Then
						iControl.BringToFront()
					Else
						iControl.SendToBack()
					End If
					iControl = Nothing
			End Select
		End If
		' Codes 0 to &H1A (26) each have a picture at the same index in picMessage (0 to 26);
		' higher codes leave picState unchanged.
		If (dwMessage >= PT_GUIMSG_GOOD_IMAGE) And (dwMessage <= PT_GUIMSG_GUI_FINISH_FAIL) Then
			picState.Image = picMessage.Item(dwMessage).Image
		End If
	End Sub
	
	Private Sub m_oSF500x_OnResult(ByVal szSource As String, ByVal iResult As Integer, ByVal szResult As String) Handles m_oSF500x.OnResult
		If iResult = 0 Then
			m_szResult = vbNullString
		Else
			m_szResult = "Error Code: " & CStr(iResult) & ", " & szResult
		End If
		
		' These two codes always show the timeout picture and text. Other errors are shown only
		' while m_bShowResult is set, which the timers do just around AutoScan.
		If (iResult = -1050) Or (iResult = -1041) Then
			picState.Image = ImageTimeout.Image
			Call ShowMsg(szResult)
		Else
			If m_bShowResult Then Call ShowMsg(szResult)
		End If
	End Sub
	
	Private Sub TimerCancel_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerCancel.Tick
		TimerCancel.Enabled = False
		Me.Close()
	End Sub
	
	Private Sub TimerClear_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerClear.Tick
		TimerClear.Enabled = False
		' After three seconds without a reader message the default prompt returns and the state
		' picture is cleared.
		labMessage.Text = GetString("M0067", "Processing, please wait ...")
		picState.Image = Nothing
	End Sub
	
	Private Sub TimerEnroll_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerEnroll.Tick
		Dim bCancel As Boolean
		Dim I As Integer
		Dim FingerBufferCount As Short
		
		
		bCancel = False
		
		' Disabled first so the timer cannot fire again while EnrollFinger blocks or DoEvents
		' pumps messages; each retry path re-enables it explicitly.
		TimerEnroll.Enabled = False
		If m_oSF500x Is Nothing Then
		Else
			If m_oSF500x.PortOpen = False Then
				m_bShowResult = True
				' m_bShowResult is raised only for this call so that AutoScan errors reach the
				' message line.
				Call m_oSF500x.AutoScan(-1, -1)
				m_bShowResult = False
			End If
		End If
		
		
		If m_oSF500x Is Nothing Then
			bCancel = True
		Else
			If m_oSF500x.PortOpen = True Then
				TimerClear.Enabled = True
				m_szResult = vbNullString
				Call ShowMsg("", GetString("M0068", "Enroll Finger"))
				If m_oSF500x.EnrollFinger(FingerBufferCount, m_bFingerBuffer, False) Then
					If (Not m_bCancel) Then
						If m_bVerify Then
							Call ShowMsg(GetString("M0069", "Wait..."), GetString("M0070", "Verify Finger"))
							If Not m_oSF500x.VerifyFinger(m_bFingerBuffer) Then
								
								
								Call BeepNG()
								Call ShowMsg(GetString("M0071", "Fail! Re-try Enroll Finger!"))
								' 300 passes of 5 ms keep the failure message up for about 1.5
								' seconds while the form stays responsive, then enrolment starts
								' again.
								For I = 1 To 300
									Call Sleep(5)
									Call System.Windows.Forms.Application.DoEvents()
									
								Next I
								TimerEnroll.Enabled = True
								' Skips the success block below, so no template is returned after
								' a failed check.
								bCancel = True
							End If
						End If
						If bCancel = False Then
							
							' The size is recomputed from the buffer; FingerID is always 0 here.
							With m_oResult
								'fingerID
								.AddValue(0, "FingerID")
								.AddValue(BytesSize(m_bFingerBuffer), "FingerBufferCount")
								.AddValue(m_bFingerBuffer, "FingerBuffers")
								.AddValue(m_oSF500x.MachineModal, "IssueMachine")
								.Result = True
								m_oResult.RaiseResult()
							End With
							Me.Close()
						End If
					End If
				Else
					If (Not m_bCancel) Then
						Call BeepNG()
						Call Sleep(10)
						Call System.Windows.Forms.Application.DoEvents()
						TimerEnroll.Enabled = True
					End If
				End If
			Else
				If (Not m_bCancel) Then
					Call ShowMsg(GetString("M0072", "Re-try open SmaFinger Reader"))
					Call Sleep(10)
					Call System.Windows.Forms.Application.DoEvents()
					TimerEnroll.Enabled = True
				End If
			End If
		End If
	End Sub
	
	Private Sub TimerIdentify_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerIdentify.Tick
		Dim iR As Short
		Dim I As Integer
		
		
		TimerIdentify.Enabled = False
		If m_oSF500x Is Nothing Then
		Else
			If m_oSF500x.PortOpen = False Then
				m_bShowResult = True
				Call m_oSF500x.AutoScan(-1, -1)
				m_bShowResult = False
			End If
		End If
		
		
		If m_oSF500x Is Nothing Then Exit Sub
		If m_oSF500x.PortOpen = True Then
			TimerClear.Enabled = True
			m_szResult = vbNullString
			
			Call ShowMsg(GetString("M0069", "Wait..."), GetString("M0073", "Identify"))
			iR = m_oSF500x.Identify(False)
			' -1 means no match, yet Result is still True, so callers must read IdentifyResult to
			' learn whether a finger matched.
			If iR = CShort(-1) Then
				If Not m_oResult Is Nothing Then
					With m_oResult
						.AddValue(False, "IdentifyResult")
						.AddValue(0, "FingerID")
						.Result = True
						m_oResult.RaiseResult()
					End With
				End If
				Me.Close()
			Else
				With m_oResult
					.AddValue(True, "IdentifyResult")
					.AddValue(iR, "FingerID")
					.Result = True
					m_oResult.RaiseResult()
				End With
				Me.Close()
			End If
		Else
			If Not m_bCancel Then
				m_oSF500x.PortOpen = False
				' MachineModal 0 is labelled SF500, any other value SF600.
				Call ShowMsg(GetString("M0074", "Re-try open ") & IIf(m_oSF500x.MachineModal = 0, "SF500", "SF600"))
				' Ten passes of 10 ms, about 100 ms, before the next retry.
				For I = 1 To 100 Step 10
					Call Sleep(10)
					Call System.Windows.Forms.Application.DoEvents()
				Next I
				TimerIdentify.Enabled = True
			End If
		End If
	End Sub
	
	Private Sub TimerVerify_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerVerify.Tick
		
		
		Dim I As Integer
		
		TimerVerify.Enabled = False
		If m_oSF500x Is Nothing Then
		Else
			If m_oSF500x.PortOpen = False Then
				m_bShowResult = True
				Call m_oSF500x.AutoScan(-1, -1)
				m_bShowResult = False
			End If
		End If
		
		
		If m_oSF500x Is Nothing Then Exit Sub
		If m_oSF500x.PortOpen = True Then
			TimerClear.Enabled = True
			m_szResult = vbNullString
			
			Call ShowMsg(GetString("M0069", "Wait..."), GetString("M0070", "Verify Finger"))
			' As with Identify, a mismatch still sets Result True; VerifyResult carries the
			' outcome.
			If Not m_oSF500x.VerifyFinger(m_bFingerBuffer) Then
				If Not m_oResult Is Nothing Then
					With m_oResult
						.AddValue(False, "VerifyResult")
						.Result = True
						m_oResult.RaiseResult()
					End With
				End If
				Me.Close()
			Else
				With m_oResult
					.AddValue(True, "VerifyResult")
					.Result = True
					m_oResult.RaiseResult()
				End With
				Me.Close()
			End If
		Else
			If Not m_bCancel Then
				m_oSF500x.PortOpen = False
				Call ShowMsg(GetString("M0074", "Re-try open ") & IIf(m_oSF500x.MachineModal = 0, "SF500", "SF600"))
				For I = 1 To 100 Step 10
					Call Sleep(10)
					Call System.Windows.Forms.Application.DoEvents()
				Next I
				TimerVerify.Enabled = True
			End If
		End If
	End Sub
End Class
