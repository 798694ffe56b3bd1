''' <summary>
''' Shows MainForm and runs its message loop until it closes.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Application.Run(New MainForm)
    End Sub

End Module
