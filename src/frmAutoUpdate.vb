' Downloads a list of file URLs named on the command line, fetches each file into a hidden "temp"
' folder under the startup directory on a BackgroundWorker, then moves the files into the startup
' directory and restarts the target program with "/r". Shown starts the worker in list-loading
' mode. Each RunWorkerCompleted calls SendFileToDownload, which either starts the next download
' or, once the index i reaches the list count, runs PostDownloadActions(True). The worker and the
' UI thread share i, filelist and erroroccured, and erroroccured decides whether the chain
' continues. A failed or cancelled download runs PostDownloadActions(False), which deletes the
' files named in the third argument and the temp folder.
Imports System.ComponentModel
Imports System.Net
Imports System.IO
Imports System.Diagnostics
Imports System.Threading


Public Class frmAutoUpdate
    Dim mCurrentFile As String = String.Empty
    Dim filelist As List(Of String)
    Dim tempfolder As String
    Dim filelistpath As String
    Dim appname As String
    ''' <summary>
    ''' File names relative to the startup folder, taken from the third argument split on "|"; they
    ''' are deleted only on the failure path.
    ''' </summary>
    Dim filestodelete() As String
    ''' <summary>
    ''' Counts downloads already started, because DownloadFile increments it before the worker runs,
    ''' so i = filelist.Count means every file has been requested.
    ''' </summary>
    Dim i As Integer     ' Current file index
    ''' <summary>
    ''' Written by the worker thread and read in RunWorkerCompleted to choose between the next
    ''' download and cleanup.
    ''' </summary>
    Dim erroroccured As Boolean

    ''' <summary>
    ''' The KB threshold is 1000 rather than 1024, so 1,000,000 bytes (976.56 KB) prints as
    ''' "976.56KB", while 5,000,000 bytes gives 4882.8 KB, which falls into the MB case as "4.77MB".
    ''' </summary>
    Private Function FormatFileSize(ByVal Size As Long) As String
        ' It can be Byte, KB, MB or GB
        Try
            Dim m_Bytes As Integer = 1024 ' Let's define this variable, so in the future can be changed to 1000!
            Dim m_MegaBytes As Integer = m_Bytes * m_Bytes

            If Size < m_Bytes Then
                Return Size.ToString("D") & " bytes"
            Else
                Select Case (Size / m_Bytes)
                    Case Is < 1000
                        Return (Size / m_Bytes).ToString("N") & "KB"
                    Case Is < 1000000
                        Return (Size / m_MegaBytes).ToString("N") & "MB"
                    Case Is < 10000000
                        Return (Size / m_MegaBytes / m_Bytes).ToString("N") & "GB"
                End Select
            End If
        Catch exp As Exception ' If there is any error with vars, just return a normal size.
            Return Size.ToString
        End Try

        ' Reached only when the KB quotient matches none of the Case ranges.
        Return Nothing
    End Function
    ''' <summary>
    ''' LastIndexOf returns -1 when there is no slash, so Substring(0) yields the whole string; for
    ''' "a/b.dll" the result is "b.dll".
    ''' </summary>
    Private Function GetFileName(ByVal URL As String) As String
        Try
            Return URL.Substring(URL.LastIndexOf("/") + 1)
        Catch exp As Exception
            Return URL ' If there is any error, because the link hasn't this char, just return it as a normal name
        End Try
    End Function
    ''' <summary>
    ''' Runs on the worker thread and adds every trimmed line, blank ones included, as a URL. It
    ''' then creates the hidden temp folder and returns False after showing the message on any
    ''' failure.
    ''' </summary>
    Private Function LoadListofUpdateFiles() As Boolean
        Dim objRequest As WebRequest = Nothing
        Dim objResponse As WebResponse = Nothing
        Dim sr As StreamReader
        Try
            objRequest = WebRequest.Create(filelistpath)
            objResponse = objRequest.GetResponse()
            sr = New StreamReader(objResponse.GetResponseStream())
            'Update list from update server file
            While (Not sr.EndOfStream)
                filelist.Add(sr.ReadLine().Trim())
            End While

            sr.Close()
            sr.Dispose()
            ' Creating an existing folder raises no error, and assigning Hidden replaces the
            ' folder's other attributes.
            My.Computer.FileSystem.CreateDirectory(tempfolder)
            Dim di As New IO.DirectoryInfo(tempfolder)
            di.Attributes = IO.FileAttributes.Hidden
            ' Invoke marshals the label update to the UI thread because this method runs inside
            ' DoWork.
            Me.Invoke(Sub() fileslbl.Text = "Files : " & filelist.Count)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            If objResponse IsNot Nothing Then objResponse.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The label shows i + 1 because DownloadFile has not yet incremented i for this file.
    ''' </summary>
    Private Sub SendFileToDownload()
        If Not i = filelist.Count Then
            fileslbl.Text = "Downloading : " & (i + 1) & "/" & filelist.Count
            DownloadFile(filelist(i))
        Else
            If PostDownloadActions(True) Then
                Application.Exit()
                Process.Start(Application.StartupPath & "\" & appname, "/r")
            Else
                MessageBox.Show("An error has occured during update.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.Exit()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The success path stops running processes with a fixed name, then moves new files or replaces
    ''' existing ones. The first failure deletes the temp folder and returns False, leaving files
    ''' already moved in place. The failure path deletes the listed files, and both paths then
    ''' remove the temp folder and return True.
    ''' </summary>
    Private Function PostDownloadActions(ByVal success As Boolean) As Boolean
        'Replace original files with files downloaded in tmp directory
        'Killing application before copy tmp files to root
        If success = True Then
            Dim prc As Process() = Process.GetProcessesByName("Show My IP")
            For Each p As Process In prc
                p.Kill()
            Next
            ' Gives killed processes time to exit and release their file locks before files are
            ' overwritten.
            Thread.Sleep(3000)
            Dim filepath As String
            Dim filename As String
            Dim di As String = Application.StartupPath & "\"
            For Each filepath In My.Computer.FileSystem.GetFiles(tempfolder)
                Try
                    Dim objfile As IO.FileInfo = New FileInfo(filepath)
                    filename = objfile.Name
                    If Not File.Exists(di & objfile.Name) Then
                        File.Move(filepath, di & filename)
                    Else
                        ' Clears attributes such as ReadOnly that would make File.Replace fail;
                        ' passing Nothing as the backup keeps no copy of the old file.
                        File.SetAttributes(di & filename, FileAttributes.Normal)
                        File.Replace(filepath, di & filename, Nothing)
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message)

                    Try
                        My.Computer.FileSystem.DeleteDirectory(tempfolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex_S As Exception

                    End Try
                    Return False
                End Try
            Next
        Else
            MessageBox.Show("An error has occured during download.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If filestodelete IsNot Nothing AndAlso filestodelete.Length > 0 Then
                For k As Integer = 0 To filestodelete.Length - 1
                    Try
                        My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\" & filestodelete(k), Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently, Microsoft.VisualBasic.FileIO.UICancelOption.DoNothing)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End If

        Try
            My.Computer.FileSystem.DeleteDirectory(tempfolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex_S As Exception
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Packs a mode flag "1", the URL and the destination path as strings for DoWork.
    ''' RunWorkerAsync throws if the worker is still busy, which is caught and shown here.
    ''' </summary>
    Private Sub DownloadFile(ByVal url As String)
        'prepare file to be download
        i = i + 1

        Try
            Dim entries As String() = {1, url, tempfolder & GetFileNameFromURL(url)}
            bgworkerdownload.RunWorkerAsync(entries)
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "\name" so it can be appended directly to tempfolder; a URL without a slash yields
    ''' an empty string, making the save path the temp folder itself.
    ''' </summary>
    Private Function GetFileNameFromURL(ByVal URL As String) As String
        'extract file name from url
        If URL.IndexOf("/"c) = -1 Then
            Return String.Empty
        Else
            Return "\" & URL.Substring(URL.LastIndexOf("/"c) + 1)
        End If
    End Function
    Private Sub FileDownloadComplete()
        'file download completed
        ProgBar.Value = ProgBar.Maximum
        SendFileToDownload()
    End Sub
    ''' <summary>
    ''' ContentLength is -1 when the server sends no length, so the clamp gives a maximum of 0;
    ''' lengths above Integer.MaxValue are capped.
    ''' </summary>
    Private Sub FileDownloadSizeObtained(ByVal iFileSize As Long)
        'file total size is known
        ProgBar.Value = 0
        ProgBar.Maximum = Convert.ToInt32(Math.Min(Math.Max(iFileSize, 0), Integer.MaxValue))
    End Sub
    ''' <summary>
    ''' Expects the list URL, which must contain a fixed host string, then the executable name, then
    ''' an optional "|"-separated list of files to delete on failure.
    ''' </summary>
    Private Function CheckBeforeStart() As Boolean
        'Protocal - List file location,Exe Name,Files to delete onsuccess
        'Faulty protocal breaks update and prevents software running
        Dim args As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
        If args.Count > 0 Then
            If args(0).Contains("update-server.example") Then
                filelistpath = args(0)
                appname = args(1)
                If args.Count >= 3 Then filestodelete = Split(args(2), "|")
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' End terminates the process at once when the arguments do not validate, before the form
        ' is shown.
        If CheckBeforeStart() = False Then End
        ' Add any initialization after the InitializeComponent() call.
        filelist = New List(Of String)
        tempfolder = Application.StartupPath & "\" & "temp"
        ' Turns off the cross-thread check, so control access from the worker thread raises no
        ' InvalidOperationException.
        Control.CheckForIllegalCrossThreadCalls = False
    End Sub

    Private Sub bgworkerdownload_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgworkerdownload.DoWork
        'file actual download takes places here...
        Dim output As System.IO.FileStream = Nothing
        Dim entries(), url, saveFileAt As String
        entries = DirectCast(e.Argument, String())

        ' The string "0" is compared numerically, which selects list-loading mode from the Shown
        ' handler.
        If entries(0) = 0 Then
            If LoadListofUpdateFiles() Then
                erroroccured = False
            Else : erroroccured = True
            End If
        Else
            url = entries(1)
            saveFileAt = entries(2)

            Try
                mCurrentFile = GetFileName(url)
                ' New Byte(256) allocates 257 bytes, but each Read requests only 256.
                Dim buffer As Byte() = New Byte(256) {}
                Dim bytesRead As System.Int32 = 0
                Dim position As System.Int64 = 0
                output = New System.IO.FileStream(saveFileAt, FileMode.Create, FileAccess.Write) ' a new save file stream...
                'get file
                Dim myWebRequest As WebRequest
                myWebRequest = WebRequest.Create(url)
                Dim myWebResponse As WebResponse = myWebRequest.GetResponse()
                'update progress bar
                Me.Invoke(Sub() FileDownloadSizeObtained(myWebResponse.ContentLength))
                Dim myStream As System.IO.Stream = myWebResponse.GetResponseStream()
                'if no cancellation reported
                Do
                    ' Cancellation is checked once per 256-byte chunk, so closing the form takes
                    ' effect at the next chunk.
                    If bgworkerdownload.CancellationPending Then
                        myStream.Close()
                        output.Close()
                        PostDownloadActions(False)
                        Application.Exit()
                        Return
                    Else
                        bytesRead = myStream.Read(buffer, 0, 256)
                        output.Write(buffer, 0, bytesRead)
                        position = position + bytesRead
                        ' Caps reported progress at ContentLength; when the length is -1, every
                        ' position exceeds it, so -1 is reported, and ProgressChanged clamps that
                        ' to 0.
                        If myWebResponse.ContentLength < position Then
                            bgworkerdownload.ReportProgress(Convert.ToInt32(Math.Min(myWebResponse.ContentLength, Integer.MaxValue)))
                        Else
                            bgworkerdownload.ReportProgress(Convert.ToInt32(Math.Min(position, Integer.MaxValue)))
                        End If
                    End If
                Loop Until bytesRead = 0

                myStream.Close()
                myWebResponse.Close()
                output.Close()
                'file download complete
                erroroccured = False
            Catch exp As Exception
                If output IsNot Nothing Then
                    output.Close()
                    output = Nothing
                End If

                ' Makes RunWorkerCompleted run the failure cleanup and exit instead of starting
                ' the next file.
                erroroccured = True
            End Try
        End If
    End Sub

    Private Sub bgworkerdownload_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgworkerdownload.ProgressChanged
        ' ProgressPercentage carries a byte count here rather than a percentage, so it is clamped
        ' into the bar's 0 to Maximum range.
        ProgBar.Value = Math.Min(Math.Max(e.ProgressPercentage, 0), ProgBar.Maximum)
    End Sub

    Private Sub bgworkerdownload_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgworkerdownload.RunWorkerCompleted
        ' Runs after the list load and after each file, so each completion starts the next worker
        ' run.
        If erroroccured = False Then
            SendFileToDownload()  'Download Next File
        Else
            PostDownloadActions(False)
            Application.Exit()
        End If
    End Sub
    Private Sub frmAutoUpdate_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Requests cancellation only while files remain and the worker is busy; e.Cancel = False
        ' lets the close continue.
        If Not i = filelist.Count Then
            If bgworkerdownload.IsBusy Then
                bgworkerdownload.CancelAsync()
                e.Cancel = False
            End If
        End If
    End Sub

    Private Sub frmAutoUpdate_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Mode "0" makes the first worker run load the file list rather than download a file.
        Dim entries() As String = {0}
        bgworkerdownload.RunWorkerAsync(entries)
    End Sub
End Class
