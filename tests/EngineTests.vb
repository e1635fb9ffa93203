Public Class EngineTests

    <Fact>
    Public Sub ExecuteTestCase_RunsStepsInSeqNumOrderWithTheirParams()
        Dim store As New TestStore
        Dim data As New BE.TestCases
        Dim gid As Guid = Guid.NewGuid()
        data._TestCases.Rows.Add(gid, "case")
        store.AddStep(data, gid, Nothing, 2, "b=""2""")
        store.AddStep(data, gid, Nothing, 1, "a=1;c=x")
        store.Save(data, gid)

        Dim engine As New Engine
        engine.ExecuteTestCase(store.Session, gid, Nothing, Nothing)

        Assert.Equal({"a=1,c=x", "b=2"}, store.Log)
    End Sub

End Class
