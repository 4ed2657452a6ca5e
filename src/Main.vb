' Reads Petri nets in PNML, simulates each one until a stop limit is reached, and writes the
' results as an indented XML report on standard output. Diagnostics, help text and progress marks
' go to standard error, so standard output carries only the report. Main parses the options into
' module-level fields and collects the inputs, then calls readAndSimulate once for each input.
' readAndSimulate resets the counters and builds a new game whose reporter callbacks update those
' counters. The simulator polls stopCriterionMet against the counters and the game, so the shared
' game field must be set before the run starts.
Imports System.IO
Imports System.Xml
Imports System.Console
Imports System.Diagnostics.Process

Imports PNML, PNMLIO, PNMLUtilities, PNMLTokenGame

Public Module Main

            ''' <summary>
            ''' Double.MaxValue means no time limit unless /t or /time lowers it.
            ''' </summary>
            Private maxTime As Double = Double.MaxValue
            ''' <summary>
            ''' The stop test uses a strict greater-than, so /c=10 ends the run once the eleventh
            ''' case completes. With the Integer.MaxValue default, that test can never fire.
            ''' </summary>
            Private maxCompleted As Integer = Integer.MaxValue, maxGenerated As Integer = Integer.MaxValue
            ''' <summary>
            ''' Zero disables an indicator. readAndSimulate attaches indicators only for positive
            ''' values, which also keeps the Mod and division in the indicators away from zero.
            ''' </summary>
            Private progressTime As Double = 0, progressCompleted As Integer = 0, progressGenerated As Integer = 0

            ''' <summary>
            ''' All flags start as False and are set only by their options.
            ''' </summary>
            Private nonFifo, useSmSimulator, bySS, onlyEC, onlyComplete, avgTotals As Boolean

            ''' <summary>
            ''' A lone "/" or "-" is not an option. That lets Main treat "-" as standard input.
            ''' </summary>
            Private Function isOption(ByVal arg As String) As Boolean
                  Return arg.Length > 1 AndAlso (arg.StartsWith("/") OrElse arg.StartsWith("-"))
            End Function

            ''' <summary>
            ''' Compares the text after the one-character prefix with each name, exactly and
            ''' ignoring case, so "-HELP" matches "help". With no match, the function falls through
            ''' and returns the default False.
            ''' </summary>
            Private Function scanValuelessOption(ByVal names As String(), ByVal arg As String) As Boolean
                  If isOption(arg) Then
                        For Each name As String In names
                              If arg.Substring(1).ToLower().Equals(name.ToLower()) Then
                                    Return True
                              End If
                        Next
                  End If
            End Function

            ''' <summary>
            ''' Matches "name=" at the start, ignoring case, and returns everything after the '=' in
            ''' lower case. For example, "/Time=2.5" with the name "time" gives "2.5". The name "t"
            ''' does not match "/time=3", because "time=3" does not start with "t=". On no match,
            ''' value is left unchanged.
            ''' </summary>
            Private Function scanStringOption(ByVal names As String(), ByRef value As String, ByVal arg As String) As Boolean
                  If isOption(arg) Then
                        For Each name As String In names
                              If arg.Substring(1).ToLower.StartsWith(name.ToLower + "=") Then
                                    value = arg.Substring(1).ToLower.Substring(name.Length + 1)
                                    Return True
                              End If
                        Next
                  End If
            End Function

            Private Function scanDoubleOption(ByVal names As String(), ByRef value As Double, ByVal arg As String) As Boolean
                  Dim svalue As String = ""
                  If scanStringOption(names, svalue, arg) Then
                        Try
                              value = Convert.ToDouble(svalue)
                              Return True
                        Catch ex As Exception
                        End Try
                  End If
            End Function

            ''' <summary>
            ''' Same as the Double version; out-of-range or non-numeric text yields False.
            ''' </summary>
            Private Function scanInt32Option(ByVal names As String(), ByRef value As Integer, ByVal arg As String) As Boolean
                  Dim svalue As String = ""
                  If scanStringOption(names, svalue, arg) Then
                        Try
                              value = Convert.ToInt32(svalue)
                              Return True
                        Catch ex As Exception
                        End Try
                  End If
            End Function

            ''' <summary>
            ''' Writes to standard error so that standard output stays reserved for the XML report.
            ''' </summary>
            Private Sub writeHelp()
                  Dim process As String = GetCurrentProcess().ProcessName
                  [Error].WriteLine("This is YasSim, version " + Installation.Version)
                  [Error].WriteLine("")
                  [Error].WriteLine("Usage: " + process + " [options] [filenames]")
                  [Error].WriteLine("")
                  [Error].WriteLine("Options:")
                  [Error].WriteLine("")
                  [Error].WriteLine("  /t=<double>  | /time=<double>")
                  [Error].WriteLine("     : simulate until time exceeds the given amount")
                  [Error].WriteLine("  /c=<integer> | /completed=<integer>")
                  [Error].WriteLine("     : simulate until # completed cases exceeds the given amount")
                  [Error].WriteLine("  /g=<integer> | /generated=<integer>")
                  [Error].WriteLine("     : simulate until # generated cases exceeds the given amount")
                  [Error].WriteLine("")
                  [Error].WriteLine("  /pt=<double>  | /progresstime=<double>")
                  [Error].WriteLine("     : output a t every time the given amount of simulated time has passed")
                  [Error].WriteLine("  /pc=<integer> | /progresscompleted=<integer>")
                  [Error].WriteLine("     : output a c every time the given amount of cases have completed")
                  [Error].WriteLine("  /pg=<integer> | /progressgenerated=<integer>")
                  [Error].WriteLine("     : output a g every time the given amount of cases have been generated")
                  [Error].WriteLine("")
                  [Error].WriteLine("  /nf          | nonfifo")
                  [Error].WriteLine("     : transitions consume for an arbitrary case, instead of the oldest case")
                  [Error].WriteLine("")
                  [Error].WriteLine("  /sm          | statemachine")
                  [Error].WriteLine("     : use a slightly faster simulator that assumes")
                  [Error].WriteLine("       a basic net in which every transition is 1-to-1")
                  [Error].WriteLine("")
                  [Error].WriteLine("  /byss       | bysourcesink")
                  [Error].WriteLine("     : aggregate by source and sink (usually, emitter and collector)")
                  [Error].WriteLine("  /onec       | onlyemittercollector")
                  [Error].WriteLine("     : only include flow from emitters to collectors")
                  [Error].WriteLine("  /oncp       | onlycomplete")
                  [Error].WriteLine("     : only include completed cases")
                  [Error].WriteLine("  /avg        | averagetotals")
                  [Error].WriteLine("     : average the totals")
                  [Error].WriteLine("")
                  [Error].WriteLine("e.g. " + process + " /byss /avg /pg=100 /time=2.71828 test.pnml")
            End Sub

      <STAThread()> Public Sub Main()
            Try
                  ' Command() gives the raw text after the program name. Splitting on single
                  ' spaces produces empty entries for repeated spaces, which the loop skips. A
                  ' path containing a space arrives as separate arguments.
                  Dim args() As String = Command().Split(" ".ToCharArray())
                  Dim filenames As ArrayList = New ArrayList()
                  For Each arg As String In args
                        If arg.Length = 0 Then Continue For
                        ' Each scanner is tried in turn, and the first match consumes the
                        ' argument. The value options have empty bodies because the scanner
                        ' already stored the value through its ByRef parameter.
                        If scanDoubleOption(New String() {"t", "time"}, maxTime, arg) Then
                        ElseIf scanInt32Option(New String() {"c", "completed"}, maxCompleted, arg) Then
                        ElseIf scanInt32Option(New String() {"g", "generated"}, maxGenerated, arg) Then
                        ElseIf scanDoubleOption(New String() {"pt", "progresstime"}, progressTime, arg) Then
                        ElseIf scanInt32Option(New String() {"pc", "progresscompleted"}, progressCompleted, arg) Then
                        ElseIf scanInt32Option(New String() {"pg", "progressgenerated"}, progressGenerated, arg) Then
                        ElseIf scanValuelessOption(New String() {"nf", "nonfifo"}, arg) Then
                              nonFifo = True
                        ElseIf scanValuelessOption(New String() {"sm", "statemachine"}, arg) Then
                              useSmSimulator = True
                        ElseIf scanValuelessOption(New String() {"byss", "bysourcesink"}, arg) Then
                              bySS = True
                        ElseIf scanValuelessOption(New String() {"onec", "onlyemittercollector"}, arg) Then
                              onlyEC = True
                        ElseIf scanValuelessOption(New String() {"oncp", "onlycomplete"}, arg) Then
                              onlyComplete = True
                        ElseIf scanValuelessOption(New String() {"avg", "averagetotals"}, arg) Then
                              avgTotals = True

                        ElseIf scanValuelessOption(New String() {"?", "h", "help"}, arg) Then
                              ' Help ends the program before any input is read, even if file names
                              ' came earlier.
                              writeHelp()
                              Return
                        Else
                              ' This also catches value options whose number failed to parse.
                              If isOption(arg) Then
                                    [Error].WriteLine("warning: nonexistent option '" + arg + "', ignored")
                              ElseIf arg = "-" OrElse System.IO.File.Exists(arg) Then
                                    filenames.Add(arg)
                              Else
                                    [Error].WriteLine("warning: nonexistent file '" + arg + "', ignored")
                              End If
                        End If
                  Next
                  ' With no usable file names, including when every named file was missing,
                  ' standard input is read.
                  If filenames.Count = 0 Then
                        readAndSimulate([In])
                  Else
                        For Each filename As String In filenames
                              If filename = "-" Then
                                    readAndSimulate([In])
                              Else
                                    ' Using closes each file even if readAndSimulate throws.
                                    Using rdr As New StreamReader(filename)
                                          readAndSimulate(rdr)
                                    End Using
                              End If
                        Next
                  End If
            Catch ex As Exception
                  ' Any exception escaping here stops processing of all remaining inputs.
                  [Error].WriteLine("Fatal error: " + ex.Message)
            End Try
      End Sub

      ''' <summary>
      ''' These counts are module-level; readAndSimulate resets them for each input file.
      ''' </summary>
      Private nrGenerations, nrCompletions As Integer
      ''' <summary>
      ''' Passed as a callback to the generated-cases reporter; stopCriterionMet reads this count.
      ''' </summary>
      Private Sub incrGeneration()
            nrGenerations += 1
      End Sub

      ''' <summary>
      ''' Prints one "g" each time the count is a multiple of the interval. With /pg=100, that is at
      ''' 100, 200, and so on.
      ''' </summary>
      Private Sub indicateGeneration()
            If nrGenerations Mod progressGenerated = 0 Then
                  [Error].Write("g"c)
            End If
      End Sub

      Private Sub incrCompletion()
            nrCompletions += 1
      End Sub

      ''' <summary>
      ''' Same scheme as indicateGeneration, driven by completions and /pc.
      ''' </summary>
      Private Sub indicateCompletion()
            If nrCompletions Mod progressCompleted = 0 Then
                  [Error].Write("c"c)
            End If
      End Sub

      ''' <summary>
      ''' Handles TimeAdvanced. It prints "t" when the whole number of elapsed intervals, floor(time
      ''' / progressTime), changes. With an interval of 0.5, a jump from 0.4 to 1.1 moves that
      ''' number from 0 to 2 but prints only one "t". The Static values persist across inputs.
      ''' </summary>
      Private Sub indicateTime(ByVal nextTime As Double)
            Static lastTime As Double = 0, lastMajorTime As Double = 0
            If nextTime = lastTime Then Return ' avoid false alarms due to double rounding errors
            Dim major As Double = Math.Floor(nextTime / progressTime)
            If major = lastMajorTime Then Return
            [Error].Write("t"c)
            lastMajorTime = major
      End Sub

      ''' <summary>
      ''' Replaced for each input. stopCriterionMet reads it, so it must be set before the simulator
      ''' runs.
      ''' </summary>
      Private game As PNMLGame


      ''' <summary>
      ''' Stops when either case count passes its limit, or when the task processor's next
      ''' consumption time passes maxTime.
      ''' </summary>
      Private Function stopCriterionMet() As Boolean
            Return (nrGenerations > maxGenerated OrElse nrCompletions > maxCompleted OrElse game.TaskProcessor.NextConsumptionTime() > maxTime)
      End Function

      Private Sub readAndSimulate(ByVal irdr As TextReader)


            Dim net As PNMLDocument
            Try
                  Dim reader As New XmlTextReader(irdr)
                  ' With no resolver, external DTDs and entities referenced by the input are not
                  ' fetched.
                  reader.XmlResolver = Nothing
                  ' On an import failure, a message is printed and nothing is written for this
                  ' input.
                  net = PNMLIO.PNMLIO.Import(reader, Nothing)
            Catch ex As Exception
                  [Error].WriteLine("Problems reading the input: " + ex.Message)
                  Return
            End Try
            If net Is Nothing Then Return
            ' Counters are reset so that limits and progress marks apply to each input separately.
            nrGenerations = 0
            nrCompletions = 0
            game = New PNMLGame(net, New PNMLTimedTaskProcessor(net.GameState.TransitionMarking))
            ' Consumption is FIFO by default; /nf turns it off.
            game.ConsumptionIsFifo = Not nonFifo
            ' These reporters feed the counters that the stop criterion depends on, so they are
            ' always created, unlike the indicators below.
            Dim genReporter As New PNMLNrGeneratedCasesReporter(game, AddressOf incrGeneration)
            Dim cplReporter As New PNMLNrCompletedCasesReporter(game, AddressOf incrCompletion)

            Dim genIndicator As PNMLNrGeneratedCasesReporter
            If progressGenerated > 0 Then genIndicator = New PNMLNrGeneratedCasesReporter(game, AddressOf indicateGeneration)
            Dim cplIndicator As PNMLNrCompletedCasesReporter
            If progressCompleted > 0 Then cplIndicator = New PNMLNrCompletedCasesReporter(game, AddressOf indicateCompletion)
            ' The handler is added to a new game each time, so handlers do not pile up across
            ' inputs.
            If progressTime > 0 Then AddHandler game.TimeAdvanced, AddressOf indicateTime

            ' The reporter monitors the game during the run and is then used directly as the
            ' report.
            Dim rptr As New PNMLGameReporter()
            rptr.Monitor(game)
            Dim report As PNMLGameReport = rptr

            Try
                  Dim sim As PNMLSimulator
                  If useSmSimulator Then
                        sim = New PNMLStateMachineSimulator(game, AddressOf stopCriterionMet, Nothing)
                  Else
                        sim = New PNMLSimulator(game, AddressOf stopCriterionMet, Nothing)
                  End If
                  ' The run is initialized before the simulator starts.
                  game.InitializeRun()
                  sim.Run()
            Catch ex As Exception
                  ' A failed run is reported with its full trace, but the report below is still
                  ' written with whatever was collected.
                  [Error].WriteLine("Problems running: " + ex.ToString())
            End Try

            ' Filters are applied in a fixed order: completed only, then emitter-to-collector,
            ' then aggregation, then averaging. Each step replaces the report.
            If onlyComplete Then report = report.OnlyComplete()
            If onlyEC Then report = report.OnlyFromEmitterToCollector()
            If bySS Then report = report.AggregatedBySourceAndSink()
            If avgTotals Then report = report.WithTotalsAveraged()

            Dim dsTasks As DataTable = report.ToTable(True)
            ' Aggregated tables have no "case" column to sort on, so they are sorted by "from" and
            ' "to" instead.
            If Not report.IsAggregated Then dsTasks.DefaultView.Sort = "case" Else dsTasks.DefaultView.Sort = "from, to"
            Dim dsRoles As DataTable = report.RolesToTable()
            dsRoles.DefaultView.Sort = "% busy DESC"

            ' The data set name becomes the root element of the XML output.
            Dim ds As New DataSet("yassim")
            ds.Tables.Add(dsTasks)
            ds.Tables.Add(dsRoles)

            ' Each input writes its own document to standard output, so several inputs produce
            ' consecutive XML documents.
            Dim writer As New XmlTextWriter(Out)
            writer.Formatting = Formatting.Indented
            ds.WriteXml(writer)

      End Sub


End Module
