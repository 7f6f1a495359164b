''' <summary>
''' Runs a new frmSync as the main form, and the program ends when that form closes.
''' </summary>
Module Program
    Sub Main()
        Application.Run(New frmSync)
    End Sub
End Module
