''' <summary>
''' Entry point whose only work is running licence activation at startup.
''' </summary>
Module Program
    Sub Main()
        ActivateLicense()
    End Sub
End Module
