<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Display as a caller uses it, with the test playing the display program's end of the wire and
''' socat pseudo-terminals standing in for the serial devices. Files beside the DLL and
''' GlobalVariables are shared, so the tests run one at a time.
''' </summary>
Public Class DisplayTests
    Implements IDisposable

    ''' <summary>
    ''' Files written here sit beside the library, where Display reads its .dat settings.
    ''' </summary>
    Private ReadOnly beside As String = AppContext.BaseDirectory
    ''' <summary>
    ''' Each test gets a new instance, so fake binds DisplayPort afresh. Dispose must close it, or
    ''' the next test's bind fails.
    ''' </summary>
    Private ReadOnly fake As New FakeDisplay()
    Private display As New Display()

    ''' <summary>
    ''' Polls every 20 ms. After 5 seconds the failing Assert.True throws and ends the test.
    ''' </summary>
    Friend Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As DateTime = Now.AddSeconds(5)
        Do Until condition()
            Assert.True(Now < deadline, "timed out")
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Set_Stop runs before the fake closes. The files and globals are then cleared, so the
        ' next test starts with dllHubScale, adc200Old and weight_type back at their defaults.
        display.Set_Stop()
        fake.Dispose()
        For Each name As String In {beside & "\com.dat", beside & "fccd.dat", beside & "hub.dat", beside & "\adc200.dat", "C:\Lineo\lineobalance.txt", "C:\Lineo\balancelineo.txt"}
            File.Delete(name)
        Next
        GlobalVariables.dllHubScale = False
        GlobalVariables.adc200Old = 0
        GlobalVariables.weight_type = 0
    End Sub

    <Fact>
    Public Sub WeighingGoesThroughTheDisplayProgram()
        ' A second Set_Start without a Set_Stop in between is expected to return 5 instead of 1.
        Assert.Equal(1, display.Set_Start())
        Assert.Equal(5, display.Set_Start())
        display.Set_PLU("Pears", 3.99, 0, 0)
        Assert.Equal("0;Pears;3.99;0;0;", fake.NextMessage())
        ' Replies are keyed by the exact message text, so Get_Peso and Get_Total are expected to
        ' send "4;0" and "5;0".
        fake.Replies("4;0") = "3;0;1.250"
        fake.Replies("5;0") = "2;4.99"
        ' A weight product reports status 1 whatever the display says.
        Assert.Equal("1;1.250", CStr(display.Get_Peso()))
        Assert.Equal("4.99", CStr(display.Get_Total()))
        ' Stopping frees the listener's port, so the library starts again.
        Assert.Equal(1, display.Set_Stop())
        Assert.Equal(1, display.Set_Start())
    End Sub

    <Fact>
    Public Sub GetPesoKeepsTheStatusOfUnitProductsAndReportsNoAnswer()
        display.Set_Start()
        ' With nothing answering, the weight part is Send_Message's "-1" after its cycles run out.
        Assert.Equal("0;-1", CStr(display.Get_Peso()))
        display.Set_PLU("Bread", 0.8, 0, 1)
        fake.Replies("4;0") = "3;0;0.500"
        Assert.Equal("0;0.500", CStr(display.Get_Peso()))
    End Sub

    <Fact>
    Public Sub AnOldReplyDoesNotAnswerALaterCall()
        display.Set_Start()
        Assert.Equal("-1", CStr(display.Get_Total()))
        ' This late reply may still be stored after the timeout, since awaitedCode stays "2". The
        ' next Send_Message sets reply to Nothing before sending, so only "2;2.00" answers it.
        fake.Send("2;1.00")
        Thread.Sleep(100)
        fake.Replies("5;0") = "2;2.00"
        Assert.Equal("2.00", CStr(display.Get_Total()))
    End Sub

    <Fact>
    Public Sub SetPluFormatsThePriceBySetupAndAdc200StretchesTheWait()
        ' Without adc200.dat the price goes out as given. After "240;1" the new Display pads it to
        ' two decimals. Once com.dat exists, even empty, the message ends without the free-text
        ' field.
        display.Set_PLU("Pears", 3.5, 0, 0, "x")
        Assert.Equal("0;Pears;3.5;0;0;x", fake.NextMessage())
        File.WriteAllText(beside & "\adc200.dat", "240;1")
        display = New Display()
        display.Set_PLU("Pears", 3.5, 0, 0, "x")
        Assert.Equal("0;Pears;3.50;0;0;x", fake.NextMessage())
        File.WriteAllText(beside & "\com.dat", "")
        display.Set_PLU("Pears", 3.5, 0, 0, "x")
        Assert.Equal("0;Pears;3.5;0;0", fake.NextMessage())
        ' 240 cycles wait four times the 120 ms of the default 60.
        display.Set_Start()
        Dim total As Task(Of String) = Task.Run(Function() CStr(display.Get_Total()))
        ' Sent at 250 ms, the reply is caught only because the wait was stretched; with the
        ' default wait it would come too late.
        Thread.Sleep(250)
        fake.Send("2;9.99")
        Assert.Equal("9.99", total.Result)
    End Sub

    <Fact>
    Public Sub ScaleBoardReadingsRegisterOncePerPlacement()
        Using board As New PtyPair()
            ' The 0.020 here lies above the 0.010 reading that later counts as taking the item
            ' off.
            File.WriteAllText(beside & "\com.dat", board.Device & ";0.020;9600")
            Assert.Equal(1, display.Set_Start())
            GlobalVariables.weight_type = 1
            Assert.Equal("0;-1", CStr(display.Get_Peso()))
            fake.Replies("4;0") = "3;1;0.500"
            ' 0.000 is at or below the minimum and sets can_register, so 0.500 is read as a new
            ' placement.
            board.WriteLine("0.000kg")
            board.WriteLine("0.500kg")
            WaitFor(Function() GlobalVariables.peso_serial = "0.500")
            Assert.Equal("1;0.500", CStr(display.Get_Peso()))
            Assert.Equal("1;0.500", CStr(display.Get_Peso()))
            ' After 600 ms with no new placement, the same weight is expected to read as zero,
            ' with a comma decimal.
            Thread.Sleep(600)
            Assert.Equal("1;0,000", CStr(display.Get_Peso()))
            ' Taken off and placed again.
            board.WriteLine("0.010")
            board.WriteLine("0.700kg")
            WaitFor(Function() GlobalVariables.peso_serial = "0.700")
            Assert.Equal("1;0.500", CStr(display.Get_Peso()))
            ' A negative net weight from the display program is expected to come back as zero.
            fake.Replies("4;0") = "3;1;-0.010"
            Assert.Equal("1;0,000", CStr(display.Get_Peso()))
        End Using
    End Sub

    <Fact>
    Public Sub CustomerDisplayTakesOneWriteUntilItsTimerUnlocks()
        Using pole As New PtyPair()
            File.WriteAllText(beside & "fccd.dat", pole.Device & ";9600;20;300")
            Assert.Equal(1, display.Set_Start())
            display.set_texto("Thanks")
            Assert.Equal(ChrW(12) & Space(20) & "Thanks" & Space(14), pole.Read(41))
            display.set_valor("9.999")
            ' The 9.999 write is expected to be dropped while the Thanks write holds the display;
            ' the 500 ms pause lets it unlock before 1.250.
            Thread.Sleep(500)
            display.set_valor("1.250")
            ' 1.250 is right-aligned in its 10 characters, so its 5 leading spaces plus the 4
            ' after Thanks make the 9.
            Assert.Equal(ChrW(12) & Space(20) & "Thanks" & Space(9) & "1.250", pole.Read(41))
        End Using
    End Sub

    <Fact>
    Public Sub DisplayProgramMessagesRaiseTheEvents()
        Dim zero As New ManualResetEventSlim()
        Dim weight As String = Nothing
        AddHandler display.PassZero, Sub() zero.Set()
        AddHandler display.WeightReceived, Sub(resp) weight = resp
        display.Set_Start()
        ' The weight is sent first so that, once the zero event is seen, its handler has already
        ' run on the listener thread.
        fake.Send("61;1;0.500")
        fake.Send("60;")
        Assert.True(zero.Wait(1000))
        Assert.Equal("1;0.500", weight)
    End Sub

    <Fact>
    Public Sub LineoFilesLoadThePluAndTakeWeightAndTotal()
        ' A restart takes the Lineo timer that Set_Stop disposed.
        display.Set_Start()
        display.Set_Stop()
        display.Set_Start()
        File.WriteAllText("C:\Lineo\lineobalance.txt", "12;Pears;3.99")
        ' The display program answers with comma decimals. The file written back is expected to
        ' hold the article code from lineobalance.txt, with dot decimals.
        fake.Replies("43;0") = "12;0;0;Pears;1,250;3,99;4,99"
        display.LineoStart()
        WaitFor(Function() File.Exists("C:\Lineo\balancelineo.txt"))
        ' Loading the Lineo line is expected to send a PLU with type field 1 and an empty free
        ' text.
        Assert.Equal("0;Pears;3.99;0;1;", fake.NextMessage())
        Assert.False(File.Exists("C:\Lineo\lineobalance.txt"))
        Assert.Equal("12;1.250;4.99", File.ReadAllText("C:\Lineo\balancelineo.txt").Trim())
        display.LineoStop()
        File.Delete("C:\Lineo\balancelineo.txt")
        fake.Replies("43;0") = "12;0;0;Pears;2,000;3,99;7,98"
        ' After LineoStop, 1.5 seconds pass without a new file even though a reply is ready,
        ' showing that no timer tick still runs.
        Thread.Sleep(1500)
        Assert.False(File.Exists("C:\Lineo\balancelineo.txt"))
        ' A line that does not parse is dropped, not read again on every tick.
        File.WriteAllText("C:\Lineo\lineobalance.txt", "13;Apples")
        display.LineoStart()
        WaitFor(Function() Not File.Exists("C:\Lineo\lineobalance.txt"))
    End Sub

    <Fact>
    Public Sub ScaleHubLinesAnswerGetPeso()
        Using hub As New PtyPair()
            File.WriteAllText(beside & "hub.dat", hub.Device & ";9600")
            Assert.Equal(1, display.Set_Start())
            display.Set_PLU("Pears", 3.99, 0, 0)
            ' A weight product takes status 1, and field 2 is the weight.
            hub.WriteLine("4;0;1.250;x;x;x;0001000")
            WaitFor(Function() CStr(display.Get_Peso()) = "1;1.250")
            ' A unit product takes the fourth character of field 6 as its status.
            display.Set_PLU("Bread", 0.8, 0, 1)
            ' Changing the PLU keeps the last hub reading until a new line comes.
            Assert.Equal("1;1.250", CStr(display.Get_Peso()))
            hub.WriteLine("4;1;0.500;x;x;x;0000000")
            WaitFor(Function() CStr(display.Get_Peso()) = "0;0.500")
            ' A line starting with 5 is expected to leave the reading unchanged.
            hub.WriteLine("5;1;9.999;x;x;x;0001000")
            Thread.Sleep(300)
            Assert.Equal("0;0.500", CStr(display.Get_Peso()))
            hub.WriteLine("4;bad")
            WaitFor(Function() CStr(display.Get_Peso()) = "1;0.000")
        End Using
    End Sub

    <Fact>
    Public Sub GetTareReadsModeAndTare()
        display.Set_Start()
        ' Without a reply Get_Tare is expected to give an empty mode and 1. With a reply it passes
        ' on the mode and tare that follow the code.
        Assert.Equal(";1", CStr(display.Get_Tare()))
        fake.Replies("38;0") = "7;T;0.100"
        Assert.Equal("T;0.100", CStr(display.Get_Tare()))
    End Sub

    <Fact>
    Public Sub WindowCommands()
        ' These need no Set_Start, since the fake takes every datagram on DisplayPort whether the
        ' listener runs or not.
        Assert.Equal(200.0, display.Set_Left(100))
        Assert.Equal("992;100", fake.NextMessage())
        display.Set_Width(300)
        Assert.Equal("993;300", fake.NextMessage())
        display.Set_Width(0)
        Assert.Equal("998;", fake.NextMessage())
    End Sub

    <Fact>
    Public Sub PrintingAndVendorCommands()
        display.Set_Start()
        ' The semicolons of the serial settings go out as "|", so they stay one field of the
        ' message.
        fake.Replies("1;1;P1;9600|8|N|1;2;10;80;60") = "1;1"
        Assert.Equal(1, display.Set_Printer("P1", "9600;8;N;1", 2))
        ' Each NextMessage drains one sent message, so the one read at the end is VTotal's.
        fake.NextMessage()
        ' A zero character in the document is expected to go out as the three characters 2, 255
        ' and 3, and the reply "1;done" to give 0.
        fake.Replies("1;2;a" & ChrW(2) & ChrW(255) & ChrW(3) & "b1") = "1;done"
        Assert.Equal(0, display.Set_Doc("a" & ChrW(0) & "b", 1))
        fake.NextMessage()
        Assert.Equal(-1, display.Clear_PrintedDoc())
        fake.NextMessage()
        display.VTotal(3, "D1", 1)
        Assert.Equal("18;3;D1;1;V3;;", fake.NextMessage())
    End Sub
End Class
