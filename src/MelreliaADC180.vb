''' <summary>
''' The scale board on a serial port (com.dat). Each line it sends is one reading: a weight in
''' kg, with or without a trailing "kg".
''' </summary>
Public Class MelreliaADC180
    Private WithEvents port As SerialPort

    Public Sub start_com(ByVal porta As String, Optional ByVal baud As Integer = 9600)
        port = New SerialPort(porta, baud, Parity.None, 8, StopBits.One)
        port.Open()
    End Sub

    Private Sub port_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles port.DataReceived
        Do
            Dim peso As String = port.ReadLine().Replace("kg", "").Trim()
            GlobalVariables.peso_serial = peso
            ' At or below the minimum the item was taken off: the next placement may register.
            If CDbl(peso) <= GlobalVariables.peso_minimo Then
                GlobalVariables.can_register = True
            End If
        Loop While port.BytesToRead > 0
    End Sub
End Class
