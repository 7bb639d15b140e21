' Converts a Prairie View freehand line scan into a T-series by turning each scanned line into its
' own frame image, laid out on the bounding box of the freehand path. The three setter functions
' store the input XML path with its parsed document, the output XML path and the viewer executable
' path in fields and text boxes, and the button handlers fill them from file dialogs.
' GenerateViewTSeries needs the input and output paths set first. It reads the document that
' SetLineScanXML loaded, writes the new XML plus one TIFF per line and channel through ReadTiff
' and WriteTiff, and can then launch the viewer on the result. The large image buffers are fields
' reused for every frame and channel.
Imports System.Xml
Imports System.Text
Imports System.IO

Public Class frmMain

    ''' <summary>
    ''' Set only after SetLineScanXML has loaded and checked the file, so a non-Nothing value also
    ''' means m_docLineScanXML holds that same file's parsed document.
    ''' </summary>
    Private m_sLineScanXML As String
    Private m_docLineScanXML As XmlDocument
    ''' <summary>
    ''' Output XML path; the generated TIFFs go into the same directory and are named from its base
    ''' name.
    ''' </summary>
    Private m_sTSeriesXML As String
    ''' <summary>
    ''' Launched with the output XML once conversion finishes; Nothing means no launch.
    ''' </summary>
    Private m_sPrairieViewExecutablePath As String

    ''' <summary>
    ''' Freehand point coordinates of the sequence being converted, in document order; sample k of a
    ''' scanned line is placed at point k.
    ''' </summary>
    Private m_xValues() As Single
    Private m_yValues() As Single
    ''' <summary>
    ''' Four per-channel buffers indexed by channel number minus one; GenerateViewTSeries sizes each
    ''' to 4194304 entries, which is 2048 by 2048.
    ''' </summary>
    Private m_sourceImage(3)() As Integer
    ''' <summary>
    ''' Bounding-box image for one line, row-major with the box width as stride, where -1 marks
    ''' pixels no sample landed on; its 4194304 entries cap width times height.
    ''' </summary>
    Private m_destinationImage(4194303) As Integer

    ''' <summary>
    ''' Built from m_destinationImage with every -1 gap filled; this is the buffer WriteTiff saves.
    ''' </summary>
    Private m_processedImage(4194303) As Integer

    ''' <summary>
    ''' Both OK and Yes count as confirmation; all checks on the chosen file are left to
    ''' SetLineScanXML.
    ''' </summary>
    Private Sub btnLineScanXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLineScanXML.Click
        Const SOURCE_LINE_SCAN_XML_FILENAME_FILTER As String = "XML Image Series Metadata (*.xml)|*.xml|All Files (*.*)|*.*"

        Dim dialog As New OpenFileDialog


        dialog.RestoreDirectory = True
        dialog.CheckFileExists = True
        dialog.DefaultExt = ".xml"
        dialog.Filter = SOURCE_LINE_SCAN_XML_FILENAME_FILTER

        Dim result As DialogResult = dialog.ShowDialog

        If result = DialogResult.OK OrElse _
                result = Windows.Forms.DialogResult.Yes Then
            SetLineScanXML(dialog.FileName)
        End If
    End Sub

    Private Sub btnTSeriesXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTSeriesXML.Click
        Const DESTINATION_T_SERIES_XML_FILENAME_FILTER As String = "XML Image Series Metadata (*.xml)|*.xml|All Files (*.*)|*.*"

        Dim dialog As New SaveFileDialog

        ' The output XML is normally a new file, so existence is not required, and SetTSeriesXML
        ' stores the path without checking it.
        dialog.CheckFileExists = False
        dialog.DefaultExt = ".xml"
        dialog.Filter = DESTINATION_T_SERIES_XML_FILENAME_FILTER

        Dim result As DialogResult = dialog.ShowDialog

        If result = DialogResult.OK OrElse _
                result = Windows.Forms.DialogResult.Yes Then
            SetTSeriesXML(dialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' The chosen path goes to SetPrairieViewExecutablePath, which clears the stored path if the
    ''' file is missing.
    ''' </summary>
    Private Sub btnPrairieViewExecutablePath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrairieViewExecutablePath.Click
        Const PRAIRIE_VIEW_EXECUTABLE_PATH_FILENAME_FILTER As String = "Executable File (*.exe)|*.exe|All Files (*.*)|*.*"

        Dim dialog As New OpenFileDialog

        dialog.RestoreDirectory = True
        dialog.CheckFileExists = True
        dialog.DefaultExt = ".exe"
        dialog.Filter = PRAIRIE_VIEW_EXECUTABLE_PATH_FILENAME_FILTER

        Dim result As DialogResult = dialog.ShowDialog

        If result = DialogResult.OK OrElse _
                result = Windows.Forms.DialogResult.Yes Then
            SetPrairieViewExecutablePath(dialog.FileName)
        End If
    End Sub

    Private Sub btnGenerateViewTSeries_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGenerateViewTSeries.Click
        ' Runs the whole conversion and then asks for the viewer to be opened on the result.
        GenerateViewTSeries(openTSeries:=True)
    End Sub

    Public Function SetLineScanXML(ByVal filename As String) As Boolean
        ' Clears the current selection first, so any failure below leaves no line scan selected
        ' and GenerateViewTSeries does nothing.
        m_sLineScanXML = Nothing
        txtLineScanXML.Text = "Select a file -->"
        If Not File.Exists(filename) Then
            MsgBox("Source Line Scan XML file does not exist.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Spiral View")
            Return False
        End If
        m_docLineScanXML = New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities that the file refers to.
        m_docLineScanXML.XmlResolver = Nothing
        Try
            m_docLineScanXML.Load(filename)
        Catch
            MsgBox("Source Line Scan XML file is not a properly formatted XML file.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Spiral View")
            Return False
        End Try
        Dim scanNode As XmlNode
        scanNode = m_docLineScanXML.SelectSingleNode("/PVScan")
        If scanNode Is Nothing Then
            MsgBox("Source Line Scan XML file is not a Prairie View data set.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Spiral View")
            Return False
        End If
        Dim bFreehand As Boolean = False
        Dim sequenceNode As XmlNode
        Dim linescanDefinitionNode As XmlNode
        ' The file qualifies if any Sequence of type Linescan has a PVLinescanDefinition with at
        ' least one Freehand child; other sequences are skipped here and again during conversion.
        For Each sequenceNode In scanNode.SelectNodes("./Sequence")
            If (sequenceNode.Attributes("type") Is Nothing) Then
                Continue For
            ElseIf (sequenceNode.Attributes("type").Value <> "Linescan") Then
                Continue For
            End If
            linescanDefinitionNode = sequenceNode.SelectSingleNode("./PVLinescanDefinition")
            If (linescanDefinitionNode Is Nothing) Then
                Continue For
            ElseIf (linescanDefinitionNode.SelectNodes("./Freehand").Count <> 0) Then
                bFreehand = True
            End If
        Next sequenceNode
        If (Not bFreehand) Then
            MsgBox("Source Line Scan XML file doesn't contain any freehand linescan data.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Spiral View")
            Return False
        End If
        m_sLineScanXML = filename
        txtLineScanXML.Text = filename
        ' A default output path is derived only when none is set, so an output already chosen
        ' survives picking a new input.
        If (m_sTSeriesXML Is Nothing) Then
            SetTSeriesXML(Nothing)
        End If
        Return True
    End Function

    Public Function SetTSeriesXML(ByVal filename As String) As Boolean
        m_sTSeriesXML = Nothing
        txtTSeriesXML.Text = "Select a file -->"
        ' An empty name derives the output from the input path: C:\data\Linescan-001.xml gives
        ' C:\data\TSeries-001.xml, and scan.xml, which has neither spelling, gives
        ' scan-TSeries.xml in the same folder. Contains is case-sensitive, and Replace changes
        ' every occurrence.
        If (filename Is Nothing OrElse _
                filename.Length = 0) Then
            If (m_sLineScanXML Is Nothing OrElse _
                    m_sLineScanXML.Length = 0) Then
                Return False
            End If
            ' Directory part including its trailing separator; LastIndexOf returns -1 when there
            ' is no separator, which gives an empty prefix.
            Dim path As String = m_sLineScanXML.Substring(0, m_sLineScanXML.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            filename = m_sLineScanXML.Substring(m_sLineScanXML.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            If (filename.Contains("Linescan")) Then
                filename = filename.Replace("Linescan", "TSeries")
            ElseIf (filename.Contains("LineScan")) Then
                filename = filename.Replace("LineScan", "TSeries")
            Else
                filename = IO.Path.GetFileNameWithoutExtension(filename) + "-TSeries.xml"
            End If
            filename = path + filename
        ElseIf (Not filename.Contains(IO.Path.DirectorySeparatorChar)) Then
            If (m_sLineScanXML Is Nothing OrElse _
                    m_sLineScanXML.Length = 0) Then
                Return False
            End If
            Dim path As String = m_sLineScanXML.Substring(0, m_sLineScanXML.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
            filename = path + filename
        End If
        m_sTSeriesXML = filename
        txtTSeriesXML.Text = filename
        Return True
    End Function

    Public Function SetPrairieViewExecutablePath(ByVal filename As String) As Boolean
        m_sPrairieViewExecutablePath = Nothing
        txtPrairieViewExecutablePath.Text = "Select a file -->"
        ' Only Nothing selects the default install location; an empty string simply fails the
        ' existence check below.
        If (filename Is Nothing) Then
            filename = "C:\Program Files\Prairie\Prairie View\Prairie View.exe"
        End If
        If Not File.Exists(filename) Then
            MsgBox("Prairie View executable not found.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "Spiral View")
            Return False
        End If
        m_sPrairieViewExecutablePath = filename
        txtPrairieViewExecutablePath.Text = filename
        Return True
    End Function

    Public Sub GenerateViewTSeries(ByVal openTSeries As Boolean)
        ' Both paths must be set. The document is only read here, never reloaded, so it reflects
        ' the file as it was when selected.
        If (m_sLineScanXML Is Nothing) Then
            Return
        ElseIf (m_sTSeriesXML Is Nothing) Then
            Return
        End If
        Dim scanNode As XmlNode
        scanNode = m_docLineScanXML.SelectSingleNode("/PVScan")
        If (scanNode Is Nothing) Then
            Return
        End If

        Dim lineScanPath As String = m_sLineScanXML.Substring(0, m_sLineScanXML.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)

        Dim tseriesPath As String = m_sTSeriesXML.Substring(0, m_sTSeriesXML.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
        Dim tseriesFilename As String = m_sTSeriesXML.Substring(m_sTSeriesXML.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
        tseriesFilename = IO.Path.GetFileNameWithoutExtension(tseriesFilename)

        Dim cycle As Integer = 0

        ' Allocates the four channel buffers at 2048 by 2048 entries on every run.
        For i As Integer = 0 To 3
            ReDim m_sourceImage(i)(4194303)
        Next i


        ' The output file is created or overwritten before any sequence is examined, so a run with
        ' no convertible sequence still writes PVScan with only the laser configuration.
        Dim writer As New XmlTextWriter(m_sTSeriesXML, Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        writer.WriteStartDocument()

        'Write start of Scan node
        writer.WriteStartElement("PVScan")
        Dim attribute As XmlAttribute
        For Each attribute In scanNode.Attributes
            writer.WriteStartAttribute(Nothing, attribute.Name, Nothing)
            writer.WriteString(attribute.Value)
            writer.WriteEndAttribute()
        Next attribute
        'Write SystemConfiguration node
        writer.WriteStartElement("SystemConfiguration")
        writer.WriteStartElement("Lasers")
        Dim laserNode As XmlNode
        ' Only Laser attributes are carried over; other SystemConfiguration content and any
        ' children of Laser are not written.
        For Each laserNode In scanNode.SelectNodes("./SystemConfiguration/Lasers/Laser")
            writer.WriteStartElement("Laser")
            For Each attribute In laserNode.Attributes
                writer.WriteStartAttribute(Nothing, attribute.Name, Nothing)
                writer.WriteString(attribute.Value)
                writer.WriteEndAttribute()
            Next attribute
            writer.WriteEndElement()
        Next laserNode
        'Write End of Lasers node
        writer.WriteEndElement()
        'Write end of SystemConfiguration node
        writer.WriteEndElement()

        'Iterate over sequences in XML document
        Dim sequenceNode As XmlNode
        ' Each qualifying sequence becomes one output Sequence; cycle counts only these, so
        ' skipped sequences leave no gaps in the cycle numbers.
        For Each sequenceNode In scanNode.SelectNodes("./Sequence")

            If (sequenceNode.Attributes("type") Is Nothing) Then
                Continue For
            ElseIf (sequenceNode.Attributes("type").Value <> "Linescan") Then
                Continue For
            End If

            ' Ensure that linescan has a PVLinescanDefinition node
            Dim linescanDefinitionNode As XmlNode
            linescanDefinitionNode = sequenceNode.SelectSingleNode("./PVLinescanDefinition")
            If (linescanDefinitionNode Is Nothing) Then
                Continue For
            End If

            ' Ensure that linescan is a freehand linescan
            Dim freehandLinescans As XmlNodeList
            freehandLinescans = linescanDefinitionNode.SelectNodes("./Freehand")
            If (freehandLinescans Is Nothing OrElse _
                    freehandLinescans.Count = 0) Then
                Continue For
            End If

            Dim pointCount As Integer
            ' One point per Freehand node, each read from its x and y attributes.
            pointCount = freehandLinescans.Count


            'Find bounding box
            ReDim m_xValues(pointCount - 1)
            ReDim m_yValues(pointCount - 1)

            ' minX starts at 2048 and keeps the smallest x, while maxX starts at -1 and keeps the
            ' largest, so minX and minY are the lower corner of the bounding box. Coordinates are
            ' assumed to fall between 0 and 2048.
            Dim minX As Single = 1024 * 2
            Dim maxX As Single = -1
            Dim minY As Single = 1024 * 2
            Dim maxY As Single = -1

            Dim index As Integer = 0
            Dim pointNode As XmlNode
            For Each pointNode In freehandLinescans
                m_xValues(index) = CSng(pointNode.Attributes("x").Value)
                minX = Math.Min(minX, m_xValues(index))
                maxX = Math.Max(maxX, m_xValues(index))

                m_yValues(index) = CSng(pointNode.Attributes("y").Value)
                minY = Math.Min(minY, m_yValues(index))
                maxY = Math.Max(maxY, m_yValues(index))

                index = index + 1
            Next pointNode

            ' Box size in pixels, counting both ends. For x from 10.0 to 19.6, CInt(9.6) is 10, so
            ' width is 11. CInt rounds halves to even, so a span of 2.5 gives 2 + 1 = 3.
            Dim width As Integer = CInt(maxX - minX) + 1
            Dim height As Integer = CInt(maxY - minY) + 1

            writer.WriteStartElement("Sequence")
            ' Copies the sequence attributes, retyping the sequence as a T-series element and
            ' renumbering cycle from 0.
            For Each attribute In sequenceNode.Attributes
                writer.WriteStartAttribute(Nothing, attribute.Name, Nothing)
                Select Case attribute.Name
                    Case "type"
                        writer.WriteString("TSeries Timed Element")
                    Case "cycle"
                        writer.WriteString(cycle.ToString)
                    Case Else
                        writer.WriteString(attribute.Value)
                End Select
                writer.WriteEndAttribute()
            Next attribute

            Dim scanlinePeriod As Double
            Dim frameRelativeTime As Double
            Dim frameAbsoluteTime As Double
            Dim frameLabel As String
            Dim frameNode, fileNode, stateShardNode, keyNode As XmlNode
            ' frameIndex counts output frames across all source frames of this sequence, so
            ' numbering and timing run on from one source frame into the next.
            Dim frameIndex As Integer = 0
            For Each frameNode In sequenceNode.SelectNodes("./Frame")
                Dim sourceWidth As Integer
                Dim sourceHeight As Integer

                ' Start times come from the first source frame only; every output frame is offset
                ' from them by frameIndex scanline periods.
                If frameIndex = 0 Then
                    'Only once
                    frameRelativeTime = Val(frameNode.Attributes("relativeTime").Value)
                    frameAbsoluteTime = Val(frameNode.Attributes("absoluteTime").Value)
                End If
                ' A source frame's label is stamped on all of its output frames and file names.
                frameLabel = frameNode.Attributes("label").Value

                ' Records which of the four channels this frame has files for; only those channels
                ' get File elements and TIFFs.
                Dim channelPresent(3) As Boolean
                channelPresent(0) = False
                channelPresent(1) = False
                channelPresent(2) = False
                channelPresent(3) = False

                Dim channelName(3) As String
                Dim channelPreampID(3) As String
                Dim channelSoftware(3) As String
                Dim channelDescription(3) As String
                Dim channelCreation(3) As String

                For Each fileNode In frameNode.SelectNodes("./File")
                    Dim channelIndex As Integer
                    ' Channel numbers 1 to 4 map to array indexes 0 to 3.
                    channelIndex = CType(fileNode.Attributes("channel").Value, _
                                        Integer) - 1
                    channelPresent(channelIndex) = True

                    channelName(channelIndex) = fileNode.Attributes("channelName").Value
                    channelPreampID(channelIndex) = fileNode.Attributes("preAmpID").Value

                    ' Clearing first means a smaller image cannot leave data from an earlier frame
                    ' in the rest of the buffer.
                    Array.Clear(m_sourceImage(channelIndex), 0, 4194304)

                    Dim sourceName As String = lineScanPath + _
                        fileNode.Attributes("filename").Value
                    ' The code below uses sourceWidth as samples per line and sourceHeight as the
                    ' number of lines, for every channel of this frame, and the three channel text
                    ' fields as tags for the output TIFFs.
                    ReadTiff(sourceName, m_sourceImage(channelIndex), _
                        sourceWidth, sourceHeight, _
                        channelDescription(channelIndex), _
                        channelSoftware(channelIndex), _
                        channelCreation(channelIndex))
                Next fileNode

                stateShardNode = frameNode.SelectSingleNode("./PVStateShard")
                ' The first scanlinePeriod key wins; its value both spaces the output frame times
                ' and becomes each new frame's framePeriod.
                For Each keyNode In stateShardNode.SelectNodes("./Key")
                    If keyNode.Attributes("key").Value = "scanlinePeriod" Then
                        ' If a frame has no scanlinePeriod key, the period keeps the value from
                        ' the previous frame, or 0 for the first.
                        scanlinePeriod = Val(keyNode.Attributes("value").Value)
                        Exit For
                    End If
                Next keyNode

                ' Each row of the source image is one pass along the freehand path and becomes a
                ' separate output frame.
                For frameNum As Integer = 0 To sourceHeight - 1

                    'Write start of Frame node
                    writer.WriteStartElement("Frame")
                    writer.WriteStartAttribute(Nothing, "relativeTime", Nothing)
                    ' Example: relativeTime 1.5 on the first frame with a period of 0.002 gives
                    ' 1.5, 1.502 and 1.504 for frameIndex 0, 1 and 2.
                    writer.WriteString((frameRelativeTime + frameIndex * scanlinePeriod).ToString)
                    writer.WriteEndAttribute()
                    writer.WriteStartAttribute(Nothing, "absoluteTime", Nothing)
                    writer.WriteString((frameAbsoluteTime + frameIndex * scanlinePeriod).ToString)
                    writer.WriteEndAttribute()
                    writer.WriteStartAttribute(Nothing, "index", Nothing)
                    writer.WriteString((frameIndex + 1).ToString)
                    writer.WriteEndAttribute()
                    writer.WriteStartAttribute(Nothing, "label", Nothing)
                    writer.WriteString(frameLabel)
                    writer.WriteEndAttribute()

                    For channelIndex As Integer = 0 To 3
                        If (channelPresent(channelIndex)) Then
                            writer.WriteStartElement("File")
                            writer.WriteStartAttribute(Nothing, "channel", Nothing)
                            writer.WriteString((channelIndex + 1).ToString())
                            writer.WriteEndAttribute()
                            writer.WriteStartAttribute(Nothing, "channelName", Nothing)
                            writer.WriteString(channelName(channelIndex))
                            writer.WriteEndAttribute()
                            writer.WriteStartAttribute(Nothing, "preAmpID", Nothing)
                            writer.WriteString(channelPreampID(channelIndex))
                            writer.WriteEndAttribute()
                            ' Example: base name out, cycle 0, label A, channel 2 and frameIndex 4
                            ' give out_Cycle000_A_Ch2_000005.tif.
                            Dim filename As String = tseriesFilename + "_" + "Cycle" + Format(cycle, "000") + _
                                "_" + frameLabel + "_" + "Ch" + (channelIndex + 1).ToString + _
                                "_" + Format(frameIndex + 1, "000000") + ".tif"
                            writer.WriteStartAttribute(Nothing, "filename", Nothing)
                            writer.WriteString(filename)
                            writer.WriteEndAttribute()
                            writer.WriteEndElement()

                            Dim i, j As Integer

                            ' Marks every box pixel as a gap with -1, so a sample value below 0
                            ' would look the same as a gap.
                            For j = 0 To height - 1
                                For i = 0 To width - 1
                                    m_destinationImage((j * width) + i) = -1
                                Next i
                            Next j

                            'Copy source image into destination image
                            For index = 0 To sourceWidth - 1
                                ' Sample k of row frameNum goes to point k, offset by the box
                                ' corner; when two points round to the same pixel, the later
                                ' sample stays. Each line's sample count must not exceed the
                                ' number of freehand points, since index also reads the point
                                ' arrays.
                                m_destinationImage(CInt(m_yValues(index) - minY) * _
                                            width + _
                                        CInt(m_xValues(index) - minX)) = _
                                    m_sourceImage(channelIndex)((frameNum * sourceWidth) + index)
                            Next index

                            ' Only the width times height part used by this box is cleared.
                            Array.Clear(m_processedImage, 0, width * height)

                            Dim count As Integer
                            Dim average As Integer
                            Dim pixel As Integer
                            For j = 0 To height - 1
                                For i = 0 To width - 1

                                    ' Real samples pass through. A gap takes the integer mean of
                                    ' whichever of its eight neighbours are real samples, read
                                    ' from m_destinationImage so filled gaps never feed other
                                    ' gaps. Example: neighbours 100 and 151 give 251 \ 2 = 125; a
                                    ' gap with no sampled neighbour becomes 0.
                                    pixel = m_destinationImage((j * width) + i)
                                    If (pixel >= 0) Then
                                        m_processedImage((j * width) + i) = pixel
                                        Continue For
                                    End If

                                    count = 0
                                    average = 0

                                    ' Each neighbour test checks the box edges first, so no index
                                    ' wraps into the next row or falls outside the box.
                                    If (i > 0 AndAlso j > 0) Then
                                        pixel = m_destinationImage(((j - 1) * width) + (i - 1))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If
                                    If (j > 0) Then
                                        pixel = m_destinationImage(((j - 1) * width) + (i))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If
                                    If (i < width - 1 AndAlso j > 0) Then
                                        pixel = m_destinationImage(((j - 1) * width) + (i + 1))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If

                                    If (i > 0) Then
                                        pixel = m_destinationImage(((j) * width) + (i - 1))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If
                                    If (i < width - 1) Then
                                        pixel = m_destinationImage(((j) * width) + (i + 1))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If

                                    If (i > 0 AndAlso j < height - 1) Then
                                        pixel = m_destinationImage(((j + 1) * width) + (i - 1))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If
                                    If (j < height - 1) Then
                                        pixel = m_destinationImage(((j + 1) * width) + (i))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If
                                    If (i < width - 1 AndAlso j < height - 1) Then
                                        pixel = m_destinationImage(((j + 1) * width) + (i + 1))
                                        If (pixel >= 0) Then
                                            count = count + 1
                                            average = average + pixel
                                        End If
                                    End If

                                    If (count > 0) Then
                                        m_processedImage((j * width) + (i)) = average \ count
                                    Else
                                        m_processedImage((j * width) + (i)) = 0
                                    End If
                                Next i
                            Next j

                            ' Saves beside the output XML, reusing the source channel's software,
                            ' creation and description text.
                            WriteTiff(tseriesPath + filename, _
                                channelSoftware(channelIndex), channelCreation(channelIndex), _
                                                              channelDescription(channelIndex), _
                                                              m_processedImage, width, height)
                        End If
                    Next channelIndex

                    'Write start of PVStateShard node
                    writer.WriteStartElement("PVStateShard")
                    ' Copies the source frame's state keys, each read with its key, permissions
                    ' and value attributes. pixelsPerLine, linesPerFrame and framePeriod are
                    ' replaced with the box width, the box height and one scanline period to
                    ' describe the new frame.
                    For Each keyNode In stateShardNode.SelectNodes("./Key")
                        Dim keyName As String = keyNode.Attributes("key").Value

                        'Write start of Key node
                        writer.WriteStartElement("Key")
                        writer.WriteStartAttribute(Nothing, "key", Nothing)
                        writer.WriteString(keyName)
                        writer.WriteEndAttribute()
                        writer.WriteStartAttribute(Nothing, "permissions", Nothing)
                        writer.WriteString(keyNode.Attributes("permissions").Value)
                        writer.WriteEndAttribute()
                        writer.WriteStartAttribute(Nothing, "value", Nothing)
                        Select Case keyName
                            Case "pixelsPerLine"
                                writer.WriteString(width.ToString)
                            Case "linesPerFrame"
                                writer.WriteString(height.ToString)
                            Case "framePeriod"
                                writer.WriteString(scanlinePeriod.ToString)
                            Case Else
                                writer.WriteString(keyNode.Attributes("value").Value)
                        End Select
                        writer.WriteEndAttribute()
                        'Write end of Key node
                        writer.WriteEndElement()
                    Next keyNode
                    'Write end of PVStateShard node
                    writer.WriteEndElement()

                    writer.WriteEndElement()

                    frameIndex = frameIndex + 1
                Next frameNum

            Next frameNode
            ' Closes the output Sequence; cycle then advances only for sequences that were
            ' actually written.
            writer.WriteEndElement()

            cycle = cycle + 1
        Next sequenceNode
        ' Write end of Scan node
        writer.WriteEndElement()

        ' The writer is closed before the viewer is started, so the file is complete when it is
        ' opened.
        writer.WriteEndDocument()
        writer.Flush()
        writer.Close()

        If openTSeries Then
            If (m_sPrairieViewExecutablePath Is Nothing) Then
                Return
            End If
            Try
                ' Passes -li with the quoted output path. Any failure to start is ignored, and the
                ' finished conversion stands.
                Process.Start(m_sPrairieViewExecutablePath, _
                    "-li """ + m_sTSeriesXML + """")
            Catch
                'Prairie View may not be installed or meet versioning requirements
            End Try
        End If
    End Sub
End Class
