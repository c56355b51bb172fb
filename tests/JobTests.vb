''' <summary>
''' One test a job of ../shared/JOBS.md, through the library as its callers use it. Each board path
''' is new to the stand-in, so its EEPROM starts blank (0xFF).
''' </summary>
Public Class JobTests

    <Fact>
    Sub OpenTheLibrary()
        OnUi(Sub()
                 Boards("\\?\hid#open#a card=1")
                 ' Counting open forms before and after shows that New(True) adds one form and
                 ' New(False) adds none.
                 Dim forms As Integer = Application.OpenForms.Count
                 Dim withWindow As New tmHIDLD.tmHIDLD(True)
                 ' The form that New(True) creates exists but stays hidden.
                 Assert.False(Application.OpenForms.OfType(Of tmHIDLD.Form1).Last().Visible)
                 Dim without As New tmHIDLD.tmHIDLD(False)
                 Assert.Equal(forms + 1, Application.OpenForms.Count)
                 ' CheckUSB on one instance fills the table that the other reads, because the
                 ' table lives in module mHID.
                 without.CheckUSB()
                 Assert.Equal(1, withWindow.DevCount)
                 ' Coexistence starts True. FindTheBoards turns it off and puts it back in
                 ' Finally, since the setting is shared.
                 Assert.True(withWindow.Coexistence)
             End Sub)
    End Sub

    <Fact>
    Sub FindTheBoards()
        OnUi(Sub()
                 ' The middle line has no card field, and with MaxUnit 20 the table still ends
                 ' with two boards.
                 Dim hid = Open("\\?\HID#find#a card=2", "\\?\hid#find#m other", "\\?\hid#find#b card=1")
                 Try
                     Assert.Equal(2, hid.DevCount)
                     ' The table is ordered by card number, b (card 1) before a (card 2). The "
                     ' card=" field is dropped and each path keeps its own case.
                     Assert.Equal({"\\?\hid#find#b", "\\?\HID#find#a"}, {hid.DevicePath(0), hid.DevicePath(1)})
                     Assert.Equal(1, hid.ProductNo(0))
                     ' On a blank EEPROM the first hardware byte reads 0xFF.
                     Assert.Equal(&HFF, hid.HardInfoB(0))
                     Assert.Equal(7, hid.HardInfo2B(0))
                     Assert.NotNull(hid.ReadHandle(0))
                     Assert.NotNull(hid.WriteHandle(0))
                     ' Updates reports a change once; a second read gives False until the table
                     ' changes again.
                     Assert.True(hid.Updates)
                     Assert.False(hid.Updates)
                     ' Contents holds the enumeration log, including the path that was left out
                     ' and the count line, and reading it empties it.
                     Dim log As String = hid.Contents
                     Assert.Contains("\\?\hid#find#m", log)
                     Assert.Contains("count = 2", log)
                     Assert.Equal("", hid.Contents)
                     ' With MaxUnit 1 all three paths match, one is kept and the other two are
                     ' counted in DevCountOver.
                     hid.MaxUnit = 1
                     hid.CheckUSB()
                     Assert.Equal({1, 2}, {hid.DevCount, hid.DevCountOver})
                     hid.MaxUnit = 20

                     ' With Coexistence off, the mixed-case id "hid#FIND" still matches all three
                     ' paths, because tmGetUSBDevicePath lowers both sides. The third entry reads
                     ' card 0.
                     hid.Coexistence = False
                     hid.DeviceId = "hid#FIND"
                     hid.CheckUSB()
                     Assert.Equal({1, 2, 0}, {hid.CardNo(0), hid.CardNo(1), hid.CardNo(2)})
                     ' Three matches and a limit of 2 keep two entries and count one over; UseUnit
                     ' keeps its value of 2.
                     hid.MaxUnit = 2
                     hid.UseUnit = 2
                     hid.CheckUSB()
                     Assert.Equal(2, hid.DevCount)
                     Assert.Equal(1, hid.DevCountOver)
                     Assert.Equal(2, hid.UseUnit)
                     Assert.True(hid.Updates)

                     ' When no path matches, DevCount drops to 0 and Updates stays False.
                     hid.DeviceId = "no such device"
                     hid.CheckUSB()
                     Assert.Equal(0, hid.DevCount)
                     Assert.False(hid.Updates)
                 Finally
                     hid.DeviceId = ""
                     hid.MaxUnit = 20
                     hid.Coexistence = True
                 End Try
             End Sub)
    End Sub

    <Fact>
    Sub HearOfDeviceChanges()
        ' The counters live outside OnUi because the waits below run on the test thread while the
        ' UI thread keeps pumping messages.
        Dim hid As tmHIDLD.tmHIDLD = Nothing
        Dim events As Integer = 0
        Dim arrived As New ManualResetEvent(False)
        OnUi(Sub()
                 Boards()
                 hid = New tmHIDLD.tmHIDLD(True)
                 AddHandler hid.tmDEVICECHANGE, Sub()
                                                    ' Interlocked is used because the handler runs on
                                                    ' the UI thread while the test thread reads the
                                                    ' count.
                                                    Interlocked.Increment(events)
                                                    arrived.Set()
                                                End Sub
                 Dim form = Application.OpenForms.OfType(Of tmHIDLD.Form1).Last()
                 For i As Integer = 1 To 2
                     ' Two messages with the code 0x219 that Form1 checks, and wParam 7, go
                     ' straight to the form's window procedure.
                     form.WindowTarget.OnMessage(Message.Create(form.Handle, &H219, New IntPtr(7), IntPtr.Zero))
                 Next
             End Sub)
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Assert.True(arrived.WaitOne(5000))
        ' The event arrives no sooner than 0.7 s after the messages and within 3 s.
        Assert.InRange(clock.ElapsedMilliseconds, 700, 3000)
        Thread.Sleep(1500)
        ' After a further 1.5 s there is still only one event, so the two messages produced a
        ' single event.
        Assert.Equal(1, events)
        ' RaiseDEVICECHANGE raises at once: the count is 2 as soon as OnUi returns, with no delay.
        OnUi(Sub() hid.RaiseDEVICECHANGE())
        Assert.Equal(2, events)
    End Sub

    <Fact>
    Sub IdentifyABoard()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#ident#a card=7 fw=0x104F osc=1 mcp=0x61 osccheck=0x10")
                 Assert.Equal(7, hid.GetCardNumber(0))
                 ' getFirmVersion writes fw 0x104F as two lowercase hex bytes, "10 4f", while
                 ' FirmwareVerion returns the number itself.
                 Assert.Equal("10 4f", hid.getFirmVersion(0))
                 Assert.Equal(&H104FUS, hid.FirmwareVerion(0))
                 ' This is the same value as stVersion in mHID.
                 Assert.Equal(GetType(tmHIDLD.tmHIDLD).Assembly.GetName().Version.ToString(), hid.getVersion())
                 Assert.True(hid.OSC_NAME_READ(0))
                 Assert.Equal("Si5351", hid.OSC_NAME)
                 Assert.Equal(&H61, hid.MCP4728_I2C_Adress)
                 hid.ImHere(0, 3)
                 ' The SerialNumber setter asks in a modal box. OK writes the bytes; Cancel leaves
                 ' the first write in place.
                 Using Answer(DialogResult.OK)
                     hid.SerialNumber(0) = {1, 2, 3, 4, 5, 6, 7, 8}
                 End Using
                 Using Answer(DialogResult.Cancel)
                     hid.SerialNumber(0) = {9, 9, 9, 9, 9, 9, 9, 9}
                 End Using
                 Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, hid.SerialNumber(0).Take(8))
                 hid.CheckUSB()
                 ' After the serial bytes change and CheckUSB runs, CardNo reads 107 while
                 ' GetCardNumber still gives 7, so CardNo is not the card number alone.
                 Assert.Equal(107, hid.CardNo(0))
                 Assert.Equal(7, hid.GetCardNumber(0))

                 ' Index 5 has no board; the calls return 0, "" and False instead of throwing.
                 Assert.Equal(0, hid.GetCardNumber(5))
                 Assert.Equal("", hid.getFirmVersion(5))
                 Assert.False(hid.OSC_NAME_READ(5))
             End Sub)
    End Sub

    <Fact>
    Sub ReadAndWriteTheEEPROM()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#eeprom#a card=1")
                 Assert.True(hid.SetEEPROM(0, 10, 3, {1, 2, 3}, False))
                 ' Bytes 10 to 12 hold the data, and byte 13 is still blank, 0xFF.
                 Assert.Equal(New Byte() {1, 2, 3, &HFF}, hid.GetEEPROM(0, 10, 4).Take(4))
                 ' Bytes 10 and 11 are joined high byte first: 1 × 256 + 2 = 258.
                 Assert.Equal(258S, hid.GetEEP_Short(0, 10))
                 Assert.True(hid.Set31Data(0, 10, 2, {7, 8}))
                 Assert.Equal(New Byte() {7, 8}, hid.Get30Data(0, 10, 2).Take(2))
                 ' Set31Data and Get30Data round-trip at address 10, yet EEPROM byte 10 still
                 ' reads 1, so they reach a separate store.
                 Assert.Equal(1, hid.GetEEPROM(0, 10, 1)(0))

                 ' The HardInfo setter writes EEPROM byte 44 and reads back at once. fHardInfo
                 ' still answers from the blank 0xFF until CheckUSB reloads the table:
                 ' hdInvalid_Valid is True before it and False after.
                 hid.HardInfo(0) = 1
                 Assert.Equal(1, hid.HardInfo(0))
                 Assert.True(hid.fHardInfo(0, hid.hdInvalid_Valid))
                 hid.CheckUSB()
                 Assert.True(hid.fHardInfo(0, hid.hdTemp60_40))
                 Assert.False(hid.fHardInfo(0, hid.hdInvalid_Valid))
                 Assert.True(hid.fHardInfo2(0, hid.hdBdTemp9or11))
                 Assert.False(hid.fHardInfo2(0, hid.hdTemp70_60))
                 ' fHardInfo3, by contrast, follows a write to EEP_HardInfo3 without a CheckUSB.
                 Assert.True(hid.fHardInfo3(0, hid.hdAnalogModulation))
                 hid.SetEEPROM(0, hid.EEP_HardInfo3, 1, {0}, False)
                 Assert.False(hid.fHardInfo3(0, hid.hdAnalogModulation))

                 ' A length of 3 with only one data byte is refused.
                 Assert.False(hid.SetEEPROM(0, 10, 3, {9}, False))
                 Using Answer(DialogResult.Cancel)
                     ' When confirmation is asked and answered Cancel, SetEEPROM returns False and
                     ' byte 10 keeps its 1.
                     Assert.False(hid.SetEEPROM(0, 10, 1, {9}, True))
                 End Using
                 Assert.Equal(1, hid.GetEEPROM(0, 10, 1)(0))
             End Sub)
    End Sub

    <Fact>
    Sub SwitchLDAndTEC()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#switch#a card=1")
                 ' The state comes first and the board second; GetPD refreshes the shared LDOn and
                 ' TECOn.
                 hid.LDOnOFF(0, 0)
                 hid.TECOnOFF(1, 0)
                 hid.GetPD(0)
                 Assert.False(hid.LDOn)
                 Assert.True(hid.TECOn)
                 hid.LDOnOFF(1, 0)
                 hid.TECOnOFF(0, 0)
                 hid.GetPD(0)
                 Assert.True(hid.LDOn)
                 Assert.False(hid.TECOn)
                 hid.SetEEPROM(0, 0, 1, {&H10}, False)
                 ' ConfigReset puts the board into its stored start-up state; with byte 0 at 0x10,
                 ' that is LD off and TEC on.
                 hid.ConfigReset(0)
                 hid.GetPD(0)
                 Assert.False(hid.LDOn)
                 Assert.True(hid.TECOn)
             End Sub)
    End Sub

    <Fact>
    Sub Monitor()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#monitor#a card=1 fw=0x104F pd=300 ld=600 bd=200 tec=600 vr=512 alarm=5 over=1 ocbt=1.25 amf=1")
                 ' The scaled figures below hold for these hardware bytes, 0 and 2.
                 SetHard(hid, 0, 2)
                 Assert.Equal(79.22F, hid.GetPD(0), 2)
                 Assert.Equal(79.22F, hid.PD_current, 2)
                 Assert.Equal(73.2F, hid.PD_current80, 2)
                 Assert.Equal(0F, hid.PD_current16)
                 Assert.Equal(300US, hid.PD_Raw_Value)
                 Assert.Equal(23.46F, hid.LD_Temp, 2)
                 Assert.Equal(25.0F, hid.BD_Temp)
                 Assert.Equal(2445.4F, hid.TEC_current, 1)
                 Assert.Equal(309.68F, hid.TEC_current80, 2)
                 Assert.Equal({500.0F, 200.0F, 300.0F}, {hid.Bias, hid.Pulse, hid.SOA_current})
                 Assert.Equal(0F, hid.PulseWidthB)
                 Assert.Equal(&HC, hid.IOInfo)
                 ' The raw vr of 0 to 1023 becomes a percentage: 512 × 100 / 1023 = 50.05. In
                 ' Limits, vr=1023 gives 100.
                 Assert.Equal(50.05F, hid.RV1Value, 2)
                 Assert.Equal(1.25F, hid.OCBT_COE)
                 Assert.True(hid.OverLightLimit)
                 Assert.True(hid.AnalogModulationFunction)
                 ' alarm=5 is binary 0101, so alarms 0 and 2 are set and alarms 1 and 3 are clear.
                 Assert.Equal({True, False, True, False}, {hid.GetAlarm0(0), hid.GetAlarm1(0), hid.GetAlarm2(0), hid.GetAlarm3(0)})

                 ' Index 5 returns 0, and the shared LD_Temp still holds board 0's 23.46 from the
                 ' earlier call.
                 Assert.Equal(0F, hid.GetPD(5))
                 Assert.Equal(23.46F, hid.LD_Temp, 2)
             End Sub)
    End Sub

    <Fact>
    Sub Temperature()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#temp#a card=1 ld=512 bd=200")
                 SetHard(hid, 0, 2)
                 Assert.Equal(tmHIDLD.MaxTemp.d40, hid.GetMaxTemp(0))
                 Assert.Equal(25.0F, hid.SetTemp(0, 25))
                 Assert.Equal(25.0F, hid.GetTemp(0), 2)
                 ' 50 is above the 40-degree range, so SetTemp returns the clamped 40.
                 Assert.Equal(40.0F, hid.SetTemp(0, 50))
                 ' Bytes 17 and 18 become 0x0800. The read of bytes 0 to 20 comes before the E
                 ' getter, the same order DriveCurrents keeps.
                 hid.SetEEPROM(0, 17, 2, {&H8, &H0}, False)
                 hid.GetEEPROM(0, 0, 21)
                 Assert.Equal(20.0F, hid.GetTempE(0), 2)
                 Assert.Equal(20.02F, hid.GetLdTemp(0), 2)
                 Assert.Equal(25.0F, hid.GetBdTemp(0))
                 Assert.Equal(1, hid.GetTempMode(0))
                 Assert.Equal(2, hid.SetTempMode(0, True))
                 Assert.Equal(2, hid.GetTempMode(0))

                 ' GetTempMode gives 100 for an index with no board.
                 Assert.Equal(100, hid.GetTempMode(5))
             End Sub)
    End Sub

    <Fact>
    Sub DriveCurrents()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#current#a card=1 tec=90")
                 SetHard(hid, 0, 0)
                 Assert.Equal({500.0F, 200.0F, 300.0F}, {hid.getCoeBias(0), hid.getCoePulse(0), hid.getCoeSOA(0)})
                 Assert.Equal({2.048F, 2.5F}, {hid.getDA(0), hid.getAD(0)})
                 ' The expected values fit a 12-bit code of value / coefficient × 4095, rounded,
                 ' and read back as code × coefficient / 4095. A bias of 100 of 500 is code 819,
                 ' which reads back exactly 100.
                 hid.SetBias(0, 100)
                 Assert.Equal(100.0F, hid.GetBias(0), 2)
                 hid.SetBiasAdj(0, 50)
                 ' 50 of 500 gives 409.5, which becomes 410, and 410 × 500 / 4095 = 50.06.
                 Assert.Equal(50.06F, hid.GetBias(0), 2)
                 hid.SetLDCurrent(0, 100)
                 ' 100 of 200 gives 2047.5, which becomes 2048 and reads 100.02; an adjustment of
                 ' 50 gives 1023.75, which becomes 1024 and reads 50.01.
                 Assert.Equal(100.02F, hid.GetLDCurrent(0), 2)
                 hid.SetLDCurrentAdj(0, 50)
                 Assert.Equal(50.01F, hid.GetLDCurrent(0), 2)
                 hid.SetDCCurrent(0, 150)
                 ' 150 of 300 becomes 2048 and reads 150.04; 30 becomes 410 and reads 30.04.
                 Assert.Equal(150.04F, hid.GetDCCurrent(0), 2)
                 hid.SetDCCurrentAdj(0, 30)
                 Assert.Equal(30.04F, hid.GetDCCurrent(0), 2)
                 Assert.Equal(500.04F, hid.GetTEC_current(0), 2)
                 ' Bytes 13 to 20 form big-endian pairs: 0x0800 at 13, 15 and 19, and 0 at 17.
                 ' Code 2048 reads as 2048 × 500 / 4095 = 250.06, × 200 gives 100.02 and × 300
                 ' gives 150.04.
                 hid.SetEEPROM(0, 13, 8, {&H8, &H0, &H8, &H0, &H0, &H0, &H8, &H0}, False)
                 hid.GetEEPROM(0, 0, 21)
                 Assert.Equal({250.06F, 100.02F, 150.04F}, {hid.GetBiasE(0), hid.GetLDCurrentE(0), hid.GetDCCurrentE(0)}.Select(Function(v) CSng(Math.Round(v, 2))))
                 ' 100 of 200 becomes code 2048, 0x0800, written high byte first.
                 Assert.Equal(New Byte() {&H8, &H0}, hid.Val2Dac(0, 100, 200))
                 Assert.Equal(100.02F, hid.Dac2Val(0, {&H8, &H0}, 200), 2)

                 Assert.Equal(0F, hid.GetBias(5))
             End Sub)
    End Sub

    <Fact>
    Sub PulseGenerators()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#pulse#a card=1")
                 SetHard(hid, 0, 0)
                 hid.SetPGOnOff(0, True, False, True)
                 ' The three switches come back as 5, bits 0 and 2.
                 Assert.Equal(5, hid.GetPGOnOff(0))
                 hid.SetPG2SingleShot(0)
                 ' Single shot leaves only bit 3 (8) and a PG2 repetition of 0.
                 Assert.Equal(8, hid.GetPGOnOff(0))
                 Assert.Equal(0UI, hid.GetPG2Repetition(0))
                 hid.SetPG1Repetition(0, 123456789)
                 hid.SetPG2Repetition(0, 1000)
                 ' Repetitions round-trip as full UInt32 values.
                 Assert.Equal(123456789UI, hid.GetPG1Repetition(0))
                 Assert.Equal(1000UI, hid.GetPG2Repetition(0))
                 hid.LongShort(0) = 0
                 ' 300 is 0x012C, so after a leading 0 come its low byte, 0x2C = 44, and its high
                 ' byte, 1.
                 Assert.Equal(New Byte() {0, 44, 1}, hid.PulseWidth(0, 1, 300))
                 Assert.Equal(300, hid.GetPulseWidth(0))
                 Assert.Equal(0, hid.LongShort(0))
                 hid.LongShort(0) = 5
                 ' LongShort set to 5 reads back as 1.
                 Assert.Equal(1, hid.LongShort(0))

                 Assert.Equal(0UI, hid.GetPG1Repetition(5))
                 ' For index 5, PulseWidth still returns three bytes, all zero.
                 Assert.Equal(New Byte() {0, 0, 0}, hid.PulseWidth(5, 1, 300))
             End Sub)
    End Sub

    <Fact>
    Sub StartUpSettings()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#startup#a card=1")
                 SetHard(hid, 0, 0)
                 hid.InitialPG1(0) = False
                 hid.InitialLDON(0) = False
                 hid.InitialTECON(0) = True
                 hid.InitialLongShort(0) = False
                 Assert.Equal({False, True, False, True, False},
                              {hid.InitialPG1(0), hid.InitialPG2(0), hid.InitialLDON(0), hid.InitialTECON(0), hid.InitialLongShort(0)})
                 ' From blank 0xFF, byte 4 becomes 0xFE, with only bit 0 cleared, for InitialPG1
                 ' False.
                 Assert.Equal(&HFE, hid.GetEEPROM(0, 4, 1)(0))
                 ' Byte 0 becomes 0xD7, with bits 3 and 5 cleared, matching the two other settings
                 ' turned off.
                 Assert.Equal(&HD7, hid.GetEEPROM(0, 0, 1)(0))
                 hid.ConfigReset(0)
                 hid.GetPD(0)
                 Assert.False(hid.LDOn)
                 Assert.True(hid.TECOn)
                 ' After ConfigReset only PG2 is on (2, bit 1), as InitialPG2 stayed True.
                 Assert.Equal(2, hid.GetPGOnOff(0))
                 Assert.Equal(0, hid.LongShort(0))
             End Sub)
    End Sub

    <Fact>
    Sub OperatingModes()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#modes#a card=1")
                 ' Each mode setter returns the state it leaves.
                 Assert.True(hid.HeaterMode(0, True))
                 Assert.True(hid.PowerDownMode(0, True))
                 Assert.True(hid.AutoAdjustmentMode(0, True))
                 Assert.True(hid.OCBTOnOff(0, True))
                 Assert.True(hid.GetOCBTOnOff(0))
                 ' With the four modes on, HeaterControl reads 0x47.
                 Assert.Equal(&H47, hid.HeaterControl(0))
                 hid.HeaterControl(0) = &H2A
                 ' Writing 0x2A reads back 0x40, so the byte is not kept as written.
                 Assert.Equal(&H40, hid.HeaterControl(0))
                 Assert.False(hid.OCBTOnOff(0, False))
                 Assert.False(hid.HeaterMode(0, False))
                 hid.OCBT_A(0) = 1.5F
                 hid.OCBT_B(0) = -0.25F
                 ' The OCBT coefficients keep their sign and fractions.
                 Assert.Equal({1.5F, -0.25F}, {hid.OCBT_A(0), hid.OCBT_B(0)})
                 Assert.False(hid.PWEEP_Protect(0))
                 SetHard(hid, 0, 8)
                 ' PWEEP_Protect is False on blank bytes, and True with hardware bytes 0 and 8.
                 Assert.True(hid.PWEEP_Protect(0))

                 Assert.False(hid.HeaterMode(5, True))
             End Sub)
    End Sub

    <Fact>
    Sub PowerLock()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#lock#a card=1")
                 Assert.False(hid.PowerLock(0))
                 hid.PowerLock(0) = True
                 Assert.True(hid.PowerLock(0))
                 hid.PowerLock(0) = False
                 Assert.False(hid.PowerLock(0))
                 hid.PowerLockSetup(0, 1.5F, -2.25F, 70000, 10, 2)
                 hid.PowerLockSetupRead(0)
                 Assert.Equal({1.5F, -2.25F}, {hid.PowerLockValA, hid.PowerLockValB})
                 ' The maximum temperature of 70000 comes back as 4464, which is 70000 − 65536, so
                 ' only 16 bits are kept.
                 Assert.Equal({4464, 10, 2}, {hid.PowerLockTempMax, hid.PowerLockTempMin, hid.PowerLockMode})
             End Sub)
    End Sub

    <Fact>
    Sub Limits()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#limits#a card=1 over=1 vr=1023")
                 SetHard(hid, 0, 0)
                 hid.SetOverLightLimit(0, 1234)
                 Assert.Equal(1234US, hid.GetOverLightLimit(0))
                 hid.GetPD(0)
                 Assert.True(hid.OverLightLimit)
                 ' over=1 makes GetPD report OverLightLimit until IgnoreOverLightLimit is called.
                 hid.IgnoreOverLightLimit(0)
                 hid.GetPD(0)
                 Assert.False(hid.OverLightLimit)
                 Assert.Equal(100.0F, hid.GetVR(0))

                 ' Both current-limit pairs are set to 0x0FFF, which is 4095.
                 hid.SetEEPROM(0, hid.EEP_CRLIMIT2H, 2, {&HF, &HFF}, False)
                 hid.SetEEPROM(0, hid.EEP_CRLIMITH, 2, {&HF, &HFF}, False)
                 hid.PulseWidth(0, 1, 100)
                 hid.SetBias(0, 100)
                 hid.SetLDCurrent(0, 100)
                 Assert.Equal(1, hid.LongShort(0))
                 ' The bias limit on repetition depends on LongShort: about 2.4997 × 10^8 at 1 and
                 ' 3.999 × 10^8 at 0.
                 Assert.Equal(2.4997, hid.GetBiasLimitRepetition(0) / 100000000.0, 4)
                 hid.LongShort(0) = 0
                 Assert.Equal(3.999, hid.GetBiasLimitRepetition(0) / 100000000.0, 4)

                 Assert.Equal(0US, hid.GetOverLightLimit(5))
             End Sub)
    End Sub

    <Fact>
    Sub AnalogModulation()
        OnUi(Sub()
                 Dim hid = Open("\\?\hid#analog#a card=1 fw=0x104F", "\\?\hid#analog#b card=2 fw=0x104E")
                 Assert.False(hid.AnalogModulationOn(0))
                 hid.AnalogModulationOn(0) = True
                 Assert.True(hid.AnalogModulationOn(0))
                 ' Turning analog modulation on writes 0 to the EEP_PGSTAT byte.
                 Assert.Equal(0, hid.GetEEPROM(0, hid.EEP_PGSTAT, 1)(0))
                 hid.AnalogModulationOn(0) = False
                 Assert.False(hid.AnalogModulationOn(0))

                 ' Board 1 has firmware 0x104E, one below board 0's. The setter has no effect on
                 ' it, and its HardInfo3 byte stays blank.
                 hid.AnalogModulationOn(1) = True
                 Assert.False(hid.AnalogModulationOn(1))
                 Assert.Equal(&HFF, hid.GetEEPROM(1, hid.EEP_HardInfo3, 1)(0))
             End Sub)
    End Sub

End Class
