' Exposes a COM-visible object for driving a scale and its displays. Most public methods build a
' semicolon-separated command, pass it to the shared GlobalFunctions instance's Send_Message, and
' return the reply, often with character 20 removed; callers that check the reply treat "-1" as no
' answer. Set_Start must run first: it reads the optional com.dat, fccd.dat and hub.dat settings,
' opens the serial devices they name, and creates the listener whose zero and weight events are
' re-raised to COM clients. GlobalVariables holds the state these parts share: Set_PLU records the
' product type that Get_Peso reads, the hub port handler stores the last weight line, and a
' one-second timer exchanges text files with another program once LineoStart is called. Writes to
' the client display are gated by a writeenabled flag that a second timer turns back on.
Imports Microsoft.VisualBasic
Imports System.IO.Ports
Imports System
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading
Imports System.Timers
Imports System.Runtime.InteropServices
Imports System.Reflection



''' <summary>
''' Together these two ids form the COM identity that registered clients bind to, so changing either
''' one breaks existing registrations.
''' </summary>
<ComClass(Display.DisplayCid, "3418569D-CCDF-3723-BD66-78AE8B61FDCF"), _
 ComVisible(True)> _
Public Class Display

    Public Const ClassId As String = "99A42D38-8824-4584-85D5-F51B54CEED51"
    Public Const DisplayCid As String = "6015D486-F4E8-3AA5-87A6-377D8D989B80"
    Public Const MelreliaListCid As String = "CB3E04DD-A3F8-3CE2-980D-4EB07A49C964"
    Public Const GFuncCid As String = "85C0EA5B-F6B5-3570-A1C0-B4B62E261264"
    ''' <summary>
    ''' One instance carries every device command sent by this class, and Set_Start hands the same
    ''' instance to the listener, so both go through one object.
    ''' </summary>
    Dim func As New GlobalFunctions()

    Public Declare Function ShowWindow Lib "user32.dll" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer

    ''' <summary>
    ''' True between a successful Set_Start and the next Set_Stop. While it is True, a second
    ''' Set_Start returns 5 without reopening ports; while it is False, Set_Stop returns 1 without
    ''' touching the listener.
    ''' </summary>
    Dim listenerStarted As Boolean = False
    ''' <summary>
    ''' Milliseconds taken from the optional fourth field of fccd.dat. Zero, the value kept when
    ''' that field is missing or not numeric, means set_texto and set_valor start no re-enable
    ''' timer.
    ''' </summary>
    Dim clientDisplayDefaultTimer As Integer = 0

    ''' <summary>
    ''' These values match Set_PLU's tipo argument (0 for weighed, 1 for per unit), which is stored
    ''' in actual_prod_type and compared in Get_Peso.
    ''' </summary>
    Public Enum tipo_produto
        kilograma = 0
        unidade = 1
    End Enum

    ''' <summary>
    ''' Returns 5 if the listener is already started. Otherwise it returns 1 when any step succeeds
    ''' and 0 only when every step fails. Each settings file is handled in its own Try, so a missing
    ''' or malformed file skips only that device and the later steps still run.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Set_Start() As Integer
        Set_Start = 0
        If listenerStarted Then
            Set_Start = 5
            Exit Function
        End If

        '**************************
        'VAR INICIALIZATION #START
        '**************************

        Dim tmp As String

        'Auto porta COM para balanca
        Try
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "\com.dat") Then

                Dim f As New StreamReader(System.AppDomain.CurrentDomain.BaseDirectory + "\com.dat")

                tmp = f.ReadLine()
                f.Close()

                ' Port and minimum weight are both required: a line with no ";" throws here, the
                ' whole com.dat step is skipped, and the scale object is not created.
                GlobalVariables.porta_com = tmp.Split(";"c)(0)
                GlobalVariables.peso_minimo = tmp.Split(";"c)(1)

                myscale = New MelreliaADC180()
                Dim baud As Integer = 0

                ' The inner Catch also covers start_com failing with the given baud, so any
                ' failure retries with the port alone. For example, "COM3;0.020" has no third
                ' field, so Split(2) throws and start_com("COM3") runs.
                Try
                    baud = tmp.Split(";"c)(2)
                    myscale.start_com(GlobalVariables.porta_com, baud)

                Catch ex1 As Exception
                    myscale.start_com(GlobalVariables.porta_com)
                End Try
                Set_Start = 1
            End If
        Catch ex As Exception

        End Try

        Try
            'Client serial for display de cliente
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "fccd.dat") Then

                Dim f As New StreamReader(System.AppDomain.CurrentDomain.BaseDirectory + "fccd.dat")

                tmp = f.ReadLine()
                f.Close()

                ' The first three fields go to ClientDisplay. The timer is created afterwards with
                ' no interval, because set_texto, set_valor and set_all_cliente_fields each set
                ' Interval before calling Start. If the constructor throws, no timer is created.
                GlobalVariables.display_serialport = New ClientDisplay(tmp.Split(";"c)(0), tmp.Split(";"c)(1), tmp.Split(";"c)(2))
                clientDisplayTimer = New Timers.Timer

                Try
                    ' A line with only three fields throws here and leaves
                    ' clientDisplayDefaultTimer at 0, but the display created above stays in
                    ' place.
                    clientDisplayDefaultTimer = tmp.Split(";"c)(3)
                Catch ex As Exception

                End Try
                Set_Start = 1
            End If
        Catch ex As Exception

        End Try


        Try
            'Scale hub: hub.dat line "port;baud". Get_Peso then answers from its "4;" lines.
            If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "hub.dat") Then

                Dim f As New StreamReader(System.AppDomain.CurrentDomain.BaseDirectory + "hub.dat")

                tmp = f.ReadLine()
                f.Close()

                ' The baud text is converted implicitly to Integer. dllHubScale is set only after
                ' Open succeeds, so Get_Peso switches to hub data only when the port is actually
                ' open.
                hubSerial = New SerialPort(tmp.Split(";"c)(0), tmp.Split(";"c)(1))
                hubSerial.Open()
                GlobalVariables.dllHubScale = True
                Set_Start = 1
            End If
        Catch ex As Exception

        End Try

        'INIT de listener
        Try
            ' The listener step runs last. display_state and listenerStarted are set only after
            ' setGlobalFunc succeeds, so Set_Stop never calls ThStop on a listener that failed
            ' here. A failure is shown to the user as a message box containing the exception text.
            mylistener = New Melrelia_Listener
            mylistener.setGlobalFunc(func)
            GlobalVariables.display_state = 1
            listenerStarted = True
            Set_Start = 1
        Catch ex As Exception
            MsgBox("DLL : " + ex.ToString())
        End Try

    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Set_Stop() As Integer
        ' Returns 0 only when stopping the listener throws. In that case listenerStarted stays
        ' True, so a later call tries again.
        Set_Stop = 1
        If Not listenerStarted Then
            Set_Stop = 1
            Exit Function
        End If

        'Encerra o listener localhost
        Try
            mylistener.ThStop()
            mylistener = Nothing
            listenerStarted = False

            GlobalVariables.display_state = 0

        Catch ex As Exception
            Set_Stop = 0
        End Try

        'para o timer de leitura serial do alibi
        Try
            ' Every exception in this block is swallowed, so Set_Stop's result depends only on the
            ' listener step.
            mytimer.Stop()
            mytimer.Dispose()
            mytimer_reader.Stop()
            mytimer_reader.Dispose()
            GC.Collect()
        Catch ex As Exception

        End Try

    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function getBalSerial() As String
        ' Command 39. Removing character 20 leaves a "-1" reply unchanged.
        Return func.Send_Message("39;", "9", 120).Replace(ChrW(20), "")
    End Function

    'tipo 0 = peso; tipo 1 = unidades
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_PLU(ByVal nome As String, ByVal preco_ref As Double, ByVal tara_assoc As Double, ByVal tipo As Integer, Optional ByVal args As String = "")
        ' There are three message layouts. With com.dat present, five fields are sent with no
        ' args. With adc200Old nonzero, the price is fixed to two decimals (1.5 gives "1.50") and
        ' args is appended. Otherwise the default format is used (1.5 gives "1.5") plus args. Both
        ' ToString and the & operator use the current culture's decimal separator.
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "\com.dat") Then
            func.Send_Message("0;" & nome & ";" & preco_ref & ";" & tara_assoc & ";" & tipo, "", 120)
        ElseIf GlobalVariables.adc200Old <> 0 Then
            func.Send_Message("0;" & nome & ";" & preco_ref.ToString("0.00") & ";" & tara_assoc & ";" & tipo & ";" & args, "", 120)
        Else
            func.Send_Message("0;" & nome & ";" & preco_ref.ToString() & ";" & tara_assoc & ";" & tipo & ";" & args, "", 120)
        End If
        ' Recorded whatever the send returns, because Get_Peso uses it to decide how the status
        ' field is built.
        GlobalVariables.actual_prod_type = tipo
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub LineoStart()
        ' Setting txtintegration to 1 enables both lineoBalance and balancelineo. Assigning a new
        ' timer to this WithEvents field rewires its Elapsed event to mytimer_Elapsed, and it
        ' ticks every 1000 ms.
        GlobalVariables.txtintegration = 1
        ' Set_Stop disposes the timer, so each start takes a new one.
        mytimer.Dispose()
        mytimer = New System.Timers.Timer(1000)
        mytimer.Start()
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub LineoStop()
        ' Stops the ticks but leaves txtintegration at 1; the stopped timer is disposed by the
        ' next LineoStart.
        mytimer.Stop()
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Tara_Manual(ByVal tara As Double)
        ' The tare is joined with &, so its decimal separator follows the current culture.
        func.Send_Message("3;" & tara, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Fix_PLU()
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Preco(ByVal preco As String)
        Try
            ' Text that isNumber rejects is dropped silently, and nothing is sent.
            If func.isNumber(preco) Then
                func.Send_Message("2;" & preco, "", 120)
            End If
        Catch ex As Exception

        End Try
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Peso_Manual(ByVal peso As Double)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_Bal_Config() As String
        Return func.Send_Message("37;", "8", 120).Replace(ChrW(20), "")
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_Display_Version() As String
        Return func.Send_Message("15;", "5", 120).Replace(ChrW(20), "")
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_DLL_Version() As String
        ' Read from this assembly alone; no device request is made.
        Return Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Close_Display()
        func.Send_Message("14;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Top(ByVal top As Double)
        ' Position and size use commands 991 to 994 (top, left, width, height).
        func.Send_Message("991;" & top, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Set_Left(ByVal left As Double) As Double
        func.Send_Message("992;" & left, "", 120)
        Return left * 2
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Width(ByVal width As Double)
        ' A width of zero or less hides the display with command 998 instead of sending 993.
        If width > 0 Then
            func.Send_Message("993;" & width, "", 120)
            Return
        End If
        Hide()
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Height(ByVal height As Double)
        func.Send_Message("994;" & height, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_FullWidth()
        ' Sends only the show command 999; no width is sent.
        Show()
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub ShutdownScale()
        ' Stops the listener and the timers first, then sends command 996.
        Set_Stop()
        func.Send_Message("996;0", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_SendToSystemTray()
        func.Send_Message("997;0", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_All() As Object
        ' When there is no answer, the ADC200-type configuration (adctype 1) gets a fixed default
        ' record instead of "-1", so callers that split the reply still find their field
        ' positions; other types get "-1".
        Dim resp As String = func.Send_Message("13;0", "4", 120).Replace(ChrW(20), "")
        If resp <> "-1" Then
            Return resp
        ElseIf GlobalVariables.adctype = 1 Then
            Return "-1;;---;0;;0.000;0.000;0;0.000;0.00;0.00;0;;;0001000;0.000;1;0"
        Else
            Return "-1"
        End If
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_Total() As Object
        ' Unlike the other getters here, the reply is returned without removing character 20.
        Return func.Send_Message("5;0", "2", 120)
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_Peso() As Object
        Dim resp As String
        ' Hub mode sends no request and answers from the last "4;" line. Weighed products always
        ' report status "1" with field 2. Unit products take the fourth character of field 6: for
        ' example, field 6 "0001000" and field 2 "1.234" give "1;1.234". A missing or short line
        ' gives "1;0.000".
        If GlobalVariables.dllHubScale Then
            Try
                If GlobalVariables.actual_prod_type = tipo_produto.kilograma Then
                    Return "1;" & GlobalVariables.lastReceived.Split(";"c)(2)
                End If
                Return GlobalVariables.lastReceived.Split(";"c)(6).Substring(3, 1) & ";" & GlobalVariables.lastReceived.Split(";"c)(2)
            Catch ex As Exception
                Return "1;0.000"
            End Try
        ElseIf File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "\com.dat") Then
            Dim recentRead As Boolean = False
            Dim elapsed As TimeSpan
            Dim reply As String = func.Send_Message("4;0", "3", 120)
            ' recentRead is True when the previous Get_Peso call was at most 500 ms ago.
            ' last_get_peso is updated on every call, before the reply is examined.
            elapsed = Now.Subtract(GlobalVariables.last_get_peso)
            If elapsed.TotalMilliseconds > 500 Then
                recentRead = False
            Else
                recentRead = True
            End If
            GlobalVariables.last_get_peso = Now
            ' No answer ("-1") is reported as "0;-1", as in the branch below. Negative weights are
            ' reported as "0,000" with a comma decimal.
            If reply = "-1" Then Return "0;-1"
            Dim pesoParts() As String = reply.Replace(ChrW(20), "").Split(";"c)
            If pesoParts(1).Contains("-") Then
                pesoParts(1) = "0,000"
                reply = pesoParts(0) & ";" & pesoParts(1)
            End If
            ' When weight_type is 1 and the serial weight is positive, the first such call stores
            ' last_weight and clears can_register. Later calls keep the weight only while polling
            ' stays within 500 ms. For example, a call 300 ms after the registering call keeps its
            ' value, but one 800 ms later returns the status followed by "0,000".
            If GlobalVariables.weight_type = 1 And CDbl(GlobalVariables.peso_serial.Replace("kg", "")) > 0 Then
                If GlobalVariables.can_register Then
                    GlobalVariables.can_register = False
                    GlobalVariables.last_weight = CDbl(GlobalVariables.peso_serial.Replace("kg", ""))
                ElseIf Not recentRead Then
                    pesoParts(1) = "0,000"
                    reply = pesoParts(0) & ";" & pesoParts(1)
                End If
            End If
            Return reply
        Else
            ' For a weighed product the status field is forced to "1", so "0;1.250" becomes
            ' "1;1.250". Unit replies pass through with character 20 removed.
            resp = func.Send_Message("4;0", "3", 120)
            If resp <> "-1" Then
                If GlobalVariables.actual_prod_type = tipo_produto.kilograma Then
                    Dim parts() As String = resp.Replace(ChrW(20), "").Split(";"c)
                    parts(0) = "1"
                    resp = parts(0) & ";" & parts(1)
                End If
                Return resp.Replace(ChrW(20), "")
            Else
                Return "0;-1"
            End If
        End If
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_Peso_Full() As Object
        ' Appends Get_Tare's result, which makes its own request or requests. For example,
        ' "1;1.250" and "T;0.150" give "1;1.250;T;0.150". A "-1" reply is returned with no tare
        ' added.
        Dim resp As String = func.Send_Message("4;0", "3", 120)
        If resp <> "-1" Then
            Return resp & ";" & Get_Tare()
        Else
            Return resp
        End If
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_Tare() As Object
        ' The ADC200-type configuration asks for tare directly with command 38; with no answer it
        ' returns ";1".
        If GlobalVariables.adctype = 1 Then
            Dim resp As String = func.Send_Message("38;0", "7", 120)
            If resp <> "-1" Then
                Return resp.Replace(ChrW(20), "")
            Else
                Return ";1"
            End If
        Else
            ' Other types derive tare from Get_All. The third-from-last field is a status string
            ' and the second-from-last is the tare. In the status, the third-from-last character
            ' is the tare flag and the second-from-last is the pre-tare flag, which wins. For
            ' example, status "0000100" with tare "0.150" gives "T;0.150", and "0000110" gives
            ' "PT;0.150". A parse failure leaves tareMode empty, and a "-1" reply gives ";-1".
            Dim reply As String = CStr(Get_All())
            Dim tare As String = ""
            Dim tareFlag As Integer = 0
            Dim fields() As String
            Dim tareMode As String = ""
            func.printDebug("geral", "REPLY : " & reply)
            If reply = "-1" Then
                tare = reply
            Else
                Try
                    fields = reply.Split(";"c)
                    Dim status As String = fields(fields.Length - 3)
                    tare = fields(fields.Length - 2)
                    tareFlag = CInt(status.Substring(status.Length - 3, 1))
                    If CInt(status.Substring(status.Length - 2, 1)) = 1 Then
                        tareMode = "PT"
                    ElseIf tareFlag = 1 Then
                        tareMode = "T"
                    Else
                        tareMode = ""
                    End If
                Catch ex As Exception

                End Try
            End If
            func.printDebug("Geral", "REPLY : " & tareMode & ";" & tare)
            Return tareMode & ";" & tare
        End If
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Get_PPI() As Object
        ' balancelineo reads fields 3 and 5 of this reply. The default record keeps those
        ' positions filled ("0.000" and "0.00") when the device gives no answer.
        Dim resp As String = func.Send_Message("43;0", "12", 120).Replace(ChrW(20), "")
        If resp <> "-1" Then
            Return resp
        ElseIf GlobalVariables.adctype = 1 Then
            Return "0;0;---;0.000;0.00;0.00"
        Else
            Return "-1"
        End If
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Get_Zero()
        ' Sends the same command as Key_ZERO.
        func.Send_Message("9;0", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Abre_Gaveta()
        func.Send_Message("8;0", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Show_Client_Ticket(ByVal ticket As String)
        func.Send_Message("10;" & ticket, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Send_Email_Client(ByVal dest As String, ByVal fonte As String, ByVal file As String)
        ' All three values are joined with "|" inside one field, so a ";" in any of them would add
        ' extra fields to the command.
        func.Send_Message("13;" & dest & "|" & fonte & "|" & file, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Print_Plu()
        func.Send_Message("1;1", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_quantity(ByVal qtd As String)
        If func.isNumber(qtd) Then
            func.Send_Message("11;" & qtd, "", 120)
        End If
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Client(ByVal nome As String)
        func.Send_Message("12;" & nome, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Hide_Client_Ticket()
        func.Send_Message("31;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Show_Plu(ByVal nome As String, ByVal fich As String)
        ' Shares command 10 with Show_Client_Ticket; the "?" before the name sets it apart from a
        ' ticket.
        func.Send_Message("10;?" & nome & "|" & fich, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_Reset()
        func.Send_Message("20;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_ZERO()
        func.Send_Message("9;0", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_PT()
        func.Send_Message("21;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_ENTER()
        func.Send_Message("22;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_CANCEL()
        func.Send_Message("23;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_T()
        func.Send_Message("24;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_AST()
        func.Send_Message("25;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_UP()
        func.Send_Message("26;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_DOWN()
        func.Send_Message("27;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_S()
        func.Send_Message("28;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_F()
        func.Send_Message("29;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Key_FIXT()
        func.Send_Message("30;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Register()
        ' Sends an empty PLU with price and tare 0 and records the unit type, so Get_Peso then
        ' builds the per-unit status.
        Set_PLU("", 0, 0, tipo_produto.unidade)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Total(ByVal msg As String, ByVal numqtd As Integer, ByVal total As Double)
        func.Send_Message("34;" & msg & ";" & numqtd & ";" & total, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Set_Message(ByVal msg As String, ByVal numqtd As Integer, ByVal total As Double)
        ' Sends exactly the same command 34 as Set_Total.
        func.Send_Message("34;" & msg & ";" & numqtd & ";" & total, "", 120)
    End Sub

    Public Sub Set_Message2(ByVal msg As String, ByVal weight_field As String, ByVal weight_label As String, ByVal price_ref_field As String, ByVal price_ref_label As String, ByVal total_field As String, ByVal total_label As String)
        ' Command 35 carries the message followed by value and label pairs for weight, reference
        ' price and total, in that order.
        func.Send_Message("35;" & msg & ";" & weight_field & ";" & weight_label & ";" & price_ref_field & ";" & price_ref_label & ";" & total_field & ";" & total_label, "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Beep()
        func.Send_Message("44;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Hide()
        func.Send_Message("998;", "", 120)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub Show()
        func.Send_Message("999;", "", 120)
    End Sub

    ''' <summary>
    ''' Runs before Set_Start and sets adctype and the cycle count from adc200.dat, whose content is
    ''' "cycles;old flag". Counts of 60 or less become 60: "45;1" gives 60 with adc200Old 1, and
    ''' "90" gives 90 with adc200Old 0. An empty file or a non-numeric first field gives 60 and
    ''' leaves adc200Old unchanged. Without the file, the count is 60.
    ''' </summary>
    Public Sub New()
        ' Check for the adc200 file
        If File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "\adc200.dat") Then
            'ADC200<+>
            GlobalVariables.adctype = 1

            Dim sr As New StreamReader(System.AppDomain.CurrentDomain.BaseDirectory + "\adc200.dat")
            Dim spectext As String = sr.ReadToEnd()
            sr.Close()
            sr.Dispose()

            If spectext.Trim() <> "" Then

                Try
                    GlobalVariables.numbercycles = spectext.Split(";"c)(0)

                    If GlobalVariables.numbercycles > 60 Then
                        GlobalVariables.minNumberOfCycles = GlobalVariables.numbercycles
                    Else
                        GlobalVariables.numbercycles = 60
                        GlobalVariables.minNumberOfCycles = GlobalVariables.numbercycles
                    End If

                    Try
                        GlobalVariables.adc200Old = spectext.Split(";"c)(1)
                    Catch ex As Exception
                        GlobalVariables.adc200Old = 0
                    End Try

                Catch ex1 As Exception
                    GlobalVariables.numbercycles = 60
                    GlobalVariables.minNumberOfCycles = GlobalVariables.numbercycles
                End Try
            Else
                GlobalVariables.numbercycles = 60
                GlobalVariables.minNumberOfCycles = GlobalVariables.numbercycles
                Exit Sub
            End If

            'ADC200</+>
        Else
            'ADC180
            GlobalVariables.adctype = 1
            GlobalVariables.numbercycles = 60
            GlobalVariables.minNumberOfCycles = GlobalVariables.numbercycles
        End If

    End Sub

    '------=========== Lineo Integration variables e functions =========------------
    Private WithEvents mytimer As New System.Timers.Timer(1000)

    Private WithEvents mytimer_reader As System.Timers.Timer

    ''' <summary>
    ''' Opened by Set_Start when hub.dat exists; WithEvents connects it to hubSerial_DataReceived.
    ''' </summary>
    Private WithEvents hubSerial As SerialPort

    Private Sub mytimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mytimer.Elapsed
        ' Elapsed is raised on a thread-pool thread. The incoming file is handled first, so a
        ' product it loads has already been sent when balancelineo queries the PPI values.
        lineoBalance()
        balancelineo()
    End Sub

    Private Sub mytimer_reader_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles mytimer_reader.Elapsed
    End Sub

    Private Sub lineoBalance()
        Dim str As String = ""


        If GlobalVariables.txtintegration = 1 Then

            str = ""

            If File.Exists("C:\Lineo\lineobalance.txt") Then
                Try
                    Dim sread As New StreamReader("C:\Lineo\lineobalance.txt")
                    str = sread.ReadLine()
                    sread.Close()
                    sread.Dispose()
                    GC.Collect()
                    File.Delete("C:\Lineo\lineobalance.txt")
                    Dim aprice() As String = str.Split(";"c)

                    ' Kept so that balancelineo prefixes every outgoing line with it, until
                    ' balancelineo resets it to 0.
                    GlobalVariables.codigo_artigo = aprice(0)
                    ' The file holds "code;name;price" and is loaded as a unit-type PLU. It is
                    ' deleted once read, so a line that fails to parse is reported once and dropped.
                    Set_PLU(aprice(1), aprice(2), 0, tipo_produto.unidade)
                Catch ex As Exception
                    ' The message box is modal, so this tick does not finish until the user
                    ' dismisses it.
                    MsgBox(ex.ToString())
                End Try


            End If


        End If

    End Sub

    Private Sub Write2FileBalanceLineo(ByVal str As String)
        Try
            ' Overwrites the file (append is False). txtlastsend changes only after a successful
            ' write, so after a failed write the text still differs and the write is retried on
            ' the next tick.
            Dim sw As New StreamWriter("C:\Lineo\balancelineo.txt", False)
            sw.WriteLine(str)
            sw.Flush()
            sw.Close()
            sw.Dispose()
            GC.Collect()
            GlobalVariables.txtlastsend = str
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds "code;weight;total" from Get_PPI fields 3 and 5, changing commas to dots. For
    ''' example, code 123 with "0;0;---;1,250;2.50;3,13" gives "123;1.250;3.13". Any failure, such
    ''' as a "-1" reply that has no field 3, returns without writing.
    ''' </summary>
    Private Sub balancelineo()
        Dim str As String = ""

        Dim ppi As String = ""
        If GlobalVariables.txtintegration = 1 Then
            Try
                str += GlobalVariables.codigo_artigo & ";"
                ppi = Get_PPI()
                str += ppi.Split(";"c)(3).Replace(",", ".") & ";" & ppi.Split(";"c)(5).Replace(",", ".")
            Catch ex As Exception

                Return
            End Try


            ' Each tick with unchanged text counts interactions down. At 0 the article code is
            ' cleared, the placeholder "---" PLU is loaded and the counter returns to 10. A change
            ' does not reset the counter, so unchanged ticks add up across changes.
            If str = GlobalVariables.txtlastsend Then
                GlobalVariables.interactions -= 1
                If GlobalVariables.interactions = 0 Then
                    GlobalVariables.codigo_artigo = 0
                    Set_PLU("---", 0, 0, tipo_produto.unidade)
                    GlobalVariables.interactions = 10
                End If
            Else
                Write2FileBalanceLineo(str)
            End If
        End If

    End Sub

    Private Sub hubSerial_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles hubSerial.DataReceived
        ' DataReceived runs on a secondary thread, and ReadLine blocks until a full line arrives.
        ' Only "4;" lines replace lastReceived.
        Dim line As String = hubSerial.ReadLine()
        If line.StartsWith("4;") Then
            GlobalVariables.lastReceived = line
        End If

    End Sub

    '------=========== END - Lineo Integration variables e functions =========------------


    Public Event PassZero()
    ''' <summary>
    ''' Carries the listener's reply string unchanged; both events are re-raised from the mylistener
    ''' handlers at the end of the class.
    ''' </summary>
    Public Event WeightReceived(ByVal resp As String)

    Public Function Set_Printer(ByVal printerName As String, ByVal comConfig As String _
                                , ByVal printNumber As Integer, ByVal Optional burnIntensity As Integer = 10, ByVal Optional contrast As Integer = 80, ByVal Optional pwidth As Integer = 60) As Integer

        ' Semicolons in comConfig become "|", so "9600;8;N;1" is sent as "9600|8|N|1" and stays
        ' one field. The reply is converted with toInteger.
        Return func.toInteger(func.Send_Message("1;1;" + printerName + ";" + comConfig.Replace(";", "|") + ";" + printNumber.ToString() + ";" + burnIntensity.ToString() + ";" + contrast.ToString() + ";" + pwidth.ToString(), "1", 120))
    End Function

    'tipo => 0-orcamento;1-factura;2-nota credito
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Set_Doc(ByVal pathDoc As String, Optional ByVal tipo As Integer = 0) As Integer
        ' Each NUL character in the path is replaced by the three characters 2, 255, 3, so no NUL
        ' is placed in the message.
        pathDoc = pathDoc.Replace(Convert.ToChar(0), Convert.ToChar(2) & Convert.ToChar(255) & Convert.ToChar(3))
        Return func.toInteger(func.Send_Message("1;2;" + pathDoc + tipo.ToString(), "1", 120))
    End Function


    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Clear_PrintedDoc() As Integer
        Return func.toInteger(func.Send_Message("1;3", "1", 120))
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Clear_PendingDoc() As Integer
        Return func.toInteger(func.Send_Message("1;4", "1", 120))
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Clear_VendorPendingDoc(ByVal v As Integer) As Integer
        Return func.toInteger(func.Send_Message("1;5;" & v, "1", 120))
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function VRegister(ByVal v As Integer, Optional ByVal idrecord As String = "", Optional ByVal tipo As Integer = 0, Optional ByVal idDoc As String = "", Optional ByVal printer As Integer = 0, Optional ByVal vendorName As String = "") As String
        ' Returns the raw reply string, while VUnRegister converts its reply to Integer.
        Return func.Send_Message("16;" & v & ";" & idrecord & ";" & tipo & ";" & idDoc & ";" & printer & ";" & vendorName, "16", 120)
    End Function
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function VUnRegister(ByVal v As Integer, Optional ByVal idrecord As String = "", Optional ByVal qtdrecord As Double = 0, Optional ByVal totalrecord As Double = 0) As Integer
        Return func.toInteger(func.Send_Message("17;" & v & ";" & idrecord & ";" & qtdrecord & ";" & totalrecord, "17", 120))
    End Function
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function VTotal(ByVal v As Integer, ByVal idDoc As String, ByVal idprinter As Integer, Optional ByVal nomeVendedor As String = "", Optional ByVal datac As String = "", Optional ByVal horac As String = "") As String
        If nomeVendedor = "" Then
            ' For example, v = 3 with no name gives "V3".
            nomeVendedor = "V" + v.ToString()
        End If
        Return func.Send_Message("18;" & v & ";" & idDoc & ";" & idprinter & ";" & nomeVendedor & ";" & datac & ";" & horac, "18", 120)
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function PrintExtDoc(ByVal txt As String, ByVal idprinter As Integer) As String
        ' The only call in this class that passes 400 instead of 120 as the third argument.
        Return func.Send_Message("14;" + txt + ";" + idprinter.ToString(), "14", 400)
    End Function
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function PrintDocCopy(ByVal tipo As Integer, ByVal txt As String, ByVal idprinter As Integer) As Integer
        Return func.toInteger(func.Send_Message("19;" + tipo.ToString + ";" + txt + ";" + idprinter.ToString(), "19", 120))
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function GetVendorsPending() As String
        Return func.Send_Message("40;", "40", 120)
    End Function
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function GetVendorPendingLines(ByVal vendedor As Integer) As String
        Return func.Send_Message("41;" & vendedor, "41", 120)
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function ReopenDoc(ByVal tipo As Integer, ByVal txt As String) As Integer
        ' Forwards to ReopentDoc; both names stay exposed to COM.
        Return ReopentDoc(tipo, txt)
    End Function
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function ReopentDoc(ByVal tipo As Integer, ByVal txt As String) As Integer
        Return func.toInteger(func.Send_Message("31;" + tipo.ToString + ";" + txt, "31", 120))
    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function CertifiedPrintStatus() As Integer
        Return func.toInteger(func.Send_Message("32;", "32", 120))
    End Function

    'para envio de estado para o servidor de dps
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function HasTicketUpdate() As Integer
        Return func.toInteger(func.Send_Message("33;", "33", 120))
    End Function


    ' <-------- FUNCOES DE CLIENT DISPLAY -------------------------

    ''' <summary>
    ''' Funcao que escreve o provedor no display de cliente
    ''' </summary>
    ''' <param name="provedor">Texto com o provedor dos fundos</param>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub set_provedor(ByVal provedor As String)
        ' Writes whether or not writeenabled is set and leaves the flag unchanged, unlike
        ' set_texto and set_valor.
        If GlobalVariables.display_serialport IsNot Nothing Then
            GlobalVariables.display_serialport.print_provedor(provedor)
        End If
    End Sub

    ''' <summary>
    ''' Funcao que escreve a especie no display de cliente
    ''' </summary>
    ''' <param name="especie">Texto com a especie dos fundos</param>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub set_especie(ByVal especie As String)
        ' Checks writeenabled but leaves it set, so further writes stay allowed.
        If GlobalVariables.display_serialport IsNot Nothing AndAlso GlobalVariables.display_serialport.writeenabled Then
            GlobalVariables.display_serialport.print_especie(especie)
        End If
    End Sub

    ''' <summary>
    ''' Funcao que escreve texto livre no display de cliente
    ''' </summary>
    ''' <param name="texto">Texto que se pretende imprimir</param>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub set_texto(ByVal texto As String)
        ' After one write, further gated writes are blocked. The flag is turned back on only in
        ' clientDisplayTimer_Elapsed: with a default timer of 3000, that happens after 3 s. The
        ' timer is started before the write.
        If GlobalVariables.display_serialport IsNot Nothing AndAlso GlobalVariables.display_serialport.writeenabled Then
            If clientDisplayDefaultTimer > 0 Then
                clientDisplayTimer.Interval = clientDisplayDefaultTimer
                clientDisplayTimer.Start()
            End If
            GlobalVariables.display_serialport.print_texto_livre(texto)
            GlobalVariables.display_serialport.writeenabled = False
        End If
    End Sub

    ''' <summary>
    ''' Funcao que escreve o valor de peso no display de cliente
    ''' </summary>
    ''' <param name="valor">Texto que se pretende imprimir</param>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub set_valor(ByVal valor As String)
        ' Same gate and timer as set_texto, but writes the weight field.
        If GlobalVariables.display_serialport IsNot Nothing AndAlso GlobalVariables.display_serialport.writeenabled Then
            If clientDisplayDefaultTimer > 0 Then
                clientDisplayTimer.Interval = clientDisplayDefaultTimer
                clientDisplayTimer.Start()
            End If
            GlobalVariables.display_serialport.print_peso(valor)
            GlobalVariables.display_serialport.writeenabled = False
        End If
    End Sub


    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub set_cliente_fields(ByVal provedor As String, ByVal especie As String, ByVal texto As String, Optional ByVal reemplaza As Integer = 0)
        ' The free text is written only when reemplaza is 1. writeenabled is not cleared and no
        ' timer is started.
        If GlobalVariables.display_serialport IsNot Nothing AndAlso GlobalVariables.display_serialport.writeenabled Then
            GlobalVariables.display_serialport.print_provedor(provedor)
            GlobalVariables.display_serialport.print_especie(especie)
            If reemplaza = 1 Then
                GlobalVariables.display_serialport.print_texto_livre(texto)
            End If

        End If
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub set_all_cliente_fields(ByVal provedor As String, ByVal especie As String, ByVal texto As String, ByVal peso As String, Optional ByVal tempo As Double = 0)
        ' tempo is in milliseconds and overrides the default. With tempo above 0, writes are
        ' locked until the timer fires; with tempo 0, writes stay enabled.
        If GlobalVariables.display_serialport IsNot Nothing AndAlso GlobalVariables.display_serialport.writeenabled Then
            GlobalVariables.display_serialport.print_provedor(provedor)
            GlobalVariables.display_serialport.print_especie(especie)
            GlobalVariables.display_serialport.print_texto_livre(texto)

            If tempo > 0 Then
                clientDisplayTimer.Interval = tempo
                GlobalVariables.display_serialport.writeenabled = False
                clientDisplayTimer.Start()
            End If

        End If
    End Sub


    ''' <summary>
    ''' Created by Set_Start together with the client display from fccd.dat.
    ''' </summary>
    Private WithEvents clientDisplayTimer As System.Timers.Timer

    ''' <summary>
    ''' Stopping here makes each Start fire once, then writes to the client display are enabled
    ''' again.
    ''' </summary>
    Private Sub clientDisplayTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles clientDisplayTimer.Elapsed
        If GlobalVariables.display_serialport IsNot Nothing Then
            clientDisplayTimer.Stop()
            GlobalVariables.display_serialport.writeenabled = True
        End If
    End Sub

    Private WithEvents mylistener As Melrelia_Listener

    Private WithEvents myscale As MelreliaADC180


    ''' <summary>
    ''' Re-raises the listener's zero event to COM clients as PassZero.
    ''' </summary>
    Private Sub mylistener_scale_zero() Handles mylistener.scale_zero
        RaiseEvent PassZero()
    End Sub

    Private Sub mylistener_scale_weight_received(ByVal resp As String) Handles mylistener.scale_weight_received
        RaiseEvent WeightReceived(resp)
    End Sub

End Class
