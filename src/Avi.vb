' Wraps the Windows AVIFile library to split an AVI video stream into numbered bitmap files, to
' build a new AVI from a series of bitmaps, and to add a WAV file's audio as an extra stream. The
' read and write paths share the handle fields. Reading runs AVIOpenRead, then ReadFrame (which
' saves each frame through SaveBitmap), then AVIClose. Writing runs AVIOpenWrite, then
' PreWriteFrame once with the first bitmap, then WriteFrame for each frame, then AVIClose;
' PreWriteFrame takes its compression options from Config.xml beside the application, or from the
' library's options dialog when that file gives none, and writes the chosen options back.
' UniteFiles works on files by name with its own local handles, and failures on every path are
' reported through CatchError rather than thrown.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class Avi
#Region " Constants"
    'Constants from the Windows API (DWORD - Integer in VB.Net)
    Public Const OF_WRITE As Integer = &H1
    Public Const OF_CREATE As Integer = &H1000
    Public Const OF_READ As Integer = &H0
    Public Const OF_READWRITE As Integer = &H2
    Public Const OF_SHARE_DENY_WRITE As Integer = &H20
    Public Const OF_SHARE_DENY_NONE As Integer = &H40
    'Bmp pic constants:
    Public Const BMPMAGICCOOKIE As Integer = &H4D42
    ''' <summary>
    ''' Flags for AVISaveOptions, combined with Or in SetCompressOptions so the dialog offers key
    ''' frame, data rate and preview settings.
    ''' </summary>
    Public Const ICMF_CHOOSE_KEYFRAME As Integer = &H1
    Public Const ICMF_CHOOSE_DATARATE As Integer = &H2
    Public Const ICMF_CHOOSE_PREVIEW As Integer = &H4
    'streams and decompression constants
    Public Const streamtypeVIDEO As Long = &H73646976
    Public Const streamtypeAUDIO As Long = &H73647561
    ''' <summary>
    ''' UniteFiles passes this flag to AVIStreamWrite, so its single audio block is marked as a key
    ''' frame.
    ''' </summary>
    Public Const AVIIF_KEYFRAME As Long = &H10
    Private Const AVISTREAMREAD_CONVENIENT As Integer = -1
    Private Const WAVBUFFER As Integer = 4096
#End Region

#Region " Structures"
    ''' <summary>
    ''' SaveBitmap writes these fields one at a time with a BinaryWriter, giving 14 bytes
    ''' (2+4+2+2+4) ahead of the info header.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPFILEHEADER
        Public bfType As Short
        Public bfSize As Integer
        Public bfReserved1 As Short
        Public bfReserved2 As Short
        Public bfOffBits As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPINFO
        Public bmiHeader As BITMAPINFOHEADER
        Public bmiColors As RGBQUAD
    End Structure

    ''' <summary>
    ''' Forty bytes in total, the value stored in biSize; passed to AVIStreamGetFrameOpen to request
    ''' decompressed frames and to AVIStreamSetFormat to describe the frames being written.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure BITMAPINFOHEADER
        Public biSize As Integer 'Long should be used but Integer is for .Net the C++ Long
        Public biWidth As Integer
        Public biHeight As Integer
        Public biPlanes As Short
        Public biBitCount As Short
        Public biCompression As Integer
        Public biSizeImage As Integer
        Public biXPelsPerMeter As Integer
        Public biYPelsPerMeter As Integer
        Public biClrUsed As Integer
        Public biClrImportant As Integer
    End Structure
    ''' <summary>
    ''' Eleven Integer fields whose order matches indexes 0 to 10 of the arrays used by
    ''' GetCompressOptions, SetConfig and SetCompressOptions; lpFormat and lpParms hold addresses as
    ''' 32-bit Integers.
    ''' </summary>
    Public Structure COMPRESSOPTIONS
        Public fccType As Integer
        Public fccHandler As Integer
        Public dwKeyFrameEvery As Integer
        Public dwQuality As Integer
        Public dwBytesPerSecond As Integer
        Public dwFlags As Integer
        Public lpFormat As Integer
        Public cbFormat As Integer
        Public lpParms As Integer
        Public cbParms As Integer
        Public dwInterleaveEvery As Integer
    End Structure
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure RGBQUAD
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure
    ''' <summary>
    ''' UniteFiles fills this with AVIStreamReadFormat from the WAV stream and passes it unchanged
    ''' to AVIStreamSetFormat for the new audio stream.
    ''' </summary>
    Public Structure PCMWAVEFORMAT
        Public wFormatTag As Short
        Public nChannels As Short
        Public nSamplesPerSec As Integer
        Public nAvgBytesPerSec As Integer
        Public nBlockAlign As Short
        Public wBitsPerSample As Short
        Public cbSize As Short
    End Structure

    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure
    ''' <summary>
    ''' DWORD members are declared Integer because a VB.Net Integer is 32 bits; rcFrame carries the
    ''' frame size, which ReadFrame reads as width and height and CreateAviStream sets with SetRect.
    ''' </summary>
    Public Structure STREAMINFO
        Public fccType As Integer 'Long
        Public fccHandler As Integer 'Long
        Public dwFlags As Integer 'Long
        Public dwCaps As Integer 'Long
        Public wPriority As Short
        Public wLanguage As Short
        Public dwScale As Integer 'Long
        Public dwRate As Integer 'Long
        Public dwStart As Integer 'Long
        Public dwLength As Integer 'Long
        Public dwInitialFrames As Integer 'Long
        Public dwSuggestedBufferSize As Integer 'Long
        Public dwQuality As Integer 'Long
        Public dwSampleSize As Integer 'Long
        Public rcFrame As RECT
        Public dwEditCount As Integer 'Long
        Public dwFormatChangeCount As Integer 'Long
        <MarshalAs(UnmanagedType.ByValArray, sizeconst:=64)> _
        Public szName As Integer()
    End Structure

#End Region

#Region " Functions"
    Public Declare Sub MoveMemory Lib "kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As BITMAPFILEHEADER, ByRef src As Integer, ByVal dwLen As Integer)
    Public Declare Sub AVIFileInit Lib "avifil32.dll" ()
    Public Declare Sub AVIFileExit Lib "avifil32.dll" ()
    Public Declare Function mmioStringToFOURCC Lib "winmm.dll" Alias "mmioStringToFOURCCA" (ByVal sz As String, ByVal uFlags As Integer) As Integer
    ''' <summary>
    ''' Handles come back as 32-bit Integers through ByRef parameters; a return value of 0 means
    ''' success, and AVIOpenRead and AVIOpenWrite test for exactly that.
    ''' </summary>
    Public Declare Function AVIFileOpen Lib "avifil32.dll" (ByRef ppfile As Integer, ByVal szFile As String, ByVal uMode As Integer, ByVal pclsidHandler As Integer) As Integer
    Public Declare Function AVIFileCreateStream Lib "avifil32.dll" Alias "AVIFileCreateStreamA" (ByVal pfile As Integer, ByRef ppavi As Integer, ByRef psi As STREAMINFO) As Integer
    ''' <summary>
    ''' Three overloads of one export differ only in the ByRef format type, so the marshaller passes
    ''' the address of whichever structure the caller supplies.
    ''' </summary>
    Public Declare Function AVIStreamSetFormat Lib "avifil32.dll" (ByVal pavi As Integer, ByVal lPos As Integer, ByRef lpFormat As BITMAPINFOHEADER, ByVal cbFormat As Integer) As Integer
    Public Declare Function AVIStreamSetFormat Lib "avifil32.dll" (ByVal pavi As Integer, ByVal lPos As Integer, ByRef lpFormat As STREAMINFO, ByVal cbFormat As Integer) As Integer
    Public Declare Function AVIStreamSetFormat Lib "avifil32.dll" (ByVal pavi As Integer, ByVal lPos As Integer, ByRef lpFormat As PCMWAVEFORMAT, ByVal cbFormat As Integer) As Integer

    Public Declare Function AVIStreamWrite Lib "avifil32.dll" (ByVal pavi As Integer, ByVal lStart As Integer, ByVal lSamples As Integer, _
                    ByVal lpBuffer As IntPtr, ByVal cbBuffer As Integer, ByVal dwFlags As Integer, _
                    ByRef plSampWritten As Integer, ByRef plBytesWritten As Integer) As Integer
    Public Declare Function AVIFileGetStream Lib "avifil32.dll" (ByVal pfile As Integer, ByRef ppaviStream As Integer, ByVal fccType As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function AVIStreamInfo Lib "avifil32.dll" (ByVal pAVIStream As Integer, ByRef psi As STREAMINFO, ByVal lSize As Integer) As Integer
    Public Declare Function AVIStreamStart Lib "avifil32.dll" (ByVal pavi As Integer) As Integer
    Public Declare Function AVIStreamLength Lib "avifil32.dll" (ByVal pavi As Integer) As Integer
    Public Declare Function AVIStreamGetFrameOpen Lib "avifil32.dll" (ByVal pAVIStream As Integer, ByRef bih As BITMAPINFOHEADER) As Integer
    ''' <summary>
    ''' Returns a pointer to a packed DIB, a BITMAPINFOHEADER followed directly by the pixel bytes;
    ''' SaveBitmap depends on that layout.
    ''' </summary>
    Public Declare Function AVIStreamGetFrame Lib "avifil32.dll" (ByVal pGetFrameObj As Integer, ByVal lPos As Integer) As IntPtr

    Public Declare Function AVIStreamGetFrameClose Lib "avifil32.dll" (ByVal pGetFrameObj As Integer) As Integer

    Public Declare Function AVIStreamOpenFromFile Lib "avifil32.dll" (ByRef pavi As Integer, ByVal szFile As String, _
                ByVal fccType As Integer, ByVal lParam As Integer, ByVal mode As Integer, ByVal pclsidHandler As Integer) As Integer
    Public Declare Function AVIStreamReadFormat Lib "avifil32.dll" (ByVal pAVIStream As Integer, ByVal lPos As Integer, ByRef lpFormat As STREAMINFO, ByRef pFormatSz As Integer) As Integer
    Public Declare Function AVIStreamReadFormat Lib "avifil32.dll" (ByVal pAVIStream As Integer, ByVal lPos As Integer, ByRef lpFormat As PCMWAVEFORMAT, ByRef pFormatSz As Integer) As Integer
    Public Declare Function AVIStreamRead Lib "avifil32.dll" (ByVal pavi As Integer, ByVal lStart As Integer, ByVal lSamples As Integer, _
            ByVal lpBuffer As IntPtr, ByVal cbBuffer As Integer, ByVal plBytes As Integer, ByVal plSamples As Integer) As Integer

    ''' <summary>
    ''' In the Integer overload the caller passes the address of an options block, as
    ''' SetCompressOptions does; the other overload receives the structure directly.
    ''' </summary>
    Public Declare Function AVISaveOptions Lib "avifil32.dll" (ByVal hwnd As Integer, ByVal uiFlags As Integer, ByVal nStreams As Integer, ByRef ppavi As Integer, ByRef ppOptions As Integer) As Integer
    Public Declare Function AVISaveOptions Lib "avifil32.dll" (ByVal hwnd As Integer, ByVal uiFlags As Integer, ByVal nStreams As Integer, ByRef ppavi As Integer, ByRef ppOptions As COMPRESSOPTIONS) As Integer
    Public Declare Function AVISaveV Lib "avifil32.dll" (ByVal szFile As String, ByRef pclsidHandler As Integer, ByVal lpfnCallback As Integer, ByVal nStreams As Integer, ByVal ppavi As Integer, ByRef plpOptions As COMPRESSOPTIONS) As Integer

    Public Declare Function AVISaveOptionsFree Lib "avifil32.dll" (ByVal nStreams As Integer, ByRef ppOptions As Integer) As Integer

    Public Declare Function AVISaveV Lib "avifil32.dll" (ByVal szFile As String, ByRef pclsidHandler As Integer, ByVal lpfnCallback As Integer, ByVal nStreams As Integer, ByVal ppavi As Integer, ByRef plpOptions As Integer) As Integer
    Public Declare Function AVIMakeCompressedStream Lib "avifil32.dll" (ByRef ppsCompressed As Integer, ByVal psSource As Integer, ByRef lpOptions As COMPRESSOPTIONS, ByVal pclsidHandler As Integer) As Integer
    Public Declare Function AVIStreamRelease Lib "avifil32.dll" (ByVal pavi As Integer) As Integer
    Public Declare Function AVIFileRelease Lib "avifil32.dll" (ByVal pfile As Integer) As Integer

    Public Declare Function SetRect Lib "user32.dll" (ByRef lprc As RECT, ByVal xLeft As Integer, ByVal yTop As Integer, ByVal xRight As Integer, ByVal yBottom As Integer) As Integer
#End Region

#Region " Declares"
    ''' <summary>
    ''' Handles shared across calls: reading uses hGetFrame and hAviStream, writing uses hAviFile,
    ''' hAviStream and hAviCompressed, and AVIClose releases each one that is nonzero.
    ''' </summary>
    Private hGetFrame As Integer
    Private hAviFile As Integer
    Private hAviStream As Integer
    Private hAviCompressed As Integer
    ''' <summary>
    ''' Next frame position for WriteFrame; AVIOpenWrite resets it to zero.
    ''' </summary>
    Private intBmpCounter As Integer

    Private intStreamTypeVideo As Integer = streamtypeVIDEO
    Private intStreamTypeAudio As Integer = streamtypeAUDIO
    Private intFccHandler As Integer = 0
    ''' <summary>
    ''' Frame geometry recorded by PreWriteFrame and reused by CreateAviStream, WriteFrame and
    ''' SetCompressOptions, so every bitmap written must have this size.
    ''' </summary>
    Private intWidth As Integer
    Private intHeight As Integer
    Private intStride As Integer
    ''' <summary>
    ''' Window handle that becomes the owner of the compression options dialog.
    ''' </summary>
    Private intFormHandle As Integer
#End Region

#Region " Methods"
    ''' <summary>
    ''' Must run before ReadFrame, which uses hAviFile; an exception ends the function without a
    ''' Return, so it yields False.
    ''' </summary>
    Public Function AVIOpenRead(ByVal strFileName As String, ByVal intHandle As Integer) As Boolean
        Try
            'open aviFile and get first frame:
            intFormHandle = intHandle
            AVIFileInit()
            ' OF_READ is zero, so passing only the share flag opens the file for reading while
            ' other writers are denied; True only when the result is 0.
            Dim lRes As Integer = AVIFileOpen(hAviFile, strFileName, OF_SHARE_DENY_WRITE, 0)
            Return (lRes = 0)
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Takes the first video stream, asks for 24-bit uncompressed frames at the stream's frame
    ''' size, and saves every frame as a BMP in strSaveFolder.
    ''' </summary>
    Public Sub ReadFrame(ByVal strSaveFolder As String)
        Try
            Dim iStart As Integer
            Dim iLen As Integer
            Dim lRes As Integer

            ' Stream index 0 selects the first stream of the video type.
            lRes = AVIFileGetStream(hAviFile, hAviStream, intStreamTypeVideo, 0)
            iStart = AVIStreamStart(hAviStream)
            iLen = AVIStreamLength(hAviStream)

            Dim strStreamInfo As New STREAMINFO
            lRes = AVIStreamInfo(hAviStream, strStreamInfo, Marshal.SizeOf(strStreamInfo))

            Dim bih As New BITMAPINFOHEADER
            'DIB = Device Independend Bitmap: the frame position has to be translated
            ' into RGB pixels -> so zoom and resize isn't possible on the output bitmap
            bih.biBitCount = 24
            bih.biClrImportant = 0
            bih.biClrUsed = 0
            bih.biCompression = 0 'BI_RGB --> bitmap must be uncompressed
            ' Right and bottom equal the size when the frame rectangle starts at 0,0, which is how
            ' CreateAviStream writes it.
            bih.biHeight = strStreamInfo.rcFrame.bottom
            bih.biWidth = strStreamInfo.rcFrame.right
            bih.biPlanes = 1
            bih.biSize = 40 '=sizeof(BITMAPINFOHEADER)
            bih.biXPelsPerMeter = 0
            bih.biYPelsPerMeter = 0

            ' The get-frame object decompresses each requested position into the format in bih; it
            ' stays open in hGetFrame until AVIClose.
            hGetFrame = AVIStreamGetFrameOpen(hAviStream, bih)

            ' Covers every position from the stream start, so a start of 0 and a length of 250
            ' produce 0.bmp through 249.bmp.
            For i As Integer = iStart To iStart + (iLen - 1)
                SaveBitmap(i, strSaveFolder)
            Next

        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Writes frame i as strSaveFolder\i.bmp from the packed DIB: the file header, then the info
    ''' header bytes, then biSizeImage pixel bytes.
    ''' </summary>
    Private Sub SaveBitmap(ByVal i As Integer, ByVal strSaveFolder As String)
        Try
            Dim pData As IntPtr = AVIStreamGetFrame(hGetFrame, i)
            Dim bih = New BITMAPINFOHEADER()
            bih = Marshal.PtrToStructure(pData, bih.GetType)
            ' The decompressor's header sets the size of the pixel copy; for 320x240 at 24 bits
            ' that is a 960-byte stride times 240, or 230400 bytes.
            Dim bits(bih.biSizeImage - 1) As Byte
            '+SizeOf... means the beginning of bitmap data
            Dim pBits As IntPtr = pData + Marshal.SizeOf(bih)
            For j As Integer = 0 To bits.Length - 1
                bits(j) = Marshal.ReadByte(pBits)
                pBits += 1
            Next
            'HEADER & INFO for out Stream:
            Dim bih2(Marshal.SizeOf(bih)) As Byte
            Dim hMem As IntPtr = Marshal.AllocHGlobal(bih2.Length)
            Marshal.StructureToPtr(bih, hMem, False)
            pBits = hMem
            For j As Integer = 0 To bih2.Length - 1
                bih2(j) = Marshal.ReadByte(pBits)
                pBits += 1
            Next
            Marshal.FreeHGlobal(hMem)
            'bmpfileheader:
            Dim bfh As New BITMAPFILEHEADER
            bfh.bfType = BMPMAGICCOOKIE
            ' 55 is the 14 bytes of file header written below plus the 41 bytes of bih2; bfSize
            ' adds the pixel bytes, so a 230400-byte image gives 230455.
            bfh.bfSize = 55 + bih.biSizeImage
            bfh.bfReserved1 = 0
            bfh.bfReserved2 = 0
            bfh.bfOffBits = 55 'file header and info header come before the pixel data
            'Writing acording to the presettings
            Dim fstream As New FileStream(strSaveFolder & "\" & i & ".bmp", FileMode.Create)
            Dim binw As New BinaryWriter(fstream)
            With binw
                .Write(bfh.bfType)
                .Write(bfh.bfSize)
                .Write(bfh.bfReserved1)
                .Write(bfh.bfReserved2)
                .Write(bfh.bfOffBits)
                .Write(bih2)
                .Write(bits) 'res*3
            End With
            binw.Close()
            fstream.Close()

        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' OF_CREATE with OF_WRITE creates or truncates the target file; returns True when AVIFileOpen
    ''' returns 0, and resets the frame counter for WriteFrame.
    ''' </summary>
    Public Function AVIOpenWrite(ByVal strFileName As String, ByVal intHandle As Integer) As Boolean
        Try
            intFormHandle = intHandle
            AVIFileInit()
            Dim lRes As Integer = AVIFileOpen(hAviFile, strFileName, OF_CREATE Or OF_WRITE, 0)
            intBmpCounter = 0
            Return (lRes = 0)
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Must run once after AVIOpenWrite and before any WriteFrame call. It records the first
    ''' bitmap's size and stride, creates the raw video stream and then the compressed stream, and
    ''' returns True only when SetCompressOptions succeeds.
    ''' </summary>
    Public Function PreWriteFrame(ByVal objBitmap As Bitmap, ByVal intFrameRate As Integer, ByVal blnCompressOption As Boolean) As Boolean
        Dim blnResult As Boolean = False
        Try
            intWidth = objBitmap.Width
            intHeight = objBitmap.Height

            ' Locks the bitmap as 24bppRgb only to read its stride, the padded row length; GDI+
            ' rounds rows up to four bytes, so a width of 101 gives 303 bytes rounded to 304.
            Dim bmData As BitmapData = objBitmap.LockBits(New Rectangle(0, 0, intWidth, intHeight), _
                            ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            intStride = bmData.Stride
            objBitmap.UnlockBits(bmData)
            CreateAviStream(intFrameRate)
            If SetCompressOptions(blnCompressOption) Then blnResult = True
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
        Return blnResult
    End Function

    Public Sub WriteFrame(ByVal objBitmap As Bitmap)
        Try
            Dim lRes As Integer

            ' Flips the caller's bitmap in place so rows run bottom-up, as an uncompressed DIB
            ' with positive height expects; the bitmap stays flipped after the call.
            objBitmap.RotateFlip(RotateFlipType.RotateNoneFlipY)
            Dim bmData As BitmapData = objBitmap.LockBits(New Rectangle(0, 0, intWidth, intHeight), _
                ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
            ' Writes one frame at position intBmpCounter with stride times height bytes, the size
            ' PreWriteFrame recorded; for 640x480 that is 1920*480 = 921600 bytes.
            lRes = AVIStreamWrite(hAviCompressed, intBmpCounter, 1, bmData.Scan0, _
                           (intStride * intHeight), 0, 0, 0)
            objBitmap.UnlockBits(bmData)
            intBmpCounter += 1
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Describes the raw video stream. The frame rate is dwRate/dwScale, so 25 with a scale of 1
    ''' gives 25 frames per second, and the suggested buffer holds one full frame. intWidth,
    ''' intHeight and intStride must already be set by PreWriteFrame.
    ''' </summary>
    Private Sub CreateAviStream(ByVal intFrameRate As Integer)
        Try
            Dim strFileInfo As New STREAMINFO
            Dim lRes As Integer
            strFileInfo.fccType = intStreamTypeVideo
            strFileInfo.fccHandler = intFccHandler
            strFileInfo.dwScale = 1
            strFileInfo.dwRate = intFrameRate
            strFileInfo.dwSuggestedBufferSize = intHeight * intStride
            strFileInfo.dwQuality = 10000
            SetRect(strFileInfo.rcFrame, 0, 0, intWidth, intHeight)
            lRes = AVIFileCreateStream(hAviFile, hAviStream, strFileInfo)
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Reads settings from the first row of the first table into a 12-element array; indexes 0 to
    ''' 10 follow the COMPRESSOPTIONS order and index 11 stays 0. Returns Nothing when the file is
    ''' missing, when the data set is Nothing, or when any read or conversion throws, for example on
    ''' a missing column; SetCompressOptions treats Nothing as no stored settings.
    ''' </summary>
    Public Function GetCompressOptions(ByVal strXmlPath As String) As Integer()
        Dim intResult(11) As Integer
        Try
            If File.Exists(strXmlPath) Then
                Dim objDataSet As DataSet = Main.GetDataSet(strXmlPath)

                If IsNothing(objDataSet) Then
                    intResult = Nothing
                Else
                    intResult(0) = CInt(objDataSet.Tables(0).Rows(0)("fccType"))
                    intResult(1) = CInt(objDataSet.Tables(0).Rows(0)("fccHandler"))
                    intResult(2) = CInt(objDataSet.Tables(0).Rows(0)("dwKeyFrameEvery"))
                    intResult(3) = CInt(objDataSet.Tables(0).Rows(0)("dwQuality"))
                    intResult(4) = CInt(objDataSet.Tables(0).Rows(0)("dwBytesPerSecond"))
                    intResult(5) = CInt(objDataSet.Tables(0).Rows(0)("dwFlags"))
                    intResult(6) = CInt(objDataSet.Tables(0).Rows(0)("lpFormat"))
                    intResult(7) = CInt(objDataSet.Tables(0).Rows(0)("cbFormat"))
                    intResult(8) = CInt(objDataSet.Tables(0).Rows(0)("lpParms"))
                    intResult(9) = CInt(objDataSet.Tables(0).Rows(0)("cbParms"))
                    intResult(10) = CInt(objDataSet.Tables(0).Rows(0)("dwInterleaveEvery"))
                End If
            Else
                intResult = Nothing
            End If
        Catch ex As Exception
            intResult = Nothing
        End Try
        Return intResult
    End Function
    ''' <summary>
    ''' Stores the 11 option values. It updates the first row when the file loads into a data set,
    ''' otherwise it adds a row to Main.TemplateDS with Width and Height set to 0, then rewrites the
    ''' whole file as indented UTF-8 XML.
    ''' </summary>
    Public Sub SetConfig(ByVal strXmlPath As String, ByVal intCompressOptions() As Integer)
        Try
            Dim objDataSet As DataSet = Main.GetDataSet(strXmlPath)

            If Not IsNothing(objDataSet) Then
                Dim objDataRow As DataRow = objDataSet.Tables(0).Rows(0)
                objDataRow.Item("fccType") = intCompressOptions(0)
                objDataRow.Item("fccHandler") = intCompressOptions(1)
                objDataRow.Item("dwKeyFrameEvery") = intCompressOptions(2)
                objDataRow.Item("dwQuality") = intCompressOptions(3)
                objDataRow.Item("dwBytesPerSecond") = intCompressOptions(4)
                objDataRow.Item("dwFlags") = intCompressOptions(5)
                objDataRow.Item("lpFormat") = intCompressOptions(6)
                objDataRow.Item("cbFormat") = intCompressOptions(7)
                objDataRow.Item("lpParms") = intCompressOptions(8)
                objDataRow.Item("cbParms") = intCompressOptions(9)
                objDataRow.Item("dwInterleaveEvery") = intCompressOptions(10)
                objDataSet.AcceptChanges()
            Else
                objDataSet = Main.TemplateDS
                ' Create a new row of data that matches the
                '   table schema.
                Dim objNewRow As DataRow = objDataSet.Tables(0).NewRow()
                objNewRow("fccType") = intCompressOptions(0)
                objNewRow("fccHandler") = intCompressOptions(1)
                objNewRow("dwKeyFrameEvery") = intCompressOptions(2)
                objNewRow("dwQuality") = intCompressOptions(3)
                objNewRow("dwBytesPerSecond") = intCompressOptions(4)
                objNewRow("dwFlags") = intCompressOptions(5)
                objNewRow("lpFormat") = intCompressOptions(6)
                objNewRow("cbFormat") = intCompressOptions(7)
                objNewRow("lpParms") = intCompressOptions(8)
                objNewRow("cbParms") = intCompressOptions(9)
                objNewRow("dwInterleaveEvery") = intCompressOptions(10)
                objNewRow("Width") = 0
                objNewRow("Height") = 0
                objDataSet.Tables(0).Rows.Add(objNewRow)
                objDataSet.AcceptChanges()
            End If

            ' The writer creates or overwrites strXmlPath; the inner Finally closes it even when
            ' writing fails.
            Dim writer As XmlTextWriter
            writer = New XmlTextWriter(strXmlPath, Encoding.UTF8)
            writer.Formatting = Formatting.Indented

            ' Write the XML document declaration.
            Try
                writer.WriteStartDocument()
                ' Write data from the data set to the XmlTextWriter.
                objDataSet.WriteXml(writer)
                ' Write the close document element.
                writer.WriteEndDocument()
            Catch ex As Exception
                CatchError(ex.ToString)
            Finally
                ' Close the writer.
                writer.Close()
            End Try
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the compressed stream over hAviStream. Options come from Config.xml when
    ''' GetCompressOptions returns values; otherwise the options dialog fills an unmanaged block.
    ''' The values used are saved back to Config.xml, so the dialog appears only while no usable
    ''' config exists.
    ''' </summary>
    Private Function SetCompressOptions(ByVal blnCompressOption As Boolean) As Boolean
        Dim blnResult As Boolean = False
        Try
            ' Saving XML compress ConfigFiles:
            Dim opts As New COMPRESSOPTIONS
            ' Len of the structure is 44 bytes, eleven Integers, which matches the 11 values
            ' copied in below.
            Dim intSize As Integer = Len(opts)
            Dim ppOptions As IntPtr = Marshal.AllocHGlobal(intSize)
            Dim pValues(11) As Integer
            pValues(0) = opts.fccType
            pValues(1) = opts.fccHandler
            pValues(2) = opts.dwKeyFrameEvery
            pValues(3) = opts.dwQuality
            pValues(4) = opts.dwBytesPerSecond
            pValues(5) = opts.dwFlags
            pValues(6) = opts.lpFormat
            pValues(7) = opts.cbFormat
            pValues(8) = opts.lpParms
            pValues(9) = opts.cbParms
            pValues(10) = opts.dwInterleaveEvery
            ' Seeds the unmanaged block with the zeroed defaults, so the dialog starts from them
            ' and the read-back below has defined values when the dialog is skipped.
            Marshal.Copy(pValues, 0, ppOptions, 11)
            Dim lRes As Integer
            Dim intPo As Integer
            ' AVISaveOptions takes a ByRef Integer, so it receives the address of intPo, which in
            ' turn holds the block's address.
            intPo = ppOptions.ToInt32
            'Get(if available) and check Compress Options:
            Dim intOptions() As Integer = GetCompressOptions(Application.StartupPath & "\Config.xml")

            With opts
                If IsNothing(intOptions) Then
                    ' The window passed to AVIOpenWrite owns the dialog; hAviStream is passed
                    ' ByRef, so its address serves as a one-element stream array.
                    lRes = AVISaveOptions(intFormHandle, ICMF_CHOOSE_KEYFRAME Or ICMF_CHOOSE_DATARATE Or ICMF_CHOOSE_PREVIEW, 1, hAviStream, intPo)
                End If

                Dim values(11) As Integer
                ' Reads the 11 values back whether or not the dialog ran.
                Marshal.Copy(ppOptions, values, 0, 11)

                'use the stored options when available
                If IsNothing(intOptions) Then
                Else
                    ' Stored settings replace the dialog values, and values takes over the
                    ' 12-element array.
                    values = intOptions
                End If

                .fccType = values(0)
                .fccHandler = values(1)
                .dwKeyFrameEvery = values(2)
                .dwQuality = values(3)
                .dwBytesPerSecond = values(4)
                .dwFlags = values(5)
                .lpFormat = values(6)
                .cbFormat = values(7)
                ' lpParms is always set to 0 rather than taken from values(8).
                .lpParms = 0
                .cbParms = values(9)
                .dwInterleaveEvery = values(10)
                lRes = AVIMakeCompressedStream(hAviCompressed, hAviStream, opts, 0)
                ' Saving here lets the next PreWriteFrame call read these settings and skip the
                ' dialog.
                SetConfig(Application.StartupPath & "\Config.xml", values)
            End With
            Marshal.FreeHGlobal(ppOptions)
            ' Format of the frames handed to the compressed stream: 24-bit, with biSizeImage equal
            ' to the bytes WriteFrame writes per frame; 40 is the header size in bytes.
            Dim inf As New BITMAPINFOHEADER
            inf.biSize = 40 '=sizeof(BITMAPINFOHEADER)
            inf.biWidth = intWidth
            inf.biHeight = intHeight
            inf.biPlanes = 1
            inf.biBitCount = 24
            inf.biSizeImage = intStride * intHeight
            lRes = AVIStreamSetFormat(hAviCompressed, 0, inf, 40)
            blnResult = True
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
        Return blnResult
    End Function
    'reads the whole audio stream of the wav file and writes it as a new stream into the avi file
    Public Function UniteFiles(ByVal strAviFileName As String, ByVal strWavFileName As String) As Boolean
        Try
            Dim lRes As Integer
            Dim iAviHandle As Integer
            Dim iWavHandle As Integer
            Dim iWavStreamHandle As Integer
            Dim iNewAviStreamHandle As Integer

            ' Both files are opened through the AVI library with local handles, separate from the
            ' class fields; the WAV file's first audio stream is the source.
            lRes = AVIFileOpen(iAviHandle, strAviFileName, OF_READWRITE, 0)
            lRes = AVIFileOpen(iWavHandle, strWavFileName, OF_READWRITE, 0)
            lRes = AVIFileGetStream(iWavHandle, iWavStreamHandle, streamtypeAUDIO, 0)

            Dim strWavInfo As New STREAMINFO
            lRes = AVIStreamInfo(iWavStreamHandle, strWavInfo, Marshal.SizeOf(strWavInfo))

            Dim waveheader As New PCMWAVEFORMAT
            Dim iFormatSize As Integer = Marshal.SizeOf(waveheader)
            lRes = AVIStreamReadFormat(iWavStreamHandle, 0, waveheader, iFormatSize)
            Dim iSamples As Integer = AVIStreamLength(iWavStreamHandle)
            ' Buffer for the whole stream, samples times bytes per sample: 441000 samples of
            ' 16-bit stereo with a sample size of 4 need 1764000 bytes, all read in one call.
            Dim iBufferSize As Integer = iSamples * strWavInfo.dwSampleSize
            Dim pb As IntPtr = Marshal.AllocHGlobal(iBufferSize)
            lRes = AVIStreamRead(iWavStreamHandle, 0, iSamples, pb, iBufferSize, 0, 0)
            ' The new stream reuses the WAV stream's info, so its rate, scale and sample size
            ' carry over.
            lRes = AVIFileCreateStream(iAviHandle, iNewAviStreamHandle, strWavInfo)
            lRes = AVIStreamSetFormat(iNewAviStreamHandle, 0, waveheader, Marshal.SizeOf(waveheader))
            lRes = AVIStreamWrite(iNewAviStreamHandle, 0, iSamples, pb, iBufferSize, AVIIF_KEYFRAME, 0, 0)
            ' The function result depends only on this write.
            UniteFiles = (lRes = 0)
            lRes = AVIStreamRelease(iNewAviStreamHandle)

            ' Frees the buffer, releases the WAV stream and both files, then ends the library
            ' session.
            Marshal.FreeHGlobal(pb)
            AVIStreamRelease(iWavStreamHandle)
            AVIFileRelease(iWavHandle)
            AVIFileRelease(iAviHandle)
            AVIFileExit()
        Catch ex As Exception
            CatchError(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Closes whatever the read or write path opened: the get-frame object first, then the streams,
    ''' then the file. AVIFileExit runs in Finally even if a release throws.
    ''' </summary>
    Public Sub AVIClose()
        Try
            If hGetFrame <> 0 Then
                AVIStreamGetFrameClose(hGetFrame)
            End If
            If hAviStream <> 0 Then
                AVIStreamRelease(hAviStream)
            End If
            If hAviCompressed <> 0 Then
                AVIStreamRelease(hAviCompressed)
            End If
            If hAviFile <> 0 Then
                AVIFileRelease(hAviFile)
            End If
        Catch ex As Exception
            CatchError(ex.ToString)
        Finally
            AVIFileExit()
        End Try
    End Sub
    Public Sub CatchError(ByVal strError As String)
        ' StackFrame(1) names the method that called CatchError; the message box appears only
        ' while Alt is held, and the text always goes to the console.
        Dim strMethod As String = (New System.Diagnostics.StackFrame(1)).GetMethod().Name
        If (Control.ModifierKeys And Keys.Alt) <> 0 Then
            MsgBox(strMethod & "/" & strError)
        End If
        Console.Write(strMethod & "/" & strError)
    End Sub
#End Region



End Class
