Imports PNML

Namespace Global.PNMLTokenGame

      ''' <summary>
      ''' Picks the task in progress that completes next. It sees only the list given to its
      ''' constructor, so that list must be the game's GameState.TransitionMarking for CompleteNext
      ''' to remove and finish the task it returns.
      ''' </summary>
      Public Class PNMLTimedTaskProcessor
            Private transitionMarking As List(Of PNMLTask)

            Public Sub New(ByVal transitionMarking As List(Of PNMLTask))
                  Me.transitionMarking = transitionMarking
            End Sub

            ''' <summary>
            ''' The task that finishes first; on a tie, the one started earlier.
            ''' </summary>
            Public Function NextTask() As PNMLTask
                  Dim first As PNMLTask = Nothing
                  For Each task As PNMLTask In transitionMarking
                        ' Returns Nothing on an empty list.
                        If first Is Nothing OrElse task.Finish < first.Finish Then first = task
                  Next
                  Return first
            End Function

            Public Function NextConsumptionTime() As Double
                  Dim task As PNMLTask = NextTask()
                  ' With no task in progress the result is Double.MaxValue, which is later than
                  ' any finish time.
                  Return If(task Is Nothing, Double.MaxValue, task.Finish)
            End Function
      End Class

      ''' <summary>
      ''' Runs the token game on one net. InitializeRun resets the marking and numbers the initial
      ''' tokens as cases. Start moves a case from its input places into a task. CompleteNext
      ''' finishes the earliest task, advances the clock and puts the case into the output places.
      ''' Events let reporters follow the cases.
      ''' </summary>
      Public Class PNMLGame
            Public Net As PNMLDocument
            Public TaskProcessor As PNMLTimedTaskProcessor
            ''' <summary>
            ''' When True, simulators start the lowest-numbered enabled case, which is the oldest
            ''' because numbers only grow.
            ''' </summary>
            Public ConsumptionIsFifo As Boolean = True
            ''' <summary>
            ''' Simulated clock; only CompleteNext moves it, and never backwards.
            ''' </summary>
            Public Time As Double
            ''' <summary>
            ''' Last case number issued; cases are numbered 1, 2, 3, … in order of creation, and
            ''' PNMLGameReporter indexes its rows by this.
            ''' </summary>
            Private nrCases As Integer

            Public Event TimeAdvanced(ByVal time As Double)
            Public Event CaseGenerated(ByVal caseNr As Integer, ByVal source As PNMLNode)
            Public Event TaskCompleted(ByVal task As PNMLTask)
            Public Event CaseCompleted(ByVal caseNr As Integer, ByVal sink As PNMLTransition)

            Public Sub New(ByVal net As PNMLDocument, ByVal taskProcessor As PNMLTimedTaskProcessor)
                  Me.Net = net
                  Me.TaskProcessor = taskProcessor
            End Sub

            ''' <summary>
            ''' Must run before a simulation and after reporters are attached, since the initial
            ''' tokens raise CaseGenerated here at time 0. Each initial token is its own case:
            ''' InitialMarking 2 in p and 1 in q give cases 1 and 2 in p and case 3 in q when p is
            ''' listed first.
            ''' </summary>
            Public Sub InitializeRun()
                  Net.GameState.PlaceMarking.Clear()
                  Net.GameState.TransitionMarking.Clear()
                  Time = 0
                  nrCases = 0
                  For Each place As PNMLPlace In Net.Places
                        ' Every place gets a list, even an empty one, so Start and CompleteNext
                        ' can index PlaceMarking for any place of the net.
                        Net.GameState.PlaceMarking(place) = New List(Of Integer)
                        For i As Integer = 1 To place.InitialMarking
                              Net.GameState.PlaceMarking(place).Add(newCase(place))
                        Next
                  Next
            End Sub

            ''' <summary>
            ''' CaseGenerated carries the already incremented number, so handlers see the same
            ''' number the caller gets back.
            ''' </summary>
            Private Function newCase(ByVal source As PNMLNode) As Integer
                  nrCases += 1
                  RaiseEvent CaseGenerated(nrCases, source)
                  Return nrCases
            End Function

            ''' <summary>
            ''' A transition holds one task at a time, and shares its role with the others that name it.
            ''' </summary>
            Public Function IsFree(ByVal transition As PNMLTransition) As Boolean
                  Return Not Net.GameState.TransitionMarking.Any(Function(task) task.Transition Is transition OrElse (transition.Role IsNot Nothing AndAlso task.Transition.Role = transition.Role))
            End Function

            ''' <summary>
            ''' The caller picks a case with a token in every input place. Remove drops one token of
            ''' that case from each input place. Emitters have no inputs and start with case 0.
            ''' </summary>
            Public Sub Start(ByVal transition As PNMLTransition, ByVal caseNr As Integer)
                  For Each place As PNMLPlace In transition.Inputs
                        Net.GameState.PlaceMarking(place).Remove(caseNr)
                  Next
                  ' Finish is fixed at start: a task started at time 4 with delay 1.5 finishes at
                  ' 5.5.
                  Net.GameState.TransitionMarking.Add(New PNMLTask With {.Transition = transition, .CaseNr = caseNr, .Finish = Time + transition.Delay})
            End Sub

            ''' <summary>
            ''' Needs at least one task in progress, since NextTask gives Nothing otherwise;
            ''' PNMLSimulator.Run checks this before calling.
            ''' </summary>
            Public Sub CompleteNext()
                  Dim task As PNMLTask = TaskProcessor.NextTask()
                  Net.GameState.TransitionMarking.Remove(task)
                  ' Several tasks can finish at the same time; only the first of them raises
                  ' TimeAdvanced.
                  If task.Finish > Time Then
                        Time = task.Finish
                        RaiseEvent TimeAdvanced(Time)
                  End If
                  ' An emitter's task carried case 0 until now. The new case is issued here, so
                  ' its CaseGenerated comes at the completion time, after Time has moved.
                  If task.Transition.Inputs.Count = 0 Then task.CaseNr = newCase(task.Transition)
                  For Each place As PNMLPlace In task.Transition.Outputs
                        ' Each output place gets one token of the case, so a transition with two
                        ' outputs splits the case into two tokens.
                        Net.GameState.PlaceMarking(place).Add(task.CaseNr)
                  Next
                  RaiseEvent TaskCompleted(task)
                  ' A case is complete once no place holds its token and no task works on it, for
                  ' example after a transition with no output places takes its last token; that
                  ' transition is reported as the sink. After a split, the case completes only
                  ' when its last branch ends.
                  If Not Net.GameState.PlaceMarking.Values.Any(Function(tokens) tokens.Contains(task.CaseNr)) AndAlso Not Net.GameState.TransitionMarking.Any(Function(other) other.CaseNr = task.CaseNr) Then
                        RaiseEvent CaseCompleted(task.CaseNr, task.Transition)
                  End If
            End Sub
      End Class

      ''' <summary>
      ''' Drives a PNMLGame until the net runs dry or the stop criterion holds. Each round starts a
      ''' task on every free transition that has an enabled case, then completes the earliest task.
      ''' </summary>
      Public Class PNMLSimulator
            Protected game As PNMLGame
            Private stopCriterion As Func(Of Boolean)
            Private random As Random

            Public Sub New(ByVal game As PNMLGame, ByVal stopCriterion As Func(Of Boolean), ByVal random As Random)
                  Me.game = game
                  Me.stopCriterion = stopCriterion
                  ' Passing Nothing gives a new unseeded generator; a seeded one makes runs
                  ' repeatable.
                  Me.random = If(random, New Random())
            End Sub

            Public Sub Run()
                  Do
                        ' Random sort keys shuffle the transitions each round, so transitions that
                        ' compete for a role or a token are not always served in the same order.
                        ' Starting a task makes a transition busy for the rest of the loop, so
                        ' each transition gets at most one new task per round.
                        For Each transition As PNMLTransition In game.Net.Transitions.OrderBy(Function(t) random.Next())
                              If Not game.IsFree(transition) Then Continue For
                              ' An emitter's case is made when its task completes.
                              Dim cases As List(Of Integer) = If(transition.Inputs.Count = 0, New List(Of Integer) From {0}, enabledCases(transition))
                              ' FIFO takes the smallest case number; otherwise one enabled case is
                              ' picked uniformly at random.
                              If cases.Count > 0 Then game.Start(transition, If(game.ConsumptionIsFifo, cases.Min(), cases(random.Next(cases.Count))))
                        Next
                        ' The stop criterion is checked only after new tasks were started, so
                        ' stopping leaves those tasks in progress. A net with nothing in progress
                        ' ends here.
                        If game.Net.GameState.TransitionMarking.Count = 0 OrElse stopCriterion() Then Return
                        game.CompleteNext()
                  Loop
            End Sub

            ''' <summary>
            ''' The cases with a token in each input place.
            ''' </summary>
            Protected Overridable Function enabledCases(ByVal transition As PNMLTransition) As List(Of Integer)
                  ' Needs at least one input place, which Run ensures by handling emitters itself.
                  ' Intersect keeps only the cases present in every input and drops duplicates: p
                  ' holding 1 and 2 and q holding 2 and 3 leaves 2.
                  Dim cases As IEnumerable(Of Integer) = game.Net.GameState.PlaceMarking(transition.Inputs(0))
                  For Each place As PNMLPlace In transition.Inputs
                        cases = cases.Intersect(game.Net.GameState.PlaceMarking(place))
                  Next
                  Return cases.ToList()
            End Function
      End Class

      ''' <summary>
      ''' For nets whose transitions have at most one input and one output place, so that a case has
      ''' one token at a time.
      ''' </summary>
      Public Class PNMLStateMachineSimulator
            Inherits PNMLSimulator

            Public Sub New(ByVal game As PNMLGame, ByVal stopCriterion As Func(Of Boolean), ByVal random As Random)
                  MyBase.New(game, stopCriterion, random)
            End Sub

            ''' <summary>
            ''' With a single input place, that place's tokens are the enabled cases, so the
            ''' intersection is skipped. The marking's own list is returned, and Run reads it before
            ''' Start changes it.
            ''' </summary>
            Protected Overrides Function enabledCases(ByVal transition As PNMLTransition) As List(Of Integer)
                  Return game.Net.GameState.PlaceMarking(transition.Inputs(0))
            End Function
      End Class

      Public Class PNMLNrGeneratedCasesReporter
            Public Sub New(ByVal game As PNMLGame, ByVal callback As Action)
                  ' Counts only: the callback receives none of the event's arguments.
                  AddHandler game.CaseGenerated, Sub() callback()
            End Sub
      End Class

      Public Class PNMLNrCompletedCasesReporter
            Public Sub New(ByVal game As PNMLGame, ByVal callback As Action)
                  ' Counts only: the callback receives none of the event's arguments.
                  AddHandler game.CaseCompleted, Sub() callback()
            End Sub
      End Class

      ''' <summary>
      ''' One report line. Cases is 1 for a single case and the group's sum once aggregated;
      ''' Processing sums the delays of the case's completed tasks.
      ''' </summary>
      Public Class PNMLReportRow
            Public CaseNr As Integer
            Public Source As PNMLNode
            Public Sink As PNMLTransition
            Public Cases As Integer = 1
            Public Start, Throughput, Processing As Double
      End Class

      ''' <summary>
      ''' Holds case rows and role busy times. Each filter or aggregation returns a new report, so
      ''' they can be chained, for example OnlyComplete, then AggregatedBySourceAndSink, then
      ''' WithTotalsAveraged.
      ''' </summary>
      Public Class PNMLGameReport
            Protected rows As New List(Of PNMLReportRow)
            ''' <summary>
            ''' Busy time per role name, as summed task delays.
            ''' </summary>
            Protected busy As New Dictionary(Of String, Double)
            ''' <summary>
            ''' Time of the last clock advance seen.
            ''' </summary>
            Protected endTime As Double
            Private averaged As Boolean
            Public IsAggregated As Boolean

            ''' <summary>
            ''' MemberwiseClone copies the flags and endTime and shares the busy dictionary; only
            ''' the rows are replaced, so the receiver is left unchanged.
            ''' </summary>
            Private Function withRows(ByVal rows As IEnumerable(Of PNMLReportRow)) As PNMLGameReport
                  Dim report As PNMLGameReport = MemberwiseClone()
                  report.rows = rows.ToList()
                  Return report
            End Function

            ''' <summary>
            ''' A case still in the net runs to the time the run stopped.
            ''' </summary>
            Private Function throughputOf(ByVal row As PNMLReportRow) As Double
                  ' Aggregated rows already hold summed throughputs, open cases included, so only
                  ' unaggregated rows are computed here: a case created at 20 and still open at an
                  ' end time of 23 gets 3.
                  Return If(row.Sink Is Nothing AndAlso Not IsAggregated, endTime - row.Start, row.Throughput)
            End Function

            Public Function OnlyComplete() As PNMLGameReport
                  Return withRows(rows.Where(Function(row) row.Sink IsNot Nothing))
            End Function

            Public Function OnlyFromEmitterToCollector() As PNMLGameReport
                  ' Keeps cases issued by an emitter, the only transition kind that creates cases,
                  ' that completed at a transition with no output places.
                  Return withRows(rows.Where(Function(row) TypeOf row.Source Is PNMLTransition AndAlso row.Sink IsNot Nothing AndAlso row.Sink.Outputs.Count = 0))
            End Function

            Public Function AggregatedBySourceAndSink() As PNMLGameReport
                  ' Rows are grouped by the pair of source and sink objects, and open cases form
                  ' their own group with Sink Nothing. Throughput sums throughputOf, so open cases
                  ' count up to endTime. Two cases of 3.5 and 6 give one row with Cases 2 and
                  ' throughput 9.5.
                  Dim report As PNMLGameReport = withRows(rows.GroupBy(Function(row) New With {Key row.Source, Key row.Sink}).Select(Function(pair) New PNMLReportRow With {.Source = pair.Key.Source, .Sink = pair.Key.Sink, .Cases = pair.Sum(Function(row) row.Cases), .Throughput = pair.Sum(AddressOf throughputOf), .Processing = pair.Sum(Function(row) row.Processing)}))
                  report.IsAggregated = True
                  Return report
            End Function

            ''' <summary>
            ''' Sets only a flag; addRow divides each line's throughput and processing by its cases
            ''' when the table is written.
            ''' </summary>
            Public Function WithTotalsAveraged() As PNMLGameReport
                  Dim report As PNMLGameReport = withRows(rows)
                  report.averaged = True
                  Return report
            End Function

            ''' <summary>
            ''' The case column exists only before aggregation; addRow keeps its value order
            ''' matching these columns.
            ''' </summary>
            Public Function ToTable(ByVal withTotal As Boolean) As DataTable
                  Dim table As New DataTable("tasks")
                  If Not IsAggregated Then table.Columns.Add("case", GetType(Integer))
                  table.Columns.Add("from")
                  table.Columns.Add("to")
                  table.Columns.Add("cases", GetType(Integer))
                  table.Columns.Add("throughput", GetType(Double))
                  table.Columns.Add("processing", GetType(Double))
                  For Each row As PNMLReportRow In rows
                        addRow(table, row.CaseNr, row.Source.Name, If(row.Sink Is Nothing, "", row.Sink.Name), row.Cases, throughputOf(row), row.Processing)
                  Next
                  ' The total sums the lines as listed, so after filters it covers only the kept
                  ' cases; its case cell is DBNull.
                  If withTotal Then addRow(table, DBNull.Value, "total", "", rows.Sum(Function(row) row.Cases), rows.Sum(AddressOf throughputOf), rows.Sum(Function(row) row.Processing))
                  Return table
            End Function

            Private Sub addRow(ByVal table As DataTable, ByVal caseNr As Object, ByVal from As String, ByVal [to] As String, ByVal cases As Integer, ByVal throughput As Double, ByVal processing As Double)
                  ' Averaging divides by the line's cases, at least 1: a total of 29.5 over 7
                  ' cases gives 4.2142857…
                  Dim divisor As Integer = If(averaged, Math.Max(cases, 1), 1)
                  Dim values As New List(Of Object) From {from, [to], cases, throughput / divisor, processing / divisor}
                  If Not IsAggregated Then values.Insert(0, caseNr)
                  table.Rows.Add(values.ToArray())
            End Sub

            Public Function RolesToTable() As DataTable
                  Dim table As New DataTable("roles")
                  table.Columns.Add("role")
                  table.Columns.Add("% busy", GetType(Double))
                  For Each role As KeyValuePair(Of String, Double) In busy
                        ' Busy time as a percentage of the end time; a run whose clock never
                        ' advanced reports 0. A role busy for 20 over an end time of 23 gives
                        ' 86.9565…
                        table.Rows.Add(role.Key, If(endTime = 0, 0, 100 * role.Value / endTime))
                  Next
                  Return table
            End Function
      End Class

      ''' <summary>
      ''' Records a row per generated case, and the busy time of each role, from the game's events.
      ''' </summary>
      Public Class PNMLGameReporter
            Inherits PNMLGameReport

            ''' <summary>
            ''' Must be called before InitializeRun so the initial cases get rows. Use one reporter
            ''' per run, since rows are indexed by case number.
            ''' </summary>
            Public Sub Monitor(ByVal game As PNMLGame)
                  For Each transition As PNMLTransition In game.Net.Transitions
                        ' Every named role gets an entry, so idle roles show 0% busy.
                        If transition.Role IsNot Nothing Then busy(transition.Role) = 0
                  Next
                  AddHandler game.TimeAdvanced, Sub(time) endTime = time
                  ' Start is the game time when the case is made: 0 for initial tokens and the
                  ' completion time for an emitter's case.
                  AddHandler game.CaseGenerated, Sub(caseNr, source) rows.Add(New PNMLReportRow With {.CaseNr = caseNr, .Source = source, .Start = game.Time})
                  AddHandler game.TaskCompleted, AddressOf taskCompleted
                  AddHandler game.CaseCompleted, Sub(caseNr, sink)
                                                       ' Index caseNr - 1 holds because cases are numbered
                                                       ' from 1 in creation order and each one adds exactly
                                                       ' one row.
                                                       rows(caseNr - 1).Sink = sink
                                                       rows(caseNr - 1).Throughput = game.Time - rows(caseNr - 1).Start
                                                 End Sub
            End Sub

            ''' <summary>
            ''' An emitter's delay is the time between arrivals, not anyone's work.
            ''' </summary>
            Private Sub taskCompleted(ByVal task As PNMLTask)
                  If task.Transition.Inputs.Count = 0 Then Return
                  ' A task counts only once it completes, so tasks still in progress when the run
                  ' stops add nothing here or to busy.
                  rows(task.CaseNr - 1).Processing += task.Transition.Delay
                  If task.Transition.Role IsNot Nothing Then busy(task.Transition.Role) += task.Transition.Delay
            End Sub
      End Class

End Namespace
