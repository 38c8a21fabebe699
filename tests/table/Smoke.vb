Imports Xunit
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Public Class SmokeTests
    <Fact> Public Sub Runs()
        Dim f As New Form()
        Assert.NotNull(f)
    End Sub
End Class
