' Drives a sheet reader from a Windows Forms window. Five button handlers each open the device,
' initialize it, read its info and mode, and apply mark, barcode, printer or image settings. Each
' then feeds sheets one at a time in an endless loop that stops only on the hopper-empty status or
' an error. For every sheet, GetFilePath supplies a millisecond timestamp and the application
' folder, OutputMarkData and OutputBarcodeData turn the raw buffers into comma-separated text, and
' that text is shown in the rich text box and appended by SaveTextBuffer to Data_<timestamp>.csv.
' The image handlers also save front and back bitmaps named with the same timestamp, either by
' direct calls or by threaded saves that report through a callback and are polled to completion
' before the device is closed; every exit path ends at ENDCANCEL, which closes only a nonzero
' handle.
Imports Sk_Dv_Sample.SkDvSr3500Prm
Imports Sk_Dv_Sample.SkDvSr3500Api
Imports Sk_Dv_Sample.Omrapi
Imports System.IO
Imports System.Threading

''' <summary>
''' All device state in the handlers below lives in locals, so each click starts with a fresh
''' handle, fresh buffers and freshly read settings.
''' </summary>
Public Class Sk_Dv_Sample

    '''<summary>
    ''' マークデータ複数取得/画像データ取得（前面）
    ''' </summary>
    Private Sub B_MARK_ONLY_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_MARK_ONLY.Click

        ' Starts at 0 because ENDCANCEL closes only a nonzero handle; if the open fails before
        ' writing a handle, SkDv_Close is skipped.
        Dim hSkDevice As UInt32 = 0
        Dim Info As New SK_DV_SR3500_INFO
        Dim Mode As New SK_DV_SR3500_MODE
        Dim dwStatus As UInt32
        Dim Conf As New SK_DV_SR3500MARK_CONF
        Dim Mark As New SK_DV_MARK_INFO

        ' Holds 7441 bytes (indexes 0 to 7440) that receive one face's marks. OutputMarkData reads
        ' entry row * iColumns + column, so iRows * iColumns has to fit in this length.
        Dim pMark(7440) As Byte
        ' The barcode type bytes here and the returned lengths in cbBarcodeDataLen are indexed by
        ' barcode number minus one, so each array has entries for barcodes 1 to 11.
        Dim pBarcodeType(10) As Byte
        ' Holds 65 rows of 257 bytes, one row per barcode. A rectangular .NET array is stored row
        ' by row, so passing pBarcodeData(i, 0) gives the native call the start of row i's
        ' contiguous bytes.
        Dim pBarcodeData(64, 256) As Byte
        Dim cbBarcodeDataLen(10) As Integer
        Dim nDataLen As Integer = 0

        Dim nReadCount As Integer = 0
        Dim nErrCount As Integer = 0
        ' Only OmrArea(0) is used: it is passed to OMR_SetBarCodeArea as declared, and nothing in
        ' this handler assigns its fields.
        Dim OmrArea(10) As OMR_BARCODE_AREA

        Dim sTime As String = Nothing
        Dim sFolderPath As String = Nothing
        Dim sSaveBuffer As String


        Dim bPrinterUse As Boolean      'プリンタを使用するならtrue
        Dim bBarCodeReaderUse As Boolean     'バーコードリーダユニットを使用するならtrue

        Dim iRet As Integer             'OMR関数返値

        ' Both checkboxes are read once here, and every sheet in the loop follows these copies.
        bPrinterUse = Me.CHECK_PRINT.Checked
        bBarCodeReaderUse = Me.CHECK_BARCODE.Checked


        '読取装置をリクエストする
        dwStatus = SkDv_OpenWithOmrapi(hSkDevice)
        ' This handler alone opens with SkDv_OpenWithOmrapi, and alone calls the OMR_ barcode and
        ' printer functions, none of which is passed the handle. A nonzero status from any SkDv_
        ' call is shown with the call's name and sends control to ENDCANCEL.
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_OpenWithOmrapi", dwStatus)
            GoTo ENDCANCEL
        End If

        '読取装置を初期化する
        dwStatus = SkDv_ReqInit(hSkDevice)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_ReqInit", dwStatus)
            GoTo ENDCANCEL
        End If

        '装置の状態とオプション機器の取得
        dwStatus = SkDv_GetInfo(hSkDevice, Info)

        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetInfo", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を取得する
        dwStatus = SkDv_GetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を設定する
        dwStatus = SkDv_SetMode(hSkDevice, Mode)
        ' Mode is written back exactly as SkDv_GetMode returned it; nothing in it changes between
        ' the two calls.
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        'マーク設定データを取得する
        dwStatus = SkDv_GetMarkConf(hSkDevice, Conf)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMarkConf", dwStatus)
            GoTo ENDCANCEL
        End If

        '表裏読み取りに設定する
        Conf.iBackSideReading = 1
        ' Conf still holds what SkDv_GetMarkConf read, so only iBackSideReading differs from the
        ' device's values. The loop tests this same field before reading the back face.
        dwStatus = SkDv_SetMarkConf(hSkDevice, Conf)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMarkConf", dwStatus)
            GoTo ENDCANCEL
        End If

        'バーコードを読み取る場合
        If bBarCodeReaderUse = True Then
            'バーコードリーダの有無を確認する
            If (Info.Main.dwOption And &H20000000) = 0 Then
                'バーコードリーダユニットが装着されていない場合
                MessageBox.Show("バーコードユニットは未接続です｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Leaving here closes the device before any sheet is fed. A ticked barcode
                ' checkbox without the unit ends the run just as an error would.
                GoTo ENDCANCEL
            End If
            'バーコードリーダーを使用するように設定する
            iRet = OMR_SetBarcodeReaderUnit(1)
            ' OMR_ calls return 1 on success. On any other value, the code shown is the one from
            ' OMR_GetLastError, not iRet.
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetBarcodeReaderUnit", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

            iRet = OMR_SetBarCodeArea(OmrArea(0))
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetBarCodeArea", OMR_GetLastError())
                GoTo ENDCANCEL
            End If
            ' Each setter is checked on its own, so the message names the exact call that failed
            ' and no later setting is attempted.
            iRet = OMR_SetBarCodeReadType(15)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetBarCodeReadType", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

            iRet = OMR_SetBarCodeCheckDigit("a"c, 0)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetBarCodeCheckDigit", OMR_GetLastError())
                GoTo ENDCANCEL
            End If
            iRet = OMR_SetBarCodeOption("d"c, 34)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetBarCodeOption", OMR_GetLastError())
                GoTo ENDCANCEL
            End If


        End If
        ' Either of the two printer option bits is enough; the message and exit happen only when
        ' both are clear. All printer settings in this block are made once, before the first
        ' sheet.
        If bPrinterUse = True Then
            'プリンタを使用するならプリンタを設定する。
            'プリンタの有無を確認する。
            If ((Info.Main.dwOption And &H10000000) = 0) And ((Info.Main.dwOption And &H8000000) = 0) Then
                'プリンタユニットが装着されていない場合
                MessageBox.Show("プリンタユニットは未接続です｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                GoTo ENDCANCEL
            End If
            'プリンターの使用を設定する
            iRet = OMR_SetPrinterUnit(1)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetPrinterUnit", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

            '印字モードを設定する　正常通常印字
            iRet = OMR_SetPrintMode(1)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetPrintMode", OMR_GetLastError())
                GoTo ENDCANCEL
            End If
            '印字開始位置を設定する
            iRet = OMR_SetPrintPosition(0)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetPrintPosition", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

            '印字角度を設定する
            iRet = OMR_SetPrintAngle(1)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetPrintAngle", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

            '文字サイズを設定する
            iRet = OMR_SetPrintFontSize(32)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetPrintFontSize", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

            '文字ピッチを設定する
            iRet = OMR_SetPrintFontPitch(8)
            If iRet <> 1 Then
                Call ErrorMessage("OMR_SetPrintFontPitch", OMR_GetLastError())
                GoTo ENDCANCEL
            End If

        End If
        ' Cleared once per click and then appended to for each sheet, so the box shows every sheet
        ' of the current run.
        RICH_TEXT_BOX.Text = ""

        ' The loop has no condition that can end it. It stops only by a jump to ENDCANCEL on
        ' hopper-empty or on an error, so one click keeps feeding until the hopper runs out.
        Do
            sSaveBuffer = ""
            'タイム情報とフォルダパスを取得する
            Call GetFilePath(sFolderPath, sTime)
            ' GetFilePath runs for each sheet, so each sheet gets its own timestamp. This header
            ' names the file that SaveTextBuffer builds from the same sTime and sFolderPath.
            sSaveBuffer = sSaveBuffer & String.Format("[Data_{0}.csv]", sTime) & vbCrLf

            'マークシートを搬送する
            dwStatus = SkDv_ReqFeedMarkSheet(hSkDevice)
            ' The mask clears the low 7 bits, so any status from &H20028880 to &H200288FF counts
            ' as hopper-empty; for example, &H20028885 And &HFFFFFF80 gives &H20028880. Any other
            ' nonzero status is reported as an error.
            If (dwStatus And &HFFFFFF80UI) = &H20028880UI Then
                MessageBox.Show("ホッパが空になりました｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                GoTo ENDCANCEL
            ElseIf (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                GoTo ENDCANCEL
            End If

            sSaveBuffer = sSaveBuffer & "[Front MarkData]" & vbCrLf
            ' 表面のマークデータを取得する

            nDataLen = pMark.Length
            ' nDataLen is set to the buffer's 7441 bytes just before each read. It is set again
            ' before the back-face read rather than reusing what the first call left in it.
            ' Passing pMark(0) gives the native side the start of pMark to write into.
            dwStatus = SkDv_ReqGetMarks(hSkDevice, 0, Mark, pMark(0), nDataLen)
            If (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                GoTo ENDCANCEL
            End If


            'マークデータをテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & OutputMarkData(Mark, pMark)
            ' Comparison binds tighter than And, so the option bit is And-ed with the Boolean from
            ' iBackSideReading = 1. True converts to all bits set, so the result is nonzero only
            ' when the option bit is set and back-side reading is 1.
            If ((Info.Main.dwOption And &H40000000) And Conf.iBackSideReading = 1) Then
                sSaveBuffer = sSaveBuffer & "[Back MarkData]" & vbCrLf
                'バックマークの取得
                nDataLen = pMark.Length
                ' Face 1 overwrites Mark and pMark. This does not lose data because the front face
                ' was already formatted into sSaveBuffer.
                dwStatus = SkDv_ReqGetMarks(hSkDevice, 1, Mark, pMark(0), nDataLen)
                If (dwStatus <> 0) Then
                    Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                    GoTo ENDCANCEL
                End If
                sSaveBuffer = sSaveBuffer & OutputMarkData(Mark, pMark)
            End If

            'バーコードデータを読み取る場合
            If bBarCodeReaderUse = True Then
                'バーコードリーダユニットから読取り件数を取得する
                iRet = OMR_GetBarcodeInfo(nReadCount, nErrCount)
                If iRet <> 1 Then
                    Call ErrorMessage("OMR_GetBarcodeInfo", OMR_GetLastError())
                    GoTo ENDCANCEL

                End If


                ' 表面データの場合
                sSaveBuffer = sSaveBuffer & String.Format("[BarcodeData],ReadingCount,{0:00}", nReadCount) & vbCrLf

                ' With no barcodes read, only the count line is written. A count of 2, for
                ' example, writes [BarcodeData],ReadingCount,02 followed by two data rows.
                If 0 = nReadCount Then
                    '  NOP
                Else
                    ' OMR_GetBarcodeData numbers barcodes from 1, hence i + 1, while results are
                    ' stored at index i. A failure on any barcode drops the whole sheet's text,
                    ' since control leaves before the text is shown or saved.
                    For i As Integer = 0 To nReadCount - 1
                        ' Set to 256 before each call, one below the row's 257 bytes.
                        ' OutputBarcodeData afterwards reads exactly cbBarcodeDataLen(i) bytes
                        ' from row i.
                        cbBarcodeDataLen(i) = 256
                        iRet = OMR_GetBarcodeData(i + 1, pBarcodeType(i), cbBarcodeDataLen(i), pBarcodeData(i, 0))
                        If iRet <> 1 Then
                            Call ErrorMessage("OMR_GetBarcodeData", OMR_GetLastError())
                            GoTo ENDCANCEL
                        End If
                    Next
                    ' The formatted barcode rows are followed by an extra blank line that
                    ' separates this sheet from the next.
                    sSaveBuffer = sSaveBuffer & OutputBarcodeData(nReadCount, pBarcodeData, pBarcodeType, cbBarcodeDataLen) & vbCrLf
                End If
            End If

            ' The three strings are set into slots 1 to 3 after each sheet has been fed and read,
            ' and OMR_SetPrintOrder(1, 2, 3) then orders those slots. The same strings are set for
            ' every sheet.
            If bPrinterUse = True Then
                'データの印字とパラメータの設定 改行は無視されてます。
                iRet = OMR_SetPrintString(1, "TORVONEX ")
                If iRet <> 1 Then
                    Call ErrorMessage("OMR_SetPrintString", OMR_GetLastError())
                    GoTo ENDCANCEL
                End If
                iRet = OMR_SetPrintString(2, "PRINT ")
                If iRet <> 1 Then
                    Call ErrorMessage("OMR_SetPrintString", OMR_GetLastError())
                    GoTo ENDCANCEL
                End If
                iRet = OMR_SetPrintString(3, "SANPLE ")
                If iRet <> 1 Then
                    Call ErrorMessage("OMR_SetPrintString", OMR_GetLastError())
                    GoTo ENDCANCEL
                End If
                iRet = OMR_SetPrintOrder(1, 2, 3)
                If iRet <> 1 Then
                    Call ErrorMessage("OMR_SetPrintOrder", OMR_GetLastError())
                    GoTo ENDCANCEL
                End If
            End If
            ' The same text goes to the screen first and then to disk. If SaveTextBuffer throws,
            ' the sheet is already shown but not stored.
            RICH_TEXT_BOX.AppendText(sSaveBuffer)
            SaveTextBuffer(hSkDevice, sSaveBuffer, sTime, sFolderPath)
            'フォームの描画
            Me.Refresh()
        Loop While True

' Reached by every exit from this handler: an empty hopper, a failed check, or a call that
' returned an error.
ENDCANCEL:

        ' A failure in SkDv_Close is only reported; nothing else follows it.
        If 0 <> hSkDevice Then

            '読取装置をクローズする
            dwStatus = SkDv_Close(hSkDevice)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_Close", dwStatus)
            End If

        End If

    End Sub

    '''<summary>
    ''' イメージデータ単数取得処理
    ''' </summary>
    Private Sub B_IMAGE_ONLY_S_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_IMAGE_ONLY_S.Click

        Dim hSkDevice As UInt32 = 0
        Dim Info As New SK_DV_SR3500_INFO
        Dim Mode As New SK_DV_SR3500_MODE
        Dim dwStatus As UInt32

        Dim Image As New SK_DV_IMAGE_DATA_CONF
        Dim ImageFile As New SK_DV_IMAGE_FILE_CONF

        Dim ImgConf As New SK_DV_SR3500IMG_CONF
        Dim sImagePathF As String = Nothing
        Dim sImagePathB As String = Nothing

        Dim sFolderPath As String = Nothing
        Dim sTime As String = Nothing
        Dim sSaveBuffer As String = Nothing

        '読取装置をリクエストする
        dwStatus = SkDv_OpenSingle(hSkDevice)
        ' Opens with SkDv_OpenSingle and makes no OMR_ calls, so no barcode or printer unit is set
        ' up here.
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_OpenSingle", dwStatus)
            GoTo ENDCANCEL
        End If


        '読取装置を初期化する
        dwStatus = SkDv_ReqInit(hSkDevice)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_ReqInit", dwStatus)
            GoTo ENDCANCEL
        End If

        '装置の状態とオプション機器の取得
        dwStatus = SkDv_GetInfo(hSkDevice, Info)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetInfo", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を取得する
        dwStatus = SkDv_GetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を設定する
        dwStatus = SkDv_SetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMode", dwStatus)
            GoTo ENDCANCEL
        End If


        'イメージスキャナーオプションが装着されていれば、イメージ種別を高解像度モードに変更する
        If (Info.Main.dwOption And &H4000000) <> 0 Then
            'イメージ設定データを取得する
            dwStatus = SkDv_GetImageConf(hSkDevice, ImgConf)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_GetImageConf", dwStatus)
                GoTo ENDCANCEL
            End If
            ' Only iResoType is changed in the settings just read before they are written back.
            ' Without the scanner option bit, the device's image settings are neither read nor
            ' written.
            ImgConf.iResoType = 4
            dwStatus = SkDv_SetImageConf(hSkDevice, ImgConf)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SetImageConf", dwStatus)
                GoTo ENDCANCEL
            End If
        End If

        RICH_TEXT_BOX.Text = ""

        ' Like the mark loop, this runs until the hopper-empty status or an error jumps to
        ' ENDCANCEL. Each pass scans one form and saves both of its faces.
        Do
            sSaveBuffer = ""
            'タイム情報とフォルダパスを取得する
            Call GetFilePath(sFolderPath, sTime)
            sSaveBuffer = sSaveBuffer & String.Format("[Data_{0}.csv]", sTime) & vbCrLf


            '紙幣原票を搬送する
            dwStatus = SkDv_ReqScanForm(hSkDevice)
            ' Same hopper-empty test as in the mark loop: the low 7 bits of the status are
            ' ignored.
            If (dwStatus And &HFFFFFF80UI) = &H20028880UI Then
                MessageBox.Show("ホッパが空になりました｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                GoTo ENDCANCEL
            ElseIf (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                GoTo ENDCANCEL
            End If

            'イメージデータファイル名を決定する
            Image.iFace = 0
            ' Image is shared by both faces. iFace is set back to 0 at the top of each pass
            ' because the previous pass left it at 1; the other fields are rewritten each pass
            ' with the same values.
            Image.rectCutout.left = 0
            Image.rectCutout.top = 0
            Image.rectCutout.right = 2159
            Image.rectCutout.bottom = 3048
            Image.iColorType = 1
            Image.iRotate = 0
            Image.iResolution = 100
            ' iEncoder is fixed at 0, so neither iParam branch runs. Setting iEncoder to 2 or 4
            ' instead makes them set iParam to 100 or 2 respectively.
            ImageFile.iEncoder = 0
            If ImageFile.iEncoder = 2 Then
                ImageFile.iParam = 100
            End If
            If ImageFile.iEncoder = 4 Then
                ImageFile.iParam = 2
            End If


            ' Built from the same folder and timestamp as the CSV, so a timestamp T yields
            ' ImageF_T.bmp and Data_T.csv side by side in the application folder.
            sImagePathF = String.Format("{0}\ImageF_{1}.bmp", sFolderPath, sTime)
            '表面イメージデータを紙幣原票から取得しファイルに保存する
            dwStatus = SkDv_SaveImageData(hSkDevice, Image, ImageFile, sImagePathF)
            ' A failure here ends the run before the back face is attempted and before this
            ' sheet's text is written.
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageData", dwStatus)
                GoTo ENDCANCEL
            End If


            ' Only the face changes for the back image; every other setting is the one used for
            ' the front.
            Image.iFace = 1
            sImagePathB = String.Format("{0}\ImageB_{1}.bmp", sFolderPath, sTime)
            '裏面イメージデータを紙幣原票から取得しファイルに保存する
            dwStatus = SkDv_SaveImageData(hSkDevice, Image, ImageFile, sImagePathB)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageData", dwStatus)
                GoTo ENDCANCEL
            End If

            'イメージデータセーブ情報をテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & "[ImageData]" & vbCrLf
            ' Only file names, without the folder, are written into the text.
            sSaveBuffer = sSaveBuffer & String.Format("ImageF_{0}.bmp", sTime) & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageB_{0}.bmp", sTime) & vbCrLf & vbCrLf
            RICH_TEXT_BOX.AppendText(sSaveBuffer)
            SaveTextBuffer(hSkDevice, sSaveBuffer, sTime, sFolderPath)
            ' The loop runs on the form's thread, so Refresh forces a repaint that shows the
            ' appended text before the next sheet is fed.
            Me.Refresh()

        Loop While True

ENDCANCEL:
        If 0 <> hSkDevice Then
            '読取装置をクローズする
            dwStatus = SkDv_Close(hSkDevice)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_Close", dwStatus)
            End If

        End If

    End Sub

    '''<summary>
    ''' イメージデータ複数取得処理
    ''' </summary>
    Private Sub B_IMAGE_ONLY_M_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_IMAGE_ONLY_M.Click

        Dim hSkDevice As UInt32 = 0
        ' Starts True so the wait loop after the feed loop calls SkDv_IsThreadRunning at least
        ' once.
        Dim ThreadRunning As Boolean = True

        Dim Info As New SK_DV_SR3500_INFO
        Dim Mode As New SK_DV_SR3500_MODE
        Dim Dwstatus As UInt32 = 0

        Dim Image As New SK_DV_IMAGE_DATA_CONF
        Dim ImageFile As New SK_DV_IMAGE_FILE_CONF

        Dim ImgConf As New SK_DV_SR3500IMG_CONF
        Dim sImagePathF As String = Nothing
        Dim sImagePathB As String = Nothing

        Dim sFolderPath As String = Nothing
        Dim sTime As String = Nothing
        Dim sSaveBuffer As String = Nothing
        ' Passed to every threaded save. It stays 0 unless the callback records a failed save.
        Dim dwSaveStatus As UInt32 = 0

        '  デリゲート。
        Dim pSaveimageCallback As SaveimageCallbackDelegate

        ' One delegate instance serves every save started during this click.
        pSaveimageCallback = AddressOf SaveimageCallback

        '読取装置をリクエストする
        Dwstatus = SkDv_OpenSingle(hSkDevice)
        If Dwstatus <> 0 Then
            Call ErrorMessage("SkDv_OpenSingle", Dwstatus)
            GoTo ENDCANCEL
        End If

        '読取装置を初期化する
        Dwstatus = SkDv_ReqInit(hSkDevice)
        If Dwstatus <> 0 Then
            Call ErrorMessage("SkDv_ReqInit", Dwstatus)
            GoTo ENDCANCEL
        End If

        '装置の状態とオプション機器の取得
        Dwstatus = SkDv_GetInfo(hSkDevice, Info)
        If Dwstatus <> 0 Then
            Call ErrorMessage("SkDv_GetInfo", Dwstatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を取得する
        Dwstatus = SkDv_GetMode(hSkDevice, Mode)
        If Dwstatus <> 0 Then
            Call ErrorMessage("SkDv_GetMode", Dwstatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を設定する
        Dwstatus = SkDv_SetMode(hSkDevice, Mode)
        If Dwstatus <> 0 Then
            Call ErrorMessage("SkDv_SetMode", Dwstatus)
            GoTo ENDCANCEL
        End If


        'イメージスキャナーオプションが装着されていれば、イメージ種別を高解像度モードに変更する
        If (Info.Main.dwOption And &H4000000) <> 0 Then
            'イメージ設定データを取得する
            Dwstatus = SkDv_GetImageConf(hSkDevice, ImgConf)
            If Dwstatus <> 0 Then
                Call ErrorMessage("SkDv_GetImageConf", Dwstatus)
                GoTo ENDCANCEL
            End If
            ImgConf.iResoType = 4

            Dwstatus = SkDv_SetImageConf(hSkDevice, ImgConf)
            If Dwstatus <> 0 Then
                Call ErrorMessage("SkDv_SetImageConf", Dwstatus)
                GoTo ENDCANCEL
            End If
        End If

        RICH_TEXT_BOX.Text = ""

        Do

            sSaveBuffer = ""
            'タイム情報とフォルダパスを取得する
            Call GetFilePath(sFolderPath, sTime)
            sSaveBuffer = sSaveBuffer & String.Format("[Data_{0}.csv]", sTime) & vbCrLf


            '紙幣原票を搬送する
            Dwstatus = SkDv_ReqScanForm(hSkDevice)
            If (Dwstatus And &HFFFFFF80UI) = &H20028880UI Then
                MessageBox.Show("ホッパが空になりました｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Uses Exit Do instead of GoTo ENDCANCEL because saves started for earlier sheets
                ' may still be running. Leaving the loop this way passes through the wait below
                ' before the device is closed.
                Exit Do
            ElseIf (Dwstatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", Dwstatus)
                Exit Do
            End If

            'イメージデータファイル名を決定する
            Image.iFace = 0
            Image.rectCutout.left = 0
            Image.rectCutout.top = 0
            Image.rectCutout.right = 2159
            Image.rectCutout.bottom = 3048
            Image.iColorType = 1
            Image.iRotate = 0
            Image.iResolution = 100
            ImageFile.iEncoder = 0
            If ImageFile.iEncoder = 2 Then
                ImageFile.iParam = 100
            End If
            If ImageFile.iEncoder = 4 Then
                ImageFile.iParam = 2
            End If


            sImagePathF = String.Format("{0}\ImageF_{1}.bmp", sFolderPath, sTime)

            '表面イメージデータを紙幣原票から取得しファイルに保存する
            Dwstatus = SkDv_SaveImageDataThread(hSkDevice, Image, ImageFile, sImagePathF, pSaveimageCallback, dwSaveStatus)
            ' A nonzero status here comes from the call itself. Problems in the save that
            ' continues after it reach dwSaveStatus through the callback instead.
            If Dwstatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageDataThread(Front)", Dwstatus)
                Exit Do
            End If
            Image.iFace = 1
            sImagePathB = String.Format("{0}\ImageB_{1}.bmp", sFolderPath, sTime)
            '裏面イメージデータを紙幣原票から取得しファイルに保存する

            Dwstatus = SkDv_SaveImageDataThread(hSkDevice, Image, ImageFile, sImagePathB, pSaveimageCallback, dwSaveStatus)
            If Dwstatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageDataThread(Back)", Dwstatus)
                Exit Do
            End If

            'イメージデータセーブ情報をテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & "[ImageData]" & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageF_{0}.bmp", sTime) & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageB_{0}.bmp", sTime) & vbCrLf & vbCrLf
            RICH_TEXT_BOX.AppendText(sSaveBuffer)
            SaveTextBuffer(hSkDevice, sSaveBuffer, sTime, sFolderPath)
            Me.Refresh()

        Loop While True

        ' Polls every 100 ms until SkDv_IsThreadRunning reports that no save is running; only then
        ' is dwSaveStatus read and the device closed. An open or setup failure jumps past this
        ' wait, because no save has been started by then.
        Do While ThreadRunning = True
            ''マルチスレッド保存

            ThreadRunning = SkDv_IsThreadRunning(hSkDevice)
            ' Sleep blocks the form's thread, so the window does not repaint while the saves
            ' finish.
            System.Threading.Thread.Sleep(100)
        Loop
        ' The saves' threads call the delegate until they end, so it is kept alive until then.
        GC.KeepAlive(pSaveimageCallback)

        ' The callback leaves the first failed save's status in dwSaveStatus.
        If 0 <> dwSaveStatus Then
            Call ErrorMessage("マルチスレッド保存", dwSaveStatus)
        End If

ENDCANCEL:

        If 0 <> hSkDevice Then

            '読取装置をクローズする
            Dwstatus = SkDv_Close(hSkDevice)
            If Dwstatus <> 0 Then
                Call ErrorMessage("SkDv_Close", Dwstatus)
            End If

        End If

    End Sub

    '''<summary>
    ''' マーク＆イメージデータ単数取得処理（前面）
    ''' </summary>
    Private Sub B_MARK_AND_IMAGE_S_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_MARK_AND_IMAGE_S.Click

        Dim hSkDevice As UInt32 = 0
        Dim Info As New SK_DV_SR3500_INFO
        Dim Mode As New SK_DV_SR3500_MODE
        Dim dwStatus As UInt32

        Dim Image As New SK_DV_IMAGE_DATA_CONF
        Dim ImageFile As New SK_DV_IMAGE_FILE_CONF

        Dim MarkConf As New SK_DV_SR3500MARK_CONF
        Dim MarkInfo As New SK_DV_MARK_INFO

        Dim nDataLen As Integer = 0
        Dim pMark(7440) As Byte

        Dim ImgConf As New SK_DV_SR3500IMG_CONF
        Dim sImagePathF As String = Nothing
        Dim sImagePathB As String = Nothing

        Dim sFolderPath As String = Nothing
        Dim sTime As String = Nothing
        Dim sSaveBuffer As String = Nothing

        '読取装置をリクエストする
        dwStatus = SkDv_OpenSingle(hSkDevice)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_OpenSingle", dwStatus)
            GoTo ENDCANCEL
        End If


        '読取装置を初期化する
        dwStatus = SkDv_ReqInit(hSkDevice)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_ReqInit", dwStatus)
            GoTo ENDCANCEL
        End If

        '装置の状態とオプション機器の取得
        dwStatus = SkDv_GetInfo(hSkDevice, Info)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetInfo", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を取得する
        dwStatus = SkDv_GetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を設定する
        dwStatus = SkDv_SetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        'マーク設定データを取得する
        dwStatus = SkDv_GetMarkConf(hSkDevice, MarkConf)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMarkConf", dwStatus)
            GoTo ENDCANCEL
        End If

        '表裏読み取りに設定する
        MarkConf.iBackSideReading = 1
        ' As in the mark-only handler, only iBackSideReading is changed from the values read, and
        ' the loop checks this field before reading the back face.
        dwStatus = SkDv_SetMarkConf(hSkDevice, MarkConf)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMarkConf", dwStatus)
            GoTo ENDCANCEL
        End If

        'イメージスキャナーオプションが装着されていれば、イメージ設定を読み直して設定する
        If (Info.Main.dwOption And &H4000000) <> 0 Then
            'イメージ設定データを取得する
            dwStatus = SkDv_GetImageConf(hSkDevice, ImgConf)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_GetImageConf", dwStatus)
                GoTo ENDCANCEL
            End If
            ' The image settings are written back exactly as read; unlike the image-only handlers,
            ' iResoType is not changed here.
            dwStatus = SkDv_SetImageConf(hSkDevice, ImgConf)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SetImageConf", dwStatus)
                GoTo ENDCANCEL
            End If
        End If

        RICH_TEXT_BOX.Text = ""

        Do
            sSaveBuffer = ""
            'タイム情報とフォルダパスを取得する
            Call GetFilePath(sFolderPath, sTime)
            sSaveBuffer = sSaveBuffer & String.Format("[Data_{0}.csv]", sTime) & vbCrLf


            '紙幣原票を搬送する
            dwStatus = SkDv_ReqScanForm(hSkDevice)
            If (dwStatus And &HFFFFFF80UI) = &H20028880UI Then
                MessageBox.Show("ホッパが空になりました｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                GoTo ENDCANCEL
            ElseIf (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                GoTo ENDCANCEL
            End If

            sSaveBuffer = sSaveBuffer & "[Front MarkData]" & vbCrLf
            '表面のマークデータを取得する
            nDataLen = pMark.Length
            ' Marks are read before the images are saved. The front face's text is formatted
            ' before MarkInfo and pMark are reused for the back.
            dwStatus = SkDv_ReqGetMarks(hSkDevice, 0, MarkInfo, pMark(0), nDataLen)
            If (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                GoTo ENDCANCEL
            End If

            'マークデータをテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & OutputMarkData(MarkInfo, pMark)
            ' Same test as in the mark-only loop: the back face is read only when the option bit
            ' is set and iBackSideReading is 1.
            If ((Info.Main.dwOption And &H40000000) And MarkConf.iBackSideReading = 1) Then
                sSaveBuffer = sSaveBuffer & "[Back MarkData]" & vbCrLf
                '裏面マークデータを取得する
                nDataLen = pMark.Length
                dwStatus = SkDv_ReqGetMarks(hSkDevice, 1, MarkInfo, pMark(0), nDataLen)
                If (dwStatus <> 0) Then
                    Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                    GoTo ENDCANCEL
                End If
                'マークデータをテキストバッファに出力する
                sSaveBuffer = sSaveBuffer & OutputMarkData(MarkInfo, pMark)
            End If


            'イメージデータファイル名を決定する
            Image.iFace = 0
            Image.rectCutout.left = 0
            Image.rectCutout.top = 0
            Image.rectCutout.right = 2159
            Image.rectCutout.bottom = 3048
            Image.iColorType = 1
            Image.iRotate = 0
            Image.iResolution = 100
            ImageFile.iEncoder = 0
            If ImageFile.iEncoder = 2 Then
                ImageFile.iParam = 100
            End If
            If ImageFile.iEncoder = 4 Then
                ImageFile.iParam = 2
            End If


            sImagePathF = String.Format("{0}\ImageF_{1}.bmp", sFolderPath, sTime)

            '表面イメージデータを紙幣原票から取得しファイルに保存する
            dwStatus = SkDv_SaveImageData(hSkDevice, Image, ImageFile, sImagePathF)
            ' An image failure also discards this sheet's marks, because the text is shown and
            ' written only after both images are saved.
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageData", dwStatus)
                GoTo ENDCANCEL
            End If

            Image.iFace = 1
            sImagePathB = String.Format("{0}\ImageB_{1}.bmp", sFolderPath, sTime)
            '裏面イメージデータを紙幣原票から取得しファイルに保存する

            dwStatus = SkDv_SaveImageData(hSkDevice, Image, ImageFile, sImagePathB)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageData", dwStatus)
                GoTo ENDCANCEL
            End If

            'イメージデータセーブ情報をテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & "[ImageData]" & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageF_{0}.bmp", sTime) & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageB_{0}.bmp", sTime) & vbCrLf & vbCrLf
            RICH_TEXT_BOX.AppendText(sSaveBuffer)

            SaveTextBuffer(hSkDevice, sSaveBuffer, sTime, sFolderPath)


            'フォームの描画
            Me.Refresh()

        Loop While True
ENDCANCEL:

        If 0 <> hSkDevice Then

            '読取装置をクローズする
            dwStatus = SkDv_Close(hSkDevice)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_Close", dwStatus)
            End If

        End If
    End Sub

    '''<summary>
    ''' マーク＆イメージデータ複数取得処理（前面）
    ''' </summary>
    Private Sub B_MARK_AND_IMAGE_M_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_MARK_AND_IMAGE_M.Click

        Dim hSkDevice As UInt32 = 0
        Dim ThreadRunning As Boolean = True

        Dim Info As New SK_DV_SR3500_INFO
        Dim Mode As New SK_DV_SR3500_MODE
        Dim dwStatus As UInt32

        Dim Image As New SK_DV_IMAGE_DATA_CONF
        Dim ImageFile As New SK_DV_IMAGE_FILE_CONF

        Dim MarkConf As New SK_DV_SR3500MARK_CONF
        Dim MarkInfo As New SK_DV_MARK_INFO

        Dim nDataLen As Integer = 0
        Dim pMark(7440) As Byte

        Dim ImgConf As New SK_DV_SR3500IMG_CONF
        Dim sImagePathF As String = Nothing
        Dim sImagePathB As String = Nothing

        Dim sFolderPath As String = Nothing
        Dim sTime As String = Nothing
        Dim sSaveBuffer As String = Nothing

        '  デリゲート。
        Dim pSaveimageCallback As SaveimageCallbackDelegate
        ' Shared by every threaded save in this click and checked only after the wait loop.
        Dim dwSaveStatus As UInt32 = 0

        pSaveimageCallback = AddressOf SaveimageCallback

        '読取装置をリクエストする
        dwStatus = SkDv_OpenSingle(hSkDevice)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_OpenSingle", dwStatus)
            GoTo ENDCANCEL

        End If


        '読取装置を初期化する
        dwStatus = SkDv_ReqInit(hSkDevice)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_ReqInit", dwStatus)
            GoTo ENDCANCEL
        End If

        '装置の状態とオプション機器の取得
        dwStatus = SkDv_GetInfo(hSkDevice, Info)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetInfo", dwStatus)
            GoTo ENDCANCEL

        End If

        '動作モードの設定値を取得する
        dwStatus = SkDv_GetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        '動作モードの設定値を設定する
        dwStatus = SkDv_SetMode(hSkDevice, Mode)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMode", dwStatus)
            GoTo ENDCANCEL
        End If

        'マーク設定データを取得する
        dwStatus = SkDv_GetMarkConf(hSkDevice, MarkConf)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_GetMarkConf", dwStatus)
            GoTo ENDCANCEL

        End If

        '表裏読み取りに設定する
        MarkConf.iBackSideReading = 1
        dwStatus = SkDv_SetMarkConf(hSkDevice, MarkConf)
        If dwStatus <> 0 Then
            Call ErrorMessage("SkDv_SetMarkConf", dwStatus)
            GoTo ENDCANCEL

        End If


        'イメージスキャナーオプションが装着されていれば、イメージ種別を高解像度モードに変更する
        If (Info.Main.dwOption And &H4000000) <> 0 Then
            'イメージ設定データを取得する
            dwStatus = SkDv_GetImageConf(hSkDevice, ImgConf)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_GetImageConf", dwStatus)
                GoTo ENDCANCEL
            End If
            ImgConf.iResoType = 4

            dwStatus = SkDv_SetImageConf(hSkDevice, ImgConf)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SetImageConf", dwStatus)
                GoTo ENDCANCEL

            End If
        End If

        RICH_TEXT_BOX.Text = ""

        Do
            sSaveBuffer = ""
            'タイム情報とフォルダパスを取得する
            Call GetFilePath(sFolderPath, sTime)
            sSaveBuffer = sSaveBuffer & String.Format("[Data_{0}.csv]", sTime) & vbCrLf


            '紙幣原票を搬送する
            dwStatus = SkDv_ReqScanForm(hSkDevice)
            If (dwStatus And &HFFFFFF80UI) = &H20028880UI Then
                MessageBox.Show("ホッパが空になりました｡", "Sk_Dv_Sample", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Exit Do is used on hopper-empty and on every error inside this loop, including
                ' mark-read errors. This way the wait for earlier sheets' saves always runs before
                ' the device is closed.
                Exit Do
            ElseIf (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                Exit Do
            End If

            sSaveBuffer = sSaveBuffer & "[Front MarkData]" & vbCrLf
            '表面のマークデータを取得する
            nDataLen = pMark.Length
            dwStatus = SkDv_ReqGetMarks(hSkDevice, 0, MarkInfo, pMark(0), nDataLen)
            If (dwStatus <> 0) Then
                Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                Exit Do
            End If

            'マークデータをテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & OutputMarkData(MarkInfo, pMark)
            If ((Info.Main.dwOption And &H40000000) And MarkConf.iBackSideReading = 1) Then
                sSaveBuffer = sSaveBuffer & "[Back MarkData]" & vbCrLf
                '裏面マークデータを取得する
                nDataLen = pMark.Length
                dwStatus = SkDv_ReqGetMarks(hSkDevice, 1, MarkInfo, pMark(0), nDataLen)
                If (dwStatus <> 0) Then
                    Call ErrorMessage("SkDv_ReqFeedMarkSheet", dwStatus)
                    Exit Do
                End If
                'マークデータをテキストバッファに出力する
                sSaveBuffer = sSaveBuffer & OutputMarkData(MarkInfo, pMark)
            End If


            'イメージデータファイル名を決定する
            Image.iFace = 0
            Image.rectCutout.left = 0
            Image.rectCutout.top = 0
            Image.rectCutout.right = 2159
            Image.rectCutout.bottom = 3048
            Image.iColorType = 1
            Image.iRotate = 0
            Image.iResolution = 100
            ImageFile.iEncoder = 0
            If ImageFile.iEncoder = 2 Then
                ImageFile.iParam = 100
            End If
            If ImageFile.iEncoder = 4 Then
                ImageFile.iParam = 2
            End If


            sImagePathF = String.Format("{0}\ImageF_{1}.bmp", sFolderPath, sTime)

            '表面イメージデータを紙幣原票から取得しファイルに保存する
            dwStatus = SkDv_SaveImageDataThread(hSkDevice, Image, ImageFile, sImagePathF, pSaveimageCallback, dwSaveStatus)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageDataThread(Front)", dwStatus)
                Exit Do
            End If

            Image.iFace = 1
            sImagePathB = String.Format("{0}\ImageB_{1}.bmp", sFolderPath, sTime)
            '裏面イメージデータを紙幣原票から取得しファイルに保存する

            dwStatus = SkDv_SaveImageDataThread(hSkDevice, Image, ImageFile, sImagePathB, pSaveimageCallback, dwSaveStatus)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_SaveImageDataThread(Back)", dwStatus)
                Exit Do

            End If
            'イメージデータセーブ情報をテキストバッファに出力する
            sSaveBuffer = sSaveBuffer & "[ImageData]" & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageF_{0}.bmp", sTime) & vbCrLf
            sSaveBuffer = sSaveBuffer & String.Format("ImageB_{0}.bmp", sTime) & vbCrLf & vbCrLf
            RICH_TEXT_BOX.AppendText(sSaveBuffer)
            SaveTextBuffer(hSkDevice, sSaveBuffer, sTime, sFolderPath)


            Me.Refresh()

        Loop While True

        ' Same polling as in the threaded image-only handler: it checks every 100 ms until no save
        ' thread is running.
        Do While ThreadRunning = True
            ''マルチスレッド保存

            ThreadRunning = SkDv_IsThreadRunning(hSkDevice)
            System.Threading.Thread.Sleep(100)
        Loop
        ' The saves' threads call the delegate until they end, so it is kept alive until then.
        GC.KeepAlive(pSaveimageCallback)

        ' The save status is reported after every save has finished, separately from any error
        ' that ended the feed loop.
        If 0 <> dwSaveStatus Then
            Call ErrorMessage("マルチスレッド保存", dwSaveStatus)
        End If

ENDCANCEL:

        If 0 <> hSkDevice Then

            '読取装置をクローズする
            dwStatus = SkDv_Close(hSkDevice)
            If dwStatus <> 0 Then
                Call ErrorMessage("SkDv_Close", dwStatus)
            End If

        End If
    End Sub

    '''<summary>
    ''' 終了処理
    ''' </summary>
    Private Sub B_QUIT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_QUIT.Click

        Dim iRet As Integer = 0

        ' Show returns a DialogResult, which is stored here as its Integer value.
        iRet = System.Windows.Forms.MessageBox.Show _
            ("サンプルプログラムを終了しますか?", _
              "Sk_Dv_Sample", _
              System.Windows.Forms.MessageBoxButtons.YesNo, _
              System.Windows.Forms.MessageBoxIcon.Information)

        If System.Windows.Forms.DialogResult.Yes = iRet Then 'の場合には OK 又は Yes を押された事になります。
            ' The form is closed only after Yes; No leaves the form open.
            Me.Close()
        End If

    End Sub

    ''' -------------------------------------------------------------------------------------------------
    ''' エラーメッセージを出力する（表示）
    ''' -------------------------------------------------------------------------------------------------
    '''<summary>
    ''' エラーメッセージを出力する（表示）
    ''' </summary>
    Public Sub ErrorMessage(ByRef sFuncName As String, ByVal dwStatus As Integer)

        ' Hex turns the status into uppercase hexadecimal text. Because that text is already a
        ' string, the 00000000 format is not applied, so a status of 255 with the name SkDv_Close
        ' gives "SkDv_Close エラー (0xFF)".
        Dim errmsg As String = String.Format("{0} エラー (0x{1:00000000})", sFuncName, Hex(dwStatus))

        ' The box is modal, so the calling handler waits here until the box is closed before it
        ' continues or jumps.
        MessageBox.Show(errmsg, _
                        "Sk_Dv_Sample", _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Information)

    End Sub


    ''' -------------------------------------------------------------------------------------------------
    ''' マークデータを文字列化する（テキストファイル出力用）
    ''' -------------------------------------------------------------------------------------------------
    '''<summary>
    ''' マークデータを文字列化する（テキストファイル出力用）
    ''' </summary>
    Public Function OutputMarkData(ByVal MarkInfo As SK_DV_MARK_INFO, ByRef pszMarks() As Byte) As String
        Dim nMark As Integer
        Dim sOutputData As String = Nothing

        ' The grid is written only when there is a mark buffer and more than 4 columns. Otherwise
        ' only the trailing blank line is returned.
        If (pszMarks IsNot Nothing And 4 < MarkInfo.iColumns) Then
            ' This builds the header row: a blank label cell, then each column number in two
            ' digits. For iColumns = 5 it reads "   ,01,02,03,04,05,".
            sOutputData = "   ,"

            For i As Integer = 0 To MarkInfo.iColumns - 1
                sOutputData = sOutputData & String.Format("{0:00},", i + 1)
            Next
            sOutputData = sOutputData & vbCrLf

            ' Writes one text row per mark row, each labelled with a three-digit number such as
            ' "001,".
            For i As Integer = 0 To MarkInfo.iRows - 1
                sOutputData = sOutputData & String.Format("{0:000},", i + 1)
                For j As Integer = 0 To MarkInfo.iColumns - 1
                    ' Marks are stored row by row, so with 5 columns the mark at row 2, column 3
                    ' is entry 1 * 5 + 2 = 7.
                    nMark = pszMarks(i * MarkInfo.iColumns + j)
                    ' Each mark value is printed with at least two digits and a trailing comma, so
                    ' a value of 3 becomes "03,".
                    sOutputData = sOutputData & String.Format("{0:00},", nMark)
                Next
                sOutputData = sOutputData & vbCrLf
            Next
        End If

        sOutputData = sOutputData & vbCrLf

        Return (sOutputData)

    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' バーコードデータを文字列化する（テキストファイル出力用）
    ''' -------------------------------------------------------------------------------------------------
    '''<summary>
    ''' バーコードデータを文字列化する（テキストファイル出力用）
    ''' </summary>
    Public Function OutputBarcodeData(ByRef nReadCount As Integer, ByRef sBcData(,) As Byte, ByVal sBcType() As Byte, ByVal nBcDataLen() As Integer) As String

        Dim sBarcodeData As String = Nothing
        Dim sOutputData As String = Nothing
        Dim sBarcodeType As String = Nothing

        ' Builds one text row per barcode read, for indexes 0 to nReadCount - 1. With a count of 0
        ' the result is Nothing.
        For i As Integer = 0 To (nReadCount - 1)

            ' Cleared for each barcode so that each row holds only its own data.
            sBarcodeData = Nothing
            ' The type byte is read as a character and mapped to a name; a byte not listed gives
            ' UNKNOWN.
            Select Case Chr(sBcType(i))
                Case "a"c
                    sBarcodeType = "CODE-39"
                Case "b"c
                    sBarcodeType = "ITF"
                Case "c"c
                    sBarcodeType = "NW-7"
                Case "d"c
                    sBarcodeType = "JAN/EAN/UPC"
                Case "e"c
                    sBarcodeType = "CODE-128"
                Case "f"c
                    sBarcodeType = "INDUSTRIAL 2OF5"
                Case "g"c
                    sBarcodeType = "COOP 2OF5"
                Case "h"c
                    sBarcodeType = "CODE-93"
                ' For "@" no name is assigned, so the row reuses the name of the previous barcode,
                ' or has none if it is the first.
                Case "@"c
                Case Else
                    sBarcodeType = "UNKNOWN"
            End Select
            ' Exactly nBcDataLen(i) bytes of row i are turned into characters with Chr; bytes past
            ' that length are ignored.
            For j As Integer = 0 To (nBcDataLen(i) - 1)
                sBarcodeData = sBarcodeData & Chr(sBcData(i, j))
            Next
            ' For example, index 0, type "a" and data ABC give "01,CODE-39        :ABC", with the
            ' name left-aligned and padded to 15 characters.
            sOutputData = sOutputData & String.Format("{0:00},{1,-15}:{2}", i + 1, sBarcodeType, sBarcodeData) & vbCrLf

        Next
        Return (sOutputData)
    End Function

    ''' -------------------------------------------------------------------------------------------------
    ''' ファイル出力用のパス情報とタイム情報を取得する
    ''' -------------------------------------------------------------------------------------------------
    '''<summary>
    ''' ファイル出力用のパス情報とタイム情報を取得する
    ''' </summary>
    Public Sub GetFilePath(ByRef pstrFolderPath As String, ByRef pstrTime As String)
        Dim Time As DateTime = DateTime.Now
        ' The timestamp has 17 digits, from the year down to milliseconds, and appears in every
        ' file name for the sheet. Two calls within the same millisecond give the same names, and
        ' SaveTextBuffer then appends both sheets to one CSV.
        pstrTime = Time.ToString("yyyyMMddHHmmssfff")
        'Fileフォルダのパスを取得する
        pstrFolderPath = My.Application.Info.DirectoryPath

    End Sub


    ''' -------------------------------------------------------------------------------------------------
    ''' テキストバッファのデータをテキストファイルに書き込む
    ''' -------------------------------------------------------------------------------------------------
    '''<summary>
    ''' テキストバッファのデータをテキストファイルに書き込む
    ''' </summary>
    Public Sub SaveTextBuffer(ByVal hSkDevice As Integer, ByVal strTextBuffer As String, ByRef strTime As String, ByRef strFolderPath As String)

        ' Uses the same name as the "[Data_...csv]" header that the handlers put at the top of the
        ' buffer, so a new file's first line names the file itself.
        Dim strFilePath As String = strFolderPath & "\Data_" & strTime & ".csv"

        Dim tx As IO.StreamWriter = Nothing

        Try
            ' True opens the file for appending and creates it if it does not exist. A second
            ' write with the same timestamp adds to the end instead of replacing the file.
            tx = New IO.StreamWriter(strFilePath, True)
            tx.Write(strTextBuffer)

        Finally
            ' Finally closes the writer even when Write throws. With no Catch, the exception still
            ' reaches the calling handler.
            If tx IsNot Nothing Then
                tx.Close()

            End If
        End Try

    End Sub


End Class
