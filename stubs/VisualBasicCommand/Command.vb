' Stand-in for one member of Visual Basic's run-time library under Mono: Interaction.Command(), the
' command line after the program's name. Mono's builds the line again from the process's arguments and
' puts an argument that holds a blank in quotes whole ("/RStudio files"), so the programs' parse of a
' switch's value (009, 026, 030: /R"Studio files") ends at the blank. This one gives the line in the form
' those programs write it themselves: a switch whose value holds a blank is /X"value". On Windows it is
' the library's own Command(). Compiled into 013 (DorleTra) in the global namespace, so that the
' programs' own calls bind to it before the project-level import of Microsoft.VisualBasic.
Namespace Global
    Public Module VisualBasicCommand
        Public Function Command() As String
            If Type.GetType("Mono.Runtime") Is Nothing Then Return Microsoft.VisualBasic.Interaction.Command()
            Return String.Join(" ", Environment.GetCommandLineArgs.Skip(1).Select(
                Function(a) If(Not a.Contains(" "), a, If(a.StartsWith("/"), a.Insert(2, """") & """", """" & a & """"))))
        End Function
    End Module
End Namespace
