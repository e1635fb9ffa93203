''' <summary>A store in a new temp folder, written through the BE DataSets, and the session that reads it.</summary>
Friend Class TestStore
    Public ReadOnly Session As New ESProxySession

    Public Sub New()
        Session.SessionCtx.DatabaseID = Path.Combine(Path.GetTempPath(), "engine-tests-" & Guid.NewGuid().ToString())
    End Sub

    ''' <summary>What the RecordAction steps run with this store's session did, in order.</summary>
    Public ReadOnly Property Log As ConcurrentQueue(Of String)
        Get
            Return RecordAction.LogOf(Session)
        End Get
    End Property

    Public Sub Save(data As DataSet, gid As Guid)
        Dim folder As String = Path.Combine(Session.SessionCtx.DatabaseID, data.DataSetName)
        Directory.CreateDirectory(folder)
        data.WriteXml(Path.Combine(folder, gid.ToString() & ".xml"))
    End Sub

    Public Function Action(executionClass As String) As Guid
        Dim data As New BE.Actions
        Dim gid As Guid = Guid.NewGuid()
        data._Actions.Rows.Add(gid, "action", If(executionClass, CObj(DBNull.Value)))
        Save(data, gid)
        Return gid
    End Function

    ''' <summary>Stores a test case whose steps each run a RecordAction with the given Params, SeqNum in order.</summary>
    Public Function TestCase(ParamArray params() As String) As Guid
        Dim data As New BE.TestCases
        Dim gid As Guid = Guid.NewGuid()
        data._TestCases.Rows.Add(gid, "case")
        For i As Integer = 0 To params.Length - 1
            AddStep(data, gid, Nothing, i + 1, params(i))
        Next
        Save(data, gid)
        Return gid
    End Function

    ''' <summary>Stores a list named "list" of these test cases, SeqNum in order.</summary>
    Public Function List(executeInThreads As Boolean, ParamArray testCases() As Guid) As Guid
        Dim data As New BE.Lists
        Dim gid As Guid = Guid.NewGuid()
        data._Lists.Rows.Add(gid, "list", executeInThreads)
        For i As Integer = 0 To testCases.Length - 1
            data.ListItems.Rows.Add(Guid.NewGuid(), gid, testCases(i), i + 1, False)
        Next
        Save(data, gid)
        Return gid
    End Function

    ''' <summary>Stores a set named "set" of test cases, given as (test case, SeqNum, inactive, value of $P).</summary>
    Public Function SetOf(executeInThreads As Boolean, ParamArray rows() As (TestCase As Guid, SeqNum As Integer, Inactive As Boolean, P As String)) As Guid
        Dim data As New BE.Sets
        Dim gid As Guid = Guid.NewGuid()
        data._Sets.Rows.Add(gid, "set", executeInThreads)
        For Each row In rows
            Dim rowGID As Guid = Guid.NewGuid()
            data.TestCases.Rows.Add(rowGID, gid, row.TestCase, row.SeqNum, row.Inactive)
            data.ParamValues.Rows.Add(rowGID, "$p", row.P)
        Next
        Save(data, gid)
        Return gid
    End Function

    Public Function AddStep(data As BE.TestCases, testCaseGID As Guid, parentGID As Object, seqNum As Integer, params As String,
                            Optional inactive As Boolean = False, Optional expectedException As Boolean = False) As Guid
        Dim gid As Guid = Guid.NewGuid()
        data.Actions.Rows.Add(gid, testCaseGID, If(parentGID, DBNull.Value), Action(GetType(RecordAction).AssemblyQualifiedName),
                              seqNum, Nothing, params, inactive, expectedException)
        Return gid
    End Function
End Class

''' <summary>A stored action: logs its params as name=value joined by "," under its session's store; a param "fail" throws with its value.</summary>
Public Class RecordAction
    Implements ICommand

    Private Shared ReadOnly logs As New ConcurrentDictionary(Of String, ConcurrentQueue(Of String))
    Private ReadOnly session As ESSession
    Private ReadOnly params As ICollection(Of Param)

    Public Sub New(session As ESSession, heap As IDictionary(Of String, Object), params As ICollection(Of Param))
        Me.session = session
        Me.params = params
    End Sub

    ''' <summary>The log of the runs whose session reads this store (its DatabaseID).</summary>
    Friend Shared Function LogOf(session As ESSession) As ConcurrentQueue(Of String)
        Return logs.GetOrAdd(session.SessionCtx.DatabaseID, Function(k) New ConcurrentQueue(Of String))
    End Function

    Public Sub Execute() Implements ICommand.Execute
        For Each p As Param In params
            If p.ParamName = "fail" Then Throw New InvalidOperationException(p.ParamValue)
        Next
        LogOf(session).Enqueue(String.Join(",", params.Select(Function(p) p.ParamName & "=" & p.ParamValue)))
    End Sub
End Class

''' <summary>Records the headers of the messages it is sent and can answer them.</summary>
Friend Class Recorder
    Implements Observer.IObserver(Of IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object))

    Public ReadOnly Headers As New List(Of String)
    Public OnMessage As Action(Of String)

    Public Sub UpdateObserver(m As IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)) Implements Observer.IObserver(Of IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)).UpdateObserver
        Headers.Add(m.GetHeader())
        If OnMessage IsNot Nothing Then OnMessage(m.GetHeader())
    End Sub
End Class

''' <summary>A control message with a header only.</summary>
Friend Class ControlMessage
    Implements IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object)

    Private ReadOnly header As String

    Public Sub New(header As String)
        Me.header = header
    End Sub

    Public Function GetHeader() As String Implements IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object).GetHeader
        Return header
    End Function

    Public Function GetBody() As IDictionary(Of String, Object) Implements IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object).GetBody
        Return Nothing
    End Function

    Public Function GetAttacments() As Object Implements IntegrationPatterns.MessagingSystems.IMessage(Of String, IDictionary(Of String, Object), Object).GetAttacments
        Return Nothing
    End Function
End Class
