' Stand-in for the device itself, which can't be had here: one device in DFU mode, vendor &H227C
' and product &HFFFF. It is plugged in while the file named by the environment variable
' DFU_DEVICE exists; that file is its flash memory from address &H08000000, as long as the file is.
Friend Class DfuDevice
    Public Const VendorId As Integer = &H227C
    Public Const ProductId As Integer = &HFFFF
    Public Const ProductString As String = "DFU stand-in device"

    Public Shared ReadOnly Property PluggedIn As Boolean
        Get
            Return File.Exists(MemoryFile)
        End Get
    End Property

    Private Shared ReadOnly Property MemoryFile As String
        Get
            Return Environment.GetEnvironmentVariable("DFU_DEVICE")
        End Get
    End Property

    ''' <summary>
    ''' Answers no request yet, as a device that stalls them all.
    ''' </summary>
    Public Function ControlTransfer(ByVal setup As UsbSetupPacket, ByVal buffer As Byte(), ByVal length As Integer, ByRef transferred As Integer) As Boolean
        Return False
    End Function
End Class
