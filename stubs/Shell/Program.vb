' Stand-in for the host shell: the program that starts it. It loads the module, fires the one topic
' given on its command line, prints each event the module publishes and what the topic's
' arguments hold afterwards, and ends.
Imports Host

Namespace Shell

    Public Module Program

        <STAThread()>
        Public Function Main(ByVal args As String()) As Integer
            If args.Length = 0 OrElse args(0) = "--help" OrElse args(0) = "-h" Then
                PrintHelp()
                Return If(args.Length = 0, 1, 0)
            End If
            Dim topic As String = args(0)
            If Not TopicArguments.Usage.ContainsKey(topic) Then
                Console.Error.WriteLine("Unknown topic " & topic & "; Shell.exe --help lists them.")
                Return 1
            End If

            Dim host As New ShellHost()
            host.Start()
            Dim e As EventArgs
            Try
                e = New TopicArguments(host.RootWorkItem).Build(topic, args.Skip(1).ToArray())
            Catch ex As Exception
                Console.Error.WriteLine("Usage: Shell.exe " & topic & " " & TopicArguments.Usage(topic) & " (" & ex.Message & ")")
                Return 1
            End Try

            Console.WriteLine("Firing " & topic & ShellHost.Describe(e))
            Try
                host.Fire(topic, e)
            Catch ex As Exception
                Console.Error.WriteLine(topic & " failed: " & ex.ToString())
                Return 1
            End Try
            Console.WriteLine("Done " & topic & ShellHost.Describe(e))
            Return 0
        End Function

        Private Sub PrintHelp()
            Console.WriteLine("Shell.exe <Topic> [arguments]: loads the EBT card reader module, fires the topic, prints")
            Console.WriteLine("each event the module publishes and the topic's arguments after it ran, and ends.")
            Console.WriteLine()
            Console.WriteLine("Topics and their arguments:")
            For Each topic As KeyValuePair(Of String, String) In TopicArguments.Usage
                Console.WriteLine("  " & topic.Key & " " & topic.Value)
            Next
            Console.WriteLine()
            Console.WriteLine("<familyID>     the family number (FFFamilyID) of a benefit family in the clinic data; the")
            Console.WriteLine("               shell passes its first economic unit and its current clinic")
            Console.WriteLine("<PAN>          the 16-digit card number")
            Console.WriteLine("<benefitsFile> an XML file of BenefitsData elements, in the data folder or a path")
            Console.WriteLine("[effectiveDate] e.g. 2026-12-15; now when left out")
            Console.WriteLine()
            Console.WriteLine("Data folder: " & HostData.Folder & " (set EBT_HOST_DATA to use another).")
            Console.WriteLine("The emulator's reply files (data/emulator/<HOST>/*.xml) are copied to")
            Console.WriteLine("c:\MPSCWIC\<HOST>\<Name>.xml in the working directory before the topic is fired.")
        End Sub

    End Module

End Namespace
