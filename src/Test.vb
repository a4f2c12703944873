''' <summary>
''' Runs one context refresh on the active VBE code pane.
''' </summary>
Module Test

  Public Sub T()

    fenrodex.CodeContext.CodeContext.Refresh()
  End Sub

End Module
