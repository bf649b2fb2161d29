Imports System.IO.Ports

Public Class FormSPC30
   ''' <summary>
   ''' Created and configured in the Load handler, then shared by every probe and update step. The
   ''' click handlers change its PortName and open or close it, so only one COM port is in use at a
   ''' time.
   ''' </summary>
   Private Shared _RS232 As SerialPort
   ''' <summary>
   ''' Holds the open state of a COM port; nothing below reads or writes it.
   ''' </summary>
   Dim fPortOpen As Boolean
   ''' <summary>
   ''' Set True once a search handler confirms a device on the current port. ConfirmOnePort then
   ''' skips renaming and reopening the port, because setting PortName on an open SerialPort throws.
   ''' Reset to False at the start of every search and after every update attempt.
   ''' </summary>
   Dim fFindDevice As Boolean
   Dim fSystemChecked As Boolean
   Dim bDebug As Boolean
   Dim it, PortNumber, PortNumber_prev As Integer
   Dim Page10, Page5, ErrorTry_DB As Integer

   ''' <summary>
   ''' The device firmware version, built as high byte * 256 + low byte. Only the high byte is
   ''' compared with FlashVersionWeb when deciding whether the CPU image is rewritten.
   ''' </summary>
   Dim FlashVersionCPU As Integer
   Dim FlashVersionWeb As Integer
   Dim UpdaterVersionWeb As Integer
   Dim UpdaterVersionI As Integer                 ' I版更新程式
   Dim RunCount As Integer
   Dim strFlashVersionCPU As String
   Dim strFlashVersionWeb As String
   ''' <summary>
   ''' Six identification bytes from the device's reply to &amp;H48, written as 12 uppercase hex
   ''' characters by DoUpdateInit.
   ''' </summary>
   Dim strICODE As String
   ''' <summary>
   ''' Eight characters read from the device. Characters 4 to 8, taken with Mid(..., 4, 5), form the
   ''' model part inserted into every download path.
   ''' </summary>
   Dim strModelName As String
   ''' <summary>
   ''' Prefix of every download path: a web location when bWeb is True, otherwise a local folder
   ''' whose sub-folder layout differs.
   ''' </summary>
   Dim strBaseAddress As String

   ''' <summary>
   ''' Eighteen-byte header from the downloaded version file. Bytes 0-1 hold the updater version and
   ''' bytes 2-3 the firmware version. Bytes 11, 12 and 13 size the flash files, and byte 14 sizes
   ''' the CPU image. DoUpdateInit sends all 18 bytes to the device.
   ''' </summary>
   Dim DbCodePre(17) As Byte
   ''' <summary>
   ''' Shared by CheckInternet, ReadVersionWeb, DoUpdateMega64 and DoUpdateFlash. ReadVersionWeb
   ''' disposes it on its error and outdated-updater paths.
   ''' </summary>
   Dim myWebClient As New Net.WebClient()
   ''' <summary>
   ''' True downloads over HTTP through myWebClient. False opens the same files from local paths
   ''' with FileStream. The Load handler sets it to True.
   ''' </summary>
   Dim bWeb As Boolean
   ''' <summary>
   ''' A 33-byte receive buffer shared by ConfirmOnePort (10 bytes) and ReadParameter (32 bytes).
   ''' The search handlers parse it right after ReadParameter returns, so any serial call in between
   ''' would overwrite what they read.
   ''' </summary>
   Dim ReadBuffer(32) As Byte
   ' 寄出 Byte 定義
   Const C_RS232_H As Byte = &HAE
   Const C_RS232_G2 As Byte = &HAD
   Const C_RS232_G31 As Byte = &H83
   Const C_RS232_G32 As Byte = &H84
   ' 寄出 FlashROM Byte 定義
   Const C_RS232_F0 As Byte = &H9D                              ' 封包指令 抹除 FlashRom
   Const C_RS232_F1 As Byte = &H9E                              ' 封包指令 燒入 FlashRom
   Const C_RS232_F2 As Byte = &H94                              ' 封包指令 讀取 FlashRom
   ' 收到 Byte 定義
   Const C_RS232_OK1 As Byte = &HE8                             ' 封包指令 動作良好 
   ' Device access key tables: fill in the device's values
   Dim ByteRSETbl(16) As Byte

   ''' <summary>
   ''' A 256-entry answer table. Each challenge byte the device sends during ReadParameter is used
   ''' as the index, and the entry found there is sent back. ReadByte yields 0 to 255, so every
   ''' index falls inside the table.
   ''' </summary>
   Dim Quiz_TBL(255) As Byte


   ''' <summary>
   ''' Returns exactly two uppercase hex digits, keeping a leading zero. For example, &amp;H3C is
   ''' 60: 60 \ 16 = 3 gives "3", then 60 - 48 = 12 gives "C", so the result is "3C". &amp;H05 gives
   ''' "05".
   ''' </summary>
   Public Function ByteToString(ByVal b1 As Byte) As String
      Dim tempi As Integer, temps As String
      Dim n1 As Integer

      tempi = b1
      temps = ""
      n1 = tempi \ 16
      temps &= NibbleToString(n1)
      tempi -= n1 * 16
      temps &= NibbleToString(tempi)
      Return (temps)
   End Function

   ''' <summary>
   ''' Maps 0 to 15 to one hex digit. Any other value matches no Case and leaves temps as Nothing,
   ''' which a caller's &amp;= appends as an empty string. ByteToString only passes 0 to 15.
   ''' </summary>
   Public Function NibbleToString(ByVal n1 As Byte) As String
      Dim temps As String

      Select Case n1
         Case 0 : temps = "0"
         Case 1 : temps = "1"
         Case 2 : temps = "2"
         Case 3 : temps = "3"
         Case 4 : temps = "4"
         Case 5 : temps = "5"
         Case 6 : temps = "6"
         Case 7 : temps = "7"
         Case 8 : temps = "8"
         Case 9 : temps = "9"
         Case 10 : temps = "A"
         Case 11 : temps = "B"
         Case 12 : temps = "C"
         Case 13 : temps = "D"
         Case 14 : temps = "E"
         Case 15 : temps = "F"
      End Select
      Return (temps)

   End Function
   ''' <summary>
   ''' Fills the COM combo box in the order GetPortNames returns and selects the first entry. The
   ''' return value is the index of the last port, not the count. For example, COM1 and COM3 give 1,
   ''' so the caller shows result + 1 = 2; no ports gives -1.
   ''' </summary>
   Public Function FindPort() As Integer
      Dim PortsOpen(15) As String
      Dim ndx As Integer
      Dim count As Integer = -1
      Dim x As String

      For Each x In IO.Ports.SerialPort.GetPortNames
         count += 1
         ' The array is resized on every port to exactly count + 1 elements, so the initial 16
         ' slots are no limit.
         ReDim Preserve PortsOpen(count)
         PortsOpen(count) = x
      Next
      ' When no port exists, the combo's old items stay in place; only its text changes.
      If (count <> -1) Then
         cbbCOM.Items.Clear()              ' ComboBox clear
         For ndx = 0 To count
            cbbCOM.Items.Add(PortsOpen(ndx))
         Next ndx
         cbbCOM.Text = PortsOpen(0)
      Else
         cbbCOM.Text = "沒有COM"
      End If
      Return (count)
   End Function

   ''' <summary>
   ''' Runs the update handshake on one port. It sends &amp;H1B then &amp;H50 and expects the single
   ''' byte &amp;H2E. It then sends &amp;H4D and expects 10 bytes: eight model characters and two
   ''' version bytes, high byte first. Timeouts and wrong replies show their own message and throw a
   ''' plain Exception. The Catch swallows that silently and returns False; any other exception type
   ''' has its message shown there.
   ''' </summary>
   Private Function ConfirmOnePort(ByVal sPortName As String) As Boolean
      Dim temps As String
      Dim result As Integer
      Dim tempb(0) As Byte
      Dim bResult As Boolean
      Dim tick1, tick2 As Single                       ' 系統 Timer 計時

      bResult = False
      Try
         ' After a successful search the port is already open under the right name, so this block
         ' is skipped and the same open port is reused.
         If (fFindDevice = False) Then
            _RS232.PortName = sPortName
            If (_RS232.IsOpen() = False) Then
               _RS232.Open()
            End If
         End If


         tempb(0) = &H1B
         _RS232.Write(tempb, 0, 1)
         tempb(0) = &H50
         _RS232.Write(tempb, 0, 1)

         ' Timer() is seconds since midnight as a Single. Adding 86400 when tick2 < tick1 keeps
         ' the elapsed time right across midnight: tick1 = 86399.5 and tick2 = 0.7 give 86400.7 -
         ' 86399.5 = 1.2 s. Every wait loop below uses this pattern with a 2 or 4 second limit.
         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            If ((tick2 - tick1) > 2) Then      ' timeout
               MessageBox.Show(Me, "確認GPS時,無回應!", "COP1", _
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 1)
         tempb(0) = _RS232.ReadByte()
         ' Any reply other than &H2E counts as no device and leaves through the silent
         ' plain-Exception path.
         If (tempb(0) <> &H2E) Then
            MessageBox.Show(Me, "確認GPS時,無回應!", "COP2", _
                  MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception
         End If

         tempb(0) = &H4D
         _RS232.Write(tempb, 0, 1)
         temps = ""
         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            If ((tick2 - tick1) > 2) Then               ' timeout
               MessageBox.Show(Me, "確認GPS時,無回應!", "COP3", _
                     MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 10)

         _RS232.Read(ReadBuffer, 0, 10)          ' Get SPC data
         ' Get Model Name ----------------------------------------------
         temps = ""
         For result = 0 To 7
            ' Each model byte carries an offset of 128: byte &HC1 (193) becomes 65, which is "A".
            ' A byte below 128 gives a negative code, and Chr throws ArgumentException for that,
            ' which the Catch reports under "COP0".
            temps &= Chr(ReadBuffer(result) - 128)
         Next result
         ' Mid is 1-based, so this shows characters 4 to 8 of the eight-character model string.
         lblModelName.Text = Mid(temps, 4, 5)
         strModelName = temps
         ' Get Flash ROM version ---------------------------------------
         temps = ""
         For result = 8 To 9
            temps &= ByteToString(ReadBuffer(result))
         Next result
         ' For example, bytes &H02 and &H15 give &H0215 = 533, shown as "0215".
         FlashVersionCPU = &H100 * ReadBuffer(8) + ReadBuffer(9)
         lblFullVersion.Text = temps
         strFlashVersionCPU = "[ " & temps & " ]"

         bResult = True
      Catch ex As Exception
         ' Protocol failures throw the base Exception after showing their own message. Only other
         ' types, such as a port that cannot be opened or written, show ex.Message here.
         If (ex.GetType() IsNot GetType(Exception)) Then   ' 開啟或寫入COM埠失敗
            MessageBox.Show(Me, ex.Message, "COP0", MessageBoxButtons.OK, MessageBoxIcon.Error)
         End If
      End Try
      Return (bResult)
   End Function

   ''' <summary>
   ''' Sends the 17 ByteRSETbl bytes one at a time; the port must already be open. After the 11th
   ''' byte (index 10) and the 17th (index 16), it waits for one challenge byte and answers with its
   ''' Quiz_TBL entry. It then requires exactly 32 reply bytes in ReadBuffer. It returns False
   ''' without a message on any timeout or exception. The callers check ReadBuffer(3) and parse
   ''' bytes 0-7 and 23-24.
   ''' </summary>
   Public Function ReadParameter() As Boolean
      Dim tempb(0) As Byte
      Dim i As Integer
      Dim tick1, tick2 As Single                       ' 系統 Timer 計時
      Dim bResult As Boolean

      Try
         For i = 0 To 16
            tempb(0) = ByteRSETbl(i)
            _RS232.Write(tempb, 0, 1)
            ' Only these two positions wait for a challenge. The other bytes are written back to
            ' back without reading anything.
            If (i = 10) Or (i = 16) Then
               tick1 = Timer()
               Do                                              ' Wait for the Response
                  tick2 = Timer()
                  If (tick2 < tick1) Then tick2 = tick2 + 86400
                  If ((tick2 - tick1) > 2) Then               ' timeout
                     Throw New Exception
                  End If
                  Application.DoEvents()
               Loop While (_RS232.BytesToRead <> 1)

               tempb(0) = Quiz_TBL(_RS232.ReadByte())
               _RS232.Write(tempb, 0, 1)
            End If
         Next i

         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            If ((tick2 - tick1) > 2) Then               ' timeout
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 32)

         _RS232.Read(ReadBuffer, 0, 32)          ' Get SPC data

         bResult = True
      Catch ex As Exception
         bResult = False
      End Try
      Return (bResult)

   End Function

   ''' <summary>
   ''' Centres the form, sets captions and tooltips, and creates the serial port at 38400 baud, 8
   ''' data bits, 1 stop bit, no parity and no handshake. The port name is set later by the search
   ''' or update handlers. It then picks the download source and scans the COM ports, enabling the
   ''' search and update buttons only when at least one port exists.
   ''' </summary>
   Private Sub formSPC30_Load(ByVal sender As System.Object, _
         ByVal e As System.EventArgs) Handles MyBase.Load
      Dim result As Integer

      ' Centres within the working area. For example, a 1280-pixel width and a 400-pixel form give
      ' Left = 0.5 * 880 = 440.
      Me.Left = 0.5 * (My.Computer.Screen.WorkingArea.Width - Me.Size.Width)
      Me.Top = 0.5 * (My.Computer.Screen.WorkingArea.Height - Me.Size.Height)


      ' == Initialize Display 按鈕=========================================
      ' (1) Initialize Display (1)第一行,單一搜尋----------------------------
      btnSpecifyFindPort.Text = "單一搜尋"
      btnAutoFindPort.Text = "全部搜尋"
      btnUPDATE.Text = "更    新"
      btnEND.Text = "退    出"
      GroupBox1.Text = "(1) 搜尋 COM 埠, GPS"
      GroupBox2.Text = "(2) 使用選定的COM埠,執行GPS更新"
      lblA.Text = "更新程式:"
      lblB.Text = "抺除賌料:"
      lblC.Text = "更新賌料:"


      ' == Show some tip at the bottom of the system 小廣告=================
      ToolTip1.SetToolTip(btnAutoFindPort, "衝衝衝!")
      ToolTip1.SetToolTip(btnSpecifyFindPort, "特別的愛給特別的妳")
      ToolTip1.SetToolTip(cbbCOM, "COM埠選擇鍵,列出PC所有的COM埠")
      ToolTip1.SetToolTip(btnUPDATE, "長長遠遠")
      ToolTip1.SetToolTip(btnEND, "遊過來遊過去")

      _RS232 = New SerialPort
      _RS232.BaudRate = 38400                          ' set speeed to 38,400
      _RS232.DataBits = 8
      _RS232.StopBits = StopBits.One
      _RS232.Parity = Parity.None
      _RS232.Handshake = Handshake.None

      btnUPDATE.ForeColor = Color.Blue
      btnUPDATE.Visible = True
      btnEND.Visible = True
      Label1.Visible = True
      cbbCOM.Visible = True
      ProgressBar1.Minimum = 0
      ProgressBar1.Maximum = 10
      ProgressBar1.Value = 0
      Label1.Enabled = True
      btnEND.Enabled = True
      bWeb = True                                    ' 與網伺服器連線
      ' Major byte 2 and minor byte 3. ReadVersionWeb refuses a version file whose header major
      ' byte is greater than 2 and ignores the minor byte.
      UpdaterVersionI = &H203
      fFindDevice = False                            ' true --》Device 已找到
      ' ====================================================================
      If (bWeb) Then
         ' == 設定下載程式之連結前置 (與網)---------------------------------------
         strBaseAddress = "Http://updates.example/GSPTCN/"
      Else
         ' Local mode: files come from this folder tree, and RunCount is only counted in this
         ' branch.
         strBaseAddress = "D:\GPST_CN\OUT\"
         ' == 設定下載程式之連結前置 (Local)------------------------------------
         RunCount += 1
         Label1.Text = RunCount
      End If
      ' == Find out the avileable COM ports----------------------------
      result = FindPort()
      ' FindPort returns the last index, so result + 1 is the number of ports shown.
      If (result <> -1) Then
         cbbCOM.Enabled = True
         ProgressBar1.Visible = True
         btnUPDATE.Enabled = True
         btnAutoFindPort.Enabled = True
         btnSpecifyFindPort.Enabled = True
         Label1.Text = "偵測到共 " & result + 1 & " 個 COM 埠."
      Else
         ' The combo stays enabled even with no ports, while the search and update buttons are
         ' disabled.
         cbbCOM.Enabled = True
         ProgressBar1.Visible = False
         btnUPDATE.Enabled = False
         btnAutoFindPort.Enabled = False
         btnSpecifyFindPort.Enabled = False
         Label1.Text = "請先以USB連接GPS,待系統確認後,再執行此程式."
      End If
   End Sub

   ''' <summary>
   ''' Probes only the port named in the combo box, using the ReadParameter exchange. A device
   ''' counts as found when reply byte 3 is "Y". Unlike ConfirmOnePort, the model bytes here are
   ''' taken without the 128 offset, and the version comes from bytes 24 (high) and 23 (low). On
   ''' success the port stays open with fFindDevice True, so the update reuses it.
   ''' </summary>
   Private Sub btnSpecifyFindPort_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnSpecifyFindPort.Click
      Dim i As Integer
      Dim temps As String

      fFindDevice = False                            ' True---》Device 已找到
      ' Closes whatever port the shared object held, so PortName can be changed before opening the
      ' selected one.
      _RS232.Close()
      _RS232.PortName = cbbCOM.Text
      If (_RS232.IsOpen() = False) Then
         _RS232.Open()
      End If

      ' And evaluates both sides, so ReadBuffer(3) is checked even after ReadParameter failed,
      ' using whatever the buffer held before.
      If (ReadParameter() And (Chr(ReadBuffer(3)) = "Y")) Then
         temps = ""
         For i = 0 To 7
            temps &= Chr(ReadBuffer(i))
         Next i
         lblModelName.Text = Mid(temps, 4, 5)
         strModelName = temps

         ' The loop runs for 24 and then 23, putting the high byte first: &H02 at 24 and &H15 at
         ' 23 give "0215".
         i = 24
         temps = ""
         Do                                              ' Write SPC version
            temps &= ByteToString(ReadBuffer(i))
            i -= 1
         Loop While (i >= 23)

         Label1.Text = "偵測了 " & cbbCOM.Text & " ,發現可更新裝置."

         ' Same bytes as the text above: &H02 * 256 + &H15 = 533.
         FlashVersionCPU = &H100 * ReadBuffer(24) + ReadBuffer(23)
         lblFullVersion.Text = temps
         strFlashVersionCPU = "[ " & temps & " ]"

         fFindDevice = True                            ' True indicates that we find a device
      Else
         Label1.Text = "偵測了 " & cbbCOM.Text & " ,未發現可更新裝置."
         _RS232.Close()
      End If

   End Sub
   ''' <summary>
   ''' Tries every combo entry in order with the same ReadParameter check as the single search and
   ''' stops at the first port that answers. The combo text is left on the port tried last, which is
   ''' the found port on success, and btnUPDATE later opens that name.
   ''' </summary>
   Private Sub btnAutoFindPort_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnAutoFindPort.Click
      Dim i, k As Integer
      Dim temps As String

      fFindDevice = False                            ' true --》Device 已找到
      _RS232.Close()
      For i = 0 To (cbbCOM.Items.Count - 1)           ' Loop through all COM ports to find one
         ' Setting the text both shows the user which port is being probed and fixes the name the
         ' update step will use.
         cbbCOM.Text = cbbCOM.Items(i)
         _RS232.PortName = cbbCOM.Text
         If (_RS232.IsOpen() = False) Then
            _RS232.Open()
         End If

         ' Same non-short-circuit And as in the single search, so a failed ReadParameter is still
         ' followed by a read of ReadBuffer(3).
         If (ReadParameter() And (Chr(ReadBuffer(3)) = "Y")) Then
            temps = ""
            For k = 0 To 7
               temps &= Chr(ReadBuffer(k))
            Next k
            lblModelName.Text = Mid(temps, 4, 5)
            strModelName = temps

            temps = ""
            k = 24
            Do
               temps &= ByteToString(ReadBuffer(k)) ' Write SPC version
               k -= 1
            Loop While (k >= 23)

            FlashVersionCPU = &H100 * ReadBuffer(24) + ReadBuffer(23)
            lblFullVersion.Text = temps
            strFlashVersionCPU = "[ " & temps & " ]"

            fFindDevice = True                            ' true --》Device 已找到
            Exit For
         Else
            Label1.Text = "偵測了 " & cbbCOM.Text & " ,未發現可更新裝置."
            ' Each failed port is closed before the next name is assigned, because PortName cannot
            ' change while the port is open.
            _RS232.Close()
         End If
      Next i
      ' If the loop runs out, i equals Items.Count after Next, so three ports probed report 3.
      If (fFindDevice) Then
         Label1.Text = "偵測了 " & cbbCOM.Text & " ,發現可更新裝置."
      Else
         Label1.Text = "共偵測了 " & i & " 個COM埠,未發現可更新裝置."
      End If

   End Sub
   ' Check the Internet ============================================================================
   Private Function CheckInternet() As Boolean
      ' CheckInternet opens and at once closes a read stream on the update host. Any exception
      ' shows a message and returns False. In local mode it returns True without trying.
      Dim responseStream As IO.Stream

      If (bWeb) Then
         CheckInternet = False
         Try
            responseStream = myWebClient.OpenRead("http://updates.example")
            responseStream.Close()
         Catch ex As Exception
            MessageBox.Show(Me, "請連線之後重試!", "<1>連接更新伺服器失敗", _
                  MessageBoxButtons.OK, MessageBoxIcon.Information)

            Exit Function
         End Try
         CheckInternet = True
      Else
         CheckInternet = True
      End If
   End Function
   ''' <summary>
   ''' Reads the first 18 bytes of the version file into DbCodePre, refuses an updater whose major
   ''' version is too old, and builds FlashVersionWeb and its bracketed text. It returns True only
   ''' when all of that completes. Download failures and the outdated-updater case both return False
   ''' after showing their own message.
   ''' </summary>
   Public Function ReadVersionWeb(ByVal strAddress As String) As Boolean
      Dim i As Integer
      Dim responseStream As IO.Stream
      Dim temps As String    ' For string manupation

      ReadVersionWeb = False
      Try
         If (bWeb) Then
            ' == 取得下載程式之串流 (與網)------------------------------------
            responseStream = myWebClient.OpenRead(strAddress)
         Else
            ' == 取得下載程式之串流 (Local)-----------------------------------
            responseStream = New System.IO.FileStream(strAddress, _
                  System.IO.FileMode.Open, System.IO.FileAccess.Read)
         End If
         Dim Reader As IO.BinaryReader
         ' == Get Updater Version --------------------------------------
         Reader = New System.IO.BinaryReader(responseStream)

         ' ReadByte throws at end of stream, so a file shorter than 18 bytes lands in the Catch as
         ' a download failure.
         For i = 0 To 17
            DbCodePre(i) = Reader.ReadByte
         Next i
         UpdaterVersionWeb = &H100 * DbCodePre(0)
         UpdaterVersionWeb += DbCodePre(1)
         ' Integer division by &H100 keeps only the major byte. A header of 02 07 against &H203
         ' compares 2 with 2 and passes; 03 00 gives 3 > 2 and the update is refused.
         If ((UpdaterVersionWeb \ &H100) > (UpdaterVersionI \ &H100)) Then
            myWebClient.Dispose()
            responseStream.Close()
            MessageBox.Show(Me, "請下載最新版的更新程式!", _
                "<3>更新程式已過時", _
                 MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Function
         End If
         ' == Get Flash ROM version
         FlashVersionWeb = &H100 * DbCodePre(2)
         ' For example, bytes &H02 and &H20 give "[ 0220 ]" and 544. Mid(strFlashVersionWeb, 3, 4)
         ' later pulls out "0220" for local paths.
         strFlashVersionWeb = "[ " & ByteToString(DbCodePre(2))
         FlashVersionWeb += DbCodePre(3)
         strFlashVersionWeb = strFlashVersionWeb & ByteToString(DbCodePre(3)) & " ]"

         Reader.Close()
         responseStream.Close()
         ReadVersionWeb = True
      Catch ex As Exception
         If (responseStream IsNot Nothing) Then responseStream.Close()
         myWebClient.Dispose()
         temps = "無法連接伺服器,"
         temps &= vbCrLf & "請稍後重試!"

         MessageBox.Show(Me, temps, "<2>下載更新資訊失敗", _
               MessageBoxButtons.OK, MessageBoxIcon.Error)
         Exit Function
      End Try

   End Function
   ''' <summary>
   ''' Runs the update in a fixed order. It checks the server, handshakes with the device on the
   ''' selected port, which fills strModelName for the paths, and reads the version header into
   ''' DbCodePre. After asking the user, it sends the header through DoUpdateInit, optionally writes
   ''' the CPU image, then erases and programs the flash files. Every failing step throws a plain
   ''' Exception to the Catch, which re-enables the controls and closes the port. The failing step
   ''' has already shown its own message.
   ''' </summary>
   Private Sub btnUPDATE_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnUPDATE.Click
      Dim bFlag1 As Boolean
      Dim i As Integer
      Dim temps As String, strAddress As String

      btnUPDATE.Enabled = False
      cbbCOM.Visible = True
      btnEND.Enabled = False
      Label1.Visible = True

      cbbCOM.Enabled = False
      ProgressBar1.Visible = True
      ProgressBar1.Minimum = 0
      ProgressBar1.Maximum = 10
      ProgressBar1.Value = 0

      ProgressBar_ChipErase.Visible = True
      ProgressBar_ChipErase.Minimum = 0
      ProgressBar_ChipErase.Maximum = 10
      ProgressBar_ChipErase.Value = 0

      ProgressBar_ProgramFlash.Visible = True
      ProgressBar_ProgramFlash.Minimum = 0
      ProgressBar_ProgramFlash.Maximum = 10
      ProgressBar_ProgramFlash.Value = 0

      btnAutoFindPort.Enabled = False
      btnSpecifyFindPort.Enabled = False
      Try
         ' == 不能下載會拋例外 -----------------------------------------------------------
         temps = "<1>偵測網際網路與伺服器連線,請稍待..."
         Label1.Text = temps
         ' After the assignment the text already equals temps, so the body runs once. That single
         ' DoEvents lets the new status paint before the blocking call that follows.
         Do
            Application.DoEvents()
         Loop While (Label1.Text <> temps)
         If (CheckInternet() = False) Then Throw New Exception
         ' == 不能連線GPS會拋例外 --------------------------------------------------------
         temps = "<2> " & cbbCOM.Text & " : 連線到GPS測速器,請稍待..."
         Label1.Text = temps
         Do
            Application.DoEvents()
         Loop While (Label1.Text <> temps)
         If (ConfirmOnePort(cbbCOM.Text) = False) Then Throw New Exception
         ' == 讀取更新程式版本代碼 ==============================================
         temps = "<3>下載更新資訊,請稍待..."
         Label1.Text = temps
         Do
            Application.DoEvents()
         Loop While (Label1.Text <> temps)
         ' == 設定下載程式之連結後續 -------------------------------------------
         If (bWeb) Then
            ' The path is built from the model part of strModelName, e.g. base & "VTNV/VVV" &
            ' "XXXXX" & ".bin". ConfirmOnePort must have run first.
            strAddress = strBaseAddress & "VTNV/VVV" & Mid(strModelName, 4, 5) & ".bin"
         Else
            strAddress = strBaseAddress & Mid(strModelName, 4, 5) & "\TestWeb\VVV" _
                 & Mid(strModelName, 4, 5) & ".bin"
         End If
         If (ReadVersionWeb(strAddress) = True) Then
            temps = "  版本: " & strFlashVersionCPU
            temps &= vbCrLf & "更新成: " & strFlashVersionWeb & " ?"
            If (MessageBox.Show(Me, temps, "<4A>確認更新", _
                  MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No) Then
               ' Answering No follows the same silent failure path as an error, leaving the device
               ' untouched.
               Throw New Exception
            End If
         Else
            Throw New Exception
         End If

         cbbCOM.Enabled = False
         ' == Set DbCode(14) to 0 if Version Same =======================
         If ((FlashVersionWeb \ &H100) = (FlashVersionCPU \ &H100)) Then DbCodePre(14) = 0
         ' == Do Update Command ==============================================
         If (DoUpdateInit() = False) Then Throw New Exception
         ' Byte 14 was set to 0 just above when the major firmware versions match. Because that
         ' happens before DoUpdateInit, the device receives the zero as well. A nonzero value
         ' sends a CPU image of DbCodePre(14) + 3 pages of 256 bytes.
         If (DbCodePre(14) <> 0) Then
            lblA.Visible = True
            ProgressBar1.Visible = True
            If (bWeb) Then
               strAddress = strBaseAddress & Mid(strModelName, 4, 5) & "/CCC" & _
                        Mid(strModelName, 4, 5) & ".b0n"
            Else
               ' The local layout adds a version folder, the four hex digits taken from
               ' strFlashVersionWeb, e.g. "0220".
               strAddress = strBaseAddress & Mid(strModelName, 4, 5) & "\" & _
                        Mid(strFlashVersionWeb, 3, 4) & "\CCC" & _
                        Mid(strModelName, 4, 5) & ".b0n"
            End If
            If (DoUpdateMega64(strAddress) = False) Then Throw New Exception
         Else
            lblA.Visible = False
            ProgressBar1.Visible = False
         End If
         ' DbCodePre(13) is the number of flash data files, named .b1n to .bNn. With 3, the files
         ' b1n, b2n and b3n are sent after one chip erase, and only the last gets bFlag1 = True,
         ' so it uses the page count in byte 12.
         If (DbCodePre(13) <> 0) Then
            If (DoUpdateFlash_ChipErase() = False) Then Throw New Exception
            bFlag1 = False
            For i = 1 To DbCodePre(13)
               If (bWeb) Then
                  strAddress = strBaseAddress & Mid(strModelName, 4, 5) & "/CCC" & _
                           Mid(strModelName, 4, 5) & ".b" & i & "n"
               Else
                  strAddress = strBaseAddress & Mid(strModelName, 4, 5) & "\" & _
                           Mid(strFlashVersionWeb, 3, 4) & "\CCC" & _
                           Mid(strModelName, 4, 5) & ".b" & i & "n"
               End If
               If (i = DbCodePre(13)) Then
                  bFlag1 = True
               End If
               If (DoUpdateFlash(bFlag1, strAddress) = False) Then Throw New Exception
            Next i
         End If

         Label1.Text = "=== 完成更新 ! ==="

         btnEND.Enabled = True
         btnUPDATE.Enabled = True
         btnAutoFindPort.Enabled = True
         btnSpecifyFindPort.Enabled = True
         ' The port is closed and the flag cleared, so the next update reopens the combo's port
         ' through ConfirmOnePort without a new search.
         _RS232.Close()
         fFindDevice = False
         temps = "  原版本: " & strFlashVersionCPU & vbCrLf & _
                    "已更新成: " & strFlashVersionWeb
         MessageBox.Show(Me, temps, "更新完成", _
              MessageBoxButtons.OK, MessageBoxIcon.None)
         Exit Sub
      Catch ex As Exception
         btnEND.Enabled = True
         btnUPDATE.Enabled = True
         btnAutoFindPort.Enabled = True
         btnSpecifyFindPort.Enabled = True
         cbbCOM.Enabled = True
         _RS232.Close()
         fFindDevice = False
         Exit Sub
      End Try
   End Sub
   ''' <summary>
   ''' Sends &amp;H48 and reads a six-byte ID into strICODE. It sends &amp;H47 and expects &amp;HC7.
   ''' It then sends the 18 header bytes with a mod-256 checksum, up to six attempts, sending
   ''' &amp;H4E after each mismatch to ask for a resend. Once the device echoes the right checksum,
   ''' &amp;HB2 is sent. A sixth mismatch shows a message and End stops the whole application at
   ''' once.
   ''' </summary>
   Private Function DoUpdateInit() As Boolean
      Dim CheckSum, ioSerialnumber, jk, result As Integer
      Dim tempb(0) As Byte
      Dim tempb2(5) As Byte
      Dim temps As String
      Dim tick1, tick2 As Single                       ' 系統 Timer 計時

      DoUpdateInit = False

      Try
         tempb(0) = &H48
         _RS232.Write(tempb, 0, 1)

         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            ' This first reply gets 4 seconds; the later waits in this method allow 2.
            If ((tick2 - tick1) > 4) Then               ' timeout
               MessageBox.Show(Me, "請檢查接線後重試!", _
                     "<6A>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 6)
         _RS232.Read(tempb2, 0, 6)

         temps = ""
         For jk = 0 To 5
            ioSerialnumber = tempb2(jk)
            result = ioSerialnumber \ 16
            ' 16 + 37 hex (&H37) maps 10 to 15 onto "A" to "F", and &H30 maps 0 to 9 onto digits.
            ' Byte &H3C gives "3C".
            If (result > 9) Then
               temps &= Chr(result + &H37)
            Else
               temps &= Chr(result + &H30)
            End If
            result = ioSerialnumber - 16 * result
            If (result > 9) Then
               temps &= Chr(result + &H37)
            Else
               temps &= Chr(result + &H30)
            End If
         Next jk

         strICODE = temps

         tempb(0) = &H47                                 ' Send rs232 to GPS unit
         _RS232.Write(tempb, 0, 1)

         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            If ((tick2 - tick1) > 2) Then               ' timeout
               MessageBox.Show(Me, "請檢查接線後重試!", _
                     "<6B>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 1)

         tempb(0) = _RS232.ReadByte()
         If (tempb(0) <> &HC7) Then
            MessageBox.Show(Me, "請檢查接線後重試!", _
                   "<6C>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception
         End If
         ' ====================================================================================================
         For ioSerialnumber = 0 To 5
            CheckSum = 0
            For jk = 0 To 17
               tempb(0) = DbCodePre(jk)               ' 寄送 Condition Code
               _RS232.Write(tempb, 0, 1)
               CheckSum += DbCodePre(jk)
               ' Subtracting 256 whenever the sum reaches it keeps the checksum in 0 to 255, which
               ' is the sum mod 256: 200 + 100 = 300 becomes 44.
               If (CheckSum >= 256) Then               ' 求 Check Sum
                  CheckSum -= 256
               End If
            Next jk
            tick1 = Timer()
            Do                                              ' Wait for the Response
               tick2 = Timer()
               If (tick2 < tick1) Then tick2 = tick2 + 86400
               If ((tick2 - tick1) > 2) Then               ' timeout
                  MessageBox.Show(Me, "請檢查接線後重試!", _
                          "<6D>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
                  Throw New Exception
               End If
               Application.DoEvents()
            Loop While (_RS232.BytesToRead <> 1)

            tempb(0) = _RS232.ReadByte()
            If (tempb(0) = CheckSum) Then Exit For
            ' Attempts 0 to 4 ask for a resend with &H4E; attempt 5 ends the program.
            If (ioSerialnumber < 5) Then
               tempb(0) = &H4E
               _RS232.Write(tempb, 0, 1)
            Else
               MessageBox.Show(Me, "請檢查接線後重試!", _
                     "<6E>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
               End
            End If
         Next ioSerialnumber
         ' ====================================================================================================
         tempb(0) = &HB2
         ' &HB2 closes the header exchange once the checksum matches; DoUpdateMega64 or the flash
         ' routines then expect the device's next prompt.
         _RS232.Write(tempb, 0, 1)

         DoUpdateInit = True
      Catch ex As Exception
      End Try

   End Function
   ' Update mega64 only
   Private Function DoUpdateMega64(ByVal strAddress As String) As Boolean
      ' DoUpdateMega64 first loads the whole image into memory, then sends it page by page. For
      ' each page it waits for &HC7, sends 256 bytes and compares the device's checksum. It
      ' retries up to six times, sending &H4E and rewinding 256 bytes, then sends &HB2. It
      ' finishes by requiring &H84. For example, DbCodePre(14) = 5 gives PageNumber 7 and a buffer
      ' of 256 * 8 = 2048 bytes sent as 8 pages.
      Dim i, Retry, CheckSum As Integer
      Dim tempb(0) As Byte
      Dim tempCPU As Byte
      Dim Result, PageNumber As Integer
      Dim IndexAddress As Long
      Dim tick1, tick2 As Single                       ' 系統 Timer 計時
      Dim responseStream As IO.Stream
      Dim Reader As IO.BinaryReader
      Dim aBuffer() As Byte
      Dim LongResult As Long

      Label1.Text = "=== CPU 資料處理中.... ==="

      DoUpdateMega64 = False
      Try
         If (bWeb) Then
            ' == 下載程式之串流 (與網)------------------------------------------
            responseStream = myWebClient.OpenRead(strAddress)
            Reader = New System.IO.BinaryReader(responseStream)
         Else
            ' == 下載程式之串流 (Local)------------------------------------------
            responseStream = New System.IO.FileStream(strAddress, _
                  System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Reader = New System.IO.BinaryReader(responseStream)
         End If

         ' PageNumber is the last page index, so the loop below sends PageNumber + 1 pages, and
         ' the buffer holds 256 times that many bytes.
         PageNumber = DbCodePre(14) + 2
         IndexAddress = 256 * (PageNumber + 1) - 1
         ReDim aBuffer(IndexAddress)
         ' A file shorter than the computed size makes ReadByte throw, which shows the download
         ' failure message and returns False.
         For LongResult = 0 To IndexAddress
            aBuffer(LongResult) = Reader.ReadByte()
         Next LongResult
         Reader.Close()
         responseStream.Close()
      Catch ex As Exception
         If (responseStream IsNot Nothing) Then responseStream.Close()
         MessageBox.Show(Me, "請檢查接線後重試!", _
             "<7A>下載更新資料失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
         Exit Function
      End Try
      ProgressBar1.Minimum = 0
      ' One progress step per page, matching the increment after each accepted page.
      ProgressBar1.Maximum = PageNumber + 1
      ProgressBar1.Value = 0

      IndexAddress = 0
      Try
         For Result = 0 To PageNumber                     ' Start loop for reading command
            tick1 = Timer()
            Do
               tick2 = Timer()
               If (tick2 < tick1) Then tick2 = tick2 + 86400
               If ((tick2 - tick1) > 2) Then               ' timeout
                  MessageBox.Show(Me, "請檢查接線後重試!", _
                        "<7B>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
                  Throw New Exception
               End If
               Application.DoEvents()
            Loop While (_RS232.BytesToRead <> 1)
            tempCPU = _RS232.ReadByte()
            If (tempCPU <> &HC7) Then
               MessageBox.Show(Me, "請檢查接線後重試!", _
                      "<7C>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If

            For Retry = 0 To 5
               CheckSum = 0
               For i = 0 To 255
                  tempb(0) = aBuffer(IndexAddress)
                  _RS232.Write(tempb, 0, 1)
                  CheckSum += aBuffer(IndexAddress)
                  If (CheckSum >= 256) Then           ' 求 Check Sum
                     CheckSum -= 256
                  End If
                  IndexAddress += 1
               Next i
               tick1 = Timer()
               Do                                              ' Wait for the Response
                  tick2 = Timer()
                  If (tick2 < tick1) Then tick2 = tick2 + 86400
                  If ((tick2 - tick1) > 2) Then               ' timeout
                     MessageBox.Show(Me, "請檢查接線後重試!", _
                             "<7D>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
                     Throw New Exception
                  End If
                  Application.DoEvents()
               Loop While (_RS232.BytesToRead <> 1)
               tempCPU = _RS232.ReadByte()
               If (tempCPU = CheckSum) Then Exit For
               ' Six attempts in total (Retry 0 to 5); the last mismatch aborts instead of asking
               ' again.
               If (Retry >= 5) Then
                  MessageBox.Show(Me, "請檢查接線後重試!", _
                         "<7E>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
                  Throw New Exception
               End If
               tempb(0) = &H4E
               _RS232.Write(tempb, 0, 1)
               ' Rewinds to the start of the same page so the retry resends it. Page 2 starts at
               ' 512; after sending, IndexAddress is 768, and it goes back to 512.
               IndexAddress -= 256
            Next Retry
            tempb(0) = &HB2                               ' Send rs232 to GPS unit
            _RS232.Write(tempb, 0, 1)
            ProgressBar1.Value += 1
         Next Result

         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            If ((tick2 - tick1) > 2) Then               ' timeout
               MessageBox.Show(Me, "請檢查接線後重試!", _
                     "<7F>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 1)
         tempCPU = _RS232.ReadByte()
         ' After the last page the device must answer &H84; anything else fails the CPU update.
         If (tempCPU <> &H84) Then
            MessageBox.Show(Me, "請檢查接線後重試!", _
                   "<7G>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception
         End If
         DoUpdateMega64 = True
      Catch ex As Exception
      End Try
   End Function

   ' Doing chipErase
   Private Function DoUpdateFlash_ChipErase() As Boolean
      ' Sends the erase command, then reads bytes until &HE8 arrives. The first byte sets the
      ' erase progress maximum, and each later byte advances the bar, with up to 4 seconds per
      ' byte. On success it sizes the programming progress bar for all flash files.
      Dim counter As Integer
      Dim tempb(0) As Byte
      Dim tick1, tick2 As Single                       ' 系統 Timer 計時

      Label1.Text = "=== FlashRom: 消除記憶中.... ==="

      lblB.Visible = True

      ProgressBar_ChipErase.Visible = True
      ProgressBar_ChipErase.Minimum = 0
      ProgressBar_ChipErase.Maximum = 10
      ProgressBar_ChipErase.Value = 0

      DoUpdateFlash_ChipErase = False
      Try
         tempb(0) = C_RS232_F0
         _RS232.Write(tempb, 0, 1)
         counter = 0
         Do
            tick1 = Timer()
            Do
               tick2 = Timer()
               If (tick2 < tick1) Then tick2 = tick2 + 86400
               If ((tick2 - tick1) > 4) Then            ' timeout
                  MessageBox.Show(Me, "請檢查接線後重試!", _
                        "<8A>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
                  Throw New Exception
               End If
               Application.DoEvents()
            Loop While (_RS232.BytesToRead < 1)
            tempb(0) = _RS232.ReadByte()              ' 讀取一筆字
            If (counter = 0) Then
               ProgressBar_ChipErase.Maximum = tempb(0)
            Else
               ProgressBar_ChipErase.Value += 1
            End If
            counter += 1
         Loop While (tempb(0) <> C_RS232_OK1)

         Label1.Text = "=== FlashRom: 燒錄記憶中.... ==="

         ProgressBar_ProgramFlash.Visible = True
         ProgressBar_ProgramFlash.Minimum = 0
         ' Total pages across all files: (byte 11 + 1) pages in each of the byte 13 - 1 non-final
         ' files, plus byte 12 + 1 in the last. For example, 7, 3 and 3 give 8 * 2 + 4 = 20,
         ' matching one increment per page in DoUpdateFlash.
         ProgressBar_ProgramFlash.Maximum = (DbCodePre(11) + 1) _
               * (DbCodePre(13) - 1) + DbCodePre(12) + 1
         ProgressBar_ProgramFlash.Value = 0

         DoUpdateFlash_ChipErase = True
      Catch ex As Exception
      End Try

   End Function

   ''' <summary>
   ''' Downloads one flash file of PageNumber * 2048 bytes and sends &amp;H9E once. Each 2048-byte
   ''' page goes as 8 blocks of 256 bytes. Each block waits for &amp;H94, is checksum-verified with
   ''' up to six attempts, and ends with &amp;HB2. After the last page the method requires &amp;HE8
   ''' within 4 seconds.
   ''' </summary>
   Private Function DoUpdateFlash(ByVal bFlag1 As Boolean, ByVal strAddress As String) As Boolean
      Dim counter As Integer, tempb(0) As Byte
      Dim i, j, PageNumber As Integer
      Dim Retry, CheckSum, jk As Integer
      Dim tempbf As Byte           ' Check sum read form updater
      Dim temps As String
      Dim MaxPageNumber As Integer
      Dim IndexAddress As Long
      Dim tick1, tick2 As Single                       ' 系統 Timer 計時
      Dim responseStream As IO.Stream
      Dim Reader As IO.BinaryReader
      Dim aBuffer() As Byte
      Dim LongResult As Long

      DoUpdateFlash = False
      temps = "=== 下載FlashRom更新資料中. ==="

      Label1.Text = temps
      Do
         Application.DoEvents()
      Loop While (Label1.Text <> temps)

      Try
         If (bWeb) Then
            ' == 下載程式之串流 (與網)------------------------------------------
            responseStream = myWebClient.OpenRead(strAddress)
            Reader = New System.IO.BinaryReader(responseStream)
         Else
            ' == 下載程式之串流 (Local)------------------------------------------
            responseStream = New System.IO.FileStream(strAddress, _
                  System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Reader = New System.IO.BinaryReader(responseStream)
         End If

         ' The last file uses the page count in byte 12, the others byte 11. With byte 11 = 7, a
         ' file holds 8 pages = 16384 bytes.
         If (bFlag1 = True) Then
            PageNumber = DbCodePre(12) + 1                ' 最後一頁
            MaxPageNumber = DbCodePre(12)
         Else
            PageNumber = DbCodePre(11) + 1
            MaxPageNumber = DbCodePre(11)
         End If
         ' Eight blocks of 256 make the 2048 bytes per page, so the i and j loops use up exactly
         ' the buffer.
         IndexAddress = PageNumber * 2048 - 1                ' 一個block大小2048bytes
         ReDim aBuffer(IndexAddress)
         For LongResult = 0 To IndexAddress
            aBuffer(LongResult) = Reader.ReadByte()
         Next LongResult
         ' close file
         Reader.Close()
         responseStream.Close()
      Catch ex As Exception
         If (responseStream IsNot Nothing) Then responseStream.Close()
         MessageBox.Show(Me, "請檢查接線後重試!", _
             "<9>下載更新資料失敗", MessageBoxButtons.OK, MessageBoxIcon.Error)
         Exit Function
      End Try

      temps = "=== FlashRom 燒錄資料中.... ==="

      Label1.Text = temps
      Do
         Application.DoEvents()
      Loop While (Label1.Text <> temps)

      IndexAddress = 0
      Try
         tempb(0) = C_RS232_F1
         _RS232.Write(tempb, 0, 1)
         For i = 0 To MaxPageNumber                      ' Start loop for reading command
            For j = 0 To 7             ' Write_FlashRom
               tick1 = Timer()
               Do
                  tick2 = Timer()
                  If (tick2 < tick1) Then tick2 = tick2 + 86400
                  If ((tick2 - tick1) > 2) Then               ' timeout
                     MessageBox.Show(Me, "請檢查接線後重試!", _
                           "<9A>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
                     Throw New Exception
                  End If
                  Application.DoEvents()
               Loop While (_RS232.BytesToRead <> 1)
               tempbf = _RS232.ReadByte()
               If (tempbf <> C_RS232_F2) Then
                  MessageBox.Show(Me, "請檢查接線後重試!", _
                         "<9B>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
                  Throw New Exception
               End If
               For Retry = 0 To 5
                  CheckSum = 0
                  For jk = 0 To 255
                     tempb(0) = aBuffer(IndexAddress)
                     _RS232.Write(tempb, 0, 1)
                     CheckSum += aBuffer(IndexAddress)
                     If (CheckSum >= 256) Then           ' 求 Check Sum
                        CheckSum -= 256
                     End If
                     IndexAddress += 1
                  Next jk
                  tick1 = Timer()
                  Do
                     tick2 = Timer()
                     If (tick2 < tick1) Then tick2 = tick2 + 86400
                     If ((tick2 - tick1) > 2) Then            ' timeout
                        MessageBox.Show(Me, "請檢查接線後重試!", _
                              "<9C>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Throw New Exception
                     End If
                     Application.DoEvents()
                  Loop While (_RS232.BytesToRead <> 1)
                  tempbf = _RS232.ReadByte()
                  If (tempbf = CheckSum) Then Exit For
                  If (Retry >= 5) Then
                     MessageBox.Show(Me, "請檢查接線後重試!", _
                           "<9D>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
                     Throw New Exception
                  End If
                  tempb(0) = &H4E
                  _RS232.Write(tempb, 0, 1)
                  ' Steps back over the 256 bytes just sent so the retry resends the same block.
                  IndexAddress -= 256
                  ' Counts retries only, for the status line below.
                  counter += 1
               Next Retry
               tempb(0) = &HB2
               _RS232.Write(tempb, 0, 1)
               ' The status line shows the page, the block, the next byte offset into the buffer
               ' and the retries so far.
               Label1.Text = "B4=" & i & ", B=" & j & ", ic=" & IndexAddress & ", ET=" & counter
            Next j
            ' Advances once per page, the unit counted when DoUpdateFlash_ChipErase sized this
            ' bar.
            ProgressBar_ProgramFlash.Value += 1
         Next i

         tick1 = Timer()
         Do                                              ' Wait for the Response
            tick2 = Timer()
            If (tick2 < tick1) Then tick2 = tick2 + 86400
            If ((tick2 - tick1) > 4) Then               ' timeout
               MessageBox.Show(Me, "請檢查接線後重試!", _
                     "<9E>RS232 逾時", MessageBoxButtons.OK, MessageBoxIcon.Error)
               Throw New Exception
            End If
            Application.DoEvents()
         Loop While (_RS232.BytesToRead <> 1)
         tempbf = _RS232.ReadByte()
         If (tempbf <> C_RS232_OK1) Then
            MessageBox.Show(Me, "請檢查接線後重試!", _
                   "<9F>RS232傳輸錯誤", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Throw New Exception
         End If
         DoUpdateFlash = True
      Catch ex As Exception
      End Try
   End Function

   ''' <summary>
   ''' End stops the application at once, without running the usual form-closing events.
   ''' </summary>
   Private Sub btnEND_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles btnEND.Click
      End
   End Sub

End Class
