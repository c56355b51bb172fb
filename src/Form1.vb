''' <summary>
''' The hidden window that New(True) creates. Windows broadcasts WM_DEVICECHANGE to top-level
''' windows when a device comes or goes; the form passes it on as tmDEVICECHANGE.
''' </summary>
Public Class Form1
    Inherits Form

    Event tmDEVICECHANGE(sender As Object, e As EventArgs)

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = &H219 Then RaiseEvent tmDEVICECHANGE(Me, EventArgs.Empty)
        MyBase.WndProc(m)
    End Sub

End Class
