Namespace CodeContext

''' <summary>
''' Property to indicate if action or code was performed over an ActiveWindow
''' </summary>
''' <remarks></remarks>
Module ActiveWindow

    Friend Property Type As VBIDE.vbext_WindowType
	
	Friend Sub Initialize()
		If Connect.CurrentVBE IsNot Nothing AndAlso Connect.CurrentVBE.ActiveWindow IsNot Nothing Then
			Type = Connect.CurrentVBE.ActiveWindow.Type
		Else 
			' -1 marks a missing editor or active window and is not a vbext_WindowType member.
			Type = -1
		End If
	End Sub
	
End Module
End Namespace
