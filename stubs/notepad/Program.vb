' Stand-in for Windows Notepad (notepad.exe), the host program the designer starts with a file
' path to let the user edit elements and arrays as JSON text (Controller.EditElements,
' Controller.EditArrayDesc). These machines have no Notepad and no desktop to type in, so this
' program leaves the file as it is, unless an edit is handed over through the environment:
'   NOTEPAD_STUB_TEXT  the new text of the file (written as UTF-8 with a BOM, like Notepad)
'   NOTEPAD_STUB_FROM  a file whose text replaces the file
' Run through the `notepad` shell wrapper beside it (mono notepad.exe "$@"), put on the PATH.

Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Return 0
        End If
        Dim path As String = String.Join(" ", args)
        Dim text As String = System.Environment.GetEnvironmentVariable("NOTEPAD_STUB_TEXT")
        Dim from As String = System.Environment.GetEnvironmentVariable("NOTEPAD_STUB_FROM")
        If text Is Nothing AndAlso Not String.IsNullOrEmpty(from) Then
            text = System.IO.File.ReadAllText(from)
        End If
        If text IsNot Nothing Then
            System.IO.File.WriteAllText(path, text, New System.Text.UTF8Encoding(True))
        End If
        Return 0
    End Function

End Module
