''' <summary>
''' Drives a real Form1 against the stubbed bridge library by writing lines into the file that
''' HIDUART_DEVICES names. The stub rereads that file at each call, so Plug can attach or detach
''' bridges in the middle of a test. Every text that TextBox2 shows is recorded in statuses, and
''' tests assert on that sequence. Work that lands through timers or message-loop callbacks is
''' awaited with Pump. Each test builds its form through Start, except the calculateBytes test, and
''' Dispose removes the form and the temp file.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private Const Bridge As String = "CP2110 HID USB-to-UART Bridge;"
    ''' <summary>
    ''' GetTempFileName creates an empty file, so no device is attached until Plug writes to it.
    ''' </summary>
    Private ReadOnly devicesFile As String = Path.GetTempFileName()
    Private ReadOnly statuses As New List(Of String)
    Private form As Form1

    Public Sub New()
        Environment.SetEnvironmentVariable("HIDUART_DEVICES", devicesFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Dispose()
        File.Delete(devicesFile)
    End Sub

    ''' <summary>
    ''' Plug() with no lines empties the file, which unplugs every bridge.
    ''' </summary>
    Private Sub Plug(ParamArray lines() As String)
        File.WriteAllLines(devicesFile, lines)
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' A name that is not among the form's direct controls gives Nothing.
        Return CType(form.Controls(name), T)
    End Function

    ''' <summary>
    ''' DoEvents runs timer ticks and marshalled updates on this thread; the assertion fails the
    ''' test once 20 seconds have passed.
    ''' </summary>
    Private Shared Sub Pump(done As Func(Of Boolean))
        Dim sw = Stopwatch.StartNew()
        While Not done()
            Assert.True(sw.ElapsedMilliseconds < 20000, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Private Sub Start(ParamArray lines() As String)
        Plug(lines)
        form = New Form1()
        ' The handler is added before Show so that the statuses written during load are captured
        ' as well.
        AddHandler Find(Of TextBox)("TextBox2").TextChanged, Sub(s, e) statuses.Add(CType(s, TextBox).Text)
        form.Show()
        ' Every line counts, not only bridges, because other devices are listed as "-"; the two
        ' phase items show that load has filled the boxes.
        Pump(Function() Box(3).Items.Count = 2 AndAlso Devices.Items.Count = lines.Length)
    End Sub

    Private ReadOnly Property Devices As ListBox
        Get
            Return Find(Of ListBox)("ListBox1")
        End Get
    End Property

    Private Function Box(number As Integer) As ComboBox
        Return Find(Of ComboBox)("ComboBox" & number)
    End Function

    ' Selected text and colour of the CPR, LPR and Z phase boxes.
    Private Function Boxes() As String()
        Return {1, 2, 3}.Select(Function(n) Box(n).Text & " " & Box(n).BackColor.Name).ToArray()
    End Function

    Private Sub Pick(number As Integer, text As String)
        ' A text that is not listed gives IndexOf -1, which clears the selection.
        Box(number).SelectedIndex = Box(number).Items.IndexOf(text)
    End Sub

    <Fact>
    Public Sub StartFillsTheListsAfterLoadThenScans()
        Start(Bridge & "ENC-0001;FF 87 50 50")
        Assert.Equal({"Starting", "Wait", ""}, statuses.Take(3))
        Dim cpr = Box(1).Items, lpr = Box(2).Items
        Assert.Equal(65536, cpr.Count)
        Assert.Equal(65536, lpr.Count)
        ' Each LPR entry is four times its CPR entry at both ends of the range.
        Assert.Equal({"1", "4", "65536", "262144"}, {cpr(0), lpr(0), cpr(65535), lpr(65535)})
        Assert.Equal({"90°", "180°"}, Box(3).Items.Cast(Of String))
        Assert.Equal("ENC-0001", Devices.Items(0))
    End Sub

    <Fact>
    Public Sub ScanListsBridgesBySerialAndRebuildsWhenTheCountChanges()
        Start(Bridge & "ENC-0001", "USB Keyboard;KB-01")
        Assert.Equal({"ENC-0001", "-"}, Devices.Items.Cast(Of String))
        Plug(Bridge & "ENC-0001", "USB Keyboard;KB-01", Bridge & "ENC-0002")
        Pump(Function() Devices.Items.Count = 3)
        Assert.Equal({"ENC-0001", "-", "ENC-0002"}, Devices.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ConnectReadsTheEncodersSettings()
        Start(Bridge & "ENC-0001;FF 87 50 50")
        Devices.SelectedIndex = 0
        ' "FF 87 50 50" equals calculateBytes(1024, True): (FF And 7F) + (87 And 7F) << 7 = 127 +
        ' 896 = 1023, so LPR is 1024 and CPR is 256, and True is shown as 90°.
        Assert.Equal({"256 White", "1024 White", "90° White"}, Boxes())
        Assert.Equal("Read OK", statuses.Last())
    End Sub

    <Fact>
    Public Sub UnpluggingTheConnectedBridgeClearsTheSelectionsAndRescans()
        Start(Bridge & "ENC-0001;FF 87 50 50")
        Devices.SelectedIndex = 0
        Plug()
        Pump(Function() Devices.Items.Count = 0)
        Assert.Equal({-1, -1, -1}, {Box(1).SelectedIndex, Box(2).SelectedIndex, Box(3).SelectedIndex})
    End Sub

    <Fact>
    Public Sub SelectingWhileOpenClosesAndAnEntryThatCantBeOpenedResets()
        Start(Bridge & "ENC-0001;FF 87 50 50", "USB Keyboard;KB-01")
        Devices.SelectedIndex = 0
        Devices.SelectedIndex = 1
        Assert.Equal({-1, -1, -1, -1}, {Devices.SelectedIndex, Box(1).SelectedIndex, Box(2).SelectedIndex, Box(3).SelectedIndex})
        Devices.SelectedIndex = 1
        Assert.Equal(-1, Devices.SelectedIndex)
        Assert.Equal("", statuses.Last())
        Devices.SelectedIndex = 0
        Assert.Equal("Read OK", statuses.Last())
    End Sub

    <Fact>
    Public Sub APickSelectsItsPartnerAndTurnsWhiteOnlyWhereTheDeviceHoldsIt()
        Start(Bridge & "ENC-0001;FF 87 50 50", Bridge & "ENC-0004;7E 87 50 50")
        Devices.SelectedIndex = 0
        Pick(1, "512")
        ' Picking CPR 512 also selects its LPR 2048; both differ from the device's 256/1024, so
        ' they are grey, while the untouched phase stays white.
        Assert.Equal({"512 LightGray", "2048 LightGray", "90° White"}, Boxes())
        Pick(3, "180°")
        Pick(2, "1024")
        Assert.Equal({"256 White", "1024 White", "180° LightGray"}, Boxes())
        ' LPR 1023 is not listed, so LPR stays unselected when the phase is picked.
        Devices.SelectedIndex = 1
        Devices.SelectedIndex = 1
        Pick(3, "180°")
        Assert.Equal({" LightGray", " LightGray", "180° LightGray"}, Boxes())
    End Sub

    <Fact>
    Public Sub ProgramWritesTheChosenSettingsAndReadsThemBack()
        Start(Bridge & "ENC-0007;FF 87 50 50")
        Devices.SelectedIndex = 0
        Pick(2, "2048")
        Pick(3, "180°")
        Dim button = Find(Of Button)("Button3")
        button.PerformClick()
        ' The second click comes while the first write still holds the bridge, so it is refused
        ' with ERROR.
        button.PerformClick()
        Assert.Equal("ERROR", statuses.Last())
        Pump(Function() statuses.LastIndexOf("Read OK") > statuses.IndexOf("Write OK") AndAlso statuses.Contains("Write OK"))
        Dim sent = form.calculateBytes(2048, False)
        Assert.Contains("<-- " & String.Join(" ", sent), statuses)
        ' The readback matches every pick, so all three boxes turn white.
        Assert.Equal({"512 White", "2048 White", "180° White"}, Boxes())
        ' A pick while the write runs leaves the bridge to the write and is compared by its readback.
        Dim mark = statuses.Count
        ' 71 is &H47 in decimal, the first byte of the write, so the pick lands while the write is
        ' running.
        AddHandler Find(Of TextBox)("TextBox2").TextChanged, Sub(s, e) If CType(s, TextBox).Text = "-->71" Then Pick(1, "1024")
        button.PerformClick()
        Pump(Function() statuses.LastIndexOf("Read OK") > statuses.LastIndexOf("Write OK") AndAlso statuses.LastIndexOf("Write OK") > mark)
        ' The readback still holds 512/2048, so the picked 1024 and its partner 4096 stay grey.
        Assert.Equal({"1024 LightGray", "4096 LightGray", "180° White"}, Boxes())
    End Sub

    <Fact>
    Public Sub AStepThatHangsIsAbortedAndTheNextSelectionOpens()
        Dim bridges = {Bridge & "ENC-0005;FF 87 50 50", Bridge & "ENC-0006;FF 87 50 50"}
        Start(bridges)
        Devices.SelectedIndex = 0
        ' Unplugged while &H48 is sent, so no reply comes, and plugged back before Timer1 looks.
        AddHandler Find(Of TextBox)("TextBox2").TextChanged,
            Sub(s, e)
                Dim text = CType(s, TextBox).Text
                If text.StartsWith("-->") AndAlso text.Contains("<--") Then Plug()
                ' 72 is &H48 in decimal.
                If text = "-->72" Then Plug(bridges)
            End Sub
        Find(Of Button)("Button3").PerformClick()
        ' The step is reported as Failed and the status is then cleared.
        Pump(Function() statuses.Contains("Failed") AndAlso statuses.Last() = "")
        Assert.Equal({"", ""}, {Box(1).Text, Box(2).Text})
        Devices.SelectedIndex = 1
        Assert.Equal("Read OK", statuses.Last())
        Assert.Equal(1, Devices.SelectedIndex)
    End Sub

    <Fact>
    Public Sub CalculateBytesSetsEvenParityAndTheRangeFlag()
        form = New Form1()
        ' This is the 1024-LPR, 90° set that the stub devices hold.
        Assert.Equal(New Byte() {&HFF, &H87, &H50, &H50}, form.calculateBytes(1024, True))
        ' The range flag in byte 3 is &H40 up to LPR 65536, &H20 up to 131072, and 0 above that.
        Dim cases As (lpr As Integer, flag As Integer)() = {(4, &H40), (65536, &H40), (65540, &H20), (131072, &H20), (131076, 0), (262144, 0)}
        For Each c In cases
            Dim b = form.calculateBytes(c.lpr, False)
            ' Each byte carries even parity, so it always has an even number of one bits.
            Assert.All(b, Sub(x) Assert.Equal(0, Convert.ToString(x, 2).Count(Function(bit) bit = "1"c) Mod 2))
            Assert.Equal(c.flag, b(3) And &H60)
            ' LPR - 1 is split into 7 + 7 + 4 bits; 262144 gives 262143, which is 18 one bits and
            ' just fits.
            Assert.Equal(c.lpr - 1, (b(0) And &H7F) + ((b(1) And &H7F) << 7) + ((b(2) And &HF) << 14))
        Next
    End Sub

    <Fact>
    Public Sub ABridgeWithNothingAnsweringLeavesTheBoxesAsTheyWere()
        ' A line with no setting bytes means the stub never queues a reply for this bridge.
        Start(Bridge & "ENC-0003")
        Pick(1, "512")
        Pick(2, "2048")
        Dim before = Boxes()
        Devices.SelectedIndex = 0
        Assert.Equal(before, Boxes())
        ' 12 is &HC, the settings request, which went unanswered.
        Assert.Equal("-->12", statuses.Last())
    End Sub
End Class
