Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Windows.Forms.DialogResult
Imports System.Drawing

<ComClass(ScreenSnaperWrapper.ClassId, ScreenSnaperWrapper.InterfaceId, ScreenSnaperWrapper.EventsId)> _
Public Class ScreenSnaperWrapper
    Public Enum eSnapMode
        ToClipBoard
        ToImage
    End Enum
    ''' <summary>
    ''' These GUIDs are the COM identity of the class, its interface and its events; changing them
    ''' breaks clients already registered against them.
    ''' </summary>
    Public Const ClassId As String = "ed869c00-5e06-493c-9bc8-93d77c28195b"
    Public Const InterfaceId As String = "eaf8557c-94a2-4732-8b0b-de87afbdeb1e"
    Public Const EventsId As String = "3089529a-6501-428e-bd94-9be14faf7521"

    ''' <summary>
    ''' Gets a snap as eSnapType
    ''' </summary>
    ''' <param name="SnapType">The type of Snap</param>
    ''' <param name="SnapMode">The location to save a snap as a eSnapMode</param>
    ''' <returns>True if the save as completed successfully or false if failed</returns>
    ''' <remarks>Using eSnapType as type is not permitted due to an error in compiling
    ''' a type library, this is solved by accepting an Integer as type but using 
    ''' eSnapType to modify the type before using it</remarks>
    Public Function GetSnap(ByVal SnapType As Integer, ByVal SnapMode As eSnapMode) As Boolean
        Dim Status As Boolean = True
        Dim hBitmap As IntPtr = IntPtr.Zero
        Try
            ' The Integer is cast straight to eSnapType: 0 is desktop, 1 is active window, 2 is
            ' region.
            hBitmap = GetSnapType(CType(SnapType, eSnapType))
            ' A zero handle means nothing was captured, so the result is False and neither the
            ' clipboard nor the dialog is touched.
            If Not hBitmap = IntPtr.Zero Then
                Select Case SnapMode
                    Case eSnapMode.ToClipBoard
                        Status = SnapToClipboard(hBitmap)
                    Case eSnapMode.ToImage
                        Status = SnapToImage(hBitmap)
                    Case Else
                        Status = False
                End Select
            Else
                Status = False
            End If
        Catch ex As Exception
            Status = False
        Finally
            ' The handle is freed on every path, including exceptions, because neither
            ' SnapToClipboard nor SnapToImage releases it.
            If Not hBitmap = IntPtr.Zero Then
                DeleteObject(hBitmap)
            End If
        End Try
        Return Status
    End Function

    ''' <summary>
    ''' Saves a snap to the systems clipboard
    ''' </summary>
    ''' <param name="hBitmap">The handle of a snap</param>
    ''' <returns>True if all went well otherwise False if not</returns>
    Private Function SnapToClipboard(ByRef hBitmap As IntPtr) As Boolean
        Dim Status As Boolean = True
        Try
            ' FromHbitmap copies the pixels into a new Bitmap, and passing True keeps the
            ' clipboard data after this process exits.
            Using Snap As Bitmap = Image.FromHbitmap(hBitmap)
                Clipboard.SetDataObject(Snap, True)
            End Using
        Catch ex As Exception
            Status = False
        End Try
        Return Status
    End Function

    ''' <summary>
    ''' Saves a snap to a location the user selects
    ''' </summary>
    ''' <param name="hBitmap">The handle of snap</param>
    ''' <returns>True if all went well otherwise False if not</returns>
    Private Function SnapToImage(ByRef hBitmap As IntPtr) As Boolean
        Dim Status As Boolean = True
        'Instance of save file dialog
        Dim sfd As SaveFileDialog = Nothing
        Try
            sfd = New SaveFileDialog
            With sfd
                .Title = "Save Snap To Image"
                'Prompt the user before overwriting
                .OverwritePrompt = True
                ' FilterIndex is 1-based, so the Bitmap entry is preselected to match DefaultExt.
                .FilterIndex = 1
                .FileName = "Image"
                ' A name typed without an extension gets .bmp appended, so GetImageFormat then
                ' picks Bmp.
                .DefaultExt = "bmp"
                .Filter = "Bitmap Image (*.bmp)|*.bmp|Enhanced Metafile (*.emf)|*.emf|Graphics Interchange Format (*.gif)|*.gif|Joint Photographic Experts Group (*.jpg)|*.jpg|Portable Network Graphics (*.png)|*.png|Tag Image File Format (*.tif)|*.tif|Windows Metafile (*.wmf)|*.wmf"

            End With

            ' Cancelling the dialog returns False, the same as a failed save.
            If sfd.ShowDialog() = DialogResult.OK Then
                'If yes then save to the selected file specifing the image format
                Using Snap As Bitmap = Image.FromHbitmap(hBitmap)
                    SaveSnap(Snap, sfd.FileName, GetImageFormat(sfd.FileName))
                End Using
            Else
                Status = False
            End If
        Catch ex As Exception
            Status = False
        Finally
            If sfd IsNot Nothing Then
                sfd.Dispose()
                sfd = Nothing
            End If
        End Try

        Return Status
    End Function

    ''' <summary>
    ''' Saves a snap; GDI+ has no metafile encoder, so a metafile is written to draw the snap's DIB
    ''' </summary>
    Private Sub SaveSnap(ByVal Snap As Bitmap, ByVal FileName As String, ByVal Format As ImageFormat)
        Dim Wmf As Boolean = Format.Equals(ImageFormat.Wmf), Bmp As New IO.MemoryStream
        If Not Wmf AndAlso Not Format.Equals(ImageFormat.Emf) Then
            Snap.Save(FileName, Format)
            Return
        End If
        ' The DIB is the BMP after its 14-byte file header, with its pixels Info bytes in.
        Snap.Save(Bmp, ImageFormat.Bmp)
        Dim Dib() As Byte = Bmp.ToArray(), W As Integer = Snap.Width, H As Integer = Snap.Height
        Dim Size As Integer = Dib.Length - 14, Info As Integer = BitConverter.ToInt32(Dib, 10) - 14, Words As Integer = 14 + Size \ 2
        ' WMF words: placeable header at 96 per inch with its checksum, header, META_STRETCHDIB;
        ' EMF: EMR_HEADER at 96 dpi, EMR_STRETCHDIBITS. The DIB and an EOF record follow.
        Dim Head() As Integer = If(Wmf, {&HCDD7, &H9AC6, 0, 0, 0, W, H, 96, 0, 0, &H5711 Xor W Xor H Xor 96, 1, 9, &H300,
            (Words + 12) And &HFFFF, (Words + 12) >> 16, 0, Words And &HFFFF, Words >> 16, 0, Words And &HFFFF, Words >> 16,
            &HF43, &H20, &HCC, 0, H, W, 0, 0, H, W, 0, 0}, {1, 88, 0, 0, W - 1, H - 1, 0, 0, W * 2540 \ 96, H * 2540 \ 96,
            &H464D4520, &H10000, Size + 188, 3, 1, 0, 0, 0, 960, 960, 254, 254, 81, Size + 80, 0, 0, W - 1, H - 1, 0, 0, 0, 0,
            W, H, 80, Info, 80 + Info, Size - Info, 0, &HCC0020, W, H})
        Using Writer As New IO.BinaryWriter(IO.File.Create(FileName))
            For Each Value As Integer In Head
                If Wmf Then Writer.Write(CUShort(Value)) Else Writer.Write(Value)
            Next
            Writer.Write(Dib, 14, Size)
            Writer.Write(If(Wmf, New Byte() {3, 0, 0, 0, 0, 0}, New Byte() {14, 0, 0, 0, 20, 0, 0, 0, 0, 0, 0, 0, 16, 0, 0, 0, 20, 0, 0, 0}))
        End Using
    End Sub

    ''' <summary>
    ''' Retrieves the image format from a given file
    ''' </summary>
    ''' <param name="FileName">An image file with a known extension</param>
    ''' <returns>An ImageFormat object</returns>
    ''' <remarks>If an extension is not known ,PNG is the default</remarks>
    Private Function GetImageFormat(ByVal FileName As String) As ImageFormat
        ' Any extension not matched below, including .png and .jpeg, keeps this PNG default.
        Dim result As ImageFormat = ImageFormat.Png
        ' Lowercasing makes the match case-insensitive, so "Shot.JPG" becomes "shot.jpg" and maps
        ' to Jpeg.
        FileName = FileName.ToLower
        With FileName
            If .EndsWith(".bmp") Then
                result = ImageFormat.Bmp
            ElseIf .EndsWith(".emf") Then
                result = ImageFormat.Emf
            ElseIf .EndsWith(".gif") Then
                result = ImageFormat.Gif
            ElseIf .EndsWith(".jpg") Then
                result = ImageFormat.Jpeg
            ElseIf .EndsWith(".tif") Then
                result = ImageFormat.Tiff
            ElseIf .EndsWith(".wmf") Then
                result = ImageFormat.Wmf
            End If
        End With
        Return result
    End Function

End Class
