' Starts the stand-in GPS unit and the stand-in update server for SPC30 and stops them at the end of its input.
' Arguments: port model version(hex) memory-folder served-folder http-port
Module Program
   Sub Main(ByVal args() As String)
      Dim unit As New GpsUnit(args(0), args(1), Convert.ToInt32(args(2), 16), args(3))
      Dim server As New UpdateServer(args(4), CInt(args(5)))
      server.Start()
      unit.Start()
      Console.In.ReadToEnd()
      unit.Stop()
      server.Stop()
   End Sub
End Module
