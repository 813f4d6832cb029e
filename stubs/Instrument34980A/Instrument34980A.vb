' Stand-in for the instrument: a 34980A mainframe with a 34951A module in slot 1 and the other
' slots empty. It is no rebuild of the instrument; it lets the example program run here. It takes
' the SCPI commands the program sends on port 5025, one connection at a time, prints each command
' line, keeps what each channel is set to, queues SCPI errors and prints what a channel plays
' when it is enabled.
' Usage: Instrument34980A [address, 127.0.0.1 by default] [model, 34980A by default]

Module Instrument
    Const ModuleSlot As String = "1"
    Const Number As String = "#"

    ReadOnly ErrorTexts As New Dictionary(Of Integer, String) From {
        {-104, "Data type error"}, {-109, "Missing parameter"}, {-113, "Undefined header"},
        {-222, "Data out of range"}, {-224, "Illegal parameter value"}}

    ' The channel settings and the values each takes: its choices, Number, or for the trace name
    ' none (any downloaded trace).
    ReadOnly Settings As New Dictionary(Of String, String()) From {
        {"SOURce:FUNCtion:TRACe:NAME", {}},
        {"SOURce:FUNCtion:CLOCk:SOURce", {"INTernal", "EXTernal", "STEP"}},
        {"SOURce:FUNCtion:FREQuency", {Number}},
        {"SOURce:FUNCtion:CLOCk:EXTernal:DIVisor", {Number}},
        {"SOURce:FUNCtion:VOLTage:GAIN", {Number}},
        {"SOURce:FUNCtion:VOLTage:OFFSet", {Number}},
        {"SOURce:FUNCtion:TRACe:NCYCles", {"INFinity", Number}},
        {"SOURce:FUNCtion:TRIGger:SOURce", {"IMMediate", "MANual", "EXTernal"}},
        {"OUTPut:STATe", {"ON", "OFF"}},
        {"SOURce:FUNCtion:ENABle", {"ON", "OFF"}}}

    Dim model As String = "34980A"
    ''' <summary>
    ''' The queue here grows without bound. A SCPI instrument keeps an error queue of fixed depth
    ''' and, when it is full, puts -350 "Queue overflow" in place of the newest error.
    ''' </summary>
    ReadOnly errors As New Queue(Of String)
    ' Trace name to what it holds, such as "SINusoid, 100 points".
    ReadOnly traces As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' Channel of the 34951A to its settings.
    ReadOnly channels As New Dictionary(Of String, Dictionary(Of String, String))

    Sub Main(ByVal args As String())
        Dim address As String = If(args.Length > 0, args(0), "127.0.0.1")
        If args.Length > 1 Then model = args(1)
        For channel As Integer = 1001 To 1004
            channels(channel.ToString()) = New Dictionary(Of String, String)
        Next
        Dim listener As New TcpListener(IPAddress.Parse(address), 5025)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Console.WriteLine(model & " stand-in listening on " & address & ":5025")
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), reader As New StreamReader(client.GetStream())
                Dim writer As New StreamWriter(client.GetStream()) With {.NewLine = vbLf, .AutoFlush = True}
                Try
                    Dim line As String = reader.ReadLine()
                    While line IsNot Nothing
                        Console.WriteLine(line)
                        Dim reply As String = Execute(line.Trim())
                        If reply IsNot Nothing Then writer.WriteLine(reply)
                        line = reader.ReadLine()
                    End While
                Catch e As IOException
                    Console.WriteLine("Connection lost: " & e.Message)
                End Try
            End Using
        Loop
    End Sub

    ''' <summary>Carries out one command line and returns the reply to a query, else Nothing.</summary>
    Function Execute(ByVal line As String) As String
        Dim space As Integer = line.IndexOf(" "c)
        Dim header As String = If(space < 0, line, line.Substring(0, space))
        Dim rest As String = If(space < 0, "", line.Substring(space + 1))
        ' A channel list such as (@1001,1002) comes last.
        Dim channelList As String() = {}
        Dim at As Integer = rest.IndexOf("(@")
        If at >= 0 Then
            channelList = rest.Substring(at + 2).TrimEnd(")"c).Split(","c).Select(Function(c) c.Trim()).ToArray()
            rest = rest.Substring(0, at).Trim().TrimEnd(","c)
        End If
        Dim params As String() = If(rest.Trim() = "", {}, rest.Split(","c).Select(Function(p) p.Trim()).ToArray())
        Try
            Select Case True
                Case Matches(header, "*IDN?") : Return "STAND-IN," & model & ",SN000001,1.0"
                ' This answers 1 at once. Under IEEE 488.2 the query answers only when all pending
                ' operations are complete, and this stub keeps nothing pending.
                Case Matches(header, "*OPC?") : Return "1"
                ' This clears only the error queue. Under IEEE 488.2, *CLS also clears the status
                ' event registers, which this stub does not keep.
                Case Matches(header, "*CLS") : errors.Clear()
                Case Matches(header, "SYSTem:ERRor?") : Return If(errors.Count > 0, errors.Dequeue(), "+0,""No error""")
                Case Matches(header, "SYSTem:CTYPe?")
                    Return If(params(0) = ModuleSlot, "STAND-IN,34951A,SN000002,1.0", "STAND-IN,0,0,0")
                Case Matches(header, "SYSTem:CPON") : HoldsModule(params(0))
                Case Matches(header, "TRACe:DATA:FUNCtion")
                    Dim shape As String = {"SINusoid", "SQUare", "TRIangle", "RAMP"}.FirstOrDefault(Function(c) Matches(params(1), c))
                    Dim points As Integer
                    If Not HoldsModule(params(0)) Then
                    ElseIf shape Is Nothing Then
                        Fail(-224)
                    ElseIf Not Integer.TryParse(params(3), points) Then
                        Fail(-104)
                    ElseIf points < 8 Or points > 512000 Then
                        Fail(-222)
                    Else
                        traces(params(2)) = shape & ", " & points & " points"
                    End If
                Case Matches(header, "TRACe:DATA")
                    Dim values As String() = params.Skip(2).ToArray()
                    Dim numbers As Double?() = values.Select(AddressOf ParseNumber).ToArray()
                    If Not HoldsModule(params(0)) Then
                    ElseIf numbers.Any(Function(n) Not n.HasValue) Then
                        Fail(-104)
                    ElseIf values.Length < 2 Or values.Length > 512000 Or numbers.Any(Function(n) Math.Abs(n.Value) > 1) Then
                        Fail(-222)
                    Else
                        traces(params(1)) = "user points " & String.Join(",", values) & " (" & values.Length & " points)"
                    End If
                Case Else
                    Dim setting As String = Settings.Keys.FirstOrDefault(Function(s) Matches(header, s))
                    If setting Is Nothing Then Fail(-113) Else SetChannels(setting, params(0), channelList)
            End Select
        Catch e As IndexOutOfRangeException
            Fail(-109)
        End Try
        Return Nothing
    End Function

    ''' <summary>Sets a channel setting on each listed channel, and reports a channel that is enabled.</summary>
    Sub SetChannels(ByVal setting As String, ByVal value As String, ByVal channelList As String())
        Dim choices As String() = Settings(setting)
        Dim named As String = choices.FirstOrDefault(Function(c) c <> Number AndAlso Matches(value, c))
        Dim numeric As Double? = ParseNumber(value)
        If choices.Length = 0 Then
            If Not traces.ContainsKey(value) Then Fail(-224) : Return
        ElseIf named IsNot Nothing Then
            value = named
        ElseIf choices.Contains(Number) And numeric.HasValue Then
            value = numeric.Value.ToString(CultureInfo.InvariantCulture)
        Else
            Fail(If(choices.Contains(Number), -104, -224)) : Return
        End If
        For Each channel As String In channelList
            If Not channels.ContainsKey(channel) Then Fail(-222) : Continue For
            channels(channel)(setting) = value
            If setting = "SOURce:FUNCtion:ENABle" And value = "ON" Then Console.WriteLine(Playing(channel))
        Next
    End Sub

    Function Playing(ByVal channel As String) As String
        Dim kept As Dictionary(Of String, String) = channels(channel)
        Dim get_ As Func(Of String, String) = Function(s) If(kept.ContainsKey(s), kept(s), "not set")
        Dim trace As String = get_("SOURce:FUNCtion:TRACe:NAME")
        Dim clock As String = get_("SOURce:FUNCtion:CLOCk:SOURce")
        If clock = "INTernal" Then clock &= " at " & get_("SOURce:FUNCtion:FREQuency") & " Hz"
        If clock = "EXTernal" Then clock &= " divided by " & get_("SOURce:FUNCtion:CLOCk:EXTernal:DIVisor")
        Return "Channel " & channel & " plays " & trace & ": " & If(traces.ContainsKey(trace), traces(trace), "no trace") &
            "; clock " & clock & "; gain " & get_("SOURce:FUNCtion:VOLTage:GAIN") & "; offset " & get_("SOURce:FUNCtion:VOLTage:OFFSet") &
            "; cycles " & get_("SOURce:FUNCtion:TRACe:NCYCles") & "; trigger " & get_("SOURce:FUNCtion:TRIGger:SOURce")
    End Function

    ''' <summary>True when the slot holds the 34951A; else queues an error.</summary>
    Function HoldsModule(ByVal slot As String) As Boolean
        If slot = ModuleSlot Then Return True
        Fail(-222)
        Return False
    End Function

    Function ParseNumber(ByVal text As String) As Double?
        Dim value As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return value
        Return Nothing
    End Function

    ''' <summary>A SCPI keyword matches in its long form or its short form (the capitals), whatever the case.</summary>
    Function Matches(ByVal given As String, ByVal pattern As String) As Boolean
        Dim givenParts As String() = given.Split(":"c), patternParts As String() = pattern.Split(":"c)
        If givenParts.Length <> patternParts.Length Then Return False
        For i As Integer = 0 To givenParts.Length - 1
            Dim shortForm As New String(patternParts(i).Where(Function(c) Not Char.IsLower(c)).ToArray())
            If Not givenParts(i).Equals(patternParts(i), StringComparison.OrdinalIgnoreCase) And
               Not givenParts(i).Equals(shortForm, StringComparison.OrdinalIgnoreCase) Then Return False
        Next
        Return True
    End Function

    Sub Fail(ByVal code As Integer)
        errors.Enqueue(code & ",""" & ErrorTexts(code) & """")
    End Sub
End Module
