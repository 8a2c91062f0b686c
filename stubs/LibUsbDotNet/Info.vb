' Stand-in for the LibUsbDotNet.Info type Form1 uses.
Namespace Info

    Public Class UsbDeviceInfo
        Public ReadOnly ProductString As String

        Public Sub New(ByVal productString As String)
            Me.ProductString = productString
        End Sub
    End Class

End Namespace
