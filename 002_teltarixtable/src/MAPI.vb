' Declares Windows Input Method Manager entry points so a window's IME context can be obtained,
' its composition string read, and the context released afterwards.
Option Explicit On
''===============================================================================
''  Class  MAPI
''===============================================================================
Friend Module MAPI
#Region "Windows API宣言"
	<System.Runtime.InteropServices.DllImport("Imm32.dll")> Public Function ImmGetContext(ByVal hWnd As IntPtr) As Integer
	End Function

	''' <summary>
	''' Each context obtained from ImmGetContext should be released here, passing the same window
	''' handle.
	''' </summary>
	<System.Runtime.InteropServices.DllImport("Imm32.dll")> Public Function ImmReleaseContext(ByVal hWnd As IntPtr, ByVal hIMC As Integer) As Boolean
	End Function

	Public Declare Ansi Function ImmGetCompositionString Lib "Imm32.dll" Alias "ImmGetCompositionStringA" (ByVal hIMC As Integer, ByVal dwIndex As Integer, ByVal lpBuf As String, ByVal dwBufLen As Integer) As Integer

#End Region

End Module
