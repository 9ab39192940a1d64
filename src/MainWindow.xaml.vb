Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Main window of a configuration tool that finds a key-mapping device over a serial port, reads
''' its per-channel settings into buttons and combo boxes, and writes each user change back as short
''' semicolon-terminated text commands. Startup fills the lookup arrays and lists and reads
''' config.dat. A one-shot timer then runs port detection off the UI thread, and a successful
''' handshake starts a version query, a polling timer that parses the device's CRLF-separated reply
''' lines, and an online update check. Each setting is addressed by currentChannel (100 or 200) plus
''' a fixed offset, and key button labels in the form "label :_ keys" are the store that presets,
''' duplicate checks and the key dialog parse back. The flags initialLoading, initialConfigLoading
''' and presetLoading are shared across handlers: they stop values set by code from being echoed to
''' the device or config file, and they hold back the "complete" command until a batch ends.
''' </summary>
Public Class MainWindow
    ''' <summary>
    ''' Compared with the "tool" entry of the downloaded update list and shown in toolVerLabel.
    ''' </summary>
    Dim toolVer As Integer = 3
    ''' <summary>
    ''' Set by UpdateCheck only when a newer tool version is listed; VisitTool_Click builds its
    ''' download path from it, so it stays empty until then.
    ''' </summary>
    Dim latestToolVer As String = ""
    ''' <summary>
    ''' Recorded only after a port answers the handshake with targetDevice; Channel_SelectionChanged
    ''' ignores changes while it is unset, and FirmwareUpdate resets this port.
    ''' </summary>
    Dim currentComPort As String
    ''' <summary>
    ''' One port object is reused for every probe, command and the firmware reset; ConnectionCheck
    ''' and FirmwareUpdate close and reconfigure it before each open.
    ''' </summary>
    Dim SerialPort = New SerialPort
    ''' <summary>
    ''' Exact reply expected to "ready;" and the required first line of a preset file;
    ''' connectedDevice copies it on success.
    ''' </summary>
    Dim targetDevice As String = "mh-alpha"
    Dim deviceName As String = "OBDEZA-Alpha"
    ''' <summary>
    ''' Parsed from the reply to "version;"; a value of 2 or more shows the stick sensitivity
    ''' controls, and UpdateCheck compares it with the listed firmware version.
    ''' </summary>
    Dim deviceVersion As Integer = 0
    ''' <summary>
    ''' End-of-load marker: the polling parser stops when a line's two-digit offset equals keyQty +
    ''' 50, here 71, which is the second-key slot of the last button.
    ''' </summary>
    Dim keyQty As Integer = 21
    ''' <summary>
    ''' Base of every setting index sent or received: 100 for channel A, 200 for channel B. For
    ''' example, the first key of button index 5 on channel B is index 205.
    ''' </summary>
    Dim currentChannel As Integer = 100
    ''' <summary>
    ''' keyLoadFromDevice joins pendingData with newly read text here before splitting it into
    ''' lines; pendingData keeps the trailing piece that has no CRLF yet, so it is completed on the
    ''' next tick.
    ''' </summary>
    Dim receivedData As String = ""
    Dim pendingData As String = ""
    ''' <summary>
    ''' isConnected stops the port scan after the first successful handshake; connectedDevice stays
    ''' empty if no port answered, and it is written as the first line of saved presets.
    ''' </summary>
    Dim isConnected As Boolean = False
    Dim connectedDevice As String = ""
    ''' <summary>
    ''' While true, the change handlers and update routines skip device writes, so values placed in
    ''' controls from device data are not sent back; InitialKeyLoad and Channel_SelectionChanged set
    ''' it, and the end-of-load line clears it.
    ''' </summary>
    Dim initialLoading As Boolean = False
    ''' <summary>
    ''' Raised around ConfigLoad so that selecting the saved layout does not make
    ''' KeyboardLayoutList_SelectionChanged rewrite the config and reload the keys.
    ''' </summary>
    Dim initialConfigLoading As Boolean = False
    ''' <summary>
    ''' While a preset is applied, the per-setting routines skip their own "complete" command and
    ''' status message; PresetWrite sends a single "complete" at the end.
    ''' </summary>
    Dim presetLoading As Boolean = False
    Dim keyboardLayout As String
    ''' <summary>
    ''' Read from config.dat and appended to the "read" command in InitialKeyLoad.
    ''' </summary>
    Dim communicationWait As Integer
    ''' <summary>
    ''' Milliseconds to wait after the 1200-baud open and close before looking for the new port;
    ''' also handed to the firmware dialog and overwritten by the avrWait config entry.
    ''' </summary>
    Dim avrdudeWait As Integer = 2000
    ''' <summary>
    ''' Port named in config.dat and tried before scanning; empty means no fixed port, which
    ''' ConnectionCheck skips.
    ''' </summary>
    Dim fixedComPort As String = ""
    ''' <summary>
    ''' Holds the admin config value; "1" shows the body shape buttons, and ConfigWrite writes the
    ''' entry back only when it is non-empty.
    ''' </summary>
    Dim adminMode As String = ""
    ''' <summary>
    ''' Base address for the update list, the firmware and tool downloads and the site button;
    ''' replaced by the site config entry.
    ''' </summary>
    Dim officialSite As String = "https://vendor.example"
    ''' <summary>
    ''' ArrayKeyButton(i) and ArrayFunction(i) describe the same key: the button, and the name used
    ''' in preset lines and by UpdateKeyData. The index i is also the offset added to currentChannel
    ''' in device commands.
    ''' </summary>
    Dim ArrayKeyButton() As Button
    Dim ArrayFunction() As String
    ''' <summary>
    ''' ArrayKeyName(i) is the printed name for code ArrayKeyCode(i); the two arrays must keep the
    ''' same length and order, since lookups take an index from one and read the other.
    ''' </summary>
    Dim ArrayKeyName() As String
    Dim ArrayKeyCode() As String
    Dim ArrayMode() As String
    Dim ArrayKeyboard() As String
    Dim ArrayChannel() As String
    ''' <summary>
    ''' The four direction sensitivity combos are filled with the nine ArraySensitivity entries, so
    ''' a device value from 0 to 8 is a list index.
    ''' </summary>
    Dim ArraySenseList() As ComboBox
    Dim ArraySensitivity() As String
    Dim ArrayStickEmulate() As String
    Dim ArrayWheelSpeed() As String

    ''' <summary>
    ''' One reference is reused for every timer the window starts (startup scan, key polling, preset
    ''' write, firmware finish); each start replaces it, and keyLoadFromDevice stops whichever timer
    ''' it currently holds.
    ''' </summary>
    Dim LoadTimer As System.Timers.Timer

    ''' <summary>
    ''' Order matters: KeyInitialize fills KeyboardLayoutList before ConfigLoad selects the saved
    ''' layout in it, and KeyLayoutLoad needs the layout that ConfigLoad reads. Controls stay
    ''' disabled until the device's settings have been read.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ArrayKeyboard = {"qwerty", "qwerty-jis", "azerty", "qwertz"}
        ArrayMode = {"Game", "Illustration", "Mouse", "Pad"}
        ArrayChannel = {"A", "B"}
        ArraySenseList = {senseFwd, senseLeft, senseBwd, senseRight}
        ArraySensitivity = {"High4", "High3", "High2", "High1", "Normal", "Low1", "Low2", "Low3", "Low4"}
        ArrayStickEmulate = {"Left Stick", "Right Stick", "Left and View"}
        ' These integers are stored as strings 1 to 15, so WheelSpeedList index 0 shows "1" and
        ' the device value is the index.
        ArrayWheelSpeed = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15}

        ' Button order fixes the device offsets: Key1 to Key15 take offsets 0 to 14, KeyUp 15,
        ' KeyDown 16, KeyP1 17, and KeyFwd to KeyRight 18 to 21.
        ArrayKeyButton = {Key1, Key2, Key3, Key4, Key5, Key6, Key7, Key8, Key9, Key10, Key11, Key12, Key13, Key14, Key15, KeyUp, KeyDown, KeyP1, KeyFwd, KeyLeft, KeyBwd, KeyRight}
        ArrayFunction = {"1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "Up", "Down", "P1", "Fwd", "Left", "Bwd", "Right"}
        ' Codes are index-aligned with the name lists from KeyNameList; entry 0 is 0, the code for
        ' an empty assignment, matching the empty name at index 0 of every list.
        ArrayKeyCode = New String() {0, 97, 98, 99, 100, 101, 102, 103, 104, 105, 106, 107, 108, 109, 110, 111, 112, 113, 114, 115, 116, 117, 118, 119, 120, 121, 122, 49, 50, 51, 52, 53, 54, 55, 56, 57, 48, 177, 32, 179, 129, 133, 128, 132, 130, 134, 218, 216, 217, 215, 178, 212, 176, 194, 195, 196, 197, 198, 199, 200, 201, 202, 203, 204, 205, 44, 45, 46, 47, 230, 131, 135, 59, 58, 231, 232, 233, 234, 235, 193, 91, 93, 60, 62, 43, 92, 209, 210, 213, 211, 214, 61}
        PresetLoad()
        KeyInitialize()
        PresetList.Opacity = 100
        PresetList.IsEnabled = True
        ' Suppresses the layout list's SelectionChanged handler while ConfigLoad selects the saved
        ' layout.
        initialConfigLoading = True
        ConfigLoad()
        initialConfigLoading = False
        KeyLayoutLoad()
        DisableComponents()
        ' Detection starts after a one-second one-shot timer, off the UI thread.
        MoveToSerialPortLoad()
    End Sub

    ''' <summary>
    ''' Reads config.dat from the current directory as header:value lines; unknown headers are
    ''' ignored, and each line is expected to contain a colon.
    ''' </summary>
    Sub ConfigLoad()
        Dim configText As String = ""
        Dim configHeader As String
        Dim configData As String
        Dim sr As StreamReader = New StreamReader(Directory.GetCurrentDirectory() + "\config.dat")
        Do While sr.Peek() > -1
            'Read one row
            configText = sr.ReadLine()
            'Read head of config
            configHeader = configText.Substring(0, configText.IndexOf(":"))
            ' Only the first colon splits the line, so a value may itself contain colons, as a
            ' site address does.
            configData = configText.Substring(configText.IndexOf(":") + 1)
            If configHeader = "keyboard" Then
                keyboardLayout = configData
                ' An unknown layout name gives index -1, which leaves the list with no selection.
                KeyboardLayoutList.SelectedIndex = Array.IndexOf(ArrayKeyboard, keyboardLayout)
            End If
            If configHeader = "comWait" Then
                ' The value text is converted to Integer here implicitly, as it is for avrWait.
                communicationWait = configData
            End If
            If configHeader = "admin" Then
                adminMode = configData
                ' The value is compared as a number after implicit conversion, so "1" shows the
                ' shape buttons.
                If configData = 1 Then
                    SetFlip.Visibility = Visibility.Visible
                    SetStd.Visibility = Visibility.Visible
                End If
            End If
            If configHeader = "avrWait" Then
                avrdudeWait = configData
            End If
            If configHeader = "comPort" Then
                fixedComPort = configData
            End If
            If configHeader = "site" Then
                officialSite = configData
            End If
        Loop
        sr.Close()
    End Sub

    ''' <summary>
    ''' Rewrites the whole file with the current values in a fixed order; the admin line is left out
    ''' when adminMode is empty, so it is not added where it did not exist.
    ''' </summary>
    Sub ConfigWrite()
        Dim sw As StreamWriter = New StreamWriter(Directory.GetCurrentDirectory() + "\config.dat", False)
        sw.WriteLine("keyboard:" + keyboardLayout)
        sw.WriteLine("comWait:" & communicationWait)
        sw.WriteLine("avrWait:" & avrdudeWait)
        sw.WriteLine("comPort:" + fixedComPort)
        sw.WriteLine("site:" + officialSite)
        If adminMode <> "" Then
            sw.WriteLine("admin:" + adminMode)
        End If
        sw.Close()
    End Sub

    ''' <summary>
    ''' Must run after keyboardLayout is known and before any label is built from a key code.
    ''' </summary>
    Sub KeyLayoutLoad()
        ArrayKeyName = KeyNameList(keyboardLayout)
    End Sub

    ''' <summary>
    ''' Returns the printed key names for one layout, aligned index by index with ArrayKeyCode, so
    ''' the same code gets a different label per layout: index 1 is "a" for qwerty and "q" for
    ''' azerty. An unknown layout returns Nothing.
    ''' </summary>
    Shared Function KeyNameList(keyboardLayout As String) As String()
        Dim ArrayKeyName() As String = Nothing
        If keyboardLayout = "qwerty" Then
            ArrayKeyName = New String() {"", "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ",", "-", ".", "/", "Channel", "L-Option", "R-Option", ";", ":", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd", "CapsLock", "[", "]", "<", ">", "+", "\", "INS", "Home", "End", "PageUp", "PageDown", "="}
        Else
            If keyboardLayout = "qwerty-jis" Then
                ArrayKeyName = New String() {"", "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ",", "-", ".", "/", "Channel", "L-Option", "R-Option", ";", "+", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd", "CapsLock", "@", "[", "<", ">", "~", "]", "INS", "Home", "End", "PageUp", "PageDown", "^"}
            Else
                If keyboardLayout = "qwertz" Then
                    ArrayKeyName = New String() {"", "a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "z", "y", "1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ",", "ß", ".", "-", "Channel", "L-Option", "R-Option", "ö", "ä", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd", "CapsLock", "ü", "+", ";", ":", "`", "#", "INS", "Home", "End", "PageUp", "PageDown", "="}
                Else
                    If keyboardLayout = "azerty" Then
                        ArrayKeyName = New String() {"", "q", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", ",", "n", "o", "p", "a", "r", "s", "t", "u", "v", "z", "x", "y", "w", "&", "é", """", "'", "(", "-", "è", "_", "ç", "à", "ESC", "Space", "Tab", "L-Shift", "R-Shift", "L-Ctrl", "R-Ctrl", "L-Alt", "R-Alt", "Up", "Left", "Down", "Right", "BS", "DEL", "Enter", "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12", ";", ")", ":", "!", "Channel", "L-Option", "R-Option", "m", "ù", "L-Click", "M-Click", "R-Click", "WheelFwd", "WheelBwd", "CapsLock", "^", "$", ".", "/", "+", "*", "INS", "Home", "End", "PageUp", "PageDown", "´"}
                    End If
                End If
            End If
        End If
        Return ArrayKeyName
    End Function

    ''' <summary>
    ''' Fills each list from the lookup arrays and labels each key button with its name minus the
    ''' three-character prefix, so "Key12" shows "12" and "KeyFwd" shows "Fwd"; KeySubstitution
    ''' relies on the same prefix length.
    ''' </summary>
    Sub KeyInitialize()

        For Each Button_ As Button In ArrayKeyButton
            Button_.Content = Button_.Name.Substring(3)
        Next
        For Each Data_ As String In ArrayMode
            UsageMode.Items.Add(Data_)
        Next
        For Each Data_ As String In ArrayKeyboard
            KeyboardLayoutList.Items.Add(Data_)
        Next
        For Each Data_ As String In ArrayChannel
            Channel.Items.Add(Data_)
        Next
        ' Channel A is selected before a device connects; Channel_SelectionChanged ignores this
        ' change because currentComPort is still unset.
        Channel.SelectedIndex = 0

        For Each Data_ As String In ArraySensitivity
            senseFwd.Items.Add(Data_)
            senseLeft.Items.Add(Data_)
            senseBwd.Items.Add(Data_)
            senseRight.Items.Add(Data_)
        Next

        For Each Data_ As String In ArrayStickEmulate
            StickList.Items.Add(Data_)
        Next

        For Each Data_ As String In ArrayWheelSpeed
            WheelSpeedList.Items.Add(Data_)
        Next

        toolVerLabel.Content = "Tool : Ver " & toolVer

    End Sub

    ''' <summary>
    ''' Lists the .mhp preset files in the current directory by file name; PresetWrite later reopens
    ''' the selected name from that directory.
    ''' </summary>
    Sub PresetLoad()
        Dim files() As String = Directory.GetFiles(Directory.GetCurrentDirectory(), "*.mhp")
        PresetList.Items.Clear()
        For Each file As String In files
            PresetList.Items.Add(Path.GetFileName(file))
        Next
    End Sub

    ''' <summary>
    ''' A one-shot one-second timer runs SerialPortLoad on a timer thread so the window can show
    ''' while the blocking probes and sleeps run; results reach the controls through InfoUpdate and
    ''' the dispatcher.
    ''' </summary>
    Sub MoveToSerialPortLoad()
        Try
            LoadTimer = New Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, AddressOf SerialPortLoad
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables the setting controls after loading; ModeCheck then hides again the controls the
    ''' current mode does not use.
    ''' </summary>
    Sub EnableComponents()
        For i As Integer = 0 To ArrayKeyButton.Length - 1
            ArrayKeyButton(i).IsEnabled = True
        Next
        UsageMode.IsEnabled = True
        Channel.IsEnabled = True
        KeyboardLayoutList.IsEnabled = True
        PresetList.IsEnabled = True
        PresetSaveButton.IsEnabled = True
        WheelSpeedList.IsEnabled = True
        senseFwd.IsEnabled = True
        senseLeft.IsEnabled = True
        senseBwd.IsEnabled = True
        senseRight.IsEnabled = True
        StickList.IsEnabled = True
        FirmwareOpen.IsEnabled = True
        LabelNotification.Opacity = 0
        LabelNotification.Width = 0
        AllClear.IsEnabled = True

        ModeCheck()
    End Sub

    ''' <summary>
    ''' Shows the notification label at full width and disables the setting controls while the
    ''' device is read or written.
    ''' </summary>
    Sub DisableComponents()
        LabelNotification.Opacity = 100
        LabelNotification.Width = 360
        For i As Integer = 0 To ArrayKeyButton.Length - 1
            ArrayKeyButton(i).IsEnabled = False
        Next
        UsageMode.IsEnabled = False
        Channel.IsEnabled = False
        KeyboardLayoutList.IsEnabled = False
        PresetList.IsEnabled = False
        PresetSaveButton.IsEnabled = False
        WheelSpeedList.IsEnabled = False
        senseFwd.IsEnabled = False
        senseLeft.IsEnabled = False
        senseBwd.IsEnabled = False
        senseRight.IsEnabled = False
        StickList.IsEnabled = False
        FirmwareOpen.IsEnabled = False
        AllClear.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Modes 0 and 1 (Game, Illustration) show the direction keys and their sensitivity controls;
    ''' mode 3 (Pad) shows the stick emulation list; mode 2 (Mouse) shows neither group.
    ''' </summary>
    Sub ModeCheck()
        If UsageMode.SelectedIndex = 0 Or UsageMode.SelectedIndex = 1 Then
            KeyFwd.Visibility = Visibility.Visible
            KeyLeft.Visibility = Visibility.Visible
            KeyBwd.Visibility = Visibility.Visible
            KeyRight.Visibility = Visibility.Visible
            senseFwd.Visibility = Visibility.Visible
            senseLeft.Visibility = Visibility.Visible
            senseBwd.Visibility = Visibility.Visible
            senseRight.Visibility = Visibility.Visible
            senseLabel.Visibility = Visibility.Visible
        Else
            KeyFwd.Visibility = Visibility.Hidden
            KeyLeft.Visibility = Visibility.Hidden
            KeyBwd.Visibility = Visibility.Hidden
            KeyRight.Visibility = Visibility.Hidden
            senseFwd.Visibility = Visibility.Hidden
            senseLeft.Visibility = Visibility.Hidden
            senseBwd.Visibility = Visibility.Hidden
            senseRight.Visibility = Visibility.Hidden
            senseLabel.Visibility = Visibility.Hidden
        End If
        If UsageMode.SelectedIndex = 3 Then
            StickList.Visibility = Visibility.Visible
            StickEmulationLabel.Visibility = Visibility.Visible
            DirectInputLabel.Visibility = Visibility.Visible
        Else
            StickList.Visibility = Visibility.Hidden
            StickEmulationLabel.Visibility = Visibility.Hidden
            DirectInputLabel.Visibility = Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' Probes the configured port first, then each device in the queried class whose caption
    ''' contains either of two substrings, stopping once one port passes the handshake; "Load
    ''' failed." appears only when none did.
    ''' </summary>
    Sub SerialPortLoad()
        Dim serialQuery As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher("SELECT * FROM Win32_PnPEntity WHERE ClassGuid='{4d36e978-e325-11ce-bfc1-08002be10318}'")
        Dim comPort As String
        Dim port As Management.ManagementObject
        isConnected = False
        connectedDevice = ""
        InfoUpdate("Detecting device...")
        ConnectionCheck(fixedComPort)
        For Each port In serialQuery.Get
            If Not isConnected And port.Item("Caption").IndexOf("Leonardo") <> -1 Then
                ' The port number comes from the caption's "(COMn)" part: a caption ending
                ' "(COM7)" gives "7)" here, and dropping the last character yields "COM7".
                comPort = port.Item("Caption").Substring(port.Item("Caption").IndexOf("(COM") + 4)
                InfoUpdate("COM" + comPort.Substring(0, comPort.Length - 1))
                ConnectionCheck("COM" + comPort.Substring(0, comPort.Length - 1))
            End If
            ' Also guarded by isConnected, so a port found by the previous check is not probed a
            ' second time.
            If Not isConnected And port.Item("Caption").IndexOf("USB") <> -1 Then
                comPort = port.Item("Caption").Substring(port.Item("Caption").IndexOf("(COM") + 4)
                InfoUpdate("COM" + comPort.Substring(0, comPort.Length - 1))
                ConnectionCheck("COM" + comPort.Substring(0, comPort.Length - 1))
            End If
        Next
        If connectedDevice = "" Then
            MsgBox("Load failed.")
        End If
    End Sub

    ''' <summary>
    ''' Opens the port at 9600 baud, 8 data bits, no parity and one stop bit, sends "ready;", waits
    ''' one second and reads whatever has arrived. Only an exact targetDevice reply marks the device
    ''' as connected and starts the version query, key load and update check; any other reply closes
    ''' the port so the next candidate can be tried.
    ''' </summary>
    Sub ConnectionCheck(comPort)
        If comPort <> "" Then
            ' Closing first releases a port left open by an earlier probe before its name is
            ' changed.
            SerialPort.Close()
            Thread.Sleep(100)
            SerialPort.PortName = comPort
            SerialPort.BaudRate = 9600
            SerialPort.DataBits = 8
            SerialPort.Parity = Parity.None '0
            SerialPort.StopBits = StopBits.One 's1'
            SerialPort.Handshake = Handshake.None 'none
            SerialPort.Encoding = System.Text.Encoding.Default
            SerialPort.WriteTimeout = 5000
            SerialPort.ReadTimeout = 10000
            SerialPort.DtrEnable = True
            SerialPort.RtsEnable = True
            Try
                ' A failure to open lands in the outer handler, which logs a fixed message rather
                ' than the exception text.
                SerialPort.Open()
                Try
                    SerialPort.Write("ready" & ";")
                    Thread.Sleep(1000)
                    Try
                        Dim readData As String = SerialPort.ReadExisting
                        ' The reply must match exactly, with no trailing characters.
                        If readData = targetDevice Then
                            currentComPort = comPort
                            isConnected = True
                            connectedDevice = readData
                            InfoUpdate(deviceName + " is detected.")
                            CheckVersion()
                            InfoUpdate("Loading key setting.")
                            ' CheckVersion runs first, so deviceVersion and the sensitivity
                            ' visibility are settled before key lines arrive.
                            InitialKeyLoad()
                            UpdateCheck()
                        Else
                            SerialPort.Close()
                        End If
                    Catch ex As TimeoutException
                        InfoUpdate("Error: Serial Port read timed out.")
                    End Try
                Catch ex As Exception
                    InfoUpdate(ex.Message)
                End Try
            Catch ex As Exception
                InfoUpdate("No response from COM port.")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Asks the device for the settings of currentChannel, for example "read1005;" for channel A
    ''' with comWait 5, then polls the port every 20 ms through keyLoadFromDevice until the
    ''' end-of-load line arrives. initialLoading stays true meanwhile, so loaded values are not
    ''' echoed back.
    ''' </summary>
    Sub InitialKeyLoad()
        initialLoading = True
        Try
            SerialPort.Write("read" + currentChannel.ToString() + communicationWait.ToString() + ";")
            LoadTimer = New Timers.Timer(20)
            AddHandler LoadTimer.Elapsed, AddressOf keyLoadFromDevice
            LoadTimer.AutoReset = True
            LoadTimer.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends "version;", waits 100 ms and parses the reply as an integer. A reply that is not a
    ''' number raises a FormatException, which the inner handler does not catch, so the outer one
    ''' logs it and deviceVersion keeps its previous value; the firmware label is updated in every
    ''' case.
    ''' </summary>
    Sub CheckVersion()
        Try
            SerialPort.Write("version" & ";")
            Thread.Sleep(100)
            Try
                Dim fwInfoRead As String = SerialPort.ReadExisting
                deviceVersion = Integer.Parse(fwInfoRead)
                If deviceVersion >= 2 Then
                    ' The timer thread may not touch controls, so visibility changes go through
                    ' the dispatcher.
                    Application.Current.Dispatcher.BeginInvoke(
                        Sub()
                            senseFwd.Visibility = Visibility.Visible
                            senseLeft.Visibility = Visibility.Visible
                            senseBwd.Visibility = Visibility.Visible
                            senseRight.Visibility = Visibility.Visible
                            senseLabel.Visibility = Visibility.Visible
                        End Sub)
                End If
                InfoUpdate(deviceName + " version is " & deviceVersion & ".")
            Catch ex As TimeoutException
                InfoUpdate("Error: Serial Port read timed out.")
            End Try

        Catch ex As Exception
            InfoUpdate(ex.Message)
        End Try
        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                firmwareVerLabel.Content = "Firmware : Ver " & deviceVersion
        End Sub)
    End Sub

    ''' <summary>
    ''' Runs on each 20 ms tick. Each complete line has a three-digit index followed by a value;
    ''' characters 2 and 3 give the offset within the channel, and the first three digits tell the
    ''' key slots apart: an index below 300 with offset under 42 is a first key, offset 50 to 91 is
    ''' a second key, and an index above 300 is a third key. For example "10597" sets the first key
    ''' of button index 5 on channel A, "15597" its second key and "40597" its third.
    ''' </summary>
    Sub keyLoadFromDevice(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        receivedData = pendingData + ReceiveSerialData()
        Dim strReceiveDatas() = Split(receivedData, vbCrLf)
        ' The last piece after splitting is either empty or a line cut off mid-transfer, so it is
        ' carried over instead of parsed. A tick reading "10597", CRLF, "1" handles "10597" and
        ' keeps "1"; the next tick's "5598" and CRLF complete "15598".
        pendingData = strReceiveDatas(strReceiveDatas.Length - 1)
        strReceiveDatas(strReceiveDatas.Length - 1) = ""
        For Each strReceiveData In strReceiveDatas
            If strReceiveData <> "" Then
                ' Each line is parsed on the UI thread because it sets control values directly.
                Application.Current.Dispatcher.BeginInvoke(
                    Sub()

                        If Int32.Parse(strReceiveData.Substring(0, 3)) = 900 Then
                            If Int32.Parse(strReceiveData.Substring(3)) <> 0 Then
                                Dim debugValue As Integer = Int32.Parse(strReceiveData.Substring(3))
                            End If
                        End If
                        ' Offset 98 is the usage mode, 42 the wheel speed, 43 to 46 the four
                        ' direction sensitivities and 47 the stick emulation, matching the offsets
                        ' the update routines send.
                        If Int32.Parse(strReceiveData.Substring(1, 2)) = 98 Then
                            UsageMode.SelectedIndex = Integer.Parse(strReceiveData.Substring(3))
                        End If
                        If Int32.Parse(strReceiveData.Substring(1, 2)) = 42 Then
                            Dim tempSpeed As Integer = Integer.Parse(strReceiveData.Substring(3))
                            ' A value of 255 is shown as the first speed entry.
                            If tempSpeed = 255 Then
                                tempSpeed = 0
                            End If
                            WheelSpeedList.SelectedIndex = tempSpeed
                        End If

                        If Int32.Parse(strReceiveData.Substring(1, 2)) >= 43 And Int32.Parse(strReceiveData.Substring(1, 2)) <= 47 Then
                            If Int32.Parse(strReceiveData.Substring(1, 2)) = 43 Then
                                StickSensitivity(senseFwd, Int32.Parse(strReceiveData.Substring(3)))
                            End If
                            If Int32.Parse(strReceiveData.Substring(1, 2)) = 44 Then
                                StickSensitivity(senseLeft, Int32.Parse(strReceiveData.Substring(3)))
                            End If
                            If Int32.Parse(strReceiveData.Substring(1, 2)) = 45 Then
                                StickSensitivity(senseBwd, Int32.Parse(strReceiveData.Substring(3)))
                            End If
                            If Int32.Parse(strReceiveData.Substring(1, 2)) = 46 Then
                                StickSensitivity(senseRight, Int32.Parse(strReceiveData.Substring(3)))
                            End If
                            If Int32.Parse(strReceiveData.Substring(1, 2)) = 47 Then
                                StickEmulateSelect(StickList, Int32.Parse(strReceiveData.Substring(3)))
                            End If
                        End If

                        ' Only codes found in ArrayKeyCode update a label, so a code not in the
                        ' table leaves the button as it was; code 0 matches entry 0 and clears the
                        ' label to "label :_ ".
                        If Int32.Parse(strReceiveData.Substring(1, 2)) >= 0 And Int32.Parse(strReceiveData.Substring(1, 2)) < 42 And Int32.Parse(strReceiveData.Substring(0, 3)) < 300 Then
                            For i As Integer = 0 To ArrayKeyName.Length - 1
                                If ArrayKeyCode(i) = Int32.Parse(strReceiveData.Substring(3)) Then
                                    KeySubstitution(Int32.Parse(strReceiveData.Substring(1, 2)), Int32.Parse(strReceiveData.Substring(3)))
                                End If
                            Next
                        End If

                        If Int32.Parse(strReceiveData.Substring(1, 2)) >= 50 And Int32.Parse(strReceiveData.Substring(1, 2)) < 92 And Int32.Parse(strReceiveData.Substring(0, 3)) < 300 Then
                            For i As Integer = 0 To ArrayKeyName.Length - 1
                                If ArrayKeyCode(i) = Int32.Parse(strReceiveData.Substring(3)) Then
                                    KeySubstitution(Int32.Parse(strReceiveData.Substring(1, 2)), Int32.Parse(strReceiveData.Substring(3)))
                                End If
                            Next
                        End If

                        ' Third-key indices on channel B fall in the 500s, also above 300, so one
                        ' test serves both channels; adding 300 to the offset sends
                        ' KeySubstitution into its third-key branch.
                        If Int32.Parse(strReceiveData.Substring(1, 2)) >= 0 And Int32.Parse(strReceiveData.Substring(1, 2)) < 42 And Int32.Parse(strReceiveData.Substring(0, 3)) > 300 Then
                            For i As Integer = 0 To ArrayKeyName.Length - 1
                                If ArrayKeyCode(i) = Int32.Parse(strReceiveData.Substring(3)) Then
                                    KeySubstitution(Int32.Parse(strReceiveData.Substring(1, 2)) + 300, Int32.Parse(strReceiveData.Substring(3)))
                                End If
                            Next
                        End If

                        ' The end-of-load line is handled after the key update above, so its own
                        ' second-key value is applied before the timer stops and the controls are
                        ' re-enabled.
                        If Int32.Parse(strReceiveData.Substring(1, 2)) = keyQty + 50 Then
                            LoadTimer.Enabled = False
                            InfoUpdate("Key setting has been loaded.")
                            Dim chName As String = ""
                            If currentChannel = 100 Then
                                chName = "A"
                            ElseIf currentChannel = 200 Then
                                chName = "B"
                            End If
                            InfoUpdate("Current Channel is " + chName)
                            ' Clearing initialLoading inside this dispatcher callback re-arms the
                            ' change handlers only after the lines queued before it have been
                            ' applied.
                            initialLoading = False
                            EnableComponents()
                        End If

                    End Sub)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds a button label from a key code. Indices below 50 set the first key and reset the
    ''' font to 14px; 50 to 299 put the second key in front of the existing keys; 300 and above
    ''' insert the third key after the second. For one button the calls must come in that order,
    ''' since the second and third branches read the label the earlier call left: first "c", second
    ''' "L-Ctrl" and third "L-Shift" give "3 :_ L-Ctrl + L-Shift + c".
    ''' </summary>
    Sub KeySubstitution(index As Integer, keyCode As Integer)
        Dim assignedKeys As String
        Dim newKeyName As String
        Dim buttonLabel As String
        Dim ConverterForFontSize As New FontSizeConverter

        If index < 50 Then
            ArrayKeyButton(index).FontSize = CDbl(ConverterForFontSize.ConvertFromString("14px"))
            If keyCode > 0 Then
                buttonLabel = ArrayKeyButton(index).Name.Substring(3)
                assignedKeys = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString()))
                ArrayKeyButton(index).Content = buttonLabel + " :_ " + assignedKeys
            Else
                If index < ArrayFunction.Length Then
                    buttonLabel = ArrayKeyButton(index).Name.Substring(3)
                    ArrayKeyButton(index).Content = buttonLabel + " :_ "
                End If
            End If
        Else
            If index >= 50 And index < 300 Then
                If keyCode > 0 Then
                    buttonLabel = ArrayKeyButton(index - 50).Name.Substring(3)
                    ' Everything after " :_ " is the current key text, which the new second key is
                    ' placed in front of.
                    assignedKeys = ArrayKeyButton(index - 50).Content.Substring(ArrayKeyButton(index - 50).Content.IndexOf(" :_ ") + 4)
                    newKeyName = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString()))
                    ArrayKeyButton(index - 50).Content = buttonLabel + " :_ " + newKeyName + " + " + assignedKeys
                End If
            End If
        End If

        If (index >= 300) Then
            If keyCode > 0 Then
                ' The smaller font makes room for three names on the button.
                ArrayKeyButton(index - 300).FontSize = CDbl(ConverterForFontSize.ConvertFromString("9px"))
                buttonLabel = ArrayKeyButton(index - 300).Name.Substring(3)
                assignedKeys = ArrayKeyButton(index - 300).Content.Substring(ArrayKeyButton(index - 300).Content.IndexOf(" :_ ") + 4)
                newKeyName = ArrayKeyName(Array.IndexOf(ArrayKeyCode, keyCode.ToString()))
                ' The third key is inserted only when a second key is already shown; with a lone
                ' first key the label keeps its text and only the font changes.
                If assignedKeys.IndexOf(" + ") <> -1 Then
                    assignedKeys = assignedKeys.Substring(0, assignedKeys.IndexOf(" + ")) + " + " + newKeyName + " + " + assignedKeys.Substring(assignedKeys.IndexOf(" + ") + 3)
                End If
                ArrayKeyButton(index - 300).Content = buttonLabel + " :_ " + assignedKeys
            End If
        End If

    End Sub

    ''' <summary>
    ''' The combo has nine entries, so device values above 8 fall back to index 4, "Normal".
    ''' </summary>
    Sub StickSensitivity(targetComboBox As ComboBox, receivedValue As Integer)
        If receivedValue > 8 Then
            targetComboBox.SelectedIndex = 4
        Else
            targetComboBox.SelectedIndex = receivedValue
        End If
    End Sub

    ''' <summary>
    ''' Values above 2 fall back to the first emulation entry.
    ''' </summary>
    Sub StickEmulateSelect(targetComboBox As ComboBox, receivedValue As Integer)
        If receivedValue > 2 Then
            targetComboBox.SelectedIndex = 0
        Else
            targetComboBox.SelectedIndex = receivedValue
        End If
    End Sub

    ''' <summary>
    ''' Returns whatever text the port has buffered, "nothing" if the read yields Nothing, or an
    ''' error text on a read timeout; the caller appends the result to its line buffer unchanged.
    ''' </summary>
    Function ReceiveSerialData() As String
        Dim Comdata As String
        Try
            Comdata = SerialPort.ReadExisting()

            If Comdata Is Nothing Then
                ReceiveSerialData = "nothing"
            Else
                ReceiveSerialData = Comdata
            End If
        Catch ex As TimeoutException
            ReceiveSerialData = "Error: Serial Port read timed out."
        End Try
    End Function

    ''' <summary>
    ''' Prepends a line stamped with the time of the call, not of the later dispatch, so the newest
    ''' message is on top; posting through the dispatcher lets timer and network threads call it.
    ''' </summary>
    Sub InfoUpdate(text As String)
        Dim currentTime As DateTime = DateTime.Now
        Application.Current.Dispatcher.BeginInvoke(
        Sub()
            InfoBox.Text = text + " (" + currentTime.ToString("HH:mm:ss") + ")" + vbCrLf + InfoBox.Text
        End Sub)
    End Sub

    ''' <summary>
    ''' Releases the port when the window closes.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        SerialPort.Close()
    End Sub

    ''' <summary>
    ''' Resets to channel A and repeats the whole detection and key load, which rebuilds every label
    ''' with the current layout's names.
    ''' </summary>
    Sub ReloadKeys()
        InfoUpdate("Detecting device...")
        currentChannel = 100
        Channel.SelectedIndex = 0
        DisableComponents()
        MoveToSerialPortLoad()
    End Sub

    ''' <summary>
    ''' Saves the preset as &lt;name&gt;.mhp in the current directory, overwriting any file of that
    ''' name. It writes the device name, one "label :_ keys" line per button in ArrayKeyButton
    ''' order, the mode index, then labelled lines for the four sensitivities, stick emulation and
    ''' wheel speed; PresetWrite reads them back in exactly this order.
    ''' </summary>
    Private Sub PresetSaveButton_Click(sender As Object, e As RoutedEventArgs) Handles PresetSaveButton.Click
        Dim fileName As String = InputBox("Please enter the preset name." + vbCrLf + "(Note the data will be overwritten.)", "Save Key Preset", "", 200, 100)
        ' Cancelling or leaving the box empty returns "" and saves nothing.
        If fileName <> "" Then
            Dim sw As StreamWriter = New StreamWriter(Directory.GetCurrentDirectory() + "\" + fileName + ".mhp", False)
            sw.WriteLine(connectedDevice)

            For i As Integer = 0 To ArrayKeyButton.Length - 1
                sw.WriteLine(ArrayKeyButton(i).Content)
            Next

            sw.WriteLine(UsageMode.SelectedIndex)
            sw.WriteLine("senseFwd :_ " & senseFwd.SelectedIndex)
            sw.WriteLine("senseLeft :_ " & senseLeft.SelectedIndex)
            sw.WriteLine("senseBwd :_ " & senseBwd.SelectedIndex)
            sw.WriteLine("senseRight :_ " & senseRight.SelectedIndex)
            sw.WriteLine("stickEmulation :_ " & StickList.SelectedIndex)
            sw.WriteLine("wheelSpeed :_ " & WheelSpeedList.SelectedIndex)

            sw.Close()
            InfoUpdate(fileName + " has been stored.")
            ' Refreshes the list so the new file appears.
            PresetLoad()
        End If
    End Sub

    ''' <summary>
    ''' Disables the controls and runs PresetWrite after one second on a timer thread; PresetWrite
    ''' does all its work on the dispatcher.
    ''' </summary>
    Private Sub PresetList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles PresetList.MouseDoubleClick
        DisableComponents()
        Try
            LoadTimer = New Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, AddressOf PresetWrite
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the selected preset to the current channel. Each key line goes through
    ''' UpdateKeyData, whose own dispatcher posts run after this callback, so presetLoading stays
    ''' true and the final "complete" is posted at Background priority, behind those posts, to go
    ''' out once every key write is done.
    ''' </summary>
    Sub PresetWrite()
        Application.Current.Dispatcher.BeginInvoke(
        Sub()
            Dim sr As StreamReader = New StreamReader(Directory.GetCurrentDirectory() + "\" + PresetList.SelectedItem.ToString())
            Dim strFirstLine As String = sr.ReadLine
            ' Rejects files whose first line is not targetDevice, including presets saved while no
            ' device was connected.
            If strFirstLine <> targetDevice Then
                InfoUpdate("The preset file is not for this device.")
                sr.Close()
                EnableComponents()
            Else
                presetLoading = True
                Dim buttonSetting As String
                Dim buttonName As String
                Dim buttonContent As String
                For i As Integer = 0 To ArrayKeyButton.Length - 1
                    buttonSetting = sr.ReadLine
                    ' A line "3 :_ L-Ctrl + c" splits into the name "3" and the keys "L-Ctrl + c";
                    ' the names are the button labels, which match ArrayFunction.
                    buttonName = buttonSetting.Substring(0, buttonSetting.IndexOf(" :_ "))
                    buttonContent = buttonSetting.Substring(buttonSetting.IndexOf(" :_ ") + 4)
                    UpdateKeyData(buttonName, buttonContent)
                Next
                ' The mode is also written directly, because setting an unchanged index raises no
                ' SelectionChanged.
                UsageMode.SelectedIndex = CInt(sr.ReadLine())
                Try
                    ' currentChannel + 98 is the mode index, for example 198 on channel A.
                    Dim channelIndex As Integer = currentChannel + 98
                    SerialPort.Write(channelIndex.ToString() & UsageMode.SelectedIndex & ";")
                Catch ex As Exception
                    InfoUpdate(ex.Message)
                End Try
                ' Four sensitivity lines are expected; a missing or malformed line raises inside
                ' the Try, and that direction is set to index 4. Values are passed as text and
                ' converted to Integer by the call.
                For i As Integer = 43 To 46
                    Try
                        buttonSetting = sr.ReadLine
                        buttonName = buttonSetting.Substring(0, buttonSetting.IndexOf(" :_ "))
                        buttonContent = buttonSetting.Substring(buttonSetting.IndexOf(" :_ ") + 4)
                        If buttonName = "senseFwd" Then
                            sensitivityUpdate(43, buttonContent)
                        End If
                        If buttonName = "senseLeft" Then
                            sensitivityUpdate(44, buttonContent)
                        End If
                        If buttonName = "senseBwd" Then
                            sensitivityUpdate(45, buttonContent)
                        End If
                        If buttonName = "senseRight" Then
                            sensitivityUpdate(46, buttonContent)
                        End If
                    Catch ex As Exception
                        InfoUpdate("Sensitivity is not defined")
                        sensitivityUpdate(i, 4)
                    End Try
                Next
                ' The stick emulation and wheel speed lines may be absent at the end of a shorter
                ' file; either case falls back to index 0.
                If Not sr.EndOfStream Then
                    Try
                        buttonSetting = sr.ReadLine
                        buttonName = buttonSetting.Substring(0, buttonSetting.IndexOf(" :_ "))
                        buttonContent = buttonSetting.Substring(buttonSetting.IndexOf(" :_ ") + 4)
                        If buttonName = "stickEmulation" Then
                            StickListUpdate(buttonContent)
                        End If
                    Catch ex As Exception
                        InfoUpdate("Stick Emulation is not defined")
                        StickListUpdate(0)
                    End Try
                Else
                    InfoUpdate("Stick Emulation is not defined")
                    StickListUpdate(0)
                End If
                If Not sr.EndOfStream Then
                    Try
                        buttonSetting = sr.ReadLine
                        buttonName = buttonSetting.Substring(0, buttonSetting.IndexOf(" :_ "))
                        buttonContent = buttonSetting.Substring(buttonSetting.IndexOf(" :_ ") + 4)
                        If buttonName = "wheelSpeed" Then
                            WheelSpeedListUpdate(buttonContent)
                        End If
                    Catch ex As Exception
                        InfoUpdate("Wheel Speed is not defined")
                        WheelSpeedListUpdate(0)
                    End Try
                Else
                    InfoUpdate("Wheel Speed is not defined")
                    WheelSpeedListUpdate(0)
                End If
                ' Background priority runs after the normal-priority posts queued by the calls
                ' above, so "complete", closing the reader and re-enabling the controls happen
                ' after every setting has been written.
                Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, New Action(
                Sub()
                Thread.Sleep(100)
                Try
                    SerialPort.Write("complete" & ";")
                Catch ex As Exception
                    InfoUpdate(ex.Message)
                End Try
                presetLoading = False
                sr.Close()
                EnableComponents()
                InfoUpdate(PresetList.SelectedItem.ToString() + " has been loaded.")
                End Sub))
            End If
        End Sub)
    End Sub

    ''' <summary>
    ''' Sends one button's keys to the device and relabels the button. The keys text holds up to
    ''' three names as "second + third + first": "L-Ctrl + L-Shift + c" gives second "L-Ctrl", third
    ''' "L-Shift" and first "c". Nothing is sent while initialLoading is true or the port is closed.
    ''' </summary>
    Sub UpdateKeyData(keyName As String, keyContents As String)
        If Not initialLoading Then
            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    Dim firstKeyCode As Integer = 0
                    Dim secondKey As String
                    Dim thirdKey As String
                    Dim firstKey As String
                    Dim buttonIndex As Integer
                    Dim keysIndex As Integer
                    Dim secondKeyCode As Integer
                    Dim thirdKeyCode As Integer
                    ' The window stays disabled while the three writes and label updates are done.
                    MainWindow1.IsEnabled = False

                    If keyContents.IndexOf(" + ") = -1 Then
                        firstKey = keyContents
                        secondKey = ""
                        thirdKey = ""
                    Else
                        firstKey = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
                        secondKey = keyContents.Substring(0, keyContents.IndexOf(" + "))
                        thirdKey = ""
                        If firstKey.IndexOf(" + ") <> -1 Then
                            thirdKey = firstKey.Substring(0, firstKey.IndexOf(" + "))
                            firstKey = firstKey.Substring(firstKey.IndexOf(" + ") + 3)
                        End If
                    End If

                    buttonIndex = Array.IndexOf(ArrayFunction, keyName)
                    If buttonIndex = -1 Then
                        firstKeyCode = 97
                    Else
                        ' The empty name is entry 0 of every layout list, so absent second or
                        ' third keys pass; a name missing from the current layout, as after
                        ' switching layouts, stops the update with a message.
                        If Array.IndexOf(ArrayKeyName, firstKey) = -1 Or Array.IndexOf(ArrayKeyName, secondKey) = -1 Or Array.IndexOf(ArrayKeyName, thirdKey) = -1 Then
                            InfoUpdate(keyName + " :_ " + keyContents + " is not in this keyboard layout.")
                            MainWindow1.IsEnabled = True
                            Exit Sub
                        End If
                        If firstKey <> "" Then
                            firstKeyCode = ArrayKeyCode(Array.IndexOf(ArrayKeyName, firstKey))
                        Else
                            firstKeyCode = 0
                        End If
                        If secondKey <> "" Then
                            secondKeyCode = ArrayKeyCode(Array.IndexOf(ArrayKeyName, secondKey))
                        Else
                            secondKeyCode = 0
                        End If
                        If thirdKey <> "" Then
                            thirdKeyCode = ArrayKeyCode(Array.IndexOf(ArrayKeyName, thirdKey))
                        Else
                            thirdKeyCode = 0
                        End If
                    End If
                    Try
                        ' Three writes per button: index currentChannel + button for the first
                        ' key, +50 for the second and +300 for the third, each followed by the
                        ' code. On channel A, button "3" (index 2) with keys "L-Ctrl + c" sends
                        ' 102 with c's code, 152 with L-Ctrl's code and "4020;" for the empty
                        ' third key.
                        keysIndex = currentChannel + buttonIndex
                        InfoUpdate(keysIndex)
                        SerialPort.Write(keysIndex.ToString() + firstKeyCode.ToString() + ";")
                        keysIndex = currentChannel + buttonIndex + 50
                        SerialPort.Write(keysIndex.ToString() + secondKeyCode.ToString() + ";")
                        keysIndex = currentChannel + buttonIndex + 300
                        SerialPort.Write(keysIndex.ToString() + thirdKeyCode.ToString() + ";")

                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    ' A short pause comes between the writes and the label updates and "complete"
                    ' that follow.
                    Thread.Sleep(20)
                    Try
                        ' Order first, second, third matches what KeySubstitution's branches
                        ' expect; the first call with code 0 resets a cleared button to "label :_
                        ' ".
                        KeySubstitution(buttonIndex, firstKeyCode)
                        If secondKey <> "" Then
                            KeySubstitution(buttonIndex + 50, secondKeyCode)
                        End If
                        If thirdKey <> "" Then
                            KeySubstitution(buttonIndex + 300, thirdKeyCode)
                        End If

                        ' During a preset, PresetWrite sends "complete" once instead.
                        If Not presetLoading Then
                            SerialPort.Write("complete" & ";")
                        End If

                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    MainWindow1.IsEnabled = True
                    If Not presetLoading Then
                        InfoUpdate(keyName + " has been updated.")
                    End If
                End If
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Switching channel reloads that channel's settings from the device, but only once a device is
    ''' connected and no load is running; selecting the channel already shown sends nothing.
    ''' </summary>
    Private Sub Channel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Channel.SelectionChanged
        If currentComPort <> "" Then
            If Not initialLoading Then
                initialLoading = True
                DisableComponents()
                If Channel.SelectedIndex = 0 And currentChannel <> 100 Then
                    currentChannel = 100
                    InitialKeyLoad()
                Else
                    If Channel.SelectedIndex = 1 And currentChannel <> 200 Then
                        currentChannel = 200
                        InitialKeyLoad()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the new mode to index currentChannel + 98, then the value 200 to index currentChannel
    ''' + 97, then "complete", with 100 ms pauses, and updates which controls are visible. It is
    ''' skipped while initialLoading, so modes set from device data are not sent back.
    ''' </summary>
    Private Sub UsageMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles UsageMode.SelectionChanged
        If Not initialLoading Then
            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    Dim keysIndex As Integer
                    MainWindow1.IsEnabled = False
                    Try
                        keysIndex = currentChannel + 98
                        SerialPort.Write(keysIndex.ToString() & UsageMode.SelectedIndex & ";")

                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    Thread.Sleep(100)
                    Try
                        keysIndex = currentChannel + 97
                        SerialPort.Write(keysIndex.ToString() & 200 & ";")
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    Thread.Sleep(100)
                    Try
                        SerialPort.Write("complete" & ";")
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    ModeCheck()
                    MainWindow1.IsEnabled = True
                    InfoUpdate("Mode has been updated.")
                End If
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Click handler of the key buttons: it splits the label the same way as UpdateKeyData, opens
    ''' the KeyBoard dialog with the current keys and layout, and on OK applies the label text the
    ''' dialog returns. A combination already used by another button only triggers a warning and is
    ''' still applied.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim buttonContent As String = CType(sender, Button).Content
        Dim keyName As String = buttonContent.Substring(0, buttonContent.IndexOf(" :_ "))
        Dim contents As String = buttonContent.Substring(buttonContent.IndexOf(" :_ ") + 4)
        Dim firstKey As String
        Dim secondKey As String
        Dim thirdKey As String
        If contents.IndexOf(" + ") = -1 Then
            firstKey = contents
            secondKey = ""
            thirdKey = ""
        Else
            firstKey = contents.Substring(contents.IndexOf(" + ") + 3)
            secondKey = contents.Substring(0, contents.IndexOf(" + "))
            thirdKey = ""
            If firstKey.IndexOf(" + ") <> -1 Then
                thirdKey = firstKey.Substring(0, firstKey.IndexOf(" + "))
                firstKey = firstKey.Substring(firstKey.IndexOf(" + ") + 3)
            End If
        End If
        Dim KeyboardComponent As KeyBoard = New KeyBoard(firstKey, secondKey, thirdKey, keyboardLayout)
        KeyboardComponent.Owner = Me

        Select Case KeyboardComponent.ShowDialog()
            Case True
                If DuplicationCheck(keyName, KeyboardComponent.AssignedKeyLabel.Content) Then
                    UpdateKeyData(keyName, KeyboardComponent.AssignedKeyLabel.Content)
                Else
                    InfoUpdate("Same key assign exists.")
                    MsgBox("Same key assign is not recommended.")
                    UpdateKeyData(keyName, KeyboardComponent.AssignedKeyLabel.Content)
                End If
            Case False
        End Select
    End Sub

    ''' <summary>
    ''' Returns False when any other button's label holds the same first, second and third keys as
    ''' currentContent. Keys are compared by position, so "L-Ctrl + c" and "c" count as different.
    ''' </summary>
    Function DuplicationCheck(currentKeyName As String, currentContent As String)
        Dim buttonContent As String
        Dim keyContents As String
        Dim keyName_1stkey As String
        Dim keyName_2ndkey As String
        Dim keyName_3rdkey As String
        Dim current_1stkey As String
        Dim current_2ndkey As String
        Dim current_3rdkey As String

        Dim valid As Boolean = True
        For i As Integer = 0 To ArrayKeyButton.Length - 1
            buttonContent = ArrayKeyButton(i).Content
            Dim buttonKeyName As String = buttonContent.Substring(0, buttonContent.IndexOf(" :_ "))
            keyContents = buttonContent.Substring(buttonContent.IndexOf(" :_ ") + 4)
            If keyContents.IndexOf(" + ") = -1 Then
                keyName_1stkey = keyContents
                keyName_2ndkey = ""
                keyName_3rdkey = ""
            Else
                keyName_1stkey = keyContents.Substring(keyContents.IndexOf(" + ") + 3)
                keyName_2ndkey = keyContents.Substring(0, keyContents.IndexOf(" + "))
                keyName_3rdkey = ""
                If keyName_1stkey.IndexOf(" + ") <> -1 Then
                    keyName_3rdkey = keyName_1stkey.Substring(0, keyName_1stkey.IndexOf(" + "))
                    keyName_1stkey = keyName_1stkey.Substring(keyName_1stkey.IndexOf(" + ") + 3)
                End If
            End If

            If currentContent.IndexOf(" + ") = -1 Then
                current_1stkey = currentContent
                current_2ndkey = ""
                current_3rdkey = ""
            Else
                current_1stkey = currentContent.Substring(currentContent.IndexOf(" + ") + 3)
                current_2ndkey = currentContent.Substring(0, currentContent.IndexOf(" + "))
                current_3rdkey = ""
                If current_1stkey.IndexOf(" + ") <> -1 Then
                    current_3rdkey = current_1stkey.Substring(0, current_1stkey.IndexOf(" + "))
                    current_1stkey = current_1stkey.Substring(current_1stkey.IndexOf(" + ") + 3)
                End If
            End If

            ' Comparing label names leaves out the button being edited, so reassigning its own
            ' keys is not a duplicate.
            If buttonKeyName <> currentKeyName Then
                If keyName_1stkey = current_1stkey And keyName_2ndkey = current_2ndkey And keyName_3rdkey = current_3rdkey Then
                    valid = False
                End If

            End If
        Next

        Return valid

    End Function

    Sub AlignStd()
    End Sub

    ''' <summary>
    ''' Moves the key, sensitivity, stick and shape controls to fixed margins for the flipped layout
    ''' and hides KeyPositionStd; Key3, Key8 and Key13 keep their places.
    ''' </summary>
    Sub AlignFlip()
        KeyPositionStd.Visibility = Visibility.Hidden

        Key1.Margin = New Thickness(828, 92, 0, 0)
        Key6.Margin = New Thickness(828, 132, 0, 0)
        Key11.Margin = New Thickness(828, 172, 0, 0)

        Key2.Margin = New Thickness(706, 92, 0, 0)
        Key7.Margin = New Thickness(706, 132, 0, 0)
        Key12.Margin = New Thickness(706, 172, 0, 0)

        Key4.Margin = New Thickness(462, 92, 0, 0)
        Key9.Margin = New Thickness(462, 132, 0, 0)
        Key14.Margin = New Thickness(462, 172, 0, 0)

        Key5.Margin = New Thickness(340, 92, 0, 0)
        Key10.Margin = New Thickness(340, 132, 0, 0)
        Key15.Margin = New Thickness(340, 172, 0, 0)

        KeyFwd.Margin = New Thickness(584, 300, 0, 0)
        KeyLeft.Margin = New Thickness(584, 341, 0, 0)
        KeyBwd.Margin = New Thickness(584, 382, 0, 0)
        KeyRight.Margin = New Thickness(584, 423, 0, 0)

        KeyP1.Margin = New Thickness(584, 464, 0, 0)

        KeyUp.Margin = New Thickness(458, 300, 0, 0)
        KeyDown.Margin = New Thickness(458, 341, 0, 0)
        SetStd.Margin = New Thickness(458, 405, 0, 0)
        SetFlip.Margin = New Thickness(458, 447, 0, 0)

        senseFwd.Margin = New Thickness(725, 305, 0, 0)
        senseLeft.Margin = New Thickness(725, 345, 0, 0)
        senseBwd.Margin = New Thickness(725, 385, 0, 0)
        senseRight.Margin = New Thickness(725, 425, 0, 0)
        senseLabel.Margin = New Thickness(725, 279, 0, 0)

        StickList.Margin = New Thickness(594, 306, 0, 0)
        StickEmulationLabel.Margin = New Thickness(584, 273, 0, 0)
        DirectInputLabel.Margin = New Thickness(594, 345, 0, 0)

    End Sub

    ''' <summary>
    ''' A layout the user picks is saved to config.dat, its name list loaded, and the keys reloaded
    ''' from the device so labels use the new names; the handler does nothing while ConfigLoad sets
    ''' the saved layout.
    ''' </summary>
    Private Sub KeyboardLayoutList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles KeyboardLayoutList.SelectionChanged
        If Not initialConfigLoading Then
            keyboardLayout = KeyboardLayoutList.SelectedItem
            ConfigWrite()
            KeyLayoutLoad()
            ReloadKeys()
        End If
    End Sub

    ''' <summary>
    ''' Sends "shape1;" for the button labelled "Flip" and "shape0;" for any other, then "complete",
    ''' then repeats the startup sequence of config read, layout load and device detection.
    ''' </summary>
    Private Sub SetShape_Click(sender As Object, e As RoutedEventArgs)
        If Not initialLoading Then
            Dim buttonName As String = CType(sender, Button).Content
            Dim shapeId As Integer = 0
            If buttonName = "Flip" Then
                shapeId = 1
            End If
            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    MainWindow1.IsEnabled = False
                    Try
                        SerialPort.Write("shape" + shapeId.ToString() + ";")

                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    Thread.Sleep(100)
                    Try
                        SerialPort.Write("complete" & ";")
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    MainWindow1.IsEnabled = True
                    InfoUpdate("Body Shape has been updated.")
                    PresetList.Opacity = 100
                    PresetList.IsEnabled = True
                    ' Same guard as at startup, so re-reading the config does not trigger a layout
                    ' save and reload.
                    initialConfigLoading = True
                    ConfigLoad()
                    initialConfigLoading = False
                    KeyLayoutLoad()
                    DisableComponents()
                    MoveToSerialPortLoad()
                End If
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Opens the firmware dialog with the current port and reset wait, and flashes the hex file
    ''' selected in its list when the dialog returns True.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim firmwareUpdateWindow As FirmUpdate = New FirmUpdate(currentComPort, avrdudeWait)
        firmwareUpdateWindow.Owner = Me

        Select Case firmwareUpdateWindow.ShowDialog()
            Case True
                FirmwareUpdate(firmwareUpdateWindow.HexList.SelectedItem)
            Case False
        End Select
    End Sub

    Sub FirmwareUpdate(firmware As String)
        Dim newPort As String = ""
        LabelNotification.Opacity = 100
        LabelNotification.Width = 360
        MainWindow1.IsEnabled = False

        ' The snapshot must be taken before the reset so the new port can be told apart.
        Dim oldPort() As String = SerialPort.GetPortNames
        SerialPort.Close()
        Thread.Sleep(100)
        SerialPort.PortName = currentComPort
        SerialPort.BaudRate = 1200
        SerialPort.DataBits = 8
        SerialPort.Parity = Parity.None '0
        SerialPort.StopBits = StopBits.One 's1'
        SerialPort.Handshake = Handshake.None 'none
        SerialPort.Encoding = System.Text.Encoding.Default

        SerialPort.ReadTimeout = 10000
        SerialPort.DtrEnable = True
        SerialPort.RtsEnable = True

        SerialPort.Open()
        SerialPort.Close()

        Thread.Sleep(avrdudeWait)

        Dim portsAfterReset() As String = SerialPort.GetPortNames

        For Each port As String In portsAfterReset
            If Not oldPort.Contains(port) Then
                newPort = port
                Exit For
            End If
        Next

        ' Registering the code page provider lets GetEncoding return Shift_JIS where code page
        ' encodings are not built in.
        System.Text.Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim updateBat As StreamWriter = New StreamWriter("update.bat", False, System.Text.Encoding.GetEncoding("Shift_JIS"))
        updateBat.WriteLine("avrdude -C avrdude.conf -v -pm32u4 -cavr109 -P" + newPort + " -b57600 -D ""-Uflash:w:firmware\" + firmware + ":i""")
        updateBat.Close()

        Process.Start("update.bat")
        ' Process.Start returns at once; the batch runs on its own while the finish timer counts
        ' down.
        MoveToFirmwareUpdateFinish()

    End Sub

    Sub MoveToFirmwareUpdateFinish()
        Try
            LoadTimer = New Timers.Timer(1000)
            AddHandler LoadTimer.Elapsed, AddressOf FirmwareUpdateFinish
            LoadTimer.AutoReset = False
            LoadTimer.Enabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a timer thread one second after the flash starts and sleeps a further ten seconds.
    ''' It then re-enables the window on the UI thread and repeats the startup sequence to
    ''' reconnect.
    ''' </summary>
    Sub FirmwareUpdateFinish()
        Thread.Sleep(10000)
        Application.Current.Dispatcher.BeginInvoke(
        Sub()
            InfoUpdate("Firmware has been updated.")
            MainWindow1.IsEnabled = True
            PresetList.Opacity = 100
            PresetList.IsEnabled = True
            initialConfigLoading = True
            ConfigLoad()
            initialConfigLoading = False
            KeyLayoutLoad()
            DisableComponents()
            MoveToSerialPortLoad()
        End Sub)
    End Sub

    ''' <summary>
    ''' Each direction passes its device offset, 43 to 46, together with the selected index.
    ''' </summary>
    Private Sub senseFwd_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseFwd.SelectionChanged
        sensitivityUpdate(43, senseFwd.SelectedIndex)
    End Sub

    Private Sub senseLeft_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseLeft.SelectionChanged
        sensitivityUpdate(44, senseLeft.SelectedIndex)
    End Sub

    Private Sub senseBwd_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseBwd.SelectionChanged
        sensitivityUpdate(45, senseBwd.SelectedIndex)
    End Sub

    Private Sub senseRight_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles senseRight.SelectionChanged
        sensitivityUpdate(46, senseRight.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Sends "&lt;currentChannel + index&gt;&lt;value&gt;;", so channel B, Left (44) and "High2"
    ''' (index 2) give "2442;". It then sets the matching combo and sends "complete" unless a preset
    ''' is loading. Setting a combo to the value it already shows raises no further
    ''' SelectionChanged, so the handler does not loop.
    ''' </summary>
    Private Sub sensitivityUpdate(index As Integer, comboBoxSelected As Integer)
        If Not initialLoading Then
            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    Dim keysIndex As Integer
                    MainWindow1.IsEnabled = False
                    keysIndex = currentChannel + index
                    Try
                        SerialPort.Write(keysIndex.ToString() + comboBoxSelected.ToString() + ";")
                        If index = 43 Then
                            senseFwd.SelectedIndex = comboBoxSelected
                        End If
                        If index = 44 Then
                            senseLeft.SelectedIndex = comboBoxSelected
                        End If
                        If index = 45 Then
                            senseBwd.SelectedIndex = comboBoxSelected
                        End If
                        If index = 46 Then
                            senseRight.SelectedIndex = comboBoxSelected
                        End If
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    Thread.Sleep(20)
                    Try
                        If Not presetLoading Then
                            SerialPort.Write("complete" & ";")
                        End If
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    MainWindow1.IsEnabled = True
                    If Not presetLoading Then
                        InfoUpdate("Sensitivity has been updated.")
                    End If
                End If
            End Sub)
        End If
    End Sub

    Private Sub WheelSpeedList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles WheelSpeedList.SelectionChanged
        WheelSpeedListUpdate(WheelSpeedList.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Wheel speed uses offset 42; channel A with index 3 sends "1423;", followed by "complete"
    ''' unless a preset is loading.
    ''' </summary>
    Sub WheelSpeedListUpdate(comboBoxSelected As Integer)
        If Not initialLoading Then
            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    Dim keysIndex As Integer
                    MainWindow1.IsEnabled = False

                    keysIndex = currentChannel + 42
                    Try
                        SerialPort.Write(keysIndex.ToString() + comboBoxSelected.ToString() + ";")
                        WheelSpeedList.SelectedIndex = comboBoxSelected
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    Thread.Sleep(20)
                    Try
                        If Not presetLoading Then
                            SerialPort.Write("complete" & ";")
                        End If
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    MainWindow1.IsEnabled = True
                    If Not presetLoading Then
                        InfoUpdate("Update Wheel Scroll Speed.")
                    End If
                End If
            End Sub)
        End If
    End Sub

    Private Sub StickList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles StickList.SelectionChanged
        StickListUpdate(StickList.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Stick emulation uses offset 47; index 1 on channel A sends "1471;".
    ''' </summary>
    Sub StickListUpdate(comboBoxSelected As Integer)
        If Not initialLoading Then
            Application.Current.Dispatcher.BeginInvoke(
            Sub()
                If SerialPort.IsOpen = False Then
                    InfoUpdate("No connection")
                Else
                    Dim keysIndex As Integer
                    MainWindow1.IsEnabled = False
                    keysIndex = currentChannel + 47
                    Try
                        SerialPort.Write(keysIndex.ToString() + comboBoxSelected.ToString() + ";")
                        StickList.SelectedIndex = comboBoxSelected
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    Thread.Sleep(20)

                    Try
                        If Not presetLoading Then
                            SerialPort.Write("complete" & ";")
                        End If
                    Catch ex As Exception
                        InfoUpdate(ex.Message)
                    End Try
                    MainWindow1.IsEnabled = True
                    If Not presetLoading Then
                        InfoUpdate("Update emulation stick")
                    End If
                End If
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Clears every key by sending an empty keys text for each function name; each call posts its
    ''' own writes and "complete".
    ''' </summary>
    Private Sub AllClear_Click(sender As Object, e As RoutedEventArgs) Handles AllClear.Click
        Dim selection As MessageBoxResult = MessageBox.Show("Are you sure you want to clear all assign?", "Reset", MessageBoxButton.YesNo)
        Select Case selection
            Case MessageBoxResult.Yes
                For i As Integer = 0 To ArrayFunction.Length - 1
                    UpdateKeyData(ArrayFunction(i), "")
                    InfoUpdate("Key assign cleared.")
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Opens officialSite through the shell with its associated program.
    ''' </summary>
    Sub VisitOfficialSite_Click(sender As Object, e As RoutedEventArgs) Handles VisitOfficialSite.Click
        Dim sInfo As ProcessStartInfo = New ProcessStartInfo() With {
            .FileName = officialSite,
            .UseShellExecute = True
        }

        Process.Start(sInfo)
    End Sub

    ''' <summary>
    ''' The download address is officialSite plus a fixed product path and latestToolVer, so it is
    ''' meaningful only after UpdateCheck has found a newer tool.
    ''' </summary>
    Private Sub VisitTool_Click(sender As Object, e As RoutedEventArgs) Handles VisitTool.Click
        Dim sInfo As ProcessStartInfo = New ProcessStartInfo() With {
            .FileName = officialSite + "/product/mh-alpha/tool/v" + latestToolVer + ".zip",
        .UseShellExecute = True
        }
        Process.Start(sInfo)
    End Sub

    ''' <summary>
    ''' Starts downloading the listed firmware version into the firmware folder without awaiting it,
    ''' so the loop in UpdateCheck continues meanwhile.
    ''' </summary>
    Sub FirmwareLoad(latestVer As String)

        Dim webUri As Uri = New Uri(officialSite + "/product/mh-alpha/firmware/OBDEZA-Alpha-v" + latestVer + ".hex")
        Me.GetWebPageAsync(webUri, "firmware\OBDEZA-Alpha-v" + latestVer + ".hex")

    End Sub

    ''' <summary>
    ''' Async Sub started from ConnectionCheck: it downloads update.dat from the site and reads
    ''' comma-separated "category:version" entries. A firmware newer than deviceVersion is announced
    ''' and downloaded, and a tool newer than toolVer is announced and VisitTool shown; a failed
    ''' download only logs the message.
    ''' </summary>
    Async Sub UpdateCheck()
        Dim updateInfo As String
        Dim client As New System.Net.Http.HttpClient()
        Try
            updateInfo = Await client.GetStringAsync(officialSite + "/product/mh-alpha/update.dat")
        Catch ex As Exception
            InfoUpdate(ex.Message)
            Exit Sub
        End Try

        Dim updateList() As String = updateInfo.Split(",")
        Dim line As String
        Dim category As String = ""
        Dim version As String = ""
        ' After Await the method may resume off the UI thread, so the label changes go through the
        ' dispatcher.
        Application.Current.Dispatcher.BeginInvoke(
            Sub()
                UpdateLabel.Text = ""
                UpdateLabel.Background = System.Windows.Media.Brushes.White
                For i As Integer = 0 To updateList.Length - 1
                    ' Line breaks are stripped from each entry, so "firmware:3,tool:4" with a
                    ' trailing newline parses as 3 and 4; with deviceVersion 2 and toolVer 3, both
                    ' messages appear.
                    line = updateList(i).Replace(vbCr, "").Replace(vbLf, "")
                    category = line.Substring(0, line.IndexOf(":"))
                    version = line.Substring(line.IndexOf(":") + 1)
                    If category = "firmware" And Int32.Parse(version) > deviceVersion Then
                        UpdateLabel.Text = UpdateLabel.Text + "New Firmware is available! Latest version is " + version + "." + vbCrLf
                        UpdateLabel.Background = System.Windows.Media.Brushes.Orange
                        FirmwareLoad(version)
                    End If

                    If category = "tool" And Int32.Parse(version) > toolVer Then
                        latestToolVer = version
                        VisitTool.Visibility = Visibility.Visible
                        UpdateLabel.Text = UpdateLabel.Text + "New Tool is available! Please download. Latest version is " + version + "." + vbCrLf
                        UpdateLabel.Background = System.Windows.Media.Brushes.Orange
                    End If
                Next

            End Sub)

    End Sub

    ''' <summary>
    ''' Saves the body of uri to targetPath only on HTTP 200; other status codes write and log
    ''' nothing. On an exception the file stream, if created, is closed and the message logged.
    ''' </summary>
    Public Async Function GetWebPageAsync(uri As Uri, targetPath As String) As Task
        Dim client As New System.Net.Http.HttpClient()
        Dim response As HttpResponseMessage
        Dim responseStream As Stream
        Dim fileStream As FileStream = Nothing
        Try
            response = Await client.GetAsync(uri)
            If response.StatusCode = System.Net.HttpStatusCode.OK Then
                responseStream = Await response.Content.ReadAsStreamAsync()

                fileStream = File.Create(targetPath)
                responseStream.CopyTo(fileStream)
                fileStream.Close()

                InfoUpdate("Latest Firmware has been downloaded.")

            End If
        Catch ex As Exception
            fileStream?.Close()
            InfoUpdate(ex.Message)
        End Try

    End Function

End Class
