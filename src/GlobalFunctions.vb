''' <summary>
''' The link to the scale's display program on this PC. Each message is one UDP datagram on
''' 127.0.0.1, sent to DisplayPort; the display program answers "code;payload" to ListenerPort,
''' where Melrelia_Listener hands the reply back to Receive_Message.
''' </summary>
Public Class GlobalFunctions
    Public Const DisplayPort As Integer = 5960
    Public Const ListenerPort As Integer = 5961

    Private ReadOnly sendLock As New Object()
    Private ReadOnly replyLock As New Object()
    Private awaitedCode As String
    Private reply As String

    ''' <summary>
    ''' Sends the message. With replyCode "" it returns "" at once; else it returns the payload of
    ''' the reply with that code, or "-1" when none came in numbercycles cycles of timeout/60 ms.
    ''' </summary>
    Public Function Send_Message(ByVal message As String, ByVal replyCode As String, ByVal timeout As Integer) As String
        SyncLock sendLock
            SyncLock replyLock
                awaitedCode = replyCode
                reply = Nothing
            End SyncLock
            Dim data() As Byte = Encoding.Latin1.GetBytes(message)
            Using client As New UdpClient()
                client.Send(data, data.Length, "127.0.0.1", DisplayPort)
            End Using
            If replyCode = "" Then Return ""
            SyncLock replyLock
                For i As Integer = 1 To Math.Max(GlobalVariables.numbercycles, GlobalVariables.minNumberOfCycles)
                    If reply IsNot Nothing Then Exit For
                    Monitor.Wait(replyLock, TimeSpan.FromMilliseconds(timeout / 60))
                Next
                Return If(reply, "-1")
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' Called by the listener for each reply; only the one the current call waits for is kept.
    ''' </summary>
    Friend Sub Receive_Message(ByVal code As String, ByVal payload As String)
        SyncLock replyLock
            If code <> "" AndAlso code = awaitedCode AndAlso reply Is Nothing Then
                reply = payload
                Monitor.PulseAll(replyLock)
            End If
        End SyncLock
    End Sub

    Public Function toInteger(ByVal text As String) As Integer
        Return CInt(Fix(Val(text)))
    End Function

    Public Function isNumber(ByVal text As String) As Boolean
        Return IsNumeric(text)
    End Function

    Public Sub printDebug(ByVal category As String, ByVal text As String)
        Debug.WriteLine(text, category)
    End Sub
End Class
