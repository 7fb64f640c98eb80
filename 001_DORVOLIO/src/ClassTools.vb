' Shared helpers for a WinForms program: they read the OS version, public IP and CPU count and
' mail them in a report, and they download files with a status-bar progress display. They also run
' shell commands, ending or renaming processes and machines, writing regional settings to the
' registry, rounding prices to 0.05 steps, zipping with a bundled 7za.exe, and building a sample
' grid. The members are independent except for a few chains: SentMail calls GetOSVer, which calls
' GetOSVersionText and caches its result in GetOSVerStr, and SentMail calls GetIP, which calls
' GetRegPrivate. SevenZip uses Getshortname, which wraps the GetShortPathName import.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports Microsoft.Win32
Imports System.Security.Principal
Imports System.Text

Public Class ClassTools
    ''' <summary>
    ''' Win32 import used by Getshortname; the return value is the length written, and 0 means the
    ''' call failed.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetShortPathName", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Public Shared Function GetShortPathName(<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef lpszLongPath As String, ByVal lpszShortPath As System.Text.StringBuilder, ByVal cchBuffer As Integer) As Integer
    End Function

    Public Shared AppPath As String = Application.StartupPath
    ''' <summary>
    ''' The executable's file name relative to the startup folder, e.g. "C:\App\tool.exe" with
    ''' AppPath "C:\App" becomes "tool.exe".
    ''' </summary>
    Public Shared AppName As String = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName.Replace(AppPath & "\", "")
    ''' <summary>
    ''' Cache filled on the first GetOSVer call and returned unchanged after that.
    ''' </summary>
    Public Shared GetOSVerStr As String = ""
    ''' <summary>
    ''' Read only by GetOSVer, so it must be set before the first call or the cached text keeps the
    ''' "CPU:" form.
    ''' </summary>
    Public Shared is64Bit As Boolean = False

    Public Shared Function GetNETVersionText() As String
        ' Takes only the first character of the runtime version, so "4.0.30319.42000" gives "4".
        GetNETVersionText = Environment.Version.ToString.Substring(0, 1)
    End Function

    Public Shared Function GetOSText() As String
        With System.Environment.OSVersion
            Dim v As Version = .Version
            Select Case .Platform
                Case PlatformID.Win32S
                    Return "3.1"
                Case PlatformID.Win32Windows
                    ' On the 9x platform only the minor number tells 95, 98 and Me apart.
                    Select Case v.Minor
                        Case 0
                            Return "95"
                        Case 10
                            Return "98"
                        Case 90
                            Return "Me"
                    End Select
                Case PlatformID.Win32NT
                    Select Case v.Major
                        Case 3
                            Return "NT 3.51"
                        Case 4
                            Return "NT 4.0"
                        Case 5
                            Select Case v.Minor
                                Case 0
                                    Return "2000"
                                Case 1
                                    Return "XP"
                                Case 2
                                    Return "2003"
                            End Select
                        Case 6
                            ' Every major version 6 release gets this single combined label.
                            Return "V/Win7/Win10"
                    End Select
                Case PlatformID.WinCE
                    Return "CE " & v.Major.ToString & "." & v.Minor.ToString
            End Select
            ' Any platform or version not matched above, such as an unlisted minor number, falls
            ' through the Select to here.
            Return "Unknown"
        End With
    End Function

    Public Shared Function GetOSVersionText() As String
        With System.Environment.OSVersion
            Dim v As Version = .Version
            Dim str = "Win:"
            Select Case .Platform
                Case PlatformID.Win32S
                    Return str & "3.1"
                Case PlatformID.Win32Windows
                    Select Case v.Minor
                        Case 0
                            Return str & "95"
                        Case 10
                            Return str & "98"
                        Case 90
                            Return str & "Me"
                    End Select
                Case PlatformID.Win32NT
                    Select Case v.Major
                        Case 3
                            Return str & "NT 3.51"
                        Case 4
                            Return str & "NT 4.0"
                        Case 5
                            Select Case v.Minor
                                Case 0
                                    Return str & "2000"
                                Case 1
                                    Return str & "XP"
                                Case 2
                                    Return str & "2003"
                            End Select
                        Case 6
                            ' Unlike GetOSText, major version 6 is reported here simply as "10".
                            Return str & "10"
                    End Select
                Case PlatformID.WinCE
                    Return str & "CE " & v.Major.ToString & "." & v.Minor.ToString
            End Select
            Return str & "Unknown"
        End With
    End Function

    Public Shared Function GetOSVer() As String
        ' Returns the cached string when present, so later changes to is64Bit have no effect.
        If GetOSVerStr.Length > 0 Then Return GetOSVerStr
        Dim sys As String = GetOSVersionText()
        If is64Bit Then
            ' No separator is added, so a 64-bit eight-core machine gives "Win:10CPU64:8".
            sys = sys & "CPU64:" & Environment.ProcessorCount
        Else
            sys = sys & "CPU:" & Environment.ProcessorCount
        End If
        GetOSVerStr = sys
        Return sys
    End Function

    Public Shared Function SentMail(Optional ByVal SubjectStr As String = "這是主旨", Optional ByVal BodyStr As String = "信件內容", Optional ByVal mailRecipeter As String = "reports@mailbox.example") As Boolean
        ' Each call adds the OS text and the public IP to the body; GetIP puts "F" here when the
        ' lookup fails.
        BodyStr += "Windows " & GetOSVer() & vbCrLf
        BodyStr += "IP  " & GetIP() & vbCrLf
        ' Line breaks become <br> because the body is sent as HTML.
        BodyStr = BodyStr.Replace(vbCrLf, "<br>")
        Dim mail As New MailMessage()
        With mail
            .IsBodyHtml = True
            .BodyEncoding = System.Text.Encoding.UTF8
            .Body = BodyStr
            .Subject = SubjectStr
            .SubjectEncoding = System.Text.Encoding.UTF8
            .From = New MailAddress("sender@mailhost.example", "通知服务")
            .DeliveryNotificationOptions = DeliveryNotificationOptions.OnSuccess
            .Priority = MailPriority.Normal
            .To.Add(mailRecipeter)
        End With

        Dim client As New SmtpClient
        With client
            .DeliveryMethod = SmtpDeliveryMethod.Network
            .Credentials = New System.Net.NetworkCredential("sender@mailhost.example", "YOUR_SMTP_PASSWORD")
            .Host = "mail.mailhost.example"
            .Port = 25
            ' STARTTLS on the same port, so the login is not sent in clear text.
            .EnableSsl = True
        End With

        Try
            client.Send(mail)
            Return True
        Catch ex As SmtpException
            Return False
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            ' Both objects are disposed whether or not sending succeeded.
            mail.Dispose()
            client.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' 检查字符串是否为Email地址
    ''' </summary>
    ''' <param name="S">字符串</param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Public Shared Function IsEmail(ByVal S As String) As Boolean
        Try
            ' vbNarrow turns full-width characters into half-width ones, so a full-width at sign
            ' counts as "@" in the checks below.
            Dim EmailStr As String = StrConv(S, vbNarrow).Trim
            If EmailStr.Contains("@") = False Then Return False
            If EmailStr.Contains(".") = False Then Return False
            ' 不能含有特殊符号
            Dim sptChars() As Char = "~/+*\?!$%^&()[]<>,".ToCharArray
            Dim chrMail As Char
            ' Any one forbidden character anywhere rejects the address, e.g. "a b(c)@x.y" fails on
            ' "(".
            For Each sptChar As Char In sptChars
                For Each chrMail In EmailStr
                    If sptChar = chrMail Then Return False
                Next
            Next
            ' 是否存在@
            Dim index As Integer = EmailStr.IndexOf("@")
            If index = -1 Then Return False
            ' 是否存在两个或多个@
            If EmailStr.IndexOf("@", index + 1) <> -1 Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Function GetRegPrivate(ByVal url As String, Optional ByVal savepath As String = "") As String
        Try
            ' "F" is the failure marker for no network, an empty reply or any exception, so a
            ' reply whose body is exactly "F" cannot be told apart from a failure.
            If Not My.Computer.Network.IsAvailable Then
                Return "F"
            End If

            Dim request As HttpWebRequest = HttpWebRequest.Create(url)
            Dim response As HttpWebResponse = request.GetResponse()

            Dim dataStream As IO.Stream = response.GetResponseStream()
            ' Decodes with Encoding.Default, the system's ANSI code page, not with the charset the
            ' server declares.
            Dim reader As StreamReader = New StreamReader(dataStream, Encoding.Default)
            Dim responseFromServer As String = reader.ReadToEnd
            dataStream.Close()

            If responseFromServer.Length = 0 Then
                Application.DoEvents()
                Return "F"
            End If

            If savepath.Length > 0 Then
                Try

                Catch ex As Exception
                End Try
            End If

            Return responseFromServer

        Catch ex As Exception
            Return "F"
        End Try
    End Function

    Public Shared Function GetIP() As String
        ' Returns the reply text as it stands, including any trailing newline, or "F" on failure.
        Return GetRegPrivate("http://ipservice.example/ip", "")
    End Function

    Public Shared Sub DownFile(ByVal URL As String, ByVal Filename As String, ByVal Prog As ToolStripProgressBar, ByVal Txt As ToolStripLabel)
        ' Runs on the calling thread; the DoEvents calls in the loop keep the form repainting
        ' while the download blocks.
        Prog.Visible = True
        Dim HttpReq As Net.HttpWebRequest = Net.HttpWebRequest.Create(URL)
        Dim HttpResp As Net.HttpWebResponse = HttpReq.GetResponse()
        ' ContentLength is -1 when the server sends no length; the bar then stays empty.
        Dim size As Long = HttpResp.ContentLength
        Prog.Maximum = CInt(Math.Max(size, 0))
        Const BufferSize = 1024
        '下载文件
        Dim HttpStream As IO.Stream = HttpResp.GetResponseStream()
        Dim FileStream As IO.Stream = New IO.FileStream(Filename, IO.FileMode.Create)
        Dim TotalBytesRead As Long = 0
        Dim BytesRead As Integer
        ' A VB array bound is the upper index, so the buffer holds BufferSize + 1 = 1025 bytes.
        Dim Buffer(BufferSize) As Byte
        BytesRead = HttpStream.Read(Buffer, 0, Buffer.Length)
        Do While BytesRead > 0
            Application.DoEvents()
            FileStream.Write(Buffer, 0, BytesRead)
            TotalBytesRead += BytesRead
            ' Capped at Maximum, since the bytes read can exceed a zero or wrong ContentLength.
            Prog.Value = Math.Min(TotalBytesRead, Prog.Maximum)
            BytesRead = HttpStream.Read(Buffer, 0, Buffer.Length)
            Application.DoEvents()
            ' Dividing by 1024 and then by 102.4 gives tenths of a megabyte; CInt rounds that and
            ' /10 gives one decimal place, e.g. 5,242,880 bytes becomes 50 and then "  5" MB.
            Txt.Text = "下载更新 " & (CInt(TotalBytesRead / 1024 / 102.4) / 10).ToString.PadLeft(3) & "/" & (CInt(size / 1024 / 102.4) / 10).ToString.PadLeft(3) & "MB"
        Loop
        Prog.Visible = False
        ' The file is closed only after the loop, so an exception during the read leaves both
        ' streams open.
        FileStream.Close()
        HttpStream.Close()

    End Sub

    Public Shared Function CMD_line(ByVal Data As String) As String
        Try
            Dim cmd As New System.Diagnostics.Process
            cmd.StartInfo.FileName = "cmd.exe"
            cmd.StartInfo.UseShellExecute = False
            cmd.StartInfo.RedirectStandardInput = True
            cmd.StartInfo.RedirectStandardOutput = True
            cmd.StartInfo.RedirectStandardError = True
            cmd.StartInfo.CreateNoWindow = True
            cmd.Start()
            ' Standard error is read in the background so a full pipe cannot block the shell.
            cmd.BeginErrorReadLine()
            Application.DoEvents()
            ' The command goes to the hidden shell's input, and the following "Exit" ends the
            ' shell so that ReadToEnd below can return.
            cmd.StandardInput.WriteLine(Data)
            cmd.StandardInput.WriteLine("Exit")
            Dim strRst As String = cmd.StandardOutput.ReadToEnd
            cmd.Close()
            Return strRst
        Catch ex As Exception
            ' Any failure to start or talk to the shell returns an empty string.
            Return ""
        End Try
    End Function

    Public Shared Function CMD_line2(ByVal Data As String) As String
        Try
            Dim cmd As New System.Diagnostics.Process
            cmd.StartInfo.FileName = "cmd.exe"
            cmd.StartInfo.UseShellExecute = False
            cmd.StartInfo.RedirectStandardInput = True
            cmd.StartInfo.RedirectStandardOutput = True
            cmd.StartInfo.RedirectStandardError = True
            ' The console window is shown here, unlike CMD_line.
            cmd.StartInfo.CreateNoWindow = False
            cmd.Start()
            cmd.BeginErrorReadLine()
            Application.DoEvents()
            cmd.StandardInput.WriteLine(Data)
            ' No "Exit" is sent, so ReadToEnd returns only once the shell ends; Data must end the
            ' session itself or this call waits.
            Dim strRst As String = cmd.StandardOutput.ReadToEnd
            cmd.Close()
            Return strRst
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Sub KillMultiProc(ByVal AppName As String)
        Dim pArray As System.Diagnostics.Process()
        Dim c As Integer
        Try
            ' GetProcessesByName takes names without an extension, hence ".exe" is removed.
            pArray = System.Diagnostics.Process.GetProcessesByName(AppName.Replace(".exe", ""))
            For Each p In pArray
                c += 1
                ' Only the second process in the returned array is ended; the first and any after
                ' the second are left running.
                If c = 2 Then p.Kill()
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub ChgPcname(ByVal pcname As String)
        Dim Computer As String = "."
        Dim objWMIService, colItems, objItem
        ' "." makes the WMI path point at the local machine.
        objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & Computer & "\root\cimv2")
        colItems = objWMIService.ExecQuery("Select DomainRole from Win32_ComputerSystem")
        For Each objItem In colItems
            ' The rename takes effect only after a restart, which is why the message still shows
            ' the current Name.
            objItem.Rename(pcname)
            MsgBox("目前计算机名称还是" & objItem.Name & vbCrLf & "重启后将变更为新名称")
        Next
    End Sub

    ''' <summary>
    ''' Rounds to 0.05 steps by the hundredths digit: from hlevel up it rounds up to the next tenth,
    ''' from mlevel up it gives .05, below that it drops it. With the default levels 8 or 9 rounds up,
    ''' 3 to 7 gives .05, 0 to 2 drops it. Example: 12.37 gives 12.35, 12.38 gives 12.4, 12.32 gives 12.3.
    ''' </summary>
    Public Shared Function Calc_pricein(ByVal value As Double, Optional ByVal hlevel As Double = 0.08, Optional ByVal mlevel As Double = 0.03, Optional ByVal llevel As Double = 0.02) As Double
        ' Zero returns at once; other values go through the floor and remainder steps below.
        If value = 0 Then Return 0
        Dim intRH As Double
        Dim intrestH As Double
        Dim intrestP As Double
        Dim bPostfix As Double
        intRH = Math.Floor(value)
        intrestH = value - intRH
        ' Keeps the tenths digit of the fraction, e.g. 12.37 gives intRH 12, intrestH about 0.37,
        ' intrestP 0.3 and bPostfix about 0.07.
        intrestP = Math.Floor(intrestH * 10) / 10
        bPostfix = intrestH - intrestP
        ' FormatNumber rounds to two decimals and returns a string that VB converts for the
        ' comparison; this absorbs float error, e.g. 12.38 leaves 0.0799999…, which formats as
        ' "0.08" and so reaches hlevel.
        If FormatNumber(bPostfix, 2, TriState.False, TriState.False, TriState.False) >= hlevel Then
            bPostfix = 0.1
            '0.07 = 0.05
        ElseIf FormatNumber(bPostfix, 2, TriState.False, TriState.False, TriState.False) >= mlevel Then
            bPostfix = 0.05
            '0.01 = 0
        Else
            bPostfix = 0.0
        End If
        Return intRH + intrestP + bPostfix
    End Function

    ''' <summary>
    ''' Same steps as Calc_pricein, comparing the difference cut to two decimals. Negative values floor downward:
    ''' -1.23 gives -2 + 0.7 + 0.05 = -1.25.
    ''' </summary>
    Public Shared Function Calc_aus(ByVal value As Double) As Double
        If value = 0 Then Return 0
        Dim intRH As Double
        Dim intrestH As Double
        Dim intrestP As Double
        Dim bPostfix As Double
        intRH = Math.Floor(value)
        intrestH = value - intRH
        intrestP = Math.Floor(intrestH * 10) / 10
        bPostfix = intrestH - intrestP
        ' The thresholds are fixed at the same values as the defaults of Calc_pricein.
        If FormatNumber(bPostfix, 2, TriState.False, TriState.False, TriState.False) >= 0.08 Then
            bPostfix = 0.1
        ElseIf FormatNumber(bPostfix, 2, TriState.False, TriState.False, TriState.False) >= 0.03 Then
            bPostfix = 0.05
        Else
            bPostfix = 0.0
        End If
        Return intRH + intrestP + bPostfix
    End Function

    Public Shared Function Getshortname(ByVal longname As String) As String
        Dim Shortname As New StringBuilder(256)
        ' The long path must exist, or the call fails, the builder stays empty, and an empty
        ' string is returned.
        GetShortPathName(longname, Shortname, Shortname.Capacity)
        Return Shortname.ToString()
    End Function

    Public Shared Sub SevenZip(ByVal ZipFileName As String, ByVal ZipSourcePath As String, ByVal ZipPassWord As String)
        Dim executing As New Process()
        Try
            Dim exefilepath As String = AppPath & "\cmd\7za.exe"
            ' The short 8.3 form has no spaces, so the executable path needs no quotes.
            exefilepath = Getshortname(exefilepath)
            Dim tmpstr As String
            If ZipPassWord <> "" Then
                ' Builds the 7-Zip command line "a archive source -ppassword"; with an empty
                ' password the -p switch is left out.
                tmpstr = "a " + ZipFileName + " " + ZipSourcePath + " -p" + ZipPassWord
            Else
                tmpstr = "a " + ZipFileName + " " + ZipSourcePath
            End If
            executing.StartInfo.FileName = exefilepath
            executing.StartInfo.Arguments = tmpstr
            executing.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            executing.Start()
            ' Blocks until 7za exits, then checks through Dir that the archive file exists before
            ' writing the debug message.
            executing.WaitForExit()
            executing.Close()
            If Dir(ZipFileName) <> "" Then
                Debug.Write("Zip Complete.")
            End If
        Catch ex As Exception
            Debug.Write(ex.Message)
        End Try

    End Sub

    Public Shared Function GetTextFromResource(ByVal ResourceName As String) As String
        Dim myAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' The name must be the full manifest resource name; an unknown name gives Nothing and the
        ' StreamReader constructor then throws.
        Dim stream As System.IO.Stream = myAssembly.GetManifestResourceStream(ResourceName)
        Dim sr As New System.IO.StreamReader(stream)
        Return sr.ReadToEnd
    End Function

    Public Shared Sub 初始化DGVT(ByVal DataGridView2 As DataGridView)
        '添加button列
        Dim buttoncolumn As New DataGridViewButtonColumn
        buttoncolumn.Name = "btnModify"
        buttoncolumn.HeaderText = "修改"
        ' NullValue is the text a button cell shows while its value is empty.
        buttoncolumn.DefaultCellStyle.NullValue = "修改"
        DataGridView2.Columns.Add(buttoncolumn)
        Dim ComboBoxcolumn As New DataGridViewComboBoxColumn
        ' Cells in this column accept only these item strings; any other value raises the grid's
        ' DataError event.
        ComboBoxcolumn.Items.AddRange("1", "2", "3")
        ComboBoxcolumn.HeaderText = "下拉选择1"
        ComboBoxcolumn.Name = "btnModify2"
        ComboBoxcolumn.Width = 100
        DataGridView2.Columns.Add(ComboBoxcolumn)

        Dim ComboBoxcolumn2 As New DataGridViewComboBoxColumn
        ComboBoxcolumn2.Items.AddRange("c1", "c2", "c3")
        ComboBoxcolumn2.HeaderText = "下拉选择2"
        ComboBoxcolumn2.Name = "btnModify3"
        ComboBoxcolumn2.Width = 100
        DataGridView2.Columns.Add(ComboBoxcolumn2)

        Dim TextColumn1 As New DataGridViewTextBoxColumn
        TextColumn1.HeaderText = "文本"
        TextColumn1.Name = "btnModify4"
        TextColumn1.Width = 100
        DataGridView2.Columns.Add(TextColumn1)
        ' Values are placed by column position: "c1" goes to the button column, "2" and "c3" to
        ' the two combo columns, and the text to the last column.
        DataGridView2.Rows.Add("c1", "2", "c3", "这是文字")
        ' Only the button column of the second row gets a value; the other cells stay empty.
        DataGridView2.Rows.Add("Line2")
    End Sub

    Public Shared Sub 修复时间格式()
        Dim psts() As System.Diagnostics.Process
        Dim sts(4) As String
        sts(0) = "BohaoMarketMan"
        sts(1) = "BohaoServer"
        sts(2) = "BohaoMonitor"
        sts(3) = "BohaoMarket"
        sts(4) = "BohaoControlPanel"
        For Each s In sts
            psts = System.Diagnostics.Process.GetProcessesByName(s) '获取指定的进程组 
            For Each p In psts '关闭进程 
                ' Every running instance of each listed name is ended.
                p.Kill()
            Next
        Next
        ' Kill returns before the processes have fully exited, so the short pause gives them time
        ' to close before the registry writes.
        Threading.Thread.Sleep(200)
        ' Each value is written as a string under the current user's regional settings; the short
        ' date becomes e.g. 2024/3/5 and times use the 24-hour H:mm:ss form.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sCountry", "中国")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sDate", "/")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sCurrency", "¥")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sShortDate", "yyyy/M/d")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "iFirstDayOfWeek", "0")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "iLZero", "1")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "iTimePrefix", "0")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sLongDate16", "dddd', 'MMMM' 'dd', 'yyyy")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sLongDate", "yyyy'年'M'月'd'日'")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sTimeFormat", "H:mm:ss")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sShortTime", "H:mm")
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\International", "sYearMonth", "yyyy'年'M'月'")
    End Sub

    Public Shared Function IsDebugMode() As Boolean
        Dim x As Object = Nothing
        Try
            Debug.Print(x.Name)
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
