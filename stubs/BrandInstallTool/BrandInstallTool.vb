' Stand-in for BrandInstallTool.exe, the activation wizard of the QLM licensing library, which no registry serves here.
' The licence server stand-in accepts no key, so it only says what it was given and that nothing can be activated.
Module BrandInstallTool
    Sub Main(ByVal args As String())
        Console.WriteLine("Activation wizard stand-in started with: " & String.Join(" ", args))
        Console.WriteLine("The license server accepts no key: nothing was activated.")
    End Sub
End Module
