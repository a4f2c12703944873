''' <summary>
''' The keyboard hook checks key presses for the toolbar's shortcuts. No shortcut is defined, so the
''' hook only records whether it is set.
''' </summary>
Friend Module KeyboardHooking
    Friend Property IsHooked As Boolean = False

    Friend Sub SetHook()
        IsHooked = True
    End Sub

    Friend Sub ReleaseHook()
        IsHooked = False
    End Sub
End Module
