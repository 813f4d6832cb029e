''' <summary>
''' Drives the program's form as a user does. A step sets a field ("Name=text"), picks a radio
''' button or clicks a button ("Name"). Each message box is read and closed as it shows.
''' </summary>
Public Class FormDriver
    Implements IDisposable
    Public ReadOnly Form As New VISAComExample()
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents MessageTimer As New Timer With {.Interval = 100}

    Public Sub New()
        Form.Show()
        MessageTimer.Start()
    End Sub

    Public Sub Run(ByVal ParamArray steps As String())
        For Each [step] As String In steps
            Dim parts As String() = [step].Split({"="c}, 2)
            Dim target As Control = Field(parts(0))
            If parts.Length = 2 Then
                target.Text = parts(1)
            ElseIf TypeOf target Is RadioButton Then
                CType(target, RadioButton).Checked = True
            Else
                CType(target, Button).PerformClick()
            End If
        Next
    End Sub

    Public Function Field(ByVal name As String) As Control
        Return Form.Controls.Find(name, True).Single()
    End Function

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs) Handles MessageTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Dim text As String = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
            Messages.Add(text)
            Console.WriteLine("Message: " & text)
            box.Close()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MessageTimer.Dispose()
        Form.Dispose()
    End Sub

    ''' <summary>The child process: runs the steps given as arguments; exit code 3 when the program did not end.</summary>
    Public Shared Function Main(ByVal args As String()) As Integer
        Dim driver As New FormDriver()
        driver.Run(args)
        Return 3
    End Function

    ''' <summary>Runs the steps in a child process and returns its exit code and what it printed.</summary>
    Public Shared Function RunInChild(ByVal ParamArray steps As String()) As Tuple(Of Integer, String)
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(GetType(FormDriver).Assembly.Location))
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {exe}.Concat(steps).Select(Function(s) """" & s & """"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using child As Process = Process.Start(start)
            Dim output As String = child.StandardOutput.ReadToEnd()
            child.WaitForExit()
            Return Tuple.Create(child.ExitCode, output)
        End Using
    End Function
End Class

''' <summary>The instrument stand-in, run on a loopback address for one test.</summary>
Public Class Instrument
    Implements IDisposable
    Private ReadOnly standIn As Process
    Private ReadOnly lines As New List(Of String)

    Public Sub New(Optional ByVal address As String = "127.0.0.1", Optional ByVal model As String = "34980A")
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Instrument34980A.exe")
        standIn = Process.Start(New ProcessStartInfo("mono", exe & " " & address & " " & model) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler standIn.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then SyncLock lines : lines.Add(e.Data) : End SyncLock
        standIn.BeginOutputReadLine()
        While Received() = "" And Not standIn.HasExited
            Threading.Thread.Sleep(50)
        End While
        If standIn.HasExited Then Throw New InvalidOperationException("The instrument stand-in did not start on " & address)
    End Sub

    Private Function Received() As String
        SyncLock lines
            Return String.Join(vbLf, lines)
        End SyncLock
    End Function

    ''' <summary>Stops the stand-in and returns all it printed.</summary>
    Public Function StopAndRead() As String
        Dispose()
        Return Received()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not standIn.HasExited Then standIn.Kill()
        standIn.WaitForExit()
    End Sub
End Class
