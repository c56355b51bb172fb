''' <summary>
''' Finds the boards and prints each one's card number, firmware and one set of readings.
''' </summary>
Module Program

    Sub Main()
        Dim hid As New tmHIDLD.tmHIDLD(True)
        hid.CheckUSB()
        For id As Integer = 0 To hid.DevCount - 1
            hid.GetPD(id)
            Console.WriteLine("Card {0}: firmware {1}, PD {2:0.00}, LD {3:0.00} C, board {4:0.00} C, LD on {5}, TEC on {6}",
                              hid.CardNo(id), hid.getFirmVersion(id), hid.PD_current, hid.LD_Temp, hid.BD_Temp, hid.LDOn, hid.TECOn)
        Next
    End Sub

End Module
