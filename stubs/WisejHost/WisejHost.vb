' Stand-in for the Wisej host, which loads a Wisej application and calls its Main. This one runs
' the application as a desktop program, with src/Web.config as its configuration.
Module WisejHost
    Sub Main()
        ChatasaurWiseJTest.Program.Main()
        System.Windows.Forms.Application.Run(System.Windows.Forms.Application.OpenForms(0))
    End Sub
End Module
