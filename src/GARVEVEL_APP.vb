' Flashes Intel HEX firmware into one of two recognised devices over USB HID, acting as the host
' side of a request and acknowledge exchange. OnPlugged opens a handshake. OnRead and
' PortDataReceived decode each report into usbinbuffer and advance a small state machine
' (altimeter_first_connection, McuRecognized, Label_device.Text) until the device type is known;
' after that, every reply only sets DataReceived. Open14K50 or Open2XJ50 parses the chosen file
' into the strings table and packs its data records into send_array. Flash14K50 or Flash2XJ50 then
' streams those rows, blocking in WaitForData for each reply, which relies on OnRead running
' during the DoEvents calls. Button_USB.BackColor doubles as the connected or disconnected flag
' that the handshake and the wait loops test.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms.Cursors
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Ports
Public Class GARVEVEL_APP


    ''' <summary>
    ''' USB vendor and product IDs of the target. OnPlugged and OnUnplugged ignore any device whose
    ''' IDs differ, and every hidWriteEx call addresses the device by this pair.
    ''' </summary>
    Private Const VendorID1 As Integer = &H1781 '6017
    Private Const ProductID1 As Integer = &H833  '2099
    ''' <summary>
    ''' Refreshed by OnChanged; the On* handlers take a parameter with the same name, which shadows
    ''' this field inside them.
    ''' </summary>
    Private pHandle1 As Integer
    ''' <summary>
    ''' Named mutex that enforces a single running instance; it is acquired in Load and released in
    ''' FormClosed.
    ''' </summary>
    Dim objMutex As System.Threading.Mutex
    ''' <summary>
    ''' Holds the incoming report without its leading byte. PassBuffer copies BufferIn(1..64) into
    ''' positions 0..63, and PortDataReceived decodes it as ASCII.
    ''' </summary>
    Dim TempBuffer(BufferInSize) As Byte
    ''' <summary>
    ''' These are upper bounds, not lengths: arrays declared with them run 0..64 and 0..65, so
    ''' BufferIn holds 65 bytes and BufferOut 66. Index 0 is outside the payload: it is zeroed
    ''' before each send and skipped by PassBuffer on receive.
    ''' </summary>
    Const BufferInSize As Integer = 64
    Const BufferOutSize As Integer = 65
    Dim BufferIn(BufferInSize) As Byte
    ''' <summary>
    ''' BufferOut is reused for every command and never cleared, so bytes beyond the current payload
    ''' keep whatever an earlier command wrote there.
    ''' </summary>
    Dim BufferOut(BufferOutSize) As Byte

    Dim i As Integer
    Dim j As Integer
    Dim r As Integer
    Dim SetupTime As Integer
    Dim MinDistance As Integer
    Dim MinSpeed As Integer
    Dim DeviceID As String
    Dim Xmin As Integer
    Dim Xmax As Integer
    Dim Ymin As Integer
    Dim Ymax As Integer
    Dim FilterFactor As Integer
    Dim SpeedFactor As Integer
    Dim AccelerationFactor As Integer

    Dim line As String
    Dim sw As StreamWriter

    Dim ToolTipText(52) As String
    Dim CharID(4) As String
    Dim infoReader As System.IO.FileInfo

    Dim megabytes As Double

    ''' <summary>
    ''' Holds the last reply as text, trimmed and with null characters removed. The handshake and
    ''' flash steps compare it with the decimal strings "85", "187", "100" and "110".
    ''' </summary>
    Dim usbinbuffer As String

    ''' <summary>
    ''' Set by PortDataReceived once the device type is known, and consumed by WaitForData; it is
    ''' how a flash sequence learns that a reply has arrived.
    ''' </summary>
    Dim DataReceived As Boolean
    ''' <summary>
    ''' True once the device has answered the opening request with "85". Together with McuRecognized
    ''' it decides how PortDataReceived reads the next reply.
    ''' </summary>
    Dim altimeter_first_connection As Boolean

    Dim readfinishmode As String
    Dim readstartmode As String
    Dim readtestmode As String
    Dim readmindistance As String
    Dim readsetuptime As String
    Dim readminspeed As String
    Dim memorydump As String

    Dim BMP_T1 As String
    Dim BMP_T2 As String
    Dim BMP_T3 As String
    Dim BMP_P1 As String
    Dim BMP_P2 As String
    Dim BMP_P3 As String
    Dim BMP_P4 As String
    Dim BMP_P5 As String
    Dim BMP_P6 As String
    Dim BMP_P7 As String
    Dim BMP_P8 As String
    Dim BMP_P9 As String

    Private saveFileDialog1 As New SaveFileDialog
    Private path As String

    Private OpenString As String
    Dim linecount As Integer
    Dim textbox_string_array() As String
    Dim notes_string_array() As String
    Dim raw_file As String
    Dim ii As Integer

    Private OpenFileDialog1 As New OpenFileDialog()
    Private dt_signature As New DataTable
    Private dt_flight As New DataTable
    Private StringSeparators() As String = {";"}
    Dim tempstr() As String

    Private CH_RAW(8) As String
    Dim timestamp As Double
    Dim pressure As Double
    Dim temperature As Double
    Dim stop_real_time As Integer
    Dim pressureKPA As Double
    Dim temperatureC As Double

    Dim fail_pos As Integer

    Dim bytes() As Byte

    Dim memory_dl_active As Integer


    Dim readspsmode As Integer

    Dim BMP_T1i As Integer
    Dim BMP_T2i As Integer
    Dim BMP_T3i As Integer
    Dim BMP_P1i As Integer
    Dim BMP_P2i As Integer
    Dim BMP_P3i As Integer
    Dim BMP_P4i As Integer
    Dim BMP_P5i As Integer
    Dim BMP_P6i As Integer
    Dim BMP_P7i As Integer
    Dim BMP_P8i As Integer
    Dim BMP_P9i As Integer

    Dim BMP280_X1 As Double
    Dim BMP280_X2 As Double
    Dim BMP280_X3 As Double
    Dim BMP280_B3 As Double
    Dim BMP280_T As Double
    Dim window As Integer


    Dim altitude As Double
    Dim c1 As Double
    Dim c2 As Double
    Dim k As Integer


    Dim tempf As Double
    Dim tempft As Double
    Dim tempfp As Double
    Dim tempax As Double
    Dim tempay As Double
    Dim tempaz As Double
    Dim acc_filter As Double
    Dim vel_filter As Double


    Dim forced As Integer

    Dim altmax(2) As Double
    Dim altvmax(2) As Double
    Dim altgmax(2) As Double
    Dim vasc(2) As Double
    Dim vmaxasc(2) As Double
    Dim tasc(2) As Double
    Dim vdesc(2) As Double
    Dim vmaxdesc(2) As Double
    Dim tdesc(2) As Double
    Dim gmax(2) As Double
    Dim tgmax(2) As Double
    Dim gavg(2) As Double

    Dim zero_cross As Integer
    Dim active_flight As Integer
    Dim burnout(2) As Double

    Dim time_stamp As Double
    Dim sb_temperature As SByte
    Dim b_temperature As Byte

    Dim dummy As String
    Dim ID As String
    Dim SPS As String
    Dim STIME As String

    Dim basicaltitude As Double
    Dim basicaltitudebit As Integer

    Dim stemp As UInt16

    ''' <summary>
    ''' Parsed HEX file: one row per line and one two-character hex pair per column. In Intel HEX
    ''' order, column 0 is the byte count, 1 and 2 are the address high and low bytes, 3 is the
    ''' record type, and 4 onward are data.
    ''' </summary>
    Dim strings As New DataTable
    ''' <summary>
    ''' Rows ready to send, held in untyped (text) columns. Columns 0 and 1 are zero, 2 and 3 hold
    ''' the address high and low bytes, and 4 onward hold data bytes: 16 for Open14K50 and 64 for
    ''' Open2XJ50.
    ''' </summary>
    Dim send_array As New DataTable

    ''' <summary>
    ''' Zero-based window of HEX lines to pack: lines StartLine+1 through EndLine are scanned.
    ''' Open14K50 and Open2XJ50 set it per device.
    ''' </summary>
    Dim StartLine As Integer
    Dim EndLine As Integer



    ''' <summary>
    ''' Becomes 1 once the device type reply has been accepted; after that, PortDataReceived treats
    ''' every report as an acknowledgement. Only OnUnplugged sets it back to 0.
    ''' </summary>
    Dim McuRecognized As Integer

    ''' <summary>
    ''' Enforces the single instance, puts the UI in the disconnected state, hands the form to
    ''' ConnectToHID, and builds the column layouts of the two tables used by the open and flash
    ''' routines.
    ''' </summary>
    Private Sub GARVEVEL_APP_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        objMutex = New Mutex(False, "MAV Flash")        ' check the only one running instance
        ' WaitOne with a zero timeout returns at once. False means another process owns the mutex,
        ' so this instance shows a message and ends.
        If objMutex.WaitOne(0, False) = False Then
            objMutex.Close()
            objMutex = Nothing
            MessageBox.Show("Another instance is already running!")
            End
        End If

        Label_Status1.Text = ""
        ProgressBar_Main.Visible = True

        altimeter_first_connection = False


        ' Both actions stay disabled until the handshake in PortDataReceived identifies the
        ' device.
        Button_Flash.Enabled = False
        Button_Open.Enabled = False


        ' Fixes the UI thread culture to en-US, so culture-dependent formatting and parsing do not
        ' vary with machine settings.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

        ConnectToHID(Me)

        ' 22 text columns. A line with 16 data bytes has 21 pairs (count, two address bytes, type,
        ' 16 data, checksum). A line with more than 22 pairs throws on assignment, which the open
        ' routines' Catch reports.
        strings.Columns.Add("CH0")
        strings.Columns.Add("CH1")
        strings.Columns.Add("CH2")
        strings.Columns.Add("CH3")
        strings.Columns.Add("CH4")
        strings.Columns.Add("CH5")
        strings.Columns.Add("CH6")
        strings.Columns.Add("CH7")
        strings.Columns.Add("CH8")
        strings.Columns.Add("CH9")
        strings.Columns.Add("CH10")
        strings.Columns.Add("CH11")
        strings.Columns.Add("CH12")
        strings.Columns.Add("CH13")
        strings.Columns.Add("CH14")
        strings.Columns.Add("CH15")
        strings.Columns.Add("CH16")
        strings.Columns.Add("CH17")
        strings.Columns.Add("CH18")
        strings.Columns.Add("CH19")
        strings.Columns.Add("CH20")
        strings.Columns.Add("CH21")

        ' 68 columns: four header columns plus 64 data bytes, the size of one Open2XJ50 block.
        ' Open14K50 fills only the first 20.
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()
        send_array.Columns.Add()

        DataReceived = False

    End Sub
    ''' <summary>
    ''' Sends command 0x1F and pauses 100 ms with TimerSleep before DisconnectFromHID; no reply is
    ''' awaited.
    ''' </summary>
    Private Sub GARVEVEL_APP_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        BufferOut(0) = 0
        BufferOut(1) = &H1F
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        TimerSleep(100)

        DisconnectFromHID()


    End Sub
    ''' <summary>
    ''' Releases the single-instance mutex, then exits the application and ends the process.
    ''' </summary>
    Private Sub GARVEVEL_APP_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        objMutex.Close()
        objMutex = Nothing

        Application.Exit()

        End

    End Sub
    ''' <summary>
    ''' Once the main form first appears, shows oijdjg as a modal dialog centred on the parent, then
    ''' resets the cursor after it closes.
    ''' </summary>
    Private Sub GARVEVEL_APP_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        oijdjg.StartPosition = FormStartPosition.CenterParent
        oijdjg.ShowDialog()

        oijdjg.BringToFront()
        Cursor.Current = Cursors.Default

    End Sub
    ''' <summary>
    ''' Only the matching VID/PID device is handled. It turns the USB button green, which
    ''' PortDataReceived reads as the connected state, clears the handshake flag and sends the ASCII
    ''' bytes of "FLASH" as the opening request. The device must answer "85".
    ''' </summary>
    Public Sub OnPlugged(ByVal pHandle1 As Integer)

        DataReceived = False
        BufferIn(0) = 0
        If hidGetVendorID(pHandle1) = VendorID1 And hidGetProductID(pHandle1) = ProductID1 Then

            Button_USB.Text = "USB IS CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Green
            Label_Status1.Text = "WAITING FOR DEVICE RECOGNITION"

            TimerSleep(1)
            altimeter_first_connection = False
            BufferOut(0) = 0     'optional
            BufferOut(1) = 70    '"F"
            BufferOut(2) = 76    '"L"
            BufferOut(3) = 65    '"A"
            BufferOut(4) = 83    '"S"
            BufferOut(5) = 72    '"H"
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))

        End If

    End Sub
    ''' <summary>
    ''' Returns the form to its disconnected state for the matching device. It turns read
    ''' notifications off and the button brown, which also makes any WaitForData loop return. It
    ''' disables both actions and resets the device label and recognition flag, so a later plug
    ''' repeats the full handshake.
    ''' </summary>
    Public Sub OnUnplugged(ByVal pHandle1 As Integer)

        If hidGetVendorID(pHandle1) = VendorID1 And hidGetProductID(pHandle1) = ProductID1 Then

            hidSetReadNotify(hidGetHandle(VendorID1, ProductID1), False)
            Button_USB.BackColor = System.Drawing.Color.Brown
            Label_Status1.Text = "CONNECT TO USB AND RESTART"
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False
            DataReceived = False
            Label_device.Text = "MCU"
            McuRecognized = 0

        End If

    End Sub
    ''' <summary>
    ''' Refreshes the stored handle and turns read notification on for the target; OnUnplugged turns
    ''' it off again.
    ''' </summary>
    Public Sub OnChanged()
        pHandle1 = hidGetHandle(VendorID1, ProductID1)
        hidSetReadNotify(hidGetHandle(VendorID1, ProductID1), True)

    End Sub

    ''' <summary>
    ''' Reads one report into BufferIn and strips its leading byte through PassBuffer. It then
    ''' always calls PortDataReceived, which parses whatever TempBuffer holds, even when hidRead
    ''' returned False.
    ''' </summary>
    Public Sub OnRead(ByVal pHandle1 As Integer) 'returns hid data for one HID device at a time.
        If hidRead(pHandle1, BufferIn(0)) = True Then
            PassBuffer()
        End If
        PortDataReceived()
    End Sub

    ''' <summary>
    ''' ReDim without Preserve reallocates TempBuffer as 65 zeroed bytes, then shifts
    ''' BufferIn(1..64) down to 0..63; the last byte stays zero.
    ''' </summary>
    Public Sub PassBuffer() 'passes hid data to gui
        ReDim TempBuffer(UBound(BufferIn))
        For i = 1 To UBound(BufferIn)
            TempBuffer(i - 1) = BufferIn(i)
        Next i
    End Sub


    ''' <summary>
    ''' Advances the handshake from the decoded reply. Stage 1 (button green, no handshake yet)
    ''' requires "85" and answers with command 5; anything else reverts to disconnected. Stage 2
    ''' (handshake done, type unknown) accepts "110" or "100" to pick the device type and enable
    ''' Open; anything else disconnects. Stage 3 treats every later report as an acknowledgement.
    ''' </summary>
    Public Sub PortDataReceived()

        ' Bytes are decoded as ASCII, so the device sends its codes as decimal text. For example,
        ' bytes 0x38 0x35 followed by zeros become "85" once trimmed and stripped of null
        ' characters.
        usbinbuffer = System.Text.Encoding.ASCII.GetString(TempBuffer).Trim().Replace(vbNullChar, "") 'one way.

        ' The green colour set in OnPlugged is the only sign here that a plug event happened.
        ' Without it, even the first reply falls through to the Else branch and merely sets
        ' DataReceived.
        If altimeter_first_connection = False And Button_USB.BackColor = System.Drawing.Color.Green Then


            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then


                Label_Status1.Text = "USB DEVICE NOT RECOGNIZED"
                ' TimerSleep keeps events flowing, so each status text stays visible for about a
                ' second before it changes.
                TimerSleep(1000)
                Label_Status1.Text = "RECONNECT TO USB AND RESTART"
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False

                ProgressBar_Main.Value = 0
                McuRecognized = 0
            Else

                altimeter_first_connection = True

                ' Command 5 is the follow-up request. Its reply ("110" or "100") goes to the Else
                ' branch below, because altimeter_first_connection is now True.
                BufferOut(0) = 0
                BufferOut(1) = 5
                hidWriteEx(VendorID1, ProductID1, BufferOut(0))


            End If

        Else

            If McuRecognized = 0 And altimeter_first_connection = True Then

                ' The Label_device text set here is what Button_Open_Click and Button_Flash_Click
                ' dispatch on, so these strings must match theirs exactly.
                If (usbinbuffer.Trim().Replace(vbNullChar, "") = "110") = True Then


                    Label_Status1.Text = "USB DEVICE RECOGNIZED"
                    TimerSleep(1000)
                    Label_Status1.Text = "SELECT FILE TO FLASH"

                    Label_device.Text = "18F1XK50"

                    Button_Flash.Enabled = False
                    Button_Open.Enabled = True
                    DataReceived = False

                    McuRecognized = 1

                ElseIf (usbinbuffer.Trim().Replace(vbNullChar, "") = "100") = True Then

                    Label_Status1.Text = "USB DEVICE RECOGNIZED"
                    TimerSleep(1000)
                    Label_Status1.Text = "SELECT FILE TO FLASH"

                    Label_device.Text = "18F2XJ50"

                    Button_Flash.Enabled = False
                    Button_Open.Enabled = True
                    DataReceived = False

                    McuRecognized = 1


                Else
                    Label_Status1.Text = "USB DEVICE NOT RECOGNIZED"
                    TimerSleep(1000)
                    Label_Status1.Text = "RECONNECT TO USB AND RESTART"
                    Button_USB.Text = "USB IS NOT CONNECTED"
                    Button_USB.BackColor = System.Drawing.Color.Brown
                    TimerSleep(1000)
                    DataReceived = False
                    Button_Flash.Enabled = False
                    Button_Open.Enabled = False

                    ProgressBar_Main.Value = 0
                    McuRecognized = 0

                End If
            Else

                ' Any report after recognition counts as an acknowledgement; its content stays in
                ' usbinbuffer for the caller of WaitForData to check.
                DataReceived = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Blocks the caller for about time milliseconds without freezing the UI: Timer2 is started,
    ''' and the loop processes events until Timer2_Tick stops it. A Windows Forms timer rejects an
    ''' interval below 1, and events handled during the wait can reenter this form's code.
    ''' </summary>
    Public Sub TimerSleep(ByVal time As Integer)

        Timer2.Interval = time
        Timer2.Start()
        Do While Timer2.Enabled = True
            Application.DoEvents()
        Loop
    End Sub
    ''' <summary>
    ''' The first tick disables the timer, which ends the loop in TimerSleep, so each call waits for
    ''' a single interval.
    ''' </summary>
    Private Sub Timer2_Tick(sender As System.Object, e As System.EventArgs) Handles Timer2.Tick
        Timer2.Stop()
    End Sub
    ''' <summary>
    ''' Sets up the HEX file dialog and hands off to the parser for the recognised device. When
    ''' Label_device holds any other text, such as "MCU" after an unplug, nothing happens.
    ''' </summary>
    Private Sub Button_Open_Click(sender As System.Object, e As System.EventArgs) Handles Button_Open.Click

        OpenFileDialog1.Title = "Please Select a File"
        OpenFileDialog1.InitialDirectory = Directory.GetCurrentDirectory()

        OpenFileDialog1.Filter = "HEX Files (*.hex*)|*.hex"

        If Label_device.Text = "18F1XK50" Then
            Open14K50()
        ElseIf Label_device.Text = "18F2XJ50" Then
            Open2XJ50()
        End If

    End Sub


    ''' <summary>
    ''' Processes events until PortDataReceived reports a reply, then clears the flag so the next
    ''' call waits for a new report. It returns early, with DataReceived unchanged, once Button_USB
    ''' turns brown; callers therefore check usbinbuffer rather than assume a fresh reply. There is
    ''' no timeout while the device stays connected.
    ''' </summary>
    Public Sub WaitForData()

        Do Until DataReceived = True


            System.Windows.Forms.Application.DoEvents()

            If Button_USB.BackColor = System.Drawing.Color.Brown Then
                Exit Sub
            End If
        Loop

        DataReceived = False
    End Sub
    ''' <summary>
    ''' Dispatches to the flash routine for the recognised device, using the same Label_device
    ''' strings as Button_Open_Click.
    ''' </summary>
    Private Sub Button_Flash_Click(sender As System.Object, e As System.EventArgs) Handles Button_Flash.Click


        If Label_device.Text = "18F1XK50" Then
            Flash14K50()
        ElseIf Label_device.Text = "18F2XJ50" Then
            Flash2XJ50()
        End If

    End Sub

    ''' <summary>
    ''' Stops at Maximum, so extra calls never push Value out of range.
    ''' </summary>
    Public Sub ProgressBarIncrease()
        If ProgressBar_Main.Value < ProgressBar_Main.Maximum Then
            ProgressBar_Main.Value = ProgressBar_Main.Value + 1
        End If
    End Sub

    ''' <summary>
    ''' Writes the 64-byte blocks built by Open2XJ50. Command 1 (erase) expects "85". Per block,
    ''' command 0x02, the two address bytes and data bytes 0..31 each expect "187", and data bytes
    ''' 32..63 expect "85". Command 3 and then command 4 (reset) each expect "85". Any other reply
    ''' drops the UI to disconnected and aborts.
    ''' </summary>
    Public Sub Flash2XJ50()

        If MsgBox("FLASH MEMORY - ARE YOU SURE", MsgBoxStyle.OkCancel + vbCritical + vbQuestion, "ATTENTION") = MsgBoxResult.Cancel Then
            Label_Status1.Text = "SELECT FILE TO FLASH"
            Exit Sub
        End If


        ' Allows ten steps for the erase phase (five before its reply and five after) plus one per
        ' block; for example, 100 blocks give a maximum of 110.
        ProgressBar_Main.Maximum = send_array.Rows.Count + 10
        ProgressBar_Main.Value = 0

        Button_Flash.Enabled = False


        Label_Status1.Text = "ERAZING MEMORY"
        BufferOut(0) = 0
        BufferOut(1) = 1
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        WaitForData()

        ' Every step repeats this failure handling: show the message, mark USB disconnected,
        ' disable both actions and clear the handshake flag. McuRecognized stays 1, so
        ' PortDataReceived treats later reports as acknowledgements until OnUnplugged resets it.
        If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then

            Label_Status1.Text = "USB DEVICE MALFUNCTION"
            TimerSleep(1000)
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Brown
            TimerSleep(1000)
            DataReceived = False
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False

            ProgressBar_Main.Value = 0
            Exit Sub
        End If

        Label_Status1.Text = "ERAZING MEMORY DONE"

        TimerSleep(500)

        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()

        Label_Status1.Text = "FLASHING MEMORY"

        ' Each send_array row is one block, sent as four reports, with TimerSleep(5) pauses around
        ' every write.
        For row As Integer = 0 To send_array.Rows.Count - 1
            TimerSleep(5)

            BufferOut(0) = 0
            BufferOut(1) = &H2
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            TimerSleep(5)
            WaitForData()

            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "187") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION1"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If

            TimerSleep(5)
            BufferOut(0) = 0
            ' Columns 2 and 3 hold the address high and low bytes of the block's first record. The
            ' values are stored as text, so CType turns, for example, "18" (parsed from hex 12)
            ' back into the byte 18.
            BufferOut(1) = CType(send_array.Rows(row)(2), Byte)
            BufferOut(2) = CType(send_array.Rows(row)(3), Byte)
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            TimerSleep(5)
            WaitForData()


            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "187") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION2"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If

            TimerSleep(5)
            BufferOut(0) = 0
            ' First half of the block: columns 4..35 go into BufferOut(1..32).
            For j = 0 To 31
                BufferOut(j + 1) = CType(send_array.Rows(row)(j + 4), Byte)
            Next
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            TimerSleep(5)
            WaitForData()
            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "187") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION3"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If

            TimerSleep(5)
            BufferOut(0) = 0
            For j = 0 To 31
                ' Second half: columns 36..67. The last chunk of a block is acknowledged with "85"
                ' instead of "187".
                BufferOut(j + 1) = CType(send_array.Rows(row)(j + 36), Byte)
            Next
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            TimerSleep(5)
            WaitForData()
            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION4"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If


            ProgressBarIncrease()
        Next


        TimerSleep(5)
        Label_Status1.Text = "FINISH FLASHING MEMORY WRITE"
        BufferOut(0) = 0
        ' Command 3 follows the last block and must be acknowledged with "85" before the reset
        ' command is sent.
        BufferOut(1) = &H3
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        TimerSleep(5)
        WaitForData()
        If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then
            Label_Status1.Text = "USB DEVICE MALFUNCTION 5"
            TimerSleep(1000)
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Brown
            TimerSleep(1000)
            DataReceived = False
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False

            ProgressBar_Main.Value = 0
            Exit Sub
        End If
        Label_Status1.Text = "RESETTING DEVICE"
        BufferOut(0) = 0
        BufferOut(1) = &H4
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        TimerSleep(5)
        WaitForData()
        If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then
            Label_Status1.Text = "USB DEVICE MALFUNCTION 6"
            TimerSleep(1000)
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Brown
            TimerSleep(1000)
            DataReceived = False
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False

            ProgressBar_Main.Value = 0
            Exit Sub
        End If
        Label_Status1.Text = "MEMORY FLASHING DONE"
        TimerSleep(1000)
        TextBox_File.Text = ""
        TextBox_Data.Text = ""
        ' Success also leaves the button brown and both actions disabled. Because McuRecognized is
        ' still 1, only an unplug and replug enables Open again.
        Button_USB.BackColor = System.Drawing.Color.Brown
        Button_Flash.Enabled = False
        Button_Open.Enabled = False

        ProgressBar_Main.Value = 0
    End Sub

    ''' <summary>
    ''' Parses the chosen HEX file and packs the data records from the line window into 64-byte
    ''' blocks in send_array. It then shows the blocks as hex text and enables Flash. Any read,
    ''' split, index or parse failure lands in the Catch, which leaves Flash disabled.
    ''' </summary>
    Public Sub Open2XJ50()

        StartLine = 320
        EndLine = 1926

        Try

            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then


                TextBox_File.Text = OpenFileDialog1.FileName
                ' The file is read twice: once as text to read line by line, and once to count its
                ' lines.
                Dim reader As New StringReader(File.ReadAllText(OpenFileDialog1.FileName))

                linecount = File.ReadAllLines(OpenFileDialog1.FileName).Length

                ' Only a file with no lines is caught here; a short but non-empty file fails later
                ' in the packing loop.
                If linecount = 0 Then
                    MsgBox("FILE IS EMPTY", vbOKOnly, "ERROR")
                    Label_Status1.Text = "SELECT FILE TO FLASH"
                    Exit Sub
                End If

                Label_Status1.Text = "PREPARING DATA"

                strings.Clear()

                For i = 0 To linecount - 1
                    line = reader.ReadLine()
                    ' Removing ':' leaves only hex pairs. For example, ":10000000..." becomes
                    ' "10000000...", whose pairs are count 10, address 00 00 and type 00.
                    line = line.Trim().Replace(":", "")

                    ' Pre-fills 21 columns with "FF", so pairs missing from a short line read as
                    ' FF; CH21 is left empty.
                    strings.Rows.Add("FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF")
                    r = 0
                    ' Splits the line into two-character pairs; a line of odd length makes
                    ' Substring throw.
                    For j = 0 To line.Length - 1 Step 2
                        strings.Rows(i)(r) = line.Substring(j, 2)
                        r = r + 1
                    Next
                    System.Windows.Forms.Application.DoEvents()
                Next


                Dim send_column As Integer
                Dim col As Integer
                Dim pos As Integer
                send_column = 4

                send_array.Clear()
                For i = StartLine + 1 To EndLine

                    ' Only type 00 (data) records are packed; other record types in the window are
                    ' skipped without advancing send_column.
                    If strings.Rows(i)(3) = "00" Then

                        ' Only the first record of each block has its address stored, so packing
                        ' expects the four records of a block to be consecutive 16-byte records.
                        r = Integer.Parse(strings.Rows(i)(1), NumberStyles.HexNumber)
                        pos = Integer.Parse(strings.Rows(i)(2), NumberStyles.HexNumber)

                        ' send_column is the next free data column. Each record adds 16, giving 4,
                        ' 20, 36, 52 and then 68, which starts a new row, so four records make one
                        ' 64-byte block.
                        If send_column > 67 Then send_column = 4

                        ' A new block starts with zero header columns, its address, and 64 bytes
                        ' of 0xFF, so a block left incomplete at the end of the window is padded
                        ' with FF.
                        If send_column = 4 Then
                            send_array.Rows.Add()
                            send_array.Rows(send_array.Rows.Count - 1)(0) = 0
                            send_array.Rows(send_array.Rows.Count - 1)(1) = 0
                            send_array.Rows(send_array.Rows.Count - 1)(2) = r
                            send_array.Rows(send_array.Rows.Count - 1)(3) = pos

                            For j = 4 To 67
                                send_array.Rows(send_array.Rows.Count - 1)(j) = &HFF
                            Next

                        End If


                        ' Copies the record's 16 data pairs (columns 4..19) into the next 16 block
                        ' columns; for example, the third record of a block fills 36..51.
                        If (send_column <= 67) Then
                            For col = 4 To 19
                                send_array.Rows(send_array.Rows.Count - 1)(send_column) = Integer.Parse(strings.Rows(i)(col), NumberStyles.HexNumber)
                                send_column = send_column + 1
                            Next
                        End If
                    End If
                Next

                ' Builds the preview: each block as 68 comma-separated two-digit hex values, one
                ' block per line. The integer read back from the text column is formatted with X2,
                ' so a stored "255" shows as FF.
                raw_file = ""
                For i = 0 To send_array.Rows.Count - 1
                    For j = 0 To 67
                        r = send_array.Rows(i)(j)
                        raw_file = raw_file + r.ToString("X2") & ","
                    Next
                    raw_file = raw_file & vbCrLf
                Next
                TextBox_Data.Text = raw_file
                Label_Status1.Text = "READY TO FLASH MEMORY"
                Button_Flash.Enabled = True
                Button_Open.Enabled = True

            End If

        Catch Ex As Exception
            MsgBox("CAN NOT OPEN THE FILE." & vbCrLf & Ex.Message, vbOKOnly, "ERROR")
            Button_Flash.Enabled = False
        End Try

    End Sub
    ''' <summary>
    ''' Writes the 16-byte rows built by Open14K50 in a shorter exchange. Command 1 (erase) expects
    ''' "85". Per row, command 0x02 and the address bytes each expect "187", and the 16 data bytes
    ''' expect "85". Command 3 and then command 4 each expect "85". Thread.Sleep(0) replaces the 5
    ''' ms pauses, so only WaitForData lets events through between writes.
    ''' </summary>
    Public Sub Flash14K50()

        If MsgBox("FLASH MEMORY - ARE YOU SURE", MsgBoxStyle.OkCancel + vbCritical + vbQuestion, "ATTENTION") = MsgBoxResult.Cancel Then
            Label_Status1.Text = "SELECT FILE TO FLASH"
            Exit Sub
        End If

        ProgressBar_Main.Maximum = send_array.Rows.Count + 10
        ProgressBar_Main.Value = 0

        Button_Flash.Enabled = False


        Label_Status1.Text = "ERAZING MEMORY"
        BufferOut(0) = 0
        BufferOut(1) = 1
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        WaitForData()

        If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then

            Label_Status1.Text = "USB DEVICE MALFUNCTION"
            TimerSleep(1000)
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Brown
            TimerSleep(1000)
            DataReceived = False
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False

            ProgressBar_Main.Value = 0
            Exit Sub
        End If

        Label_Status1.Text = "ERAZING MEMORY DONE"

        TimerSleep(500)

        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()
        ProgressBarIncrease()

        Label_Status1.Text = "FLASHING MEMORY"

        For row As Integer = 0 To send_array.Rows.Count - 1
            System.Threading.Thread.Sleep(0)

            BufferOut(0) = 0
            BufferOut(1) = &H2
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            System.Threading.Thread.Sleep(0)
            WaitForData()

            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "187") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION1"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If

            System.Threading.Thread.Sleep(0)
            BufferOut(0) = 0
            ' Same header layout as Flash2XJ50: the address high and low bytes come from columns 2
            ' and 3.
            BufferOut(1) = CType(send_array.Rows(row)(2), Byte)
            BufferOut(2) = CType(send_array.Rows(row)(3), Byte)
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            System.Threading.Thread.Sleep(0)
            WaitForData()


            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "187") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION2"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If

            System.Threading.Thread.Sleep(0)
            BufferOut(0) = 0
            ' A single report carries the whole row: columns 4..19 go into BufferOut(1..16),
            ' acknowledged with "85".
            For j = 0 To 15
                BufferOut(j + 1) = CType(send_array.Rows(row)(j + 4), Byte)
            Next
            hidWriteEx(VendorID1, ProductID1, BufferOut(0))
            System.Threading.Thread.Sleep(0)
            WaitForData()
            If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then
                Label_Status1.Text = "USB DEVICE MALFUNCTION4"
                TimerSleep(1000)
                Button_USB.Text = "USB IS NOT CONNECTED"
                Button_USB.BackColor = System.Drawing.Color.Brown
                TimerSleep(1000)
                DataReceived = False
                Button_Flash.Enabled = False
                Button_Open.Enabled = False
                altimeter_first_connection = False

                ProgressBar_Main.Value = 0
                Exit Sub
            End If


            ProgressBarIncrease()
        Next


        System.Threading.Thread.Sleep(0)
        Label_Status1.Text = "FINISH FLASHING MEMORY WRITE"
        BufferOut(0) = 0
        BufferOut(1) = &H3
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        System.Threading.Thread.Sleep(0)
        WaitForData()
        If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then
            Label_Status1.Text = "USB DEVICE MALFUNCTION 5"
            TimerSleep(1000)
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Brown
            TimerSleep(1000)
            DataReceived = False
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False

            ProgressBar_Main.Value = 0
            Exit Sub
        End If
        Label_Status1.Text = "RESETTING DEVICE"
        BufferOut(0) = 0
        BufferOut(1) = &H4
        hidWriteEx(VendorID1, ProductID1, BufferOut(0))
        System.Threading.Thread.Sleep(0)
        WaitForData()
        If (usbinbuffer.Trim().Replace(vbNullChar, "") = "85") = False Then
            Label_Status1.Text = "USB DEVICE MALFUNCTION 6"
            TimerSleep(1000)
            Button_USB.Text = "USB IS NOT CONNECTED"
            Button_USB.BackColor = System.Drawing.Color.Brown
            TimerSleep(1000)
            DataReceived = False
            Button_Flash.Enabled = False
            Button_Open.Enabled = False
            altimeter_first_connection = False

            ProgressBar_Main.Value = 0
            Exit Sub
        End If
        Label_Status1.Text = "MEMORY FLASHING DONE"
        TimerSleep(1000)
        TextBox_File.Text = ""
        TextBox_Data.Text = ""
        ' As in Flash2XJ50, success leaves the UI disconnected, and the device must be unplugged
        ' before it can be recognised again.
        Button_USB.BackColor = System.Drawing.Color.Brown
        Button_Flash.Enabled = False
        Button_Open.Enabled = False

        ProgressBar_Main.Value = 0
    End Sub

    Public Sub Open14K50()

        StartLine = 256
        EndLine = 1024

        Try

            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then


                TextBox_File.Text = OpenFileDialog1.FileName
                Dim reader As New StringReader(File.ReadAllText(OpenFileDialog1.FileName))

                linecount = File.ReadAllLines(OpenFileDialog1.FileName).Length

                If linecount = 0 Then
                    MsgBox("FILE IS EMPTY", vbOKOnly, "ERROR")
                    Label_Status1.Text = "SELECT FILE TO FLASH"
                    Exit Sub
                End If

                Label_Status1.Text = "PREPARING DATA"

                strings.Clear()

                For i = 0 To linecount - 1
                    line = reader.ReadLine()
                    line = line.Trim().Replace(":", "")

                    strings.Rows.Add("FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF", "FF")
                    r = 0
                    For j = 0 To line.Length - 1 Step 2
                        strings.Rows(i)(r) = line.Substring(j, 2)
                        r = r + 1
                    Next
                    System.Windows.Forms.Application.DoEvents()
                Next


                Dim send_column As Integer
                Dim pos As Integer

                send_array.Clear()

                For i = StartLine + 1 To EndLine

                    If strings.Rows(i)(3) = "00" Then

                        r = Integer.Parse(strings.Rows(i)(1), NumberStyles.HexNumber)
                        pos = Integer.Parse(strings.Rows(i)(2), NumberStyles.HexNumber)
                        send_array.Rows.Add()
                        send_array.Rows(send_array.Rows.Count - 1)(0) = 0
                        send_array.Rows(send_array.Rows.Count - 1)(1) = 0
                        send_array.Rows(send_array.Rows.Count - 1)(2) = r
                        send_array.Rows(send_array.Rows.Count - 1)(3) = pos

                        For j = 4 To 19
                            send_array.Rows(send_array.Rows.Count - 1)(j) = &HFF
                        Next

                        ' Copies the 16 data pairs from strings columns 4..19 into the same
                        ' columns of the send_array row, parsing each from hex.
                        For send_column = 4 To 19
                            send_array.Rows(send_array.Rows.Count - 1)(send_column) = Integer.Parse(strings.Rows(i)(send_column), NumberStyles.HexNumber)
                        Next

                    End If
                Next

                ' The preview uses 20 columns per row: the four header values and 16 data bytes.
                raw_file = ""
                For i = 0 To send_array.Rows.Count - 1
                    For j = 0 To 19
                        r = send_array.Rows(i)(j)
                        raw_file = raw_file + r.ToString("X2") & ","
                    Next
                    raw_file = raw_file & vbCrLf
                Next
                TextBox_Data.Text = raw_file
                Label_Status1.Text = "READY TO FLASH MEMORY"
                Button_Flash.Enabled = True
                Button_Open.Enabled = True

            End If

        Catch Ex As Exception
            ' Reports any failure from reading, splitting, indexing or hex parsing and leaves
            ' Flash disabled; send_array may still hold the rows added before the failure.
            MsgBox("CAN NOT OPEN THE FILE." & vbCrLf & Ex.Message, vbOKOnly, "ERROR")
            Button_Flash.Enabled = False
        End Try

    End Sub

End Class
