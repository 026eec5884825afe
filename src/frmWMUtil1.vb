' Provides a Windows Mail store maintenance form. On load it reads the store folder from the
' current user's registry, then a timer keeps polling for a running WinMail process and disables
' the database buttons while one exists. Compact and repair build esentutl command lines from the
' path in the text box and launch them through Shell. The statistics and zero-byte cleaning
' buttons share the recursive walk GetSubDirs, which reads the CleanFiles flag and updates the
' counter fields, so each caller resets them first. Stuck-message removal copies the store path
' and folder into unmanaged ANSI buffers for MWMUtil1.XOut, which reports back through
' XOutCallBackProcedure.
Imports Microsoft.Win32
Imports System.IO
Imports System.Runtime.InteropServices

Public Class frmWMUtil1
    ''' <summary>
    ''' Refilled on every Check4WM call; its length alone decides whether the database buttons are
    ''' enabled.
    ''' </summary>
    Dim WMProcess() As Process
    ''' <summary>
    ''' Full store file path built by LoadDBLoc, or empty when the registry value is absent;
    ''' btnXOut_Click uses this field, not the text box.
    ''' </summary>
    Dim DBPath As String
    ''' <summary>
    ''' Store folder, always ending in a backslash when not empty; it is the root for both directory
    ''' walks and the file dialog's starting folder.
    ''' </summary>
    Dim DBDir As String
    Dim Quote As String = ControlChars.Quote
    ''' <summary>
    ''' Counters and the delete flag are shared state between the button handlers and GetSubDirs,
    ''' which only ever adds to the counters.
    ''' </summary>
    Dim NumZBytes As Integer = 0
    Dim NumTotFiles As Integer = 0
    Dim NumCleaned As Integer = 0
    Dim CleanFiles As Boolean = False
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub frmWMUtil1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Checking once before the timer starts sets the buttons correctly without waiting for the
        ' first tick.
        Check4WM()
        LoadDBLoc()
        Timer1.Enabled = True
    End Sub
    Private Sub Check4WM()
        ReDim WMProcess(-1)
        WMProcess = Process.GetProcessesByName("WinMail")
        ' UBound of an empty array is -1, so this branch means at least one WinMail process is
        ' running.
        If UBound(WMProcess) >= 0 Then
            btnCompact.Enabled = False
            btnRepair.Enabled = False
            btnXOut.Enabled = False
            GBUtils.Text = "Close Windows Mail to enable"
        Else
            btnCompact.Enabled = True
            btnRepair.Enabled = True
            btnXOut.Enabled = True
            GBUtils.Text = "Database Utilities"
        End If
    End Sub
    Private Sub LoadDBLoc()
        Dim SubKey As String = ""
        Dim WinMailKey As RegistryKey
        DBPath = ""
        DBDir = ""
        SubKey = "Software\microsoft\Windows Mail"
        ' OpenSubKey returns Nothing when the key is missing, which leaves both paths empty.
        WinMailKey = Registry.CurrentUser.OpenSubKey(SubKey)
        If Not IsNothing(WinMailKey) Then
            ' A missing value gives Nothing, and the VB comparison below treats Nothing as equal
            ' to "", so no path is built.
            DBPath = CType(WinMailKey.GetValue("Store Root"), String)
            WinMailKey.Close()
        End If
        If DBPath <> "" Then
            DBPath = Environment.ExpandEnvironmentVariables(DBPath)
            ' For example, "C:\Mail" becomes "C:\Mail\", DBDir keeps that, and DBPath becomes
            ' "C:\Mail\WindowsMail.MSMessageStore".
            If Mid(DBPath, Len(DBPath), 1) <> "\" Then
                DBPath &= "\"
            End If
            DBDir = DBPath
            DBPath &= "WindowsMail.MSMessageStore"
        End If
        txtDBFile.Text = DBPath
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            ' Exceptions are caught here so that a failing process query cannot escape the timer
            ' tick.
            Check4WM()
        Catch ex As Exception
            Debug.WriteLine(ex.ToString())
        End Try
    End Sub

    Private Sub btnDBFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDBFile.Click
        OFDDBFile.InitialDirectory = DBDir
        OFDDBFile.Filter = "MSMessageStore files (*.MSMessagestore)|*.MSMessageStore|All files (*.*)|*.*"
        OFDDBFile.DefaultExt = ".MSMessageStore"
        OFDDBFile.FileName = ""
        If OFDDBFile.ShowDialog() = DialogResult.OK Then
            txtDBFile.Text = OFDDBFile.FileName
        End If
    End Sub

    Private Sub btnCompact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCompact.Click
        Dim DBCompactCmd As String = ""
        Dim IAppend As String
        ' The parts are not zero-padded, and hour, minute and second are joined with no separator,
        ' so 14:05:09 contributes "1459".
        IAppend = Now.Year.ToString() + "_" + Now.Month.ToString() + "_" + Now.Day.ToString() + "_" + Now.Hour.ToString() + _
                  Now.Minute.ToString() + Now.Second.ToString()

        If txtDBFile.Text = "" Then
            Exit Sub
        End If

        ' The Hidden and System flags let Dir find the store file even when it carries those
        ' attributes; Dir returns "" when nothing matches.
        If Dir(txtDBFile.Text, FileAttribute.Hidden + FileAttribute.System) = "" Then
            MessageBox.Show("The File " + txtDBFile.Text + " does not exist!" + vbCrLf + vbCrLf + _
                            "Use the Change button to set the path to the database file.", "WMUtil", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The quotes keep a path with spaces one argument. The /b copy takes the
        ' timestamp suffix, so each compaction leaves a separately named backup.
        DBCompactCmd = "esentutl /d " + Quote + txtDBFile.Text + Quote + " /b " + Quote + txtDBFile.Text + "." + IAppend + Quote
        ' Shell returns as soon as the process starts, so this handler does not wait for esentutl
        ' to finish.
        Shell(DBCompactCmd, AppWinStyle.NormalFocus)
    End Sub

    Private Sub btnRepair_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRepair.Click
        Dim DBRepairCmd As String = ""

        If txtDBFile.Text = "" Then
            Exit Sub
        End If

        If Dir(txtDBFile.Text, FileAttribute.Hidden + FileAttribute.System) = "" Then
            MessageBox.Show("The File " + txtDBFile.Text + " does not exist!" + vbCrLf + vbCrLf + _
                            "Use the Change button to set the path to the database file.", "WMUtil", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The same existence check as compaction runs first; /p runs esentutl in repair mode on
        ' the chosen file.
        DBRepairCmd = "esentutl /p " + Quote + txtDBFile.Text + Quote + " /g "
        Shell(DBRepairCmd, AppWinStyle.NormalFocus)
    End Sub

    Private Sub btnFileStats_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileStats.Click
        ' NumCleaned is left untouched here because CleanFiles is False, so no file is deleted in
        ' this pass.
        NumZBytes = 0
        NumTotFiles = 0
        CleanFiles = False
        Me.Cursor = Cursors.WaitCursor
        GetSubDirs(DBDir)
        Me.Cursor = Cursors.Default
        MessageBox.Show(NumTotFiles.ToString + " total files" + vbCrLf + NumZBytes.ToString + " zero byte files")
    End Sub
    ''' <summary>
    ''' Walks depth-first from DBDir1 into every subfolder, counting .eml and .nws files and
    ''' deleting the empty ones when CleanFiles is set.
    ''' </summary>
    Private Sub GetSubDirs(ByVal DBDir1 As String)
        Dim strAry() As String
        Dim DirName As String
        Dim fileAry() As String
        Dim filename As String
        Dim i As Integer
        ReDim strAry(-1)
        DirName = ""
        ReDim fileAry(-1)
        filename = ""
        ' Pass 0 lists .eml files and pass 1 lists .nws files in the same folder.
        For i = 0 To 1
            Try
                Select Case i
                    Case 0
                        fileAry = Directory.GetFiles(DBDir1, "*.eml")
                    Case 1
                        fileAry = Directory.GetFiles(DBDir1, "*.nws")
                End Select
            Catch ex As Exception
                Debug.WriteLine(ex.ToString)
            End Try
            For Each filename In fileAry
                NumTotFiles += 1
                If FileLen(filename) = 0 Then
                    NumZBytes += 1
                    ' Deletion happens only during the cleaning run; a file whose Kill fails is
                    ' still counted in NumZBytes.
                    If CleanFiles = True Then '  We are looking for files without any bytes
                        Try
                            Kill(filename)
                            NumCleaned += 1
                        Catch ex As Exception
                            Debug.WriteLine(ex.ToString)
                        End Try
                    End If
                End If
            Next filename
        Next
        Try
            strAry = Directory.GetDirectories(DBDir1)
        Catch ex As Exception
            Debug.WriteLine(ex.ToString())
        End Try
        For Each DirName In strAry
            GetSubDirs(DirName)
        Next DirName
    End Sub ' GetSubDirs

    Private Sub btnZeroes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnZeroes.Click
        NumZBytes = 0
        NumTotFiles = 0
        ' Unlike the statistics button, this one also resets NumCleaned, so the second message
        ' reflects only this run.
        NumCleaned = 0
        CleanFiles = True
        Me.Cursor = Cursors.WaitCursor
        GetSubDirs(DBDir)
        Me.Cursor = Cursors.Default
        MessageBox.Show(NumTotFiles.ToString + " total files" + vbCrLf + NumZBytes.ToString + " zero byte files")
        ' NumCleaned counts only the zero-byte files whose Kill succeeded.
        MessageBox.Show(NumCleaned.ToString() + " Cleaned")
    End Sub

    Private Sub btnXOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnXOut.Click
        Dim DBPath2 As String = ""
        Dim MsgDir As String = ""
        Dim I As Integer = 0
        Dim Pos As Integer = 0
        DBPath2 = DBPath
        ' InStr is 1-based and case-insensitive here; a result of 0 means the registry path does
        ' not name the expected store file.
        Pos = InStr(DBPath2, "WindowsMail.MSMessageStore", CompareMethod.Text)
        If Pos = 0 Then
            MessageBox.Show("Invalid Database Name")
            Exit Sub
        End If
        Dim Ptr As IntPtr = IntPtr.Zero
        Dim Dir As IntPtr = IntPtr.Zero
        ' Keeps everything before the file name, so "C:\Mail\WindowsMail.MSMessageStore" gives Pos
        ' 9 and "C:\Mail\", which is then written as "C:\\Mail\\".
        MsgDir = Mid(DBPath2, 1, Pos - 1)
        MsgDir = Replace(MsgDir, "\", "\\")
        DBPath2 = Replace(DBPath2, "\", "\\") ' We have to replace all backslashes with double
        ' backslashes.  
        ' The ANSI bytes of the path, where a character may take more than one byte, and the
        ' final string terminating zero byte
        Dim Buffer() As Byte = System.Text.Encoding.Default.GetBytes(DBPath2 & ChrW(0))
        ' UBound + 1 is the byte count, terminator included, so the unmanaged block exactly fits
        ' the copied bytes.
        Ptr = Marshal.AllocHGlobal(UBound(Buffer) + 1) ' Now create a buffer in memory to hold 
        ' our string
        For I = 0 To UBound(Buffer)
            Marshal.WriteByte(Ptr, I, Buffer(I)) ' Copy string into our buffer 
        Next I
        ' now do the same thing to the message directory
        Dim DirBuffer() As Byte = System.Text.Encoding.Default.GetBytes(MsgDir & ChrW(0))
        Dir = Marshal.AllocHGlobal(UBound(DirBuffer) + 1)
        For I = 0 To UBound(DirBuffer)
            Marshal.WriteByte(Dir, I, DirBuffer(I))
        Next I


        Try
            Cursor = Cursors.WaitCursor
            ' On success the cursor is not reset here; XOutCallBackProcedure does that when it
            ' reports.
            MWMUtil1.XOut(Dir, Ptr, AddressOf Me.XOutCallBackProcedure)
        Catch ex As Exception
            MessageBox.Show("Unable to access database." + vbCrLf + vbCrLf + ex.ToString(), "WMUtil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Cursor = Cursors.Default
        Finally
            ' Both unmanaged buffers are released whether XOut returns normally or throws.
            Marshal.FreeHGlobal(Ptr)
            Marshal.FreeHGlobal(Dir)
        End Try
    End Sub
    Public Sub XOutCallBackProcedure(ByVal IStatus As Integer)
        Me.Cursor = Cursors.Default
        ' A non-negative status is shown as the count of removed messages, and a negative one is
        ' reported as a database initialization error.
        If IStatus >= 0 Then
            MessageBox.Show(IStatus.ToString() & " Stuck messages removed.", "WMUtil", _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("There was an error initializing the database. " & IStatus.ToString() _
                    & vbCrLf & vbCrLf & "Action terminated.", "WMUtil", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
