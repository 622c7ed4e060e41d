' === スキャナーデバイスの各種定数群 ===
Public Module SkCommIoErr

    ''' <summary>
    ''' Masking a status with this keeps its module part, for example &amp;H2021000F And
    ''' &amp;HFFFF0000 gives &amp;H20210000.
    ''' </summary>
    Public Const SKIO_STS_MODULE_MASK = &HFFFF0000
    Public Const SKIO_STS_MODULE = &H20210000

    ''' <summary>
    ''' Zero means success, and each error below carries the module value in its upper 16 bits.
    ''' </summary>
    Public Const SKIO_STS_SUCCESS = &H0
    Public Const SKIO_STS_EXECUTE_ERR = &H20210001
    Public Const SKIO_STS_NONE_DEVICE = &H20210002
    Public Const SKIO_STS_HANDLE_ERR = &H20210003
    Public Const SKIO_STS_PARAM_ERR = &H20210004
    Public Const SKIO_STS_MEM_ALLOC_ERR = &H20210005
    Public Const SKIO_STS_CREATE_EVENT_ERR = &H20210006
    Public Const SKIO_STS_USED_DEVICE = &H2021000E
    Public Const SKIO_STS_WAIT_TIMEOUT = &H2021000F

End Module
