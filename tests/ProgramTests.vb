''' <summary>
''' Runs the program's own forms as it joins them, with the stand-in device of stubs/mcHID.vb behind
''' the HID library, and answers the program's dialogs as a user would. No test closes the main
''' window: its FormClosed ends the process.
''' </summary>
<TestFixture>
Public Class ProgramTests

    ''' <summary>
    ''' Named by process ID so runs in separate processes use separate folders; the teardown deletes
    ''' the folder with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "altimeter-tests-" & Process.GetCurrentProcess().Id)
    Private DeviceFile As String
    Private Main As GARVEVEL_APP
    ''' <summary>
    ''' Ticks every 100 ms on the UI thread, and a modal dialog's own message loop still dispatches
    ''' these ticks, so dialogs get answered while the program's code waits on them.
    ''' </summary>
    Private WithEvents Answerer As Timer
    Private LicenceText As String
    Private LicenceOverMain As Boolean
    Private UsbAfterAgreeing As String
    Private FileToOpen As String
    Private QuestionAnswer As String
    Private ReadOnly DialogsSeen As New List(Of String)
    Private ReadOnly StatusSeen As New List(Of String)

    <OneTimeSetUp>
    Public Sub StartProgram()
        Directory.CreateDirectory(Folder)
        DeviceFile = Path.Combine(Folder, "device")
        ' Set before the main form connects to the HID library, so the stub's device checks read
        ' this path. No file exists yet, so the device starts unplugged.
        Environment.SetEnvironmentVariable("HID_DEVICE_FILE", DeviceFile)
        ' Started before Main.Show so the licence dialog opened while the main window loads is
        ' answered too.
        Answerer = New Timer With {.Interval = 100}
        Answerer.Start()
        Main = Global.ALTIMETER_VEGA9.My.MyProject.Forms.GARVEVEL_APP
        ' Added before Show so every status is recorded, including passing ones like "USB DEVICE
        ' NOT RECOGNIZED" that a later status replaces.
        AddHandler Main.Label_Status1.TextChanged, Sub() StatusSeen.Add(Main.Label_Status1.Text)
        Main.Show()
        WaitFor(Function() LicenceText IsNot Nothing AndAlso Not Global.ALTIMETER_VEGA9.My.MyProject.Forms.oijdjg.Visible)
        ' Read here, before any test plugs the device and changes the caption.
        UsbAfterAgreeing = Main.Button_USB.Text
    End Sub

    <OneTimeTearDown>
    Public Sub RemoveFiles()
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Answers whichever of the program's dialogs is open: the licence with I AGREE, a message box
    ''' with the button QuestionAnswer, the file dialog with FileToOpen.
    ''' </summary>
    Private Sub AnswerDialogs(sender As Object, e As EventArgs) Handles Answerer.Tick
        ' ToList takes a copy because clicking a dialog's button closes it and changes OpenForms
        ' during the loop.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not dialog.Visible Then Continue For
            If TypeOf dialog Is oijdjg Then
                Dim licence = DirectCast(dialog, oijdjg)
                LicenceText = licence.ghf.Text
                LicenceOverMain = Main.Visible
                licence.Button1.PerformClick()
            ElseIf dialog.GetType().Name = "MessageBoxForm" Then
                DialogsSeen.Add(dialog.Text)
                Click(dialog, QuestionAnswer)
            ElseIf dialog.Text = "Please Select a File" Then
                ' The file name box is the upper of the two plain combo boxes ("Look in" is a subclass).
                dialog.Controls.OfType(Of ComboBox)().Where(Function(box) box.GetType() Is GetType(ComboBox)).
                    OrderBy(Function(box) box.Top).First().Text = FileToOpen
                Click(dialog, "Open")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches the caption exactly; First throws if the dialog has no such button.
    ''' </summary>
    Private Shared Sub Click(dialog As Form, text As String)
        dialog.Controls.OfType(Of Button)().First(Function(button) button.Text = text).PerformClick()
    End Sub

    ''' <summary>
    ''' DoEvents lets the stub's posted notifications and the Answerer ticks run on this thread
    ''' while waiting; a condition still false after 60 seconds fails the test.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > 60 Then Assert.Fail("timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Plugs in a device answering command 5 with the given number, once the last one is unplugged,
    ''' and waits until the program has finished with its answer.
    ''' </summary>
    Private Sub Plug(answer As String)
        ' Unplugging first makes the stub see the file appear. If the file already existed,
        ' CheckDevice would see no change and post no plugged notification.
        Unplug()
        StatusSeen.Clear()
        ' The stub returns this text for command 5 and sets its row length from it: 16 bytes for
        ' "110", 64 for any other text.
        File.WriteAllText(DeviceFile, answer)
        ' An unrecognised device ends on the reconnect status rather than the file prompt, so
        ' either one ends the wait.
        WaitFor(Function() Main.Label_Status1.Text = "SELECT FILE TO FLASH" OrElse Main.Label_Status1.Text = "RECONNECT TO USB AND RESTART")
    End Sub

    Private Sub Unplug()
        If Not File.Exists(DeviceFile) Then Return
        File.Delete(DeviceFile)
        WaitFor(Function() Main.Label_Status1.Text = "CONNECT TO USB AND RESTART")
    End Sub

    ''' <summary>
    ''' Writes a full-memory Intel HEX export: an extended address record, then a 16-byte data
    ''' record a line, line n at address (n - 1) * 16. Each byte tells its line and place.
    ''' </summary>
    Private Function HexFile(lines As Integer) As String
        ' The extended address record counts as one of the lines, so HexFile(1025) writes 1024
        ' data records.
        Dim text As New List(Of String) From {":020000040000FA"}
        For n As Integer = 1 To lines - 1
            Dim address As Integer = (n - 1) * 16
            Dim record As New List(Of Byte) From {16, CByte(address >> 8), CByte(address And &HFF), 0}
            For k As Integer = 0 To 15
                record.Add(CByte((n * 7 + k * 13) And &HFF))
            Next
            ' The checksum makes all record bytes sum to 0 mod 256; a sum of 300 (44 mod 256)
            ' gives 212.
            record.Add(CByte((256 - record.Sum(Function(b) CInt(b)) Mod 256) Mod 256))
            text.Add(":" & String.Concat(record.Select(Function(b) b.ToString("X2"))))
        Next
        Dim name As String = Path.Combine(Folder, Guid.NewGuid().ToString() & ".hex")
        File.WriteAllLines(name, text)
        Return name
    End Function

    Private Sub Open(name As String)
        FileToOpen = name
        ' Set to OK so any message box shown while opening is confirmed; a test may change it
        ' afterwards.
        QuestionAnswer = "OK"
        Main.Button_Open.PerformClick()
    End Sub

    <Test>
    Public Sub LicenceDialogOpensOverTheMainWindowAndIAgreeKeepsIt()
        StringAssert.Contains("GNU General Public License", LicenceText)
        Assert.That(LicenceOverMain)
        Assert.That(Main.Visible)
        Assert.AreEqual("USB IS NOT CONNECTED", UsbAfterAgreeing)
    End Sub

    <TestCase("110", "18F1XK50")>
    <TestCase("100", "18F2XJ50")>
    Public Sub DeviceIsRecognisedAndUnplugResetsTheWindow(answer As String, mcu As String)
        Plug(answer)
        Assert.AreEqual(mcu, Main.Label_device.Text)
        Assert.AreEqual("USB IS CONNECTED", Main.Button_USB.Text)
        Assert.That(Main.Button_Open.Enabled)

        Unplug()
        Assert.AreEqual("MCU", Main.Label_device.Text)
        Assert.AreEqual("USB IS NOT CONNECTED", Main.Button_USB.Text)
        Assert.That(Main.Button_Open.Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub UnknownDeviceIsNotRecognised()
        Plug("42")
        CollectionAssert.Contains(StatusSeen, "USB DEVICE NOT RECOGNIZED")
        Assert.AreEqual("MCU", Main.Label_device.Text)
        Assert.That(Main.Button_Open.Enabled, [Is].False)
    End Sub

    ''' <summary>
    ''' Expected results: start is the lowest address flashed. firstLine is start / 16 + 1
    ''' (&amp;H1000 / 16 + 1 = 257), and lastLine is the last data line, lines - 1.
    ''' </summary>
    <TestCase("110", 1025, &H1000, 257, 1024)>
    <TestCase("100", 1927, &H1400, 321, 1926)>
    Public Sub FlashWritesTheFileIntoTheDevice(answer As String, lines As Integer, start As Integer, firstLine As Integer, lastLine As Integer)
        Plug(answer)
        Dim name As String = HexFile(lines)
        Open(name)
        Assert.AreEqual("READY TO FLASH MEMORY", Main.Label_Status1.Text)
        Assert.AreEqual(name, Main.TextBox_File.Text)
        ' The data text starts with the high byte of the start address: &H1000 >> 8 gives "10".
        StringAssert.StartsWith("00,00," & (start >> 8).ToString("X2") & ",00,", Main.TextBox_Data.Text)

        Dim device As New StringWriter()
        Dim standardOutput As TextWriter = Console.Out
        ' The stub prints each programmed row to Console on command 4, so output is captured while
        ' the flash runs and restored even if it throws.
        Console.SetOut(device)
        Try
            Main.Button_Flash.PerformClick()
        Finally
            Console.SetOut(standardOutput)
        End Try
        Assert.AreEqual("MEMORY FLASHING DONE", Main.Label_Status1.Text)
        Assert.AreEqual("", Main.TextBox_File.Text & Main.TextBox_Data.Text)
        Assert.That(Main.Button_Flash.Enabled OrElse Main.Button_Open.Enabled, [Is].False)

        ' Each row the device writes at reset: its address, then its bytes in hex.
        Dim flashed As New Dictionary(Of Integer, String)
        ' Each row reads "XXXX: b b ..."; once the colon is removed, field 0 is the hex address
        ' and field k is the byte at that address + k - 1.
        For Each row As String In device.ToString().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            Dim fields As String() = row.Replace(":", "").Split(" "c)
            For k As Integer = 1 To fields.Length - 1
                ' A later row with the same address overwrites the earlier bytes.
                flashed(Convert.ToInt32(fields(0), 16) + k - 1) = fields(k)
            Next
        Next
        Dim records As String() = File.ReadAllLines(name)
        For n As Integer = firstLine To lastLine
            For k As Integer = 0 To 15
                ' records(0) is the address record, so records(n) is data line n. The data starts
                ' at character 9, after ':' (1), count (2), address (4) and type (2).
                Assert.AreEqual(records(n).Substring(9 + 2 * k, 2), flashed((n - 1) * 16 + k), "line " & n)
            Next
        Next
        ' No address below start was written.
        Assert.AreEqual(start, flashed.Keys.Min())
    End Sub

    <Test>
    Public Sub EmptyFileIsRefused()
        Plug("110")
        DialogsSeen.Clear()
        Dim name As String = Path.Combine(Folder, "empty.hex")
        File.WriteAllText(name, "")
        Open(name)
        ' Exactly one message box, titled ERROR, appeared while opening.
        CollectionAssert.AreEqual({"ERROR"}, DialogsSeen)
        Assert.AreEqual("SELECT FILE TO FLASH", Main.Label_Status1.Text)
        Assert.That(Main.Button_Flash.Enabled, [Is].False)
    End Sub

    <Test>
    Public Sub CancelInTheQuestionSendsNothing()
        Plug("110")
        Open(HexFile(1025))
        ' Set after Open, because Open sets OK.
        QuestionAnswer = "Cancel"
        Main.Button_Flash.PerformClick()
        Assert.AreEqual("SELECT FILE TO FLASH", Main.Label_Status1.Text)
        Assert.AreEqual(0, Main.ProgressBar_Main.Value)
        Assert.That(Main.Button_Flash.Enabled)
    End Sub

End Class
