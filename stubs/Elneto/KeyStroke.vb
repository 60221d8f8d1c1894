' Stands in for the host's keyboard hook library (HookLibrary): the hotkey handed to
' IModuleAPI.YSHotkeyAction (the module reads nothing from it).
Namespace HookLibrary

    Public Class KeyStroke
    End Class

End Namespace
