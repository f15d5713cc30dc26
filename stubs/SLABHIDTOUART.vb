' Stand-in for the HID-to-UART library that Form1 calls, for the CP2110 bridges attached to this machine and
' for the encoder on a bridge's UART; none of them can be had here. The attached devices are the lines of the
' file that the environment variable HIDUART_DEVICES names, read anew at each call:
'     product;serial;the four setting bytes of the encoder on the UART, in hex
' for example "CP2110 HID USB-to-UART Bridge;ENC-0001;FF 87 50 50". A line without bytes is a bridge with
' nothing answering on its UART. Each call returns 0 on success and a non-zero code on failure.
Module SLABHIDTOUART
    Private Const CP2110_PRODUCT As String = "CP2110 HID USB-to-UART Bridge"
    Private Const DEVICE_NOT_FOUND As Integer = 1
    Private Const INVALID_HANDLE As Integer = 2
    Private Const INVALID_OPTION As Integer = 3

    Private Class Port
        Public Serial As String
        Public IsOpen As Boolean = True
        Public Received As New Queue(Of Byte)
    End Class

    Private Class Encoder
        Public Settings() As Byte
        ' Index of the setting byte that the next byte written replaces, or -1.
        Public Pending As Integer = -1
    End Class

    Private ReadOnly gate As New Object
    Private ReadOnly ports As New Dictionary(Of IntPtr, Port)
    Private ReadOnly encoders As New Dictionary(Of String, Encoder)
    Private lastHandle As Integer

    Private Function Devices() As List(Of String())
        Dim path = Environment.GetEnvironmentVariable("HIDUART_DEVICES")
        If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return New List(Of String())
        Return IO.File.ReadAllLines(path).Where(Function(l) l.Trim() <> "").Select(Function(l) l.Split(";"c).Select(Function(f) f.Trim()).ToArray()).ToList()
    End Function

    Private Function Field(ByVal device() As String, ByVal index As Integer) As String
        Return If(index < device.Length, device(index), "")
    End Function

    ' Option 6 is the product string, option 4 the serial string.
    Private Function FillString(ByVal device() As String, ByVal options As Byte, ByVal deviceString As System.Text.StringBuilder) As Integer
        If options <> 4 And options <> 6 Then Return INVALID_OPTION
        deviceString.Clear().Append(Field(device, If(options = 6, 0, 1)))
        Return 0
    End Function

    Private Function Attached(ByVal serial As String) As String()
        Return Devices().FirstOrDefault(Function(d) Field(d, 1) = serial)
    End Function

    Private Function OpenPort(ByVal handle As IntPtr) As Port
        Dim port As Port = Nothing
        If ports.TryGetValue(handle, port) AndAlso port.IsOpen Then Return port
        Return Nothing
    End Function

    Private Function OpenPortResult(ByVal handle As IntPtr) As Integer
        Return If(OpenPort(handle) Is Nothing, INVALID_HANDLE, 0)
    End Function

    ''' <summary>
    ''' vid and pid are ignored here, so every line of the devices file is counted, including ones
    ''' that are not CP2110 bridges; the real library counts only devices that match the given
    ''' vendor and product ID.
    ''' </summary>
    Public Function HidUart_GetNumDevices(ByRef numDevices As UInt32, ByVal vid As UInt16, ByVal pid As UInt16) As Integer
        numDevices = CUInt(Devices().Count)
        Return 0
    End Function

    Public Function HidUart_GetString(ByVal deviceNum As UInt32, ByVal vid As UInt16, ByVal pid As UInt16, ByVal deviceString As System.Text.StringBuilder, ByVal options As Byte) As Integer
        Dim list = Devices()
        If deviceNum >= list.Count Then Return DEVICE_NOT_FOUND
        Return FillString(list(CInt(deviceNum)), options, deviceString)
    End Function

    Public Function HidUart_Open(ByRef device As IntPtr, ByVal deviceNum As UInt32, ByVal vid As UInt16, ByVal pid As UInt16) As Integer
        Dim list = Devices()
        If deviceNum >= list.Count OrElse Field(list(CInt(deviceNum)), 0) <> CP2110_PRODUCT Then Return DEVICE_NOT_FOUND
        SyncLock gate
            lastHandle += 1
            device = New IntPtr(lastHandle)
            ports(device) = New Port With {.Serial = Field(list(CInt(deviceNum)), 1)}
        End SyncLock
        Return 0
    End Function

    Public Function HidUart_IsOpened(ByVal device As IntPtr, ByRef opened As Boolean) As Integer
        Dim port As Port = Nothing
        If Not ports.TryGetValue(device, port) Then Return INVALID_HANDLE
        opened = port.IsOpen
        Return 0
    End Function

    Public Function HidUart_Close(ByVal device As IntPtr) As Integer
        Dim port = OpenPort(device)
        If port Is Nothing Then Return INVALID_HANDLE
        port.IsOpen = False
        Return 0
    End Function

    Public Function HidUart_FlushBuffers(ByVal device As IntPtr, ByVal flushTransmit As Boolean, ByVal flushReceive As Boolean) As Integer
        Dim port = OpenPort(device)
        If port Is Nothing Then Return INVALID_HANDLE
        If flushReceive Then
            SyncLock gate
                port.Received.Clear()
            End SyncLock
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Every setting is accepted without any check here; the real library rejects out-of-range UART
    ''' settings with a parameter error.
    ''' </summary>
    Public Function HidUart_SetUartConfig(ByVal device As IntPtr, ByVal baudRate As UInt32, ByVal dataBits As Byte, ByVal parity As Byte, ByVal stopBits As Byte, ByVal flowControl As Byte) As Integer
        Return OpenPortResult(device)
    End Function

    Public Function HidUart_SetUartEnable(ByVal device As IntPtr, ByVal enable As Boolean) As Integer
        Return OpenPortResult(device)
    End Function

    Public Function HidUart_SetTimeouts(ByVal device As IntPtr, ByVal readTimeout As UInt32, ByVal writeTimeout As UInt32) As Integer
        Return OpenPortResult(device)
    End Function

    Public Function HidUart_GetOpenedString(ByVal device As IntPtr, ByVal deviceString As System.Text.StringBuilder, ByVal options As Byte) As Integer
        Dim port = OpenPort(device)
        If port Is Nothing Then Return INVALID_HANDLE
        Dim line = Attached(port.Serial)
        If line Is Nothing Then Return DEVICE_NOT_FOUND
        Return FillString(line, options, deviceString)
    End Function

    ' The encoder answers &HC with its four setting bytes. &H47 to &H4A are echoed and make the next byte
    ' replace setting byte 0 to 3, after which the encoder answers with its four setting bytes.
    Public Function HidUart_Write(ByVal device As IntPtr, ByVal buffer() As Byte, ByVal numBytesToWrite As UInt32, ByRef numBytesWritten As UInt32) As Integer
        numBytesWritten = 0
        Dim port = OpenPort(device)
        If port Is Nothing Then Return INVALID_HANDLE
        Dim line = Attached(port.Serial)
        If line Is Nothing Then Return DEVICE_NOT_FOUND
        SyncLock gate
            Dim encoder As Encoder = Nothing
            If Not encoders.TryGetValue(port.Serial, encoder) Then
                Dim settings = Field(line, 2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray()
                If settings.Length = 4 Then
                    encoder = New Encoder With {.Settings = settings}
                    encoders(port.Serial) = encoder
                End If
            End If
            For i = 0 To CInt(numBytesToWrite) - 1
                Dim b = buffer(i)
                numBytesWritten += 1UI
                If encoder Is Nothing Then Continue For
                If encoder.Pending >= 0 Then
                    encoder.Settings(encoder.Pending) = b
                    encoder.Pending = -1
                    Array.ForEach(encoder.Settings, AddressOf port.Received.Enqueue)
                ElseIf b = &HC Then
                    Array.ForEach(encoder.Settings, AddressOf port.Received.Enqueue)
                ElseIf b >= &H47 And b <= &H4A Then
                    encoder.Pending = b - &H47
                    port.Received.Enqueue(b)
                End If
            Next
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' Returns at once with whatever is queued and reports success even when fewer bytes than asked
    ''' were read; the real call waits up to the read timeout and then reports a read timeout.
    ''' </summary>
    Public Function HidUart_Read(ByVal device As IntPtr, ByVal buffer() As Byte, ByVal numBytesToRead As UInt32, ByRef numBytesRead As UInt32) As Integer
        numBytesRead = 0
        Dim port = OpenPort(device)
        If port Is Nothing Then Return INVALID_HANDLE
        SyncLock gate
            While numBytesRead < numBytesToRead And port.Received.Count > 0
                buffer(CInt(numBytesRead)) = port.Received.Dequeue()
                numBytesRead += 1UI
            End While
        End SyncLock
        Return 0
    End Function
End Module
