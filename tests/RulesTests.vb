''' <summary>
''' The rules that the jobs rest on.
''' </summary>
Public Class RulesTests

    <Fact>
    Sub Val2DacAndDac2ValFollowTheirExamples()
        OnUi(Sub()
                 Dim hid As New tmHIDLD.tmHIDLD(False)
                 Assert.Equal(New Byte() {&H8, &H0}, hid.Val2Dac(0, 100, 200))
                 Assert.Equal(100.02F, hid.Dac2Val(0, {&H8, &H0}, 200), 2)
             End Sub)
    End Sub

End Class
