' Stand-in for the scale's display program, the host program that runs beside the point-of-sale
' program on a real till and can't be had here. It prints each message the library sends, keeps
' just enough state to answer the weighing requests, takes the weight in kg typed on its standard
' input and tells the library when that weight changes. It is not the real program.
Imports nordedor

Module Program
    Private ReadOnly socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, GlobalFunctions.DisplayPort))
    Private ReadOnly state As New Object()
    Private ReadOnly vendors As New SortedDictionary(Of String, List(Of String))
    Private nome As String = "---"
    Private preco, tara, peso As Double
    Private tipo As Integer

    Sub Main()
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
        Console.WriteLine("display stand-in: listening on 127.0.0.1:" & GlobalFunctions.DisplayPort & "; type a weight in kg")
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim typed As Double
            If Double.TryParse(line.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, typed) Then
                SyncLock state
                    If typed <> peso Then
                        peso = typed
                        Send(If(peso = 0, Melrelia_Listener.ZeroCode & ";", Melrelia_Listener.WeightCode & ";" & Weight()))
                    End If
                End SyncLock
            End If
            line = Console.ReadLine()
        Loop
        ' Goes on answering once the input ends.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub Serve()
        Dim sender As IPEndPoint = Nothing
        Do
            Dim message As String = Encoding.Latin1.GetString(socket.Receive(sender))
            Console.WriteLine("<- " & message)
            SyncLock state
                Dim reply As String = Answer(message.Split(";"c))
                If reply IsNot Nothing Then Send(reply)
            End SyncLock
        Loop
    End Sub

    Private Sub Send(ByVal message As String)
        Console.WriteLine("-> " & message)
        Dim data() As Byte = Encoding.Latin1.GetBytes(message)
        socket.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, GlobalFunctions.ListenerPort))
    End Sub

    ''' <summary>The reply, as "code;payload", to a request; Nothing for a command.</summary>
    Private Function Answer(ByVal f() As String) As String
        Select Case f(0)
            Case "0"
                nome = f(1)
                preco = Number(f(2))
                tara = Number(f(3))
                tipo = CInt(f(4))
            Case "2"
                preco = Number(f(1))
            Case "3"
                tara = Number(f(1))
            Case "4"
                Return "3;" & Weight()
            Case "5"
                Return "2;" & Total()
            Case "13"
                If f(1) = "0" Then
                    Dim all() As String = "-1;;---;0;;0.000;0.000;0;0.000;0.00;0.00;0;;;0001000;0.000;1;0".Split(";"c)
                    all(0) = Status()
                    all(2) = nome
                    all(3) = tipo.ToString()
                    all(5) = Net().ToString("0.000", CultureInfo.InvariantCulture)
                    all(6) = peso.ToString("0.000", CultureInfo.InvariantCulture)
                    all(8) = tara.ToString("0.000", CultureInfo.InvariantCulture)
                    all(9) = preco.ToString("0.00", CultureInfo.InvariantCulture)
                    all(10) = Total()
                    Return "4;" & String.Join(";", all)
                End If
            Case "38"
                Return "7;" & If(tara > 0, "T", "") & ";" & tara.ToString("0.000", CultureInfo.InvariantCulture)
            Case "43"
                Return "12;" & Status() & ";" & tipo & ";" & nome & ";" & Net().ToString("0.000", CultureInfo.InvariantCulture) & ";" & preco.ToString("0.00", CultureInfo.InvariantCulture) & ";" & Total()
            Case "15"
                Return "5;display stand-in"
            Case "37"
                Return "8;display stand-in"
            Case "39"
                Return "9;display stand-in"
            Case "14"
                If f.Length > 2 Then Return "14;1"
            Case "1", "19", "31", "32", "33"
                Return f(0) & ";1"
            Case "16"
                ' VRegister: the vendor's line is what was sent after the vendor's number.
                If Not vendors.ContainsKey(f(1)) Then vendors(f(1)) = New List(Of String)
                vendors(f(1)).Add(String.Join(";", f.Skip(2)))
                Return "16;1"
            Case "17"
                ' VUnRegister: drops the vendor's lines of that record.
                If vendors.ContainsKey(f(1)) Then vendors(f(1)).RemoveAll(Function(l) l.Split(";"c)(0) = f(2))
                Return "17;1"
            Case "18"
                ' VTotal closes the vendor's document.
                vendors.Remove(f(1))
                Return "18;1"
            Case "40"
                Return "40;" & String.Join(";", vendors.Where(Function(v) v.Value.Count > 0).Select(Function(v) v.Key))
            Case "41"
                Return "41;" & If(vendors.ContainsKey(f(1)), String.Join("|", vendors(f(1))), "")
        End Select
        Return Nothing
    End Function

    Private Function Number(ByVal text As String) As Double
        Return Double.Parse(text.Replace(",", "."), CultureInfo.InvariantCulture)
    End Function

    Private Function Net() As Double
        Return Math.Max(peso - tara, 0)
    End Function

    Private Function Status() As String
        Return If(Net() > 0, "1", "0")
    End Function

    Private Function Weight() As String
        Return Status() & ";" & Net().ToString("0.000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Price times net weight for weight products, the price for unit products.</summary>
    Private Function Total() As String
        Return If(tipo = nordedor.Display.tipo_produto.kilograma, Math.Round(preco * Net(), 2), preco).ToString("0.00", CultureInfo.InvariantCulture)
    End Function
End Module
