Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.io
Imports System.Runtime.InteropServices


Module modTiff
    ''' <summary>
    ''' Each byte becomes the character with the same code, 0 to 255; an empty array or a leading
    ''' zero byte gives "".
    ''' </summary>
    Private Function BytesToString(ByVal message() As Byte) As String
        ' Takes a sstring of bytes(null-terminated) and turns it into a VB String
        ' pre: message is a array of Bytes, format matching that used in card 
        '      message used here to extract strings containing enough room for trailing nulls
        ' post: returns string containing all characters successfully mapped to
        '       ascii from message
        Dim retval As String, count As Integer

        retval = "" ' initialise to empty

        For count = 0 To message.Length - 1 ' cycle through characters
            If message(count) = 0 Then Exit For ' breaks loop if a null encountered
            retval &= Convert.ToChar(message(count)) ' add the character to the string
        Next

        BytesToString = retval ' returns string of found characters

    End Function

    Private Function ReadTagBytes(ByVal reader As BinaryReader, ByVal entry As TiffTag) As Byte()
        ' Reads the bytes a tag points to, limited to what remains in the stream
        reader.BaseStream.Seek(entry.data, IO.SeekOrigin.Begin)
        ' The length is cut to the bytes left after the seek, and to 0 when the offset lies past
        ' the end, so a bad count or offset yields a short or empty array.
        Return reader.ReadBytes(CInt(Math.Max(0L, Math.Min(entry.count, reader.BaseStream.Length - reader.BaseStream.Position))))
    End Function

    ''' <summary>
    ''' Optional outputs change only when the file holds the matching tag; otherwise the caller's
    ''' values stay. memoryLocation must already be allocated.
    ''' </summary>
    Public Sub ReadTiff(ByRef filename As String, ByRef memoryLocation() As Integer, Optional ByRef pixelsPerLine As Integer = 0, Optional ByRef linesPerFrame As Integer = 0, Optional ByRef description As String = Nothing, Optional ByRef software As String = Nothing, Optional ByRef creation As String = Nothing)
        ' Reads datafile TIFF file at location named 'filename' to memorylocation
        ' pre: filename is a string containing full path to image location
        '      memory location() is an integer array of size FrameSize (a common event argument for scans)
        ' post: values in filename are transfered to memorylocations (all values)
        '       pixelsperline and linesperframe have been updated to reflect values defined in file <-declared as byref for now (till soft)

        Dim DataStream As BinaryReader
        Dim index As Integer, location As Integer
        ' With zero tags the loop below does not run, since NumberOfTags - 1 is worked out as
        ' Integer and gives -1.
        Dim NumberOfTags As UInt16, TiffEntry As TiffTag   ' tag read from file
        Dim description_tiffEntry As TiffTag ' temporary to hold description tag
        Dim software_tiffEntry As TiffTag ' temporary to hold software tag
        Dim creation_tiffEntry As TiffTag ' temporary to hold creation tag

        'Make sure count is set to some junk value
        description_tiffEntry.count = -1
        ' A count of -1 marks a tag not seen; the later checks also skip a count of 0.
        software_tiffEntry.count = -1
        creation_tiffEntry.count = -1

        'We let the OS handle the opening of the file for us. If we were doing a lot more with the
        'filedata, we might want to put it in a FileStream
        DataStream = New BinaryReader(File.Open(filename, FileMode.Open, FileAccess.Read), System.Text.Encoding.BigEndianUnicode)

        'make sure that the stream can read bytes
        If DataStream.BaseStream.CanRead Then
            'Move to the location of the pointer to the tags. This is located at byte 4. The data located at
            ' byte 4 is a Uint32 value, but it is stored backwards(little endian order), so you must shift and
            ' add to find its value.
            location = 8

            'read the first eight bytes of the header
            Dim bufferIn As Byte() = DataStream.ReadBytes(location)
            ' The first IFD offset is assembled little-endian from header bytes 4 to 7; bytes 00
            ' 10 00 00 give 4096.
            location = CInt(bufferIn(4)) + (CInt(bufferIn(5)) << 8) + (CInt(bufferIn(6)) << 16) + (CInt(bufferIn(7)) << 24)

            'move to the location of the tags
            DataStream.BaseStream.Seek(location, IO.SeekOrigin.Begin)

            'Get the number_of_tags by reading two bytes into a UInt16 variable. Very easy with
            ' the binary reader.
            NumberOfTags = DataStream.ReadUInt16()

            'Now we can loop through the tags and output their values
            For index = 0 To NumberOfTags - 1
                'Get the tag. 
                TiffEntry.IDcode = DataStream.ReadUInt16()
                ' BinaryReader always reads numbers little-endian; the encoding passed when
                ' opening affects character reads only, and none are used here.
                TiffEntry.type = DataStream.ReadUInt16()
                ' Each IFD entry is 12 bytes: tag and type of 2 bytes each, a 4-byte count, and a
                ' 4-byte field holding the value itself when it fits and an offset otherwise.
                TiffEntry.count = DataStream.ReadInt32()
                TiffEntry.data = DataStream.ReadInt32()

                Select Case TiffEntry.IDcode
                    Case 256 'Image Width - PIXELS PER LINE
                        ' WriteTiff stores width and height as type 4 with count 1, so the data
                        ' field is the value itself.
                        pixelsPerLine = TiffEntry.data

                    Case 257 'Image Height - LINES PER FRAME
                        linesPerFrame = TiffEntry.data

                    ' Tags 270, 305 and 306 are the TIFF description, software and date tags. Only
                    ' the entries are kept here; their text is read after the loop because seeking
                    ' to it would move the stream off the IFD.
                    Case 270
                        description_tiffEntry = TiffEntry

                    Case 305
                        software_tiffEntry = TiffEntry

                    Case 306
                        creation_tiffEntry = TiffEntry

                End Select

            Next index

            'if a description is defined then read information
            If description_tiffEntry.count > 0 Then
                ' Strings written by WriteTiff are space-padded, so "abc" in a 32-byte field reads
                ' back as "abc" followed by 28 spaces.
                description = BytesToString(ReadTagBytes(DataStream, description_tiffEntry))
            End If

            'if a software field is defined then read information
            If software_tiffEntry.count > 0 Then
                software = BytesToString(ReadTagBytes(DataStream, software_tiffEntry))
            End If

            'if a creation field is defined then read information
            If creation_tiffEntry.count > 0 Then
                creation = BytesToString(ReadTagBytes(DataStream, creation_tiffEntry))
            End If

            'Move to Actual Data
            location = 8
            DataStream.BaseStream.Seek(location, IO.SeekOrigin.Begin)

            ' Reads no more values than the array holds. Without width or height tags the caller's
            ' values are used, and with the defaults of 0 nothing is read. 512 x 512 means 262144
            ' values from 524288 bytes.
            Dim pixelCount As Long = Math.Min(CLng(pixelsPerLine) * CLng(linesPerFrame), CLng(memoryLocation.Length))
            For index = 0 To CInt(pixelCount) - 1
                ' ReadUInt16 keeps each value within 0 to 65535, so the Integer array never
                ' receives negative pixels.
                memoryLocation(index) = DataStream.ReadUInt16()
            Next index
            ' close stream
            DataStream.Close()
        End If

    End Sub

    ''' <summary>
    ''' Type codes follow TIFF: 2 ASCII, 3 SHORT, 4 LONG, 5 RATIONAL. A data of -1 marks a value
    ''' WriteTiff fills in before writing.
    ''' </summary>
    Private Function DefaultTiffTags() As TiffTags
        'pre: nil
        'post: all fields of TiffTags are set to reasonable first-tier values
        With DefaultTiffTags
            ' Must equal the number of SendTiffTagToByteArray calls in WriteTiff, because it is
            ' written as the IFD entry count and readers walk exactly that many 12-byte entries.
            .entries = 19
            With .NewSubfileType
                .IDcode = &HFE
                .type = 4
                .count = 1
                .data = 0
            End With
            With .ImageWidth
                .IDcode = &H100
                .type = 4
                .count = 1
                .data = -1
            End With
            With .ImageLength
                .IDcode = &H101
                .type = 4
                .count = 1
                .data = -1
            End With
            With .BitsPerSample
                .IDcode = &H102
                .type = 3
                .count = 1
                .data = 16
            End With
            With .Compression
                .IDcode = &H103
                .type = 3
                .count = 1
                ' 1 means no compression; ReadTiff copies raw 16-bit values and depends on it.
                .data = 1
            End With
            With .PhotometricInterpretation
                .IDcode = &H106
                .type = 3
                .count = 1
                .data = 1
            End With
            With .ImageDescription
                .IDcode = &H10E
                .type = 2
                .count = 0
                .data = -1
            End With
            With .StripOffsets
                .IDcode = &H111
                .type = 4
                .count = 1
                ' 8 is where the pixel data begins.
                .data = 8 'Assume no Description
            End With
            With .RowsPerStrip
                .IDcode = &H116
                .type = 4
                .count = 1
                .data = -1
            End With
            With .StripByteCounts
                .IDcode = &H117
                .type = 4
                .count = 1
                .data = -1
            End With
            With .XResolution
                .IDcode = &H11A
                .type = 5
                .count = 1
                .data = -1
            End With
            With .YResolution
                .IDcode = &H11B
                .type = 5
                .count = 1
                .data = -1
            End With
            With .ResolutionUnit
                .IDcode = &H128
                .type = 3
                .count = 1
                .data = 2
            End With
            With .Software
                .IDcode = &H131
                .type = 2
                .count = 22
                .data = -1
            End With
            With .DateTime
                .IDcode = &H132
                .type = 2
                .count = 20
                .data = -1
            End With
            With .Predictor
                .IDcode = &H13D
                .type = 3
                .count = 1
                .data = 1
            End With
            With .UIC1Tag
                .IDcode = &H835C
                .type = 4
                ' 21 matches the ID/value pairs SendUIC1TagsToByteArray writes; WriteTiff advances
                ' by count * 8, so changing one without the other misplaces the IFD.
                .count = 21
                .data = -1
            End With
            With .UIC2Tag
                .IDcode = &H835D
                .type = 5
                .count = 0
                .data = -1
            End With
            With .UIC3Tag
                .IDcode = &H835E
                .type = 5
                .count = 0
                .data = -1
            End With
        End With
    End Function

    ''' <summary>
    ''' Every field left at -1 here is replaced by an offset in WriteTiff before writing.
    ''' </summary>
    Private Function DefaultUIC1Tags() As UIC1Tags
        'pre: nil
        'post: all fields of UIC1Tags are set to reasonable first-tier values
        With DefaultUIC1Tags
            With .AutoScale
                .IDcode = 0
                .data = 0
            End With
            With .MinScale
                .IDcode = 1
                .data = 0
            End With
            With .MaxScale
                .IDcode = 2
                .data = 65535
            End With
            With .SpatialCalibration
                .IDcode = 3
                .data = 1
            End With
            With .XCalibration
                .IDcode = 4
                .data = -1
            End With
            With .YCalibration
                .IDcode = 5
                .data = -1
            End With
            With .CalibrationUnits
                .IDcode = 6
                .data = -1
            End With
            With .Name
                .IDcode = 7
                .data = -1
            End With
            With .ThreshState
                .IDcode = 8
                .data = 0
            End With
            With .ThreshStateRed
                .IDcode = 9
                .data = 255
            End With
            With .ThreshStateGreen
                .IDcode = 11
                .data = 0
            End With
            With .ThreshStateBlue
                .IDcode = 12
                .data = 0
            End With
            With .ThreshStateLo
                .IDcode = 13
                .data = 0
            End With
            With .ThreshStateHi
                .IDcode = 14
                .data = 65535
            End With
            With .Zoom
                .IDcode = 15
                .data = 100
            End With
            With .CreateTime
                .IDcode = 16
                .data = -1
            End With
            With .LastSavedTime
                .IDcode = 17
                .data = -1
            End With
            With .currentBuffer
                .IDcode = 18
                .data = 0
            End With
            With .StandardLUT
                .IDcode = 26
                .data = 0
            End With
            With .AbsoluteZ
                .IDcode = 40
                .data = -1
            End With
            With .AbsoluteZValid
                .IDcode = 41
                .data = -1
            End With
        End With
    End Function

    Private Sub SendStringToByteArray(ByRef Bytes() As Byte, ByRef StringToSend As String, ByVal startingIndex As Integer, ByVal length As Integer)
        ' Converts a string into a null terminated set of bytes
        'pre: message is a string
        '      Bytes is a byte array
        '      length is an number holding the maximum number of bytes allowed for the message string
        'post:Bytes holds the converted string
        '      StringToSend has the string equivilent
        Dim c() As Char = StringToSend.ToCharArray, index As Integer

        ' Up to length characters are copied, but the last byte then becomes the terminator, so at
        ' most length - 1 survive; a 40-character string in 32 bytes keeps its first 31.
        For index = 0 To Math.Min(length - 1, c.Length - 1)
            Bytes(startingIndex + index) = Asc(c(index))
        Next
        ' Pads up to the byte before the terminator; text of length - 1 characters or more gets no
        ' padding.
        For index = c.Length To length - 2
            Bytes(startingIndex + index) = &H20 ' the space character
        Next
        ' Bytes must have room for startingIndex + length elements.
        Bytes(startingIndex + length - 1) = 0 'null terminator

    End Sub

    Private Sub SendBytesToByteArray(ByRef Bytes() As Byte, ByRef BytesToSend() As Byte, ByVal startingIndex As Integer, ByVal length As Integer)
        'Converts Bytes into Byte string in order
        ' pre: BytesToSend and Bytes are byte arrays
        '       length is the maximum number of bytes to transfer
        'post: Bytes has been put into byte array

        Dim index As Integer

        ' Copies the shorter of length and the source; field bytes beyond a shorter source keep
        ' their previous values.
        For index = 0 To Math.Min(length - 1, BytesToSend.Length - 1)
            Bytes(startingIndex + index) = BytesToSend(index)
        Next
    End Sub

    ''' <summary>
    ''' Writes the low 32 bits low byte first: 0x12345 becomes 45 23 01 00, and -1 becomes FF FF FF
    ''' FF because the shift keeps the sign bits and each byte is masked.
    ''' </summary>
    Private Sub SendLongToByteArray(ByRef Bytes() As Byte, ByVal LongToSend As Long, ByVal startingIndex As Integer)
        'Converts integer to little-endian
        'pre: LongToSend is an Int32
        ' post: LongToSend bytes are put little endian into Bytes

        Bytes(startingIndex) = LongToSend And &HFF : LongToSend >>= 8
        Bytes(startingIndex + 1) = LongToSend And &HFF : LongToSend >>= 8
        Bytes(startingIndex + 2) = LongToSend And &HFF : LongToSend >>= 8
        Bytes(startingIndex + 3) = LongToSend And &HFF

    End Sub
    ''' <summary>
    ''' This overload takes the pixel values; the Short one below takes the IFD entry count.
    ''' </summary>
    Private Sub SendShortToByteArray(ByRef Bytes() As Byte, ByVal ShortToSend As UInt16, ByVal startingIndex As Integer)
        'Converts integer to little-endian
        'pre: ShortToSend is an Int16
        ' post: LongToSend bytes are put little endian into Bytes

        Bytes(startingIndex) = ShortToSend And &HFF : ShortToSend >>= 8
        Bytes(startingIndex + 1) = ShortToSend And &HFF

    End Sub
    Private Sub SendShortToByteArray(ByRef Bytes() As Byte, ByVal ShortToSend As Short, ByVal startingIndex As Integer)
        'Converts integer to little-endian
        'pre: ShortToSend is an Int16
        ' post: LongToSend bytes are put little endian into Bytes

        Bytes(startingIndex) = ShortToSend And &HFF : ShortToSend >>= 8
        Bytes(startingIndex + 1) = ShortToSend And &HFF

    End Sub

    ''' <summary>
    ''' One 12-byte IFD entry, little-endian: tag, type, count, then value or offset. Only the low
    ''' 32 bits of count and data are written.
    ''' </summary>
    Private Sub SendTiffTagToByteArray(ByRef Bytes() As Byte, ByVal TiffTagToSend As TiffTag, ByVal startingIndex As Integer)
        ' Sends TiffTag to bytearray
        ' pre: TiffTagToSend contains the TiffTag
        ' post: Bytes holds belonging TiffTag information

        Bytes(startingIndex) = TiffTagToSend.IDcode And &HFF
        Bytes(startingIndex + 1) = (TiffTagToSend.IDcode >> 8) And &HFF
        Bytes(startingIndex + 2) = TiffTagToSend.type And &HFF
        Bytes(startingIndex + 3) = (TiffTagToSend.type >> 8) And &HFF
        Bytes(startingIndex + 4) = TiffTagToSend.count And &HFF
        Bytes(startingIndex + 5) = (TiffTagToSend.count >> 8) And &HFF
        Bytes(startingIndex + 6) = (TiffTagToSend.count >> 16) And &HFF
        Bytes(startingIndex + 7) = (TiffTagToSend.count >> 24) And &HFF
        Bytes(startingIndex + 8) = TiffTagToSend.data And &HFF
        Bytes(startingIndex + 9) = (TiffTagToSend.data >> 8) And &HFF
        Bytes(startingIndex + 10) = (TiffTagToSend.data >> 16) And &HFF
        Bytes(startingIndex + 11) = (TiffTagToSend.data >> 24) And &HFF

    End Sub

    ''' <summary>
    ''' Each item is a 4-byte ID followed by a 4-byte value, 8 bytes per item, in the fixed order
    ''' below; the UIC1 entry's count describes exactly this run.
    ''' </summary>
    Private Sub SendUIC1TagsToByteArray(ByRef Bytes() As Byte, ByVal UIC1TagsToSend As UIC1Tags, ByVal startingIndex As Integer)

        ' Sends UIC1Tags to bytearray
        ' pre: UIC1TagsToSend contains the UIC1 tags
        ' post: Bytes holds belonging UIC1 tag information

        Dim bytesToWrite As Integer 'number of bytes written to byte array
        bytesToWrite = startingIndex

        SendLongToByteArray(Bytes, UIC1TagsToSend.AutoScale.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.AutoScale.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.MinScale.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.MinScale.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.MaxScale.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.MaxScale.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.SpatialCalibration.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.SpatialCalibration.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.XCalibration.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.XCalibration.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.YCalibration.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.YCalibration.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.CalibrationUnits.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.CalibrationUnits.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.Name.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.Name.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshState.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshState.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateRed.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateRed.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateGreen.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateGreen.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateBlue.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateBlue.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateLo.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateLo.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateHi.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.ThreshStateHi.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.Zoom.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.Zoom.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.CreateTime.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.CreateTime.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.LastSavedTime.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.LastSavedTime.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.currentBuffer.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.currentBuffer.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.StandardLUT.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.StandardLUT.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.AbsoluteZ.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.AbsoluteZ.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

        SendLongToByteArray(Bytes, UIC1TagsToSend.AbsoluteZValid.IDcode, bytesToWrite)
        SendLongToByteArray(Bytes, UIC1TagsToSend.AbsoluteZValid.data, bytesToWrite + 4)
        bytesToWrite = bytesToWrite + 8

    End Sub

    Public Sub WriteTiff(ByRef filename As String, ByRef software As String, ByRef creation As String, ByRef description As String, ByVal buffer() As Integer, ByVal pixelsPerLine As Integer, ByVal linesPerFrame As Integer)
        ' Writes datafile TIFF file at location named 'filename' to memorylocation
        ' pre: filename is a string containing full path to image location
        '       all parameters set relative to canvas data (buffer, lines, etc.)
        ' post: memory values are transfered to file named filename

        ' Notes: Currently, imports canvas structure information to format file correctly
        '         The noteworthy exception is linesPerFrame which corresponds to the rows
        '            per strip field and the strip byte count field

        Dim DataStream As BinaryWriter
        Dim Current_Index As Int32           'holds place in bytes
        Dim index As Integer
        Dim bytes As Byte()
        Dim strips As Integer
        Dim TiffTagSet As TiffTags
        Dim UIC1TagSet As UIC1Tags

        TiffTagSet = DefaultTiffTags()
        UIC1TagSet = DefaultUIC1Tags()

        'Set up array for transfer
        ReDim bytes(2 * pixelsPerLine * linesPerFrame + 100000)

        'Set up initial variables
        TiffTagSet.ImageWidth.data = pixelsPerLine
        TiffTagSet.ImageLength.data = linesPerFrame

        ' Holds linesPerFrame until the strip loop, which counts down the remaining rows from it.
        TiffTagSet.RowsPerStrip.data = linesPerFrame

        ' Right for a single strip; with several strips this field is replaced by the offset of
        ' the counts table.
        TiffTagSet.StripByteCounts.data = pixelsPerLine * linesPerFrame * 2

        'We let the OS handle the opening of the file for us. If we were doing a lot more with the 'filedata, we might want to put it in a FileStream

        Try

            ' The folder is the part of filename before the last folder separator; a name without
            ' one is written to the current folder.
            If filename.Contains(IO.Path.DirectorySeparatorChar) AndAlso _
                    Not Directory.Exists(filename.Substring(0, filename.LastIndexOf(IO.Path.DirectorySeparatorChar))) Then
                Directory.CreateDirectory(filename.Substring(0, filename.LastIndexOf(IO.Path.DirectorySeparatorChar)))
            End If

            ' An existing file is overwritten, as the T-series XML is; a failure to open goes to
            ' the caller.
            DataStream = New BinaryWriter(New FileStream(filename, FileMode.Create))
        Catch
            Throw
        End Try

        ' Writes initial 8 bytes telling where to put IFD data
        ' 8 bytes conists of A. b-e endian check and magic number
        '  and B. the location of the bytes in the file past the start
        bytes(0) = 73  'little-endian check
        bytes(1) = 73  '"
        bytes(2) = 42  'magic number
        bytes(3) = 0   '"
        ' Pixel data starts right after the 8-byte header; ReadTiff and the strip offsets both
        ' count on this.
        Current_Index = 8

        ' Sends Data to File
        ' Currently using payload over IFD and pushing IFD at the end of the file
        For index = 0 To pixelsPerLine * linesPerFrame - 1
            ' CUShort throws OverflowException outside 0 to 65535, so buffer must hold only 16-bit
            ' values, at least pixelsPerLine * linesPerFrame of them.
            SendShortToByteArray(bytes, CUShort(buffer(index)), Current_Index)
            Current_Index += 2
        Next index

        'Puts IFD at end of file
        Do While Current_Index Mod 4 > 0
            Current_Index += 1
        Loop ' finds appropriate place to store IFD


        With TiffTagSet
            ' Strips hold 8 rows each, rounded up; for example 20 lines gives 3 strips of 8, 8 and
            ' 4 rows. With 8 lines or fewer there is one strip, so its offset and byte count fit
            ' in the tag's own value field and no tables are written.
            strips = (linesPerFrame + 7) \ 8
            If strips = 1 Then 'no strip offsets and bytecounts allocation necessary
                .StripOffsets.data = 8

                .StripOffsets.count = 1

                .StripByteCounts.data = pixelsPerLine * linesPerFrame * 2

                .StripByteCounts.count = 1

            Else
                Dim offsets, rows, strip As Integer

                ' With several strips, StripOffsets and StripByteCounts point to two tables of
                ' 4-byte entries: offsets at the aligned end of the pixels, counts directly after.
                .StripOffsets.data = Current_Index

                .StripOffsets.count = strips

                offsets = .StripOffsets.count * 4

                .StripByteCounts.data = Current_Index + offsets

                .StripByteCounts.count = strips

                rows = .RowsPerStrip.data

                For strip = 0 To .StripOffsets.count - 1


                    If rows >= 8 Then

                        ' Strip k starts at 8 + k * 8 rows * pixelsPerLine * 2 bytes; with 512
                        ' pixels per line, strip 2 starts at 8 + 2 * 8192 = 16392. This holds
                        ' because the pixels are written contiguously from byte 8.
                        bytes(Current_Index) = (8 + 8 * pixelsPerLine * 2 * strip) And &HFF
                        bytes(Current_Index + 1) = ((8 + 8 * pixelsPerLine * 2 * strip) >> 8) And &HFF
                        bytes(Current_Index + 2) = ((8 + 8 * pixelsPerLine * 2 * strip) >> 16) And &HFF
                        bytes(Current_Index + 3) = ((8 + 8 * pixelsPerLine * 2 * strip) >> 24) And &HFF

                        ' The matching byte count goes exactly offsets bytes further on, in the
                        ' counts table, so both tables fill in step while Current_Index walks only
                        ' the offsets table.
                        bytes(Current_Index + offsets) = (8 * pixelsPerLine * 2) And &HFF
                        bytes(Current_Index + offsets + 1) = ((8 * pixelsPerLine * 2) >> 8) And &HFF
                        bytes(Current_Index + offsets + 2) = ((8 * pixelsPerLine * 2) >> 16) And &HFF
                        bytes(Current_Index + offsets + 3) = ((8 * pixelsPerLine * 2) >> 24) And &HFF

                        Current_Index += 4
                        rows = rows - 8

                    Else

                        bytes(Current_Index) = (8 + 8 * pixelsPerLine * 2 * strip) And &HFF
                        bytes(Current_Index + 1) = ((8 + 8 * pixelsPerLine * 2 * strip) >> 8) And &HFF
                        bytes(Current_Index + 2) = ((8 + 8 * pixelsPerLine * 2 * strip) >> 16) And &HFF
                        bytes(Current_Index + 3) = ((8 + 8 * pixelsPerLine * 2 * strip) >> 24) And &HFF

                        ' The last strip holds the rows that remain; with 20 lines and 512 pixels
                        ' per line that is 4 * 1024 = 4096 bytes.
                        bytes(Current_Index + offsets) = (rows * pixelsPerLine * 2) And &HFF
                        bytes(Current_Index + offsets + 1) = ((rows * pixelsPerLine * 2) >> 8) And &HFF
                        bytes(Current_Index + offsets + 2) = ((rows * pixelsPerLine * 2) >> 16) And &HFF
                        bytes(Current_Index + offsets + 3) = ((rows * pixelsPerLine * 2) >> 24) And &HFF
                        Current_Index += 4
                    End If

                Next strip
                ' Skips the counts table, which was filled at a fixed distance ahead of the
                ' offsets table.
                Current_Index += offsets

            End If


            ' RowsPerStrip is set to 8 only after the strip loop, because the loop takes its
            ' starting row count from this field, which still holds linesPerFrame. The IFD then
            ' records 8 rows per strip, matching the strip tables.
            .RowsPerStrip.data = 8

            'Reserves 32 bytes for software output

            .Software.data = Current_Index
            ' Each string field is a fixed 32 bytes including the terminator, and the count is set
            ' to 32 to match, replacing the defaults.
            SendStringToByteArray(bytes, software, Current_Index, 32)
            Current_Index = Current_Index + 32
            .Software.count = 32

            'Reserves 32 bytes for creation date

            .DateTime.data = Current_Index
            SendStringToByteArray(bytes, creation, Current_Index, 32)
            Current_Index = Current_Index + 32
            .DateTime.count = 32

            'Reserves 32 bytes for description
            .ImageDescription.data = Current_Index
            SendStringToByteArray(bytes, description, Current_Index, 32)
            Current_Index = Current_Index + 32
            .ImageDescription.count = 32
            'Place resolution data here

            .XResolution.data = Current_Index
            ' A rational is two 4-byte little-endian numbers, numerator then denominator.
            SendBytesToByteArray(bytes, New Byte() {&H48, 0, 0, 0, 1, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8
            .YResolution.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {&H48, 0, 0, 0, 1, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8
            ' Calibration Data
            UIC1TagSet.XCalibration.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {&H63, 0, 0, 0, 1, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8
            UIC1TagSet.YCalibration.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {&H63, 0, 0, 0, 1, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8
            'Units For Calibration Data
            UIC1TagSet.CalibrationUnits.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {8, 0, 0, 0, &H6D, &H69, &H63, &H72, &H6F, &H6E, &H73, 0}, Current_Index, 12)
            Current_Index = Current_Index + 12
            'Name for stack data
            UIC1TagSet.Name.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {8, 0, 0, 0, &H43, &H6F, &H6E, &H74, &H6F, &H73, &H6F, 0}, Current_Index, 12)
            Current_Index = Current_Index + 12
            'Place holder for offset data
            UIC1TagSet.AbsoluteZ.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {0, 0, 0, 0, 0, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8
            'whether offset data is valid
            UIC1TagSet.AbsoluteZValid.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {1, 0, 0, 0}, Current_Index, 4)
            Current_Index = Current_Index + 4
            UIC1TagSet.CreateTime.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {0, 0, 0, 0, 0, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8

            UIC1TagSet.LastSavedTime.data = Current_Index
            SendBytesToByteArray(bytes, New Byte() {0, 0, 0, 0, 0, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8

            'UIC2Tag
            ' Defaults to zero entries
            .UIC2Tag.data = Current_Index
            .UIC2Tag.count = 1 ' otherwise, there is a problem--clearly!

            'UIC3Tag
            '  Defaults to zero entries
            SendBytesToByteArray(bytes, New Byte() {0, 0, 0, 0, 0, 0, 0, 0, _
                                                    0, 0, 0, 0, 0, 0, 0, 0, _
                                                    0, 0, 0, 0, 0, 0, 0, 0}, Current_Index, 24)
            Current_Index = Current_Index + 24
            ' Points at the 8-byte block written next, which sits directly before the UIC1 pairs.
            .UIC3Tag.data = Current_Index
            .UIC3Tag.count = 1

            'UIC1Tag
            ' Writes contents of UIC1Tags set
            SendBytesToByteArray(bytes, New Byte() {&H4D, 0, 0, 0, &H2B, 0, 0, 0}, Current_Index, 8)
            Current_Index = Current_Index + 8
            ' Points at the first ID/value pair, just past the 8-byte block above.
            .UIC1Tag.data = Current_Index
            SendUIC1TagsToByteArray(bytes, UIC1TagSet, Current_Index)
            ' Moves past the pairs: 21 * 8 = 168 bytes.
            Current_Index = Current_Index + (.UIC1Tag.count * 8)
        End With

        ' Writes the location of the IFD into bytes 4 to 7 of the header

        bytes(4) = Current_Index And &HFF
        bytes(5) = (Current_Index >> 8) And &HFF
        bytes(6) = (Current_Index >> 16) And &HFF
        bytes(7) = (Current_Index >> 24) And &HFF
        ' Writes number of entries in tiff header 2 bytes
        SendShortToByteArray(bytes, TiffTagSet.entries, Current_Index)
        Current_Index = Current_Index + 2
        ' Writes individual tiff tags 12 bytes each
        With TiffTagSet
            ' Entries go out in ascending tag-number order, which TIFF readers expect, and their
            ' number must equal entries; the IFD takes 2 + 19 * 12 = 230 bytes.
            SendTiffTagToByteArray(bytes, .NewSubfileType, Current_Index)
            Current_Index = Current_Index + 12
            SendTiffTagToByteArray(bytes, .ImageWidth, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .ImageLength, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .BitsPerSample, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .Compression, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .PhotometricInterpretation, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .ImageDescription, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .StripOffsets, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .RowsPerStrip, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .StripByteCounts, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .XResolution, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .YResolution, Current_Index)
            Current_Index = Current_Index + 12


            SendTiffTagToByteArray(bytes, .ResolutionUnit, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .Software, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .DateTime, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .Predictor, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .UIC1Tag, Current_Index)
            Current_Index = Current_Index + 12

            SendTiffTagToByteArray(bytes, .UIC2Tag, Current_Index)
            Current_Index = Current_Index + 12


            SendTiffTagToByteArray(bytes, .UIC3Tag, Current_Index)
            Current_Index = Current_Index + 12
        End With


        'Sends bytes to file
        SendBytesToByteArray(bytes, New Byte() {0, 0, 0, 0, 0}, Current_Index, 5)
        Current_Index = Current_Index + 5
        DataStream.Write(bytes, 0, Current_Index - 1)

        DataStream.Close()
    End Sub

    ''' <summary>
    ''' count and data are Long, but only 32 bits go to or come from the file.
    ''' </summary>
    Public Structure TiffTag

        Public IDcode, type As UInt16
        Public count, data As Long

    End Structure

    ''' <summary>
    ''' Field order does not set file order; the call order in WriteTiff does.
    ''' </summary>
    Public Structure TiffTags
        Public entries As Short

        Public NewSubfileType As TiffTag
        Public ImageWidth As TiffTag
        Public ImageLength As TiffTag
        Public BitsPerSample As TiffTag
        Public Compression As TiffTag
        Public PhotometricInterpretation As TiffTag
        Public ImageDescription As TiffTag
        Public StripOffsets As TiffTag
        Public RowsPerStrip As TiffTag
        Public StripByteCounts As TiffTag
        Public XResolution As TiffTag
        Public YResolution As TiffTag
        Public ResolutionUnit As TiffTag
        Public Software As TiffTag
        Public DateTime As TiffTag
        Public Predictor As TiffTag
        Public UIC1Tag As TiffTag
        Public UIC2Tag As TiffTag
        Public UIC3Tag As TiffTag

    End Structure

    Public Structure UIC1Tag
        'Consists of an ID code and a value
        Public IDcode As Long
        Public data As Long
    End Structure

    ''' <summary>
    ''' Write order is set by SendUIC1TagsToByteArray, not by this field order.
    ''' </summary>
    Public Structure UIC1Tags
        'Does not correspond one one TIFF tag, however, UIC1 line on TIFF file begins UICTag descriptors

        Dim AutoScale As UIC1Tag
        Dim MinScale As UIC1Tag
        Dim MaxScale As UIC1Tag
        Dim SpatialCalibration As UIC1Tag
        Dim XCalibration As UIC1Tag
        Dim YCalibration As UIC1Tag
        Dim CalibrationUnits As UIC1Tag
        Dim Name As UIC1Tag
        Dim ThreshState As UIC1Tag
        Dim ThreshStateRed As UIC1Tag
        Dim ThreshStateGreen As UIC1Tag
        Dim ThreshStateBlue As UIC1Tag
        Dim ThreshStateLo As UIC1Tag
        Dim ThreshStateHi As UIC1Tag
        Dim Zoom As UIC1Tag
        Dim CreateTime As UIC1Tag
        Dim LastSavedTime As UIC1Tag
        Dim currentBuffer As UIC1Tag
        Dim StandardLUT As UIC1Tag
        Dim AbsoluteZ As UIC1Tag
        Dim AbsoluteZValid As UIC1Tag

    End Structure

End Module
