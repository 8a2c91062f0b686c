' Stand-in for LibUsbDotNet's UsbDevice, which no package registry here serves: only the members
' Form1 calls. The one device it can list and open is DfuDevice, the stand-in for the hardware.
Public Class UsbDevice
    Private ReadOnly device As DfuDevice
    Private open As Boolean

    Private Sub New(ByVal device As DfuDevice)
        Me.device = device
        open = True
        Info = New UsbDeviceInfo(DfuDevice.ProductString)
    End Sub

    ''' <summary>
    ''' The devices plugged in now: the stand-in device while its memory file exists.
    ''' </summary>
    Public Shared ReadOnly Property AllWinUsbDevices As UsbRegDeviceList
        Get
            Dim devices As New UsbRegDeviceList()
            If DfuDevice.PluggedIn Then devices.Add(New UsbRegistry(DfuDevice.VendorId, DfuDevice.ProductId))
            Return devices
        End Get
    End Property

    ''' <summary>
    ''' Opens the first plugged-in device with the finder's vendor and product id, or returns Nothing.
    ''' </summary>
    Public Shared Function OpenUsbDevice(ByVal finder As UsbDeviceFinder) As UsbDevice
        For Each registry As UsbRegistry In AllWinUsbDevices
            If finder.Check(registry) Then Return New UsbDevice(New DfuDevice())
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is held for closed devices, so nothing is freed; open devices stay usable.
    ''' </summary>
    Public Shared Sub [Exit]()
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return open
        End Get
    End Property

    Public ReadOnly Property Info As UsbDeviceInfo

    ''' <summary>
    ''' The configuration values: one while the device is plugged in, none once it is gone.
    ''' </summary>
    Public ReadOnly Property Configs As List(Of Byte)
        Get
            Return If(DfuDevice.PluggedIn, New List(Of Byte) From {1}, New List(Of Byte)())
        End Get
    End Property

    Public Sub Close()
        open = False
    End Sub

    Public Function ControlTransfer(ByVal setupPacket As UsbSetupPacket, ByVal buffer As Byte(), ByVal bufferLength As Integer, ByRef lengthTransferred As Integer) As Boolean
        lengthTransferred = 0
        Return open AndAlso device.ControlTransfer(setupPacket, buffer, bufferLength, lengthTransferred)
    End Function
End Class
