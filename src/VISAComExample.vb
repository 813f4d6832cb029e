' A Windows Forms program that loads a waveform trace into one channel of a module over a VISA
' session and starts it. Clicking Run calls RunProgram, which first runs Parameters to validate
' the form and fill the shared fields ClockSource, DivisorVal, PointsVal and NCycles. It then
' calls OpenPort only when no session is open, sends the SCPI setup through DacMod, waits on *OPC?
' and ends with Check_Error. The connected flag and DacMod are shared by every method. Any caught
' exception, any reported instrument error and the End button all go through End, which terminates
' the whole process.
Imports Ivi.Visa.Interop

Public Class VISAComExample

	'mgr viene usata da VISA per gestire le risorse
    Dim DacMod As FormattedIO488
    Dim rm As ResourceManager
    ''' <summary>
    ''' Resource manager that OpenPort creates and uses to open the VISA address.
    ''' </summary>
    Dim mgr As ResourceManager
    ''' <summary>
    ''' True only after OpenPort has checked the identity reply. It is cleared whenever the session
    ''' is closed, and it decides whether RunProgram reconnects and whether the error paths send
    ''' *CLS before exiting.
    ''' </summary>
    Dim connected As Boolean = False
    Dim ReturnedData As String
    ''' <summary>
    ''' Set by Parameters to the SCPI clock keyword that RunProgram's Select Case matches on; if no
    ''' clock option is checked it keeps its previous value.
    ''' </summary>
    Dim ClockSource As String
    Dim DivisorVal As String
    ''' <summary>
    ''' Point count held as text. For a user waveform it is counted from the entered data, not taken
    ''' from the Points box.
    ''' </summary>
    Dim PointsVal As String
    Dim NCycles As String
    Dim SlotNum As String

	''' <summary>
	''' STAThread is needed because Windows Forms and the COM-based VISA objects run on a
	''' single-threaded apartment.
	''' </summary>
	<STAThread()> Public Shared Sub Main()
		Application.Run(New VISAComExample())
	End Sub

	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

	''' <summary>
	''' Sets the same visibility that the InternalClock, StandardWaveform and ImmTrig CheckedChanged
	''' handlers produce, so the form opens in the internal-clock, standard-shape, immediate-trigger
	''' layout.
	''' </summary>
	Private Sub VISAComExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		WaveformLabel.Visible = True
		Frequency.Visible = True
		StandardWave.Visible = True
		TraceFreqLbl.Visible = True
		TraceFreqLbl1.Visible = True
		StepLbl.Visible = False
		PointsLabel.Visible = False
		PointsData.Visible = False
		ExtClkLabel.Visible = False
		ExtClkFreq.Visible = False
		ExtClkInfoLbl.Visible = False
		DivisorLabel.Visible = False
		ExtClkDivisor.Visible = False
		ManTrigLbl.Visible = False
		ImmTrigLbl.Visible = True
		ExtTrigLbl.Visible = False

		'Populate the Wavetype box
		With StandardWave
			.Items.Clear()
			' The item text is sent unchanged as the function keyword in RunProgram, so each entry
			' must stay a valid SCPI keyword.
			.Items.Add("SINusoid")
			.Items.Add("SQUare")
			.Items.Add("TRIangle")
			.Items.Add("RAMP")
		End With

		connected = False

	End Sub

	'Sub to run the program

	Private Sub RunProgram()
        Dim WaveType As String
        Dim TraceTime As Single
        Dim QueryTimeOut As Integer
        Try
            ' Validation runs before any connection or command, so bad input never reaches the
            ' instrument, and it also fills the shared fields used below.
            If Not Parameters() Then Exit Sub
            If Not connected Then
                If Not OpenPort() Then Exit Sub
            End If
            ' Keeps only the first character of the channel text, so "1001" gives slot "1". An
            ' empty channel box makes Remove throw, and the Catch then ends the program.
            SlotNum = ChanNum.Text.Remove(1, (Len(ChanNum.Text) - 1))
            'Get slot number and quick check to make sure that the correct module is in the given slot (make sure the identity string contains "34951A".
            With DacMod
                ' The card type in the slot must contain the expected model string. Otherwise the
                ' session is closed and connected is cleared so the next run reconnects from
                ' scratch.
                .WriteString("SYSTem:CTYPe? " & SlotNum)
                ReturnedData = .ReadString()
                If InStr(ReturnedData, "34951A") = 0 Then
                    MsgBox("Incorrect module in slot " & SlotNum & "; select the correct slot.", vbCritical, "34951A Example Program")
                    .IO.Close()
                    connected = False
                    Exit Sub
                End If
                .WriteString("SYST:CPON " & SlotNum) 'Clear the protection bit (just in case).
                'Download and name the waveform. 
                If StandardWaveform.Checked = True Then
                    WaveType = StandardWave.Text
                    ' Builds a standard shape with PointsVal points under the fixed name
                    ' trace_name, which the next command assigns to the channel.
                    .WriteString("TRACe:DATA:FUNCtion " & SlotNum & "," & WaveType & ", trace_name, " & PointsVal)
                Else
                    ' User data is sent as the comma-separated text typed in the box, after
                    ' Parameters has range-checked each value.
                    .WriteString("TRACe:DATA " & SlotNum & ", trace_name, " & PointsData.Text)
                End If
                .WriteString("SOURce:FUNCtion:TRACe:NAME trace_name, (@" & ChanNum.Text & ")")
                Select Case ClockSource
                    Case "INTernal"
                        .WriteString("SOURce:FUNCtion:CLOCk:SOURce INTernal, (@" & ChanNum.Text & ")")
                        .WriteString("SOURce:FUNCtion:FREQuency " & Frequency.Text & ", " & "(@" & ChanNum.Text & ")")
                    Case "EXTernal"
                        ' Only the divisor goes to the instrument; the external clock frequency
                        ' entered on the form is used only for validation in Parameters.
                        MsgBox("Be sure to connect a 10MHz or less clock signal to pin 24 of the module's D-sub connector.", vbOKOnly + vbInformation, "34951A Example Program")
                        .WriteString("SOURce:FUNCtion:CLOCk:SOURce EXTernal, (@" & ChanNum.Text & ")")
                        .WriteString("SOURce:FUNCtion:CLOCk:EXTernal:DIVisor " & ExtClkDivisor.Text & ", (@" & ChanNum.Text & ")")
                    Case "STEP"
                        MsgBox("Use the ""SOURce:FUNCtion:TRIGger:IMMediate"" command to step through the data points.", vbOKOnly + vbInformation, "34951A Example Program")
                        .WriteString("SOURce:FUNCtion:CLOCk:SOURce STEP, (@" & ChanNum.Text & ")")
                End Select
                ' Gain and offset are sent as typed, so a negative offset keeps its sign here even
                ' though Parameters drops it for the 16 V check.
                .WriteString("SOURce:FUNCtion:VOLTage:GAIN " & Volt.Text & ", (@" & ChanNum.Text & ")")
                .WriteString("SOURce:FUNCtion:VOLTage:OFFSet " & Offset.Text & ", (@" & ChanNum.Text & ")")
                .WriteString("SOURce:FUNCtion:TRACe:NCYCles " & NCycles & ", (@" & ChanNum.Text & ")")
                ' These tests are independent; the three trigger options each send their own
                ' command when checked.
                If ImmTrig.Checked = True Then
                    .WriteString("SOURce:FUNCtion:TRIGger:SOURce IMMediate, (@" & ChanNum.Text & ")") 'Select the trigger source
                End If
                If ManTrig.Checked = True Then
                    .WriteString("SOURce:FUNCtion:TRIGger:SOURce MANual, (@" & ChanNum.Text & ")") 'Select the trigger source
                End If
                If ExtTrig.Checked = True Then
                    .WriteString("SOURce:FUNCtion:TRIGger:SOURce EXTernal, (@" & ChanNum.Text & ")") 'Select the trigger source
                End If

                'Change the query timeout if downloading a lot of points.
                If Val(PointsVal) > 30000 Then
                    ' Load time is estimated at 18182 points per second. For 512000 points this
                    ' gives 28.16, rounded to 28.2 s, and a timeout of (28.2 + 1) * 1000 = 29200
                    ' ms.
                    TraceTime = Val(PointsVal) / 18182
                    TraceTime = Math.Round(TraceTime, 1)
                    MsgBox("Loading " & PointsVal & " points into memory takes about: " & TraceTime.ToString & " seconds.", vbOKOnly + vbInformation, "34951A Example Program")
                    Me.Refresh()
                    QueryTimeOut = (TraceTime + 1) * 1000 'In ms and 1 sec longer than expected. 
                    .IO.Timeout = QueryTimeOut
                End If

                'Turn channel output on and enable trace execution.
                .WriteString("OUTPut:STATe ON, (@" & ChanNum.Text & ")")
                .WriteString("SOURce:FUNCtion:ENABle ON, (@" & ChanNum.Text & ")")
                'Wait until the trace is download to check for errors. 
                .WriteString("*OPC?")
                ReturnedData = .ReadString
                ' Restored after every run, whether or not the timeout was raised above.
                .IO.Timeout = 2000 'change timeout back to normal.  
            End With
            'Check the error queue
            EndProg.Focus()
            ' If Check_Error finds any error it calls End_Prog, which ends the process, so the
            ' success messages below appear only when the error queue was empty.
            Check_Error()
            If ImmTrig.Checked = True Then
                MsgBox("Trace Downloaded and excuted!", vbOKOnly + vbExclamation, "34951A Example Program")
            End If
            If ManTrig.Checked = True Then
                MsgBox("Trace Downloaded; execute the trace using the ""SOURce:FUNCtion:TRIGGer:IMMediate (@" & ChanNum.Text & ")"" command to execute the waveform.", vbOKOnly + vbExclamation, "34951A Example Program")
            End If
            If ExtTrig.Checked = True Then
                MsgBox("Trace Downloaded; execute the trace by applying a trigger pulse at Pin 25 on the module's D-Sub connector.", vbOKOnly + vbExclamation, "34951A Example Program")
            End If
        Catch e As Exception
            ' Any failure shows the exception text, sends *CLS and closes the session if one is
            ' open, then terminates the application.
            MsgBox(e.ToString)
            If connected Then End_Prog()
            End
        End Try
        Exit Sub
    End Sub

	'Sub to check parameters
	Public Function Parameters() As Boolean
		' Returns False after showing a message for the first check that fails, and True only when
		' all checks pass. Along the way it fills the shared fields and may rewrite the Frequency,
		' TraceCycles, Volt and Offset boxes.
		Dim TempVal As Long
		Dim CommaPos As Integer
		Dim MinPointCount As Integer
		Dim WholeString As String
        Dim SinglePoint As String
		Dim ClockFreqVal As Double
        Dim CnvtToFreq As Double

		'Check for gain value and offset value ensuring that sum < 16 V.
		'Also, assign a value to PointsVal for use elsewhere in the program.

		'first, check value for the clock.
		Try
		If InternalClock.Checked = True Then ClockSource = "INTernal"
		If StepClock.Checked = True Then ClockSource = "STEP"
		If ExternalClock.Checked = True Then
			' Val gives 0 for non-numeric text, so such input fails the 1 Hz lower bound.
			ClockFreqVal = Val(ExtClkFreq.Text)
			If ClockFreqVal < 1 Or ClockFreqVal > 10e6 Then
				MsgBox("Incorrect external clock frequency value entered; use a value between 1Hz and 10MHz.", vbCritical, "34951A Example Program")
				Return False
			End If
			'Also check the divisor value.
			DivisorVal = ExtClkDivisor.Text
			' The divisor must be at least the clock divided by 200000. At 10 MHz that is 50,
			' which keeps the point rate at or below 200000 per second.
			If (ClockFreqVal / 200000) > Val(DivisorVal) Then
				MsgBox("Incorrect divisor value entered; use a value greater and equal to: " & (ClockFreqVal / 200000).ToString & ".", vbCritical, "34951A Example Program")
				Return False
			End If
			ClockSource = "EXTernal"
		End If

        'Confirm waveform points are within +/- 1 volt with a comma or period at the end of each value.
        If UserWaveform.Checked = True Then
            TempVal = 0
            WholeString = PointsData.Text
            ' Each value before a comma is checked against ±1. For "0.5,-1,1" the loop runs twice,
            ' leaves "1" for the check below, and the count ends at 3. Val of an empty entry is 0,
            ' so empty entries pass.
            Do While InStr(WholeString, ",") <> 0
                CommaPos = InStr(WholeString, ",")
                ' InStr is 1-based and Substring is 0-based, so CommaPos - 1 characters is exactly
                ' the text before the comma; Remove(0, CommaPos) then drops the value and its
                ' comma.
                SinglePoint = WholeString.Substring(0, (CommaPos - 1))
                If Val(SinglePoint) > 1 Or Val(SinglePoint) < -1 Then
                    MsgBox("Trace Data includes an incorrect value (" & SinglePoint & "); enter the correct data values.", vbCritical, "34951A Example Program")
                    Return False
                End If
                WholeString = WholeString.Remove(0, CommaPos)
                TempVal = TempVal + 1
            Loop

            'If the last entry isn't acceptable (period at end of string and then a blank value), then error.
            If Val(WholeString) > 1 Or Val(WholeString) < -1 Then
                MsgBox("Trace Data includes an incorrect value (" & WholeString & "); enter the correct data values.", vbCritical, "34951A Example Program")
                Return False
            End If

            'If the comma was present at the end of the string, add one to get the number of points.
            TempVal = TempVal + 1 'To get the actual number of points.
            PointsVal = TempVal.ToString
            ' User data needs at least 2 points and standard shapes at least 8; both are capped at
            ' 512000 below.
            MinPointCount = 2
        Else
            PointsVal = Points.Text
            MinPointCount = 8
        End If

        '''Now, check the points value from 8 to 512,000.
        TempVal = (Val(PointsVal))
        If TempVal < MinPointCount Or TempVal > 512000 Then
            MsgBox("Incorrect number of points selected; use a value between " & MinPointCount.ToString & " and 512,000.", vbCritical, "34951A Example Program")
            Return False
        End If

        '''Next, check the trace frequency.
        'First find the max allowable frequency and then figure out what is being entered, it the entered frequency is
        'greater error out. 

        ' Only the internal clock uses the trace frequency; EXTernal and STEP leave it hidden.
        If InternalClock.Checked = True Then
            ' The highest trace frequency is 200000 points per second divided by the point count,
            ' so 1000 points allows 200 Hz.
            WholeString = ((200000 / Val(PointsVal)).ToString) 'No more than 200,000 points can be 'transferred per second.
            ' CType throws on non-numeric text, unlike Val.
            CnvtToFreq = CType(Frequency.Text, Double)
            If CnvtToFreq > Val(WholeString) Then 'What was entered by the user?
                'Change value to something acceptible.
                ClockFreqVal = Math.Round(Val(WholeString), 5) '5 decimal places.
                WholeString = ClockFreqVal.ToString
                SinglePoint = WholeString.Substring((Len(WholeString) - 1), 1) 'Last character is the one we will need to change.
                If Val(SinglePoint) > 5 Then
                    SinglePoint = (Val(SinglePoint) - 1).ToString
                End If
                WholeString = WholeString.Remove(Len(WholeString) - 1, 1) & SinglePoint
                MsgBox("Incorrect frequency entered; use a value equal or below: " & WholeString & ".", vbCritical, "34951A Example Program")
                Frequency.Text = WholeString
                Return False
            End If
        End If

		NCycles = TraceCycles.Text
		' Val("INF") is 0, so "INF" passes the range test. Only numbers outside 0 to 254 get here,
		' and they are replaced with INF.
		If Val(NCycles) < 0 Or Val(NCycles) > 254 Then
			If NCycles <> "INF" Then
				MsgBox("Incorrect number of cycles entered; use a value between 1 and 254, or INF/0 (for continous).", vbCritical, "34951A Example Program")
				TraceCycles.Text = "INF"
				Return False
			End If
		End If
		WholeString = Volt.Text

		'First check values for blanks.
		If WholeString = Nothing Then
			WholeString = "0"
			Volt.Text = WholeString
		End If
		'Then for a '-'.
		If (InStr(WholeString, "-")) <> 0 Then
			MsgBox("No negative (-) values allowed for voltage levels; voltage value changed to positive.", vbOKOnly + vbInformation, "34951A Example Program")
			' Removes leading characters while any '-' remains, so "-3" becomes "3" and the box is
			' updated.
			While InStr(WholeString, "-") <> 0
				WholeString = WholeString.Remove(0, 1)
			End While
			Volt.Text = WholeString
		End If

		WholeString = Offset.Text
		If WholeString = Nothing Then
			WholeString = "0"
			Offset.Text = WholeString
		End If

		' This strips the sign only from a local copy; Offset.Text keeps it, and only the
		' magnitude is used in the sum below.
		While InStr(WholeString, "-") <> 0
			WholeString = Mid(WholeString, 2, Len(WholeString))
		End While

		' Uses magnitudes, so gain 10 with offset "-7" gives 17 and fails. CType throws on
		' non-numeric offset text, and the Catch ends the program.
		If CType(WholeString, Double) + Val(Volt.Text) > 16 Then
			MsgBox("Gain/Offset values are larger than 16V; make the appropriate adjustments.", vbCritical, "34951A Example Program")
			Return False
		End If
		Return True
		Catch e As Exception
			MsgBox(e.ToString)
			End
		End Try
	End Function

	''' <summary>
	''' Returns True only after the identity reply is checked, and that is the only place connected
	''' becomes True.
	''' </summary>
	Public Function OpenPort() As Boolean
		Dim VISAAddress As String
		Try
			'If an open connection exist, close it
            If connected = True Then DacMod.IO.Close()
			'Create a new VISA session to communicate with the instrument
			mgr = New ResourceManager
			' A new session object is created on every call, after any open one has been closed
			' above.
			DacMod = New FormattedIO488
			If GPIBType.Checked = True Then
				VISAAddress = gpibaddr.Text.ToUpper & "::INSTR"
			End If
			If USBType.Checked = True Then
				' The USB address gets interface number 0 and the LAN address gets the inst0
				' device name. If no interface is checked the address stays Nothing, Open throws
				' and the Catch ends the program.
				VISAAddress = usbaddr.Text.ToUpper & "::0" & "::INSTR"
			End If
			If LANType.Checked = True Then
				VISAAddress = lanaddr.Text & "::inst0" & "::INSTR"
			End If
			DacMod.IO = mgr.Open(VISAAddress)

			'attempts to send *IDN? WITH NO PARAM 
			With DacMod
				.WriteString("*IDN?")
				ReturnedData = .ReadString
			End With
			' If the frame's identity is wrong, the address box for the chosen interface is reset
			' to a template, the session is closed and the caller stops.
			If InStr(ReturnedData, "34980A") = 0 Then
				MsgBox("Incorrect instrument addressed; use the correct address.", vbCritical, "34950A Example Program")
                        If GPIBType.Checked = True Then
                            gpibaddr.Text = "GPIB0::9"
                            gpibaddr.Refresh()
                        End If
                        If USBType.Checked = True Then
                            usbaddr.Text = "USB0::2391::1287::<sn>"
                            usbaddr.Refresh()
                        End If
                        If LANType.Checked = True Then
                            lanaddr.Text = "TCPIP0::<IP>"
                            lanaddr.Refresh()
                        End If
				DacMod.IO.Close()
				connected = False
				Return False
			End If
			connected = True
			Return True
		Catch e As Exception
			MsgBox(e.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Function

	''' <summary>
	''' Drains the instrument error queue, showing each entry. If any entry was shown it clears
	''' status and ends the program.
	''' </summary>
	Public Sub Check_Error()
		Dim NumbErr As Integer
		Dim ReturnedVals As String
        Dim ErrMsg As String
        Dim TempVal As Integer
		Try
			With DacMod
				.WriteString("SYSTem:ERRor?")
				ReturnedVals = .ReadString
			End With
			' Val reads only the leading number of a reply such as -113,"Undefined header", and a
			' reply of 0 means the queue is empty.
			NumbErr = Val(ReturnedVals)
            TempVal = 0
			While NumbErr <> 0
                TempVal = 1
				ErrMsg = "Error Number: " & Str(NumbErr) & vbLf & "Error Message: " & ReturnedVals
				MsgBox(ErrMsg, vbOKOnly + vbInformation, "34951A Example Program")
				With DacMod
					.WriteString("SYSTem:ERRor?")
					ReturnedVals = .ReadString
				End With
				NumbErr = Val(ReturnedVals)
			End While
            ' TempVal is used as a flag; any non-zero value counts as True.
            If TempVal Then
                DacMod.WriteString("*CLS")
                End_Prog()
            End If
		Catch e As Exception
			MsgBox(e.ToString)
			If connected Then End_Prog()
			End
		End Try
	End Sub


	''' <summary>
	''' The *CLS and close are sent only while a session is open, but End terminates the process in
	''' every case, so no caller continues after this call.
	''' </summary>
	Public Sub End_Prog()
        If connected Then
            With DacMod
                .WriteString("*CLS")  'Clear the status bit
                .IO.Close()
            End With
        End If
		End
	End Sub

	Private Sub RunProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunProg.Click
		RunProgram()
	End Sub
	Private Sub EndProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndProg.Click
		End_Prog()
	End Sub
	''' <summary>
	''' The point count comes from the entered data in this mode, so the Points entry is disabled
	''' and the data box is shown instead.
	''' </summary>
	Private Sub UserWaveform_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserWaveform.CheckedChanged
		StandardWave.Visible = False
		WaveformLabel.Visible = False
		NumPointsLbl.Enabled = False
		Points.Enabled = False
		PointSizeLbl.Enabled = False
		PointsLabel.Visible = True
		PointsData.Visible = True
	End Sub

	Private Sub StandardWaveform_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StandardWaveform.CheckedChanged
		StandardWave.Visible = True
		WaveformLabel.Visible = True
		NumPointsLbl.Enabled = True
		Points.Enabled = True
		PointSizeLbl.Enabled = True
		PointsLabel.Visible = False
		PointsData.Visible = False
	End Sub
	Private Sub InternalClock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InternalClock.CheckedChanged
		ExtClkLabel.Visible = False
		ExtClkFreq.Visible = False
		ExtClkInfoLbl.Visible = False
		DivisorLabel.Visible = False
		ExtClkDivisor.Visible = False
		StepLbl.Visible = False
		TraceFreqLbl.Visible = True
		Frequency.Visible = True
		TraceFreqLbl1.Visible = True
	End Sub

	Private Sub ExternalClock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExternalClock.CheckedChanged
		TraceFreqLbl.Visible = False
		Frequency.Visible = False
		TraceFreqLbl1.Visible = False
		StepLbl.Visible = False
		ExtClkLabel.Visible = True
		ExtClkFreq.Visible = True
		ExtClkInfoLbl.Visible = True
		DivisorLabel.Visible = True
		ExtClkDivisor.Visible = True
	End Sub

	Private Sub StepClock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StepClock.CheckedChanged
		TraceFreqLbl.Visible = False
		Frequency.Visible = False
		TraceFreqLbl1.Visible = False
		ExtClkLabel.Visible = False
		ExtClkFreq.Visible = False
		ExtClkInfoLbl.Visible = False
		DivisorLabel.Visible = False
		ExtClkDivisor.Visible = False
		StepLbl.Visible = True
	End Sub

	Private Sub ImmTrig_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImmTrig.CheckedChanged
		ManTrigLbl.Visible = False
		ExtTrigLbl.Visible = False
		ImmTrigLbl.Visible = True
	End Sub

	Private Sub ManTrig_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ManTrig.CheckedChanged
		ImmTrigLbl.Visible = False
		ExtTrigLbl.Visible = False
		ManTrigLbl.Visible = True
	End Sub

	Private Sub ExtTrig_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExtTrig.CheckedChanged
		ImmTrigLbl.Visible = False
		ManTrigLbl.Visible = False
		ExtTrigLbl.Visible = True
	End Sub

	''' <summary>
	''' CheckedChanged fires on the button losing its check as well as gaining it. Because connected
	''' is cleared at once, a switch of interface closes the session only once, and the next run
	''' reopens it at the new address.
	''' </summary>
	Private Sub GPIBType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GPIBType.CheckedChanged
        If connected = True Then DacMod.IO.Close()
		connected = False
		Exit Sub
	End Sub
	Private Sub USBType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles USBType.CheckedChanged
        If connected = True Then DacMod.IO.Close()
		connected = False
		Exit Sub
	End Sub
	Private Sub LANType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LANType.CheckedChanged
        If connected = True Then DacMod.IO.Close()
		connected = False
		Exit Sub
	End Sub
End Class
