''' <summary>
''' Main, marked STAThread for WinForms, hands all work to Run.
''' </summary>
Module Inicio
    <STAThread>
    Sub Main()
        Run()
    End Sub
End Module
