' Gathers hardware, OS, simulator installation and product licence details into a two-column
' ListView, and can save them as a fixed-width text report. On load the form builds its columns,
' shows itself, and then GetSysInfo adds rows in a fixed order: WMI hardware queries, OS version,
' three registry-based simulator lookups, screen size and DPI, and finally a scan of the product
' folder, which calls GetSubDirs for some products. Rows go through one shared ListViewItem
' variable, so some blocks add a label row that the next block fills with its value. Button2 reads
' the ListView rows back to write the report. CleanUp tidies registry paths before their file
' versions are read.
Imports System.Management
Imports Microsoft.Win32
Imports System.IO

Public Class Form1

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Clear removes the columns as well as the items, so both columns are added again after
        ' it.
        ListView1.Clear()
        ListView1.View = View.Details
        ListView1.Columns.Add("System Item", 220)
        ListView1.Columns.Add("Value", 440)

        Me.Text = "TellaniaTech SysInfo Tool Version " & System.Windows.Forms.Application.ProductVersion

        ' The form is shown before the slow WMI and registry queries run, so the window is already
        ' on screen while the rows fill in; the message box appears only after every row has been
        ' added.
        Me.Show()
        GetSysInfo()
        MsgBox("Please export the system information using the ""Create Report File"" button and provide it to TellaniaTech. Information in the F1SystemInfo.txt file may be required before support can be given.")
    End Sub

    Public Sub GetSysInfo()
        Dim itmX As ListViewItem
        Dim dblTotalSystemMemory As Double
        Dim strx As String
        Dim objWMIService1 As ManagementObjectSearcher
        Try
            Dim objItem As ManagementObject
            ' Each processor instance that WMI returns adds its own five rows, so a machine with
            ' two sockets lists them twice.
            objWMIService1 = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_Processor")
            For Each objItem In objWMIService1.Get()
                itmX = Me.ListView1.Items.Add("System Name")
                itmX.SubItems.Add(objItem("SystemName"))
                itmX = Me.ListView1.Items.Add("Processor")
                itmX.SubItems.Add(objItem("Name"))
                ' This is a third subitem on the Processor row; only two columns exist, and the
                ' report writes only SubItems(1), so it appears in neither.
                itmX.SubItems.Add("2.6 GHz or Better")
                itmX = Me.ListView1.Items.Add("Number of Cores")
                itmX.SubItems.Add(objItem("NumberOfCores"))
                itmX = Me.ListView1.Items.Add("Number Of Logical Processors")
                itmX.SubItems.Add(objItem("NumberOfLogicalProcessors"))
                itmX = Me.ListView1.Items.Add("Current Clock Speed")
                ' WMI reports CurrentClockSpeed in MHz and the late-bound division yields a
                ' Double, so 2600 becomes "2.6 GHz".
                itmX.SubItems.Add(objItem("CurrentClockSpeed") / 1000 & " GHz")
            Next

            'Get the total size of all physical memory installed
            objWMIService1 = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_PhysicalMemory")
            For Each objItem In objWMIService1.Get()
                ' Capacity is in bytes and "/" gives a Double, so the total keeps parts of a GB;
                ' two 536870912-byte modules give 0.5 + 0.5 = 1 GB.
                dblTotalSystemMemory = dblTotalSystemMemory + objItem("Capacity") / 1024 / 1024 / 1024
            Next

            ' The total starts at zero, so with no memory modules returned this row reads "0 GB".
            itmX = Me.ListView1.Items.Add("System Memory")
            itmX.SubItems.Add(dblTotalSystemMemory & " GB")


            objWMIService1 = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_VideoController")
            For Each objItem In objWMIService1.Get()
                itmX = Me.ListView1.Items.Add("Video Adapter")
                itmX.SubItems.Add(objItem("Name"))
                itmX = Me.ListView1.Items.Add("Video Memory")
                ' AdapterRAM is in bytes; 1073741824 / 1024 / 1024 gives "1024 MB".
                itmX.SubItems.Add(objItem("AdapterRAM") / 1024 / 1024 & " MB")
                itmX = Me.ListView1.Items.Add("Video Driver Version")
                itmX.SubItems.Add(objItem("DriverVersion"))
                itmX = Me.ListView1.Items.Add("Bits Per Pixel")
                itmX.SubItems.Add(objItem("CurrentBitsPerPixel"))
            Next

            objWMIService1 = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_DesktopMonitor")
            ' Monitor rows are numbered from 1 with no space, giving "Monitor1", "Monitor2" and so
            ' on.
            Dim intMonitor As Integer = 1
            For Each objItem In objWMIService1.Get()
                itmX = Me.ListView1.Items.Add("Monitor" & intMonitor.ToString)
                strx = objItem("ScreenWidth")
                Dim stry As String = objItem("ScreenHeight")
                itmX.SubItems.Add(objItem("Name") + " " + strx + " x " + stry)
                intMonitor = intMonitor + 1
            Next

            objWMIService1 = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_SoundDevice")
            For Each objItem In objWMIService1.Get()
                itmX = Me.ListView1.Items.Add("Sound Card")
                itmX.SubItems.Add(objItem("Manufacturer") + "   " + objItem("Description"))
            Next
            Dim strIPs As String
            strIPs = ""

            objWMIService1 = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_NetworkAdapterConfiguration")
            For Each objItem In objWMIService1.Get()
                ' Adapters with no IP binding return Nothing for IPAddress and are skipped. The
                ' other adapters' IPv4 and IPv6 addresses are all joined into one string.
                If Not objItem("IPAddress") Is Nothing Then
                    Dim arrIPAddresses As String() = objItem("IPAddress")
                    For Each strIPAddress As String In arrIPAddresses
                        strIPs = strIPs & strIPAddress & ", "
                    Next
                End If
            Next
            If Not strIPs = "" Then
                strIPs = strIPs.Substring(0, Len(strIPs) - 2)
            Else
                strIPs = "Not Detected"
            End If
            itmX = Me.ListView1.Items.Add("Network IP Address")
            itmX.SubItems.Add(strIPs)

        Catch o As ManagementException
            ' A single ManagementException abandons the rest of the WMI section, so any rows after
            ' the failing query, including the IP row, are missing.
            MessageBox.Show("An error occurred while querying for WMI data: " & o.Message)
        End Try

        'Win version reading
        Try
            itmX = Me.ListView1.Items.Add("Windows Version")
            itmX.SubItems.Add(My.Computer.Info.OSFullName & "   " & My.Computer.Info.OSVersion)

            ' This label row gets its value from the registry block below through itmX, so the two
            ' blocks must stay in this order.
            itmX = Me.ListView1.Items.Add("FSX(Installation)")
        Catch
            itmX = Me.ListView1.Items.Add("Error getting Windows version")
        End Try

        'FSX path reading
        Try
            ' The key is opened read-only from HKEY_LOCAL_MACHINE. If it is absent, OpenSubKey
            ' returns Nothing and the label row above is marked "Not installed".
            Using rkFSX As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft Games\Flight Simulator\10.0", False)
            Dim strFSXPath As String
            Dim fvi As FileVersionInfo
            If (Not (rkFSX) Is Nothing) Then
                strFSXPath = CStr(rkFSX.GetValue("SetupPath", ""))
                ' A missing SetupPath value defaults to "", giving "\FSX.exe". If the stored path
                ' ends in a backslash, CleanUp collapses the doubled separator.
                strFSXPath = CleanUp(strFSXPath & "\FSX.exe")

                If (Not (rkFSX) Is Nothing) Then
                    ' GetVersionInfo throws if the file does not exist; the Catch then adds an
                    ' error row, and the installation row is left without a value.
                    fvi = FileVersionInfo.GetVersionInfo(strFSXPath)
                    ' The build part of the product version selects one of three labels. Any build
                    ' other than the two listed falls to the last label.
                    If fvi.ProductBuildPart = 61637 Then
                        itmX.SubItems.Add("Acceleration")
                    ElseIf fvi.ProductBuildPart = 61472 Then
                        itmX.SubItems.Add("SP2")
                    Else
                        itmX.SubItems.Add("Not SP2 or Acceleration")
                    End If
                    itmX = Me.ListView1.Items.Add("FSX(Path)")
                    itmX.SubItems.Add(strFSXPath)
                End If

                rkFSX.Close()
            Else
                itmX.SubItems.Add("Not installed")
            End If
            End Using

        Catch
            Me.ListView1.Items.Add("Error reading FSX path")
        End Try


        Try
            itmX = Me.ListView1.Items.Add("Prepar3D v3(Installation)")
            ' Unlike the first simulator lookup, this key is read from HKEY_CURRENT_USER, so it
            ' reflects only the user running the tool.
            Using rkP3Dv3 As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Lockheed Martin\Prepar3D v3", False)
            Dim strP3Dv3Path As String
            Dim strVer As String
            Dim fvi As FileVersionInfo
            If (Not (rkP3Dv3) Is Nothing) Then
                strP3Dv3Path = CStr(rkP3Dv3.GetValue("AppPath", ""))
                strP3Dv3Path = CleanUp(strP3Dv3Path & "\Prepar3D.exe")
                If (Not (rkP3Dv3) Is Nothing) Then
                    fvi = FileVersionInfo.GetVersionInfo(strP3Dv3Path)
                    ' Only the major and minor file version parts are shown; for example, 3 and 4
                    ' give "3.4".
                    strVer = fvi.FileMajorPart.ToString & "." & fvi.FileMinorPart.ToString
                    itmX.SubItems.Add(strVer)
                    itmX = Me.ListView1.Items.Add("Prepar3D V3(Path)")
                    itmX.SubItems.Add(strP3Dv3Path)
                End If

                rkP3Dv3.Close()
            Else
                itmX.SubItems.Add("Not installed")
            End If
            End Using
        Catch
            Me.ListView1.Items.Add("Error reading P3D v3 path")
        End Try

        Try
            itmX = Me.ListView1.Items.Add("Prepar3D v4(Installation)")
            ' This repeats the previous block for the v4 key, with the same per-user hive, path
            ' building and version format.
            Using rkP3Dv4 As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Lockheed Martin\Prepar3D v4", False)
            Dim strP3Dv4Path As String
            Dim strVer As String
            Dim fvi As FileVersionInfo
            If (Not (rkP3Dv4) Is Nothing) Then
                strP3Dv4Path = CStr(rkP3Dv4.GetValue("AppPath", ""))
                strP3Dv4Path = CleanUp(strP3Dv4Path & "\Prepar3D.exe")
                If (Not (rkP3Dv4) Is Nothing) Then
                    fvi = FileVersionInfo.GetVersionInfo(strP3Dv4Path)
                    strVer = fvi.FileMajorPart.ToString & "." & fvi.FileMinorPart.ToString
                    itmX.SubItems.Add(strVer)
                    itmX = Me.ListView1.Items.Add("Prepar3D V4(Path)")
                    itmX.SubItems.Add(strP3Dv4Path)
                End If

                rkP3Dv4.Close()
            Else
                itmX.SubItems.Add("Not installed")
            End If
            End Using
        Catch
            Me.ListView1.Items.Add("Error reading P3D v4 path")
        End Try

        Try
            itmX = Me.ListView1.Items.Add("Primary Screen Resolution")
            itmX.SubItems.Add(ScreenResolution())

            itmX = Me.ListView1.Items.Add("System DPI (96 Default)")
            ' DpiX comes from the form's own Graphics, which is disposed at the end of the Using;
            ' 96 is the unscaled value, as the row label says.
            Using g As Graphics = Me.CreateGraphics()
                itmX.SubItems.Add(g.DpiX.ToString())


            End Using
        Catch
            Me.ListView1.Items.Add("Error reading primary moniotor")
        End Try

        Try
            'Product and license reading
            Dim dir As New IO.DirectoryInfo("C:\Tellania Aviation Technologies")
            ' Only subfolders that contain reginfo.cfg are reported. Other subfolders are passed
            ' over and add no rows.
            If dir.Exists = True Then
                For Each subbs As IO.DirectoryInfo In dir.GetDirectories

                    Dim CheckRegFile As String = subbs.FullName & "\reginfo.cfg"
                    If File.Exists(CheckRegFile) = True Then
                        Dim Pathtext As String = subbs.Name & "(Path)"
                        itmX = Me.ListView1.Items.Add(Pathtext)
                        itmX.SubItems.Add(subbs.FullName)

                        Dim Serial As String = subbs.Name & "(Serial)"
                        itmX = Me.ListView1.Items.Add(Serial)

                        Dim swr As New StreamReader(CheckRegFile)
                        ' The first line of reginfo.cfg is skipped and the second line is shown as
                        ' the serial.
                        swr.ReadLine()
                        Dim Licence As String = swr.ReadLine()
                        itmX.SubItems.Add(Licence)
                        swr.Close()
                        If subbs.Name = "G1000 Student" Then
                            Dim checkexist As String = subbs.FullName & "\G1000.exe"
                            If System.IO.File.Exists(checkexist) = True Then
                                ' GetLastWriteTime returns a Date, which is converted to a String
                                ' in the current culture's format.
                                Dim ModDateEXE As String = System.IO.File.GetLastWriteTime(checkexist)
                                Dim ModDateEXEText As String = subbs.Name & "(EXE Modified Date)"
                                itmX = Me.ListView1.Items.Add(ModDateEXEText)
                                itmX.SubItems.Add(ModDateEXE)
                            End If
                            GetSubDirs(subbs.FullName)
                        End If
                        ' Folder names are compared exactly, case included, so each product branch
                        ' runs only for its own folder.
                        If subbs.Name = "G1000 Student Pro" Then
                            Dim checkexist As String = subbs.FullName & "\G1000Pro.exe"
                            If System.IO.File.Exists(checkexist) = True Then
                                Dim ModDateEXE As String = System.IO.File.GetLastWriteTime(checkexist)
                                Dim ModDateEXEText As String = subbs.Name & "(EXE Modified Date)"
                                itmX = Me.ListView1.Items.Add(ModDateEXEText)
                                itmX.SubItems.Add(ModDateEXE)
                            End If
                            GetSubDirs(subbs.FullName)
                        End If

                        If subbs.Name = "Virtual Instructor Station Pro" Then
                            Dim checkexist As String = subbs.FullName & "\VisPro.exe"
                            If System.IO.File.Exists(checkexist) = True Then
                                Dim ModDateEXE As String = System.IO.File.GetLastWriteTime(checkexist)
                                Dim ModDateEXEText As String = subbs.Name & "(EXE Modified Date)"
                                itmX = Me.ListView1.Items.Add(ModDateEXEText)
                                itmX.SubItems.Add(ModDateEXE)
                            End If
                            ' The weather plug-in row has a fixed label because it lies under the
                            ' Plugins subfolder rather than in a product folder of its own.
                            Dim checkexist2 As String = subbs.FullName & "\Plugins\Weather.exe"
                            If System.IO.File.Exists(checkexist2) = True Then
                                Dim ModDateEXE As String = System.IO.File.GetLastWriteTime(checkexist2)
                                Dim ModDateEXEText As String = "Weather Plug-in(EXE Modified Date)"
                                itmX = Me.ListView1.Items.Add(ModDateEXEText)
                                itmX.SubItems.Add(ModDateEXE)
                            End If
                            GetSubDirs(subbs.FullName)
                        End If

                    End If

                Next
            Else
                itmX = Me.ListView1.Items.Add("C:\Tellania Aviation Technologies")
                itmX.SubItems.Add("Does not exist")
            End If
        Catch ex As Exception
            ' Any exception stops the rest of the folder scan; the rows already added stay, and
            ' the exception message becomes this row's value.
            itmX = Me.ListView1.Items.Add("Error reading product paths")
            itmX.SubItems.Add(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the immediate subdirectories of strDir as one space-separated row, with the parent
    ''' path removed from each entry. Any error is swallowed and no row is added.
    ''' </summary>
    Public Sub GetSubDirs(strDir As String)
        Try
            Dim itmX As ListViewItem
            Dim strSubs As String = ""
            Dim dirs As String() = Directory.GetDirectories(strDir)
            For Each dir As String In dirs
                strSubs = strSubs & dir & " "
            Next
            ' Removing the parent path leaves each entry as "\Name": "C:\A\Data" under "C:\A"
            ' becomes "\Data ".
            strSubs = Replace(strSubs, strDir, "")
            itmX = Me.ListView1.Items.Add("Subdirectories")
            itmX.SubItems.Add(strSubs)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the primary screen's full bounds in pixels, such as "1920 x 1080", ignoring any
    ''' other monitors.
    ''' </summary>
    Public Function ScreenResolution() As String

        Dim swidth As Integer = Screen.PrimaryScreen.Bounds.Width
        Dim sHeight As Integer = Screen.PrimaryScreen.Bounds.Height
        ScreenResolution = swidth.ToString() & " x " & sHeight.ToString()

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim SaveFileDialogReport As New SaveFileDialog
        SaveFileDialogReport.Filter = "txt files (*.txt)|*.txt"
        SaveFileDialogReport.FilterIndex = 1
        SaveFileDialogReport.RestoreDirectory = True
        ' The default file name matches the one named in the load-time message.
        SaveFileDialogReport.FileName = "F1SystemInfo.txt"
        SaveFileDialogReport.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        If SaveFileDialogReport.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim fileStream As Stream
            fileStream = SaveFileDialogReport.OpenFile()
            If (Not (fileStream) Is Nothing) Then

                Dim writer As New StreamWriter(fileStream)

                Dim strText As String
                strText = ""

                writer.WriteLine("System Item                                                                     Value")
                writer.WriteLine("-----------                                                                     -----")

                Dim item As ListViewItem

                ' Each row is written as its label padded to 80 characters followed by its value;
                ' "Processor" (9 characters) gets 71 spaces.
                For Each item In ListView1.Items
                    ' Error rows have no SubItems(1): such a row is written with its label alone, and
                    ' the error does not stop the loop.
                    On Error Resume Next
                    Dim size, Limit As Integer
                    Limit = 80
                    size = Len(item.SubItems(0).Text)
                    ' Labels longer than 80 characters are written in full, and the value follows
                    ' them directly with no space.
                    If size > Limit Then size = Limit
                    strText = item.SubItems(0).Text
                    strText = item.SubItems(0).Text & Space(Limit - size) & item.SubItems(1).Text
                    writer.WriteLine(strText)
                Next

                writer.Close()
                fileStream.Close()
                MsgBox("File Written Successfully to: " & SaveFileDialogReport.FileName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes embedded null characters, which registry strings can carry, replaces each "\\" with
    ''' "\", and trims the result: "C:\Sim\" &amp; "\FSX.exe" gives "C:\Sim\FSX.exe".
    ''' </summary>
    Private Function CleanUp(ByVal strText As String) As String
        strText = Replace(strText, vbNullChar, "")
        strText = Replace(strText, "\\", "\")
        CleanUp = Trim(strText)
    End Function

End Class
