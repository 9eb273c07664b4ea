Imports System.Management

Namespace starter
Public Class frmMain

    ''' <summary>
    ''' Reset at the start of each tick. DownloadFileB appends one Error line per failed path, and
    ''' the tick shows them all in one message box.
    ''' </summary>
    Private s_log As String = ""
    ''' <summary>
    ''' Set by timer_begin_Tick to the local copy of the first list. Run reads its run/exe key from
    ''' here, so Run relies on the tick having set it.
    ''' </summary>
    Private s_list_file_w_fullpath As String = ""

    ''' <summary>
    ''' Passes the confirm check box to WriteRead_Value under section starter, key confirm, in
    ''' s_file_ini, with True as the default. fSave picks the direction: True on close and before
    ''' Run, False on load.
    ''' </summary>
    Public Sub SaveRestore(ByVal fSave As Boolean)
        WriteRead_Value(fSave, "starter", "confirm", chk_confirm.Checked, True, s_file_ini)
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Loaded before the timer starts because the end of timer_begin_Tick reads
        ' chk_confirm.Checked to decide whether to run without asking.
        SaveRestore(False)

        If f_downloader Then
            s_title = "Check Update:"
        Else
            s_title = "Check Starter:"
        End If

        lbl_title.Text = s_title
        Me.Text = Me.Text + " " + s_ver

        timer_begin.Enabled = True

    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveRestore(True)
    End Sub

    Private Sub btn_quit_Click(sender As Object, e As EventArgs) Handles btn_quit.Click
        ' Settings are saved first because End stops the process at once and FormClosing is not
        ' raised.
        SaveRestore(True)
        End
    End Sub

    ''' <summary>
    ''' The label is refreshed by hand because the caller blocks the message loop. The 100 ms pause
    ''' keeps each status readable.
    ''' </summary>
    Public Sub Display_Status(ByVal s As String)
        lbl_title.Text = s
        lbl_title.Refresh()
        delay_msec(100)
    End Sub

    ''' <summary>
    ''' All the work runs here on the UI thread. prg_total counts four stages offset by i_step: in
    ''' downloader mode i_step is 4, so with Maximum 8 the bar steps 5, 6, 7, 8; in starter mode it
    ''' steps 1 to 4.
    ''' </summary>
    Private Sub timer_begin_Tick(sender As Object, e As EventArgs) Handles timer_begin.Tick
        Dim s_uri As String = ""
        Dim s_list_file As String = ""
        Dim i_step As Integer = 0
        Const num As Integer = 4

        timer_begin.Enabled = False
        s_log = ""

        If f_downloader Then
            i_step = num
        End If

        prg_total.Minimum = 0
        prg_total.Maximum = num * 2
        prg_total.Value = 0

        s_uri = ""
        ' The server address is key src of section dpc in s_list_override, with s_uri_default
        ' passed as the default, so a file at that path can point the download elsewhere.
        WriteRead_Value(False, "dpc", "src", s_uri, s_uri_default, s_list_override)

        Dim s_list_default As String = ""
        Dim s_list_name As String = ""
        prg_total.Value = 1 + i_step
        prg_total.Refresh()


        Dim s_log_check As String = ""
        ' Mode picks the names: dpc.txt and default folders.txt for updates, start.txt and default
        ' start_f.txt for the starter.
        If f_downloader Then
            s_list_default = "dpc.txt"
            s_list_name = "folders.txt"
            s_log_check = "Check Update: "
        Else
            s_list_default = "start.txt"
            s_list_name = "start_f.txt"
            s_log_check = "Check Start: "
        End If

        Display_Status(s_log_check & s_list_default)
        ' The result is not checked. DownloadFileA replaces a file only after a non-empty
        ' download, so a failed fetch leaves any earlier local copy in use.
        DownloadFileA(s_uri + "/" + s_list_default, s_list_default, My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/", s_list_default)
        Display_Status(s_log_check & s_list_default & ", Done")
        Dim s_s As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_list_default
        s_list_file_w_fullpath = s_s
        WriteRead_Value(False, "info", "list", s_list_file, s_list_name, s_s)
        Display_Status(s_log_check & s_list_file)
        DownloadFileA(s_uri + "/" + s_list_file, s_list_file, My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/", s_list_file)
        Display_Status(s_log_check & s_list_file & ", Done")

        prg_total.Value = 2 + i_step
        prg_total.Refresh()
        s_s = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_list_file

        ' do it
        Dim i_cnt As Integer = 0
        ' The second list numbers its entries info/1 to info/count. Each entry gives the name,
        ' folder and hash of one folder manifest.
        WriteRead_Value(False, "info", "count", i_cnt, 0, s_s)
        Dim i_files_total As Integer = 0
        Dim i_file_total As Integer = 0

        ' calculate total files and total size
        Display_Status(s_log_check & "Check List")
        ' The first pass refreshes each manifest and sums only entries with a size above zero.
        ' Example: sizes 10, 0, 5 and 7 give i_files_total 3 and i_file_total 22, so prg_files
        ' gets Maximum 3.
        If i_cnt > 0 Then

            For i As Integer = 1 To i_cnt

                ' get info from json
                Dim s_json_file_name As String = ""
                WriteRead_Value(False, "info/" + i.ToString(), "name", s_json_file_name, "list.info", s_s)

                Dim s_json_folder As String = ""
                WriteRead_Value(False, "info/" + i.ToString(), "folder", s_json_folder, "", s_s)

                Dim s_hash As String = ""
                WriteRead_Value(False, "info/" + i.ToString(), "hash", s_hash, "", s_s)

                If s_json_folder <> "" And s_json_file_name <> "" Then

                    ' The manifest goes through DownloadFileB, so it is fetched only when its
                    ' local hash differs from s_hash.
                    DownloadFileB(s_uri + "/" + s_json_folder + "/" + s_json_file_name, s_json_folder + "/" + s_json_file_name, My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_json_folder + "/", s_hash, s_json_file_name)

                    Dim s_full As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_json_folder + "/" + s_json_file_name
                    Dim i_cnt_files As Integer = 0
                    ' A manifest has the same layout: info/count, then info/1 onward with the
                    ' name, size and hash of each file.
                    WriteRead_Value(False, "info", "count", i_cnt_files, 0, s_full)

                    For ii As Integer = 1 To i_cnt_files

                        Dim i_file_size As Integer = 0
                        WriteRead_Value(False, "info/" + ii.ToString(), "size", i_file_size, 0, s_full)

                        If i_file_size > 0 Then
                            i_files_total += 1
                            i_file_total = i_file_total + i_file_size
                        End If
                    Next

                End If

            Next
        End If

        prg_total.Value = 3 + i_step
        prg_total.Refresh()

        ' if there is anything to download
        If i_files_total > 0 And i_file_total > 0 Then
            prg_files.Minimum = 0
            prg_files.Maximum = i_files_total
            prg_files.Value = 0
            prg_file.Minimum = 0
            prg_file.Maximum = 100
            prg_file.Value = 0
        End If

        ' The second pass reads the manifests left on disk by the first pass instead of fetching
        ' them again.
        If i_cnt > 0 Then
            Display_Status(s_log_check & "Download")

            ' loop through files

            lbl_files.Visible = True
            prg_files.Visible = True
            lbl_files.Refresh()
            prg_files.Refresh()

            For i As Integer = 1 To i_cnt

                ' get info from json
                Dim s_json_file_name As String = ""
                WriteRead_Value(False, "info/" + i.ToString(), "name", s_json_file_name, "list.info", s_s)

                Dim s_json_folder As String = ""
                WriteRead_Value(False, "info/" + i.ToString(), "folder", s_json_folder, "", s_s)

                If s_json_folder <> "" And s_json_file_name <> "" Then

                    ' open the folder file

                    Dim s_full As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_json_folder + "/" + s_json_file_name
                    Dim i_cnt_files As Integer = 0
                    WriteRead_Value(False, "info", "count", i_cnt_files, 0, s_full)

                    For ii As Integer = 1 To i_cnt_files

                        ' get info from json

                        Dim i_file_size As Integer = 0
                        Dim s_file_name As String = ""
                        Dim s_file_hash As String = ""
                        WriteRead_Value(False, "info/" + ii.ToString(), "name", s_file_name, "", s_full)
                        WriteRead_Value(False, "info/" + ii.ToString(), "size", i_file_size, 0, s_full)
                        WriteRead_Value(False, "info/" + ii.ToString(), "hash", s_file_hash, "", s_full)

                        ' A file needs both a name and a positive size here, while the first pass
                        ' counts by size alone.
                        If s_file_name <> "" And i_file_size > 0 Then
                            ' Unchanged files skip the network but still advance the bar. The
                            ' result is ignored because failures already went to s_log.
                            DownloadFileB(s_uri + "/" + s_json_folder + "/" + s_file_name, s_json_folder + "/" + s_file_name, My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_json_folder + "/", s_file_hash, s_file_name)
                            prg_files.Value += 1
                            prg_files.Refresh()
                            Refresh()
                            delay_msec(300)
                        End If

                    Next

                End If

            Next

            prg_files.Value = prg_files.Maximum
            prg_files.Refresh()
            Refresh()
            delay_msec(500)

        End If

        Display_Status(s_log_check)


        prg_total.Value = 4 + i_step
        prg_total.Refresh()


        If s_log <> "" Then
            MsgBox(s_log)
        End If

        ' In downloader mode an unchecked confirm box clicks Run at once, and a checked one leaves
        ' the Run button for the user. The starter always runs.
        If f_downloader Then
            chk_confirm.Visible = True
            btn_run.Visible = True
            btn_run.Enabled = True
            If chk_confirm.Checked = False Then
                btn_run.PerformClick()
            End If
        Else
            Run()
        End If

    End Sub

    Private Sub btn_run_Click(sender As Object, e As EventArgs) Handles btn_run.Click
        Run()
    End Sub

    ''' <summary>
    ''' Settings are saved first because the End at the bottom skips FormClosing. The program path
    ''' is the run/exe key of the first list, taken relative to the download folder.
    ''' </summary>
    Public Sub Run()
        Dim s_s As String = ""

        SaveRestore(True)

        WriteRead_Value(False, "run", "exe", s_s, "", s_list_file_w_fullpath)
        Dim s_file_run As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder + "/" + s_s

        ' A value such as ../x.exe resolves outside the download folder and gets the Not Found
        ' message instead of being started.
        If IsInDownloadFolder(s_file_run) AndAlso System.IO.File.Exists(s_file_run) Then
            Process.Start(s_file_run)
        Else
            MsgBox("Not Found: " + s_download_folder + "/" + s_s)
        End If

        End
    End Sub

    ''' <summary>
    ''' Returns 0 for an empty path. FileInfo.Length throws for a missing file, and both callers
    ''' call this inside a Try.
    ''' </summary>
    Public Function get_file_size(ByVal s As String) As Integer
        If s = "" Then
            get_file_size = 0
            Exit Function
        End If
        Dim readfile As New System.IO.FileInfo(s)
        If readfile Is Nothing Then
            get_file_size = 0
        Else
            get_file_size = readfile.Length
        End If
    End Function

    ''' <summary>
    ''' Both paths pass through GetFullPath, so relative parts and mixed separators are resolved
    ''' before the prefix test. Making sure the base ends with a separator stops a sibling such as
    ''' DPC2 from matching DPC. A malformed path that makes GetFullPath throw gives False.
    ''' </summary>
    Private Function IsInDownloadFolder(ByVal s_path As String) As Boolean
        Try
            Dim s_base As String = System.IO.Path.GetFullPath(My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/" + s_download_folder)
            If Not s_base.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                s_base += System.IO.Path.DirectorySeparatorChar
            End If
            Dim s_full As String = System.IO.Path.GetFullPath(s_path)
            Return s_full.StartsWith(s_base, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Downloads to a .tmp file beside the target and swaps it in only when it is non-empty, with
    ''' no hash check. It returns True only after the swap and catches every error without touching
    ''' s_log.
    ''' </summary>
    Private Function DownloadFileA(ByVal s_uri As String, ByVal log As String, ByVal xpath As String, ByVal xnew As String) As Boolean

        Dim result As Boolean = False
        Dim s_file As String = xpath + xnew
        Dim s_file_tmp As String = s_file + ".tmp"

        If Not IsInDownloadFolder(s_file) Then
            Return result
        End If

        Try
            Try
                My.Computer.FileSystem.DeleteFile(s_file_tmp)
            Catch ex As Exception

            End Try

            My.Computer.Network.DownloadFile(s_uri, s_file_tmp)

            If get_file_size(s_file_tmp) > 0 Then

                Try
                    My.Computer.FileSystem.DeleteFile(s_file)
                Catch ex As Exception

                End Try

                ' RenameFile takes a bare new name and keeps the directory, so xnew must not
                ' contain a path.
                My.Computer.FileSystem.RenameFile(s_file_tmp, xnew)
                result = True
            End If

        Catch ex As Exception

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Skips the network when the local file's hash equals hash, and counts that as success.
    ''' Otherwise it downloads to .tmp and swaps it in on a match. The comparison is exact and
    ''' GetHashKey yields lowercase hex, so list hashes must be lowercase. Each False result appends
    ''' Error plus log.
    ''' </summary>
    Private Function DownloadFileB(ByVal s_uri As String, ByVal log As String, ByVal xpath As String, ByVal hash As String, ByVal xnew As String) As Boolean

        Dim result As Boolean = False
        Dim s_file As String = xpath + xnew
        Dim s_file_tmp As String = s_file + ".tmp"

        If Not IsInDownloadFolder(s_file) Then
            s_log += "Error: " + log + vbCrLf
            Return result
        End If

        Try

            Dim s As String = GetHashKey(s_file)
            Dim f_download As Boolean = False

            If s = "" Then
                f_download = True
            ElseIf s <> hash Then
                f_download = True
            End If

            If f_download Then

                Try
                    My.Computer.FileSystem.DeleteFile(s_file_tmp)
                Catch ex As Exception

                End Try

                My.Computer.Network.DownloadFile(s_uri, s_file_tmp)

                If get_file_size(s_file_tmp) > 0 Then

                    ' the local copy is replaced only by a download that matches its hash
                    If GetHashKey(s_file_tmp) = hash Then
                        Try
                            My.Computer.FileSystem.DeleteFile(s_file)
                        Catch ex As Exception

                        End Try

                        My.Computer.FileSystem.RenameFile(s_file_tmp, xnew)
                        result = True
                    End If

                End If

                ' remove temporary file

                Try
                    ' After a successful rename no .tmp is left and the failed delete is ignored.
                    ' After a mismatch this discards the rejected download.
                    My.Computer.FileSystem.DeleteFile(s_file_tmp)
                Catch ex As Exception

                End Try

            Else
                result = True
            End If

        Catch ex As Exception

        End Try

        If result = False Then
            s_log += "Error: " + log + vbCrLf
        End If

        Return result

    End Function

End Class
End Namespace
