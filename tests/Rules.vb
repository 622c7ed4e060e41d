''' <summary>
''' The branches and error paths that the jobs rest on.
''' </summary>
Public Class Rules

    <Fact>
    Public Sub NoDeviceStopsAtTheOpen()
        Dim run = Click("B_MARK_ONLY", Nothing)
        ' The open fails when no hopper is set, and neither the CSV nor the log receives anything.
        Assert.Equal({"SkDv_OpenWithOmrapi エラー (0x20210002)"}, run.Messages)
        Assert.Equal("", run.Csv & run.Log)
        ' The background image job opens with SkDv_OpenSingle, so the same failure names that call
        ' instead.
        Assert.Equal({"SkDv_OpenSingle エラー (0x20210002)"}, Click("B_IMAGE_ONLY_M", Nothing).Messages)
    End Sub

    <Fact>
    Public Sub OptionBitsDecideUnitsAndBackFace()
        Dim hopper = MakeHopper({"front.csv", "1,1,1,1,1", "back.csv", "2,2,2,2,2"})
        ' 54000000 sets the back-side (&H40000000), printer (&H10000000) and image (&H4000000)
        ' bits but no barcode bit, so asking for barcodes stops before any sheet is read.
        Dim run = Click("B_MARK_ONLY", hopper, "CHECK_BARCODE", "54000000")
        Assert.Equal({"バーコードユニットは未接続です｡"}, run.Messages)
        Assert.Equal("", run.Csv)
        ' 64000000 swaps the printer bit for the barcode bit (&H20000000), so printing is refused.
        run = Click("B_MARK_ONLY", hopper, "CHECK_PRINT", "64000000")
        Assert.Equal({"プリンタユニットは未接続です｡"}, run.Messages)
        Assert.Equal("", run.Csv)
        ' Either printer bit will do; without the back-side bit only the front face is read.
        run = Click("B_MARK_ONLY", hopper, "CHECK_PRINT", "08000000")
        Assert.True(File.Exists(Path.Combine(hopper, "s1", "printed.txt")))
        Assert.Contains("[Front MarkData]", run.Csv)
        Assert.DoesNotContain("[Back MarkData]", run.Csv)
    End Sub

    <Fact>
    Public Sub MissingImageStopsTheRun()
        ' Sheet 1 has no back.bmp, so saving its back image fails at once.
        Dim hopper = MakeHopper({"front.bmp", "BM front only"}, {"front.bmp", "BM", "back.bmp", "BM"})
        Dim run = Click("B_MARK_AND_IMAGE_S", hopper)
        Assert.Equal({"SkDv_SaveImageData エラー (0x20210001)"}, run.Messages)
        ' The failed save stops the run before any CSV is written.
        Assert.Equal("", run.Csv)
        ' With background saves the error names the thread save and the Back face.
        Assert.Equal({"SkDv_SaveImageDataThread(Back) エラー (0x20210001)"}, Click("B_IMAGE_ONLY_M", hopper).Messages)
    End Sub

    <Fact>
    Public Sub OutputMarkDataWritesAGridOnlyForWideSheets()
        Dim form As New Sk_Dv_Sample.Sk_Dv_Sample()
        Dim info As New Sk_Dv_Sample.SkDvSr3500Prm.SK_DV_MARK_INFO With {.iRows = 2, .iColumns = 5}
        ' The flat values run row by row: with 5 columns, index 7 is row 2, column 3 (7 = 5 + 2),
        ' which holds 12.
        Assert.Equal("   ,01,02,03,04,05," & vbCrLf & "001,07,00,00,00,00," & vbCrLf & "002,00,00,12,00,00," & vbCrLf & vbCrLf,
                     form.OutputMarkData(info, {7, 0, 0, 0, 0, 0, 0, 12, 0, 0}))
        ' At 4 columns no grid is written, only a line end.
        info.iColumns = 4
        Assert.Equal(vbCrLf, form.OutputMarkData(info, {7, 0, 0, 0, 0, 0, 0, 0}))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub OutputBarcodeDataNamesTypesAndKeepsTheLastForAt()
        ' Three rows of four bytes spell ABCD, EFGH and IJKL; each listed code takes as many bytes
        ' from its row as its length allows.
        Dim data(2, 3) As Byte
        For i = 0 To 2
            For j = 0 To 3
                data(i, j) = CByte(AscW("A"c) + i * 4 + j)
            Next
        Next
        Dim form As New Sk_Dv_Sample.Sk_Dv_Sample()
        Assert.Equal("01,NW-7           :ABC" & vbCrLf & "02,NW-7           :EFGH" & vbCrLf & "03,UNKNOWN        :" & vbCrLf,
                     form.OutputBarcodeData(3, data, {AscW("c"c), AscW("@"c), AscW("z"c)}, {3, 4, 0}))
        form.Dispose()
    End Sub

    <Fact>
    Public Sub SaveimageCallbackKeepsTheFirstFailure()
        Dim parameter As UInteger = 0
        Dim image As New Sk_Dv_Sample.SkDvSr3500Prm.SK_DV_IMAGE_DATA_CONF
        Dim file As New Sk_Dv_Sample.SkDvSr3500Prm.SK_DV_IMAGE_FILE_CONF
        For Each status In {0UI, &H20210004UI, &H2021000FUI}
            ' The callback returns 0 for each status; parameter starts at 0 and only takes the
            ' first nonzero status, so &H2021000F does not replace &H20210004.
            Assert.Equal(0UI, Sk_Dv_Sample.SkDvSr3500Api.SaveimageCallback(image, file, "x.bmp", status, parameter))
        Next
        Assert.Equal(&H20210004UI, parameter)
    End Sub

    <Fact>
    Public Sub SaveTextBufferAppendsForTheSameTime()
        ' One empty sheet gives an empty s1 folder to write into.
        Dim folder = Path.Combine(MakeHopper(New String() {}), "s1")
        Dim form As New Sk_Dv_Sample.Sk_Dv_Sample()
        form.SaveTextBuffer(0, "first" & vbCrLf, "20261214000000000", folder)
        ' Both calls use the same time, so the second text is appended to the same file with no
        ' separator.
        form.SaveTextBuffer(0, "second", "20261214000000000", folder)
        Assert.Equal("first" & vbCrLf & "second", File.ReadAllText(Path.Combine(folder, "Data_20261214000000000.csv")))
        form.Dispose()
    End Sub

End Class
