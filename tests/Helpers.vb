Imports System.Collections.Concurrent

''' <summary>
''' The test's end of the wire: plays the display program on its port, keeps each message the
''' library sends and answers those found in Replies.
''' </summary>
Friend Class FakeDisplay
    Implements IDisposable

    Public ReadOnly Replies As New ConcurrentDictionary(Of String, String)
    Private ReadOnly messages As New BlockingCollection(Of String)
    Private ReadOnly socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, GlobalFunctions.DisplayPort))

    Public Sub New()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Serve()
        Dim sender As IPEndPoint = Nothing
        Try
            Do
                Dim message As String = Encoding.Latin1.GetString(socket.Receive(sender))
                messages.Add(message)
                If Replies.ContainsKey(message) Then Send(Replies(message))
            Loop
        Catch ex As ObjectDisposedException
        Catch ex As SocketException
        End Try
    End Sub

    Public Sub Send(ByVal message As String)
        Dim data() As Byte = Encoding.Latin1.GetBytes(message)
        socket.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, GlobalFunctions.ListenerPort))
    End Sub

    ''' <summary>The next message the library sent, or Nothing when none comes in a second.</summary>
    Public Function NextMessage() As String
        Dim message As String = Nothing
        messages.TryTake(message, 1000)
        Return message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socket.Close()
    End Sub
End Class

''' <summary>
''' A serial device stood in for by a socat pseudo-terminal pair: the library opens Device, the
''' test reads and writes the other end.
''' </summary>
Friend Class PtyPair
    Implements IDisposable

    Public ReadOnly Device As String
    Private ReadOnly other As SerialPort
    Private ReadOnly socat As Process

    Public Sub New()
        Dim folder As String = Directory.CreateTempSubdirectory().FullName
        Device = Path.Combine(folder, "device")
        Dim otherEnd As String = Path.Combine(folder, "test")
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & Device & " pty,raw,echo=0,link=" & otherEnd)
        DisplayTests.WaitFor(Function() File.Exists(Device) AndAlso File.Exists(otherEnd))
        other = New SerialPort(otherEnd)
        other.ReadTimeout = 2000
        other.Open()
    End Sub

    Public Sub WriteLine(ByVal line As String)
        other.Write(line & vbLf)
    End Sub

    ''' <summary>Reads count characters, failing the test when they don't come in time.</summary>
    Public Function Read(ByVal count As Integer) As String
        Dim text As String = ""
        Do While text.Length < count
            text &= ChrW(other.ReadChar())
        Loop
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        other.Close()
        socat.Kill()
        socat.WaitForExit()
    End Sub
End Class
