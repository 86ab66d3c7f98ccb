''' <summary>
''' Works as a borderless splash launcher. On load it offers to kill other running copies, reads a
''' base URL and the current version from ServiceConfig.txt beside the executable, then downloads
''' VersionCheck.txt from that URL and compares its first line with the current version. When they
''' differ and the user agrees, the file names on the remaining lines are queued in FilesToDown and
''' fetched from the same URL. The update check ends by enabling tmrSplash, whose tick starts
''' SELRODEXCommanderLocal.exe and closes the form; tmrTimeout and the cancel button can enable it
''' early.
''' </summary>
Public Class frmMain

    Public URL As String
    Public SCCurrVer As Double
    Public SCNewVer As Double
    Public AppPath As String

    Public WithEvents HTTP As New pelvifen.http_downloader

    Dim DownloadOK As Object = True
    ''' <summary>
    ''' Filled by CheckUpdates from the lines after the version number and consumed by
    ''' DownloadUpdates.
    ''' </summary>
    Dim FilesToDown As New List(Of String)

    Public FoundDevice As Boolean = False
    Public OpenPortList As New List(Of String)
    Public EULAOK As Boolean = False
    Public Homeval As Boolean = False

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.Show()

        ' CheckForProcess counts this process as well, so it returns True only when at least one
        ' other copy is running.
        If CheckForProcess("SELRODEXCommander") Then
            If MsgBox("Program already running, do you wish to close the running instance and start another?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "Already Running") = MsgBoxResult.Yes Then
                For Each p As Process In Process.GetProcessesByName("SELRODEXCommander")
                    ' Skipping the current Id makes sure only the other copies are killed.
                    If p.Id <> Process.GetCurrentProcess.Id Then p.Kill()
                Next
            Else
                Application.Exit()
                Exit Sub
            End If
        End If

        ' The trailing backslash lets file names be appended directly.
        AppPath = IO.Path.GetDirectoryName(Application.ExecutablePath) & "\"
        ' Lets the form that was just shown paint before the blocking file and network work
        ' starts.
        Application.DoEvents()
        GetFromWebsite()
    End Sub


    Private Function CheckForProcess(processName As Object) As Boolean

        ' The lookup also finds this process, so another copy makes two.
        If Process.GetProcessesByName(processName).Count > 1 Then
            Return True
        Else
            Return False
        End If

    End Function

    Private Sub GetFromWebsite()

        Dim Service As IO.StreamReader = New IO.StreamReader(AppPath & "ServiceConfig.txt")
        Dim Contents As String = Service.ReadToEnd
        Service.Dispose()

        'Split Contents
        Dim Items As String() = Split(Contents, vbCrLf)  '<- Break at New-Line
        URL = Items(0)

        SCCurrVer = CDbl(Items(1))

        CheckUpdates()

    End Sub

    Private Sub CheckUpdates()

        ' If this timer ticks, the form reports the server as unreachable and moves on to
        ' launching.
        tmrTimeout.Enabled = True

        HTTP.DownloadURLitems.Add(URL & "VersionCheck.txt")

        Try
            If HTTP.Download = False Then
                lblResponse.Text = "Server cannot be contacted at this time"
                tmrSplash.Enabled = True
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            tmrSplash.Enabled = True
            Exit Sub
        End Try

        ' Clearing the list stops the version file from being fetched again with the update files.
        HTTP.DownloadURLitems.Clear()

        Dim VersionFile As IO.StreamReader = New IO.StreamReader(AppPath & "VersionCheck.txt")
        Dim Contents As String = VersionFile.ReadToEnd
        Dim Items As String() = Split(Contents, vbCrLf)
        VersionFile.Close()
        VersionFile.Dispose()
        ' For a file with the lines "1.3", "A.dll" and "B.exe", SCNewVer becomes 1.3 and Items(1)
        ' and Items(2) are queued.
        SCNewVer = CDbl(Items(0))

        Application.DoEvents()

        If IO.File.Exists(AppPath & "VersionCheck.txt") Then
            IO.File.Delete(AppPath & "VersionCheck.txt")
        End If

        ' Only exact equality skips the update, so any other version, lower or higher, counts as
        ' an update.
        If SCNewVer = SCCurrVer Then
            lblResponse.Text = "No Update needed"
            cmdCancel.Visible = False
        Else
            For index As Integer = 1 To Items.Count - 1
                FilesToDown.Add(Items(index))
            Next

            ' Stopping the timer before the question keeps a slow answer from triggering the
            ' timeout message.
            tmrTimeout.Enabled = False

            If MsgBox("Do you want to update the files?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Update") = MsgBoxResult.Yes Then
                cmdCancel.Visible = False
                DownloadProgress.Visible = True
                lblResponse.Text = "Downloading Updates..."
                DownloadUpdates()
                lblResponse.Text = "Update Complete"
            End If
        End If
        lblResponse.Text = "Starting Commander"
        tmrSplash.Enabled = True
    End Sub

    Private Sub DownloadUpdates()

        HTTP.ProgressBar = Me.DownloadProgress

        ' All queued names are added first, and then one Download call fetches them together.
        For index As Integer = 0 To FilesToDown.Count - 1
            ' Only plain file names, so that each download stays in the program's folder.
            If FilesToDown(index).IndexOfAny({"\"c, "/"c}) < 0 Then HTTP.DownloadURLitems.Add(URL & FilesToDown(index))
        Next

        If HTTP.Download = True Then
            lblResponse.Text = "Update Complete..."
        Else
            lblResponse.Text = "Error Downloading new Data..."
        End If

        HTTP.DownloadURLitems.Clear()
    End Sub

    Private Sub HTTP_DownloadProgress(ByVal item As SELRODEXCommander.pelvifen.http_downloaderItem, ByVal Filepath As String)
        If DownloadOK = True Then
            lblResponse.Text = "Download was successful!..."
        Else
            lblResponse.Text = "Sorry download failed, check path?..."
        End If
        tmrSplash.Enabled = True
    End Sub

    Private Sub tmrSplash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSplash.Tick
        Process.Start(AppPath & "\SELRODEXCommanderLocal.exe")
        Application.DoEvents()
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Any error raised by Cancel is ignored, so tmrSplash is still enabled.
        On Error Resume Next
        lblResponse.Text = "Canceling..."
        HTTP.Cancel()
        tmrSplash.Enabled = True
    End Sub

    Private Sub tmrTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTimeout.Tick
        lblResponse.Text = "Server cannot be contacted at this time"
        ' Disabling the timer makes the timeout act only once.
        tmrTimeout.Enabled = False
        tmrSplash.Enabled = True
    End Sub

    Private Sub cmdURL_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles cmdURL.LinkClicked
        Process.Start("http://www.product-site.example")
    End Sub
End Class
