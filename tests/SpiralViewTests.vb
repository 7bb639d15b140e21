''' <summary>
''' Tests Spiral View through its command-line entry modMain.Main, the frmMain window's setters and
''' generate button, and the TIFF reader and writer. xUnit makes a new instance for each test, so
''' each test works on its own temporary copy of the data folder, made in the constructor and
''' deleted in Dispose. Calls that may open windows run inside Unattended, which closes them on a
''' timer and returns how many it closed, so tests can assert how many messages were shown. Pixel
''' checks read the 6 x 4 output frames through ReadPixels.
''' </summary>
Public Class SpiralViewTests
    Implements IDisposable

    ''' <summary>
    ''' Placeholder text a box keeps when nothing is selected; tests compare against it after a
    ''' refusal and when no destination can be derived.
    ''' </summary>
    Private Const NOTHING_SELECTED As String = "Select a file -->"
    ''' <summary>
    ''' A random name under the temp folder, so each instance's copy of the data set is apart from
    ''' every other.
    ''' </summary>
    Private ReadOnly m_folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_lineScanXML As String = Path.Combine(m_folder, "Linescan-001.xml")
    Private ReadOnly m_prairieView As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Prairie View.exe")

    Public Sub New()
        ' A fresh copy of the data set for every test, so no test sees another's output.
        Directory.CreateDirectory(m_folder)
        ' Only the top-level files of the data folder are copied; subfolders are not.
        For Each dataFile As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            File.Copy(dataFile, Path.Combine(m_folder, Path.GetFileName(dataFile)))
        Next dataFile
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes everything the test wrote, such as TIFFs and T-series
        ' XML.
        Directory.Delete(m_folder, True)
    End Sub

    ''' <summary>
    ''' Runs action while a timer closes every window that opens, so no message box or window
    ''' waits on a person, and counts the windows it closed.
    ''' </summary>
    Private Shared Function Unattended(ByVal action As Action) As Integer
        ' A set, so a form still open on a later tick is counted only once.
        Dim closed As New HashSet(Of Form)
        ' The Interval and Tick members make this the Windows Forms timer, whose ticks run on the
        ' message loop, including the loop of a modal window opened inside action.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' Copied to a list first, because closing a form changes
                                   ' OpenForms while it is being enumerated.
                                   For Each openForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       openForm.Close()
                                       closed.Add(openForm)
                                   Next openForm
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            ' Disposed in Finally so the timer stops even when action throws and cannot close
            ' windows in a later test.
            timer.Dispose()
        End Try
        Return closed.Count
    End Function

    Private Shared Function ReadPixels(ByVal filename As String) As Integer()
        ' Room for exactly 6 x 4 = 24 pixels, the size every converted frame in these tests has,
        ' which the assert checks.
        Dim pixels(23) As Integer
        Dim width, height As Integer
        ReadTiff(filename, pixels, width, height)
        Assert.Equal({6, 4}, {width, height})
        Return pixels
    End Function

    <Fact>
    Public Sub CommandLineWithThreeArgumentsConvertsFreehandSequencesOnly()
        Dim tseriesXML As String = Path.Combine(m_folder, "Cell1.xml")

        ' Source, destination and viewer path all valid, so no window or message is expected.
        Assert.Equal(0, Unattended(Sub() modMain.Main({m_lineScanXML, tseriesXML, m_prairieView})))

        Dim document As New XmlDocument
        document.Load(tseriesXML)
        Dim sequenceNode As XmlNode = document.SelectSingleNode("/PVScan/Sequence")
        Assert.Equal(1, document.SelectNodes("/PVScan/Sequence").Count)
        Assert.Equal("TSeries Timed Element", sequenceNode.Attributes("type").Value)
        Assert.Equal("0", sequenceNode.Attributes("cycle").Value)
        Assert.Equal("920", document.SelectSingleNode("/PVScan/SystemConfiguration/Lasers/Laser/@wavelength").Value)
        Dim frames As XmlNodeList = sequenceNode.SelectNodes("./Frame")
        Assert.Equal(3, frames.Count)
        ' Absolute time is relative time plus 1, e.g. 0.75 gives 1.75.
        Dim times() As String = {"0.5", "0.75", "1"}
        For frameIndex As Integer = 0 To 2
            Dim frameNode As XmlNode = frames(frameIndex)
            Dim number As String = (frameIndex + 1).ToString
            Assert.Equal(number, frameNode.Attributes("index").Value)
            Assert.Equal(times(frameIndex), frameNode.Attributes("relativeTime").Value)
            Assert.Equal((CDbl(times(frameIndex)) + 1).ToString, frameNode.Attributes("absoluteTime").Value)
            Assert.Equal("CurrentSettings", frameNode.Attributes("label").Value)
            ' Each name is the destination's base name, Cycle000, CurrentSettings, the channel and
            ' a six-digit frame number.
            Assert.Equal({"Cell1_Cycle000_CurrentSettings_Ch1_00000" + number + ".tif", _
                          "Cell1_Cycle000_CurrentSettings_Ch2_00000" + number + ".tif"}, _
                frameNode.SelectNodes("./File/@filename").Cast(Of XmlNode).Select(Function(node) node.Value))
            Assert.Equal("Ch2", frameNode.SelectSingleNode("./File[@channel='2']/@channelName").Value)
            ' The 6 and 4 match the width and height that ReadPixels asserts.
            Assert.Equal({"6", "4", "0.25", "0.25", "20X"}, _
                frameNode.SelectNodes("./PVStateShard/Key/@value").Cast(Of XmlNode).Select(Function(node) node.Value))
        Next frameIndex

        ' Box x 10 to 15, y 20 to 23: placed pixels at the points, gaps the truncated average of
        ' placed neighbours (10, 21 and 31 give 20), 0 where none is placed.
        Assert.Equal({10, 21, 26, 31, 40, 40, _
                      15, 20, 31, 31, 40, 40, _
                      50, 40, 31, 31, 0, 0, _
                      50, 50, 0, 0, 0, 0}, _
            ReadPixels(Path.Combine(m_folder, "Cell1_Cycle000_CurrentSettings_Ch1_000001.tif")))
        ' Channel 2 of frame 3 leaves zeros in the same six cells as channel 1 of frame 1.
        Assert.Equal({7, 8, 8, 9, 10, 10, _
                      7, 8, 9, 9, 10, 10, _
                      11, 10, 9, 9, 0, 0, _
                      11, 11, 0, 0, 0, 0}, _
            ReadPixels(Path.Combine(m_folder, "Cell1_Cycle000_CurrentSettings_Ch2_000003.tif")))
    End Sub

    <Fact>
    Public Sub CommandLineWithOneArgumentConvertsToDerivedDestination()
        ' A name without a folder, run from the data set's folder, where an empty TIFF is left
        ' from an earlier run.
        File.WriteAllText(Path.Combine(m_folder, "TSeries-001_Cycle000_CurrentSettings_Ch1_000001.tif"), "")
        ' A bare source name resolves against the current folder, so the data folder becomes
        ' current for Main and the start folder is restored in Finally.
        Dim startFolder As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = m_folder
        Try
            ' The one message says that Prairie View is not at its default path.
            Assert.Equal(1, Unattended(Sub() modMain.Main({"Linescan-001.xml"})))
        Finally
            Environment.CurrentDirectory = startFolder
        End Try

        Dim document As New XmlDocument
        document.Load(Path.Combine(m_folder, "TSeries-001.xml"))
        Dim tiffs As XmlNodeList = document.SelectNodes("//File/@filename")
        ' 3 frames x 2 channels; the empty leftover TIFF must be overwritten, since ReadPixels
        ' reads it too.
        Assert.Equal(6, tiffs.Count)
        ' Every frame fills the same 18 of its 6 x 4 cells, since no source pixel is 0.
        For Each tiff As XmlNode In tiffs
            ' 18 of 24 matches the six zero cells in the pixel tables above.
            Assert.Equal(18, ReadPixels(Path.Combine(m_folder, tiff.Value)).Count(Function(pixel) pixel > 0))
        Next tiff
    End Sub

    <Fact>
    Public Sub CommandLineWithBadArgumentShowsMessageThenWindow()
        ' The missing source's message, the one for Prairie View's default path, then the window.
        Assert.Equal(3, Unattended(Sub() modMain.Main({Path.Combine(m_folder, "missing.xml")})))
        ' The folder still holds only the copied data set, so nothing was written.
        Assert.Equal(3, Directory.GetFiles(m_folder).Length)
    End Sub

    <Fact>
    Public Sub WindowGenerateButtonWritesTSeries()
        Dim tseriesXML As String = Path.Combine(m_folder, "Cell2.xml")
        ' PerformClick runs the generation before Using disposes the form, so the files can be
        ' checked afterwards.
        Using form As New frmMain
            Assert.True(form.SetLineScanXML(m_lineScanXML))
            Assert.True(form.SetTSeriesXML(tseriesXML))
            Assert.True(form.SetPrairieViewExecutablePath(m_prairieView))
            form.Show()
            form.btnGenerateViewTSeries.PerformClick()
        End Using
        Assert.True(File.Exists(Path.Combine(m_folder, "Cell2_Cycle000_CurrentSettings_Ch2_000003.tif")))
        Assert.Contains("TSeries Timed Element", File.ReadAllText(tseriesXML))
    End Sub

    <Fact>
    Public Sub DestinationIsDerivedFromSourceName()
        Using form As New frmMain
            Assert.True(form.SetLineScanXML(m_lineScanXML))
            ' Derived names: Linescan-001 gives TSeries-001, LineScan-002 gives TSeries-002
            ' regardless of case, and a name without that part, scan.data.xml, gets -TSeries
            ' before the extension.
            Assert.Equal(Path.Combine(m_folder, "TSeries-001.xml"), form.txtTSeriesXML.Text)

            ' A bare name goes to the source's folder and survives picking another source;
            ' Nothing derives the destination anew.
            Dim sources As New Dictionary(Of String, String) From {
                {"LineScan-002.xml", "TSeries-002.xml"}, {"scan.data.xml", "scan.data-TSeries.xml"}}
            For Each source As KeyValuePair(Of String, String) In sources
                File.Copy(m_lineScanXML, Path.Combine(m_folder, source.Key))
                ' Set before the source, so the bare name must be kept rather than replaced by a
                ' derived one.
                Assert.True(form.SetTSeriesXML("bare.xml"))
                Assert.True(form.SetLineScanXML(Path.Combine(m_folder, source.Key)))
                Assert.Equal(Path.Combine(m_folder, "bare.xml"), form.txtTSeriesXML.Text)
                ' Nothing derives the destination from the source now selected.
                Assert.True(form.SetTSeriesXML(Nothing))
                Assert.Equal(Path.Combine(m_folder, source.Value), form.txtTSeriesXML.Text)
            Next source
        End Using
        Using form As New frmMain
            ' With no source selected, both a derived and a bare destination are refused and the
            ' placeholder stays.
            Assert.False(form.SetTSeriesXML(Nothing))
            Assert.False(form.SetTSeriesXML("bare.xml"))
            Assert.Equal(NOTHING_SELECTED, form.txtTSeriesXML.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TiffOfMoreThanEightLinesReadsBackWhole()
        Dim filename As String = Path.Combine(m_folder, "tall", "image.tif")
        ' 70 = 7 x 10 pixels, ten rows, more than eight.
        Dim written(69), read(69) As Integer
        For index As Integer = 0 To 69
            ' Values run up to 69 x 900 = 62100, so values above 255 must round-trip.
            written(index) = index * 900
        Next index
        ' The tall subfolder is not created by the test.
        WriteTiff(filename, "Spiral View", "2026:12:14", "twelve", written, 7, 10)

        Dim width, height As Integer
        Dim description As String = Nothing
        ReadTiff(filename, read, width, height, description)
        Assert.Equal({7, 10}, {width, height})
        Assert.Equal(written, read)
        ' Trailing whitespace on the description read back is ignored.
        Assert.Equal("twelve", description.TrimEnd())
    End Sub

    <Fact>
    Public Sub RefusedArgumentsLeaveNothingSelected()
        Dim notXML As String = Path.Combine(m_folder, "notes.xml")
        File.WriteAllText(notXML, "not XML")
        Dim notPVScan As String = Path.Combine(m_folder, "other.xml")
        File.WriteAllText(notPVScan, "<Other />")
        Dim noFreehand As String = Path.Combine(m_folder, "straight.xml")
        ' Freehand appears only in a Single sequence; the Linescan sequences hold a Line or no
        ' definition, and the last sequence has no type, so no Freehand line scan qualifies.
        File.WriteAllText(noFreehand, "<PVScan>" + _
            "<Sequence type=""Single""><PVLinescanDefinition><Freehand x=""1"" y=""1"" /></PVLinescanDefinition></Sequence>" + _
            "<Sequence type=""Linescan""><PVLinescanDefinition><Line /></PVLinescanDefinition></Sequence>" + _
            "<Sequence type=""Linescan"" /><Sequence /></PVScan>")

        Using form As New frmMain
            For Each source As String In {Path.Combine(m_folder, "missing.xml"), notXML, notPVScan, noFreehand}
                ' A valid source is selected again each round, so the refusal itself must clear
                ' the box.
                Assert.True(form.SetLineScanXML(m_lineScanXML))
                Dim accepted As Boolean = True
                ' Each refused source shows exactly one message.
                Assert.Equal(1, Unattended(Sub() accepted = form.SetLineScanXML(source)))
                Assert.False(accepted, source)
                Assert.Equal(NOTHING_SELECTED, form.txtLineScanXML.Text)
            Next source
            ' With no source selected the destination derived earlier is not written.
            form.GenerateViewTSeries(False)
            ' The destination derived from the earlier valid source stays unwritten.
            Assert.False(File.Exists(Path.Combine(m_folder, "TSeries-001.xml")))

            Dim acceptedViewer As Boolean = True
            ' No Prairie View executable exists in the data folder, so this path is refused with
            ' one message.
            Assert.Equal(1, Unattended(Sub() acceptedViewer = form.SetPrairieViewExecutablePath(Path.Combine(m_folder, "Prairie View.exe"))))
            Assert.False(acceptedViewer)
            Assert.Equal(NOTHING_SELECTED, form.txtPrairieViewExecutablePath.Text)
        End Using
    End Sub
End Class
