Module Program
    ''' <summary>
    ''' Starts the main window. A PDF path given as the first argument, as when a PDF is opened with
    ''' this program from the file manager, is opened at the end of Form1_Load.
    ''' </summary>
    <STAThread>
    Sub Main(args As String())
        ' .NET Framework shows an exception that a handler lets through in this dialog and goes on, as
        ' the form counts on (an unknown export format); Mono would end the program instead.
        AddHandler Application.ThreadException,
            Sub(sender, e)
                Using dialog As New ThreadExceptionDialog(e.Exception)
                    If dialog.ShowDialog() = DialogResult.Abort Then
                        Application.Exit()
                    End If
                End Using
            End Sub
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New Form1(args.FirstOrDefault()))
    End Sub
End Module
