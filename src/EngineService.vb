' Implements the same engine interface by handing each call to the session as a named task rather
' than running it in process. Each method packs its arguments into ESTaskInArgs under fixed keys,
' together with a "__CLASS__" entry naming the handling class.
Imports Telroro.Framework.Platform

Public Class EngineService
    Implements IEngine.Engine

    Public Sub ExecuteSet(ByVal session As ESSession, ByVal setGID As Guid, ByVal heap As IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteSet
        ' The session passed in must implement IESTask, otherwise the CType below throws
        ' InvalidCastException.
        Dim inArgs As New ESTaskInArgs("ExecuteSet", -1)

        With inArgs.CustomInArgs
            .Item("__CLASS__") = "Telroro.Tests.Engine.EngineBC,GarraRio"
            .Item("setGID") = setGID
            .Item("heap") = heap
        End With

        CType(session, IESTask).Run(inArgs)
    End Sub

    Public Sub ExecuteTestCase(ByVal session As ESSession, ByVal testCaseGID As Guid, ByVal heap As IDictionary(Of String, Object),
                               paramValues As IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteTestCase
        Dim inArgs As New ESTaskInArgs("ExecuteTestCase", -1)

        With inArgs.CustomInArgs
            .Item("__CLASS__") = "Telroro.Tests.Engine.EngineBC,GarraRio"
            .Item("testCaseGID") = testCaseGID
            .Item("heap") = heap
            ' Only test case calls forward parameter values; ExecuteSet and ExecuteList send just
            ' the GID and the heap.
            .Item("paramValues") = paramValues
        End With

        CType(session, IESTask).Run(inArgs)
    End Sub

    Public Sub ExecuteList(ByVal session As ESSession, ByVal listGID As Guid, ByVal heap As IDictionary(Of String, Object)) Implements IEngine.Engine.ExecuteList
        Dim inArgs As New ESTaskInArgs("ExecuteList", -1)

        With inArgs.CustomInArgs
            .Item("__CLASS__") = "Telroro.Tests.Engine.EngineBC,GarraRio"
            .Item("listGID") = listGID
            .Item("heap") = heap
        End With

        CType(session, IESTask).Run(inArgs)
    End Sub

End Class
