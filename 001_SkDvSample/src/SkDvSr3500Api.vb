''' <summary>
''' Binds the functions of SkDvSr3500Img.dll for use from VB and supplies a callback for the
''' threaded image save, and every bound function returns a UInteger status to compare with the
''' SKIO_STS constants. SkDv_OpenSingle or SkDv_OpenWithOmrapi writes a handle through its ByRef
''' argument, and the later calls take that handle by value, so an open must come first and
''' SkDv_Close ends the handle's use. Settings move through Get/Set pairs that pass structures by
''' reference. The threaded save passes a delegate and a ByRef status word to the DLL, and
''' SaveimageCallback records the first failing status in that word.
''' </summary>
Public Module SkDvSr3500Api

    ''' <summary>
    ''' It takes no handle, so it can be called before any open.
    ''' </summary>
    Public Declare Function SkDv_GetModuleInfo Lib "SkDvSr3500Img.dll" (ByRef pModuleInfo As SK_DV_MODULE_INFO) As UInteger
    Public Declare Function SkDv_OpenSingle Lib "SkDvSr3500Img.dll" (ByRef SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_OpenWithOmrapi Lib "SkDvSr3500Img.dll" (ByRef SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_Close Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqInit Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_GetInfo Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvInfo As SK_DV_SR3500_INFO) As UInteger
    Public Declare Function SkDv_GetMode Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvMode As SK_DV_SR3500_MODE) As UInteger
    Public Declare Function SkDv_SetMode Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvMode As SK_DV_SR3500_MODE) As UInteger
    Public Declare Function SkDv_GetMarkConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvMarkConf As SK_DV_SR3500MARK_CONF) As UInteger
    Public Declare Function SkDv_SetMarkConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvMarkConf As SK_DV_SR3500MARK_CONF) As UInteger
    Public Declare Function SkDv_GetImageConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvImageConf As SK_DV_SR3500IMG_CONF) As UInteger
    Public Declare Function SkDv_SetImageConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pDvImageConf As SK_DV_SR3500IMG_CONF) As UInteger
    Public Declare Function SkDv_ReqGetStatus Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pStatusChar As SK_DV_SR3500_STATUS_CHAR) As UInteger
    Public Declare Function SkDv_ReqGetSensor Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pdwSensor As UInteger) As UInteger
    Public Declare Function SkDv_ReqFeedMarkSheet Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqScanForm Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqEjectForm Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByVal iDirection As UInteger) As UInteger
    Public Declare Function SkDv_ReqClearError Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    ''' <summary>
    ''' pMarks and piBufSize are both ByRef, so the DLL can write the mark bytes and a size back
    ''' through them.
    ''' </summary>
    Public Declare Function SkDv_ReqGetMarks Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByVal iFace As UInteger, ByRef pMarkInfo As SK_DV_MARK_INFO, ByRef pMarks As Byte, ByRef piBufSize As UInteger) As UInteger
    Public Declare Function SkDv_GetFormSize Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pSizeForm As SIZE) As UInteger
    Public Declare Function SkDv_SaveImageData Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pImageDataConf As SK_DV_IMAGE_DATA_CONF, ByRef pImageFileConf As SK_DV_IMAGE_FILE_CONF, ByVal strFilename As String) As UInteger
    ''' <summary>
    ''' The delegate becomes a native function pointer, so it must stay referenced from managed code
    ''' as long as the DLL may call it. Otherwise the garbage collector can reclaim it.
    ''' </summary>
    Public Declare Function SkDv_SaveImageDataThread Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pImageDataConf As SK_DV_IMAGE_DATA_CONF, ByRef pImageFileConf As SK_DV_IMAGE_FILE_CONF, ByVal strFilename As String, ByVal fnSaveImageCallback As SaveimageCallbackDelegate, ByRef lpParameter As UInteger) As UInteger
    Public Declare Function SkDv_IsThreadRunning Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    ''' <summary>
    ''' The image comes back through a ByRef Object, while SkDv_DestroyImage takes a ByRef UInteger.
    ''' </summary>
    Public Declare Function SkDv_CreateImage Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pImageDataConf As SK_DV_IMAGE_DATA_CONF, ByRef ppImageData As Object) As UInteger
    Public Declare Function SkDv_DestroyImage Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger, ByRef pImageData As UInteger) As UInteger

    ' === 非同期向けデリゲート ===
    Public Delegate Function SaveimageCallbackDelegate(ByRef ImageData As SK_DV_IMAGE_DATA_CONF, _
                                                       ByRef ImageFile As SK_DV_IMAGE_FILE_CONF, _
                                                       ByVal strFilename As String, _
                                                       ByVal Status As UInteger, _
                                                       ByRef lpParameter As UInteger) As UInteger

    ''' <summary>
    ''' It keeps only the first error seen in lpParameter, and the caller must set that word to zero
    ''' beforehand. For example, with lpParameter at 0, Status &amp;H2021000F stores &amp;H2021000F,
    ''' and a later &amp;H20210001 leaves it unchanged.
    ''' </summary>
    Public Function SaveimageCallback(ByRef ImageData As SK_DV_IMAGE_DATA_CONF, _
                                      ByRef ImageFile As SK_DV_IMAGE_FILE_CONF, _
                                      ByVal strFilename As String, _
                                      ByVal Status As UInteger, _
                                      ByRef lpParameter As UInteger) As UInteger

        ' Success leaves lpParameter untouched, so a zero word afterwards means no failure was
        ' reported.
        If Status <> SkCommIoErr.SKIO_STS_SUCCESS Then
            ' A non-zero word already holds an earlier error, and that error is not overwritten.
            If lpParameter = 0 Then
                lpParameter = Status
            End If
        End If

        ' The result is 0 on every path, so the callback reports errors only through lpParameter.
        Return 0
    End Function

    ' === 以下非公開メソッド定義 ===
    Public Declare Function SkDv_ReqGetInfo Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    ''' <summary>
    ''' These Req variants take only the handle and pass no structure, so no data can come back
    ''' through their arguments.
    ''' </summary>
    Public Declare Function SkDv_ReqGetMode Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqSetMode Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqGetMarkConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqSetMarkConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqGetImageConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger
    Public Declare Function SkDv_ReqSetImageConf Lib "SkDvSr3500Img.dll" (ByVal SkDvHandle As UInteger) As UInteger

End Module
