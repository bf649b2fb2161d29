' Drives the real FormSPC30 on the X display, against the stand-in GPS unit and update server (stubs/).
Imports System.IO
Imports System.Net

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute above runs these tests one at a time because they all share the fixed
''' port path and server port. xUnit builds a new instance for each test, so each test gets its own
''' memory folder name.
''' </summary>
Public Class FormSPC30Tests
   Const Port As String = "/dev/ttyUSB0"
   Const ServerPort As Integer = 8932
   ''' <summary>
   ''' GpsUnit.Start creates this folder and WithUnit deletes it recursively, so a test that writes
   ''' into it before starting the unit must create it itself.
   ''' </summary>
   Private ReadOnly memory As String = Path.Combine(Path.GetTempPath(), "spc30-unit-" & Guid.NewGuid().ToString("N"))
   Private ReadOnly served As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updates")

   ''' <summary>
   ''' Searches nested controls too and takes the first match; a name that matches nothing throws at
   ''' the index, which fails the test.
   ''' </summary>
   Private Shared Function Find(Of T As Control)(ByVal form As Form, ByVal name As String) As T
      Return CType(form.Controls.Find(name, True)(0), T)
   End Function

   ''' <summary>
   ''' DoEvents lets the form handle the messages queued by Show before the test reads or clicks its
   ''' controls.
   ''' </summary>
   Private Shared Function ShowForm() As FormSPC30
      Dim form As New FormSPC30()
      form.Show()
      Application.DoEvents()
      Return form
   End Function

   ' Presses a button of the form and answers each message box it opens with OK or the given answer, returning their captions.
   Private Shared Function Press(ByVal form As Form, ByVal button As String, Optional ByVal answer As String = "Yes") As List(Of String)
      ' The captions also record which boxes have been answered. A later box with a caption
      ' already seen is not clicked.
      Dim captions As New List(Of String)
      ' A Tick handler runs on the UI thread, which keeps pumping messages while a modal box is
      ' open. This timer is what closes the boxes that would otherwise block PerformClick.
      Using answerer As New Timer()
         answerer.Interval = 100
         AddHandler answerer.Tick, Sub()
                                      ' The snapshot is taken because clicking a button closes its
                                      ' box and changes OpenForms while it is being walked.
                                      For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If box IsNot form AndAlso box.Visible AndAlso Not captions.Contains(box.Text) Then
                                            captions.Add(box.Text)
                                            For Each choice As Control In box.Controls.Cast(Of Control).ToList()
                                               ' With the default answer a Yes/No box gets Yes;
                                               ' passing "No" clicks No instead. A box with only OK
                                               ' gets OK either way.
                                               If choice.Text = answer OrElse choice.Text = "OK" Then CType(choice, Button).PerformClick()
                                            Next
                                         End If
                                      Next
                                   End Sub
         answerer.Start()
         ' PerformClick returns only after the click handler finishes, including every modal box
         ' the timer closed, so the captions are complete here.
         Find(Of Button)(form, button).PerformClick()
      End Using
      Return captions
   End Function

   Private Sub WithUnit(ByVal model As String, ByVal body As Action(Of FormSPC30))
      ' The unit starts before the form is shown, so its port link already exists when the form
      ' lists ports. The version &H110 is the "0110" that AssertFoundUnit expects before an
      ' update.
      Dim unit As New GpsUnit(Port, model, &H110, memory)
      unit.Start()
      Try
         Using form As FormSPC30 = ShowForm()
            Find(Of ComboBox)(form, "cbbCOM").Text = Port          ' the port the user picks
            body(form)
         End Using
      Finally
         ' Runs even when the body fails: stopping the unit removes the port link so the next test
         ' can create it again.
         unit.Stop()
         Directory.Delete(memory, True)
      End Try
   End Sub

   Private Sub WithServer(ByVal folder As String, ByVal body As Action)
      ' Sends every WebRequest through the stub server, which serves absolute URIs as a proxy
      ' would. It is set before the form makes any request.
      WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & ServerPort)
      Dim server As New UpdateServer(folder, ServerPort)
      server.Start()
      Try
         body()
      Finally
         ' Stopping the listener frees the port for the next test.
         server.Stop()
      End Try
   End Sub

   Private Shared Sub AssertFoundUnit(ByVal form As Form, ByVal version As String)
      Assert.Equal("YA100", Find(Of Label)(form, "lblModelName").Text)
      Assert.Equal(version, Find(Of Label)(form, "lblFullVersion").Text)
      Assert.Equal("偵測了 " & Port & " ,發現可更新裝置.", Find(Of Label)(form, "Label1").Text)
   End Sub

   Private Sub AssertNothingWritten()
      ' GetFiles does not recurse, so only cpu.bin or flash.bin count here. The "served" subfolder
      ' made by UpdateRefusesAnOutdatedUpdater is a directory and does not count.
      Assert.Empty(Directory.GetFiles(memory))
   End Sub

   <Fact>
   Public Sub StartListsTheSerialPorts()
      Using form As FormSPC30 = ShowForm()
         Dim ports() As String = IO.Ports.SerialPort.GetPortNames()
         Assert.Equal(ports, Find(Of ComboBox)(form, "cbbCOM").Items.Cast(Of String)())
         Assert.Equal("偵測到共 " & ports.Length & " 個 COM 埠.", Find(Of Label)(form, "Label1").Text)
      End Using
   End Sub

   <Fact>
   Public Sub ExitEndsTheProgram()
      ' The point is taken relative to the form because xdotool's mousemove --window moves
      ' relative to that window. The separate process is expected to lay its form out the same
      ' way.
      Dim center As Drawing.Point   ' of 退出 in the window, as laid out on this display
      Using form As FormSPC30 = ShowForm()
         Dim button As Button = Find(Of Button)(form, "btnEND")
         center = form.PointToClient(button.PointToScreen(New Drawing.Point(button.Width \ 2, button.Height \ 2)))
      End Using
      ' The program runs in its own mono process so that its exit cannot end the test host.
      Dim program As Process = Process.Start("mono", """" & GetType(FormSPC30).Assembly.Location & """")
      Try
         Using xdotool As Process = Process.Start("xdotool", _
                  "search --sync --onlyvisible --name ^SPC30$ mousemove --window %1 " & center.X & " " & center.Y & " click 1")
            Assert.True(xdotool.WaitForExit(30000))
         End Using
         Assert.True(program.WaitForExit(30000))
         Assert.Equal(0, program.ExitCode)
      Finally
         ' Kills the program if an assertion failed first, so no window is left open for the next
         ' test.
         If Not program.HasExited Then program.Kill()
      End Try
   End Sub

   <Fact>
   Public Sub SpecifyFindPortFindsTheUnit()
      WithUnit("TSTYA100", Sub(form)
                              Press(form, "btnSpecifyFindPort")
                              Press(form, "btnSpecifyFindPort")          ' again, on the port the first search left open
                              AssertFoundUnit(form, "0110")
                           End Sub)
   End Sub

   <Fact>
   Public Sub SpecifyFindPortRejectsAUnitThatCannotBeUpdated()
      ' Same unit but with model name TSTXA100. The form must report that no updatable device was
      ' found.
      WithUnit("TSTXA100", Sub(form)
                              Press(form, "btnSpecifyFindPort")
                              Assert.Equal("偵測了 " & Port & " ,未發現可更新裝置.", Find(Of Label)(form, "Label1").Text)
                           End Sub)
   End Sub

   <Fact>
   Public Sub AutoFindPortFindsTheUnit()
      WithUnit("TSTYA100", Sub(form)
                              ' A search that finds nothing goes on to /dev/ttyS0, the machine's console: search only when the unit is listed first.
                              Assert.Equal(Port, Find(Of ComboBox)(form, "cbbCOM").Items(0))
                              Press(form, "btnAutoFindPort")
                              Press(form, "btnAutoFindPort")
                              AssertFoundUnit(form, "0110")
                           End Sub)
   End Sub

   <Fact>
   Public Sub UpdateWritesTheServedFirmwareIntoTheUnit()
      WithServer(served, Sub()
         WithUnit("TSTYA100", Sub(form)
                                 Press(form, "btnSpecifyFindPort")
                                 ' Exactly two boxes are expected, in this order: the
                                 ' confirmation, answered Yes, then the completion notice.
                                 Assert.Equal({"<4A>確認更新", "更新完成"}, Press(form, "btnUPDATE"))
                                 Assert.Equal("=== 完成更新 ! ===", Find(Of Label)(form, "Label1").Text)
                                 For Each bar As String In {"ProgressBar1", "ProgressBar_ChipErase", "ProgressBar_ProgramFlash"}
                                    Assert.Equal(Find(Of ProgressBar)(form, bar).Maximum, Find(Of ProgressBar)(form, bar).Value)
                                 Next
                                 ' The served files share this prefix and end in 0n, 1n and 2n.
                                 ' cpu.bin must equal 0n, and flash.bin must equal 1n followed by
                                 ' 2n, the order in which the unit appends flash files after an
                                 ' erase empties flash.bin.
                                 Dim files As String = Path.Combine(served, "GSPTCN", "YA100", "CCCYA100.b")
                                 Assert.Equal(File.ReadAllBytes(files & "0n"), File.ReadAllBytes(Path.Combine(memory, "cpu.bin")))
                                 Assert.Equal(File.ReadAllBytes(files & "1n").Concat(File.ReadAllBytes(files & "2n")), _
                                       File.ReadAllBytes(Path.Combine(memory, "flash.bin")))
                                 Press(form, "btnSpecifyFindPort")
                                 ' After the last flash file the unit sets its version to 256 ×
                                 ' condition byte 2 + byte 3. The expected "0205" means those
                                 ' bytes were 2 and 5, i.e. 256×2+5 = &H205.
                                 AssertFoundUnit(form, "0205")
                              End Sub)
      End Sub)
   End Sub

   <Fact>
   Public Sub UpdateAnsweredNoWritesNothing()
      WithServer(served, Sub()
         WithUnit("TSTYA100", Sub(form)
                                 ' Only the confirmation appears. After No, all four search and
                                 ' update controls must be enabled again.
                                 Assert.Equal({"<4A>確認更新"}, Press(form, "btnUPDATE", "No"))
                                 AssertNothingWritten()
                                 For Each control As String In {"btnUPDATE", "btnSpecifyFindPort", "btnAutoFindPort", "cbbCOM"}
                                    Assert.True(Find(Of Control)(form, control).Enabled, control)
                                 Next
                              End Sub)
      End Sub)
   End Sub

   <Fact>
   Public Sub UpdateWithTheServerDownWritesNothing()
      ' Only the proxy is set and no UpdateServer is started, so nothing listens on that port. The
      ' form must show its connection-failure box.
      WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & ServerPort)
      WithUnit("TSTYA100", Sub(form)
                              Assert.Equal({"<1>連接更新伺服器失敗"}, Press(form, "btnUPDATE"))
                              AssertNothingWritten()
                           End Sub)
   End Sub

   <Fact>
   Public Sub UpdateRefusesAnOutdatedUpdater()
      ' The altered copy lives under the memory folder, so WithUnit's cleanup removes it. Creating
      ' it here also creates that folder before the unit does.
      Dim outdated As String = Path.Combine(memory, "served", "GSPTCN", "VTNV")
      Directory.CreateDirectory(outdated)
      Dim code() As Byte = File.ReadAllBytes(Path.Combine(served, "GSPTCN", "VTNV", "VVVYA100.bin"))
      ' Only the first byte differs from the shipped file. Every other path is missing from this
      ' folder, so the stub server answers 404 for it.
      code(0) = 3
      File.WriteAllBytes(Path.Combine(outdated, "VVVYA100.bin"), code)
      WithServer(Path.Combine(memory, "served"), Sub()
         WithUnit("TSTYA100", Sub(form)
                                 Assert.Equal({"<3>更新程式已過時"}, Press(form, "btnUPDATE"))
                                 AssertNothingWritten()
                              End Sub)
      End Sub)
   End Sub
End Class
