Imports System.IO
Imports Xunit

''' <summary>
''' Runs the built program as an external process against the example net and small inline nets. It
''' checks the XML report on standard output and the messages on standard error.
''' </summary>
Public Class YasSimTests

      ''' <summary>
      ''' Starts the built YasSim as a user does, in the folder that holds the example net, and
      ''' returns its standard output and standard error.
      ''' </summary>
      Private Shared Function run(ByVal arguments As String, Optional ByVal input As String = "") As String()
            ' The working directory is the test output folder, so relative file names resolve
            ' there.
            Dim info As New ProcessStartInfo("dotnet", "YasSim.dll " + arguments) With {.WorkingDirectory = AppContext.BaseDirectory, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using process As Process = Process.Start(info)
                  process.StandardInput.Write(input)
                  ' Closing standard input signals end of input, so a run that reads its net from
                  ' there can finish.
                  process.StandardInput.Close()
                  ' Standard error is read asynchronously while standard output is read to the
                  ' end, so neither pipe can fill up and block the process.
                  Dim errors As Task(Of String) = process.StandardError.ReadToEndAsync()
                  Dim output As String = process.StandardOutput.ReadToEnd()
                  process.WaitForExit()
                  Return {output, errors.Result}
            End Using
      End Function

      ' The report's rows, tasks and roles, each as its values joined by spaces.
      Private Shared Function rows(ByVal output As String) As String()
            ' An empty value leaves a double space, as in a case line with no sink.
            Return XElement.Parse(output).Elements().Select(Function(row) String.Join(" ", row.Elements().Select(Function(value) value.Value))).ToArray()
      End Function

      ' Cases 1 and 2 in p and case 3 in q wait for two transitions that share the role r.
      Private Shared ReadOnly sharedRole As String = <pnml><net>
                                                           <place id="p"><initialMarking><text>2</text></initialMarking></place>
                                                           <place id="q"><initialMarking><text>1</text></initialMarking></place>
                                                           <transition id="s"><toolspecific><delay>1</delay><role>r</role></toolspecific></transition>
                                                           <transition id="t"><toolspecific><delay>1</delay><role>r</role></toolspecific></transition>
                                                           <arc id="a1" source="p" target="s"/><arc id="a2" source="q" target="t"/>
                                                     </net></pnml>.ToString()

      <Fact>
      Public Sub HelpPrintsTheVersionAndEnds()
            ' Help text goes to standard error and no report is written, even though a file is
            ' named.
            Dim result As String() = run("/? office.pnml")
            Assert.StartsWith("This is YasSim, version 1.0.0.0", result(1))
            Assert.Equal("", result(0))
      End Sub

      <Fact>
      Public Sub UnknownOptionsAndMissingFilesAreIgnored()
            Dim result As String() = run("/x missing.pnml office.pnml /t=23")
            Assert.Contains("warning: nonexistent option '/x', ignored", result(1))
            Assert.Contains("warning: nonexistent file 'missing.pnml', ignored", result(1))
            ' Nine lines: seven cases, the total and one role.
            Assert.Equal(9, rows(result(0)).Length)
      End Sub

      <Fact>
      Public Sub UnreadableInputsAreReportedAndSkipped()
            ' broken.pnml is not well-formed XML, and unknown.pnml has an arc to an undeclared
            ' node, which Import rejects.
            File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "broken.pnml"), "<pnml><net>")
            File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "unknown.pnml"), "<pnml><net><place id='p'/><arc id='a' source='p' target='x'/></net></pnml>")
            Dim result As String() = run("broken.pnml unknown.pnml office.pnml /t=23")
            Assert.Contains("Problems reading the input: Unexpected end of file", result(1))
            Assert.Contains("Problems reading the input: arc 'a' has an unknown target 'x'", result(1))
            Assert.Equal(9, rows(result(0)).Length)
            ' A document with no net element produces no output at all.
            Assert.Equal({"", ""}, run("", "<pnml/>"))
      End Sub

      <Fact>
      Public Sub ReportsEachCaseTheTotalAndTheRolesUpToTheTimeLimit()
            ' Case 7 is still open at the limit, so its sink is blank and its throughput runs to
            ' the end time. The role line is 100 × busy time / end time.
            Assert.Equal({"1 old files leave 1 3.5 3.5", "2 old files leave 1 6 3.5", "3 arrive leave 1 5 4", "4 arrive leave 1 4 4", "5 arrive leave 1 4 4", "6 arrive leave 1 4 4", "7 arrive  1 3 3", "total  7 29.5 26", "clerk 86.95652173913044"}, rows(run("/t=23 office.pnml")(0)))
      End Sub

      <Theory>
      <InlineData("/c=2", "1 2 3 4 total")>
      <InlineData("/g=4", "1 2 3 4 5 total")>
      <InlineData("/t=23 /oncp", "1 2 3 4 5 6 total")>
      <InlineData("/t=23 /onec", "3 4 5 6 total")>
      Public Sub StopCriteriaAndFiltersKeepTheirCases(ByVal options As String, ByVal expected As String)
            ' SkipLast drops the role line; the first field of each remaining line is the case
            ' number or "total".
            Assert.Equal(expected, String.Join(" ", rows(run(options + " office.pnml")(0)).SkipLast(1).Select(Function(row) row.Split(" "c)(0))))
      End Sub

      <Theory>
      <InlineData("/byss", "old files leave 2 9.5 7|arrive leave 4 17 16|arrive  1 3 3|total  7 29.5 26")>
      <InlineData("/avg", "1 old files leave 1 3.5 3.5|2 old files leave 1 6 3.5|3 arrive leave 1 5 4|4 arrive leave 1 4 4|5 arrive leave 1 4 4|6 arrive leave 1 4 4|7 arrive  1 3 3|total  7 4.214285714285714 3.7142857142857144")>
      <InlineData("/byss /avg", "old files leave 2 4.75 3.5|arrive leave 4 4.25 4|arrive  1 3 3|total  7 4.214285714285714 3.7142857142857144")>
      Public Sub AggregatesAndAverages(ByVal options As String, ByVal expected As String)
            ' Aggregated lines have no case column; averaging divides by cases, so 9.5 over 2
            ' cases gives 4.75.
            Assert.Equal(expected, String.Join("|", rows(run(options + " /t=23 office.pnml")(0)).SkipLast(1)))
      End Sub

      <Fact>
      Public Sub PrintsProgressMarks()
            Assert.Equal("gtcgtctg", run("/pt=5 /pc=2 /pg=2 /g=5 office.pnml")(1))
      End Sub

      <Fact>
      Public Sub NetOnStandardInputRunsDryWithOneTaskAtATimePerRole()
            ' Transitions s and t share role r, so the three delay-1 tasks run one at a time.
            ' Cases finish at 1, 2 and 3, summing to throughput 6 and processing 3, and r is busy
            ' for the whole run.
            Assert.Equal({"total  3 6 3", "r 100"}, rows(run("", sharedRole)(0)).Skip(3))
      End Sub

      <Fact>
      Public Sub SimulatesEachFile()
            ' Each report starts with <yassim>, so two reports split into three parts; "-" takes
            ' the net from standard input.
            Assert.Equal(3, run("office.pnml /t=23 -", sharedRole)(0).Split("<yassim>").Length)
            Dim reports As String() = run("/c=2 office.pnml office.pnml")(0).Split("<yassim>")
            ' Identical reports show that the second file's run starts from a fresh state.
            Assert.Equal(reports(1), reports(2))
      End Sub

      <Fact>
      Public Sub JoinsTokensOfOneCaseOnly()
            Dim join As String = <pnml><net>
                                       <place id="x"><initialMarking><text>1</text></initialMarking></place>
                                       <place id="y"><initialMarking><text>1</text></initialMarking></place>
                                       <place id="p"><initialMarking><text>1</text></initialMarking></place>
                                       <transition id="split"/><transition id="join"/>
                                       <arc id="a1" source="p" target="split"/><arc id="a2" source="split" target="x"/><arc id="a3" source="split" target="y"/>
                                       <arc id="a4" source="x" target="join"/><arc id="a5" source="y" target="join"/>
                                 </net></pnml>.ToString()
            ' Cases 1 and 2 sit in x and y but are different cases, so join cannot take them. Case
            ' 3 from p splits into x and y, and join takes both tokens and completes it.
            Assert.Equal({"1 x  1 0 0", "2 y  1 0 0", "3 p join 1 0 0", "total  3 0 0"}, rows(run("", join)(0)))
      End Sub

      <Fact>
      Public Sub TakesTheOldestCaseUnlessNonFifo()
            Dim queue As String = <pnml><net>
                                        <place id="p"><initialMarking><text>20</text></initialMarking></place>
                                        <transition id="t"><toolspecific><delay>1</delay></toolspecific></transition>
                                        <arc id="a" source="p" target="t"/>
                                  </net></pnml>.ToString()
            ' Field 4 is the throughput, because the empty sink leaves an empty field after the
            ' source.
            Dim throughputs As Func(Of String, String()) = Function(options) rows(run(options, queue)(0)).Take(20).Select(Function(row) row.Split(" "c)(4)).ToArray()
            Dim fifo As String() = throughputs("")
            ' FIFO with delay 1 finishes case i at time i.
            Assert.Equal(Enumerable.Range(1, 20).Select(Function(i) i.ToString()), fifo)
            Assert.NotEqual(fifo, throughputs("/nf"))
      End Sub

      <Fact>
      Public Sub StateMachineSimulatorGivesTheSameResults()
            ' On this net the override must pick the same cases as the intersection.
            Assert.Equal(run("/t=23 office.pnml")(0), run("/t=23 /sm office.pnml")(0))
      End Sub

End Class
