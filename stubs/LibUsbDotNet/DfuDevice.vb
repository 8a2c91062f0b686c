' Stand-in for the device itself, which can't be had here: one device in DFU mode, vendor &H227C
' and product &HFFFF. It is plugged in while the file named by the environment variable
' DFU_DEVICE exists; that file is its flash memory from address &H08000000, as long as the file is.
' It answers the DFU 1.1 requests Form1 sends, on interface 0, from its state and that memory.
Friend Class DfuDevice
    Public Const VendorId As Integer = &H227C
    Public Const ProductId As Integer = &HFFFF
    Public Const ProductString As String = "DFU stand-in device"

    Private Const FlashStart As Long = &H8000000
    Private Const PageSize As Integer = 2048
    Private Const PollTimeout As Byte = 10
    Private Const DFU_DNLOAD As Byte = 1, DFU_GETSTATUS As Byte = 3, DFU_CLRSTATUS As Byte = 4, DFU_GETSTATE As Byte = 5, DFU_ABORT As Byte = 6
    Private Const dfuIDLE As Byte = 2, dfuDNLOAD_SYNC As Byte = 3, dfuDNBUSY As Byte = 4, dfuDNLOAD_IDLE As Byte = 5, dfuMANIFEST_SYNC As Byte = 6, dfuERROR As Byte = 10
    Private Const OK As Byte = 0, errAddress As Byte = 8, errUnknown As Byte = 14, errStalledPKT As Byte = 15

    Private state As Byte = dfuIDLE
    Private status As Byte = OK
    Private pointer As Long
    Private block As Byte()
    Private blockNumber As Integer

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
    ''' A request not valid in the current state answers False, as a stall, and puts the device in
    ''' dfuERROR. A downloaded block waits in dfuDNLOAD_SYNC until the next GETSTATUS carries it out.
    ''' </summary>
    Public Function ControlTransfer(ByVal setup As UsbSetupPacket, ByVal buffer As Byte(), ByVal length As Integer, ByRef transferred As Integer) As Boolean
        ' Unplugged, it answers nothing and loses its state, so it comes back in dfuIDLE.
        If Not PluggedIn Then
            state = dfuIDLE
            status = OK
            Return False
        End If
        If setup.Index <> 0 Then Return Stall()

        Select Case setup.Request
            Case DFU_DNLOAD
                If state <> dfuIDLE AndAlso state <> dfuDNLOAD_IDLE Then Return Stall()
                If length = 0 Then
                    state = dfuMANIFEST_SYNC
                Else
                    block = New Byte(length - 1) {}
                    Array.Copy(buffer, block, length)
                    blockNumber = setup.Value
                    state = dfuDNLOAD_SYNC
                End If
                transferred = length
            Case DFU_GETSTATUS
                If state = dfuDNLOAD_SYNC Then
                    Execute()
                ElseIf state = dfuDNBUSY Then
                    state = dfuDNLOAD_IDLE
                ElseIf state = dfuMANIFEST_SYNC Then
                    state = dfuIDLE
                End If
                Return Answer(New Byte() {status, If(state = dfuDNBUSY, PollTimeout, 0), 0, 0, state, 0}, buffer, length, transferred)
            Case DFU_GETSTATE
                Return Answer(New Byte() {state}, buffer, length, transferred)
            Case DFU_CLRSTATUS
                If state <> dfuERROR Then Return Stall()
                state = dfuIDLE
                status = OK
            Case DFU_ABORT
                If state = dfuERROR OrElse state = dfuDNBUSY Then Return Stall()
                state = dfuIDLE
            Case Else
                Return Stall()
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A block with wValue 0 is a command: &amp;H21 sets the address pointer, &amp;H41 erases the page
    ''' that holds the address. Any other block is written at the address pointer.
    ''' </summary>
    Private Sub Execute()
        state = dfuDNBUSY
        If blockNumber <> 0 Then
            Store(pointer, block)
        ElseIf block(0) = &H21 Then
            pointer = BitConverter.ToUInt32(block, 1)
        ElseIf block(0) = &H41 Then
            Store(BitConverter.ToUInt32(block, 1) And Not (PageSize - 1), Enumerable.Repeat(CByte(&HFF), PageSize).ToArray())
        Else
            Fail(errUnknown)
        End If
    End Sub

    Private Sub Store(ByVal address As Long, ByVal data As Byte())
        Using memory As New FileStream(MemoryFile, FileMode.Open, FileAccess.Write)
            If address < FlashStart OrElse address - FlashStart + data.Length > memory.Length Then
                Fail(errAddress)
            Else
                memory.Seek(address - FlashStart, SeekOrigin.Begin)
                memory.Write(data, 0, data.Length)
            End If
        End Using
    End Sub

    Private Sub Fail(ByVal code As Byte)
        state = dfuERROR
        status = code
    End Sub

    Private Function Stall() As Boolean
        Fail(errStalledPKT)
        Return False
    End Function

    Private Shared Function Answer(ByVal data As Byte(), ByVal buffer As Byte(), ByVal length As Integer, ByRef transferred As Integer) As Boolean
        transferred = Math.Min(length, data.Length)
        Array.Copy(data, buffer, transferred)
        Return True
    End Function
End Class
