Imports System.IO
Imports System.Xml.XPath

''' <summary>
''' Main, ProcessUpdate, CopyDirectory and the progress and kill helpers share the module-level
''' fields below, so Main must load Update.xml before any other routine reads them.
''' </summary>
Module Module1

    ''' <summary>
    ''' Created in Main only on the branch where the server folder is reachable. ProcessUpdate,
    ''' Showfilecopied, InitProgress, IncrementProgress and CopyDirectory (when not quiet) all write
    ''' to its controls, so it must exist before they run.
    ''' </summary>
    Friend myForm As Frmautoupdate
    ''' <summary>
    ''' File name of the local program, taken from the Appfile node. startProcess, KillAppExe and
    ''' ProcessUpdate treat it as relative to Application.StartupPath.
    ''' </summary>
    Friend ExeFile As String
    Dim RemoteUri As String
    Dim Key As String
    ''' <summary>
    ''' Set in Main from Update.xml. CommandLine is the argument string passed on every launch, and
    ''' get_data names the second program that Kill_Getdata checks.
    ''' </summary>
    Dim ManifestFile, UserID, CommandLine , get_data As String
    ''' <summary>
    ''' Third segment of RemoteUri when split on backslashes, used as the ping target.
    ''' </summary>
    Public server_IP As String
    Public CountTimeOut As Integer = 0

    '--- Entry point ---
    Sub Main()
        ' Any exception while reading the config, pinging or building the form lands in the Catch
        ' below, which shows the full exception text and exits.
        Try
            If Not System.IO.File.Exists(Application.StartupPath & "\Update.xml") Then
                Dim result As DialogResult = MsgBox("Không tồn tại file Update.xml !" & vbCrLf & _
                                                    "Liên hệ IT số 100 Hoặc 200 để kiểm tra quyền truy cập vào các thư mục chia sẻ trên server của máy !" & vbCrLf & _
                                                    "Bấm Ok để tiếp tục chạy chương trình và bạn hoàn toàn phải chịu trách nhiêm nếu có lỗi như vậy mà không báo IT!" & vbCrLf & _
                                                    "Bấm Cancel để tắt chương trình chờ IT vào sửa !", MsgBoxStyle.OkCancel, "CALVETRO")
                ' OK launches the existing local program without updating it, and Cancel ends the
                ' application.
                If result = Windows.Forms.DialogResult.OK Then
                    If System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) Then
                        startProcess(ExeFile)
                        Exit Sub
                    End If
                Else
                    Application.Exit()
                End If
            Else
                Dim config As XDocument = XDocument.Load(Application.StartupPath & "\Update.xml")
                'lay gia tri cua node 
                Dim q = From xe In config.XPathSelectElements("//Update") _
                            Select Appfile = xe.Element("Appfile").Value, User = xe.Element("User").Value, ServerManifest = xe.Element("ServerManifest").Value _
                            , Getdata = xe.Element("Getdata").Value, Url = xe.Element("Url").Value
                ' SingleOrDefault gives Nothing when there is no Update element and throws when
                ' there are several; the outer Catch reports the second case.
                Dim ARR = q.SingleOrDefault()
                If ARR Is Nothing Then
                    Windows.Forms.MessageBox.Show("quá trình Update thất bại !")
                    Exit Sub
                End If

                'gan gia tri
                ExeFile = ARR.Appfile
                RemoteUri = ARR.Url
                ManifestFile = ARR.ServerManifest
                UserID = ARR.User
                get_data = ARR.Getdata
                ' Builds a pipe-separated argument string, e.g. Appfile "App.exe", startup folder
                ' "C:\Prog", manifest "m.xml" and user "u1" give "App.exe|C:\Prog\|m.xml|u1".
                CommandLine = ARR.Appfile & "|" & Application.StartupPath & "\|" & ARR.ServerManifest & "|" & ARR.User
                ' An empty program name or server path ends the process with exit code 1 before
                ' any network call.
                If ExeFile = "" Or RemoteUri = "" Then
                    Environment.Exit(1)
                End If
                ' A UNC path such as "\\srv\share\app" splits into "", "", "srv", "share", "app",
                ' so index 2 is the host name; a path with fewer than three segments throws here.
                Dim path_server_ip As String() = RemoteUri.Split("\")
                server_IP = path_server_ip(2)
                ' The branches are tested in order: network up but ping failed; ping succeeded and
                ' the server folder exists; otherwise no network or no folder. The second test
                ' pings again rather than reusing the first result.
                If My.Computer.Network.IsAvailable = True AndAlso My.Computer.Network.Ping(server_IP) = False Then
                    Dim result As DialogResult = MsgBox("Không truy cập được vào Server !" & vbCrLf & _
                                                        "Hoặc cấu hình đường dẫn trong file Update.xml sai." & vbCrLf & _
                                                        "Liên hệ IT số 100 Hoặc 200 để kiểm tra quyền truy cập vào các thư mục chia sẻ trên server của máy !" & vbCrLf & _
                                                        "Bấm Ok để tiếp tục chạy chương trình và bạn hoàn toàn phải chịu trách nhiêm nếu có lỗi như vậy mà không báo IT!" & vbCrLf & _
                                                        "Bấm Cancel để tắt chương trình chờ IT vào sửa !", MsgBoxStyle.OkCancel, "CALVETRO")
                    If result = Windows.Forms.DialogResult.OK Then
                        If System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) Then
                            startProcess(ExeFile)
                            Exit Sub
                        End If
                    Else
                        Application.Exit()
                    End If
                ElseIf My.Computer.Network.IsAvailable = True AndAlso My.Computer.Network.Ping(server_IP) = True AndAlso IO.Directory.Exists(RemoteUri) Then
                    'The Network  true  , ping true  
                    myForm = New Frmautoupdate
                    myForm.Label1.Text = "Đang kiểm tra phiên bản phần mềm, vui lòng chờ trong giây lát!..."
                    ' Counts only the top-level files of the server folder, without subfolders,
                    ' for the label shown before the form starts.
                    Dim numfile As Integer = Directory.GetFiles(RemoteUri).Length
                    If numfile > 1 Then
                        myForm.lb_total.Text = "Total: " & numfile.ToString() & " files."
                    Else
                        myForm.lb_total.Text = "Total: " & numfile.ToString() & " file."
                    End If
                    ' Lets the labels paint before Application.Run takes over the message loop.
                    Application.DoEvents()
                    ' Blocks until the form closes, so Main does no update work itself on this
                    ' branch.
                    Application.Run(myForm)
                ElseIf (My.Computer.Network.IsAvailable = False Or IO.Directory.Exists(RemoteUri) = False) Then
                    Dim result As DialogResult = MsgBox("Không truy cập được vào Server !" & vbCrLf & _
                                                        "Hoặc cấu hình đường dẫn trong file Update.xml sai." & vbCrLf & _
                                                        "Liên hệ IT số 100 Hoặc 200 để kiểm tra quyền truy cập vào các thư mục chia sẻ trên server của máy !" & vbCrLf & _
                                                        "Bấm Ok để tiếp tục chạy chương trình và bạn hoàn toàn phải chịu trách nhiêm nếu có lỗi như vậy mà không báo IT!" & vbCrLf & _
                                                        "Bấm Cancel để tắt chương trình chờ IT vào sửa !", MsgBoxStyle.OkCancel, "CALVETRO")
                    If result = Windows.Forms.DialogResult.OK Then
                        If System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) Then
                            startProcess(ExeFile)
                            Exit Sub
                        End If
                    Else
                        Application.Exit()
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.ToString) '' hien thi bao loi ra man hinh de dung lai 
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Launches the named program from the startup folder with CommandLine as its arguments, unless
    ''' 10 or more processes with that name are already running. It does nothing when the file is
    ''' absent.
    ''' </summary>
    Sub startProcess(ByVal nameprocess As String)
        If System.IO.File.Exists(Application.StartupPath & "\" & nameprocess) Then
            Dim count As Integer = 0 ' bien dem so process dang chay co ten varCheckApp(0 . exe )
            ' Process names carry no extension, so ".exe" is removed and both sides are trimmed
            ' and upper-cased before comparing.
            Dim varCheckApp As String = nameprocess.Replace(".exe", "")
            Dim myprocess As System.Diagnostics.Process
            For Each myprocess In System.Diagnostics.Process.GetProcesses()
                If myprocess.ProcessName.Trim().ToUpper() = varCheckApp.Trim().ToUpper() Then
                    count += 1
                    ' Stops counting at 10, so the check below only needs to see whether the limit
                    ' was reached.
                    If count >= 10 Then Exit Sub  '' so process dang chay la 10 thi thoat khong chay thao tac tiep theo 
                End If
            Next
            If count <= 9 Then  '' neu so process chua dat gia tri thi se xu li them vao 
                Dim prog As New System.Diagnostics.ProcessStartInfo(Application.StartupPath & "\" & nameprocess)
                prog.Arguments = CommandLine
                System.Diagnostics.Process.Start(prog)
            Else  '' khong lam gi het 

            End If
        Else
            '' khong lam gi het
        End If
    End Sub
    ''' <summary>
    ''' Rechecks server access, copies every file on the first install, and otherwise copies newer
    ''' server files before starting the local program.
    ''' </summary>
    Sub ProcessUpdate()

        If My.Computer.Network.IsAvailable = True AndAlso My.Computer.Network.Ping(server_IP) = True AndAlso IO.Directory.Exists(RemoteUri) = False Then
            Dim result As DialogResult = MsgBox("Không truy cập được vào Server !" & vbCrLf & _
                                                "Hoặc cấu hình đường dẫn trong file Update.xml sai." & vbCrLf & _
                                                "Liên hệ IT số 100 Hoặc 200 để kiểm tra quyền truy cập vào các thư mục chia sẻ trên server của máy !" & vbCrLf & _
                                                "Bấm Ok để tiếp tục chạy chương trình và bạn hoàn toàn phải chịu trách nhiêm nếu có lỗi như vậy mà không báo IT!" & vbCrLf & _
                                                "Bấm Cancel để tắt chương trình chờ IT vào sửa !", MsgBoxStyle.OkCancel, "CALVETRO")
            ' If OK is chosen but the local program file is missing, no Exit Sub runs here and
            ' control falls through to the copy steps below; the same holds for the two branches
            ' that follow.
            If result = Windows.Forms.DialogResult.OK Then
                If System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) Then
                    startProcess(ExeFile)
                    Exit Sub
                End If
            Else
                Application.Exit()
                Exit Sub
            End If
        ElseIf (My.Computer.Network.IsAvailable = True AndAlso My.Computer.Network.Ping(server_IP) = False) Then
            Dim result As DialogResult = MsgBox("Không truy cập được vào Server !" & vbCrLf & _
                                                "Hoặc cấu hình đường dẫn trong file Update.xml sai." & vbCrLf & _
                                                "Liên hệ IT số 100 Hoặc 200 để kiểm tra quyền truy cập vào các thư mục chia sẻ trên server của máy !" & vbCrLf & _
                                                "Bấm Ok để tiếp tục chạy chương trình và bạn hoàn toàn phải chịu trách nhiêm nếu có lỗi như vậy mà không báo IT!" & vbCrLf & _
                                                "Bấm Cancel để tắt chương trình chờ IT vào sửa !", MsgBoxStyle.OkCancel, "CALVETRO")
            If result = Windows.Forms.DialogResult.OK Then
                If System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) Then
                    startProcess(ExeFile)
                    Exit Sub
                End If
            Else
                Application.Exit()
                Exit Sub
            End If
        ElseIf My.Computer.Network.IsAvailable = False Then
            Dim result As DialogResult = MsgBox("Không truy cập được vào Server !" & vbCrLf & _
                                                "Hoặc cấu hình đường dẫn trong file Update.xml sai." & vbCrLf & _
                                                "Liên hệ IT số 100 Hoặc 200 để kiểm tra quyền truy cập vào các thư mục chia sẻ trên server của máy !" & vbCrLf & _
                                                "Bấm Ok để tiếp tục chạy chương trình và bạn hoàn toàn phải chịu trách nhiêm nếu có lỗi như vậy mà không báo IT!" & vbCrLf & _
                                                "Bấm Cancel để tắt chương trình chờ IT vào sửa !", MsgBoxStyle.OkCancel, "CALVETRO")
            If result = Windows.Forms.DialogResult.OK Then
                If System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) Then
                    startProcess(ExeFile)
                    Exit Sub
                End If
            Else
                Application.Exit()
                Exit Sub
            End If
        End If
        ' Together with the program file, the presence of any .mdb file in the startup folder
        ' decides whether this is a first install.
        Dim filemdb As String() = System.IO.Directory.GetFiles(Application.StartupPath, "*.mdb")
        Dim WebClient As New Net.WebClient

        ' Neither the program nor a database exists locally, so the whole server tree is copied
        ' recursively and the program is started.
        If Not System.IO.File.Exists(Application.StartupPath & "\" & ExeFile) And filemdb.Length = 0 Then
            Dim numfile As Integer = CopyDirectory(RemoteUri, Application.StartupPath)
            If numfile > 1 Then
                myForm.Label1.Text = "Application update complete " & numfile.ToString() & " files!"
            Else
                myForm.Label1.Text = "Application update complete " & numfile.ToString() & " file!"
            End If
            Application.DoEvents()
            startProcess(ExeFile)
            Exit Sub
        End If

        Application.DoEvents()
        Try
            'copy file' ---- my function : copy file if the server file is newer
            Dim myFiles As New ArrayList
            ' Lists only top-level server files, so subfolders are not refreshed on this path.
            Dim serverFiles() As String = System.IO.Directory.GetFiles(RemoteUri)
            Dim y As Double
            Dim x As Double
            Dim time As DateTime

            ' The progress maximum equals the number of server files, because IncrementProgress is
            ' called once per file, including skipped ones.
            InitProgress(serverFiles.Count)

            'get Cap nhat file moi nhat ko chay 
            Dim Appexename As String = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath).ToUpper
            Dim count_file As Integer = 0
            Dim count_file_copied As Integer = 0
            Dim nameapp As String = ExeFile.Replace(".exe", "")

            For Each item As String In serverFiles
                Dim words As String() = item.Split("\")
                Dim filenames As String = words(words.Length - 1)
                ' Skips database, text and .db files so that local data is not overwritten. It
                ' also skips files matching the updater's own name; InStr returns 0 when the name
                ' does not occur.
                If Right(item, 3).ToUpper <> "MDB" _
                   And Right(item, 3).ToUpper <> "TXT" _
                   And Right(item, 2).ToUpper <> "DB" _
                   And item <> "Thumbs.db" _
                   And InStr(filenames.ToUpper, Appexename) <= 0 Then
                    ' An existing local file is replaced only when the server copy is newer; a
                    ' missing local file is always copied.
                    If System.IO.File.Exists(Application.StartupPath & "\" & filenames) Then ''' file Appname.mdb used by app -> old file 
                        Dim strFileSv As New FileInfo(item)
                        Dim strFilecli As New FileInfo(Application.StartupPath & "\" & filenames)
                        ' Each last-write time is rendered as a digit string and parsed to a
                        ' Double, so a later time gives a larger number and the two can be
                        ' compared directly.
                        x = Convert.ToDouble((File.GetLastWriteTime(strFileSv.ToString())).ToString("yyyyMMddHH24mmss"))
                        If System.IO.File.Exists(strFilecli.ToString()) Then
                            y = Convert.ToDouble((File.GetLastWriteTime(strFilecli.ToString())).ToString("yyyyMMddHH24mmss"))
                        End If

                        ' Only a strictly newer server copy is copied; equal timestamps leave the
                        ' local file alone.
                        If y < x Then
                            count_file += 1
                            Showfilecopied(count_file, item, Application.StartupPath & "\" & filenames)
                        End If
                    Else
                        If System.IO.File.Exists(item) Then
                            count_file += 1
                            Showfilecopied(count_file, item, Application.StartupPath & "\" & filenames)
                        End If

                    End If
                End If

                ' Runs for every server file, including skipped ones, so the bar ends at its
                ' maximum.
                IncrementProgress()
            Next
            myForm.Label1.Text = "Application update complete!"
            Application.DoEvents()

            ' startProcess applies its own running-instance limit before launching.
            startProcess(ExeFile)

        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Copies with overwrite enabled, then shows the running count, using the singular wording when
    ''' it is 1.
    ''' </summary>
    Private Sub Showfilecopied(ByVal count_file As Integer, ByVal pathserver As String, ByVal pathlocal As String)
        System.IO.File.Copy(pathserver, pathlocal, True)
        If count_file > 1 Then
            myForm.lb_copy1.Text = " Copied " & count_file.ToString() & " files!"
        Else
            myForm.lb_copy1.Text = " Copied " & count_file.ToString() & " file!"
        End If
    End Sub
    Private Function GetVersion(ByVal Version As String) As String
        Dim VersionValues() As String
        VersionValues = Split(Version, ".")
        Return String.Format("{0:00000}{1:00000}{2:00000}{3:00000}", _
        Int(VersionValues(0)), Int(VersionValues(1)), _
        Int(VersionValues(2)), Int(VersionValues(3)))
    End Function
    ''' <summary>
    ''' Resets the bar before the maximum is set, so the current value never exceeds a smaller new
    ''' maximum.
    ''' </summary>
    Private Sub InitProgress(ByVal lMax As Long)
        myForm.ProgressBar1.Value = 0
        myForm.ProgressBar1.Maximum = lMax
        Application.DoEvents()
    End Sub
    Private Sub IncrementProgress()
        With myForm.ProgressBar1
            If .Value < .Maximum Then .Value += 1
            ' Percent is value times 100 over maximum, e.g. 3 of 4 gives 75 and shows "75 %". The
            ' DoEvents call keeps the form painting while the copy runs on the UI thread.
            myForm.lbprogress.Text = ((myForm.ProgressBar1.Value * 100) / myForm.ProgressBar1.Maximum).ToString("###") & " %"
            Application.DoEvents()
        End With
    End Sub
    ''' <summary>
    ''' Kills running copies of the main program, up to 20, when the server executable is newer than
    ''' the local one, so the file can be replaced.
    ''' </summary>
    Sub KillAppExe()
        Dim count As Integer = 0 ' bien dem so process dang chay co ten varCheckApp(0 . exe )
        Dim varCheckApp As String = ExeFile.Replace(".exe", "")
        Dim myprocess As System.Diagnostics.Process
        ' Joined without a separator, so this finds the server file only when RemoteUri ends with
        ' a backslash.
        Dim fileserver As String = RemoteUri & ExeFile ' link file tren server 
        Dim fileclient As String = Application.StartupPath & "\" & ExeFile ' path folder + file tren may tinh 
        Dim x As Double
        Dim y As Double
        Dim time As DateTime
        ' If both files exist, y < x means the server copy is newer. If only the server file
        ' exists, y stays 0 and the kill runs. If the server file is missing, both stay 0 and
        ' nothing is killed.
        If System.IO.File.Exists(fileserver) Then
            time = File.GetLastWriteTime(fileserver)
            x = Convert.ToDouble((time.ToString("yyyyMMddHH24mmss")))
            If System.IO.File.Exists(fileclient) Then
                time = File.GetLastWriteTime(fileclient)
                y = Convert.ToDouble((time.ToString("yyyyMMddHH24mmss")))
            End If
        End If
        ' Old File exe 
        If y < x Then
            'Old file
            For Each myprocess In System.Diagnostics.Process.GetProcesses()
                If myprocess.ProcessName.Trim().ToUpper() = varCheckApp.Trim().ToUpper() Then
                    myprocess.Kill()
                    count += 1
                    ' Stops after 20 processes have been killed.
                    If count >= 20 Then Exit Sub  '' so process da tat la 20 thi thoat khong chay thao tac tiep theo 
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same timestamp comparison as KillAppExe, applied to the get_data program.
    ''' </summary>
    Sub Kill_Getdata()
        Dim varCheckApp As String = get_data.Replace(".exe", "")
        Dim myprocess As System.Diagnostics.Process
        Dim fileserver As String = RemoteUri & get_data ' link file tren server 
        Dim fileclient As String = Application.StartupPath & "\" & get_data ' path folder + file tren may tinh 
        Dim x As Double
        Dim y As Double
        Dim time As DateTime
        If System.IO.File.Exists(fileserver) Then
            time = File.GetLastWriteTime(fileserver)
            x = Convert.ToDouble((time.ToString("yyyyMMddHH24mmss")))
            If System.IO.File.Exists(fileclient) Then
                time = File.GetLastWriteTime(fileclient)
                y = Convert.ToDouble((time.ToString("yyyyMMddHH24mmss")))
            End If
        End If
        ' Old File exe 
        If y < x Then
            'Old file
            For Each myprocess In System.Diagnostics.Process.GetProcesses()
                If myprocess.ProcessName.Trim().ToUpper() = varCheckApp.Trim().ToUpper() Then
                    myprocess.Kill()
                    ' Only the first matching process is killed before returning.
                    Exit Sub

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Recursively copies Src into Dest, copying each file that is missing or older at the
    ''' destination, and returns how many files were copied across all levels. Only the top-level
    ''' call drives the progress bar.
    ''' </summary>
    Function CopyDirectory(ByVal Src As String, ByVal Dest As String, Optional ByVal bQuiet As Boolean = False) As Integer
        Dim myFiles As New ArrayList

        If Not System.IO.Directory.Exists(Src) Then
            Throw New IO.DirectoryNotFoundException _
                   ("The directory " & Src & " does not exists")
        End If

        ' Ensures Dest ends with a separator so that file names can be appended directly; an empty
        ' Dest throws at Substring.
        If Dest.Substring(Dest.Length - 1, 1) <> System.IO.Path.DirectorySeparatorChar Then
            Dest &= System.IO.Path.DirectorySeparatorChar
        End If
        If Not System.IO.Directory.Exists(Dest) Then
            System.IO.Directory.CreateDirectory(Dest)
        End If
        Dim myList As String() = System.IO.Directory.GetFileSystemEntries(Src)
        Dim x As Double
        Dim y As Double
        Dim time As DateTime
        ' The maximum counts both files and subfolders at this level, matching the one increment
        ' per entry below.
        If Not bQuiet Then myForm.ProgressBar1.Maximum = myList.Length
        Dim intSubfolderFiles As Integer = 0
        For Each f As String In myList
            If System.IO.Directory.Exists(f) Then
                ' Subfolders are copied quietly, and their copy counts are added to this level's
                ' total.
                intSubfolderFiles += CopyDirectory(f, Dest _
                 & System.IO.Path.GetFileName(f), True)
            Else
                'copy file neu file tren server moi hon
                time = File.GetLastWriteTime(f)
                x = Convert.ToDouble((time.ToString("yyyyMMddHH24mmss")))
                ' Reset for each file so that a missing destination always counts as older.
                y = 0
                If System.IO.File.Exists(Dest & System.IO.Path.GetFileName(f)) Then
                    time = File.GetLastWriteTime(Dest & System.IO.Path.GetFileName(f))
                    y = Convert.ToDouble((time.ToString("yyyyMMddHH24mmss")))
                End If
                ' Old File exe 
                If y < x Then
                    myFiles.Add(f)
                    ' The count passed is this level's own count, so the label restarts from 1
                    ' inside each subfolder.
                    Showfilecopied(myFiles.Count, f, Dest & System.IO.Path.GetFileName(f))
                End If
            End If
            If Not bQuiet Then IncrementProgress()
        Next
        ' Files copied at this level plus all files copied in subfolders.
        Return myFiles.Count() + intSubfolderFiles
    End Function
End Module
