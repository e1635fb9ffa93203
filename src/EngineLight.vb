' Runs stored test sets, lists and single test cases by sending each test case as an
' "ExecuteTestCase" task over one shared light session, and on the receiving side dispatches such
' tasks by task ID. EngineLight opens the session once through InitSessionID, loads the set or
' list, orders its rows by SeqNum, skips inactive ones and runs the rest either one by one or as
' commands gathered under ThreadedCommands. Each test case, on either path, ends in the shared
' ExecuteTestCase, which packs the GID, heap and parameter values into task arguments. EngineBC
' reads those same argument keys back and hands them to an Engine instance.
Imports Telroro.Framework.Platform
Imports Telroro.Tests
Imports Telroro.Framework.Platform.DevPatterns
Imports Telroro.Framework.Platform.CommonHelpers.Commands
Imports Telroro.Framework.Platform.CommonHelpers.Commands.Decorators
Imports Telroro.Framework.Platform.CommonHelpers
Imports Telroro.Framework.Platform.CommonServices

Public Class EngineLight
	Implements IEngine.Engine

	''' <summary>
	''' Shared by every EngineLight instance and every thread; it stays empty until the first public
	''' call runs InitSessionID, and is then reused for all later tasks.
	''' </summary>
	Private Shared sessionID As String = String.Empty
	''' <summary>
	''' Business objects for reading sets and lists, created once when the type initializes and
	''' shared by all instances.
	''' </summary>
	Private Shared setsBO As IBLL.Sets = BLLFactory.Sets.Create()
	Private Shared listsBO As IBLL.Lists = BLLFactory.Lists.Create()

#Region " Private Methods "

	''' <summary>
	''' Runs only while sessionID is empty, so the credentials of later sessions are never used.
	''' Locked, so concurrent first calls open one session.
	''' </summary>
	Private Sub InitSessionID(session As ESSession)
		SyncLock GetType(EngineLight)
			If sessionID = String.Empty Then
				sessionID = ESLightSession.GetSessionID(ESProxySession.ServerID, _
															session.SessionCtx.DatabaseID, _
															session.SessionCtx.CompanyID, _
															session.SessionCtx.BranchID, _
															session.SessionCtx.UserID, _
															session.SessionCtx.Passwd, _
															Date.Now, _
															session.SessionCtx.Language, _
															ESLightSession.RemoteSessionType.SingletonServerProxy, _
															String.Format("{0}/ESServerSingleton.rem", ESProxySession.ServerURL))
			End If
		End SyncLock
	End Sub

#End Region

#Region " Public Methods "
	''' <summary>
	''' Runs the active test cases of one set in SeqNum order; the set's ExecuteInThreads flag picks
	''' the threaded or sequential path, and parameter values are built per row by
	''' Engine.CreateParamValues.
	''' </summary>
	Public Sub ExecuteSet(session As ESSession, setGID As Guid, heap As System.Collections.Generic.IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteSet
		Me.InitSessionID(session)
		' A missing heap becomes one new dictionary, so every test case of this call receives the
		' same non-null instance.
		If heap Is Nothing Then
			heap = New Dictionary(Of String, Object)
		End If

		Dim setsBE As BE.Sets = setsBO.Read(session, setGID)
		Dim setRow As BE.Sets.SetsRow = setsBE._Sets.FindByGID(setGID)

		Try
			' Filters on the set's GID in Guid's default hyphenated text form and sorts ascending
			' by SeqNum; for example, rows with SeqNum 3, 1 and 2, where 2 is inactive, run as 1
			' then 3.
			Dim dv As DataView = New DataView(setsBE.TestCases, String.Format("fSetGID='{0}'", setGID), "SeqNum ASC", DataViewRowState.CurrentRows)
			Dim rowView As DataRowView
			Dim row As BE.Sets.TestCasesRow

			' A null ExecuteInThreads counts as false, so such sets run sequentially.
			If setRow.IsExecuteInThreadsNull = False AndAlso setRow.ExecuteInThreads Then
				Dim outerCommand As Command = Nothing
				Dim threadedCommands As ThreadedCommands = Nothing
				Dim runTestCaseCommand As Command = Nothing

				threadedCommands = New ThreadedCommands

				For Each rowView In dv
					row = rowView.Row
					' A null Inactive counts as active; only an explicit True skips the row.
					If row.IsInactiveNull = False AndAlso row.Inactive = True Then
						Continue For
					End If
					runTestCaseCommand = New Command()
					' Each command gets its own decorator holding the row's test case GID, the
					' shared heap and that row's parameter values; nothing runs until
					' outerCommand.Execute.
					runTestCaseCommand.AddDecorator(New RunTestCaseDecorator(row.fTestCaseGID, heap, Engine.CreateParamValues(row)))
					threadedCommands.AddCommand(runTestCaseCommand)
				Next

				outerCommand = New Command()
				outerCommand.AddDecorator(threadedCommands)
				outerCommand.Execute()
			Else
				For Each rowView In dv
					row = rowView.Row
					If row.IsInactiveNull = False AndAlso row.Inactive = True Then
						Continue For
					End If
					ExecuteTestCase(row.fTestCaseGID, heap, Engine.CreateParamValues(row))
				Next
			End If
		Catch ex As Exception
			' Any failure inside the Try, including one from a single test case, ends the
			' sequential loop early and is rethrown wrapped, with the set's Name or, when Name is
			' null, its GID in the message.
			Dim msg As String = "Set ({0}) failed to run successfully."
			Dim exMessage As String = String.Empty
			If setRow.IsNameNull = False Then
				exMessage = String.Format(msg, setRow.Name)
			Else
				exMessage = String.Format(msg, setRow.GID)
			End If
			Throw New ApplicationException(exMessage, ex)
		End Try
	End Sub

	Public Sub ExecuteTestCase(session As ESSession, testCaseGID As Guid, heap As System.Collections.Generic.IDictionary(Of String, Object), paramValues As System.Collections.Generic.IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteTestCase
		Me.InitSessionID(session)
		' Delegates to the shared overload once the session exists.
		ExecuteTestCase(testCaseGID, heap, paramValues)
	End Sub

	''' <summary>
	''' Relies on sessionID having been set by an earlier InitSessionID, which each public entry
	''' point calls first; the task ID and argument keys must match what EngineBC.Run reads.
	''' </summary>
	Friend Shared Sub ExecuteTestCase(testCaseGID As Guid, heap As System.Collections.Generic.IDictionary(Of String, Object), paramValues As System.Collections.Generic.IDictionary(Of String, Object))
		Dim tArgs As New ESTaskInArgs("ExecuteTestCase", -1)
		With tArgs.CustomInArgs
			' Names the EngineBC type for the receiving side; the keys below are the ones its Run
			' reads back.
			.Item("__CLASS__") = "Telroro.Tests.Engine.EngineBC,GarraRio"
			.Item("testCaseGID") = testCaseGID
			.Item("heap") = heap
			.Item("paramValues") = paramValues
		End With
		ESLightSession.Execute(EngineLight.sessionID, tArgs)
	End Sub

	''' <summary>
	''' Same flow as ExecuteSet over a list's items, filtered by fListGID, except that no parameter
	''' values are built and every test case gets Nothing.
	''' </summary>
	Public Sub ExecuteList(session As ESSession, listGID As Guid, heap As System.Collections.Generic.IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteList
		Me.InitSessionID(session)

		If heap Is Nothing Then
			heap = New Dictionary(Of String, Object)
		End If

		Dim listsBE As BE.Lists = listsBO.Read(session, listGID)
		Dim listRow As BE.Lists.ListsRow = listsBE._Lists.FindByGID(listGID)

		Try
			Dim dv As DataView = New DataView(listsBE.ListItems, String.Format("fListGID='{0}'", listGID), "SeqNum ASC", DataViewRowState.CurrentRows)
			Dim rowView As DataRowView
			Dim row As BE.Lists.ListItemsRow

			' As with sets, a null ExecuteInThreads means sequential execution.
			If listRow.IsExecuteInThreadsNull = False AndAlso listRow.ExecuteInThreads Then
				Dim outerCommand As Command = Nothing
				Dim threadedCommands As ThreadedCommands = Nothing
				Dim runTestCaseCommand As Command = Nothing

				threadedCommands = New ThreadedCommands

				For Each rowView In dv
					row = rowView.Row
					If row.IsInactiveNull = False AndAlso row.Inactive = True Then
						Continue For
					End If
					runTestCaseCommand = New Command()
					runTestCaseCommand.AddDecorator(New RunTestCaseDecorator(row.fTestCaseGID, heap, Nothing))
					threadedCommands.AddCommand(runTestCaseCommand)
				Next

				outerCommand = New Command()
				outerCommand.AddDecorator(threadedCommands)
				outerCommand.Execute()
			Else
				For Each rowView In dv
					row = rowView.Row
					If row.IsInactiveNull = False AndAlso row.Inactive = True Then
						Continue For
					End If
					ExecuteTestCase(row.fTestCaseGID, heap, Nothing)
				Next
			End If

		Catch ex As Exception
			Dim msg As String = "List ({0}) failed to run successfully."
			Dim exMessage As String = String.Empty
			If listRow.IsNameNull = False Then
				exMessage = String.Format(msg, listRow.Name)
			Else
				exMessage = String.Format(msg, listRow.GID)
			End If
			Throw New ApplicationException(exMessage, ex)
		End Try
	End Sub
#End Region

#Region "RunTestCaseDecorator"
	''' <summary>
	''' Wraps one test case run as a command decorator so ThreadedCommands can hold it; the
	''' arguments are captured at construction and used only when Execute runs.
	''' </summary>
	Private Class RunTestCaseDecorator
		Inherits CommandDecoratorBase
		Private _testCaseGID As Guid
		Private _heap As System.Collections.Generic.IDictionary(Of String, Object)
		Private _paramValues As System.Collections.Generic.IDictionary(Of String, Object)

		Public Sub New(testCaseGID As Guid, heap As System.Collections.Generic.IDictionary(Of String, Object), paramValues As System.Collections.Generic.IDictionary(Of String, Object))
			MyBase.New()
			_testCaseGID = testCaseGID
			_heap = heap
			_paramValues = paramValues
		End Sub

		Protected Overrides Sub Execute()

			' The base behaviour runs before the test case itself.
			MyBase.Execute()
			EngineLight.ExecuteTestCase(_testCaseGID, _heap, _paramValues)
		End Sub
	End Class
#End Region

End Class


Friend Class EngineBC
	Inherits ServicesBaseBC
	Implements IESTask
	''' <summary>
	''' Init is called with the incoming arguments before InArgs and Session are read. A known
	''' TaskID returns an empty ESTaskResults; any other TaskID returns Nothing.
	''' </summary>
	Public Function Run(theInArgs As ESTaskInArgs) As ESTaskResults Implements IESTask.Run
		Me.Init(theInArgs)
		Dim result As New ESTaskResults

		Select Case InArgs.TaskID
			Case "ExecuteSet"
				' Values are unboxed with DirectCast, so an entry of another type throws
				' InvalidCastException.
				Dim setGID As Guid = DirectCast(InArgs.CustomInArgs.Item("setGID"), Guid)
				Dim heap As System.Collections.Generic.IDictionary(Of String, Object) = DirectCast(InArgs.CustomInArgs.Item("heap"), System.Collections.Generic.IDictionary(Of String, Object))

				Dim testEngine As Engine = New Engine
				testEngine.ExecuteSet(Session, setGID, heap)
			Case "ExecuteList"
				Dim listGID As Guid = DirectCast(InArgs.CustomInArgs.Item("listGID"), Guid)
				Dim heap As System.Collections.Generic.IDictionary(Of String, Object) = DirectCast(InArgs.CustomInArgs.Item("heap"), System.Collections.Generic.IDictionary(Of String, Object))

				Dim testEngine As Engine = New Engine
				testEngine.ExecuteList(Session, listGID, heap)
			Case "ExecuteTestCase"
				' These keys match those written by EngineLight.ExecuteTestCase.
				Dim testCaseGID As Guid = DirectCast(InArgs.CustomInArgs.Item("testCaseGID"), Guid)
				Dim heap As System.Collections.Generic.IDictionary(Of String, Object) = DirectCast(InArgs.CustomInArgs.Item("heap"), System.Collections.Generic.IDictionary(Of String, Object))
				Dim paramValues As System.Collections.Generic.IDictionary(Of String, Object) = DirectCast(InArgs.CustomInArgs.Item("paramValues"), System.Collections.Generic.IDictionary(Of String, Object))

				Dim testEngine As Engine = New Engine
				testEngine.ExecuteTestCase(Session, testCaseGID, heap, paramValues)
			Case Else
				Return Nothing
		End Select

		Return result
	End Function
End Class
