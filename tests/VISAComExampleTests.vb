' The tests share port 5025 of the loopback addresses and the display, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class VISAComExampleTests
    Const Played As String = "Channel 1001 plays trace_name: "

    <Fact>
    Public Sub FormShowsItsDefaults()
        Using driver As New FormDriver()
            ' Field finds each control anywhere on the form by name and fails unless exactly one
            ' control has that name.
            Dim texts As String() = {"gpibaddr", "Frequency", "StandardWave", "Points", "ChanNum", "TraceCycles", "Volt", "Offset"}.Select(Function(n) driver.Field(n).Text).ToArray()
            Assert.Equal({"GPIB0::9", "1e3", "SINusoid", "100", "1001", "INF", "5", "0"}, texts)
            Assert.Equal({"SINusoid", "SQUare", "TRIangle", "RAMP"}, CType(driver.Field("StandardWave"), ComboBox).Items.Cast(Of String)())
            Assert.All({"GPIBType", "InternalClock", "StandardWaveform", "ImmTrig"}, Sub(n) Assert.True(CType(driver.Field(n), RadioButton).Checked))
        End Using
    End Sub

    ''' <summary>Runs the steps against a stand-in; returns what the stand-in printed.</summary>
    Private Shared Function Execute(ByVal driver As FormDriver, ByVal ParamArray steps As String()) As String
        Using instrument As New Instrument()
            driver.Run(steps)
            Return instrument.StopAndRead()
        End Using
    End Function

    <Fact>
    Public Sub StandardWaveformOverGpibPlaysAsSet()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "StandardWave=SQUare", "Points=200", "Frequency=500", "Volt=3", "Offset=-1.5", "TraceCycles=10", "RunProg")
            ' The numbers here are the kept setting values, which SetChannels prints again in
            ' invariant form, so Volt=3 shows as gain 3 and Offset=-1.5 as offset -1.5.
            Assert.Contains(Played & "SQUare, 200 points; clock INTernal at 500 Hz; gain 3; offset -1.5; cycles 10; trigger IMMediate", received)
            Assert.Equal({"Trace Downloaded and excuted!"}, driver.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub UserTraceOverLanPlaysAsTyped()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "LANType", "lanaddr=TCPIP0::127.0.0.1", "UserWaveform", "PointsData=0.5, -0.25, 1, 0, -1", "RunProg")
            Assert.Contains(Played & "user points 0.5,-0.25,1,0,-1 (5 points); clock INTernal at 1000 Hz", received)
            Assert.Equal({"Trace Downloaded and excuted!"}, driver.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ClockSourcesExternalAndStep()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "ExternalClock", "ExtClkFreq=1e6", "ExtClkDivisor=20", "RunProg", "StepClock", "RunProg")
            Assert.Contains("SOURce:FUNCtion:CLOCk:EXTernal:DIVisor 20, (@1001)", received)
            Assert.Contains(Played & "SINusoid, 100 points; clock EXTernal divided by 20;", received)
            Assert.Contains(Played & "SINusoid, 100 points; clock STEP;", received)
            Assert.StartsWith("Be sure to connect a 10MHz or less clock signal", driver.Messages(0))
            Assert.StartsWith("Use the ""SOURce:FUNCtion:TRIGger:IMMediate"" command", driver.Messages(2))
        End Using
    End Sub

    <Fact>
    Public Sub TriggerSourcesManualAndExternal()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "ManTrig", "RunProg", "ExtTrig", "RunProg")
            ' There are two runs on one form, each with a different trigger source, and the report
            ' of each run shows the source it was given.
            Assert.Contains("; trigger MANual", received)
            Assert.Contains("; trigger EXTernal", received)
            Assert.StartsWith("Trace Downloaded; execute the trace using the ""SOURce:FUNCtion:TRIGGer:IMMediate (@1001)""", driver.Messages(0))
            Assert.StartsWith("Trace Downloaded; execute the trace by applying a trigger pulse at Pin 25", driver.Messages(1))
        End Using
    End Sub

    ''' <summary>
    ''' Each case gives the steps joined by semicolons, the text expected in the only message box
    ''' and, when not empty, a field as Name=text whose Text must read so after the check.
    ''' </summary>
    <Theory>
    <InlineData("Points=7", "use a value between 8 and 512,000.", "")>
    <InlineData("Points=12;Frequency=20000", "use a value equal or below: 16666.66666.", "Frequency=16666.66666")>
    <InlineData("TraceCycles=300", "use a value between 1 and 254, or INF/0", "TraceCycles=INF")>
    <InlineData("Volt=10;Offset=-7", "Gain/Offset values are larger than 16V", "")>
    <InlineData("ExternalClock;ExtClkFreq=20e6", "use a value between 1Hz and 10MHz.", "")>
    <InlineData("ExternalClock;ExtClkDivisor=10", "use a value greater and equal to: 50.", "")>
    <InlineData("UserWaveform;PointsData=0.5, 1.5, 0", "incorrect value ( 1.5)", "")>
    <InlineData("UserWaveform;PointsData=0, -2", "incorrect value ( -2)", "")>
    Public Sub ParameterChecksStopExecuteBeforeAnythingIsSent(ByVal steps As String, ByVal message As String, ByVal fieldAfter As String)
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, steps.Split(";"c).Concat({"RunProg"}).ToArray())
            Assert.DoesNotContain("*IDN?", received)
            Assert.Contains(message, driver.Messages.Single())
            ' For "Frequency=16666.66666", the field Frequency must now hold 16666.66666.
            If fieldAfter <> "" Then Assert.Equal(fieldAfter.Split("="c)(1), driver.Field(fieldAfter.Split("="c)(0)).Text)
        End Using
    End Sub

    <Fact>
    Public Sub NegativeOrBlankVoltageIsMendedAndTheRunGoesOn()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "Volt=-3", "Offset=", "RunProg")
            ' Volt=-3 must reach the instrument as gain 3 and a blank Offset as 0, and the run
            ' still ends with the success message after the warning.
            Assert.Contains("; gain 3; offset 0;", received)
            Assert.Equal({"No negative (-) values allowed for voltage levels; voltage value changed to positive.", "Trace Downloaded and excuted!"}, driver.Messages)
        End Using
    End Sub

    <Theory>
    <InlineData("GPIBType", "gpibaddr", "GPIB0::7", "127.0.0.1", "GPIB0::9")>
    <InlineData("USBType", "usbaddr", "USB0::2391::1287::MY1", "127.0.0.1", "USB0::2391::1287::<sn>")>
    <InlineData("LANType", "lanaddr", "TCPIP0::127.0.0.2", "127.0.0.2", "TCPIP0::<IP>")>
    Public Sub WrongInstrumentResetsTheAddressOfItsType(ByVal ioType As String, ByVal box As String, ByVal address As String, ByVal host As String, ByVal reset As String)
        Using driver As New FormDriver()
            Using other As New Instrument(host, "34970A")
                driver.Run(ioType, box & "=" & address, "RunProg")
                Assert.DoesNotContain("SYSTem:CTYPe?", other.StopAndRead())
            End Using
            Assert.Equal({"Incorrect instrument addressed; use the correct address."}, driver.Messages)
            Assert.Equal(reset, driver.Field(box).Text)
        End Using
    End Sub

    <Fact>
    Public Sub WrongModuleInTheChannelsSlotThenTheRightOne()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "ChanNum=2001", "RunProg", "ChanNum=1001", "RunProg")
            Assert.Contains("SYSTem:CTYPe? 2" & vbLf & "*IDN?", received)
            Assert.DoesNotContain("(@2001)", received)
            Assert.Equal({"Incorrect module in slot 2; select the correct slot.", "Trace Downloaded and excuted!"}, driver.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingTheIOTypeOpensANewSession()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "RunProg", "RunProg", "USBType", "usbaddr=USB0::2391::1287::MY1", "RunProg")
            ' There are three runs but only two *IDN? lines. The second GPIB run is expected to
            ' reuse its open session, while the switch to USB opens a new one that identifies the
            ' instrument again.
            Assert.Equal(2, received.Split(CChar(vbLf)).Count(Function(l) l = "*IDN?"))
            Assert.Equal(3, driver.Messages.Where(Function(m) m = "Trace Downloaded and excuted!").Count())
        End Using
    End Sub

    <Fact>
    Public Sub ManyPointsGetTheirLoadTimeAndTheRunCompletes()
        Using driver As New FormDriver()
            Dim received As String = Execute(driver, "Points=40000", "Frequency=5", "RunProg")
            ' SetChannels keeps Frequency=5 as the number 5, and the report prints it as 5 Hz.
            Assert.Contains(Played & "SINusoid, 40000 points; clock INTernal at 5 Hz", received)
            Assert.Equal({"Loading 40000 points into memory takes about: 2.2 seconds.", "Trace Downloaded and excuted!"}, driver.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub InstrumentErrorsAreShownThenTheProgramEnds()
        Using instrument As New Instrument()
            Dim child As Tuple(Of Integer, String) = FormDriver.RunInChild("ChanNum=1005", "RunProg")
            ' Exit code 0 means the program ended itself, since FormDriver.Main returns 3 only
            ' when the steps finish without that happening. The child's output serves as the
            ' failure text.
            Assert.True(child.Item1 = 0, child.Item2)
            ' Splitting on the whole message text gives one more piece than there are matches, so
            ' ten pieces less one means nine -222 errors were shown. Each match comes from
            ' FormDriver's "Message: " console line.
            Assert.Equal(9, child.Item2.Split({"Message: Error Number: -222" & vbLf & "Error Message: -222,""Data out of range"""}, StringSplitOptions.None).Length - 1)
            Assert.DoesNotContain("Trace Downloaded", child.Item2)
            Assert.EndsWith("SYSTem:ERRor?" & vbLf & "*CLS" & vbLf & "*CLS", instrument.StopAndRead())
        End Using
    End Sub

    <Fact>
    Public Sub ExitClearsStatusAndEnds()
        Using instrument As New Instrument()
            Dim child As Tuple(Of Integer, String) = FormDriver.RunInChild("RunProg", "EndProg")
            Assert.True(child.Item1 = 0, child.Item2)
            Assert.EndsWith("SYSTem:ERRor?" & vbLf & "*CLS", instrument.StopAndRead())
        End Using
    End Sub

    <Fact>
    Public Sub RefusedConnectionShowsTheExceptionAndEnds()
        Dim child As Tuple(Of Integer, String) = FormDriver.RunInChild("RunProg")
        Assert.True(child.Item1 = 0, child.Item2)
        Assert.Contains("Message: System.Net.Sockets.SocketException", child.Item2)
        Assert.Contains("Connection refused", child.Item2)
    End Sub
End Class
