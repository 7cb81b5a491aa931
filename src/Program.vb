' Entry point that enables visual styles and runs MainForm until it closes.
Imports YaesuCatControl.UI

Module Program
    <STAThread>
    Friend Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainForm())
    End Sub
End Module
