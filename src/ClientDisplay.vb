''' <summary>
''' The customer pole display on a serial port (fccd.dat): a plain display of two lines of
''' largura characters. Line 1 holds the provedor on its left half and the especie on its right
''' half, line 2 the free text and the weight. Each print rewrites the screen: a form feed, then
''' both lines.
''' </summary>
Public Class ClientDisplay
    Public writeenabled As Boolean = True

    Private ReadOnly port As SerialPort
    Private ReadOnly largura As Integer
    Private ReadOnly fields() As String = {"", "", "", ""}

    Public Sub New(ByVal porta As String, ByVal baud As Integer, ByVal largura As Integer)
        Me.largura = largura
        port = New SerialPort(porta, baud, Parity.None, 8, StopBits.One)
        port.Open()
    End Sub

    Public Sub print_provedor(ByVal text As String)
        Print(0, text)
    End Sub

    Public Sub print_especie(ByVal text As String)
        Print(1, text)
    End Sub

    Public Sub print_texto_livre(ByVal text As String)
        Print(2, text)
    End Sub

    Public Sub print_peso(ByVal text As String)
        Print(3, text)
    End Sub

    Private Sub Print(ByVal place As Integer, ByVal text As String)
        SyncLock fields
            fields(place) = text
            Dim half As Integer = largura \ 2
            Dim screen As String = ""
            For i As Integer = 0 To 3
                ' Left halves are left-aligned, right halves (especie, weight) right-aligned.
                Dim width As Integer = If(i Mod 2 = 0, half, largura - half)
                screen &= If(i Mod 2 = 0, Left(fields(i).PadRight(width), width), Right(fields(i).PadLeft(width), width))
            Next
            port.Write(ChrW(12) & screen)
        End SyncLock
    End Sub
End Class
