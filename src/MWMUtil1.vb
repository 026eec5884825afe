Imports System.IO
Imports System.Runtime.InteropServices

Module MWMUtil1
    Public Delegate Sub XOutCallBack(ByVal IStatus As Integer)

    ''' <summary>
    ''' Removes the stuck messages, the *.eml files in the store's Local Folders\Outbox, and reports
    ''' their number through CallBack. Dir and Ptr are zero-terminated ANSI strings with every
    ''' backslash doubled: the store folder, ending in a separator, and the database file. The
    ''' database is opened for reading and writing, unshared, before anything is removed; when that
    ''' fails nothing is removed and CallBack gets a negative status.
    ''' </summary>
    Public Sub XOut(ByVal Dir As IntPtr, ByVal Ptr As IntPtr, ByVal CallBack As XOutCallBack)
        Dim MsgDir As String = Replace(Marshal.PtrToStringAnsi(Dir), "\\", "\")
        Dim DBFile As String = Replace(Marshal.PtrToStringAnsi(Ptr), "\\", "\")
        Dim OutBox As String = MsgDir & "Local Folders\Outbox"
        Dim Removed As Integer = 0
        Dim DB As FileStream
        Try
            DB = New FileStream(DBFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            CallBack(ex.HResult)
            Exit Sub
        End Try
        Using DB
            If Directory.Exists(OutBox) Then
                For Each filename As String In Directory.GetFiles(OutBox, "*.eml")
                    File.Delete(filename)
                    Removed += 1
                Next filename
            End If
        End Using
        CallBack(Removed)
    End Sub
End Module
