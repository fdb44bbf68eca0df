' Device stand-in for the PC speaker, not the real one: off Windows, Microsoft.VisualBasic's Beep throws
' PlatformNotSupportedException, so this Beep rings the terminal bell instead. It is compiled into the
' library only off Windows (see src/dllActualizaBDAvt.vbproj), where the unqualified Beep() calls of
' claActBDAvt bind to it before the imported one.
Module modBeep
    Sub Beep()
        Console.Beep()
    End Sub
End Module
