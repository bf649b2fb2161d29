' Stand-in for the GPS unit, a device that is not rebuilt here: it answers SPC30's side of the serial
' protocol on a pseudo-terminal linked as a serial port name, and keeps what it is sent in its memory
' folder (cpu.bin, flash.bin).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class GpsUnit
   Private Declare Function posix_openpt Lib "libc.so.6" (ByVal flags As Integer) As Integer
   Private Declare Function grantpt Lib "libc.so.6" (ByVal fd As Integer) As Integer
   Private Declare Function unlockpt Lib "libc.so.6" (ByVal fd As Integer) As Integer
   Private Declare Function ptsname Lib "libc.so.6" (ByVal fd As Integer) As IntPtr
   Private Declare Function open Lib "libc.so.6" (ByVal path As String, ByVal flags As Integer) As Integer
   Private Declare Function close Lib "libc.so.6" (ByVal fd As Integer) As Integer
   Private Declare Function read Lib "libc.so.6" (ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
   Private Declare Function write Lib "libc.so.6" (ByVal fd As Integer, ByVal buffer() As Byte, ByVal count As IntPtr) As IntPtr
   Private Declare Function poll Lib "libc.so.6" (ByRef pollfd As Long, ByVal count As Integer, ByVal timeout As Integer) As Integer
   Private Declare Function symlink Lib "libc.so.6" (ByVal target As String, ByVal linkpath As String) As Integer

   Const O_RDWR As Integer = 2
   Const O_NOCTTY As Integer = &H100
   Const POLLIN As Long = 1
   Const EraseSectors As Byte = 8

   Public ReadOnly PortName, ModelName, MemoryFolder As String
   Public Version As Integer
   Private master, slave As Integer
   Private stopping As Boolean
   Private worker As Thread
   Private conditionCode(17) As Byte
   Private flashFilesWritten As Integer

   Public Sub New(ByVal portName As String, ByVal modelName As String, ByVal version As Integer, ByVal memoryFolder As String)
      Me.PortName = portName
      Me.ModelName = modelName
      Me.Version = version
      Me.MemoryFolder = memoryFolder
   End Sub

   Public Sub Start()
      Directory.CreateDirectory(MemoryFolder)
      master = posix_openpt(O_RDWR Or O_NOCTTY)
      If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IOException("no pseudo-terminal")
      Dim slaveName As String = Marshal.PtrToStringAnsi(ptsname(master))
      slave = open(slaveName, O_RDWR Or O_NOCTTY)
      If symlink(slaveName, PortName) <> 0 Then Throw New IOException("cannot link " & PortName)
      worker = New Thread(AddressOf Run)
      worker.IsBackground = True
      worker.Start()
   End Sub

   Public Sub [Stop]()
      stopping = True
      worker.Join()
      File.Delete(PortName)
      close(slave)
      close(master)
   End Sub

   Private Sub Run()
      Try
         Do
            Dim command As Byte = ReceiveByte()
            Select Case command
               Case &H1B
                  If ReceiveByte() = &H50 Then Send(&H2E)
               Case &H4D
                  Dim answer(9) As Byte
                  For i As Integer = 0 To 7
                     answer(i) = CByte(AscW(ModelName(i)) + 128)
                  Next
                  answer(8) = CByte(Version \ 256)
                  answer(9) = CByte(Version Mod 256)
                  Send(answer)
               Case &H48
                  Send(Text.Encoding.ASCII.GetBytes(ModelName.Substring(2, 6)))
               Case &H47
                  conditionCode = ReceiveBlock(&HC7, 18)
                  flashFilesWritten = 0
                  If conditionCode(14) <> 0 Then ReceiveCpuImage()
               Case &H9D
                  EraseFlash()
               Case &H9E
                  ReceiveFlashFile()
               Case Else
                  AnswerAccessSequence()
            End Select
         Loop
      Catch ex As OperationCanceledException
      End Try
   End Sub

   ' The access sequence: 17 bytes, with a challenge after the 11th and the 17th, then the unit's 32 bytes.
   Private Sub AnswerAccessSequence()
      Dim random As New Random()
      ReceiveBytes(10)
      Send(CByte(random.Next(256)))
      ReceiveBytes(1 + 6)
      Send(CByte(random.Next(256)))
      ReceiveBytes(1)
      Dim parameters(31) As Byte
      Text.Encoding.ASCII.GetBytes(ModelName, 0, 8, parameters, 0)
      parameters(23) = CByte(Version Mod 256)
      parameters(24) = CByte(Version \ 256)
      Send(parameters)
   End Sub

   Private Sub ReceiveCpuImage()
      Using cpu As FileStream = File.Create(Path.Combine(MemoryFolder, "cpu.bin"))
         For page As Integer = 1 To conditionCode(14) + 3
            cpu.Write(ReceiveBlock(&HC7, 256), 0, 256)
         Next
      End Using
      Send(&H84)
      If conditionCode(13) = 0 Then UpdateDone()
   End Sub

   Private Sub EraseFlash()
      File.WriteAllBytes(Path.Combine(MemoryFolder, "flash.bin"), New Byte() {})
      Send(EraseSectors)
      For sector As Byte = 1 To EraseSectors - 1
         Send(sector)
      Next
      Send(&HE8)
   End Sub

   Private Sub ReceiveFlashFile()
      flashFilesWritten += 1
      Dim lastFile As Boolean = (flashFilesWritten = conditionCode(13))
      Dim pages As Integer = If(lastFile, conditionCode(12), conditionCode(11)) + 1
      Using flash As New FileStream(Path.Combine(MemoryFolder, "flash.bin"), FileMode.Append)
         For block As Integer = 1 To pages * 8
            flash.Write(ReceiveBlock(&H94, 256), 0, 256)
         Next
      End Using
      Send(&HE8)
      If lastFile Then UpdateDone()
   End Sub

   Private Sub UpdateDone()
      Version = 256 * conditionCode(2) + conditionCode(3)
   End Sub

   ' Asks for a block, answers its sum mod 256, and takes it again after "N" until it is confirmed.
   Private Function ReceiveBlock(ByVal request As Byte, ByVal length As Integer) As Byte()
      Dim block() As Byte
      Send(request)
      Do
         block = ReceiveBytes(length)
         Dim sum As Integer = 0
         For Each b As Byte In block
            sum = (sum + b) Mod 256
         Next
         Send(CByte(sum))
      Loop While ReceiveByte() = &H4E
      Return block
   End Function

   Private Function ReceiveBytes(ByVal length As Integer) As Byte()
      Dim data(length - 1) As Byte
      For i As Integer = 0 To length - 1
         data(i) = ReceiveByte()
      Next
      Return data
   End Function

   Private Function ReceiveByte() As Byte
      Dim one(0) As Byte
      Do
         If stopping Then Throw New OperationCanceledException()
         Dim pollfd As Long = master Or (POLLIN << 32)          ' struct pollfd { int fd; short events, revents; }
         If poll(pollfd, 1, 100) > 0 AndAlso read(master, one, New IntPtr(1)).ToInt64() = 1 Then Return one(0)
      Loop
   End Function

   Private Sub Send(ByVal ParamArray data() As Byte)
      write(master, data, New IntPtr(data.Length))
   End Sub
End Class
