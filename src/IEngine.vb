Namespace Global.Telroro.Tests.IEngine

    ''' <summary>Runs stored test cases, sets and lists.</summary>
    Public Interface Engine
        ''' <summary>
        ''' Callers may pass Nothing for the heap, as Program does. The tests share one dictionary
        ''' with the steps, under keys such as "contextForm" and "expectedException".
        ''' </summary>
        Sub ExecuteSet(session As Telroro.Framework.Platform.ESSession, setGID As Guid, heap As IDictionary(Of String, Object))
        ''' <summary>
        ''' paramValues supplies the values for $ references in step params; the tests map "$P" to
        ''' "val".
        ''' </summary>
        Sub ExecuteTestCase(session As Telroro.Framework.Platform.ESSession, testCaseGID As Guid, heap As IDictionary(Of String, Object), paramValues As IDictionary(Of String, Object))
        Sub ExecuteList(session As Telroro.Framework.Platform.ESSession, listGID As Guid, heap As IDictionary(Of String, Object))
    End Interface

End Namespace

Namespace Global.Telroro.Tests.IEngine.Exceptions

    ''' <summary>
    ''' The tests require this exception to leave ExecuteList as is, without being wrapped in a list
    ''' failure.
    ''' </summary>
    Public Class TestCaseExecutionStoppedException
        Inherits ApplicationException

        Public ReadOnly Property TestCaseGID As Guid

        Public Sub New(message As String, testCaseGID As Guid)
            MyBase.New(message)
            Me.TestCaseGID = testCaseGID
        End Sub
    End Class

    ''' <summary>
    ''' The tests expect the message "Expected exception from step (1) was not thrown." as the inner
    ''' exception of the test case failure.
    ''' </summary>
    Public Class TestCaseExpectedExceptionWasNotThrownException
        Inherits ApplicationException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
