' Stand-ins for the LibUsbDotNet.Main types Form1 uses.
Namespace Main

    Public Class UsbDeviceFinder
        Private ReadOnly vid, pid As Integer

        Public Sub New(ByVal vid As Integer, ByVal pid As Integer)
            Me.vid = vid
            Me.pid = pid
        End Sub

        Public Function Check(ByVal registry As UsbRegistry) As Boolean
            Return registry.Vid = vid AndAlso registry.Pid = pid
        End Function
    End Class

    ''' <summary>
    ''' A plugged-in device as the system lists it.
    ''' </summary>
    Public Class UsbRegistry
        Public ReadOnly Vid, Pid As Integer

        Public Sub New(ByVal vid As Integer, ByVal pid As Integer)
            Me.Vid = vid
            Me.Pid = pid
        End Sub
    End Class

    Public Class UsbRegDeviceList
        Inherits List(Of UsbRegistry)
    End Class

    ''' <summary>
    ''' The request type and wLength are not kept: the stand-in device answers by bRequest, and
    ''' the length travels as ControlTransfer's own argument.
    ''' </summary>
    Public Structure UsbSetupPacket
        Public ReadOnly Request As Byte
        Public ReadOnly Value, Index As Short

        Public Sub New(ByVal requestType As Byte, ByVal request As Byte, ByVal value As Short, ByVal index As Short, ByVal length As Short)
            Me.Request = request
            Me.Value = value
            Me.Index = index
        End Sub
    End Structure

End Namespace
