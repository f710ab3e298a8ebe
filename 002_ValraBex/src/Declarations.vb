''' <summary>
''' Work strings and Windows calls the parts share.
''' </summary>
Public Module Declarations
    Public Tempstring As String
    Public Nstr As String

    ''' <summary>
    ''' Sends a control code to a device opened with CreateFile; nonzero on success.
    ''' </summary>
    Public Declare Function DeviceIoControl Lib "kernel32" (ByVal hDevice As IntPtr, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer,
        ByVal lpOutBuffer As IntPtr, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As UInteger, ByVal lpOverlapped As IntPtr) As Integer
End Module
