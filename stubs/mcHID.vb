' Stand-in for mcHID.dll, the Windows USB HID library that the program reaches its device through,
' which can't be had here. It holds only the calls the program makes, and behind them a plain
' stand-in device: the altimeter's USB bootloader, vendor ID &H1781 and product ID &H833.
' The environment variable HID_DEVICE_FILE names a device file, checked twice a second: while it
' exists the device is plugged in, and its text is the number the device answers to command 5
' (110 for an 18F1XK50, 100 for an 18F2XJ50). Notifications are posted to the host's message loop,
' as the library posts window messages, never raised inside the call that caused them.

Namespace mcHID

    Public Module HidLibrary

        Private Const DeviceHandle As Integer = 1
        Private Const DeviceVendorID As Integer = &H1781
        Private Const DeviceProductID As Integer = &H833
        Private Const ReportSize As Integer = 65

        Private Host As Control
        Private OnPlugged As Action(Of Integer)
        Private OnUnplugged As Action(Of Integer)
        Private OnChanged As Action
        Private OnRead As Action(Of Integer)
        Private DeviceCheck As Timer

        Private Plugged As Boolean
        Private ReadNotify As Boolean
        Private ReadOnly Reports As New Queue(Of Byte())
        Private Unposted As Integer

        ' The bootloader: its memory image, the rows programmed since the erase, and where it stands
        ' in a row (0 a command, 1 the row address, 2 on the row data).
        Private ReadOnly Memory(&HFFFF) As Byte
        Private ReadOnly Programmed As New SortedSet(Of Integer)
        Private RowLength As Integer = 64
        Private RowStep As Integer
        Private RowAddress As Integer

        Public Function hidConnect(ByVal pHost As Control, ByVal plugged As Action(Of Integer), ByVal unplugged As Action(Of Integer),
                                   ByVal changed As Action, ByVal read As Action(Of Integer)) As Boolean
            Host = pHost
            OnPlugged = plugged
            OnUnplugged = unplugged
            OnChanged = changed
            OnRead = read
            CheckDevice(Nothing, EventArgs.Empty)
            DeviceCheck = New Timer With {.Interval = 500}
            AddHandler DeviceCheck.Tick, AddressOf CheckDevice
            DeviceCheck.Start()
            Return True
        End Function

        Public Sub hidDisconnect()
            DeviceCheck.Dispose()
            Plugged = False
        End Sub

        Public Function hidGetHandle(ByVal vendorID As Integer, ByVal productID As Integer) As Integer
            If Plugged AndAlso vendorID = DeviceVendorID AndAlso productID = DeviceProductID Then Return DeviceHandle
            Return 0
        End Function

        Public Function hidGetVendorID(ByVal pHandle As Integer) As Integer
            Return If(pHandle = DeviceHandle, DeviceVendorID, 0)
        End Function

        Public Function hidGetProductID(ByVal pHandle As Integer) As Integer
            Return If(pHandle = DeviceHandle, DeviceProductID, 0)
        End Function

        Public Sub hidSetReadNotify(ByVal pHandle As Integer, ByVal state As Boolean)
            If pHandle <> DeviceHandle Then Return
            ReadNotify = state
            PostReads()
        End Sub

        ''' <summary>
        ''' Sends the 65-byte output report that starts at pData (report ID first).
        ''' </summary>
        Public Function hidWriteEx(ByVal vendorID As Integer, ByVal productID As Integer, ByRef pData As Byte) As Boolean
            If hidGetHandle(vendorID, productID) = 0 Then Return False
            Dim report(ReportSize - 1) As Byte
            Unsafe.CopyBlock(report(0), pData, ReportSize)
            Dim answer As String = Bootloader(report)
            If answer IsNot Nothing Then
                Dim reply(ReportSize - 1) As Byte
                Encoding.ASCII.GetBytes(answer, 0, answer.Length, reply, 1)
                Reports.Enqueue(reply)
                Unposted += 1
                PostReads()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Copies the next input report (65 bytes, report ID first) to pData; False when none waits.
        ''' </summary>
        Public Function hidRead(ByVal pHandle As Integer, ByRef pData As Byte) As Boolean
            If pHandle <> hidGetHandle(DeviceVendorID, DeviceProductID) OrElse Reports.Count = 0 Then Return False
            Unsafe.CopyBlock(pData, Reports.Dequeue()(0), ReportSize)
            Return True
        End Function

        Private Sub PostReads()
            If Not ReadNotify Then Return
            For n As Integer = 1 To Unposted
                Host.BeginInvoke(OnRead, DeviceHandle)
            Next
            Unposted = 0
        End Sub

        Private Sub CheckDevice(ByVal sender As Object, ByVal e As EventArgs)
            Dim present As Boolean = File.Exists(DeviceFile())
            If present = Plugged Then Return
            Plugged = present
            ReadNotify = False
            Reports.Clear()
            Unposted = 0
            RowStep = 0
            Host.BeginInvoke(If(present, OnPlugged, OnUnplugged), DeviceHandle)
            Host.BeginInvoke(OnChanged)
        End Sub

        Private Function DeviceFile() As String
            Return If(Environment.GetEnvironmentVariable("HID_DEVICE_FILE"), "")
        End Function

        ''' <summary>
        ''' Answers one output report as the bootloader does: the answer's ASCII digits, or Nothing.
        ''' </summary>
        Private Function Bootloader(ByVal report() As Byte) As String
            If RowStep = 1 Then
                RowAddress = report(1) * 256 + report(2)
                RowStep = 2
                Return "187"
            ElseIf RowStep >= 2 Then
                Dim part As Integer = Math.Min(RowLength, 32)
                Array.Copy(report, 1, Memory, RowAddress + (RowStep - 2) * part, part)
                Programmed.Add(RowAddress)
                RowStep += 1
                If (RowStep - 2) * part < RowLength Then Return "187"
                RowStep = 0
                Return "85"
            End If

            Select Case report(1)
                Case 70
                    If Encoding.ASCII.GetString(report, 1, 5) = "FLASH" Then Return "85"
                Case 1
                    For k As Integer = 0 To Memory.Length - 1
                        Memory(k) = &HFF
                    Next
                    Programmed.Clear()
                    Return "85"
                Case 2
                    RowStep = 1
                    Return "187"
                Case 3
                    Return "85"
                Case 4
                    For Each address As Integer In Programmed
                        Console.WriteLine(address.ToString("X4") & ": " & BitConverter.ToString(Memory, address, RowLength).Replace("-", " "))
                    Next
                    Return "85"
                Case 5
                    Dim answer As String = File.ReadAllText(DeviceFile()).Trim()
                    RowLength = If(answer = "110", 16, 64)
                    Return answer
            End Select
            Return Nothing
        End Function

    End Module

End Namespace
