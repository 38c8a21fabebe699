<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DesignerTests")>

''' <summary>
''' Program start: hands the command line to DesignerMain and ends the process with its return
''' code.
''' </summary>
Module Program

    <STAThread()>
    Public Function Main() As Integer
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Return DesignerMain(My.Application.CommandLineArgs)
    End Function

End Module
