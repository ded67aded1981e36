Imports System.IO
Imports PNMLUtilities
Imports PNML

''' <summary>
''' This class declares the main of the Pnml2Any converter called from Tpn
''' </summary>
''' <remarks>Usage: pnml2any -type=xxxx where 'xxxx' is pnml, pim, cpn, emf, lola or an image extension (- or /)
''' pnml2any -operation=xxxx where 'xxxx' is <operation>, make_caseless, etc (- or /)
''' </remarks>
Public Module Main
    <STAThread()>
    Public Sub Main()
        Try
            ' Command returns the arguments as one string; splitting on single spaces leaves empty
            ' entries where spaces repeat, and the length check below skips them.
            Dim args = Command().Split(" ".ToCharArray)
            Dim files = New ArrayList
            Dim [to] = "pnml"
            Dim operation = ""
            For Each arg In args
                If arg.Length <> 0 Then
                    ' Any option must be type= or operation=. Any other option prints usage and
                    ' ends the run before any conversion.
                    If arg.StartsWith("/") OrElse arg.StartsWith("-") Then
                        Dim argt = arg.Substring(1)
                        If argt.ToLower.StartsWith("type=") Then
                            ' Strips the five characters of "type=", so -Type=PNG selects "png".
                            [to] = argt.ToLower.Substring(5)
                            Continue For
                        End If
                        If argt.ToLower.StartsWith("operation=") Then
                            operation = argt.ToLower.Substring(10)
                            Continue For
                        End If
                        Console.WriteLine("Usage: {0} [type=<format>] [operation=<operation] [inputfile]", Reflection.Assembly.GetEntryAssembly.GetName.Name)
                        Exit Sub
                    End If
                    files.Add(arg)
                End If
            Next
            ' Maps the short command-line name to the editor's operation name. Other names pass
            ' through unchanged.
            Select Case operation.ToLower
                Case "make_caseless"
                    operation = "change to case insensitive"
            End Select

            Dim convert As PnmlConverter = PnmlConverter.Outputting([to])
            If convert Is Nothing Then
                Console.Error.WriteLine("Fatal error: no converter defined for the file type defined by extension " + [to])
                Exit Sub
            End If
            If files.Count = 0 Then
                convert.ConvertedStdinToStdout(Nothing)
                Exit Sub
            End If
            ' Loop on input arguments
            For Each fileName As String In files
                ' A missing file only warns, and the remaining files are still converted.
                If Not File.Exists(fileName) Then
                    Console.Error.WriteLine("Warning: file '" + fileName + "' does not exist, ignored")
                    Continue For
                End If
                ' Redirect stdin
                System.Console.SetIn(New StreamReader(fileName))
                ' The converter parses Console.In, so the redirection above decides which file it
                ' reads.
                convert.ConvertedStdinToStdout(operation)
                ' Closes this file's reader before the next file is opened.
                System.Console.In.Close()
            Next
        Catch e As Exception
            ' Any exception that reaches here ends the whole run, so files after the failing one
            ' are not converted.
            Console.Error.WriteLine("Fatal error: " + e.Message)
        End Try
    End Sub
End Module
