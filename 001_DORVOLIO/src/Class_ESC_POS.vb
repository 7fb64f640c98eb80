' Builds receipt-printer command strings and delivers them to a local port, a USB printer, a
' shared Windows printer or a TCP socket. Ticket builders such as PrintTicketEscpos and Prn_txt
' assemble text mixed with control codes, then hand it to ESC_POS_Write. ESC_POS_Write applies the
' Spanish character substitution in TransESpos and picks the route from the shape of the printer
' string. USB instance ids are turned into openable device paths by ReadPrnGUIDKey before
' CreateFile opens them. The small builder subs append to the shared OutputData buffer, so Prn_txt
' clears it, adds its sections in order and sends it before another ticket may start.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.Sockets

Public Class Class_ESC_POS

    ''' <summary>
    ''' The ANSI CreateFile opens a port or device path as a raw handle and returns -1 when it
    ''' fails, which the callers test with ToInt32. Share mode 0 is passed everywhere, so an open
    ''' handle keeps other openers out until CloseHandle or the wrapping FileStream releases it.
    ''' </summary>
    Public Declare Ansi Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
    ''' <summary>
    ''' The high bit makes this Integer negative; joined with GENERIC_WRITE by Or it still forms the
    ''' read/write access mask the API expects.
    ''' </summary>
    Public Const GENERIC_READ As Integer = &H80000000I
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const OPEN_EXISTING As Integer = 3
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Boolean

    ''' <summary>
    ''' Control characters that get concatenated into command strings; ESC and GS start most
    ''' commands, and NUL ends barcode data and resets the character size.
    ''' </summary>
    Public Const CRLF = Chr(13) + Chr(10)
    Public Const ESC = Chr(&H1B)
    Public Const GS = Chr(&H1D)
    Public Const NUL = Chr(0)
    Public Const LF = Chr(&HA)
    Public Const FS = Chr(&H1C)
    Public Const FF = Chr(&HC)
    Public Const DLE = Chr(&H10)
    Public Const EOT = Chr(&H4)

    ''' <summary>
    ''' Mode bytes for GS V ('A' and 'B'); both take a following feed amount, which Cut sends from
    ''' its lines argument.
    ''' </summary>
    Public Const CUT_FULL = 65
    Public Const CUT_PARTIAL = 66

    Public Const FONT_A = 0
    Public Const FONT_B = 1
    Public Const FONT_C = 2

    Public Const IMG_DEFAULT = &H0
    Public Const IMG_DOUBLE_WIDTH = &H1
    Public Const IMG_DOUBLE_HEIGHT = &H2

    Public Const JUSTIFY_LEFT = 0
    Public Const JUSTIFY_CENTER = 1
    Public Const JUSTIFY_RIGHT = 2

    ''' <summary>
    ''' Bit flags for ESC ! that can be combined with Or; for example MODE_EMPHASIZED Or
    ''' MODE_DOUBLE_HEIGHT is 8 + 16 = 24, giving bold double-height text.
    ''' </summary>
    Public Const MODE_FONT_A As Integer = 0
    Public Const MODE_FONT_B As Integer = 1
    Public Const MODE_EMPHASIZED As Integer = 8
    Public Const MODE_DOUBLE_HEIGHT As Integer = 16
    Public Const MODE_DOUBLE_WIDTH As Integer = 32
    Public Const MODE_UNDERLINE As Integer = 128

    Public Const QR_ECLEVEL_L = 0
    Public Const QR_ECLEVEL_M = 1
    Public Const QR_ECLEVEL_Q = 2
    Public Const QR_ECLEVEL_H = 3

    Public Const QR_MODEL_1 = 1
    Public Const QR_MODEL_2 = 2
    Public Const QR_MICRO = 3

    Public Const STATUS_PRINTER = 1
    Public Const STATUS_OFFLINE_CAUSE = 2
    Public Const STATUS_ERROR_CAUSE = 3
    Public Const STATUS_PAPER_ROLL = 4
    Public Const STATUS_INK_A = 7
    Public Const STATUS_INK_B = 6
    Public Const STATUS_PEELER = 8

    Public Const UNDERLINE_NONE = 0
    Public Const UNDERLINE_SINGLE = 1
    Public Const UNDERLINE_DOUBLE = 2
    ''' <summary>
    ''' Symbology codes for the GS k form that takes a length byte; 73 is the same "I" byte that
    ''' PrintTicketEscpos writes for its CODE128 barcodes.
    ''' </summary>
    Public Const BARCODE_UPCA = &H41
    Public Const BARCODE_UPCE = &H42
    Public Const BARCODE_JAN13 = &H43
    Public Const BARCODE_JAN8 = &H44
    Public Const BARCODE_CODE39 = &H45
    Public Const BARCODE_ITF = &H46
    Public Const BARCODE_CODABAR = &H47
    Public Const BARCODE_CODE93 = &H48
    Public Const BARCODE_CODE128 = &H49

    Public Const BARCODE_TEXT_NONE = 0
    Public Const BARCODE_TEXT_ABOVE = 1
    Public Const BARCODE_TEXT_BELOW = 2

    ''' <summary>
    ''' Feed-and-cut command, GS V 'A' with a feed of 1, appended at the end of the test barcode
    ''' pages.
    ''' </summary>
    Public Const Prn_Cut As String = Chr(&H1D) & Chr(&H56) & Chr(&H41) & Chr(1)
    Public Shared CFG_PrinterED As String

    ''' <summary>
    ''' Folder under the user's temp directory where ESC_POS_Write writes prnfile.txt for
    ''' shared-printer jobs.
    ''' </summary>
    Public Shared AppTempPath As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\RennonoPOS"
    ''' <summary>
    ''' ListAllPorts replaces this with a new, larger array on every call.
    ''' </summary>
    Public Shared LocalPorts(5) As String
    ''' <summary>
    ''' Shared command buffer that Initialize, the Set* subs, Text, Feed and Cut append to; Prn_txt
    ''' empties it at the start of each ticket.
    ''' </summary>
    Public Shared OutputData As String = ""
    ''' <summary>
    ''' When False, PrintTicketEscpos returns an empty string at once and prints nothing.
    ''' </summary>
    Public Shared ReadOnly PrintTicket As Boolean = True
    ''' <summary>
    ''' PrintTicketEscpos reads these by index: 0 shop name, 1 second name, 2 and 3 joined into the
    ''' tax line, 4 to 9 address, city, region, postal code, phone and fax, and 10 to 12 footer
    ''' texts.
    ''' </summary>
    Public Shared ReadOnly TitleString() As String = {"CompanyName", "CompanyName2", "NIF:", "TaxNo", "Address", "City", "Region", "PostalCode", "Phone", "Fax", "foot_txt", "foot_txt2", "foot_txt3"}
    ''' <summary>
    ''' Selects the date layout in PrintTicketEscpos: 0 custom d/M/yyyy, 1 the "g" format, 2 the "f"
    ''' format.
    ''' </summary>
    Public Shared ReadOnly DateFormat As Integer = 1
    Public Shared ReadOnly OrderSaveTime As Boolean = False
    Public Shared ReadOnly TicketPrintHead1 As Boolean = False

    Public Shared ReadOnly PrnHead1 As Boolean = False
    Public Shared ReadOnly PrnHead2 As Boolean = False
    Public Shared ReadOnly PrnHead2WhenFac As Boolean = False
    Public Shared ReadOnly PrnNifAlways As Boolean = False

    ''' <summary>
    ''' When non-empty, PrintTicketEscpos appends this as a CODE128 barcode and then clears it,
    ''' unless ValeUseOtherTicket is True.
    ''' </summary>
    Public Shared barcodeNo As String = ""
    Public Shared ReadOnly PRINT_PREVIEW As Boolean = False
    Public Shared ReadOnly ValeUseOtherTicket As Boolean = False
    ''' <summary>
    ''' Appended once as a CODE128 barcode by PrintTicketEscpos and then cleared.
    ''' </summary>
    Public Shared ParkingBarcodeExitTxt As String = ""
    ''' <summary>
    ''' Upper bound of the footer loop in PrintTicketEscpos; 0 To 4 yields five blank lines.
    ''' </summary>
    Public Shared ReadOnly NumericUpDownEndTicket As Integer = 4

    Public Shared Function ListAllPorts() As String()
        ' The usbprint Enum key holds a Count value plus one value per printer, named "0", "1" and
        ' so on.
        Dim usbCount As String = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\usbprint\Enum", "Count", "0"), String)
        ' The upper bound is USB count + serial count + 5; with 2 USB entries and 1 COM port it is
        ' 8, the five fixed names take 0 to 4, the USB entries 5 and 6, and the COM port 7.
        ReDim LocalPorts(CDbl(usbCount) + My.Computer.Ports.SerialPortNames.Count() + 5)
        LocalPorts(0) = "LPT1"
        LocalPorts(1) = "LPT2"
        LocalPorts(2) = "USB"
        LocalPorts(3) = "Pi"
        LocalPorts(4) = "\\网络打印机"
        Dim sKey As String
        ' Starts at the last fixed slot because every entry below pre-increments before storing.
        Dim index As Integer = 4
        If CDbl(usbCount) > 0 Then
            Dim i As Integer
            For i = 0 To CInt(usbCount) - 1
                ' Each value is a device instance string; the write paths resolve strings
                ' containing USB\VID through ReadPrnGUIDKey.
                sKey = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\usbprint\Enum", CType(i, String), "0"), String)
                index += 1
                LocalPorts(index) = sKey
            Next
        End If

        For Each comPort As String In My.Computer.Ports.SerialPortNames()
            index += 1
            LocalPorts(index) = comPort
        Next
        Return LocalPorts
    End Function
    ''' <summary>
    ''' POS测试打印
    ''' </summary>
    ''' <param name="Details"></param>
    ''' <param name="date1"></param>
    ''' <param name="date2"></param>
    ''' <param name="TaxNoWW"></param>
    ''' <returns></returns>
    Public Shared Function PrintTicketTest(Details As String, date1 As Date, date2 As Date, TaxNoWW As Boolean, Optional ByVal PrinterType As String = "SPR-350", Optional ByVal PrnOneLineWords As Integer = 42, Optional ByVal prn_LPTFont As Integer = 42, Optional ByVal prnTicketFootNvLogo As Boolean = False, Optional ByVal PrnHead As Integer = 0) As String
        ' Builds a sample ticket from fixed shop data, a Chinese test line and the given Details,
        ' and returns it without sending it anywhere.
        Dim strOutputData As String = ""
        Dim PrinterTitle = ""
        Try
            ' Unknown printer types show a prompt and fall back to the first type.
            Select Case PrinterType
                Case "SPR-350"
                    PrinterTitle = "SRP350"
                Case "SPR-270"
                    PrinterTitle = "SRP270"
                Case Else
                    MsgBoxDS("未选择打印机类型,使用默认类型SRP350", "系统提示")
                    PrinterTitle = "SRP350"
            End Select
        Catch ex As Exception
        End Try
        Dim Entraga = "Entraga"
        Dim Visa = "Visa"
        Dim PagarVale = "Pagar a Vale"
        Dim TransferirVale = "Transferir a Vale"
        Dim Cambio = "Cambio"
        Dim Fecha = "Fecha.Hora"
        Dim Numero = "  No."
        Dim Numerofacture = "Num.Factura"
        Dim Numerovale = "Num.Vale"
        Dim Total = "Total"
        Dim Base = "Base"
        Dim IVA = "IVA Impuesto"
        Dim TelMesa = "Tel/Tabla"
        Dim Imp = "  Imp.:"

        ' The label texts set above are replaced here with their French wording.
        Try
            Entraga = "Eepeces"
            Visa = "CB/Cheque"
            PagarVale = "Bon"
            Cambio = "A Rendre"
            Fecha = "Date"
            Numero = "Commande"
            Numerofacture = "Facture"
            Numerovale = "Bon"
            Total = "Ttc"
            Base = "Dont HT"
            IVA = "Dont TVA 19.60%"
            TelMesa = "Tel/Table"
        Catch ex As Exception
            MsgBoxDS("Select Lang Err" & ex.Message, "系统提示")
        End Try
        Dim ShopFullname = "Shop name"
        Dim niName = "nic name"
        Dim NifInfo = "NIF B00000000"
        Dim Adresse = "calle sol,5"
        Dim Cpostal = "madrid"
        Dim Ville = "Madrid"
        Dim CodePostal = "28000"
        Dim Tel = "910000000"
        Dim Fax = ""
        Dim foot_txt = "gracias por xxx"
        Dim nva325 = ""
        Dim nva270 = ""
        Dim foot_txt3 = ""
        ' Hour and minute are not padded, so at 9:05 this reads "  9:5".
        Dim datetxt = "  " & Now.Hour & ":" & Now.Minute
        Dim date3, date4 As String
        date3 = ""
        date4 = ""
        Try
            ' Dashes become slashes so that cultures using dash separators still print d/M/yyyy
            ' with slashes.
            date3 = Format(date1, "d/M/yyyy")
            date3 = date3.Replace("-", "/")
            date4 = Format(date2, "d/M/yyyy")
            date4 = date4.Replace("-", "/")
        Catch ex As Exception
        End Try
        ' The current time replaces "0:00" only when it is found after the first character.
        If date3.IndexOf("0:00") > 0 Then
            date3 = date3.Replace("0:00", datetxt)
            date4 = date4.Replace("0:00", datetxt)
        End If
        Try
            Dim MonLine = ""
            ' Divider lines are PrnOneLineWords characters wide; 42 gives 42 dashes or equals
            ' signs.
            MonLine = MonLine.PadRight(PrnOneLineWords, "-")
            Dim MonLine41 = ""
            MonLine41 = MonLine41.PadRight(PrnOneLineWords, "=")
            Try
                ' GS ! with prn_LPTFont sizes the shop name, and GS ! NUL right after it restores
                ' normal size for the lines that follow.
                strOutputData = strOutputData & GS & "!" & Chr(prn_LPTFont) & ShopFullname & vbCrLf & GS & "!" & vbNullChar
                If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                strOutputData = strOutputData & NifInfo & CRLF
                strOutputData = strOutputData & Adresse & "," & Cpostal & CRLF
                strOutputData = strOutputData & CodePostal & " " & Ville & CRLF
                Try
                    ' Length acts as a Boolean here, so a zero-length phone or fax skips its part.
                    If Tel.Length Then
                        strOutputData = strOutputData & "Tel. " & Tel
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Fax.Length Then
                        strOutputData = strOutputData & "  Fax. " & Fax
                    End If
                Catch ex As Exception
                End Try
                strOutputData = strOutputData & CRLF
                strOutputData = strOutputData & MonLine41 & CRLF

                strOutputData = strOutputData & Fecha & ": " & date3
                ' For a date range, datetxt is stripped from everything built so far before "  -
                ' " and the second date are appended.
                If date3 <> date4 Then
                    strOutputData = strOutputData.Replace(datetxt, "") & "  -  " & date4
                End If
                ' The computer name is printed so the ticket shows which terminal produced it.
                strOutputData = strOutputData & Imp & My.Computer.Name & CRLF
                strOutputData = strOutputData & CRLF
            Catch ex As Exception
                MsgBoxDS("POS Ticket Head", "系统提示")
            End Try
            strOutputData = strOutputData & vbCrLf & "CHINESE 中文测试" & vbCrLf
            strOutputData = strOutputData & Details & CRLF

            Dim InitPrinter = ESC + "@"
            Dim FootSpace = ""
            Try
                ' Four blank lines before the cut, so the printed text clears the cutter.
                For j As Integer = 0 To 3
                    FootSpace = FootSpace & CRLF
                Next
            Catch ex As Exception
            End Try

            If prnTicketFootNvLogo Then
                strOutputData = PrnNVlogo(strOutputData)
            End If

            ' ESC @ at the front clears any formatting left from an earlier job; GS V NUL at the
            ' end cuts after the blank lines.
            strOutputData = InitPrinter & strOutputData & FootSpace & vbCrLf & vbCrLf & GS & "V" & vbNullChar
            ' The Spanish substitution runs over the finished string, so it also covers the fixed
            ' shop data.
            strOutputData = TransESpos(strOutputData)
            Return strOutputData
        Catch ex As Exception
            ' On failure a message is shown and whatever was built so far is returned.
            MsgBoxDS("LPT Ticket ERR" & ex.Message, "系统提示")
        End Try
        Return strOutputData
    End Function

    ''' <summary>
    ''' Always shows a single OK button and returns the MsgBoxResult as an Integer.
    ''' </summary>
    Public Shared Function MsgBoxDS(ByVal InfoChn As String, Optional ByVal Infotitle As String = "系统提示") As Integer
        Return MsgBox(InfoChn, MsgBoxStyle.OkOnly, Infotitle)
    End Function
    ''' <summary>
    ''' pos点打印logo
    ''' </summary>
    ''' <param name="strOutputData"></param>
    ''' <returns></returns>
    Public Shared Function PrnNVlogo(ByVal strOutputData As String) As String
        ' Every byte is below 128, so ASCII decoding maps each one to the same character and the
        ' four command bytes pass through the string unchanged.
        Dim usa As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
        '打印logo
        strOutputData = strOutputData & usa.GetString(New Byte() {28, 112, 1, 0})
        Return strOutputData
    End Function
    ''' <summary>
    ''' 在注册表中搜索出打印机对应GUID串号,最后用 CreateFile返回正确的路径名
    ''' </summary>
    ''' <param name="UsbName"></param>
    ''' <returns></returns>
    Public Shared Function ReadPrnGUIDKey(UsbName As String) As String
        ' Returns an openable device path, or one of the marker strings "NULL", a path ending in
        ' "FALSE" or an "ERR:" message; callers pass the result straight to CreateFile, which then
        ' returns -1 for the markers.
        Try
            'SYSTEM\CurrentControlSet\Control\DeviceClasses{28d78fad-5a12-11d1-ae5b-0000f803a8c2}
            '-1 means that it was unable to open
            Dim UsbNameUsb = UsbName
            Dim sPath As String = ""
            ' Turns an instance id such as "USB\VID_1234&PID_5678\7&1" into
            ' "##?#USB#VID_1234&PID_5678#7&1", the form used in device-interface subkey names.
            UsbName = "##?#" & Replace(UsbName, "\", "#")
            Dim regKey As Microsoft.Win32.RegistryKey

            ' The key is opened with write access, which needs administrator rights; a refusal
            ' ends in the outer Catch and its ERR message.
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\DeviceClasses", True)
            If regKey.SubKeyCount > 0 Then
                Dim GUIDArr = regKey.GetSubKeyNames()
                ' The class names are read before this loop starts, so closing the parent key on
                ' the first pass does not disturb it.
                For i = 0 To GUIDArr.GetLength(0) - 1
                    regKey.Close()
                    regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\DeviceClasses\" & GUIDArr(i).ToString(), True)
                    If regKey.SubKeyCount > 0 Then
                        Dim GUIDArr2 = regKey.GetSubKeyNames()
                        For j = 0 To GUIDArr2.GetLength(0) - 1
                            ' Every device class is searched, and any interface subkey whose name
                            ' contains the converted id counts as a match.
                            If Not GUIDArr2(j).ToString().IndexOf(UsbName) = -1 Then
                                ' The "#" child of the matching interface subkey holds its
                                ' SymbolicLink value.
                                Dim path1 = regKey.Name & "\" & GUIDArr2(j).ToString & "\#"
                                sPath = CType(My.Computer.Registry.GetValue(path1, "SymbolicLink", ""), String)
                                Try
                                    ' The probe's handle is closed at once: it opens the port exclusively.
                                    Dim probe As IntPtr = CreateFile(sPath, GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
                                    ' A link that cannot be opened is skipped and the search goes
                                    ' on; the first one that opens is returned.
                                    If probe.ToInt32 = -1 Then
                                    Else
                                        CloseHandle(probe)
                                        Return sPath
                                    End If
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                    End If
                Next
            End If
            ' Fallback when no interface matched or opened: the SymbolicName stored under the
            ' device's Enum entry.
            Dim GUIDESCregPath = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Enum\" & UsbNameUsb & "\Device Parameters"
            sPath = CType(My.Computer.Registry.GetValue(GUIDESCregPath, "SymbolicName", ""), String)
            ' In VB a String compared with Nothing is also equal when it is empty, so both a
            ' missing key and an empty value return "NULL".
            If sPath = Nothing Then
                Return "NULL"
            End If
            If sPath.Length > 0 Then
                Try
                    Dim probe As IntPtr = CreateFile(sPath, GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
                    If probe.ToInt32 = -1 Then
                        ' Keeps the text up to and including the first "}", dropping anything
                        ' after the interface GUID, and retries the open once.
                        sPath = sPath.Substring(0, sPath.IndexOf("}") + 1)
                        probe = CreateFile(sPath, GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
                        If probe.ToInt32 = -1 Then
                            Return (sPath & "FALSE")
                        Else
                            CloseHandle(probe)
                            Return sPath
                        End If
                    Else
                        CloseHandle(probe)
                        Return sPath
                    End If
                Catch ex As Exception
                End Try
            End If
            Return sPath
        Catch ex As Exception
            ' The message points the user at running with administrator rights.
            Return "ERR:Use Administrator .使用管理员权限执行本程序" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' ESC p with pin 0 or 1 sent as '0' or '1' (48 + pin) and both times halved because each unit
    ''' is 2 ms: 120 and 240 become 60 and 120.
    ''' </summary>
    Public Shared Function Pulse(Optional pin As Integer = 0, Optional on_ms As Integer = 120, Optional off_ms As Integer = 240) As String
        Return ESC & "p" & Chr(pin + 48) & Chr(on_ms / 2) & Chr(off_ms / 2)
    End Function

    ''' <summary>
    ''' Sends text straight to a port or USB printer and reports failure only through message boxes.
    ''' </summary>
    Public Shared Sub Prntxt(ByVal pentxt As String, Optional ByVal PrinterNameOrPort As String = "LPT1")
        Dim usbPort As IntPtr
        Dim UsbName = PrinterNameOrPort
        Try
            ' USB instance ids are first resolved to a device path that CreateFile can open.
            If Not (UsbName.ToUpper.IndexOf("USB\VID") = -1) Then
                UsbName = ReadPrnGUIDKey(UsbName)
            End If
            usbPort = CreateFile(UsbName, GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
        Catch ex As Exception
            ' Any exception while resolving or opening falls back to LPT1.
            usbPort = CreateFile("LPT1", GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
        End Try
        Dim PrnError As String
        Try
            If usbPort.ToInt32() = -1 Then
                PrnError = "打开端口异常"
                MsgBoxDS(PrnError, "系统提示")
                Exit Sub
            End If
            Dim monFile As FileStream
            Dim sr As StreamReader
            Dim sw As StreamWriter
            ' The FileStream takes the raw handle, so closing it also closes the device.
            monFile = New FileStream(usbPort, FileAccess.ReadWrite)
            sr = New StreamReader(monFile)
            ' Encoding.Default decides how non-ASCII text such as Chinese becomes bytes on this
            ' path.
            sw = New StreamWriter(monFile, System.Text.Encoding.Default)
            sw.Write(pentxt) '支持中文返回

            ' Closing the writer flushes the buffered text to the device.
            sw.Close()
            monFile.Close()
        Catch ex As Exception
            MsgBoxDS("没有连接打印机！", "系统提示")
        End Try
    End Sub

    ''' <summary>
    ''' Prints a test page with a fixed sample ITF barcode followed by one built from the caller's
    ''' digits, then cuts.
    ''' </summary>
    Public Shared Sub Prn_barcodeITF25(ByVal BARCODE_ITF_STR As String, Optional height As Integer = 1, Optional ByVal PrinterNameOrPort As String = "LPT1")
        'http://zonerich.net/esc_pos_command/barcode-command.html
        'barcode
        Dim ESCPOSTxt As String = ""
        ESCPOSTxt = ESCPOSTxt & ESC & "@" 'initialization
        ESCPOSTxt = ESCPOSTxt & ESC & "E" & Chr(1) 'Setting bold
        ESCPOSTxt = ESCPOSTxt & "RENNONO  "
        ESCPOSTxt = ESCPOSTxt & ESC & "E" & Chr(0) 'Setting bold
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)   '走纸 I.E. feed
        ' GS h sets the bar height in dots; GS k 5 with NUL-terminated data is ITF, which encodes
        ' digit pairs, and the fixed sample has 14 digits.
        ESCPOSTxt = ESCPOSTxt & GS & "h" & Chr(height) & GS & "k" & Chr(5) & "06902083887407" & Chr(0)
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)   '走纸 I.E. feed
        ' ESC @ resets the height set above, so the second barcode prints at the printer's default
        ' height.
        ESCPOSTxt = ESCPOSTxt & ESC & "@"

        ESCPOSTxt = ESCPOSTxt & ESC & "a" & Chr(1)
        ESCPOSTxt = ESCPOSTxt & "TEST BARCODE_ITF : " & BARCODE_ITF_STR
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)   '走纸 I.E. feed
        ' ITF needs an even number of digits, so BARCODE_ITF_STR must have one as well.
        ESCPOSTxt = ESCPOSTxt & GS & "k" & Chr(5) & BARCODE_ITF_STR & Chr(0)
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)   '走纸 I.E. feed

        ESCPOSTxt = ESCPOSTxt & Prn_Cut

        ' The cut command is the last thing sent, after the final feed.
        Prntxt(ESCPOSTxt, PrinterNameOrPort)
    End Sub
    ''' <summary>
    ''' ITF253of5
    ''' </summary>
    ''' <param name="BARCODE_ITF_STR"></param>
    ''' <param name="height"></param>
    ''' <param name="PrinterNameOrPort"></param>
    ''' <returns></returns>
    Public Shared Function BarcodeITF25(ByVal BARCODE_ITF_STR As String, Optional height As Integer = 1, Optional ByVal PrinterNameOrPort As String = "LPT1") As String
        'http://zonerich.net/esc_pos_command/barcode-command.html
        'barcode
        Dim ESCPOSTxt As String = ""
        ' Returns a centered ITF barcode block for the caller to embed in a larger job or send.
        ESCPOSTxt = ESCPOSTxt & ESC & "@" 'initialization

        ESCPOSTxt = ESCPOSTxt & ESC & "a" & Chr(1)
        ESCPOSTxt = ESCPOSTxt & GS & "k" & Chr(5) & BARCODE_ITF_STR & Chr(0)
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)   '走纸 I.E. feed
        Return ESCPOSTxt
    End Function

    Public Shared Sub Prn_barcode_test(Optional ByVal PrinterNameOrPort As String = "LPT1")
        'http://zonerich.net/esc_pos_command/barcode-command.html
        'barcode
        Dim ESCPOSTxt As String = ""
        ' Test page with two barcode symbologies: GS k 4 is CODE39 and GS k 5 is ITF, both
        ' NUL-terminated.
        ESCPOSTxt = ESCPOSTxt & ESC & "@"
        ESCPOSTxt = ESCPOSTxt & ESC & "E" & Chr(1)
        ESCPOSTxt = ESCPOSTxt & "FOO CORP Ltd."
        ESCPOSTxt = ESCPOSTxt & ESC & "E" & Chr(0)
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)
        ESCPOSTxt = ESCPOSTxt & "Receipt for whatever"
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(&H4)
        ESCPOSTxt = ESCPOSTxt & ESC & "a" & Chr(1)
        ESCPOSTxt = ESCPOSTxt & ESC & "@"

        ESCPOSTxt = ESCPOSTxt & GS & "k" & Chr(4) & "987654321" & Chr(0)
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)
        ESCPOSTxt = ESCPOSTxt & GS & "k" & Chr(5) & "06902083887407" & Chr(0)
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)
        ' The asterisks are sent as part of the CODE39 data.
        ESCPOSTxt = ESCPOSTxt & GS & "k" & Chr(4) & "*552233*" & Chr(0)
        ESCPOSTxt = ESCPOSTxt & "FOO CORP Ltd."
        ESCPOSTxt = ESCPOSTxt & "Receipt for whatever"
        ESCPOSTxt = ESCPOSTxt & ESC & "d" & Chr(1)

        ESCPOSTxt = ESCPOSTxt & Prn_Cut

        Prntxt(ESCPOSTxt, PrinterNameOrPort)
    End Sub

    'Print Title
    Public Function PosTitleStr(justification As Integer, bold As Boolean, fontsize As Integer, str1 As String) As String
        ' An instance method, so it needs an object of this class; it builds a self-contained
        ' block that starts with ESC @.
        Dim PrinterData As String
        PrinterData = ESC & "@" 'initialization
        If bold = True Then
            PrinterData = PrinterData & ESC & "E" & Chr(1) 'Setting bold
        End If
        ' Values outside 0 to 2 leave the alignment as the reset left it.
        Select Case justification
            Case 0
                PrinterData = PrinterData & ESC & "a" & Chr(0) 'Setting for left align
            Case 1
                PrinterData = PrinterData & ESC & "a" & Chr(1) 'Setting for center align
            Case 2
                PrinterData = PrinterData & ESC & "a" & Chr(2) 'Setting for right align
        End Select

        ' The fontsize byte is sent as GS !, whose high nibble is width minus one and low nibble
        ' height minus one; 17 doubles both.
        If fontsize <> 0 Then
            PrinterData = PrinterData & GS & "!" & Chr(fontsize) &
            str1 & GS & "!" & vbNullChar
        Else
            PrinterData = PrinterData & str1
        End If
        ' Bold is turned off before the closing feed and ESC @ reset, so the next block starts
        ' from default formatting.
        If bold = True Then
            PrinterData = PrinterData & ESC & "E" & Chr(0) 'Setting bold back to off
        End If
        '换行文字
        PrinterData = PrinterData & ESC & "d" & Chr(1) & ESC & "@"
        Return PrinterData
    End Function
    ''' <summary>
    ''' IPv4 only; IPAddress.Parse throws on a host name, and the exception text is returned.
    ''' </summary>
    Public Shared Function SocketPrn0(ByVal msg As String, ByVal ipadress As String, Optional port As Integer = 9100) As String
        Try
            ' 1 创建Socket
            Dim socket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' 2 连接Server
            Dim point As IPEndPoint = New IPEndPoint(IPAddress.Parse(ipadress), port)
            ' The message is ASCII-encoded before sending, which turns every character above 127
            ' into '?', so only plain 7-bit commands survive this path.
            socket.Connect(point)
            ' 3 发送数据
            socket.Send(System.Text.Encoding.ASCII.GetBytes(msg))
            ' 4 关闭Socket
            socket.Close()
            ' "Send!" only means the bytes were handed to the socket; errors return the exception
            ' message instead.
            Return "Send!"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    '西班牙字符转换
    Public Shared Function TransESpos(strOutputData As String) As String
        ' Each letter becomes ESC R 7, the ASCII slot that carries it in character set 7, and ESC
        ' R 0 to switch back; "niño" becomes "ni", ESC R 7, "|", ESC R 0, "o".
        strOutputData = strOutputData.Replace("ñ", ESC & "R" & Chr(7) & "|" & ESC & "R" & Chr(0))
        strOutputData = strOutputData.Replace("Ñ", ESC & "R" & Chr(7) & "\" & ESC & "R" & Chr(0))
        strOutputData = strOutputData.Replace("¡", ESC & "R" & Chr(7) & "[" & ESC & "R" & Chr(0))
        strOutputData = strOutputData.Replace("¿", ESC & "R" & Chr(7) & "]" & ESC & "R" & Chr(0))
        Return strOutputData
    End Function
    Public Shared Function SocketPrn(ByVal msg As String, ByVal ipadress1 As String, Optional port As Integer = 9100) As String
        Try
            ' "name:9101" splits into host "name" and port 9101, the port text being converted to
            ' Integer implicitly.
            If ipadress1.IndexOf(":") > 0 Then
                port = ipadress1.Split(":"c)(1)
                ipadress1 = ipadress1.Split(":"c)(0)
            End If
            Dim Point1 As IPEndPoint
            ' Anything not recognised as a dotted address goes through DNS, and the first address
            ' returned is used.
            If Not IsCorrenctIP(ipadress1) Then
                Dim entry As IPHostEntry = Dns.GetHostEntry(ipadress1)
                Dim ips As IPAddress() = entry.AddressList
                Point1 = New IPEndPoint(ips(0), port)
            Else
                ' The socket is created for the endpoint's own address family, so a resolved IPv6
                ' address also works.
                Point1 = New IPEndPoint(IPAddress.Parse(ipadress1), port)
            End If
            ' 1 创建Socket
            Using socket As Socket = New Socket(Point1.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                ' 2 连接Server
                socket.Connect(Point1)
                ' 3 发送数据
                socket.Send(System.Text.Encoding.GetEncoding("GB2312").GetBytes(msg))
                ' 4 关闭Socket
                socket.Close()
            End Using
            ' The text went out as GB2312 bytes, unlike the Default encoding used for local ports,
            ' so Chinese characters are sent as GB2312 double-byte codes.
            Return "Send!"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ' 验证是否为正确的IP
    Public Shared Function IsCorrenctIP(ByVal strIP As String) As Boolean
        ' The pattern has no anchors, so IsMatch is True when four dot-separated numeric groups
        ' appear anywhere in the string.
        Dim ptn As String = "(\d{1,2}|1 \d\d|2[0-4]\d|25[0-5])\." _
& "(\d{1,2}|1\d\d|2[0-4]\d|25[0-5])\." _
& "(\d{1,2}|1\d\d|2[0-4]\d|25[0-5])\." _
& "(\d{1,2}|1\d\d|2[0-4]\d|25[0-5])"
        If Regex.IsMatch(strIP, ptn) Then
            Return True
        Else
            Return False
        End If
    End Function
    ' 判断是否是ip地址
    Public Shared Function IsValidIP(ByVal strIP As String) As Boolean
        Dim strRegex As String

        ' After the loose pattern match, the text must split into 4 or 6 parts, and the first four
        ' must each be below 256.
        strRegex = "[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}"
        If Regex.IsMatch(strIP, strRegex) Then
            Dim strArray As String()
            strArray = strIP.Split(New Char() {"."c})
            If strArray.Length = 4 OrElse strArray.Length = 6 Then
                If Int32.Parse(strArray(0)) < 256 AndAlso (Int32.Parse(strArray(1)) < 256 And (Int32.Parse(strArray(2)) < 256 And Int32.Parse(strArray(3)) < 256)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else

            Return False
        End If
    End Function

    Public Shared Sub Initialize()
        ' ESC @ resets the printer's formatting at the start of the buffer.
        OutputData += ESC + "@"
    End Sub

    Public Shared Sub SelectPrintMode(Optional mode As Integer = 0)
        ' mode is a sum of MODE_* flags, for example 8 for emphasized text.
        OutputData += ESC + "!" + Chr(mode)
    End Sub
    Public Shared Sub SetTextBold(Optional mode As Integer = 1)
        OutputData += ESC + "E" + Chr(mode)
    End Sub

    Public Shared Sub SetTextSize(widthMultiplier, heightMultiplier)
        ' Width and height multipliers go into GS ! as 16 × (width − 1) + (height − 1);
        ' SetTextSize(2, 3) gives 16 + 2 = 18.
        Dim mode As Integer = (2 ^ 4) * (widthMultiplier - 1) + (heightMultiplier - 1)
        OutputData += GS + "!" + Chr(mode)
    End Sub

    Public Shared Sub SetJustification(Optional justification As Integer = 0)
        ' 0 left, 1 center, 2 right, matching the JUSTIFY_* constants.
        OutputData += ESC + "a" + Chr(justification)
    End Sub

    Public Shared Sub Text(text1)
        ' Raw text with no newline conversion; the section subs below pass it through Trans first.
        OutputData += text1
    End Sub

    Public Shared Sub Cut(Optional mode As Integer = CUT_FULL, Optional lines As Integer = 3)
        ' The defaults send GS V 'A' 3, which feeds by the lines argument and then cuts.
        OutputData += GS + "V" + Chr(mode) + Chr(lines)
    End Sub
    Public Shared Sub Feed(Optional lines = 1)
        ' One line or fewer uses a bare LF; more uses ESC d, which prints and feeds n lines.
        If lines <= 1 Then
            OutputData += LF
        Else
            OutputData += ESC + "d" + Chr(lines)
        End If
    End Sub

    Public Shared Sub Titlebig(ByVal text1 As String)
        ' Emphasis and double height stay on after this sub; later sections change or reset them.
        SelectPrintMode(MODE_EMPHASIZED)
        SetTextSize(1, 2)
        SetJustification(JUSTIFY_CENTER)
        Text(Trans(text1))
        SetJustification(JUSTIFY_LEFT)
    End Sub
    Public Shared Sub Title(ByVal text1 As String)
        ' Print mode is reset afterwards, so the text after the title is not emphasized.
        SelectPrintMode(MODE_EMPHASIZED)
        SetTextSize(1, 1)
        SetJustification(JUSTIFY_CENTER)
        Text(Trans(text1))
        SelectPrintMode(0)
        SetJustification(JUSTIFY_LEFT)
    End Sub

    Public Shared Sub Txt(ByVal text1 As String)
        ' The literal "\n" prefix is turned into CRLF by Trans, starting the body on a new line.
        Text(Trans("\n" & text1))
        SelectPrintMode(0)
    End Sub
    Public Shared Sub Total(ByVal text1 As String)
        ' Double width and height, right-aligned, with alignment restored to left afterwards.
        SetTextSize(2, 2)
        SetJustification(JUSTIFY_RIGHT)
        Text(Trans("\n" & text1))
        SetJustification(JUSTIFY_LEFT)
    End Sub
    Public Shared Sub Foot(ByVal text1 As String)
        ' Keeps whatever justification the previous section left.
        SetTextSize(1, 2)
        Text(Trans("\n" & text1))
    End Sub
    Public Shared Sub FootBig(ByVal text1 As String)
        ' Three-times height and double width, selected by Prn_txt when PrintCookFontSize is True.
        SetTextSize(2, 3)
        Text(Trans("\n" & text1))
    End Sub
    Public Shared Sub TotalMin(ByVal text1 As String)
        ' The smaller right-aligned total, selected by Prn_txt when totalOption is True.
        SetTextSize(1, 2)
        SetJustification(JUSTIFY_RIGHT)
        Text(Trans("\n" & text1))
        SetJustification(JUSTIFY_LEFT)
    End Sub
    Public Shared Sub FootCenter(text1 As String)
        ' Centered normal-size footer, selected by Prn_txt when footOption is True.
        SetJustification(JUSTIFY_CENTER)
        SetTextSize(1, 1)
        Text(Trans("\n" & text1))
    End Sub

    Public Shared Function Trans(text1 As String) As String
        ' The three-character "\\n" is replaced before the two-character "\n", so "a\\nb" becomes
        ' "a", CRLF, "b" rather than keeping a stray backslash.
        text1 = text1.Replace("<br>", CRLF).Replace("\\n", CRLF).Replace("\n", CRLF)
        Return text1
    End Function
    ''' <summary>
    ''' PrintTicketEscpos
    ''' </summary>
    ''' <param name="printer">The printer.</param>
    ''' <param name="Details">The details.</param>
    ''' <param name="date1">The date1.</param>
    ''' <param name="date2">The date2.</param>
    ''' <param name="TaxNoWW">if set to <c>true</c> [tax no ww].</param>
    ''' <returns></returns>
    Public Shared Function PrintTicketEscpos(printer As String, Details As String, date1 As Date, date2 As Date, TaxNoWW As Boolean, Optional ByVal PrinterType As String = "SPR-350", Optional ByVal PrnOneLineWords As Integer = 42, Optional ByVal prn_LPTFont As Integer = 42, Optional ByVal prnTicketFootNvLogo As Boolean = False, Optional ByVal PrnHead As Integer = 0, Optional multi_leng_str As Object = Nothing) As String
        ' Builds the full ticket from TitleString and the shared flags, adds pending barcodes, and
        ' prints it through ESC_POS_Write, returning "OK" or an error text.
        If Not PrintTicket Then
            Return ""
        End If
        'POS线LPT打印保留2行空行，用于撕去小票，不然总打不到头，普通点式的打印机使用24.3 EscPosEpsonhx 裁纸，LPT老SPR320印不能用。

        Dim PrinterTitle = ""
        Try
            Select Case PrinterType
                Case "SPR-350"
                    PrinterTitle = "SRP350"
                Case "SPR-270"
                    PrinterTitle = "SRP270"
                Case Else
                    MsgBox("未选择打印机类型,使用默认类型SRP350")
                    PrinterTitle = "SRP350"
            End Select
        Catch ex As Exception
        End Try

        ' Header fields come from the shared TitleString array in its fixed index order.
        Dim ShopFullname = TitleString(0)
        Dim niName = TitleString(1)
        Dim NifInfo = TitleString(2) + " " + TitleString(3)
        Dim Adresse = TitleString(4)
        Dim Cpostal = TitleString(5)
        Dim Ville = TitleString(6)
        Dim CodePostal = TitleString(7)
        Dim Tel = TitleString(8)
        Dim Fax = TitleString(9)
        Dim foot_txt = TitleString(10)
        Dim nva325 = TitleString(11)
        Dim foot_txt3 = TitleString(12)
        Dim ticketname As String = ""

        Dim date3, date4 As String
        date3 = ""
        date4 = ""
        ' Current hour and minute without padding, used to fill in "0:00" times.
        Dim datetxt = "  " & Now.Hour & ":" & Now.Minute

        Try
            ' Values of DateFormat other than 0, 1 and 2 leave both dates empty.
            Select Case DateFormat
                Case 2
                    date3 = Format(date1, "f")
                    date4 = Format(date2, "f")
                Case 1
                    date3 = Format(date1, "g")
                    date4 = Format(date2, "g")
                Case 0
                    If OrderSaveTime Then
                        date3 = Format(date1, "d/M/yyyy") + "  " & date1.Hour & ":" & date1.Minute.ToString.PadLeft(2, "0")
                        date3 = date3.Replace("-", "/")
                        date4 = Format(date2, "d/M/yyyy") + "  " & date2.Hour & ":" & date2.Minute.ToString.PadLeft(2, "0")
                        date4 = date4.Replace("-", "/")
                    Else
                        date3 = Format(date1, "d/M/yyyy")
                        date3 = date3.Replace("-", "/")
                        date4 = Format(date2, "d/M/yyyy")
                        date4 = date4.Replace("-", "/")
                    End If
            End Select

        Catch ex As Exception
        End Try
        ' When a formatted date shows "0:00" after its first character it is replaced by the
        ' current time; at 14:07 it reads "  14:7".
        If date3.IndexOf("0:00") > 0 Then
            date3 = date3.Replace("0:00", datetxt)
            date4 = date4.Replace("0:00", datetxt)
        End If
        Try
            Dim strOutputData As String = ""
            Dim MonLine = ""
            MonLine = MonLine.PadRight(PrnOneLineWords, "-")
            Dim MonLine41 = ""
            MonLine41 = MonLine41.PadRight(PrnOneLineWords, "=")
            Try
                ' With TicketPrintHead1 False, PrnHead is forced to 5, which adds no header lines
                ' and only the blank line below.
                If Not TicketPrintHead1 Then PrnHead = 5
                ' Case 0 prints the full header, case 1 only the shop name and second name, case 2
                ' adds the tax line; the PrnHead1, PrnHead2 and TaxNoWW flags gate each line.
                Select Case PrnHead
                    Case 0
                        If PrnHead1 Then strOutputData = strOutputData & GS & "!" & Chr(prn_LPTFont) & ShopFullname & vbCrLf & GS & "!" & vbNullChar
                        If PrnHead2 Then
                            If PrnHead2WhenFac Then
                                If TaxNoWW Then
                                    If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                                End If
                            Else
                                If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                            End If
                        End If

                        If TaxNoWW Or PrnNifAlways Then strOutputData = strOutputData & NifInfo & CRLF
                        strOutputData = strOutputData & Adresse & "," & Cpostal & CRLF
                        strOutputData = strOutputData & CodePostal & " " & Ville & CRLF

                        Try
                            If Tel.Length Then
                                ' multi_leng_str is late-bound and must expose Tel_txt, Fax_txt,
                                ' date_txt and prn_txt; a failure here is swallowed by the inner
                                ' Try.
                                strOutputData = strOutputData & multi_leng_str.Tel_txt & ": " & Tel
                            End If
                        Catch ex As Exception
                        End Try
                        Try
                            If Fax.Length Then
                                strOutputData = strOutputData & "  " & multi_leng_str.Fax_txt & ": " & Fax
                            End If
                        Catch ex As Exception
                        End Try
                        strOutputData = strOutputData & CRLF
                        strOutputData = strOutputData & MonLine41 & CRLF

                        ' A failure reading date_txt or prn_txt jumps to the outer Catch, shows a
                        ' message, and the ticket continues with the header built so far.
                        strOutputData = strOutputData & multi_leng_str.date_txt & ": " & date3
                        If date3 <> date4 Then
                            strOutputData = strOutputData.Replace(datetxt, "") & "  -  " & date4
                        End If
                        strOutputData = strOutputData & multi_leng_str.prn_txt & My.Computer.Name & CRLF
                    Case 1
                        If PrnHead1 Then strOutputData = strOutputData & GS & "!" & Chr(prn_LPTFont) & ShopFullname & vbCrLf & GS & "!" & vbNullChar
                        If PrnHead2 Then
                            If PrnHead2WhenFac Then
                                If TaxNoWW Then
                                    If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                                End If
                            Else
                                If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                            End If
                        End If
                    Case 2
                        If PrnHead1 Then strOutputData = strOutputData & GS & "!" & Chr(prn_LPTFont) & ShopFullname & vbCrLf & GS & "!" & vbNullChar
                        If PrnHead2 Then
                            If PrnHead2WhenFac Then
                                If TaxNoWW Then
                                    If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                                End If
                            Else
                                If niName <> "" Then strOutputData = strOutputData & niName & CRLF
                            End If
                        End If
                        If TaxNoWW Or PrnNifAlways Then strOutputData = strOutputData & NifInfo & CRLF

                    Case 5
                    Case Else
                End Select

                strOutputData = strOutputData & CRLF
            Catch ex As Exception
                MsgBox("POS Ticket Head")
            End Try
            ' Barcodes are added only when Details contains one of the marker texts.
            If barcodeNo.Length > 0 Then
                If Details.IndexOf("No.ser") <> -1 Then
                    ' Appends GS H '2' (text below the bars) and GS k 'I' (CODE128) with a length
                    ' of data + 2 for the "{B" code-set prefix; "12345" gives length byte 7, then
                    ' "{B12345".
                    Details = Details & vbCrLf & GS & "H2" & GS & "k" & "I" & Chr(barcodeNo.Length + 2) & "{B" & barcodeNo
                End If
                If Details.IndexOf("NO.COD.") <> -1 Then
                    ' Adds only the length byte, "{B" and the data, with no GS k prefix of its
                    ' own.
                    Details = Details & "" & Chr(barcodeNo.Length + 2) & "{B" & barcodeNo
                End If
                '***vale not use OtherTicket vale Reading value
                If Not ValeUseOtherTicket Then
                    ' Cleared so the same number is not printed on the next ticket, unless
                    ' ValeUseOtherTicket keeps it.
                    barcodeNo = ""
                End If
            End If
            If ParkingBarcodeExitTxt.Length > 0 Then
                ' Uses the same length-plus-"{B" layout and is always cleared after one use.
                Details = Details & "" & Chr(ParkingBarcodeExitTxt.Length + 2) & "{B" & ParkingBarcodeExitTxt
                ParkingBarcodeExitTxt = ""
            End If
            strOutputData = strOutputData & Details & CRLF
            Dim InitPrinter = ESC + "@"
            'Initialize printer (if not it keeps formats previusly set)
            Dim FootSpace = ""
            Try
                ' Loops from 0 to NumericUpDownEndTicket inclusive, so the value 4 gives five
                ' CRLFs.
                For j As Integer = 0 To NumericUpDownEndTicket
                    FootSpace = FootSpace & CRLF
                Next
            Catch ex As Exception
            End Try
            If prnTicketFootNvLogo Then
                strOutputData = PrnNVlogo(strOutputData)
            End If

            'Cut the ticket
            strOutputData = InitPrinter & strOutputData & FootSpace & vbCrLf & vbCrLf & GS & "V" & Chr(1)
            ' The ticket is sent as ESC @, the header and details, the feed lines, two more CRLFs
            ' and GS V 1, which cuts without a feed argument.
            Dim sent As String = ESC_POS_Write(strOutputData, printer)
            If sent <> "OK" Then Return sent
        Catch ex As Exception
            MsgBox("LPT Ticket ERR" & ex.Message)
            ' The exception text is returned after the message box, so callers see why printing
            ' stopped.
            Return ("   LPT POS打印代码 " & ex.Message)
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' POS点式打印
    ''' </summary>
    ''' <param name="strOutputData">The string output data.</param>
    ''' <param name="printer">The printer.</param>
    ''' <returns></returns>
    Public Shared Function ESC_POS_Write(ByVal strOutputData As String, ByVal printer As String)
        ' The Spanish substitution is applied on every route, before preview and before any bytes
        ' are sent.
        strOutputData = TransESpos(strOutputData)
        ' While PRINT_PREVIEW is on, the commands are only shown in a message box and "OK" is
        ' returned.
        If PRINT_PREVIEW Then
            MsgBox(strOutputData)
        Else
            Try
                ' A printer name with "\\" is a shared printer and goes through the print command;
                ' one that splits into more than two parts on "." is treated as a network address
                ' and sent by socket.
                If printer.IndexOf("\\") <> -1 Then
                    If printer.IndexOf(":") > 0 Then
                        Dim ArrNet = printer.Split(":"c)
                        ' Everything after the first ":" is dropped from a shared-printer name.
                        printer = IIf(ArrNet.Length > 0 AndAlso ArrNet(0) IsNot Nothing, ArrNet(0), printer)
                    End If
                    ' The job file is overwritten on each call and written as GB2312 bytes.
                    My.Computer.FileSystem.WriteAllText(AppTempPath & "\prnfile.txt", strOutputData, False, System.Text.Encoding.GetEncoding("GB2312"))

                    Dim sPrint As String = ("print /D:" & printer & " """ & AppTempPath & "\prnfile.txt""")
                    ' Shell does not wait, so "OK" is returned before the print command has run or
                    ' reported anything.
                    Dim sRet As String = Shell(sPrint, AppWinStyle.Hide, False)

                    Return "OK"
                ElseIf printer.Split("."c).Length > 2 Then
                    ' SocketPrn answers "Send!" or the error's text, which is passed on.
                    Dim sent As String = SocketPrn(strOutputData, printer)
                    Return IIf(sent = "Send!", "OK", sent)
                End If
            Catch
            End Try
            ' Any exception in the two routes above falls through to the direct-port path; a
            ' suffix such as the ":" in "LPT1:" is removed first.
            If printer.IndexOf(":") > 0 Then
                Dim ArrNet = printer.Split(":"c)
                printer = IIf(ArrNet.Length > 0 AndAlso ArrNet(0) IsNot Nothing, ArrNet(0), printer)
            End If
            Dim usbPort As IntPtr
            Dim UsbName = ""
            Try
                ' An empty printer string means LPT1.
                UsbName = If(printer.Length, printer, "LPT1")
                If Not (UsbName.ToUpper.IndexOf("USB\VID") = -1) Then
                    UsbName = ReadPrnGUIDKey(UsbName)
                End If
                usbPort = CreateFile(UsbName, GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
            Catch ex2 As Exception
                usbPort = CreateFile("LPT1", GENERIC_WRITE Or GENERIC_READ, 0, 0, OPEN_EXISTING, 0, 0)
            End Try
            Dim PrnError As String
            Try
                ' The error text is both shown and returned, so Prn_txt and the other callers can
                ' add it to their reports.
                If usbPort.ToInt32() = -1 Then
                    PrnError = "打开端口异常"
                    MsgBox(PrnError)
                    Return PrnError
                End If
                Dim monFile As FileStream
                Dim sr As StreamReader
                Dim sw As StreamWriter
                monFile = New FileStream(usbPort, FileAccess.ReadWrite)
                sr = New StreamReader(monFile)
                ' Encoding.Default turns the text into bytes on this path, unlike the GB2312 used
                ' by the shared-printer and socket routes.
                sw = New StreamWriter(monFile, System.Text.Encoding.Default)
                sw.Write(strOutputData)
                sw.Close()
                monFile.Close()
            Catch ex As Exception
                ' Any write failure returns this fixed text instead of the exception's message.
                Return "没有连接打印机！"
            End Try
        End If
        ' Reached after a preview or after a successful direct write.
        Return "OK"
    End Function

    Public Shared Function Prn_txt(ByVal titleBig1 As String, ByVal title1 As String, ByVal txt1 As String, ByVal total1 As String, ByVal foot1 As String, ByVal CFG_Printer1 As String, Optional port1 As String = "9100", Optional footOption As Boolean = False, Optional totalOption As Boolean = False, Optional PrintCookFontSize As Boolean = False, Optional beep3 As Boolean = False) As String
        Try
            ' The shared buffer is cleared first, so text left from an earlier job is not sent
            ' again.
            OutputData = ""
            ' Comands
            Initialize()

            ' Print all of the receipt
            If beep3 Then
                ' Beep(3, 1) adds ESC B with 3 beeps of length 1 at the start of the ticket.
                OutputData += Beep(3, 1) 'Beep 3 times and 1 second each 
            End If
            ' Each section is added only when its text is non-empty, in the fixed order title,
            ' text, total and footer.
            If titleBig1.Length > 0 Then
                Titlebig(titleBig1)
            End If
            If title1.Length > 0 Then
                Title(title1)
            End If
            If txt1.Length > 0 Then
                Txt(txt1)
            End If
            If total1.Length > 0 Then
                If totalOption Then
                    TotalMin(total1)
                Else
                    Total(total1)
                End If
            End If
            If foot1.Length > 0 Then
                If footOption Then
                    FootCenter(foot1)
                Else
                    If PrintCookFontSize Then
                        FootBig(foot1)
                    Else
                        Foot(foot1)
                    End If
                End If
            End If
            ' ESC d 4 feeds four lines so the last text clears the cutter before the default cut.
            Feed(4)

            ' Cut the ticket
            Cut()

            ' Any answer other than "OK" is reported back with that answer appended.
            Dim sent As String = ESC_POS_Write(OutputData, CFG_Printer1)
            If sent <> "OK" Then Return "Couldn't print to this printer: " & sent & CRLF
            Return "Print sucess!"
        Catch ex As Exception
            Return "Couldn't print to this printer: " & ex.Message & CRLF
        End Try
    End Function

    Public Shared Function Prn_pulse(ByVal CFG_Printer1 As String, Optional port1 As String = "9100") As String
        Try
            ' Initialize printer (if not it keeps formats previusly set)
            Initialize()
            ' Only the pulse command is sent, with the defaults pin 0, 120 ms on and 240 ms off.
            Dim sent As String = ESC_POS_Write(Pulse(), CFG_Printer1)
            If sent <> "OK" Then Return "Couldn't pulse on this printer: " & sent & CRLF
            Return "pulse sucess!"
        Catch ex As Exception
            Return "Couldn't pulse on this printer: " & ex.Message & CRLF
        End Try
    End Function

    Public Shared Function Beep(Optional numberOfBeeps1to9 As Integer = 3, Optional lengthOfSound1to9 As Integer = 1) As String
        ' ESC B with the count and the length each sent as a raw byte; the parameter names give 1
        ' to 9 for both.
        Return ESC & "B" & Chr(numberOfBeeps1to9) & Chr(lengthOfSound1to9)
    End Function

    Public Shared Function Prn_Beep(ByVal CFG_Printer1 As String, Optional port1 As String = "9100") As String
        Try
            ' Initialize printer (if not it keeps formats previusly set)
            Initialize()

            ' Sends the default three beeps of length 1 on their own, without any other commands.
            Dim sent As String = ESC_POS_Write(Beep(), CFG_Printer1)
            If sent <> "OK" Then Return "Couldn't Beep on this printer: " & sent & CRLF
            Return "Beep sucess!"
        Catch ex As Exception
            Return "Couldn't Beep on this printer: " & ex.Message & CRLF
        End Try
    End Function


End Class
