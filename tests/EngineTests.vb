''' <summary>
''' Exercises the engine end to end against stored definitions. Each test writes test cases, sets or
''' lists through a TestStore, runs them on an Engine and then checks the log that the actions
''' write, the headers a Recorder collects, the heap and the chain of exception messages. A failure
''' comes out as nested exceptions whose messages name the set or list, then the test case, then the
''' step, and a form placed in the heap under "contextForm" is sent CLOSEFORM. Runs are steered by
''' sending ControlMessages into Engine.UpdateObserver from inside an observer callback, so the
''' engine has to accept control messages while it is notifying. Assert.Throws matches the exact
''' type, so each ApplicationException check also shows that the outer exception is not a subclass.
''' </summary>
Public Class EngineTests

#Region "Test case"

    <Fact>
    Public Sub ExecuteTestCase_RunsStepsInSeqNumOrderWithTheirParams()
        Dim store As New TestStore
        Dim data As New BE.TestCases
        Dim gid As Guid = Guid.NewGuid()
        data._TestCases.Rows.Add(gid, "case")
        ' The step given 2 is added before the one given 1, yet the expected log lists the second
        ' one first, so run order follows that number and not insertion order. The entries also
        ' show a quoted value losing its quotes (b="2" logs as b=2) and the params of one step
        ' joined with commas.
        store.AddStep(data, gid, Nothing, 2, "b=""2""")
        store.AddStep(data, gid, Nothing, 1, "a=1;c=x")
        store.Save(data, gid)

        Dim engine As New Engine
        engine.ExecuteTestCase(store.Session, gid, Nothing, Nothing)

        Assert.Equal({"a=1,c=x", "b=2"}, store.Log)
    End Sub

    <Fact>
    Public Sub GroupStepRunsItsChildrenInOrder_InactiveStepSkipsItsSubtree()
        Dim store As New TestStore
        Dim data As New BE.TestCases
        Dim gid As Guid = Guid.NewGuid()
        data._TestCases.Rows.Add(gid, "case")
        ' A step with no params that is then made the parent of other steps acts as a group, and
        ' its children run in their own order, child=1 before child=2.
        Dim group As Guid = store.AddStep(data, gid, Nothing, 1, Nothing)
        store.AddStep(data, gid, group, 2, "child=2")
        store.AddStep(data, gid, group, 1, "child=1")
        ' The inactive group's active child and the inactive leaf are both missing from the log,
        ' so an inactive step removes its whole subtree.
        Dim inactiveGroup As Guid = store.AddStep(data, gid, Nothing, 2, Nothing, inactive:=True)
        store.AddStep(data, gid, inactiveGroup, 1, "skipped=1")
        store.AddStep(data, gid, Nothing, 3, "skipped=2", inactive:=True)
        store.AddStep(data, gid, Nothing, 4, "last=1")
        store.Save(data, gid)

        Call New Engine().ExecuteTestCase(store.Session, gid, Nothing, Nothing)

        Assert.Equal({"child=1", "child=2", "last=1"}, store.Log)
    End Sub

    <Fact>
    Public Sub Params_QuotesEscapesRepeatedNamesAndDollarValues()
        Dim store As New TestStore
        ' Traced against the expected entry: the quoted value keeps its '=' (q=a=b); a backslash
        ' escapes ';' and '$' (s=x;y, d=$P); $P takes "val" from paramValues; $MISSING is absent
        ' there and stays literal; and N=$p overwrites n=1 in n's place. So names and $ keys match
        ' regardless of case, and a repeated name keeps its first spelling and position.
        Dim gid As Guid = store.TestCase("q=""a=b"";s=x\;y;d=\$P;v=$P;m=$MISSING;n=1;N=$p")
        Dim paramValues As New Dictionary(Of String, Object) From {{"$P", "val"}}

        Call New Engine().ExecuteTestCase(store.Session, gid, Nothing, paramValues)

        Assert.Equal({"q=a=b,s=x;y,d=$P,v=val,m=$MISSING,n=val"}, store.Log)
    End Sub

    <Fact>
    Public Sub ActionWithoutExecutionClassPasses_UnknownClassFailsActivation()
        Dim store As New TestStore
        Dim data As New BE.TestCases
        Dim gid As Guid = Guid.NewGuid()
        data._TestCases.Rows.Add(gid, "case")
        ' The values follow the column order of BE.TestCases.Actions: GID, fTestCaseGID,
        ' fParentActionGID (Nothing for a top-level step), fActionGID, SeqNum, Name, Params,
        ' Inactive, ExpectedException.
        data.Actions.Rows.Add(Guid.NewGuid(), gid, Nothing, store.Action(Nothing), 1, Nothing, Nothing, False, False)
        data.Actions.Rows.Add(Guid.NewGuid(), gid, Nothing, store.Action("No.Such.Class, NoSuchAssembly"), 2, Nothing, Nothing, False, False)
        store.Save(data, gid)

        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() Call New Engine().ExecuteTestCase(store.Session, gid, Nothing, Nothing))

        ' The three levels name the test case, then the step by its sequence number, then the
        ' action by its name; the action with no execution class passed before them.
        Assert.Equal("Test Case (case) failed to run successfully.", ex.Message)
        Assert.Equal("Step (2) failed to run successfully.", ex.InnerException.Message)
        Assert.Equal("Action (action) activation fail.", ex.InnerException.InnerException.Message)
    End Sub

    <Fact>
    Public Sub ExpectedException_IsLeftInTheHeap_OrFailsTheStepWhenNotThrown()
        Dim store As New TestStore
        Dim data As New BE.TestCases
        Dim gid As Guid = Guid.NewGuid()
        data._TestCases.Rows.Add(gid, "case")
        ' The step marked to expect an exception throws "boom", and the run stores that exception
        ' in the heap under "expectedException" and goes on, so the next step still logs.
        store.AddStep(data, gid, Nothing, 1, "fail=boom", expectedException:=True)
        store.AddStep(data, gid, Nothing, 2, "after=1")
        store.Save(data, gid)
        Dim heap As New Dictionary(Of String, Object)
        Dim engine As New Engine
        Dim recorder As New Recorder
        engine.AttachObserver(recorder)

        engine.ExecuteTestCase(store.Session, gid, heap, Nothing)

        Assert.Equal("boom", CType(heap("expectedException"), Exception).Message)
        Assert.Equal({"after=1"}, store.Log)

        Dim notThrown As New BE.TestCases
        Dim notThrownGID As Guid = Guid.NewGuid()
        notThrown._TestCases.Rows.Add(notThrownGID, "quiet")
        store.AddStep(notThrown, notThrownGID, Nothing, 1, "ok=1", expectedException:=True)
        store.Save(notThrown, notThrownGID)

        ' The same engine and store are reused. Here the marked step throws nothing, which fails
        ' the test case and sends TESTCASE_EXECUTION_FAIL.
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() engine.ExecuteTestCase(store.Session, notThrownGID, Nothing, Nothing))

        Assert.Equal("Test Case (quiet) failed to run successfully.", ex.Message)
        Assert.IsType(Of IEngine.Exceptions.TestCaseExpectedExceptionWasNotThrownException)(ex.InnerException)
        Assert.Equal("Expected exception from step (1) was not thrown.", ex.InnerException.Message)
        Assert.Contains("TESTCASE_EXECUTION_FAIL", recorder.Headers)
    End Sub

    ''' <summary>
    ''' Records every command name it is sent, so the tests can check that the run asked the form in
    ''' the heap to close exactly once.
    ''' </summary>
    Friend Class ContextForm
        Implements Telroro.Framework.Windows.Shared.IExecuteCommand

        Public ReadOnly Commands As New List(Of String)

        Public Sub ExecuteCommand(sender As Object, command As String, args As Object) Implements Telroro.Framework.Windows.Shared.IExecuteCommand.ExecuteCommand
            Commands.Add(command)
        End Sub
    End Class

    <Fact>
    Public Sub FailedStep_ClosesTheContextFormAndFailsTheTestCase()
        Dim store As New TestStore
        Dim gid As Guid = store.TestCase("ok=1", "fail=boom", "never=1")
        Dim form As New ContextForm
        Dim heap As New Dictionary(Of String, Object) From {{"contextForm", form}}
        Dim engine As New Engine
        Dim recorder As New Recorder
        engine.AttachObserver(recorder)

        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() engine.ExecuteTestCase(store.Session, gid, heap, Nothing))

        Assert.Equal("Test Case (case) failed to run successfully.", ex.Message)
        Assert.Equal("Step (2) failed to run successfully.", ex.InnerException.Message)
        Assert.Equal("boom", ex.InnerException.InnerException.Message)
        ' The failed step sends CLOSEFORM once and stops the remaining steps (never=1 is absent),
        ' and POST_EXECUTE_TESTCASE is never sent.
        Assert.Equal({"CLOSEFORM"}, form.Commands)
        Assert.Equal({"ok=1"}, store.Log)
        Assert.Contains("TESTCASE_EXECUTION_FAIL", recorder.Headers)
        Assert.DoesNotContain("POST_EXECUTE_TESTCASE", recorder.Headers)
    End Sub

#End Region

#Region "Set"

    <Fact>
    Public Sub ExecuteSet_RunsActiveTestCasesInOrderWithTheirParamValues_AndStopsAtTheFirstFailure()
        Dim store As New TestStore
        Dim testCase As Guid = store.TestCase("v=$P")
        Dim failing As Guid = store.TestCase("fail=boom")
        Dim engine As New Engine

        ' The expected log shows the entries running in the order 1 then 3 with their own values
        ' for $P, while the entry flagged True is skipped.
        engine.ExecuteSet(store.Session, store.SetOf(False, (testCase, 3, False, "three"), (testCase, 1, False, "one"), (testCase, 2, True, "two")), Nothing)

        Assert.Equal({"v=one", "v=three"}, store.Log)

        Dim failingSet As Guid = store.SetOf(False, (failing, 1, False, "x"), (testCase, 2, False, "after"))
        Dim form As New ContextForm
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() engine.ExecuteSet(store.Session, failingSet, New Dictionary(Of String, Object) From {{"contextForm", form}}))

        Assert.Equal("Set (set) failed to run successfully.", ex.Message)
        Assert.Equal("Test Case (case) failed to run successfully.", ex.InnerException.Message)
        ' The log is unchanged after the failing set, so the entry ordered after the failure never
        ' ran.
        Assert.Equal({"v=one", "v=three"}, store.Log)
        Assert.Equal({"CLOSEFORM"}, form.Commands)
    End Sub

    <Fact>
    Public Sub ExecuteSet_InThreadsRunsEveryTestCaseAndWrapsTheFailure()
        Dim store As New TestStore
        Dim testCase As Guid = store.TestCase("v=$P")
        Dim failing As Guid = store.TestCase("fail=boom")
        Dim setGID As Guid = store.SetOf(True, (failing, 1, False, "x"), (testCase, 2, False, "a"), (testCase, 3, False, "b"))

        Dim form As New ContextForm
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() Call New Engine().ExecuteSet(store.Session, setGID, New Dictionary(Of String, Object) From {{"contextForm", form}}))

        Assert.Equal("Set (set) failed to run successfully.", ex.Message)
        Assert.Equal("Test Case (case) failed to run successfully.", ex.InnerException.Message)
        ' With the threads flag set, every entry runs even though the first one fails. Threads
        ' finish in any order, so the log is sorted before the comparison, and the form still gets
        ' a single CLOSEFORM.
        Assert.Equal({"v=a", "v=b"}, store.Log.OrderBy(Function(s) s))
        Assert.Equal({"CLOSEFORM"}, form.Commands)
    End Sub

#End Region

#Region "List"

    <Fact>
    Public Sub ExecuteList_SendsListMessagesAndStopsAtTheFirstFailedItem()
        Dim store As New TestStore
        Dim listGID As Guid = store.List(False, store.TestCase("first=1"), store.TestCase("fail=boom"), store.TestCase("third=1"))
        Dim engine As New Engine
        Dim recorder As New Recorder
        engine.AttachObserver(recorder)

        Dim form As New ContextForm
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() engine.ExecuteList(store.Session, listGID, New Dictionary(Of String, Object) From {{"contextForm", form}}))

        Assert.Equal("List (list) failed to run successfully.", ex.Message)
        Assert.Equal("Test Case (case) failed to run successfully.", ex.InnerException.Message)
        Assert.Equal({"first=1"}, store.Log)
        Assert.Equal({"CLOSEFORM"}, form.Commands)
        ' Filtering on "LIST" keeps only the list and list-item headers. The failed item gets
        ' PRE_FAIL_LISTITEM and nothing more, with neither its POST_EXECUTE_LISTITEM nor
        ' POST_EXECUTE_LIST.
        Assert.Equal({"PRE_EXECUTE_LIST", "PRE_EXECUTE_LISTITEM", "POST_EXECUTE_LISTITEM", "PRE_EXECUTE_LISTITEM", "PRE_FAIL_LISTITEM"},
                     recorder.Headers.Where(Function(h) h.Contains("LIST")))
    End Sub

    <Fact>
    Public Sub ExecuteList_GoesOnAfterAFailedItemWhenAnObserverAnswersContinue()
        Dim store As New TestStore
        Dim listGID As Guid = store.List(False, store.TestCase("fail=boom"), store.TestCase("second=1"))
        Dim engine As New Engine
        Dim recorder As New Recorder
        ' Answering PRE_FAIL_LISTITEM with CONTINUE_LIST_EXECUTION_ON_FAIL during the notification
        ' lets the list finish without throwing. The failed item then gets its
        ' POST_EXECUTE_LISTITEM, and POST_EXECUTE_LIST is sent.
        recorder.OnMessage = Sub(header)
                                 If header = "PRE_FAIL_LISTITEM" Then engine.UpdateObserver(New ControlMessage("CONTINUE_LIST_EXECUTION_ON_FAIL"))
                             End Sub
        engine.AttachObserver(recorder)

        engine.ExecuteList(store.Session, listGID, Nothing)

        Assert.Equal({"second=1"}, store.Log)
        Assert.Equal({"PRE_EXECUTE_LIST", "PRE_EXECUTE_LISTITEM", "PRE_FAIL_LISTITEM", "POST_EXECUTE_LISTITEM", "PRE_EXECUTE_LISTITEM", "POST_EXECUTE_LISTITEM", "POST_EXECUTE_LIST"},
                     recorder.Headers.Where(Function(h) h.Contains("LIST")))
    End Sub

    <Fact>
    Public Sub ExecuteList_InThreadsRunsEveryItemAndWrapsTheFailure()
        Dim store As New TestStore
        Dim listGID As Guid = store.List(True, store.TestCase("fail=boom"), store.TestCase("second=1"))

        Dim form As New ContextForm
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() Call New Engine().ExecuteList(store.Session, listGID, New Dictionary(Of String, Object) From {{"contextForm", form}}))

        Assert.Equal("List (list) failed to run successfully.", ex.Message)
        Assert.Equal("Test Case (case) failed to run successfully.", ex.InnerException.Message)
        ' In threads the second item runs even though the first one fails, and the failure still
        ' comes out wrapped as a list failure.
        Assert.Equal({"second=1"}, store.Log)
        Assert.Equal({"CLOSEFORM"}, form.Commands)
    End Sub

#End Region

#Region "Watch and steer"

    <Fact>
    Public Sub AttachedObserversGetTheRunsMessages_DetachedOnesDoNot()
        Dim store As New TestStore
        Dim gid As Guid = store.TestCase("a=1", "b=2")
        Dim engine As New Engine
        Dim attached As New Recorder
        Dim detached As New Recorder
        engine.AttachObserver(attached)
        engine.AttachObserver(detached)
        ' The observer detached before the run hears nothing.
        engine.DetachObserver(detached)

        engine.ExecuteTestCase(store.Session, gid, Nothing, Nothing)

        ' Each of the two steps adds one PRE/POST_EXECUTE_ACTION pair inside the test case's own
        ' pair.
        Assert.Equal({"PRE_EXECUTE_TESTCASE", "PRE_EXECUTE_ACTION", "POST_EXECUTE_ACTION", "PRE_EXECUTE_ACTION", "POST_EXECUTE_ACTION", "POST_EXECUTE_TESTCASE"}, attached.Headers)
        Assert.Empty(detached.Headers)
    End Sub

    <Fact>
    Public Sub StopDuringAStep_EndsTheTestCaseAfterThatStep_AndAListPassesTheStopOnUnwrapped()
        Dim store As New TestStore
        Dim listGID As Guid = store.List(False, store.TestCase("a=1", "b=2"), store.TestCase("next=1"))
        Dim engine As New Engine
        Dim recorder As New Recorder
        recorder.OnMessage = Sub(header)
                                 ' A stop is sent before every step, yet a=1 is logged: the stop
                                 ' takes effect once the running step finishes, so neither b=2 nor
                                 ' the list's second item runs.
                                 If header = "PRE_EXECUTE_ACTION" Then engine.UpdateObserver(New ControlMessage("STOP_TESTCASE_EXECUTION"))
                             End Sub
        engine.AttachObserver(recorder)

        ' Because the type must match exactly, the list passes the stop on instead of wrapping it
        ' in its usual list failure.
        Assert.Throws(Of IEngine.Exceptions.TestCaseExecutionStoppedException)(Sub() engine.ExecuteList(store.Session, listGID, Nothing))

        Assert.Equal({"a=1"}, store.Log)
        ' Skip(3) drops the headers sent before the first PRE_EXECUTE_ACTION; after the single
        ' step comes TESTCASE_EXECUTION_STOPPED and nothing else.
        Assert.Equal({"PRE_EXECUTE_ACTION", "POST_EXECUTE_ACTION", "TESTCASE_EXECUTION_STOPPED"}, recorder.Headers.Skip(3))
    End Sub

    ''' <summary>As in a set or list run in threads: a test case that starts on the same engine after a stop leaves it in force.</summary>
    <Fact>
    Public Sub StopWhileTestCasesRunInParallel_IsKeptWhenAnotherTestCaseStarts()
        Dim store As New TestStore
        Dim first As Guid = store.TestCase("a=1", "b=2")
        Dim second As Guid = store.TestCase("c=1")
        Dim engine As New Engine
        Dim recorder As New Recorder
        Dim stopSent As Boolean = False
        recorder.OnMessage = Sub(header)
                                 ' stopSent limits the reaction to the first step of the first
                                 ' test case; without it, the second test case's own
                                 ' PRE_EXECUTE_ACTION would send another stop and start yet
                                 ' another run.
                                 If header <> "PRE_EXECUTE_ACTION" OrElse stopSent Then Return
                                 stopSent = True
                                 engine.UpdateObserver(New ControlMessage("STOP_TESTCASE_EXECUTION"))
                                 ' Wait holds the first test case inside its notification until
                                 ' the second one finishes, so c=1 is logged before a=1.
                                 ' Record.Exception discards whatever the second run ends with.
                                 Task.Run(Sub() Record.Exception(Sub() engine.ExecuteTestCase(store.Session, second, Nothing, Nothing))).Wait()
                             End Sub
        engine.AttachObserver(recorder)

        Assert.Throws(Of IEngine.Exceptions.TestCaseExecutionStoppedException)(Sub() engine.ExecuteTestCase(store.Session, first, Nothing, Nothing))

        ' c=1 runs, and the first test case still stops after a=1, so starting the second test
        ' case did not clear the stop that the first one was given.
        Assert.Equal({"c=1", "a=1"}, store.Log)
    End Sub

#End Region

End Class
