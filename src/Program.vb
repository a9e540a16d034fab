Module Program
    ''' <summary>
    ''' Starts the main window. A PDF path given as the first argument, as when a PDF is opened with
    ''' this program from the file manager, is opened at the end of Form1_Load.
    ''' </summary>
    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New Form1(args.FirstOrDefault()))
    End Sub
End Module
