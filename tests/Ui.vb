<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
''' <summary>
''' The host's part: the library lives on one long-lived thread that pumps the dispatcher, as a
''' host's UI thread would, and the boards are the stand-in's file.
''' </summary>
Public Module Ui

    Private ReadOnly uiDispatcher As Dispatcher = StartUiThread()

    Private Function StartUiThread() As Dispatcher
        Dim d As Dispatcher = Nothing
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                d = Dispatcher.CurrentDispatcher
                                ready.Set()
                                Dispatcher.Run()
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.WaitOne()
        Return d
    End Function

    ''' <summary>Runs a test's body on the UI thread; what it throws is thrown here.</summary>
    Public Sub OnUi(body As Action)
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEvent(False)
        uiDispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(Sub()
                                                                            Try
                                                                                body()
                                                                            Catch ex As Exception
                                                                                failure = ex
                                                                            End Try
                                                                            done.Set()
                                                                        End Sub))
        done.WaitOne()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Points the stand-in at a boards file of these lines.</summary>
    Public Sub Boards(ParamArray lines() As String)
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, lines)
        Environment.SetEnvironmentVariable("TMHID_BOARDS", file)
    End Sub

    ''' <summary>New tmHIDLD(False) and CheckUSB on these boards; called on the UI thread.</summary>
    Public Function Open(ParamArray lines() As String) As tmHIDLD.tmHIDLD
        Boards(lines)
        Dim hid As New tmHIDLD.tmHIDLD(False)
        hid.CheckUSB()
        Return hid
    End Function

    ''' <summary>Writes the hardware bytes (EEPROM 44 and 49) of board 0 and runs CheckUSB again.</summary>
    Public Sub SetHard(hid As tmHIDLD.tmHIDLD, hardInfo As Byte, hardInfo2 As Byte)
        hid.HardInfo(0) = hardInfo
        hid.SetEEPROM(0, 49, 1, {hardInfo2}, False)
        hid.CheckUSB()
    End Sub

    ''' <summary>Until disposed, answers each open message box as the user's click would.</summary>
    Public Function Answer(result As DialogResult) As IDisposable
        Dim clicker As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler clicker.Tick, Sub()
                                     For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToArray()
                                         box.DialogResult = result
                                     Next
                                 End Sub
        clicker.Start()
        Return clicker
    End Function

End Module
