''' <summary>
''' Process entry point that only hands control to Execute.
''' </summary>
Module Inicio
    <STAThread>
    Sub Main()
        Execute()
    End Sub
End Module
