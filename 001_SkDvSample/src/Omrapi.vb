' === OMR API (バーコードリーダ・プリンタユニット) の関数定義 ===
''' <summary>
''' OMR_ calls act on the device opened with SkDv_OpenWithOmrapi. They return 1 on success; on
''' failure the error code comes from OMR_GetLastError.
''' </summary>
Public Module Omrapi

    ' 読取エリア (先頭要素のみ既定値のまま渡す)
    Public Structure OMR_BARCODE_AREA
        Public iArea As Integer
    End Structure

    Public Declare Function OMR_GetLastError Lib "OMRAPI.dll" () As UInteger

    ' === バーコードリーダユニット ===
    Public Declare Function OMR_SetBarcodeReaderUnit Lib "OMRAPI.dll" (ByVal iUse As Integer) As Integer
    Public Declare Function OMR_SetBarCodeArea Lib "OMRAPI.dll" (ByRef pArea As OMR_BARCODE_AREA) As Integer
    Public Declare Function OMR_SetBarCodeReadType Lib "OMRAPI.dll" (ByVal iReadType As Integer) As Integer
    Public Declare Function OMR_SetBarCodeCheckDigit Lib "OMRAPI.dll" (ByVal cBarType As Char, ByVal iCheck As Integer) As Integer
    Public Declare Function OMR_SetBarCodeOption Lib "OMRAPI.dll" (ByVal cBarType As Char, ByVal iOption As Integer) As Integer
    Public Declare Function OMR_GetBarcodeInfo Lib "OMRAPI.dll" (ByRef nReadCount As Integer, ByRef nErrCount As Integer) As Integer
    ''' <summary>
    ''' nIndex counts from 1. pType receives the type letter; pData receives the data, up to
    ''' pDataLen bytes, and pDataLen is set to the length copied.
    ''' </summary>
    Public Declare Function OMR_GetBarcodeData Lib "OMRAPI.dll" (ByVal nIndex As Integer, ByRef pType As Byte, ByRef pDataLen As Integer, ByRef pData As Byte) As Integer

    ' === プリンタユニット ===
    Public Declare Function OMR_SetPrinterUnit Lib "OMRAPI.dll" (ByVal iUse As Integer) As Integer
    Public Declare Function OMR_SetPrintMode Lib "OMRAPI.dll" (ByVal iMode As Integer) As Integer
    Public Declare Function OMR_SetPrintPosition Lib "OMRAPI.dll" (ByVal iPosition As Integer) As Integer
    Public Declare Function OMR_SetPrintAngle Lib "OMRAPI.dll" (ByVal iAngle As Integer) As Integer
    Public Declare Function OMR_SetPrintFontSize Lib "OMRAPI.dll" (ByVal iSize As Integer) As Integer
    Public Declare Function OMR_SetPrintFontPitch Lib "OMRAPI.dll" (ByVal iPitch As Integer) As Integer
    Public Declare Function OMR_SetPrintString Lib "OMRAPI.dll" (ByVal iNo As Integer, ByVal strPrint As String) As Integer
    Public Declare Function OMR_SetPrintOrder Lib "OMRAPI.dll" (ByVal iFirst As Integer, ByVal iSecond As Integer, ByVal iThird As Integer) As Integer

End Module
