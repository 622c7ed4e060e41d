' === 読取装置ドライバの構造体定義 ===
''' <summary>
''' The structures that SkDvSr3500Api passes to the driver by reference. Fields are laid out in
''' order as plain 32-bit values, so the driver sees them in the same sequence.
''' </summary>
Public Module SkDvSr3500Prm

    Public Structure SK_DV_MODULE_INFO
        Public dwVersion As UInteger
    End Structure

    Public Structure SK_DEVICE_INFO
        ' オプション機器のビット (&H40000000 裏面読取, &H20000000 バーコード, &H10000000/&H8000000 プリンタ, &H4000000 イメージ)
        Public dwOption As UInteger
    End Structure

    Public Structure SK_DV_SR3500_INFO
        Public Main As SK_DEVICE_INFO
    End Structure

    Public Structure SK_DV_SR3500_MODE
        Public dwMode As UInteger
    End Structure

    Public Structure SK_DV_SR3500MARK_CONF
        Public iBackSideReading As Integer
        Public iColumns As Integer
    End Structure

    Public Structure SK_DV_SR3500IMG_CONF
        Public iResoType As Integer
    End Structure

    Public Structure SK_DV_SR3500_STATUS_CHAR
        Public dwStatus As UInteger
    End Structure

    Public Structure SK_DV_MARK_INFO
        Public iRows As Integer
        Public iColumns As Integer
    End Structure

    Public Structure SIZE
        Public cx As Integer
    End Structure

    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    Public Structure SK_DV_IMAGE_DATA_CONF
        Public iFace As Integer
        Public rectCutout As RECT
        Public iColorType As Integer
        Public iRotate As Integer
        Public iResolution As Integer
    End Structure

    Public Structure SK_DV_IMAGE_FILE_CONF
        Public iEncoder As Integer
        Public iParam As Integer
    End Structure

End Module
