' Runs stored test definitions. These are lists of test cases, sets of test cases that carry
' per-case parameter values, and single test cases built from nested action steps. ExecuteList and
' ExecuteSet read their definition and skip inactive rows. They then either call ExecuteTestCase
' for each row in sequence order, or wrap each row in a RunTestCaseDecorator and hand them all to
' ThreadedCommands. ExecuteTestCase walks the top-level actions and recurses into child actions;
' for each leaf step it builds the parameters from the step's Params text and the supplied values,
' then creates and runs a command named by an assembly-qualified class name. The engine reports
' each stage to its attached observers as EngineMessage objects, and it also observes messages
' that stop running test cases or let a sequential list continue past a failing item.
Imports Telroro.Framework.Helpers.Common.Factories
Imports Telroro.Framework.Platform
Imports Telroro.Framework.Platform.CommonHelpers.Commands.Decorators
Imports Telroro.Framework.Platform.DevPatterns
Imports Telroro.Framework.Platform.DevPatterns.IntegrationPatterns.MessagingSystems
Imports Telroro.Framework.Platform.DevPatterns.Observer
Imports Telroro.BusinessRules.BE
Imports Telroro.Framework.Windows.Shared

Public Class Engine
    Implements IEngine.Engine, ISubject(Of IMessage(Of String, IDictionary(Of String, Object), Object))
    Implements IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object))

    ''' <summary>
    ''' Reset when an ExecuteTestCase starts while no other runs on this instance, and set by a
    ''' STOP_TESTCASE_EXECUTION message.
    ''' </summary>
    Private testCaseExecutionStoppedFlag As Boolean = False
    ''' <summary>
    ''' How many ExecuteTestCase calls are running on this instance, parallel ones included.
    ''' </summary>
    Private runningTestCases As Integer = 0
    ''' <summary>
    ''' Set and cleared only by the CONTINUE_/STOP_LIST_EXECUTION_ON_FAIL messages in
    ''' UpdateObserver, and reset to False at the start of every ExecuteList. A continue message
    ''' therefore only affects a list if it arrives after that list has begun.
    ''' </summary>
    Private continueListExecutionOnFail As Boolean = False
    ''' <summary>
    ''' Marker texts that stand in for escaped ";" and "$" while CreateListOfParams splits a Params
    ''' string; they are always written and matched with a leading backslash.
    ''' </summary>
    Private Const SEMICOLON_REPLACEMENT As String = "{36BF7029-A75D-488D-BBDE-04CCFF15C3F6}"
    Private Const DOLLAR_REPLACEMENT As String = "{2943AB50-24B5-44B0-B0A2-B4D8AE29E7FE}"

    ''' <summary>
    ''' Shared by every Engine instance and created once when the class is first used; these read
    ''' the action, test case, set and list definitions by GID.
    ''' </summary>
    Private Shared actionsBO As IBLL.Actions = BLLFactory.Actions.Create()
    Private Shared testCasesBO As IBLL.TestCases = BLLFactory.TestCases.Create()
    Private Shared setsBO As IBLL.Sets = BLLFactory.Sets.Create()
    Private Shared listsBO As IBLL.Lists = BLLFactory.Lists.Create()

    ''' <summary>
    ''' Defers one ExecuteTestCase call so it can be queued as a command on the threaded paths of
    ''' ExecuteList and ExecuteSet. Every decorator built for one run receives the same heap
    ''' dictionary.
    ''' </summary>
    Private Class RunTestCaseDecorator
        Inherits DevPatterns.CommandDecoratorBase

        Private _session As ESSession
        Private _engine As IEngine.Engine
        Private _testCaseGID As Guid
        Private _heap As IDictionary(Of String, Object)
        Private _paramValues As IDictionary(Of String, Object)

        ''' <summary>
        ''' paramValues is Nothing for list items, so "$" references in their step params stay
        ''' literal; for set rows it is the dictionary from CreateParamValues.
        ''' </summary>
        Public Sub New(ByVal session As ESSession, ByVal engine As IEngine.Engine, testCaseGID As Guid, heap As IDictionary(Of String, Object), paramValues As IDictionary(Of String, Object))
            _session = session
            _engine = engine
            _testCaseGID = testCaseGID
            _heap = heap
            _paramValues = paramValues
        End Sub

        ''' <summary>
        ''' The base decorator runs first, then the test case; any exception from ExecuteTestCase
        ''' leaves the command unhandled.
        ''' </summary>
        Protected Overrides Sub Execute()
            MyBase.Execute()
            _engine.ExecuteTestCase(_session, _testCaseGID, _heap, _paramValues)
        End Sub

    End Class

    ''' <summary>
    ''' Turns a step's action definition into a command and runs it. An action row with a null
    ''' ExecutionClass is a no-op, and the step then counts as passed.
    ''' </summary>
    Private Sub ExecuteAction(ByVal session As ESSession, ByVal actionGID As System.Guid, ByVal heap As System.Collections.Generic.IDictionary(Of String, Object),
                              ByVal params As ICollection(Of Param))
        Dim actionsData As BE.Actions = actionsBO.Read(session, actionGID)
        Dim actionRow As BE.Actions.ActionsRow = actionsData._Actions.FindByGID(actionGID)

        If (Not actionRow.IsExecutionClassNull()) Then
            Dim executionClass As String = actionRow.ExecutionClass
            Dim command As DevPatterns.ICommand
            ' The command class needs a constructor that accepts these three values in this order,
            ' so it shares the caller's heap and receives the step's parsed params.
            Dim args() As Object = {session, heap, params}

            ' A Nothing result from the factory is treated as an activation failure, reported by
            ' the action's Name if it has one, otherwise by its GID.
            command = CType(ObjectFactory.CreateByAssemblyQualifiedName(executionClass, args), DevPatterns.ICommand)

            If (command Is Nothing) Then
                Dim message As String = "Action ({0}) activation fail."
                Dim exMessage As String = String.Empty

                If (Not actionRow.IsNameNull()) Then
                    exMessage = String.Format(message, actionRow.Name)
                Else
                    exMessage = String.Format(message, actionRow.GID)
                End If

                Throw New ApplicationException(exMessage)
            End If

            command.Execute()
        End If

    End Sub

    ''' <summary>
    ''' Runs a stored list of test cases against one heap. The sequential path raises list and
    ''' list-item notifications and honours continueListExecutionOnFail. The threaded path raises
    ''' neither and stops on nothing itself.
    ''' </summary>
    Public Sub ExecuteList(ByVal session As ESSession, ByVal listGID As System.Guid, ByVal heap As System.Collections.Generic.IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteList
        Me.continueListExecutionOnFail = False
        ' All items share this one heap, so values a test case writes are visible to the test
        ' cases that run after it.
        If (heap Is Nothing) Then
            heap = New Dictionary(Of String, Object)
        End If

        Dim l As BE.Lists = listsBO.Read(session, listGID)
        Dim lRow As BE.Lists.ListsRow
        Dim listItemView As DataView
        Dim listItemRow As BE.Lists.ListItemsRow
        lRow = l._Lists.FindByGID(listGID)

        Try
            ' Sorting by SeqNum fixes the run order; for example, items with SeqNum 3, 1 and 2 run
            ' as 1, 2, 3. CurrentRows leaves out deleted rows.
            listItemView = New DataView(l.ListItems, String.Format("fListGID='{0}'", listGID),
                                        "SeqNum ASC", DataViewRowState.CurrentRows)


            ' A null ExecuteInThreads counts as False and selects the sequential path.
            If (Not lRow.IsExecuteInThreadsNull() AndAlso lRow.ExecuteInThreads = True) Then

                ' One command per active item is collected and then executed as the single
                ' decorator of an outer command.
                Dim tc As New ThreadedCommands
                For Each rv As DataRowView In listItemView

                    listItemRow = DirectCast(rv.Row, BE.Lists.ListItemsRow)

                    ' A null Inactive counts as active; only an explicit True skips the item.
                    If (Not listItemRow.IsInactiveNull() AndAlso listItemRow.Inactive = True) Then
                        Continue For
                    End If

                    Dim c As New DevPatterns.Command
                    c.AddDecorator(New RunTestCaseDecorator(session, Me, listItemRow.fTestCaseGID, heap, Nothing))

                    tc.AddCommand(c)
                Next

                Dim com As New DevPatterns.Command
                com.AddDecorator(tc)
                com.Execute()

            Else


                ' Order per list: PreExecuteList, then for each active item PreExecuteListItem,
                ' the test case, and PostExecuteListItem, then PostExecuteList once every item is
                ' done.
                Me.NotifyObservers(New EngineMessage.PreExecuteList(lRow.GID))
                For Each rv As DataRowView In listItemView

                    listItemRow = DirectCast(rv.Row, BE.Lists.ListItemsRow)

                    If (Not listItemRow.IsInactiveNull() AndAlso listItemRow.Inactive = True) Then
                        Continue For
                    End If

                    Me.NotifyObservers(New EngineMessage.PreExecuteListItem(listItemRow.GID))
                    ' A stop is rethrown before the general handler can see it, so it neither
                    ' raises PreFailListItem nor gets skipped by the continue flag.
                    Try
                        Me.ExecuteTestCase(session, listItemRow.fTestCaseGID, heap, Nothing)
                    Catch exStopped As IEngine.Exceptions.TestCaseExecutionStoppedException
                        Throw
                    Catch ex As Exception
                        ' Any other failure is announced first. Without the continue flag it then
                        ' ends the list; with the flag set, PostExecuteListItem is still sent and
                        ' the next item runs.
                        Me.NotifyObservers(New EngineMessage.PreFailListItem(listItemRow.fListGID, listItemRow.GID, ex))

                        If (Not Me.continueListExecutionOnFail) Then Throw

                    End Try
                    Me.NotifyObservers(New EngineMessage.PostExecuteListItem(listItemRow.fListGID, listItemRow.GID))


                Next
                Me.NotifyObservers(New EngineMessage.PostExecuteList(lRow.GID))
            End If

        Catch exStopped As IEngine.Exceptions.TestCaseExecutionStoppedException
            ' A stop passes out unwrapped so callers can tell it apart from a failure.
            Throw
        Catch ex As Exception
            ' Every other failure, including a failing item rethrown from the loop, is wrapped
            ' once more with the list's Name or GID, and the original is kept as the inner
            ' exception.
            Dim message As String = "List ({0}) failed to run successfully."
            Dim exMessage As String = String.Empty

            If (Not lRow.IsNameNull()) Then
                exMessage = String.Format(message, lRow.Name)
            Else
                exMessage = String.Format(message, lRow.GID)
            End If

            Throw New ApplicationException(exMessage, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Runs a stored set of test cases, each with its own parameter values, against one shared
    ''' heap. It raises no list-style notifications, and the first failing test case ends the set.
    ''' With no separate handler for TestCaseExecutionStoppedException, a stop also leaves this
    ''' method wrapped in ApplicationException.
    ''' </summary>
    Public Sub ExecuteSet(ByVal session As ESSession, ByVal setGID As System.Guid, ByVal heap As System.Collections.Generic.IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteSet
        If heap Is Nothing Then
            heap = New Dictionary(Of String, Object)
        End If

        Dim s As BE.Sets = setsBO.Read(session, setGID)
        Dim sRow As BE.Sets.SetsRow
        sRow = s._Sets.FindByGID(setGID)

        Try
            ' Filtered to this set's rows and run in ascending SeqNum order, as in ExecuteList.
            Dim testCaseView As New DataView(s.TestCases, String.Format("fSetGID='{0}'", setGID),
                                             "SeqNum ASC", DataViewRowState.CurrentRows)


            If (Not sRow.IsExecuteInThreadsNull() AndAlso sRow.ExecuteInThreads = True) Then

                Dim tc As New ThreadedCommands
                For Each rv As DataRowView In testCaseView

                    Dim testCaseRow As BE.Sets.TestCasesRow = DirectCast(rv.Row, BE.Sets.TestCasesRow)
                    If (Not testCaseRow.IsInactiveNull() AndAlso testCaseRow.Inactive = True) Then
                        Continue For
                    End If

                    Dim c As New DevPatterns.Command
                    ' CreateParamValues builds a new dictionary per row, so test cases never share
                    ' parameter values even though they share the heap.
                    c.AddDecorator(New RunTestCaseDecorator(session, Me, testCaseRow.fTestCaseGID, heap, CreateParamValues(testCaseRow)))

                    tc.AddCommand(c)
                Next

                Dim com As New DevPatterns.Command
                com.AddDecorator(tc)
                com.Execute()

            Else

                For Each rv As DataRowView In testCaseView

                    Dim testCaseRow As BE.Sets.TestCasesRow = DirectCast(rv.Row, BE.Sets.TestCasesRow)
                    If (Not testCaseRow.IsInactiveNull() AndAlso testCaseRow.Inactive = True) Then
                        Continue For
                    End If

                    Me.ExecuteTestCase(session, testCaseRow.fTestCaseGID, heap, CreateParamValues(testCaseRow))

                Next

            End If

        Catch ex As Exception
            Dim message As String = "Set ({0}) failed to run successfully."
            Dim exMessage As String = String.Empty

            If (Not sRow.IsNameNull()) Then
                exMessage = String.Format(message, sRow.Name)
            Else
                exMessage = String.Format(message, sRow.GID)
            End If

            Throw New ApplicationException(exMessage, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Collects a set row's parameter values, keyed by upper-cased name; rows with a null name or
    ''' null value are skipped. Names that differ only in case collide, and the later row wins.
    ''' CreateListOfParams looks a step value such as "$User" up as "$USER", so a stored name only
    ''' matches if it carries the "$" itself, e.g. "$user".
    ''' </summary>
    Friend Shared Function CreateParamValues(ByVal testCaseRow As BE.Sets.TestCasesRow) As IDictionary(Of String, Object)

        Dim paramValues As IDictionary(Of String, Object) = New Dictionary(Of String, Object)

        For Each pv As BE.Sets.ParamValuesRow In testCaseRow.GetParamValuesRows()

            If Not pv.IsParamNameNull() AndAlso Not pv.IsParamValueNull() Then
                paramValues(pv.ParamName.ToUpper()) = pv.ParamValue
            End If

        Next

        Return paramValues

    End Function

    ''' <summary>
    ''' Runs one test case. The stop flag and the running counter are per instance, so parallel test
    ''' cases on the same engine share them.
    ''' </summary>
    Public Sub ExecuteTestCase(ByVal session As ESSession, ByVal testCaseGID As System.Guid, ByVal heap As System.Collections.Generic.IDictionary(Of String, Object),
                               paramValues As IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteTestCase
        ' A missing heap gets a new one that lives only for this test case.
        If heap Is Nothing Then
            heap = New Dictionary(Of String, Object)
        End If

        Dim tc As BE.TestCases = testCasesBO.Read(session, testCaseGID)
        Dim tcRow As BE.TestCases.TestCasesRow
        tcRow = tc._TestCases.FindByGID(testCaseGID)

        Try
            ' Cleared only when no other test case runs on this instance, so a stop that arrives
            ' before this call has no effect on this run, and one for running test cases is kept.
            If System.Threading.Interlocked.Increment(runningTestCases) = 1 Then testCaseExecutionStoppedFlag = False
            ' Only top-level actions are selected here; their children run through the recursion
            ' in ExecuteAction(ActionsRow).
            Dim actionView As New DataView(tc.Actions, String.Format("fTestCaseGID='{0}' AND fParentActionGID IS NULL", testCaseGID),
                                                 "SeqNum ASC", DataViewRowState.CurrentRows)

            ' PreExecuteAction and PostExecuteAction are sent for top-level actions only, even
            ' when they are inactive or are groups; child steps raise no such messages.
            NotifyObservers(New EngineMessage.PreExecuteTestCase(tcRow.GID))
            For Each rv As DataRowView In actionView

                Dim actionRow As BE.TestCases.ActionsRow = DirectCast(rv.Row, BE.TestCases.ActionsRow)
                NotifyObservers(New EngineMessage.PreExecuteAction(actionRow.GID))
                ExecuteAction(session, actionRow, heap, paramValues)
                NotifyObservers(New EngineMessage.PostExecuteAction(actionRow.GID))

                ' The flag is read only after a whole top-level action, children included, has
                ' finished, so a running step is never cut short. Because the flag belongs to the
                ' instance, one stop halts every test case running on it at its next check.
                If (Me.testCaseExecutionStoppedFlag = True) Then
                    Me.NotifyObservers(New EngineMessage.TestCaseExecutionStopped(tcRow.GID, actionRow.GID))
                    ' This exception passes unwrapped through ExecuteTestCase and the sequential
                    ' ExecuteList.
                    Throw New IEngine.Exceptions.TestCaseExecutionStoppedException("Execution of test case was stopped", tcRow.GID)
                End If
            Next
            NotifyObservers(New EngineMessage.PostExecuteTestCase(tcRow.GID))

        Catch exStopped As IEngine.Exceptions.TestCaseExecutionStoppedException
            Throw
        Catch ex As Exception
            ' Other failures, already wrapped per step by ExecuteAction, are wrapped again here
            ' with the test case's Name or GID.
            Dim message As String = "Test Case ({0}) failed to run successfully."
            Dim exMessage As String = String.Empty

            If (Not tcRow.IsNameNull()) Then
                exMessage = String.Format(message, tcRow.Name)
            Else
                exMessage = String.Format(message, tcRow.GID)
            End If

            Throw New ApplicationException(exMessage, ex)
        Finally
            ' The increment is the first statement inside the Try, so this decrement always pairs
            ' with it. A failing Read, which runs before the Try, changes neither.
            System.Threading.Interlocked.Decrement(runningTestCases)
        End Try

    End Sub

    ''' <summary>
    ''' A row with child rows is a group: its children run recursively in SeqNum order, and its own
    ''' fActionGID, Params and ExpectedException are not used. A leaf row runs its action with
    ''' parsed params and applies its ExpectedException rule.
    ''' </summary>
    Private Sub ExecuteAction(ByVal session As ESSession, ByVal actionRow As BE.TestCases.ActionsRow, ByVal heap As System.Collections.Generic.IDictionary(Of String, Object),
                              paramValues As IDictionary(Of String, Object))
        Dim tc As BE.TestCases
        Dim actionView As DataView
        Dim subActionRowView As DataRowView
        Dim actionParams As ICollection(Of Param)
        ' Skipping an inactive group also skips all of its children.
        If (Not actionRow.IsInactiveNull() AndAlso actionRow.Inactive = True) Then
            Exit Sub
        End If

        ' GetActionsRows returns the child rows through the typed dataset's parent relation; the
        ' DataView below re-reads them so they run in SeqNum order.
        If (actionRow.GetActionsRows().Length > 0) Then
            tc = DirectCast(actionRow.Table.DataSet, BE.TestCases)
            actionView = New DataView(tc.Actions, String.Format("fParentActionGID='{0}'", actionRow.GID),
                                                 "SeqNum ASC", DataViewRowState.CurrentRows)

            For Each subActionRowView In actionView
                ' Failures in children propagate straight through the group, each already reported
                ' and wrapped at the failing leaf.
                ExecuteAction(session, DirectCast(subActionRowView.Row, BE.TestCases.ActionsRow), heap, paramValues)

            Next
        Else
            Try


                actionParams = CreateListOfParams(actionRow, paramValues)


                ExecuteAction(session, actionRow.fActionGID, heap, actionParams)

                ' Reached only when the step completed without throwing, which is a failure for a
                ' step marked as expecting an exception.
                If (Not actionRow.IsExpectedExceptionNull() AndAlso actionRow.ExpectedException = True) Then
                    Dim message As String = "Expected exception from step ({0}) was not thrown."
                    Dim exMessage As String = String.Empty

                    If (Not actionRow.IsSeqNumNull()) Then
                        exMessage = String.Format(message, actionRow.SeqNum)
                    ElseIf (Not actionRow.IsNameNull()) Then
                        exMessage = String.Format(message, actionRow.Name)
                    Else
                        exMessage = String.Format(message, actionRow.GID)
                    End If

                    Throw New IEngine.Exceptions.TestCaseExpectedExceptionWasNotThrownException(exMessage)
                End If

            Catch ex As IEngine.Exceptions.TestCaseExpectedExceptionWasNotThrownException
                ' This more specific Catch is matched first, so the failure is reported once and
                ' is not rewrapped or treated as the expected exception by the general handler.
                Me.NotifyObservers(New EngineMessage.TestCaseExecutionFail(actionRow.fTestCaseGID, actionRow.GID, ex))
                Throw

            Catch ex As Exception

                ' An unexpected failure. If the heap holds a context form that accepts commands,
                ' it is sent CLOSEFORM. Any error from closing is swallowed, so it cannot replace
                ' the step's own failure.
                If (actionRow.IsExpectedExceptionNull() OrElse actionRow.ExpectedException = False) Then
                    If heap.ContainsKey("contextForm") AndAlso TypeOf heap("contextForm") Is IExecuteCommand Then
                        Dim contextFrm As IExecuteCommand = DirectCast(heap("contextForm"), IExecuteCommand)
                        Try
                            contextFrm.ExecuteCommand(Me, "CLOSEFORM", Nothing)
                        Catch ex1 As Exception
                        End Try
                    End If

                    Dim message As String = "Step ({0}) failed to run successfully."
                    Dim exMessage As String = String.Empty

                    ' The step is identified by SeqNum first, then Name, then GID.
                    If (Not actionRow.IsSeqNumNull()) Then
                        exMessage = String.Format(message, actionRow.SeqNum)
                    ElseIf (Not actionRow.IsNameNull()) Then
                        exMessage = String.Format(message, actionRow.Name)
                    Else
                        exMessage = String.Format(message, actionRow.GID)
                    End If
                    Dim aex As New ApplicationException(exMessage, ex)
                    ' Observers see the step-level exception; ExecuteTestCase then wraps it once
                    ' more with the test case name.
                    Me.NotifyObservers(New EngineMessage.TestCaseExecutionFail(actionRow.fTestCaseGID, actionRow.GID, aex))
                    Throw aex
                Else
                    ' The expected failure is stored for later steps to inspect, replacing any
                    ' earlier one, and the step counts as passed. A failure from parsing Params
                    ' also ends up here when ExpectedException is True.
                    heap("expectedException") = ex
                End If

            End Try
        End If

    End Sub
    ''' <summary>
    ''' Parses Params text of the form name=value;name=value into Param objects. A value is split
    ''' off at the first "=", so it may itself contain "=", and every segment needs an "=" or
    ''' Substring throws ArgumentOutOfRangeException. Names are not trimmed. A repeated name,
    ''' compared case-insensitively, replaces the earlier value while keeping the first spelling and
    ''' position. For example, a=1;b="x\;y";a=$P with $P holding "7" gives a=7 and b=x;y.
    ''' </summary>
    Private Function CreateListOfParams(ByVal actionRow As BE.TestCases.ActionsRow, ByVal paramValues As IDictionary(Of String, Object)) As ICollection(Of Param)

        Dim listOfParams As ICollection(Of Param) = New List(Of Param)

        ' A null Params yields an empty collection rather than Nothing.
        If actionRow.IsParamsNull() Then
            Return listOfParams

        End If

        Dim pars As String
        Dim match As Boolean
        Dim paramName As String
        Dim paramValue As String
        Dim customParam As Param

        pars = actionRow.Params
        ' Escaped separators are hidden behind marker text before the split and restored
        ' afterwards without their backslash; an escaped "$" only after the "$" lookup.
        pars = pars.Replace("\;", "\" & SEMICOLON_REPLACEMENT)
        ' For c=\$P the segment becomes c=\ plus the dollar marker plus P. Its value does not
        ' start with "$", so no lookup happens, and it is restored to the literal text $P.
        pars = pars.Replace("\$", "\" & DOLLAR_REPLACEMENT)

        Dim actionParams() As String = pars.Split(";"c)

        For Each pa As String In actionParams
            ' Semicolons are restored for the whole segment before "=" is found, so escaped ";"
            ' may appear in names as well as values.
            pa = pa.Replace("\" & SEMICOLON_REPLACEMENT, ";")

            paramName = pa.Substring(0, pa.IndexOf("="c)).Replace("\" & DOLLAR_REPLACEMENT, "$")
            ' Trim removes every leading and trailing double quote, so ""a"" becomes a;
            ' surrounding spaces stay.
            paramValue = pa.Substring(pa.IndexOf("="c) + 1).Trim(""""c)

            match = False
            For Each p As Param In listOfParams
                If (p.ParamName.ToUpper() = paramName.ToUpper()) Then
                    ' A value starting with "$" is looked up upper-cased. A missing key, a
                    ' non-string value or a Nothing paramValues leaves the "$" text unchanged.
                    If (paramValue.StartsWith("$") AndAlso paramValues IsNot Nothing) Then
                        Dim value As Object = Nothing
                        paramValues.TryGetValue(paramValue.ToUpper(), value)
                        If (value IsNot Nothing AndAlso value.GetType Is GetType(String)) Then
                            paramValue = CStr(value)
                        End If
                    End If

                    p.ParamValue = paramValue.Replace("\" & DOLLAR_REPLACEMENT, "$")
                    match = True
                    Exit For
                End If
            Next

            ' The lookup here repeats the one above for a name seen for the first time.
            If (Not match) Then
                If (paramValue.StartsWith("$") AndAlso paramValues IsNot Nothing) Then
                    Dim value As Object = Nothing
                    paramValues.TryGetValue(paramValue.ToUpper(), value)
                    If (value IsNot Nothing AndAlso value.GetType Is GetType(String)) Then
                        paramValue = CStr(value)
                    End If
                End If

                customParam = New Param(paramName, paramValue.Replace("\" & DOLLAR_REPLACEMENT, "$"))
                listOfParams.Add(customParam)
            End If
        Next

        Return listOfParams


    End Function

#Region "IEngine Observer/Subject"


#Region "Messages"

    ''' <summary>
    ''' Base for every notification the engine sends. GetHeader returns the fixed message id that
    ''' observers switch on, GetBody returns the dictionary each subclass fills in its constructor,
    ''' and attachments are always Nothing.
    ''' </summary>
    Private MustInherit Class EngineMessage : Implements IMessage(Of String, IDictionary(Of String, Object), Object)
        Private _messageID As String
        Protected body As IDictionary(Of String, Object) = New Dictionary(Of String, Object)

        Public Sub New(ByVal messageID As String)
            _messageID = messageID
        End Sub

        Public Function GetAttacments() As Object Implements DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object).GetAttacments
            Return Nothing
        End Function

        Public Function GetBody() As System.Collections.Generic.IDictionary(Of String, Object) Implements DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object).GetBody
            Return body
        End Function

        Public Function GetHeader() As String Implements DevPatterns.IntegrationPatterns.MessagingSystems.IMessage(Of String, System.Collections.Generic.IDictionary(Of String, Object), Object).GetHeader
            Return _messageID
        End Function

        ''' <summary>
        ''' The body keys differ by message type: test-case messages use "testCaseGID", list
        ''' messages "listGID" and "listItemGID", and action messages "actionGID".
        ''' </summary>
        Friend Class PreExecuteTestCase : Inherits EngineMessage

            Public Sub New(ByVal testCaseGID As Guid)

                MyBase.New("PRE_EXECUTE_TESTCASE")
                body.Add("testCaseGID", testCaseGID)

            End Sub

        End Class

        Friend Class PostExecuteTestCase : Inherits EngineMessage

            Public Sub New(ByVal testCaseGID As Guid)

                MyBase.New("POST_EXECUTE_TESTCASE")
                body.Add("testCaseGID", testCaseGID)

            End Sub

        End Class

        Friend Class PreExecuteAction : Inherits EngineMessage

            Public Sub New(ByVal actionGID As Guid)

                MyBase.New("PRE_EXECUTE_ACTION")
                body.Add("actionGID", actionGID)

            End Sub

        End Class

        Friend Class PostExecuteAction : Inherits EngineMessage

            Public Sub New(ByVal actionGID As Guid)

                MyBase.New("POST_EXECUTE_ACTION")
                body.Add("actionGID", actionGID)

            End Sub

        End Class


        ''' <summary>
        ''' Sent just before the stop exception is thrown. actionGID is the top-level action after
        ''' which the flag was seen.
        ''' </summary>
        Friend Class TestCaseExecutionStopped : Inherits EngineMessage

            Public Sub New(ByVal testCaseGID As Guid, ByVal actionGID As Guid)

                MyBase.New("TESTCASE_EXECUTION_STOPPED")
                body.Add("testCaseGID", testCaseGID)
                body.Add("actionGID", actionGID)
            End Sub

        End Class

        ''' <summary>
        ''' Raised once per failing leaf step; failException is the step-level exception, or the one
        ''' reporting that an expected exception was not thrown.
        ''' </summary>
        Friend Class TestCaseExecutionFail : Inherits EngineMessage

            Public Sub New(ByVal testCaseGID As Guid, ByVal actionGID As Guid, failException As Exception)

                MyBase.New("TESTCASE_EXECUTION_FAIL")
                body.Add("testCaseGID", testCaseGID)
                body.Add("actionGID", actionGID)
                body.Add("failException", failException)

            End Sub

        End Class

        Friend Class PreExecuteList : Inherits EngineMessage

            Public Sub New(ByVal listGID As Guid)

                MyBase.New("PRE_EXECUTE_LIST")
                body.Add("listGID", listGID)

            End Sub

        End Class

        Friend Class PostExecuteList : Inherits EngineMessage

            Public Sub New(ByVal listGID As Guid)

                MyBase.New("POST_EXECUTE_LIST")
                body.Add("listGID", listGID)

            End Sub

        End Class


        Friend Class PreExecuteListItem : Inherits EngineMessage

            Public Sub New(ByVal listItemGID As Guid)

                MyBase.New("PRE_EXECUTE_LISTITEM")
                body.Add("listItemGID", listItemGID)

            End Sub

        End Class

        ''' <summary>
        ''' Unlike PreExecuteListItem, this carries the list GID as well as the item GID.
        ''' </summary>
        Friend Class PostExecuteListItem : Inherits EngineMessage

            Public Sub New(ByVal listGID As Guid, ByVal listItemGID As Guid)

                MyBase.New("POST_EXECUTE_LISTITEM")
                body.Add("listGID", listGID)
                body.Add("listItemGID", listItemGID)
            End Sub


        End Class


        ''' <summary>
        ''' The failure is stored under the key "ex" here, but under "failException" in
        ''' TestCaseExecutionFail.
        ''' </summary>
        Friend Class PreFailListItem : Inherits EngineMessage

            Public Sub New(ByVal listGID As Guid, ByVal listItemGID As Guid, ByVal ex As Exception)

                MyBase.New("PRE_FAIL_LISTITEM")
                body.Add("listGID", listGID)
                body.Add("listItemGID", listItemGID)
                body.Add("ex", ex)
            End Sub


        End Class


    End Class

#End Region

    ''' <summary>
    ''' Observers are notified in attach order. One attached twice receives every message twice, and
    ''' DetachObserver removes only its first occurrence.
    ''' </summary>
    Private observersList As IList(Of IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object))) = New List(Of IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object)))

    Public Sub AttachObserver(ByVal o As IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object))) Implements DevPatterns.Observer.ISubject(Of IMessage(Of String, IDictionary(Of String, Object), Object)).AttachObserver
        Me.observersList.Add(o)
    End Sub

    Public Sub DetachObserver(ByVal o As IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object))) Implements DevPatterns.Observer.ISubject(Of IMessage(Of String, IDictionary(Of String, Object), Object)).DetachObserver
        Me.observersList.Remove(o)
    End Sub

    ''' <summary>
    ''' The list is enumerated directly, so an observer that attaches or detaches during
    ''' UpdateObserver changes it mid-loop and List throws InvalidOperationException. An exception
    ''' from any observer also stops the loop and leaves the engine method that sent the message.
    ''' </summary>
    Public Sub NotifyObservers(ByVal m As IMessage(Of String, IDictionary(Of String, Object), Object)) Implements DevPatterns.Observer.ISubject(Of IMessage(Of String, IDictionary(Of String, Object), Object)).NotifyObservers
        For Each o As IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object)) In Me.observersList
            o.UpdateObserver(m)
        Next
    End Sub

    ''' <summary>
    ''' Lets another subject drive this engine; any header other than these three is ignored.
    ''' </summary>
    Public Sub UpdateObserver(ByVal m As IMessage(Of String, IDictionary(Of String, Object), Object)) Implements DevPatterns.Observer.IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object)).UpdateObserver
        Select Case m.GetHeader()
            Case "STOP_TESTCASE_EXECUTION" : Me.testCaseExecutionStoppedFlag = True
            Case "CONTINUE_LIST_EXECUTION_ON_FAIL" : Me.continueListExecutionOnFail = True
            Case "STOP_LIST_EXECUTION_ON_FAIL" : Me.continueListExecutionOnFail = False
        End Select
    End Sub

#End Region

End Class
