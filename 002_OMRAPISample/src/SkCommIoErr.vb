' Defines status codes where zero means success and each error is a shared module value plus a
' small offset in the low 16 bits.
Option Strict Off
Option Explicit On

Public Module SkCommIoErr
	''' <summary>
	''' Masking an error keeps its upper 16 bits, e.g. &amp;H20210004 And &amp;HFFFF0000 gives
	''' &amp;H20210000, which matches SKIO_STS_MODULE, while success stays 0.
	''' </summary>
	Public Const SKIO_STS_MODULE_MASK As Integer = &HFFFF0000
	Public Const SKIO_STS_MODULE As Integer = &H20210000
	Public Const SKIO_STS_SUCCESS As Integer = 0
	Public Const SKIO_STS_EXECUTE_ERR As Integer = (SKIO_STS_MODULE + &H1)
	Public Const SKIO_STS_NONE_DEVICE As Integer = (SKIO_STS_MODULE + &H2)
	Public Const SKIO_STS_HANDLE_ERR As Integer = (SKIO_STS_MODULE + &H3)
	Public Const SKIO_STS_PARAM_ERR As Integer = (SKIO_STS_MODULE + &H4)
	Public Const SKIO_STS_MEM_ALLOC_ERR As Integer = (SKIO_STS_MODULE + &H5)
	Public Const SKIO_STS_CREATE_EVENT_ERR As Integer = (SKIO_STS_MODULE + &H6)
	
	Public Const SKIO_STS_USED_DEVICE As Integer = (SKIO_STS_MODULE + &HE)
	Public Const SKIO_STS_WAIT_TIMEOUT As Integer = (SKIO_STS_MODULE + &HF)
	
End Module
