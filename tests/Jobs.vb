''' <summary>
''' One test a job: each clicks the real button on the shown form, with the stand-in as the device.
''' </summary>
Public Class Jobs

    Const Empty = "ホッパが空になりました｡"
    Const Front1 = "0,0,3,0,2" & vbLf & "0,1,0,0,9"
    Const Back1 = "1,2,3,4,5,6"
    Const Grid1 = "   ,01,02,03,04,05," & vbLf & "001,00,00,03,00,02," & vbLf & "002,00,01,00,00,09," & vbLf & vbLf
    Const Grid2 = "   ,01,02,03,04,05,06," & vbLf & "001,01,02,03,04,05,06," & vbLf & vbLf

    <Fact>
    Public Sub StartCreatesTheFormFromItsResources()
        ' The VB application class is reached by reflection because OnCreateMainForm and MainForm
        ' are not public; invoking OnCreateMainForm builds the form the same way the program's
        ' start-up does.
        Dim app = GetType(Sk_Dv_Sample.Sk_Dv_Sample).Assembly.GetType("Sk_Dv_Sample.My.MyApplication")
        Dim instance = Activator.CreateInstance(app)
        Const Hidden = BindingFlags.NonPublic Or BindingFlags.Instance
        app.GetMethod("OnCreateMainForm", Hidden).Invoke(instance, Nothing)
        Dim form = CType(app.GetProperty("MainForm", Hidden Or BindingFlags.Public).GetValue(instance), Form)
        Assert.IsType(Of Sk_Dv_Sample.Sk_Dv_Sample)(form)
        Assert.Equal("Sk_Dv_Sample", form.Text)
        For Each name In {"B_MARK_ONLY", "B_IMAGE_ONLY_S", "B_IMAGE_ONLY_M", "B_MARK_AND_IMAGE_S", "B_MARK_AND_IMAGE_M", "B_QUIT", "CHECK_PRINT", "CHECK_BARCODE"}
            Dim control = Find(form, name)
            Assert.NotEqual("", control.Text)
            ' Each named control must have text, a positive width and bounds lying wholly inside
            ' its parent's client area, so no control is clipped or hidden by its container.
            Assert.True(control.Width > 0 AndAlso control.Parent.ClientRectangle.Contains(control.Bounds), name)
        Next
        ' The print check box is expected inside the G_READ group, not directly on the form.
        Assert.Same(Find(form, "G_READ"), Find(form, "CHECK_PRINT").Parent)
        form.Dispose()
    End Sub

    <Fact>
    Public Sub MarksReadsBothFacesOfEverySheet()
        ' Sheet 1 has both faces; sheet 2's front uses Back1 and it has no back.csv, so its back
        ' header is followed only by an empty line.
        Dim run = Click("B_MARK_ONLY", MakeHopper({"front.csv", Front1, "back.csv", Back1}, {"front.csv", Back1}))
        Assert.Equal({Empty}, run.Messages)
        Assert.Equal("[Data]" & vbLf & "[Front MarkData]" & vbLf & Grid1 & "[Back MarkData]" & vbLf & Grid2 &
                     "[Data]" & vbLf & "[Front MarkData]" & vbLf & Grid2 & "[Back MarkData]" & vbLf & vbLf, Plain(run.Log))
        ' After Plain the log and the joined CSV files must match, so the log mirrors exactly what
        ' was written to disk.
        Assert.Equal(Plain(run.Log), Plain(run.Csv))
    End Sub

    <Fact>
    Public Sub MarksWithBarcodesListsEachCode()
        ' Each barcodes.txt line is a type letter, a space and the data; sheet 2 has no barcodes.
        Dim run = Click("B_MARK_ONLY", MakeHopper({"barcodes.txt", "a CODE39A" & vbLf & "d 4901234567894"}, {}), "CHECK_BARCODE")
        Assert.Equal({Empty}, run.Messages)
        ' The raw CSV keeps CRLF: letter a is listed as CODE-39 and d as JAN/EAN/UPC, and sheet
        ' 1's block is followed directly by sheet 2's file header.
        Assert.Contains("[BarcodeData],ReadingCount,02" & vbCrLf & "01,CODE-39        :CODE39A" & vbCrLf &
                        "02,JAN/EAN/UPC    :4901234567894" & vbCrLf & vbCrLf & "[Data_", run.Csv)
        Assert.EndsWith("[BarcodeData],ReadingCount,00" & vbCrLf, run.Csv)
    End Sub

    <Fact>
    Public Sub MarksWithPrintingPrintsOnEverySheet()
        Dim hopper = MakeHopper({}, {})
        Dim run = Click("B_MARK_ONLY", hopper, "CHECK_PRINT")
        Assert.Equal({Empty}, run.Messages)
        For Each sheet In {"s1", "s2"}
            ' Every sheet, even one with no files, gets the same printed line in printed.txt in
            ' its own folder.
            Assert.Equal("TORVONEX PRINT SANPLE " & vbLf, File.ReadAllText(Path.Combine(hopper, sheet, "printed.txt")))
        Next
    End Sub

    ' A sheet with marks on both faces and both images; returns the run's one CSV, checked for images.
    Private Function MarksAndImages(button As String) As String
        Dim hopper = MakeHopper({"front.csv", Front1, "back.csv", Back1, "front.bmp", "BM front image", "back.bmp", "BM back image"})
        Dim run = Click(button, hopper)
        Assert.Equal({Empty}, run.Messages)
        ' The 17-digit time in the CSV header also names the images, e.g. ImageF_<time>.bmp for
        ' the front face.
        Dim time = Regex.Match(run.Csv, "^\[Data_(\d{17})\.csv\]").Groups(1).Value
        For Each face In {"front", "back"}
            Dim saved = Path.Combine(ProgramFolder, String.Format("Image{0}_{1}.bmp", Char.ToUpper(face(0)), time))
            ' The saved image must be byte-for-byte the sheet's source bitmap.
            Assert.Equal(File.ReadAllBytes(Path.Combine(hopper, "s1", face & ".bmp")), File.ReadAllBytes(saved))
        Next
        Assert.EndsWith(String.Format("[ImageData]{0}ImageF_{1}.bmp{0}ImageB_{1}.bmp{0}{0}", vbCrLf, time), run.Csv)
        Assert.Equal(Plain(run.Csv), Plain(run.Log))
        Return Plain(run.Csv)
    End Function

    Const MarkText = "[Front MarkData]" & vbLf & Grid1 & "[Back MarkData]" & vbLf & Grid2

    <Fact>
    Public Sub ImagesSavesBothFaces()
        Assert.DoesNotContain("MarkData", MarksAndImages("B_IMAGE_ONLY_S"))
    End Sub

    <Fact>
    Public Sub ImagesSavesBothFacesInTheBackground()
        Assert.DoesNotContain("MarkData", MarksAndImages("B_IMAGE_ONLY_M"))
        ' A back image that can't be read fails on the save's thread, and its callback reports it.
        Dim hopper = MakeHopper({"front.bmp", "BM"})
        Directory.CreateDirectory(Path.Combine(hopper, "s1", "back.bmp"))
        ' The message order shows the hopper-empty box appears before the background save error is
        ' reported.
        Assert.Equal({Empty, "マルチスレッド保存 エラー (0x20210001)"}, Click("B_IMAGE_ONLY_M", hopper).Messages)
    End Sub

    <Fact>
    Public Sub MarksAndImagesReadsBoth()
        Assert.StartsWith("[Data]" & vbLf & MarkText & "[ImageData]", MarksAndImages("B_MARK_AND_IMAGE_S"))
    End Sub

    <Fact>
    Public Sub MarksAndImagesReadsBothWithBackgroundSaves()
        Assert.StartsWith("[Data]" & vbLf & MarkText & "[ImageData]", MarksAndImages("B_MARK_AND_IMAGE_M"))
        ' Sheet 2's back grid overflows the buffer; the run still waits for sheet 1's failed save and reports it.
        Dim hopper = MakeHopper({"front.bmp", "BM"}, {"back.csv", String.Join(",", Enumerable.Repeat("0", 7442))})
        Directory.CreateDirectory(Path.Combine(hopper, "s1", "back.bmp"))
        ' No hopper-empty message appears, so the feed failure ends the run, yet the save error
        ' from sheet 1 still follows it.
        Assert.Equal({"SkDv_ReqFeedMarkSheet エラー (0x20210004)", "マルチスレッド保存 エラー (0x20210001)"},
                     Click("B_MARK_AND_IMAGE_M", hopper).Messages)
    End Sub

    <Fact>
    Public Sub QuitClosesOnlyOnYes()
        ' With no hopper the quit button still asks; answering No leaves the form open, so its log
        ' can still be read.
        Dim run = Click("B_QUIT", Nothing, answer:=DialogResult.No)
        Assert.Equal({"サンプルプログラムを終了しますか?"}, run.Messages)
        Assert.False(run.Closed)
        Assert.True(Click("B_QUIT", Nothing, answer:=DialogResult.Yes).Closed)
    End Sub

    <Fact>
    Public Sub StatusMaskTellsDriverErrorsFromSuccess()
        ' Masking with SKIO_STS_MODULE_MASK yields SKIO_STS_MODULE for a driver error such as
        ' SKIO_STS_HANDLE_ERR but not for SKIO_STS_SUCCESS.
        Assert.Equal(OMRAPI_Sample.SkCommIoErr.SKIO_STS_MODULE, OMRAPI_Sample.SkCommIoErr.SKIO_STS_HANDLE_ERR And OMRAPI_Sample.SkCommIoErr.SKIO_STS_MODULE_MASK)
        Assert.NotEqual(OMRAPI_Sample.SkCommIoErr.SKIO_STS_MODULE, OMRAPI_Sample.SkCommIoErr.SKIO_STS_SUCCESS And OMRAPI_Sample.SkCommIoErr.SKIO_STS_MODULE_MASK)
    End Sub

End Class
