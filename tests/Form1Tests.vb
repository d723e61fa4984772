<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit creates a new instance for each test, so the constructor and Dispose wrap every test.
''' Parallel runs are disabled because all tests share the fixed profile path, the desktop backup
''' file and the process-wide current directory.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private Const Profile As String = "C:\mach3\aculite.xml"
    ''' <summary>
    ''' A fresh random temp directory becomes the current directory, so any relative path the form
    ''' uses resolves inside it.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    Private ReadOnly backup As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "backup_" & Path.GetFileName(Profile))
    ''' <summary>
    ''' The user's real desktop backup is read once, before any test touches it, so Dispose can put
    ''' it back, or delete a backup that only the test created.
    ''' </summary>
    Private ReadOnly usersBackup As Byte() = If(File.Exists(backup), File.ReadAllBytes(backup), Nothing)
    Private editor As Form1

    Public Sub New()
        Directory.CreateDirectory(folder)
        Directory.CreateDirectory(Path.GetDirectoryName(backup))
        Environment.CurrentDirectory = folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        editor?.Dispose()
        If usersBackup Is Nothing Then File.Delete(backup) Else File.WriteAllBytes(backup, usersBackup)
        Environment.CurrentDirectory = previousFolder
        ' The earlier current directory is restored first, so the temp folder is no longer current
        ' when it is deleted with all its contents.
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Builds a three-input profile in which only input 1's pin varies. Input 2 is inactive. For
    ''' example, ProfileXml(10) gives input 1 port 1 pin 10 and input 3 port 2 pin 12.
    ''' </summary>
    Private Shared Function ProfileXml(pin1 As Integer) As String
        Return "<profile><Input1Active>1</Input1Active><Input1Port>1</Input1Port><Input1Pin>" & pin1 & "</Input1Pin>" &
            "<Input2Active>0</Input2Active><Input2Port>1</Input2Port><Input2Pin>11</Input2Pin>" &
            "<Input3Active>1</Input3Active><Input3Port>2</Input3Port><Input3Pin>12</Input3Pin></profile>"
    End Function

    Private Sub OpenEditor()
        editor = New Form1()
        ' Show is wrapped because opening the form may raise message boxes that would otherwise
        ' block the test.
        ClosingMessageBoxes(AddressOf editor.Show)
    End Sub

    Private Sub Click(text As String)
        ' Single throws unless there is exactly one panel holding exactly one button with that
        ' text, so a changed layout fails the test.
        Dim button = editor.Controls.OfType(Of Panel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = text)
        ClosingMessageBoxes(AddressOf button.PerformClick)
    End Sub

    ' Runs the action while a timer closes every message box that it opens.
    Private Sub ClosingMessageBoxes(action As Action)
        ' Tick is handled on the UI thread, which keeps pumping messages while a modal box from
        ' action is open, so the timer fires even though action() has not returned.
        Using closer As New Timer() With {.Interval = 50}
            AddHandler closer.Tick, Sub()
                                        ' ToList takes a snapshot, because closing forms changes
                                        ' OpenForms while it is being looped over.
                                        For Each shown In Application.OpenForms.OfType(Of Form)().Where(Function(f) f IsNot editor).ToList()
                                            shown.Close()
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
    End Sub

    Private Function Box(name As String) As TextBox
        ' Find searches nested controls. SingleOrDefault returns Nothing when no control has that
        ' name, which the tests use to assert that a row is absent.
        Return DirectCast(editor.Controls.Find(name, True).SingleOrDefault(), TextBox)
    End Function

    <Fact>
    Public Sub OpensTheEditorOnAProfile()
        File.WriteAllText(Profile, ProfileXml(10))
        OpenEditor()
        Assert.Equal("1", Box("Port_1").Text)
        Assert.True(Box("Port_1").ReadOnly)
        Assert.Equal("10", Box("Pin_1").Text)
        Assert.Equal("2", Box("Port_3").Text)
        Assert.True(Box("Port_3").ReadOnly)
        Assert.Equal("12", Box("Pin_3").Text)
        ' Input 2 is inactive, so no row is shown for it.
        Assert.Null(Box("Port_2"))
        Assert.Null(Box("Pin_2"))
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("<profile><Input1Active>1</Input1Active>")>
    Public Sub ClosesWithoutRowsWhenNoProfileCanBeRead(content As String)
        ' Nothing leaves the profile unwritten. The other case is XML cut off before its closing
        ' tag.
        If content IsNot Nothing Then File.WriteAllText(Profile, content)
        OpenEditor()
        Assert.True(editor.IsDisposed)
        Assert.Null(Box("Pin_1"))
    End Sub

    <Fact>
    Public Sub RefusesToOpenWhileMach3Runs()
        File.WriteAllText(Profile, ProfileXml(10))
        Dim stub As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/mach3")) With {.UseShellExecute = False}
        Using mach3 = Process.Start(stub)
            Try
                ' Waits up to 5000 ms for a process named mach3 to appear, so the form sees it
                ' running when it opens.
                Assert.True(Threading.SpinWait.SpinUntil(Function() Process.GetProcessesByName("mach3").Length > 0, 5000))
                OpenEditor()
            Finally
                ' Kill sits in Finally so the stub process does not outlive a failing assertion.
                mach3.Kill()
            End Try
        End Using
        Assert.True(editor.IsDisposed)
        Assert.Null(Box("Pin_1"))
    End Sub

    <Fact>
    Public Sub ListsWaterjetInputsWhenThereIsNoAculiteProfile()
        File.WriteAllText("C:\mach3\waterjet.xml", ProfileXml(10))
        OpenEditor()
        Assert.Equal("10", Box("Pin_1").Text)
        Assert.Equal("12", Box("Pin_3").Text)
    End Sub

    <Fact>
    Public Sub BackupCopiesTheProfileToTheDesktop()
        File.WriteAllText(Profile, ProfileXml(10))
        OpenEditor()
        Click("Backup XML")
        Assert.Equal(File.ReadAllText(Profile), File.ReadAllText(backup))
    End Sub

    <Fact>
    Public Sub RestoreCopiesTheDesktopBackupOverTheProfile()
        File.WriteAllText(Profile, ProfileXml(10))
        ' With no backup present, the first Restore must leave the profile as it is.
        File.Delete(backup)
        OpenEditor()
        Click("Restore XML")
        Assert.Equal(ProfileXml(10), File.ReadAllText(Profile))

        File.WriteAllText(backup, ProfileXml(20))
        Click("Restore XML")
        Assert.Equal(ProfileXml(20), File.ReadAllText(Profile))
        ' Restoring also reloads the rows, so the pin from the backup shows in the form.
        Assert.Equal("20", Box("Pin_1").Text)
    End Sub

    <Fact>
    Public Sub SaveWritesWholeNumberPinsBehindThePassword()
        File.WriteAllText(Profile, ProfileXml(10))
        OpenEditor()
        Box("Pin_1").Text = "20"
        ' "1.5" is not a whole number. The later asserts show Input3Pin stays 12 while Input1Pin
        ' becomes 20.
        Box("Pin_3").Text = "1.5"
        Assert.True(Box("PasswordTextBox").Top >= Box("Pin_3").Bottom)
        Box("PasswordTextBox").Text = "wrong"
        Click("Save Changes")
        ' A wrong password leaves the file byte-for-byte unchanged.
        Assert.Equal(ProfileXml(10), File.ReadAllText(Profile))

        Box("PasswordTextBox").Text = "7410"
        Click("Save Changes")
        Dim saved = File.ReadAllText(Profile)
        Assert.Contains("<Input1Pin>20</Input1Pin>", saved)
        Assert.Contains("<Input3Pin>12</Input3Pin>", saved)
        ' The inactive input keeps its values in the saved file even though it has no row.
        Assert.Contains("<Input2Active>0</Input2Active>", saved)
        Assert.Contains("<Input2Pin>11</Input2Pin>", saved)
    End Sub
End Class
