''' <summary>
''' Runs a stored definition: dotnet run --project example -- &lt;dataFolder&gt; &lt;testcase|set|list&gt; &lt;GID&gt; [engine|service|light]
''' </summary>
Module Program

    ''' <summary>
    ''' Returns the process exit code: 2 when fewer than three arguments are given, 1 when the run
    ''' throws and 0 when it completes.
    ''' </summary>
    Function Main(args() As String) As Integer
        If args.Length < 3 Then
            Console.WriteLine("usage: <dataFolder> <testcase|set|list> <GID> [engine|service|light]")
            Return 2
        End If
        Dim session As New ESProxySession
        ' The data folder becomes DatabaseID, which XmlStore.Read uses as the root folder of the
        ' stored XML files.
        session.SessionCtx.DatabaseID = args(0)
        ' Guid.Parse sits outside the Try, so a malformed GID throws out of Main instead of giving
        ' exit code 1.
        Dim gid As Guid = Guid.Parse(args(2))
        ' Any mode other than "service" or "light" selects the local engine, and so does a
        ' misspelled mode.
        Dim mode As String = If(args.Length > 3, args(3), "engine")

        Dim engine As Telroro.Tests.IEngine.Engine
        Select Case mode
            Case "service" : engine = New Telroro.Tests.Engine.EngineService
            Case "light" : engine = New Telroro.Tests.Engine.EngineLight
            Case Else
                Dim localEngine As New Telroro.Tests.Engine.Engine
                ' Only the local engine gets a PrintObserver, so the "service" and "light" modes
                ' print no per-message lines.
                localEngine.AttachObserver(New PrintObserver)
                engine = localEngine
        End Select

        Try
            Select Case args(1)
                Case "testcase" : engine.ExecuteTestCase(session, gid, Nothing, Nothing)
                Case "set" : engine.ExecuteSet(session, gid, Nothing)
                Case "list" : engine.ExecuteList(session, gid, Nothing)
                Case Else : Throw New ArgumentException("Unknown kind: " & args(1))
            End Select
            Console.WriteLine("Done.")
            Return 0
        Catch ex As Exception
            ' Prints the whole InnerException chain, outermost first, for example "List (list)
            ' failed to run successfully.", then "Test Case (case) failed to run successfully.",
            ' then the failing step's message.
            Dim current As Exception = ex
            While current IsNot Nothing
                Console.WriteLine(current.Message)
                current = current.InnerException
            End While
            Return 1
        End Try
    End Function

End Module

''' <summary>Prints each message's header and body.</summary>
Public Class PrintObserver
    Implements Observer.IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object))

    Public Sub UpdateObserver(m As IMessage(Of String, IDictionary(Of String, Object), Object)) Implements Observer.IObserver(Of IMessage(Of String, IDictionary(Of String, Object), Object)).UpdateObserver
        ' A body value that is an Exception is printed by its Message only; any other value goes
        ' through String.Format, so Nothing prints as empty text.
        Console.WriteLine("[{0}] {1}", m.GetHeader(),
                          String.Join(" ", m.GetBody().Select(Function(kv) String.Format("{0}={1}", kv.Key, If(TypeOf kv.Value Is Exception, CType(kv.Value, Exception).Message, kv.Value)))))
    End Sub
End Class

''' <summary>An action that prints each param it is given as name=value.</summary>
Public Class PrintParams
    Implements ICommand

    Private ReadOnly params As ICollection(Of Param)

    ''' <summary>
    ''' Only params is kept; the session and the heap are accepted and ignored.
    ''' </summary>
    Public Sub New(session As ESSession, heap As IDictionary(Of String, Object), params As ICollection(Of Param))
        Me.params = params
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        For Each p As Param In params
            Console.WriteLine("  {0}={1}", p.ParamName, p.ParamValue)
        Next
    End Sub
End Class

''' <summary>An action that throws with the text of its "message" param.</summary>
Public Class Fail
    Implements ICommand

    Private ReadOnly params As ICollection(Of Param)

    Public Sub New(session As ESSession, heap As IDictionary(Of String, Object), params As ICollection(Of Param))
        Me.params = params
    End Sub

    Public Sub Execute() Implements ICommand.Execute
        ' The name match is case-sensitive, and when there is no "message" param, First throws
        ' InvalidOperationException instead of the ApplicationException.
        Throw New ApplicationException(params.First(Function(p) p.ParamName = "message").ParamValue)
    End Sub
End Class
