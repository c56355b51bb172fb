''' <summary>
''' The rules that the jobs rest on: the order of the device table, the hardware bits and the
''' scalings they select, the paired mode bits.
''' </summary>
Public Class RulesTests

    <Fact>
    Sub CheckUSBOrdersByCardNumberAfterTheSerialBytes()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#order#a card=3 bd=50", "\\?\hid#order#b card=1 bd=200", "\\?\hid#order#c card=2 bd=50")
                 ' After Open the indices follow card number: 0 is b, 1 is c and 2 is a. Byte 2 of
                 ' a and byte 3 of b change, and b's hardware bytes become 0 and 2.
                 hid.SetEEPROM(2, 2, 1, {1}, False)
                 hid.SetEEPROM(0, 3, 1, {200}, False)
                 hid.SetEEPROM(0, 44, 1, {0}, False)
                 hid.SetEEPROM(0, 49, 1, {2}, False)
                 hid.CheckUSB()
                 ' a now reads 103 (card 3 plus 100, as card 7 read 107 in IdentifyABoard) and
                 ' sits between c and b. b is last even though its card number is 1.
                 Assert.Equal({2, 103, 1}, {hid.CardNo(0), hid.CardNo(1), hid.CardNo(2)})
                 Assert.Equal("\\?\hid#order#b", hid.DevicePath(2))
                 ' All three read 25 even though b's raw bd is 200 and the others' is 50, because
                 ' b's hardware bytes select another decoding.
                 Assert.Equal({25.0F, 25.0F, 25.0F}, {hid.GetBdTemp(0), hid.GetBdTemp(1), hid.GetBdTemp(2)})
             End Sub)
    End Sub

    <Fact>
    Sub GetMaxTempNeedsBothTemperatureBitsForD70()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#maxtemp#a card=1")
                 ' The five pairs give d40, d60, d70, d40 and d60. d70 needs both bit 0 of
                 ' hardInfo and 0x10 of hardInfo2, and adding bit 7 of hardInfo2 (0x90) drops it
                 ' back to d60.
                 Dim hardInfo() As Byte = {0, 1, 1, 0, 1}, hardInfo2() As Byte = {0, 0, &H10, &H10, &H90}
                 Dim results As New List(Of tmHIDLD.MaxTemp)
                 For i As Integer = 0 To 4
                     SetHard(hid, hardInfo(i), hardInfo2(i))
                     results.Add(hid.GetMaxTemp(0))
                 Next
                 Assert.Equal({tmHIDLD.MaxTemp.d40, tmHIDLD.MaxTemp.d60, tmHIDLD.MaxTemp.d70, tmHIDLD.MaxTemp.d40, tmHIDLD.MaxTemp.d60}, results.ToArray())
             End Sub)
    End Sub

    <Fact>
    Sub TemperatureScalesWithTheBoardsRange()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#scale#a card=1 ld=512")
                 ' The same raw ld=512 reads 30.03, 35.03 and 25.02 under the three hardware
                 ' settings below.
                 SetHard(hid, 1, 0)
                 Assert.Equal(30.0F, hid.SetTemp(0, 45))
                 Assert.Equal(45.0F, hid.GetTemp(0), 2)
                 Assert.Equal(30.03F, hid.GetLdTemp(0), 2)
                 ' Under this range, a request of 90 returns 40.
                 Assert.Equal(40.0F, hid.SetTemp(0, 90))
                 SetHard(hid, 1, &H10)
                 Assert.Equal(40.0F, hid.SetTemp(0, 70))
                 Assert.Equal(70.0F, hid.GetTemp(0), 2)
                 Assert.Equal(35.03F, hid.GetLdTemp(0), 2)
                 SetHard(hid, &H20, 0)
                 ' With hardInfo 0x20, a request of 40 returns 39.0625, while GetTemp still gives
                 ' 40.
                 Assert.Equal(39.0625F, hid.SetTemp(0, 40))
                 Assert.Equal(40.0F, hid.GetTemp(0), 2)
                 Assert.Equal(25.02F, hid.GetLdTemp(0), 2)
             End Sub)
    End Sub

    <Fact>
    Sub SetTempModeSetsAndClearsBitZero()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#tempmode#a card=1")
                 Assert.Equal(0, hid.GetTempMode(0))
                 Assert.Equal(1, hid.SetTempMode(0, False))
                 Assert.Equal(2, hid.SetTempMode(0, True))
                 Assert.Equal(1, hid.SetTempMode(0, False))
                 ' From blank 0xFF, the final 0x7E has bits 0 and 7 cleared.
                 Assert.Equal(&H7E, hid.HardInfo(0))
             End Sub)
    End Sub

    <Fact>
    Sub GetBdTempDecodesItsThreeForms()
        OnUi(Sub()
                 Dim hid = Open()
                 Dim read = Function(bd As Integer, hardInfo As Byte, hardInfo2 As Byte) As Single
                                Boards("\\?\hid#bdtemp#a card=1 bd=" & bd)
                                hid.CheckUSB()
                                SetHard(hid, hardInfo, hardInfo2)
                                Return hid.GetBdTemp(0)
                            End Function
                 Assert.Equal(25.0F, read(50, &H40, 2))
                 Assert.Equal(-6.0F, read(500, &H40, 2))
                 Assert.Equal(-31.0F, read(1800, 0, 2))
                 ' With hardInfo2 at 0 the raw value reads as a signed byte: 0x19 is 25 and 0xFF
                 ' is −1.
                 Assert.Equal(25.0F, read(&H19, 0, 0))
                 Assert.Equal(-1.0F, read(&HFF, 0, 0))
             End Sub)
    End Sub

    <Fact>
    Sub CurrentSettersScaleAndClamp()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#clamp#a card=1")
                 SetHard(hid, 0, 0)
                 ' Setters above range clamp at the coefficient: 600 becomes 500, 250 becomes 200
                 ' and 400 becomes 300.
                 hid.SetBias(0, 600)
                 hid.SetLDCurrent(0, 250)
                 hid.SetDCCurrent(0, 400)
                 Assert.Equal({500.0F, 200.0F, 300.0F}, {hid.GetBias(0), hid.GetLDCurrent(0), hid.GetDCCurrent(0)})
                 SetHard(hid, 0, 4)
                 ' Bit 2 of hardInfo2 (4) lowers the bias ceiling, so 300 comes back as 200.
                 hid.SetBiasAdj(0, 300)
                 Assert.Equal(200.0F, hid.GetBias(0))
                 SetHard(hid, &H20, 4)
                 hid.SetBias(0, 200)
                 hid.SetLDCurrent(0, 100)
                 hid.SetDCCurrent(0, 400)
                 ' An LD current of 100 again reads 100.02 because of the 4095 rounding.
                 Assert.Equal({200.0F, 100.02F, 300.0F}, {hid.GetBias(0), hid.GetLDCurrent(0), hid.GetDCCurrent(0)}.Select(Function(v) CSng(Math.Round(v, 2))))
             End Sub)
    End Sub

    <Fact>
    Sub ModeBitsArePairedAndIsDFBDRVLeavesThemAsFound()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#pairs#a card=1")
                 Assert.True(hid.OCBTOnOff(0, True))
                 Assert.True(hid.GetOCBTOnOff(0))
                 hid.HeaterControl(0) = &H15
                 ' Writing 0x15 also reads back 0x47.
                 Assert.Equal(&H47, hid.HeaterControl(0))
                 Assert.True(hid.IsDFBDRV(0))
                 Assert.Equal(&H47, hid.HeaterControl(0))
                 Assert.False(hid.AutoAdjustmentMode(0, False))
                 Assert.True(hid.IsDFBDRV(0))
                 ' IsDFBDRV stays True and leaves the byte alone. Turning auto adjustment off
                 ' clears 0x04, so 0x47 becomes 0x43.
                 Assert.Equal(&H43, hid.HeaterControl(0))
                 Assert.False(hid.IsDFBDRV(5))
             End Sub)
    End Sub

    <Fact>
    Sub NoLongShortBoardsReportTwoAndNoPulseWidth()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#nolong#a card=1")
                 ' Bit 1 of hardInfo (2) makes LongShort read 2 and the pulse width read 0.
                 SetHard(hid, 2, 0)
                 hid.PulseWidth(0, 1, 300)
                 Assert.Equal(2, hid.LongShort(0))
                 Assert.Equal(0, hid.GetPulseWidth(0))
                 ' With the bit cleared, the 300 written earlier comes back, so the write still
                 ' took effect.
                 SetHard(hid, 0, 0)
                 Assert.Equal(1, hid.LongShort(0))
                 Assert.Equal(300, hid.GetPulseWidth(0))
             End Sub)
    End Sub

End Class
