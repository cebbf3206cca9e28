' Plays the gadget: the snap type and mode come as integers, as over COM.
Module Program
    <STAThread>
    Sub Main(ByVal args As String())
        Dim Snaper As New ScreenSnaperGadget.ScreenSnaperWrapper
        Console.WriteLine(Snaper.GetSnap(CInt(args(0)), CInt(args(1))))
    End Sub
End Module
