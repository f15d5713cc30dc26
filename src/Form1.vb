''' <summary>
''' Drives a CP2110 HID-to-UART bridge through SLABHIDTOUART to list bridges, open one, and read and
''' write a four-byte setting on the device on its UART. Form1_Load, through a short thread, fills
''' the combo boxes on the UI thread, runs findDevices and starts Timer1. Each tick of Timer1 runs
''' whatever the shared init delegate holds: findDevices to rescan, or readConnectedDevice once
''' connectDevice has opened a bridge. Button3 runs SendReceiveData on a worker thread, which
''' encodes the picks with calculateBytes and sends them in four rounds; Timer1 aborts it once the
''' shared stopwatch passes one second. SendReceiveData1 and SendReceiveData2 read the four bytes
''' back and decode them into the combo boxes.
''' </summary>
Public Class Form1
    Private HID_UART_HANDLE As IntPtr
    ''' <summary>
    ''' One VID and PID per listed device, indexed like ListBox1. findDevices resizes both with
    ''' ReDim, which leaves every entry 0, and connectDevice passes the entries at the selected
    ''' index to HidUart_Open.
    ''' </summary>
    Dim CP2110_VID() As UInt16 = New UInt16(0) {}
    Dim CP2110_PID() As UInt16 = New UInt16(0) {}

    Dim gautibaitaiSk As Byte
    Dim gautibaitai(9) As Byte

    Public Delegate Sub SomeWorkDelegate()
    Dim SendReceve As SomeWorkDelegate
    Dim init As SomeWorkDelegate

    Dim thread As Threading.Thread
    Dim startThread As Threading.Thread

    ''' <summary>
    ''' zphase and lpr are filled by formosNuskaitymas1 from ComboBox3 and ComboBox2 just before
    ''' SendReceiveData passes them to calculateBytes.
    ''' </summary>
    Dim zphase As Boolean
    Dim lpr As Integer

    Dim DeviceNames1(0) As String
    Dim DeviceNames2(0) As String
    Dim DeviceCount2 As UInt32

    ''' <summary>
    ''' Shared by the I/O routines and Timer1_Tick. Each routine restarts it before a wait, its poll
    ''' loops quit after 1000 ms, and Timer1_Tick aborts a still-running worker once it passes 1000
    ''' ms.
    ''' </summary>
    Private sw As New Stopwatch
    Private tm1, tm2, tm3, tm4, tm5 As Integer


    ''' <summary>
    ''' Closes any open bridge, then relabels ListBox1 from the current device count. Entries whose
    ''' option-6 string equals the CP2110 bridge name show their option-4 string, and the others
    ''' show "-". Timer1_Tick reruns it each second while init points here.
    ''' </summary>
    Public Sub findDevices()
        Dim locRs As Integer, NumDevices As UInt32
        Dim ConnectionIsOpened As Boolean

        Dim buffer As New System.Text.StringBuilder(256)
        Dim i As Long

        CP2110_VID(0) = 0
        CP2110_PID(0) = 0

        TextBox2.Text = ""

        ' Get the number of CP2110 devices that are connected
        locRs = SLABHIDTOUART.HidUart_GetNumDevices(NumDevices, 0, 0)

        ' Repeats until HidUart_IsOpened reports closed or returns an error. Each pass pumps UI
        ' messages and waits 50 ms, then closes a handle that is still open.
        Do
            locRs = SLABHIDTOUART.HidUart_IsOpened(HID_UART_HANDLE, ConnectionIsOpened)
            If locRs <> 0 Then Exit Do
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(50)
            If ConnectionIsOpened Then locRs = SLABHIDTOUART.HidUart_Close(HID_UART_HANDLE)
        Loop While ConnectionIsOpened

        ' Rows are recreated only when the device count differs from the row count; otherwise the
        ' existing rows are relabelled in place below.
        If ListBox1.Items.Count <> NumDevices Then
            ListBox1.Items.Clear()
            For i = 0 To NumDevices - 1
                ListBox1.Items.Add("----->")
            Next
        End If
        If NumDevices = 0 Then
            Exit Sub
        End If

        ' ReDim without Preserve resets every VID and PID to 0. ListBox1 row i, array entry i and
        ' library device number i all refer to the same device.
        ReDim CP2110_VID(NumDevices - 1) : ReDim CP2110_PID(NumDevices - 1) : ReDim DeviceNames1(NumDevices - 1)
        For i = 0 To NumDevices - 1
            locRs = SLABHIDTOUART.HidUart_GetString(i, CP2110_VID(i), CP2110_PID(i), buffer, 6)
            ' Only a bridge whose option-6 string matches this exact name is labelled with its
            ' option-4 string. readConnectedDevice later looks for the same option-4 string to
            ' find the open device's row.
            If buffer.ToString() = "CP2110 HID USB-to-UART Bridge" Then
                locRs = SLABHIDTOUART.HidUart_GetString(i, CP2110_VID(i), CP2110_PID(i), buffer, 4)
                ListBox1.Items(i) = buffer.ToString()
            Else
                ListBox1.Items(i) = "-"
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Toggles the connection. With a bridge open it closes it; otherwise it opens the bridge at
    ''' ListBox1's selection, configures it, reads the device's setting through SendReceiveData1 and
    ''' hands the timer to readConnectedDevice. The close path and any failed setup step both end at
    ''' label 1, which clears every selection and rescans.
    ''' </summary>
    Public Sub connectDevice()
        Dim ConnectionIsOpened As Boolean
        Dim locRs As Integer

        ' Detached for the whole call, so selection changes made here or by readConnectedDevice do
        ' not re-enter connectDevice.
        RemoveHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged

        locRs = SLABHIDTOUART.HidUart_IsOpened(HID_UART_HANDLE, ConnectionIsOpened)

        If ConnectionIsOpened Then
            locRs = SLABHIDTOUART.HidUart_Close(HID_UART_HANDLE)
        Else
            If ListBox1.SelectedIndex >= 0 Then

                Dim usbnumber As UInt32 = ListBox1.SelectedIndex
                ' The list index doubles as the library's device number, because findDevices
                ' filled the rows in device-number order.
                locRs = SLABHIDTOUART.HidUart_Open(HID_UART_HANDLE, usbnumber, CP2110_VID(usbnumber), CP2110_PID(usbnumber))
                If locRs <> 0 Then GoTo 1
                locRs = SLABHIDTOUART.HidUart_FlushBuffers(HID_UART_HANDLE, True, True)
                If locRs <> 0 Then GoTo 1
                ' Opens the UART at 9600 baud. Reads and writes get 20 ms timeouts below, so each
                ' poll-loop read returns after a short wait with whatever has arrived.
                locRs = SLABHIDTOUART.HidUart_SetUartConfig(HID_UART_HANDLE, 9600, 3, 0, 1, 0)
                If locRs <> 0 Then GoTo 1
                locRs = SLABHIDTOUART.HidUart_SetUartEnable(HID_UART_HANDLE, True)
                If locRs <> 0 Then GoTo 1
                locRs = SLABHIDTOUART.HidUart_SetTimeouts(HID_UART_HANDLE, 20, 20)
                If locRs <> 0 Then GoTo 1

                ' From here on, Timer1_Tick runs readConnectedDevice each second instead of
                ' findDevices.
                init = New SomeWorkDelegate(AddressOf readConnectedDevice)
                init.Invoke()

                ' Runs on the UI thread, so its Invoke calls execute directly, and the form waits
                ' up to about a second for the four-byte reply that fills the combo boxes.
                SendReceiveData1()
            End If


            ' The readback has reattached it already. Attached twice, it would run connectDevice twice
            ' on the next selection, and the second call would close the device the first opened.
            RemoveHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
            AddHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
            Exit Sub
        End If

1:

        ' Reached after closing the bridge or after a failed setup step. Handlers are detached
        ' while the selections are cleared, so the -1 assignments neither reconnect nor send a
        ' request.
        RemoveHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
        RemoveHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        RemoveHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged
        RemoveHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged

        Me.ListBox1.SelectedIndex = -1
        Me.ComboBox1.SelectedIndex = -1
        Me.ComboBox2.SelectedIndex = -1
        Me.ComboBox3.SelectedIndex = -1
        TextBox2.Text = ""

        AddHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
        AddHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        AddHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged
        AddHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged



        Timer1.Start()

        ' init points back at findDevices, so both this call and each later tick rescan the
        ' bridges.
        init = New SomeWorkDelegate(AddressOf findDevices)
        init.Invoke()

    End Sub

    ''' <summary>
    ''' Runs on each Timer1 tick while a bridge is open. If the option-4 string of the opened device
    ''' can be read, ListBox1's selection moves to the row with the same label. If that read fails,
    ''' the UI is cleared and init switches back to findDevices, which runs at once and on every
    ''' later tick.
    ''' </summary>
    Public Sub readConnectedDevice()
        Dim locRs As Integer
        Dim buffer As New System.Text.StringBuilder(256)
        Dim usbnumber As Integer

        locRs = SLABHIDTOUART.HidUart_GetOpenedString(HID_UART_HANDLE, buffer, 4)

        If (locRs = 0) Then
            For usbnumber = 0 To (ListBox1.Items.Count - 1)
                If ListBox1.Items.Item(usbnumber).ToString() = buffer.ToString Then
                    ' The selection is set only when it differs. Outside connectDevice the handler
                    ' is attached, and a change would call connectDevice, which closes an open
                    ' bridge.
                    If ListBox1.SelectedIndex <> usbnumber Then
                        ListBox1.SelectedIndex = usbnumber
                    End If
                    Exit For
                End If
            Next
        Else
            Me.ListBox1.SelectedIndex = -1
            TextBox2.Text = ""
            init = New SomeWorkDelegate(AddressOf findDevices)
            init.Invoke()

        End If

    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        connectDevice()
    End Sub

    ''' <summary>
    ''' Runs every 1000 ms once formosPildymas1 or connectDevice starts Timer1. It first acts as a
    ''' watchdog for the programming thread, then runs the init delegate, so each tick either
    ''' rescans or checks the opened bridge.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If Not (thread Is Nothing) Then
            ' SendReceiveData restarts sw before each step, so this fires only when a single step
            ' has waited more than a second.
            If (thread.IsAlive And sw.ElapsedMilliseconds > 1000) Then
                sw.Reset()
                sw.Stop()
                ' With init now set to findDevices, the Invoke below closes the bridge and rescans
                ' the list in this same tick.
                thread.Abort()
                TextBox2.Text = "Failed"
                init = New SomeWorkDelegate(AddressOf findDevices)
                ComboBox1.Text = ""
                ComboBox2.Text = ""
            End If
        End If

        init.Invoke()

    End Sub

    ''' <summary>
    ''' TextBox2 keeps showing "Wait" until formosPildymas1, posted by that thread, runs
    ''' findDevices, which clears it.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox2.Text = "Starting"

        startThread = New Threading.Thread(AddressOf initialisation)
        startThread.Start()

        TextBox2.Text = "Wait"
    End Sub

    Public Delegate Sub formosPildymas()
    Public Sub initialisation()
        Dim entryPoint As formosPildymas = AddressOf Me.formosPildymas1
        ' The worker only marshals the fill onto the UI thread, since controls may be touched only
        ' there. This lets Load return and show "Wait" first. BeginInvoke always posts it; Mono's Invoke
        ' would run it on this thread while Load still runs, and Timer1 would never tick.
        Me.BeginInvoke(entryPoint)
    End Sub
    ''' <summary>
    ''' Fills ComboBox1 with 1 to 65536 and ComboBox2 with 4 to 262144 in steps of 4, 65536 rows
    ''' each, so row k reads k+1 and 4(k+1); for example, row 255 holds "256" and "1024". The combo
    ''' handlers rely on this pairing when they copy one index to the other. DoEvents after each of
    ''' the 131072 adds keeps the window responsive.
    ''' </summary>
    Public Sub formosPildymas1()
        ComboBox1.Items.Clear()
        For i = 4 To 262144 Step 4

            ComboBox1.Items.Add((i / 4).ToString)
            Windows.Forms.Application.DoEvents()
        Next
        ComboBox2.Items.Clear()
        For i = 4 To 262144 Step 4

            ComboBox2.Items.Add(i.ToString)
            Windows.Forms.Application.DoEvents()
        Next
        ComboBox3.Items.Clear()
        ComboBox3.Items.Add("90°")
        ComboBox3.Items.Add("180°")

        ' The first scan runs and Timer1 starts only after both lists are full.
        init = New SomeWorkDelegate(AddressOf findDevices)
        init.Invoke()


        Timer1.Interval = 1000
        Timer1.Start()

    End Sub

    Public Delegate Sub formosNuskaitymas()
    ''' <summary>
    ''' Copies the picks into the lpr and zphase fields; SendReceiveData calls it through Me.Invoke
    ''' so the combo boxes are read on the UI thread. With no ComboBox2 pick, lpr is 0. ComboBox3
    ''' row 0 ("90°") gives True, and row 1 ("180°") or no pick gives False.
    ''' </summary>
    Public Sub formosNuskaitymas1()
        If ComboBox2.SelectedItem Is Nothing Then
            lpr = 0
        Else
            Dim lprText = CStr(ComboBox2.SelectedItem)
            ' ComboBox2 rows are the decimal strings added by formosPildymas1, so the parse yields
            ' a value from 4 to 262144.
            lpr = Integer.Parse(lprText)
        End If

        If ComboBox3.SelectedItem Is Nothing Then
            zphase = False
        Else
            If ComboBox3.SelectedIndex = 0 Then
                zphase = True
            End If
            If ComboBox3.SelectedIndex = 1 Then
                zphase = False
            End If
        End If
    End Sub

    Public Delegate Sub formosAtnaujinimas(ByVal baitai() As Byte)
    ''' <summary>
    ''' Decodes a four-byte reply and selects the matching rows. Bits 0–6 of bytes 0 and 1 and bits
    ''' 0–3 of byte 2 form an 18-bit value, and bit 0x10 of byte 3 picks the ComboBox3 row. For
    ''' example, the reply 255, 135, 80, 80 gives 127 + 7·128 + 0 = 1023, so ComboBox2 selects
    ''' "1024" (row 255), ComboBox1 selects "256", and the set 0x10 bit selects "90°".
    ''' </summary>
    Public Sub formosAtnaujinimas1(ByVal receiveBuffer As Byte())
        ' This local hides the lpr field, so decoding leaves the value set by formosNuskaitymas1
        ' untouched.
        Dim lpr As Integer
        Dim bt1, bt2, bt3, bt4 As Integer
        bt1 = receiveBuffer(0) And &H7F
        bt2 = receiveBuffer(1) And &H7F
        bt2 = bt2 << 7
        ' The 0xF mask drops the bit-7 parity and the 0x50 that calculateBytes XORs into byte 2.
        bt3 = (receiveBuffer(2) And &HF)
        bt3 = bt3 << 14
        lpr = bt1 + bt2 + bt3
        bt4 = receiveBuffer(3)

        ' Handlers are detached so the selections below do not trigger connectDevice or
        ' SendReceiveData2; all four are reattached at the end.
        RemoveHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
        RemoveHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        RemoveHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged
        RemoveHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged
        Dim i As Integer
        Dim listedLpr As String
        Dim readLpr As String
        ' Gray marks a box the reply did not confirm; a box turns white only when a matching row
        ' gets selected.
        Me.ComboBox1.BackColor = Color.LightGray
        Me.ComboBox2.BackColor = Color.LightGray
        Me.ComboBox3.BackColor = Color.LightGray

        For i = 0 To ComboBox2.Items.Count - 1


            listedLpr = ComboBox2.Items.Item(i).ToString()
            ' calculateBytes subtracts one before encoding, so one is added back before comparing
            ' with the row text. If no row matches, both boxes stay gray and keep their selection.
            readLpr = (lpr + 1).ToString()
            If listedLpr = readLpr Then
                Me.ComboBox1.SelectedIndex = i
                Me.ComboBox2.SelectedIndex = i
                Me.ComboBox1.BackColor = Color.White
                Me.ComboBox2.BackColor = Color.White
                Exit For

            End If
        Next
        ' If byte 3 bit 0x10 is set, row 0 ("90°") is selected; if it is clear, row 1 ("180°") is.
        ' The two tests exclude each other, so ComboBox3 always turns white here.
        If Not (bt4 And &H10) = 0 Then
            Me.ComboBox3.SelectedIndex = 0
            Me.ComboBox3.BackColor = Color.White
        End If
        If (bt4 And &H10) = 0 Then
            Me.ComboBox3.SelectedIndex = 1
            Me.ComboBox3.BackColor = Color.White
        End If
        AddHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
        AddHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        AddHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged
        AddHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Checks a reply against the current picks instead of changing them. It decodes the same way
    ''' as formosAtnaujinimas1, and each box turns white only if its pick agrees with the device. It
    ''' runs on the UI thread through Invoke from SendReceiveData2.
    ''' </summary>
    Public Sub formosAtnaujinimas2(ByVal receiveBuffer As Byte())
        Dim lpr As Integer
        Dim bt1, bt2, bt3, bt4 As Integer
        Dim lpr_set_txt As String
        Dim lpr_set As Integer
        Dim matches As Boolean
        bt1 = receiveBuffer(0) And &H7F
        bt2 = receiveBuffer(1) And &H7F
        bt2 = bt2 << 7
        bt3 = (receiveBuffer(2) And &HF)
        bt3 = bt3 << 14
        lpr = bt1 + bt2 + bt3
        bt4 = receiveBuffer(3)

        RemoveHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
        RemoveHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        RemoveHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged
        RemoveHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged
        Me.ComboBox1.BackColor = Color.LightGray
        Me.ComboBox2.BackColor = Color.LightGray
        Me.ComboBox3.BackColor = Color.LightGray


        lpr_set_txt = CStr(ComboBox2.SelectedItem)
        ' With no selection in ComboBox2, Val gives 0 as in formosNuskaitymas1, and no LPR matches.
        lpr_set = Val(lpr_set_txt) - 1

        ' lpr_set is the pick minus one: the pick "1024" gives 1023, which equals a decoded 1023.
        If (lpr = lpr_set) Then
            Me.ComboBox2.BackColor = Color.White
        End If
        ' ComboBox1 is judged in quarters: a decoded 1023 gives (1023 + 1) / 4 = 256, compared
        ' against the ComboBox2 pick plus one, divided by four. The quotient is rounded when
        ' stored in the Integer lpr.
        lpr = (lpr + 1) / 4
        lpr_set_txt = CStr(ComboBox1.SelectedItem)
        If lpr = (lpr_set + 1) / 4 Then
            Me.ComboBox1.BackColor = Color.White
        End If


        ' The bit test matches formosAtnaujinimas1, but ComboBox3 turns white only if its row
        ' already agrees; with no pick it stays gray.
        If Not (bt4 And &H10) = 0 Then
            matches = ComboBox3.SelectedIndex = 0
            If matches Then
                Me.ComboBox3.BackColor = Color.White
            End If
        End If
        If (bt4 And &H10) = 0 Then
            matches = ComboBox3.SelectedIndex = 1
            If matches Then
                Me.ComboBox3.BackColor = Color.White
            End If
        End If
        AddHandler ListBox1.SelectedIndexChanged, AddressOf ListBox1_SelectedIndexChanged
        AddHandler ComboBox1.SelectedIndexChanged, AddressOf ComboBox1_SelectedIndexChanged
        AddHandler ComboBox2.SelectedIndexChanged, AddressOf ComboBox2_SelectedIndexChanged
        AddHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged
    End Sub


    ''' <summary>
    ''' Encodes a ComboBox2 value and a ComboBox3 phase into the four bytes that SendReceiveData
    ''' sends. Bytes 0–2 hold lpr − 1 in 7-bit groups, and byte 3 is a flag built from the phase and
    ''' the value's range. In each byte, bit 7 is set when the low seven bits hold an odd number of
    ''' ones, so every byte ends with an even count.
    ''' </summary>
    Public Function calculateBytes(ByVal lpr As Integer, ByVal phase As Boolean) As Byte()
        Dim par, bit As Boolean, i, temp As Integer
        Dim bayt1, bayt2, bayt3, bayt4 As Byte
        Dim baitai(3) As Byte
        ' The value is encoded one less than the row value; 1024 becomes 1023 (0x3FF).
        lpr = lpr - 1
        ' into the first byte write the 7 least significant bits
        temp = lpr And &H7F
        bayt1 = temp
        par = False
        ' Counts ones by toggling par for each set bit. For 1023, temp is 0x7F with seven ones, so
        ' bayt1 becomes 0x7F Xor 0x80 = 255.
        For i = 0 To 7
            bit = (temp And &H1) <> 0
            temp >>= 1
            If bit Then
                par = bit Xor par
            End If
        Next
        If par Then
            bayt1 = bayt1 Xor &H80
        End If

        ' into the second byte write 8 to 14 significant bits
        temp = (lpr >> 7) And &H7F
        ' For 1023, (1023 >> 7) And 0x7F = 7, which has three ones, so bayt2 becomes 7 Xor 0x80 =
        ' 135.
        bayt2 = temp
        par = False
        For i = 0 To 7
            bit = (temp And &H1) <> 0
            temp >>= 1
            If bit Then
                par = bit Xor par
            End If
        Next
        If par Then
            bayt2 = bayt2 Xor &H80
        End If

        ' into the third byte write 15 to 21 significant bits
        temp = ((lpr >> 14) And &H7F) Xor &H50
        bayt3 = temp
        par = False
        For i = 0 To 7
            bit = (temp And &H1) <> 0
            temp >>= 1
            If bit Then
                par = bit Xor par
            End If
        Next
        If par Then
            bayt3 = bayt3 Xor &H80
        End If

        ' Byte 3 gets 0x10 when phase is True, plus 0x40 for lpr 3 to 65535, 0x20 for 65536 to
        ' 131071, or nothing for 131072 to 262143. For 1023 with phase True this is 0x50 = 80,
        ' already even. With phase False it is 0x40, which gets bit 7 and becomes 192.
        temp = 0
        If phase Then
            temp = temp + &H10
        End If
        If lpr >= 3 Then
            If lpr <= 65535 Then
                temp = temp + &H40
            End If
        End If
        If lpr >= 65536 Then
            If lpr <= 131071 Then
                temp = temp + &H20
            End If
        End If
        If lpr >= 131072 Then
            If lpr <= 262143 Then
                temp = temp + &H0
            End If
        End If
        bayt4 = temp
        par = False
        For i = 0 To 7
            bit = (temp And &H1) <> 0
            temp >>= 1
            If bit Then
                par = bit Xor par
            End If
        Next
        If par Then
            bayt4 = bayt4 Xor &H80
        End If

        ' For the rows "1024" and "90°", the result is 255, 135, 80, 80.
        baitai(0) = bayt1
        baitai(1) = bayt2
        baitai(2) = bayt3
        baitai(3) = bayt4
        Return baitai
    End Function

    ''' <summary>
    ''' Mirroring the index into ComboBox2 keeps each "n" paired with "4n". Nothing is sent until
    ''' both boxes have a pick.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        If ComboBox1.SelectedIndex = -1 Or ComboBox2.SelectedIndex = -1 Then
            Exit Sub
        End If
        ComboBox2.SelectedIndex = ComboBox1.SelectedIndex
        ' While the programming thread owns the bridge, its own readback compares the pick.
        If Not (thread Is Nothing) AndAlso thread.IsAlive Then Exit Sub
        SendReceiveData2()

    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        If ComboBox1.SelectedIndex = -1 Or ComboBox2.SelectedIndex = -1 Then
            Exit Sub
        End If
        ComboBox1.SelectedIndex = ComboBox2.SelectedIndex
        If Not (thread Is Nothing) AndAlso thread.IsAlive Then Exit Sub
        SendReceiveData2()
    End Sub

    ''' <summary>
    ''' Any phase change asks the device for its stored value, so ComboBox3 is coloured by whether
    ''' the device agrees.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        SendReceiveData2()

    End Sub

    ''' <summary>
    ''' Starts SendReceiveData on a new worker thread when a bridge is open and no earlier worker is
    ''' still running; if a worker is still alive, it only shows "ERROR". ComboBox3's handler is
    ''' detached here, and formosAtnaujinimas1 or 2 reattaches it.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim locRs As Integer, connectionIsOpened As Boolean
        RemoveHandler ComboBox3.SelectedIndexChanged, AddressOf ComboBox3_SelectedIndexChanged
        locRs = SLABHIDTOUART.HidUart_IsOpened(HID_UART_HANDLE, connectionIsOpened)
        Try

            If connectionIsOpened Then

                If (thread Is Nothing) Then
                    thread = New Threading.Thread(AddressOf SendReceiveData)
                    thread.Start()
                    Return
                End If
                If (Not thread Is Nothing) And (Not thread.IsAlive) Then
                    thread = New Threading.Thread(AddressOf SendReceiveData)
                    thread.Start()
                    Return
                End If
                TextBox2.Text = "ERROR"

            End If
        Catch ex As Exception
            TextBox2.Text = "ERROR"
            Timer1.Stop()
            Return
        End Try

    End Sub
    ''' <summary>
    ''' Writes the picked setting to the device on the worker thread, in four rounds. Each round
    ''' sends a one-byte command (0x47, 0x48, 0x49 or 0x4A) that is answered by one byte, then one
    ''' encoded byte that is answered by four bytes. The waits poll every 50 ms, and Timer1_Tick
    ''' aborts the thread once sw passes 1000 ms. The last four-byte reply decides between "Write
    ''' OK" and "Write error", and SendReceiveData2 then reads the value back.
    ''' </summary>
    Public Sub SendReceiveData()
        ' Device Variables
        Dim numBytesToRead As UInt32
        Dim bytesRead As UInt32
        Dim locRs As Integer

        Dim numBytesToWrite As UInt32
        Dim bytesWritten As UInt32
        Dim sendBuffer(0) As Byte
        Dim setTxt As New SetTextCallback(AddressOf tekstas)

        Dim getValue As formosNuskaitymas = AddressOf Me.formosNuskaitymas1
        Dim receiveBuffer2(0) As Byte
        ' A four-byte reply may come in parts; each part is copied in after the bytes already read.
        Dim receivePart(3) As Byte
        Dim baitas(3) As Byte
        ' Reads the picks on the UI thread before encoding, so changing the boxes during the run
        ' does not alter the bytes being sent.
        Me.Invoke(getValue)
        baitas = calculateBytes(lpr, zphase)
        ' sw is restarted before each step, so the one-second limits apply to each wait rather
        ' than to the whole run.
        sw.Restart()
        sendBuffer = New Byte(0) {}
        sendBuffer(0) = &H47
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)

        Dim text As String
        text = "-->" + sendBuffer(0).ToString()
        Invoke(setTxt, text)
        tm1 = sw.ElapsedMilliseconds
        sw.Restart()
        receiveBuffer2 = New Byte(0) {}
        numBytesToRead = 1
        Dim bytesRead2 As UInt32 = 0
        Do
            System.Threading.Thread.Sleep(50)
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receiveBuffer2, numBytesToRead, bytesRead)

            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead < 1

        text = "<--" + receiveBuffer2(0).ToString()
        Invoke(setTxt, text)
        tm2 = sw.ElapsedMilliseconds
        sw.Restart()

        sendBuffer = New Byte(0) {}
        sendBuffer(0) = baitas(0)
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)
        If locRs = 0 Then
            text = "-->" + sendBuffer(0).ToString()
        Else : text = text + "--> send error:" + locRs.ToString()
        End If
        Invoke(setTxt, text)
        If locRs <> 0 Then Exit Sub
        receiveBuffer2 = New Byte(3) {}
        numBytesToRead = 4
        bytesRead2 = 0
        Do
            ' Asks only for the bytes still missing; a reply arriving as 1 byte and then 3 bytes
            ' is copied to offset 0, then offset 1, and bytesRead2 reaches 4.
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receivePart, numBytesToRead - bytesRead2, bytesRead)
            Array.Copy(receivePart, 0, receiveBuffer2, bytesRead2, bytesRead)
            bytesRead2 = bytesRead2 + bytesRead
            System.Threading.Thread.Sleep(50)
            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead2 < 4

        text = text + "<--"
        For i = 0 To (bytesRead2 - 1)
            text = text + " " + receiveBuffer2(i).ToString
        Next
        Invoke(setTxt, text)
        sw.Restart()
        sendBuffer = New Byte(0) {}
        sendBuffer(0) = &H48
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)
        text = "-->" + sendBuffer(0).ToString()
        Invoke(setTxt, text)
        ' Stop followed by Start resumes without clearing, so the next wait's time adds to this
        ' write's time.
        sw.Stop()
        sw.Start()


        receiveBuffer2 = New Byte(0) {}
        numBytesToRead = 1
        bytesRead2 = 0
        Do
            System.Threading.Thread.Sleep(50)
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receiveBuffer2, numBytesToRead, bytesRead)
        Loop While bytesRead < 1

        text = "<--" + receiveBuffer2(0).ToString()
        If sw.ElapsedMilliseconds > 1000 Then Exit Sub
        If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub

        Invoke(setTxt, text)
        sw.Restart()

        sendBuffer = New Byte(0) {}
        sendBuffer(0) = baitas(1)
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)
        If locRs = 0 Then
            text = "-->" + sendBuffer(0).ToString()
        Else : text = "--> send error:" + locRs.ToString()
        End If
        Invoke(setTxt, text)

        If locRs <> 0 Then Exit Sub
        receiveBuffer2 = New Byte(3) {}
        numBytesToRead = 4
        bytesRead2 = 0
        Do
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receivePart, numBytesToRead - bytesRead2, bytesRead)
            Array.Copy(receivePart, 0, receiveBuffer2, bytesRead2, bytesRead)
            bytesRead2 = bytesRead2 + bytesRead
            System.Threading.Thread.Sleep(50)
            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead2 < 4

        text = "<--"
        For i = 0 To (bytesRead2 - 1)
            text = text + " " + receiveBuffer2(i).ToString
        Next
        Invoke(setTxt, text)


        tm3 = sw.ElapsedMilliseconds
        sw.Restart()

        sendBuffer = New Byte(0) {}
        sendBuffer(0) = &H49
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)

        text = text + "-->" + sendBuffer(0).ToString() + vbNewLine
        Invoke(setTxt, text)

        sw.Restart()
        receiveBuffer2 = New Byte(0) {}
        numBytesToRead = 1
        bytesRead2 = 0
        Do
            System.Threading.Thread.Sleep(50)
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receiveBuffer2, numBytesToRead, bytesRead)
            If sw.ElapsedMilliseconds > 1000 Or Not (Application.OpenForms.OfType(Of Form1).Any) Then
                Invoke(setTxt, "reading error 3")
                Exit Sub
            End If


        Loop While bytesRead < 1
        text = "<--" + receiveBuffer2(0).ToString() + vbNewLine
        Invoke(setTxt, text)

        sw.Restart()
        sendBuffer = New Byte(0) {}
        sendBuffer(0) = baitas(2)
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)
        If locRs = 0 Then
            text = "-->" + sendBuffer(0).ToString() + vbNewLine
        Else : text = "--> send error:" + locRs.ToString()
        End If
        Invoke(setTxt, text)
        If locRs <> 0 Then Exit Sub
        receiveBuffer2 = New Byte(3) {}
        numBytesToRead = 4
        bytesRead2 = 0
        Do
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receivePart, numBytesToRead - bytesRead2, bytesRead)
            Array.Copy(receivePart, 0, receiveBuffer2, bytesRead2, bytesRead)
            bytesRead2 = bytesRead2 + bytesRead
            System.Threading.Thread.Sleep(50)
            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead2 < 4

        text = "<--"
        For i = 0 To (bytesRead2 - 1)
            text = text + " " + receiveBuffer2(i).ToString
        Next
        Invoke(setTxt, text)
        tm4 = sw.ElapsedMilliseconds

        sendBuffer = New Byte(0) {}
        sendBuffer(0) = &H4A
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)

        text = text + "-->" + sendBuffer(0).ToString() + vbNewLine
        Invoke(setTxt, text)


        sw.Restart()
        receiveBuffer2 = New Byte(0) {}
        numBytesToRead = 1
        bytesRead2 = 0
        Do
            System.Threading.Thread.Sleep(50)
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receiveBuffer2, numBytesToRead, bytesRead)
            If sw.ElapsedMilliseconds > 1000 Or Not (Application.OpenForms.OfType(Of Form1).Any) Then
                Invoke(setTxt, "reading error 4")
                Exit Sub
            End If


        Loop While bytesRead < 1

        text = "<--" + receiveBuffer2(0).ToString() + vbNewLine
        Invoke(setTxt, text)


        sw.Restart()
        sendBuffer = New Byte(0) {}
        sendBuffer(0) = baitas(3)
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)
        If locRs = 0 Then
            text = "-->" + sendBuffer(0).ToString() + vbNewLine
        Else : text = "--> send error:" + locRs.ToString()
        End If
        Invoke(setTxt, text)


        If locRs <> 0 Then Exit Sub

        receiveBuffer2 = New Byte(3) {}
        numBytesToRead = 4
        bytesRead2 = 0
        Do
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receivePart, numBytesToRead - bytesRead2, bytesRead)
            Array.Copy(receivePart, 0, receiveBuffer2, bytesRead2, bytesRead)
            bytesRead2 = bytesRead2 + bytesRead
            System.Threading.Thread.Sleep(50)
            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead2 < 4

        text = "<--"
        For i = 0 To (bytesRead2 - 1)
            text = text + " " + receiveBuffer2(i).ToString
        Next
        Invoke(setTxt, text)
        ' "Write OK" needs the device's last four-byte answer to repeat all four encoded bytes in
        ' order.
        If receiveBuffer2(0) = baitas(0) And receiveBuffer2(1) = baitas(1) And receiveBuffer2(2) = baitas(2) And receiveBuffer2(3) = baitas(3) Then
            Invoke(setTxt, "Write OK")
        Else : Invoke(setTxt, "Write error")

        End If

        tm5 = sw.ElapsedMilliseconds
        sw.Stop()
        If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub

        SendReceiveData2()
    End Sub

    ''' <summary>
    ''' Reads the device's setting right after connectDevice opens the bridge. It writes 0x0C, waits
    ''' for a four-byte reply and passes it to formosAtnaujinimas1, which selects the matching rows.
    ''' After 1000 ms, or once Form1 is gone, it returns without changing the boxes.
    ''' </summary>
    Public Sub SendReceiveData1()
        ' Device Variables
        Dim numBytesToRead As UInt32
        Dim bytesRead As UInt32
        Dim locRs As Integer

        Dim numBytesToWrite As UInt32
        Dim bytesWritten As UInt32
        Dim sendBuffer(0) As Byte
        Dim setTxt As New SetTextCallback(AddressOf tekstas)

        Dim entryPoint1 As formosAtnaujinimas = AddressOf Me.formosAtnaujinimas1

        Dim receiveBuffer2(3) As Byte

        sw.Restart()
        sendBuffer = New Byte(0) {}
        sendBuffer(0) = &HC
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)

        Dim text As String
        text = "-->" + sendBuffer(0).ToString()
        Invoke(setTxt, text)
        tm1 = sw.ElapsedMilliseconds
        sw.Restart()
        receiveBuffer2 = New Byte(3) {}
        numBytesToRead = 4
        Dim bytesRead2 As UInt32 = 0
        ' Each read starts at index 0 and asks for all four bytes, so the loop ends only when a
        ' single read returns the whole reply.
        Do
            System.Threading.Thread.Sleep(50)
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receiveBuffer2, numBytesToRead, bytesRead)
            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead < 4

        Invoke(setTxt, "Read OK")
        sw.Restart()
        sw.Stop()
        Invoke(entryPoint1, receiveBuffer2)
        If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
    End Sub

    ''' <summary>
    ''' Sends the same request as SendReceiveData1, but the reply goes to formosAtnaujinimas2, which
    ''' only colours the boxes against the current picks. It is called from the combo handlers on
    ''' the UI thread and at the end of SendReceiveData on the worker thread; Invoke serves both.
    ''' </summary>
    Public Sub SendReceiveData2()
        ' Device Variables
        Dim numBytesToRead As UInt32
        Dim bytesRead As UInt32
        Dim locRs As Integer

        Dim numBytesToWrite As UInt32
        Dim bytesWritten As UInt32
        Dim sendBuffer(0) As Byte
        Dim setTxt As New SetTextCallback(AddressOf tekstas)

        Dim entryPoint1 As formosAtnaujinimas = AddressOf Me.formosAtnaujinimas2

        Dim receiveBuffer2(2) As Byte

        sw.Restart()
        Invoke(setTxt, "Send request")
        sendBuffer = New Byte(0) {}
        sendBuffer(0) = &HC
        numBytesToWrite = sendBuffer.Length
        locRs = SLABHIDTOUART.HidUart_Write(HID_UART_HANDLE, sendBuffer, numBytesToWrite, bytesWritten)

        Dim text As String
        text = "-->" + sendBuffer(0).ToString()
        Invoke(setTxt, text)
        tm1 = sw.ElapsedMilliseconds
        sw.Restart()
        Invoke(setTxt, "Receive")
        receiveBuffer2 = New Byte(3) {}
        numBytesToRead = 4
        Dim bytesRead2 As UInt32 = 0
        Do
            System.Threading.Thread.Sleep(50)
            locRs = SLABHIDTOUART.HidUart_Read(HID_UART_HANDLE, receiveBuffer2, numBytesToRead, bytesRead)
            If sw.ElapsedMilliseconds > 1000 Then Exit Sub
            If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
        Loop While bytesRead < 4

        Invoke(setTxt, "Read OK")
        sw.Restart()
        sw.Stop()

        Invoke(entryPoint1, receiveBuffer2)

        If Not (Application.OpenForms.OfType(Of Form1).Any) Then Exit Sub
    End Sub
    Public Delegate Sub SetTextCallback(ByVal txt As String)

    ''' <summary>
    ''' TextBox2 holds only the latest status line; each call replaces it.
    ''' </summary>
    Public Sub tekstas(ByVal txt As String)
        TextBox2.Text = txt

    End Sub

End Class
