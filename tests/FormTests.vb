Imports Microsoft.Win32

''' <summary>
''' Drives frmWMUtil1 as the program runs it, on message stores made in a temporary folder. The
''' Store Root value that a test sets is put back afterwards.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' The registry key that holds "Store Root". CreateSubKey opens the key or creates it, so
    ''' reading the value also works on a profile that has never had the key.
    ''' </summary>
    Const SubKey As String = "Software\Microsoft\Windows Mail"
    ''' <summary>
    ''' Read once for each test instance, before the constructor body changes the value. It is
    ''' Nothing when the value is absent, and then Dispose deletes the value instead of writing one.
    ''' </summary>
    ReadOnly OldRoot As Object = Registry.CurrentUser.CreateSubKey(SubKey).GetValue("Store Root")
    ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Joined with a backslash, the form the load test expects to find in txtDBFile.
    ''' </summary>
    ReadOnly DB As String = Root & "\WindowsMail.MSMessageStore"
    Dim Form As frmWMUtil1

    Public Sub New()
        ' Of the six .eml and .nws files, two are empty, which gives the "6 total files" and "2
        ' zero byte files" the statistics tests expect. note.txt is empty too but is not counted.
        MakeFile("WindowsMail.MSMessageStore", "db")
        MakeFile("Local Folders/Outbox/a.eml", "stuck")
        MakeFile("Local Folders/Outbox/b.eml", "stuck")
        MakeFile("Local Folders/Inbox/c.eml", "kept")
        MakeFile("Local Folders/Inbox/empty.eml", "")
        MakeFile("News/n.nws", "news")
        MakeFile("News/empty.nws", "")
        MakeFile("note.txt", "")
        SetStoreRoot(Root)
    End Sub

    ''' <summary>
    ''' The form is disposed before the folder is deleted, and Store Root is put back even when a
    ''' test has changed it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        SetStoreRoot(OldRoot)
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' The name may use forward slashes. CreateDirectory makes each missing parent folder and does
    ''' nothing for folders that already exist.
    ''' </summary>
    Private Sub MakeFile(ByVal name As String, ByVal text As String)
        Dim filename As String = Path.Combine(Root, name)
        Directory.CreateDirectory(Path.GetDirectoryName(filename))
        File.WriteAllText(filename, text)
    End Sub

    Private Function Exists(ByVal name As String) As Boolean
        Return File.Exists(Path.Combine(Root, name))
    End Function

    Private Shared Sub SetStoreRoot(ByVal value As Object)
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(SubKey)
        If value Is Nothing Then
            ' Passing False means no exception is thrown when the value is already absent.
            key.DeleteValue("Store Root", False)
        Else
            key.SetValue("Store Root", value)
        End If
        key.Close()
    End Sub

    ''' <summary>
    ''' Any earlier form is disposed first, so the Click timer sees only one test form among the
    ''' open forms.
    ''' </summary>
    Private Function Open() As frmWMUtil1
        If Form IsNot Nothing Then Form.Dispose()
        Form = New frmWMUtil1()
        ' Show runs the form's Load handler, so tests can read controls as soon as Open returns.
        Form.Show()
        Return Form
    End Function

    Private Shared Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
        ' Flattens the control tree depth-first, each control followed by its descendants, so
        ' controls nested inside containers are found.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>
    ''' Clicks a button of the open form and returns the texts of the message boxes it shows, each
    ''' closed as it opens. A file dialog that it opens is answered with PickFile.
    ''' </summary>
    Private Function Click(ByVal button As Button, Optional ByVal PickFile As String = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread. The modal loop of a message box or dialog
        ' keeps dispatching those ticks while PerformClick waits, so the handler can close boxes
        ' that would otherwise block.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' ToList takes a snapshot because Close removes forms from OpenForms while the
                ' loop runs.
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If box.GetType().Name = "MessageBoxForm" Then
                        ' The message text is read from a private field through reflection.
                        texts.Add(CStr(box.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic Or
                                       System.Reflection.BindingFlags.Instance).GetValue(box)))
                        box.Close()
                    ElseIf box IsNot Form AndAlso PickFile IsNot Nothing Then
                        Controls(box).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = PickFile
                        Controls(box).OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                    End If
                Next
            End Sub
        timer.Start()
        button.PerformClick()
        ' The ticks run only while PerformClick is pumping messages, so disposing the timer here
        ' stops it from touching later forms.
        timer.Dispose()
        Return texts
    End Function

    ''' <summary>Puts a recording esentutl first on PATH; returns the file that gets its arguments.</summary>
    Private Function RecordEsentutl() As String
        Dim bin As String = Path.Combine(Root, "bin")
        Directory.CreateDirectory(bin)
        ' The script writes all its arguments, joined by spaces, to args.tmp and then renames that
        ' file, so a reader never sees a half-written args file.
        File.WriteAllText(Path.Combine(bin, "esentutl"), "#!/bin/sh" & vbLf & "printf '%s\n' ""$*"" > " & bin & "/args.tmp && mv " & bin & "/args.tmp " & bin & "/args" & vbLf)
        Process.Start("chmod", "+x " & bin & "/esentutl").WaitForExit()
        ' Putting this folder first on PATH makes child processes started later find this esentutl
        ' first.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        Return Path.Combine(bin, "args")
    End Function

    ''' <summary>
    ''' Polls up to 100 times at 100 ms, about ten seconds, because esentutl may write its file
    ''' after the click returns. Returns Nothing if the file never appears. TrimEnd drops the
    ''' newline that printf adds.
    ''' </summary>
    Private Shared Function Arguments(ByVal args As String) As String
        For i As Integer = 1 To 100
            If File.Exists(args) Then Return File.ReadAllText(args).TrimEnd()
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Private Shared Function Stamp(ByVal t As Date) As String
        ' Fields are not padded with zeros, and hour, minute and second are written together, so
        ' 9:05:07 becomes "957".
        Return t.Year & "_" & t.Month & "_" & t.Day & "_" & t.Hour & t.Minute & t.Second
    End Function

    <Fact>
    Public Sub LoadShowsTheStoreFileFromStoreRoot()
        ' Three cases: an environment variable that must be expanded, a trailing separator that
        ' must not be doubled, and no value at all, which must leave the box empty.
        Environment.SetEnvironmentVariable("WMUTIL_TEST_STORE", Root)
        SetStoreRoot("%WMUTIL_TEST_STORE%")
        Assert.Equal(DB, Open().txtDBFile.Text)
        SetStoreRoot(Root & "\")
        Assert.Equal(DB, Open().txtDBFile.Text)
        SetStoreRoot(Nothing)
        Assert.Equal("", Open().txtDBFile.Text)
    End Sub

    <Fact>
    Public Sub DatabaseButtonsAreOffWhileWindowsMailRuns()
        Dim WinMail As String = Path.Combine(Root, "WinMail")
        ' A copy of sleep named WinMail stands for a running mail program for 60 seconds.
        File.Copy("/bin/sleep", WinMail)
        Process.Start("chmod", "+x " & WinMail).WaitForExit()
        Dim running As Process = Process.Start(WinMail, "60")
        Try
            Open()
            Assert.Equal("Close Windows Mail to enable", Form.GBUtils.Text)
            Assert.False(Form.btnCompact.Enabled Or Form.btnRepair.Enabled Or Form.btnXOut.Enabled)
        Finally
            ' The process is killed in Finally so a failed assertion does not leave it running.
            ' The wait makes sure it has exited before the second Open.
            running.Kill()
            running.WaitForExit()
        End Try
        Open()
        Assert.Equal("Database Utilities", Form.GBUtils.Text)
        Assert.True(Form.btnCompact.Enabled And Form.btnRepair.Enabled And Form.btnXOut.Enabled)
    End Sub

    <Fact>
    Public Sub FileStatisticsCountsMessageFilesAndDeletesNothing()
        Open()
        Assert.Equal({"6 total files" & vbCrLf & "2 zero byte files"}, Click(Form.btnFileStats))
        Assert.True(Exists("Local Folders/Inbox/empty.eml") And Exists("News/empty.nws"))
    End Sub

    <Fact>
    Public Sub CleanBlankFilesDeletesOnlyEmptyMessageFiles()
        Open()
        ' The counts are shown first, then the number of files deleted.
        Assert.Equal({"6 total files" & vbCrLf & "2 zero byte files", "2 Cleaned"}, Click(Form.btnZeroes))
        Assert.False(Exists("Local Folders/Inbox/empty.eml") Or Exists("News/empty.nws"))
        Assert.True(Exists("Local Folders/Inbox/c.eml") And Exists("News/n.nws") And Exists("note.txt"))
    End Sub

    <Fact>
    Public Sub ChangePutsThePickedFileInTheDatabaseBox()
        MakeFile("Other.MSMessageStore", "db")
        Open()
        Click(Form.btnDBFile, Path.Combine(Root, "Other.MSMessageStore"))
        Assert.Equal(Path.Combine(Root, "Other.MSMessageStore"), Form.txtDBFile.Text)
    End Sub

    <Fact>
    Public Sub ClearOutboxRemovesOnlyTheOutboxMessages()
        Open()
        Assert.Equal({"2 Stuck messages removed."}, Click(Form.btnXOut))
        Assert.False(Exists("Local Folders/Outbox/a.eml") Or Exists("Local Folders/Outbox/b.eml"))
        Assert.True(Exists("Local Folders/Inbox/c.eml") And Exists("Local Folders/Inbox/empty.eml"))
        ' A store folder named in a non-Latin script
        MakeFile("Почта/WindowsMail.MSMessageStore", "db")
        MakeFile("Почта/Local Folders/Outbox/d.eml", "stuck")
        ' There is no trailing separator here, unlike the form of the value tested in the load
        ' test.
        SetStoreRoot(Root & "\Почта")
        Open()
        Assert.Equal({"1 Stuck messages removed."}, Click(Form.btnXOut))
        Assert.False(Exists("Почта/Local Folders/Outbox/d.eml"))
    End Sub

    <Fact>
    Public Sub ClearOutboxRemovesNothingWithoutTheDatabase()
        File.Delete(Path.Combine(Root, "WindowsMail.MSMessageStore"))
        Open()
        Dim texts As List(Of String) = Click(Form.btnXOut)
        ' Any negative number is accepted because XOut reports the HResult of the failed open
        ' instead of a count.
        Assert.Matches("^There was an error initializing the database\. -\d+\r\n\r\nAction terminated\.$", Assert.Single(texts))
        Assert.True(Exists("Local Folders/Outbox/a.eml") And Exists("Local Folders/Outbox/b.eml"))
    End Sub

    <Fact>
    Public Sub ClearOutboxNeedsStoreRoot()
        SetStoreRoot(Nothing)
        Open()
        Assert.Equal({"Invalid Database Name"}, Click(Form.btnXOut))
    End Sub

    <Fact>
    Public Sub CompactHandsEsentutlTheStoreFileAndATimestampedBackup()
        Dim args As String = RecordEsentutl()
        Open()
        Dim before As Date = Now
        Assert.Empty(Click(Form.btnCompact))
        Dim after As Date = Now
        ' Stamps taken before and after the click cover a second boundary crossed during it.
        Assert.Contains(Arguments(args), {Stamp(before), Stamp(after)}.Select(Function(s) "/d " & DB & " /b " & DB & "." & s))
    End Sub

    <Fact>
    Public Sub RepairHandsEsentutlTheStoreFile()
        Dim args As String = RecordEsentutl()
        Open()
        Assert.Empty(Click(Form.btnRepair))
        Assert.Equal("/p " & DB & " /g", Arguments(args))
    End Sub

    <Fact>
    Public Sub CompactOfAMissingFileStartsNothing()
        Dim args As String = RecordEsentutl()
        Open()
        ' Set after Load, so the form works on a file that does not exist.
        Form.txtDBFile.Text = Root & "\Missing.MSMessageStore"
        Dim texts As List(Of String) = Click(Form.btnCompact)
        Assert.Contains("does not exist!", Assert.Single(texts))
        ' One second gives a wrongly started esentutl time to write its file, so the absence of
        ' args shows that nothing was started.
        Threading.Thread.Sleep(1000)
        Assert.False(File.Exists(args))
    End Sub
End Class
