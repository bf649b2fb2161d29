Namespace My
   ' Starts the program with its main form (MyType WindowsForms supplies Sub Main).
   Partial Friend Class MyApplication
      Protected Overrides Sub OnCreateMainForm()
         Me.MainForm = Global.SPC30.FormSPC30
      End Sub
   End Class
End Namespace
