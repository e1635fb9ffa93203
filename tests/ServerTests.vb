''' <summary>
''' Tests EngineService and EngineLight by running stored test cases, sets and lists against a
''' TestStore, then checking the RecordAction log that the store's session collects and the messages
''' of the failures raised.
''' </summary>
Public Class ServerTests

    <Fact>
    Public Sub EngineService_RunsTheCallOnTheServerThroughTheSession()
        Dim store As New TestStore
        Dim service As New EngineService
        Dim testCase As Guid = store.TestCase("v=$P")
        ' This list runs unthreaded: "first=1" is logged before the "fail=boom" case throws, and
        ' the failing case logs nothing.
        Dim listGID As Guid = store.List(False, store.TestCase("first=1"), store.TestCase("fail=boom"))

        ' Each set row supplies $P, so the single "v=$P" case logs "v=a" and then "v=b", in SeqNum
        ' order.
        service.ExecuteSet(store.Session, store.SetOf(False, (testCase, 1, False, "a"), (testCase, 2, False, "b")), Nothing)
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() service.ExecuteList(store.Session, listGID, Nothing))

        Assert.Equal({"v=a", "v=b", "first=1"}, store.Log)
        Assert.Equal("List (list) failed to run successfully.", ex.Message)
        ' A plain ESSession is expected to fail with InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Sub() service.ExecuteTestCase(New ESSession, Guid.NewGuid(), Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub EngineBC_ReturnsNothingForAnUnknownTaskID()
        Dim inArgs As New ESTaskInArgs("Unknown", -1)
        ' This argument points the proxy session at EngineBC, so the unknown task ID reaches it.
        inArgs.CustomInArgs("__CLASS__") = "Telroro.Tests.Engine.EngineBC,GarraRio"

        Assert.Null(New ESProxySession().Run(inArgs))
    End Sub

    ''' <summary>The only test of EngineLight: its light session, opened from the first caller's store, is shared by the process.</summary>
    <Fact>
    Public Sub EngineLight_SendsEachTestCaseToOneLightSession()
        Dim store As New TestStore
        Dim light As New EngineLight
        Dim testCase As Guid = store.TestCase("v=$P")
        Dim failing As Guid = store.TestCase("fail=boom")
        ' This list runs in threads with the failing case first, yet "second=1" is still expected
        ' in the log.
        Dim listGID As Guid = store.List(True, failing, store.TestCase("second=1"))
        Dim form As New EngineTests.ContextForm
        ' The heap carries the form that records commands, and each of the three failing runs
        ' below is expected to send it one CLOSEFORM.
        Dim heap As New Dictionary(Of String, Object) From {{"contextForm", form}}

        light.ExecuteSet(store.Session, store.SetOf(False, (testCase, 1, False, "a"), (testCase, 2, False, "b")), Nothing)
        Dim ex As Exception = Assert.Throws(Of ApplicationException)(Sub() light.ExecuteList(store.Session, listGID, heap))
        Assert.Throws(Of ApplicationException)(Sub() light.ExecuteSet(store.Session, store.SetOf(False, (failing, 1, False, "x")), heap))
        Assert.Throws(Of ApplicationException)(Sub() light.ExecuteList(store.Session, store.List(False, failing), heap))

        Assert.Equal({"v=a", "v=b", "second=1"}, store.Log)
        Assert.Equal("List (list) failed to run successfully.", ex.Message)
        ' The list's exception wraps the failing test case's exception.
        Assert.Equal("Test Case (case) failed to run successfully.", ex.InnerException.Message)
        Assert.Equal({"CLOSEFORM", "CLOSEFORM", "CLOSEFORM"}, form.Commands)
    End Sub

End Class
