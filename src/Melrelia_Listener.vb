''' <summary>
''' Receives the display program's messages on ListenerPort in a background thread. Replies go
''' to the GlobalFunctions named by setGlobalFunc; ZeroCode and WeightCode come unasked and
''' raise scale_zero and scale_weight_received.
''' </summary>
Public Class Melrelia_Listener
    Public Const ZeroCode As String = "60"
    Public Const WeightCode As String = "61"

    Public Event scale_zero()
    Public Event scale_weight_received(ByVal resp As String)

    Private ReadOnly socket As UdpClient
    Private ReadOnly thread As Thread
    Private func As GlobalFunctions

    Public Sub New()
        ' Binding the loopback port here makes a second listener fail to start until ThStop closes
        ' this socket.
        socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, GlobalFunctions.ListenerPort))
        thread = New Thread(AddressOf Listen)
        thread.IsBackground = True
        thread.Start()
    End Sub

    Public Sub setGlobalFunc(ByVal f As GlobalFunctions)
        func = f
    End Sub

    Public Sub ThStop()
        socket.Close()
        ' Closing the socket makes the blocking Receive throw, which Listen catches before
        ' returning, so Join can finish.
        thread.Join()
    End Sub

    Private Sub Listen()
        Dim sender As IPEndPoint = Nothing
        Try
            Do
                Dim message As String = Encoding.Latin1.GetString(socket.Receive(sender))
                Dim code As String = message.Split(";"c)(0)
                ' For "61;1;0.500" the code is "61" and the payload "1;0.500". For a bare "60",
                ' Math.Min keeps the start at the message length, which gives an empty payload.
                Dim payload As String = message.Substring(Math.Min(code.Length + 1, message.Length))
                ' The unasked codes are checked before func, so they raise events even before
                ' setGlobalFunc is called. Their handlers run on this listener thread.
                If code = ZeroCode Then
                    RaiseEvent scale_zero()
                ElseIf code = WeightCode Then
                    RaiseEvent scale_weight_received(payload)
                ElseIf func IsNot Nothing Then
                    func.Receive_Message(code, payload)
                End If
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub
End Class
