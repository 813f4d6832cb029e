' Stand-in for the VISA COM library (Ivi.Visa.Interop), which is not to be had here. It holds only
' the members the form calls and talks to the instrument over TCP, port 5025. This machine has no
' GPIB or USB bus, so those resource names reach the instrument stand-in on localhost.

Public Class ResourceManager
    Const Port As Integer = 5025

    ''' <summary>Opens a session to the resource, or throws when it can't be found or reached.</summary>
    Public Function Open(ByVal resourceName As String) As MessageSession
        Dim lan As Match = Regex.Match(resourceName, "^TCPIP\d*::([^:]+)::inst0::INSTR$", RegexOptions.IgnoreCase)
        If lan.Success Then Return New MessageSession(lan.Groups(1).Value, Port)
        If Regex.IsMatch(resourceName, "^(GPIB\d*::\d+|USB\d*::[^:]+::[^:]+::[^:]+::0)::INSTR$", RegexOptions.IgnoreCase) Then
            Return New MessageSession("localhost", Port)
        End If
        Throw New ArgumentException("VISA resource not found: " & resourceName)
    End Function
End Class

Public Class MessageSession
    Private ReadOnly client As TcpClient
    Private ReadOnly reader As StreamReader

    ''' <summary>How long a read waits for a reply, in milliseconds.</summary>
    Public Property Timeout As Integer = 2000

    Friend Sub New(ByVal host As String, ByVal port As Integer)
        client = New TcpClient(host, port)
        reader = New StreamReader(client.GetStream(), Encoding.ASCII)
    End Sub

    Friend Sub WriteLine(ByVal text As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text & vbLf)
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Friend Function ReadLine() As String
        client.ReceiveTimeout = Timeout
        Dim line As String = reader.ReadLine()
        If line Is Nothing Then Throw New IOException("The instrument closed the connection.")
        Return line
    End Function

    Public Sub Close()
        client.Close()
    End Sub
End Class

Public Class FormattedIO488
    Public Property IO As MessageSession

    Public Sub WriteString(ByVal data As String)
        IO.WriteLine(data)
    End Sub

    Public Function ReadString() As String
        Return IO.ReadLine()
    End Function
End Class
