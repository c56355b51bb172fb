Public Class FindTests

    <Fact>
    Sub CheckUSBKeepsTheBoardsInCardOrder()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#find1#a card=2", "\\?\hid#find1#mouse other", "\\?\hid#find1#b card=1")
                 Assert.Equal(2, hid.DevCount)
                 Assert.Equal("\\?\hid#find1#b", hid.DevicePath(0))
                 Assert.Equal(1, hid.CardNo(0))
                 Assert.Equal(2, hid.CardNo(1))
             End Sub)
    End Sub

End Class
