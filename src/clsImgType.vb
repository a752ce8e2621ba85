Friend Class clsImgType

    Private Const BUFFERSIZE As Integer = 65535
    Private m_Width As Integer
    Private m_Height As Integer
    Private m_Depth As Byte
    Private m_ImageType As eImageType

    Public ReadOnly Property Width() As Integer
        Get
            Return m_Width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_Height
        End Get
    End Property

    Public ReadOnly Property Depth() As Byte
        Get
            Return m_Depth
        End Get
    End Property

    Public ReadOnly Property ImageType() As eImageType
        Get
            Return m_ImageType
        End Get
    End Property

    ''' <summary>
    ''' Decodes the file through GDI+. Depth is never set here and stays 0. Width and Height are
    ''' filled only for GIF, JPEG, PNG or BMP, and any error leaves all values reset.
    ''' </summary>
    Public Sub ReadImageInfo2(ByRef sFilePath As String)
        ' resets
        m_Width = 0
        m_Height = 0
        m_Depth = 0
        m_ImageType = eImageType.itUNKNOWN

        Dim fs As IO.FileStream = Nothing
        Dim bmp As Image = Nothing

        Try
            'Open the file from disk.
            fs = IO.File.OpenRead(sFilePath)
            'Create the Bitmap object
            bmp = Bitmap.FromStream(fs)

            'test to see if what we've brought in is a valid image file
            If (System.Drawing.Imaging.ImageFormat.Gif.Equals(bmp.RawFormat)) Then
                m_ImageType = eImageType.itGIF
            ElseIf (System.Drawing.Imaging.ImageFormat.Jpeg.Equals(bmp.RawFormat)) Then
                m_ImageType = eImageType.itJPEG
            ElseIf (System.Drawing.Imaging.ImageFormat.Png.Equals(bmp.RawFormat)) Then
                m_ImageType = eImageType.itPNG
            ElseIf (System.Drawing.Imaging.ImageFormat.Bmp.Equals(bmp.RawFormat)) Then
                m_ImageType = eImageType.itBMP
            Else
                m_ImageType = eImageType.itUNKNOWN
            End If

            If (m_ImageType <> eImageType.itUNKNOWN) Then
                m_Width = bmp.Width
                m_Height = bmp.Height
            End If

        Catch ex As Exception
            ' Something unexpected - leave props zeroed

        Finally
            'dispose of everything as it is no longer checked by this point
            If Not (bmp Is Nothing) Then bmp.Dispose()
            If Not (fs Is Nothing) Then fs.Close()
            bmp = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads the start of the file and parses the header bytes itself. There is no Try, so a
    ''' missing or locked file raises to the caller.
    ''' </summary>
    Public Sub ReadImageInfo(ByRef sFileName As String)
        ' A VB array bound is the last index, so this buffer holds 65536 bytes.
        Dim bBuffer(BUFFERSIZE) As Byte
        Dim iFileHandle As Short
        Dim loopIndex As Integer

        ' resets
        m_Width = 0
        m_Height = 0
        m_Depth = 0
        m_ImageType = eImageType.itUNKNOWN

        ' check header (not 100% but should be good enough)
        iFileHandle = CType(FreeFile(), Short)
        FileOpen(iFileHandle, sFileName, OpenMode.Binary)
        ' Binary-mode positions are 1-based, so position 1 reads from the first byte of the file.
        FileGet(iFileHandle, bBuffer, 1)
        FileClose(iFileHandle)

        ' PNG: the 4 first bytes (ansi values): 137 80 78 71
        ' followed by the string IHDR at image first chunk (normally chunk 1)
        ' dimensions, 8 bytes following above chunk info: width=18;height=22
        ' color model (must widen to byte), 1 byte at 25:
        ' 0 grayscale --> bpp=1byte --> depth=value stored in 1 byte 
        ' 2 RGB --> bpp=3bytes --> depth=24
        ' 3 indexed color --> bpp=1byte --> depth=8
        ' 4 grayscale + alpha --> bpp = 2bytes --> depth=2*value stored in 1 byte
        ' 6 RGB + alpha --> bpp = 4bytes --> depth=32
        If bBuffer(0) = 137 And bBuffer(1) = 80 And bBuffer(2) = 78 Then
            ' png file format
            m_ImageType = eImageType.itPNG
            ' Byte 24 is the bit depth per channel, so depth = bit depth * channels. For example,
            ' 8-bit RGB gives 24 and 8-bit RGB + alpha gives 32.
            Select Case bBuffer(25)
                Case 0
                    m_Depth = bBuffer(24)
                Case 2
                    m_Depth = bBuffer(24) * 3
                Case 3
                    m_Depth = 8
                Case 4
                    m_Depth = bBuffer(24) * 2
                Case 6
                    m_Depth = bBuffer(24) * 4
                Case Else
                    m_ImageType = eImageType.itUNKNOWN
            End Select
            If m_ImageType <> eImageType.itUNKNOWN Then
                ' Only the low two bytes of each four-byte big-endian field are read, so values
                ' range from 0 to 65535. Bytes 18=1 and 19=0 give a width of 256.
                m_Width = Mult(bBuffer(19), bBuffer(18))
                m_Height = Mult(bBuffer(23), bBuffer(22))
            End If
        End If

        ' The first bytes 137, 71 and 66 differ, so at most one of the PNG, GIF and BMP blocks
        ' matches.
        If bBuffer(0) = 71 And bBuffer(1) = 73 And bBuffer(2) = 70 Then
            ' GIF file format
            m_ImageType = eImageType.itGIF
            m_Width = Mult(bBuffer(6), bBuffer(7))
            m_Height = Mult(bBuffer(8), bBuffer(9))
            ' Low three bits of the packed byte plus one, so a packed byte of 0xF7 gives 8.
            m_Depth = CType((bBuffer(10) And 7) + 1, Byte)
        End If

        If bBuffer(0) = 66 And bBuffer(1) = 77 Then
            ' Windows/OS/2 Bitmap Format
            m_ImageType = eImageType.itBMP
            ' Little-endian, low two bytes of each four-byte field. Byte 28 is the bits-per-pixel
            ' field.
            m_Width = Mult(bBuffer(18), bBuffer(19))
            m_Height = Mult(bBuffer(22), bBuffer(23))
            m_Depth = bBuffer(28)
        End If

        If (m_ImageType = eImageType.itUNKNOWN) Then
            ' extended check to see if its JPEG
            ' SOI Marker
            While Not ((bBuffer(loopIndex) = &HFF And bBuffer(loopIndex + 1) = &HD8 And _
               bBuffer(loopIndex + 2) = &HFF) Or loopIndex >= BUFFERSIZE - 10)
                loopIndex = loopIndex + 1
            End While
            ' Moves onto the FF that starts the first marker after the start-of-image bytes.
            loopIndex = loopIndex + 2

            If loopIndex >= BUFFERSIZE - 10 Then
                ' reached end of buffer, couldn't find any info (most likely not jpeg)
                Exit Sub
            End If

            ' find familly 0xFFCn excepted 0xFFC4, 0xFFC8, 0xFFCC
            ' sof marker is relative to first chunk position. It's not fixed
            Do
                ' A run of FF bytes is padding, so the marker is the last FF before a non-FF byte.
                While Not (bBuffer(loopIndex) = &HFF And Not bBuffer(loopIndex + 1) = &HFF)
                    loopIndex = loopIndex + 1
                    If loopIndex >= BUFFERSIZE - 10 Then
                        Exit Sub
                    End If
                End While

                loopIndex = loopIndex + 1
                Select Case bBuffer(loopIndex)
                    ' These are the frame-header markers. C4, C8 and CC carry other data.
                    Case &HC0 To &HC3, &HC5 To &HC7, &HC9 To &HCB, &HCD To &HCF
                        Exit Do
                    Case Else
                        ' Jumps over the segment by its big-endian length. Length bytes 00 10 skip
                        ' 16.
                        loopIndex = loopIndex + Mult(bBuffer(loopIndex + 2), bBuffer(loopIndex + 1))
                        If loopIndex >= BUFFERSIZE - 10 Then
                            Exit Sub
                        End If
                End Select
            Loop

            m_ImageType = eImageType.itJPEG
            ' After the marker come length (2), precision (1), height (2), width (2) and component
            ' count (1).
            m_Height = Mult(bBuffer(loopIndex + 5), bBuffer(loopIndex + 4))
            m_Width = Mult(bBuffer(loopIndex + 7), bBuffer(loopIndex + 6))
            ' Components * 8, so 3 components give 24 and 1 gives 8.
            m_Depth = CType(bBuffer(loopIndex + 8) * 8, Byte)
        End If
    End Sub

    ' utility function to reverse the Intel/Motorola 
    ' word format that JPEG/Windows Bitmap file types use
    Private Function Mult(ByRef lsb As Byte, ByRef msb As Byte) _
           As Integer
        ' The sum is an Integer, so it ranges from 0 to 65535. For example, lsb 0x20 and msb 0x03
        ' give 32 + 768 = 800.
        Return lsb + msb * 256
    End Function

    Public Enum eImageType
        ''' <summary>
        ''' The value both read methods reset to and keep when detection fails.
        ''' </summary>
        itUNKNOWN = 0
        itGIF = 1
        itJPEG = 2
        itPNG = 3
        itBMP = 4
    End Enum

End Class
