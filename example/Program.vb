' Plays the desktop gadget's part, which loads ScreenSnaperWrapper over COM: the snap type and
' mode come as integers on the command line, as a COM client passes them.
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim Snaper As New ScreenSnaperGadget.ScreenSnaperWrapper
        Console.WriteLine(Snaper.GetSnap(CInt(args(0)), CInt(args(1))))
    End Sub
End Module
