Imports System.ComponentModel

Public Class InputTests

    Private Shared Function Inp(schema As CInputSchema) As TestInput
        Dim i As New TestInput
        i.Schema = schema
        Return i
    End Function

    <Fact> Public Sub FormInputsTakeValuesAndRejectBadOnes()
        Dim txt = Inp(MSCM.String(5).KeyIs("name"))
        Dim num = Inp(MSCM.Number(6, 2, False, False, True).KeyIs("price").MaxValueIs(5000D))
        Dim dt = Inp(MSCM.Date().KeyIs("day"))
        Using f = TestForm.Open(txt, num, dt)
            Assert.True(f.IsLoaded)
            Assert.IsType(Of _innerText)(txt.InnerControl)
            txt.Value = "abcdefg"
            Assert.Equal("abcde", txt.Value)
            num.Value = 1234.5D
            Assert.Equal(1234.5D, CDec(num.Value))
            Assert.Equal("1,234.50", num.GetText)
            num.Value = 9999D
            Assert.Null(num.Value)
            dt.Value = #2024/02/29#
            Assert.Equal(#2024/02/29#, CDate(dt.Value))
            Assert.Equal("2024/02/29", dt.GetText)
        End Using
    End Sub

End Class
