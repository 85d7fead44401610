' Each test runs Form1 as the program joins it, in a folder of its own that is the current
' directory, with a WMI repository of its own; a timer answers the modal windows.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The tests create this FSX key under LocalMachine, and Dispose deletes it after each test.
    ''' </summary>
    Private Const FsxKey As String = "SOFTWARE\Microsoft\Microsoft Games\Flight Simulator\10.0"
    ''' <summary>
    ''' The Prepar3D v4 key lives under CurrentUser, unlike the FSX key.
    ''' </summary>
    Private Const P3Dv4Key As String = "SOFTWARE\Lockheed Martin\Prepar3D v4"
    ''' <summary>
    ''' The tests create this rooted folder, so Path.Combine calls that include it resolve under it.
    ''' </summary>
    Private Const ProductsFolder As String = "C:\Tellania Aviation Technologies"
    ''' <summary>
    ''' Each test instance gets a fresh random folder, so repositories, reports and made exes never
    ''' collide between tests.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Field initializers run before the constructor body, so this captures the directory from
    ''' before the constructor switches it to folder.
    ''' </summary>
    Private ReadOnly startFolder As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Each test drives a new Form1, mostly through GetSysInfo without showing it; the field keeps
    ''' it for Dispose.
    ''' </summary>
    Private ReadOnly form As New F1SystemInfo.Form1
    ''' <summary>
    ''' Answering appends the text of each message box it closes, in order, so tests can assert on
    ''' the prompt, errors and the save confirmation.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)

    Public Sub New()
        ' The folder must exist before it can become the current directory.
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        ' With no lines the repository is empty, so every WMI query returns an empty collection
        ' instead of throwing.
        SetRepository()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' Passing False makes deletion quiet when a test never created the key.
        Registry.LocalMachine.DeleteSubKeyTree(FsxKey, False)
        Registry.CurrentUser.DeleteSubKeyTree(P3Dv4Key, False)
        ' The current directory is moved back first, since Windows will not delete a folder that
        ' is a process's current directory.
        Environment.CurrentDirectory = startFolder
        Directory.Delete(folder, True)
    End Sub

    Private Sub SetRepository(ParamArray lines As String())
        ' The relative name lands in folder because folder is the current directory.
        File.WriteAllLines("repository.txt", lines)
        ' An absolute path keeps the repository findable even if the current directory changes
        ' later.
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", Path.Combine(folder, "repository.txt"))
    End Sub

    ' Runs action while a timer answers each modal window: a message box is closed and its text
    ' kept in messages; the save dialog is given saveAs and accepted.
    Private Sub Answering(action As Action, Optional saveAs As String = Nothing)
        ' A Forms timer ticks on the UI thread and keeps firing inside a modal window's message
        ' loop, so it can answer windows that block action; Using stops it once action returns.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' The forms are copied to a list first, because closing a form removes it from
                    ' OpenForms during the loop.
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                        ' Any open form with a non-public instance field named msgbox_text is
                        ' treated as a message box.
                        Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If text IsNot Nothing Then
                            messages.Add(text.GetValue(f))
                            f.Close()
                        ElseIf TypeOf f IsNot F1SystemInfo.Form1 Then
                            FindByText(f, "F1SystemInfo.txt").Text = saveAs
                            f.AcceptButton.PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
    End Sub

    Private Shared Function FindByText(parent As Control, text As String) As Control
        For Each child As Control In parent.Controls
            ' The search is depth-first, so the first matching descendant in control order wins;
            ' Nothing means no match anywhere below parent.
            Dim found As Control = If(child.Text = text, child, FindByText(child, text))
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ' Writes an exe whose file and product version are version under fileName, such as
    ' "C:\FSX\FSX.exe", a plain file name here.
    Private Sub MakeExe(fileName As String, version As String)
        Dim name As New AssemblyName("Made") With {.Version = New Version(version)}
        ' The assembly is saved into folder, which is also the current directory, so the relative
        ' names in Save and File.Move refer to the same file.
        Dim made As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, folder)
        ' The informational version attribute supplies the product version, and the AssemblyName
        ' version supplies the file version.
        made.SetCustomAttribute(New CustomAttributeBuilder(GetType(AssemblyInformationalVersionAttribute).GetConstructor({GetType(String)}), {version}))
        ' Saving needs a module, and giving it the file name made.exe keeps the module in the same
        ' file as the manifest.
        made.DefineDynamicModule("Made", "made.exe")
        ' This builds the Win32 version resource from the assembly's name and attributes, which is
        ' what a file version reader sees.
        made.DefineVersionInfoResource()
        made.Save("made.exe")
        File.Move("made.exe", fileName)
    End Sub

    Private Function Rows() As ListView.ListViewItemCollection
        Return CType(form.Controls("ListView1"), ListView).Items
    End Function

    ' The values of the rows with this label; "" for a row without one.
    Private Function Values(label As String) As String()
        ' Labels such as Subdirectories can repeat, so every matching row is returned in list
        ' order.
        Return Rows().Cast(Of ListViewItem).Where(Function(row) row.Text = label).
            Select(Function(row) If(row.SubItems.Count > 1, row.SubItems(1).Text, "")).ToArray()
    End Function

    Private Function Value(label As String) As String
        ' When no row has the label this gives Nothing, which lets a test assert that a row is
        ' absent.
        Return Values(label).FirstOrDefault()
    End Function

    <Fact>
    Public Sub ProgramStartsWithTheListThenThePromptAndEndsOnClose()
        Dim program As F1SystemInfo.Form1 = Nothing
        Dim columns, labels As String()
        ' Closing waits for the shown form and at least one answered message, which is the prompt,
        ' before reading the list; the 300 ms interval only spaces its checks.
        Using closer As New Timer With {.Interval = 300}
            AddHandler closer.Tick,
                Sub()
                    Dim shown As F1SystemInfo.Form1 = Application.OpenForms.OfType(Of F1SystemInfo.Form1).FirstOrDefault()
                    If shown Is Nothing OrElse messages.Count = 0 Then Return
                    program = shown
                    Dim list As ListView = CType(program.Controls("ListView1"), ListView)
                    columns = list.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray()
                    labels = list.Items.Cast(Of ListViewItem).Select(Function(row) row.Text).ToArray()
                    CType(program.Controls("Button1"), Button).PerformClick()
                End Sub
            closer.Start()
            ' Invoking the entry point blocks until the program's message loop ends, so the closer
            ' timer and Answering do all the work meanwhile.
            Answering(Sub() GetType(F1SystemInfo.Form1).Assembly.EntryPoint.Invoke(Nothing, {New String() {}}))
        End Using
        ' The test expects Button1 to close and dispose the program window.
        Assert.True(program.IsDisposed)
        Assert.StartsWith("TellaniaTech SysInfo Tool Version ", program.Text)
        Assert.Equal({"System Item", "Value"}, columns)
        Assert.Contains("Windows Version", labels)
        Assert.StartsWith("Please export the system information", Assert.Single(messages))
    End Sub

    <Fact>
    Public Sub HardwareRowsComeFromWmi()
        ' Worked values: 3400 MHz should show as 3.4 GHz, and two modules of 4294967296 bytes add
        ' up to 8589934592 bytes, or 8 GB. Adapter addresses are joined across adapters, and the
        ' middle adapter has no IPAddress.
        SetRepository("[Win32_Processor]", "SystemName=PC", "Name=CPU", "NumberOfCores=4", "NumberOfLogicalProcessors=8", "CurrentClockSpeed=3400",
                      "[Win32_PhysicalMemory]", "Capacity=4294967296", "[Win32_PhysicalMemory]", "Capacity=4294967296",
                      "[Win32_DesktopMonitor]", "Name=Wide", "ScreenWidth=1920", "ScreenHeight=1080",
                      "[Win32_DesktopMonitor]", "Name=Square", "ScreenWidth=1280", "ScreenHeight=1024",
                      "[Win32_NetworkAdapterConfiguration]", "IPAddress={10.0.0.5, fe80::1}",
                      "[Win32_NetworkAdapterConfiguration]",
                      "[Win32_NetworkAdapterConfiguration]", "IPAddress={10.0.0.6}")
        form.GetSysInfo()
        Assert.Equal("3.4 GHz", Value("Current Clock Speed"))
        Assert.Equal("8 GB", Value("System Memory"))
        Assert.Equal("Wide 1920 x 1080", Value("Monitor1"))
        Assert.Equal("Square 1280 x 1024", Value("Monitor2"))
        Assert.Equal("10.0.0.5, fe80::1, 10.0.0.6", Value("Network IP Address"))
    End Sub

    <Fact>
    Public Sub WmiErrorIsShownAndTheLaterRowsStay()
        ' Removing the variable makes the WMI searcher throw, so the message box text comes from
        ' the error path.
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", Nothing)
        Answering(AddressOf form.GetSysInfo)
        Assert.StartsWith("An error occurred while querying for WMI data: ", Assert.Single(messages))
        Assert.Equal("Windows Version", Rows()(0).Text)
    End Sub

    <Fact>
    Public Sub WindowsVersionRowHoldsTheOsName()
        form.GetSysInfo()
        Dim info As New Devices.ComputerInfo
        ' The expected value is the OS name and version separated by three spaces.
        Assert.Equal(info.OSFullName & "   " & info.OSVersion, Value("Windows Version"))
    End Sub

    <Theory>
    <InlineData("10.0.61637.0", "Acceleration")>
    <InlineData("10.0.61472.0", "SP2")>
    <InlineData("10.0.60905.0", "Not SP2 or Acceleration")>
    Public Sub FsxBuildGivesTheInstallation(version As String, installation As String)
        ' The trailing backslash on SetupPath lets the exe path in the row read C:\FSX\FSX.exe.
        Registry.LocalMachine.CreateSubKey(FsxKey).SetValue("SetupPath", "C:\FSX\")
        MakeExe("C:\FSX\FSX.exe", version)
        form.GetSysInfo()
        Assert.Equal(installation, Value("FSX(Installation)"))
        Assert.Equal("C:\FSX\FSX.exe", Value("FSX(Path)"))
    End Sub

    <Fact>
    Public Sub FsxNotInstalledOrItsExeMissing()
        form.GetSysInfo()
        Assert.Equal("Not installed", Value("FSX(Installation)"))
        ' Rows are cleared because Value returns the first match, which would otherwise come from
        ' the first run.
        Rows().Clear()
        Registry.LocalMachine.CreateSubKey(FsxKey).SetValue("SetupPath", "C:\FSX\")
        form.GetSysInfo()
        ' With the key present but no exe, the installation row and the error row both have a
        ' label and no value.
        Assert.Equal("", Value("FSX(Installation)"))
        Assert.Equal("", Value("Error reading FSX path"))
    End Sub

    <Fact>
    Public Sub Prepar3DVersionComesFromItsExe()
        Registry.CurrentUser.CreateSubKey(P3Dv4Key).SetValue("AppPath", "C:\P3D\")
        MakeExe("C:\P3D\Prepar3D.exe", "4.5.14.34698")
        form.GetSysInfo()
        ' The installation value keeps only the first two parts of 4.5.14.34698.
        Assert.Equal("4.5", Value("Prepar3D v4(Installation)"))
        Assert.Equal("C:\P3D\Prepar3D.exe", Value("Prepar3D V4(Path)"))
        ' The v3 row still appears, as Not installed, when only v4 is registered.
        Assert.Equal("Not installed", Value("Prepar3D v3(Installation)"))
    End Sub

    <Fact>
    Public Sub ScreenRowsGiveResolutionAndDpi()
        form.GetSysInfo()
        Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds
        Assert.Equal(bounds.Width & " x " & bounds.Height, Value("Primary Screen Resolution"))
        Using g As Graphics = form.CreateGraphics()
            Assert.Equal(g.DpiX.ToString(), Value("System DPI (96 Default)"))
        End Using
    End Sub

    <Fact>
    Public Sub ProductFoldersGiveTheirLicenceRows()
        form.GetSysInfo()
        ' When the products folder is missing, a row labelled with the folder path says so.
        Assert.Equal("Does not exist", Value(ProductsFolder))
        Rows().Clear()
        Dim student As String = Path.Combine(folder, ProductsFolder, "G1000 Student")
        Directory.CreateDirectory(Path.Combine(student, "Data"))
        Directory.CreateDirectory(Path.Combine(student, "Logs"))
        ' The second line of reginfo.cfg is the serial the rows should show.
        File.WriteAllLines(student & "\reginfo.cfg", {"Registered", "G1000-SERIAL"})
        File.WriteAllText(student & "\G1000.exe", "")
        Dim station As String = Path.Combine(ProductsFolder, "Virtual Instructor Station Pro")
        Directory.CreateDirectory(station)
        File.WriteAllLines(station & "\reginfo.cfg", {"Registered", "VIS-SERIAL"})
        File.WriteAllText(station & "\Plugins\Weather.exe", "")
        Directory.CreateDirectory(Path.Combine(ProductsFolder, "Unregistered"))
        form.GetSysInfo()
        Assert.Equal(student, Value("G1000 Student(Path)"))
        Assert.Equal("G1000-SERIAL", Value("G1000 Student(Serial)"))
        Assert.Equal(CStr(File.GetLastWriteTime(student & "\G1000.exe")), Value("G1000 Student(EXE Modified Date)"))
        ' The subdirectory order is not fixed, so either order is accepted.
        Assert.Contains(Values("Subdirectories"), Function(s) s = "/Data /Logs " OrElse s = "/Logs /Data ")
        Assert.Equal("VIS-SERIAL", Value("Virtual Instructor Station Pro(Serial)"))
        Assert.Equal(CStr(File.GetLastWriteTime(station & "\Plugins\Weather.exe")), Value("Weather Plug-in(EXE Modified Date)"))
        ' A folder with no reginfo.cfg gives no Path row.
        Assert.Null(Value("Unregistered(Path)"))
    End Sub

    <Fact>
    Public Sub ReportFileHoldsEachRowPaddedToColumn80()
        ' AppPath points at a folder with no Prepar3D.exe, so the report is checked with that case
        ' among its rows.
        Registry.CurrentUser.CreateSubKey(P3Dv4Key).SetValue("AppPath", "C:\Missing\")
        Answering(AddressOf form.Show)
        Dim report As String = Path.Combine(folder, "report.txt")
        ' The timer types the report path into the save dialog and accepts it, so Button2 writes
        ' there instead of to the default file name.
        Answering(AddressOf CType(form.Controls("Button2"), Button).PerformClick, report)
        Dim lines As String() = File.ReadAllLines(report)
        ' The file holds a header line, one more line, and then one line per row, so row i is line
        ' i + 2.
        Assert.Equal(Rows().Count + 2, lines.Length)
        Assert.Equal("System Item".PadRight(80) & "Value", lines(0))
        For i As Integer = 0 To Rows().Count - 1
            ' An error row has no value, and its label stands alone.
            Dim row As ListViewItem = Rows()(i)
            Assert.Equal(If(row.SubItems.Count > 1, row.Text.PadRight(80) & row.SubItems(1).Text, row.Text), lines(i + 2))
        Next
        Assert.Equal("File Written Successfully to: " & report, messages.Last())
    End Sub

End Class
