' The device handle is Shared in Form1 and the stand-in device is chosen by an environment
' variable, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' GetTempFileName creates each file empty, so the constructor must fill the memory file before
    ''' any test writes to it.
    ''' </summary>
    Private ReadOnly memory As String = Path.GetTempFileName()
    Private ReadOnly firmware As String = Path.GetTempFileName()
    Private ReadOnly form As New Form1()

    Public Sub New()
        ' 65536 zero bytes act as device flash from &H08000000 through &H0800FFFF; a write ending
        ' past that length fails in Store with errAddress.
        File.WriteAllBytes(memory, New Byte(65535) {})
        ' While the file this variable names exists, DfuDevice.PluggedIn is True, so the device
        ' can be listed and opened.
        Environment.SetEnvironmentVariable("DFU_DEVICE", memory)
        ' The handle is Shared, so one left open by an earlier test is cleared here before this
        ' test uses it.
        Form1.MyUsbDevice = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        File.Delete(memory)
        File.Delete(firmware)
    End Sub

    Private Sub Raise(ByVal handler As String, ByVal e As EventArgs)
        ' The handlers are private instance methods, so reflection calls them with the form as
        ' sender; a misspelled name makes GetMethod return Nothing and the call throw.
        GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, e})
    End Sub

    ''' <summary>
    ''' Writes a firmware file in the layout OpenFileDialog1_FileOk and BUpgrade_Click read, sealed
    ''' with its CRC-32, and names it in the dialog.
    ''' </summary>
    Private Sub WriteFirmware(ByVal device As String, ByVal address As Integer, ByVal data As Byte())
        Dim body As New MemoryStream()
        Dim writer As New BinaryWriter(body)
        writer.Write("SASLT".ToCharArray())
        ' The gaps between fields stay zero: the device text starts at 11, the product name at 22,
        ' and the address and data length at 285 and 289, each Int32 low byte first, so the data
        ' starts at 293.
        body.Position = 11
        writer.Write(device.ToCharArray())
        body.Position = 22
        writer.Write("Board 7".ToCharArray())
        body.Position = 285
        writer.Write(address)
        writer.Write(data.Length)
        writer.Write(data)
        writer.Write(CUShort(&H1695))
        writer.Write(CShort(0))
        writer.Write("GAR".ToCharArray())
        writer.Write(CByte(12))
        ' The CRC of every preceding byte is appended low byte first, so GetCrc32 over the whole
        ' finished file returns 0.
        writer.Write(New CRC32().GetCrc32(New MemoryStream(body.ToArray())))
        File.WriteAllBytes(firmware, body.ToArray())
        form.OpenFileDialog1.FileName = firmware
    End Sub

    <Fact>
    Public Sub OpenFileShowsTheProductNameOfAValidFile()
        WriteFirmware("SASTAR", &H8004000, New Byte(99) {})
        Raise("OpenFileDialog1_FileOk", New ComponentModel.CancelEventArgs())
        Assert.Equal("GARRETRA file named:   'Board 7'   is opened !!", form.myStatusi.Text)
        ' This is the CRC-32 check value without the final inversion, which is the bitwise
        ' complement of the usual &HCBF43926.
        Assert.Equal(&H340BC6D9, New CRC32().GetCrc32(New MemoryStream(Text.Encoding.ASCII.GetBytes("123456789"))))
    End Sub

    <Fact>
    Public Sub OpenFileRefusesADamagedFileAndAWrongMarker()
        WriteFirmware("SASTAR", &H8004000, New Byte(99) {})
        Dim bytes As Byte() = File.ReadAllBytes(firmware)
        ' Offset 300 falls inside the 100 data bytes that start at 293, so the stored CRC no
        ' longer matches.
        bytes(300) = 1
        File.WriteAllBytes(firmware, bytes)
        Raise("OpenFileDialog1_FileOk", New ComponentModel.CancelEventArgs())
        Assert.Equal("This file is incorrect", form.myStatusi.Text)
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Assert.False(form.BUpgrade.Enabled)

        form.myStatusi.Text = ""
        ' This file has a correct CRC and differs only in the device text, so the refusal depends
        ' on that text.
        WriteFirmware("SASTAX", &H8004000, New Byte(99) {})
        Raise("OpenFileDialog1_FileOk", New ComponentModel.CancelEventArgs())
        Assert.Equal("This file is incorrect", form.myStatusi.Text)
    End Sub

    <Fact>
    Public Sub UpgradeErasesAndWritesEachPacketAtTheAddressSent()
        Dim data(3032) As Byte
        Dim random As New Random(7)
        random.NextBytes(data)
        WriteFirmware("SASTAR", &H8004000, data)
        Raise("OpenFileDialog1_FileOk", New ComponentModel.CancelEventArgs())
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Dim startableWhileRunning As Boolean = True
        ' This records whether either control could start another run at the moment the upgrade
        ' status appears.
        AddHandler form.myStatusi.TextChanged,
            Sub() If form.myStatusi.Text = "Firmware is upgrading ..." Then startableWhileRunning = form.BUpgrade.Enabled OrElse form.FindUSB_DFU.Enabled
        Raise("BUpgrade_Click", EventArgs.Empty)

        Assert.Equal("Firmware upgraded successfully !", form.myStatusi.Text)
        Assert.Equal(form.ProgressBar1.Maximum, form.ProgressBar1.Value)
        Assert.False(startableWhileRunning)
        Assert.True(form.FindUSB_DFU.Enabled)
        ' Two 2 KB pages erased; packets of 1010, 1010, 1010 and 3 bytes, each 1008 bytes after the last.
        Dim expected As Byte() = Enumerable.Repeat(CByte(&HFF), 4096).ToArray()
        For packet As Integer = 0 To 3
            ' The file address &H8004000 maps to memory offset &H4000. 3033 bytes form packets
            ' 0..3 at offsets 0, 1008, 2016 and 3024. Copying them in order lets each packet
            ' overwrite the last 2 bytes of the one before, and bytes 3027 to 4095 stay &HFF from
            ' the erase.
            Array.Copy(data, packet * 1010, expected, packet * 1008, Math.Min(1010, data.Length - packet * 1010))
        Next
        Assert.Equal(expected, File.ReadAllBytes(memory).Skip(&H4000).Take(4096))
    End Sub

    <Fact>
    Public Sub UpgradeEndsInErrorBeyondTheDeviceMemoryAndAtAFailedPacket()
        ' Offset &H20000 is 131072, past the 65536-byte memory, so the device refuses it and the
        ' memory stays all zero.
        WriteFirmware("SASTAR", &H8020000, New Byte(2999) {})
        Raise("OpenFileDialog1_FileOk", New ComponentModel.CancelEventArgs())
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Raise("BUpgrade_Click", EventArgs.Empty)

        Assert.Equal("Error", form.myStatusi.Text)
        Assert.Equal(New Byte(65535) {}, File.ReadAllBytes(memory))

        ' 257 packets; the device is unplugged during the first one and plugged in again at the error.
        File.WriteAllBytes(memory, New Byte(262143) {})
        ' 258561 bytes are 256 full packets of 1010 plus one byte.
        WriteFirmware("SASTAR", &H8000000, New Byte(256 * 1010) {})
        Raise("OpenFileDialog1_FileOk", New ComponentModel.CancelEventArgs())
        Dim unplugged As Boolean = False
        AddHandler form.myStatusi.TextChanged,
            Sub()
                If form.myStatusi.Text = "Firmware is upgrading ..." AndAlso Not unplugged Then
                    unplugged = True
                    ' Moving the file unplugs the device. Its next ControlTransfer returns False
                    ' and resets its state to dfuIDLE.
                    File.Move(memory, memory & ".unplugged")
                ElseIf form.myStatusi.Text = "Error" AndAlso unplugged Then
                    ' Moving it back restores the name that Dispose deletes.
                    File.Move(memory & ".unplugged", memory)
                End If
            End Sub
        Raise("BUpgrade_Click", EventArgs.Empty)

        Assert.Equal("Error", form.myStatusi.Text)
    End Sub

    <Fact>
    Public Sub DetectionShowsTheDeviceAndEnablesUpgradeOnlyWithAFile()
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Assert.Equal("DFU stand-in device", form.Label2.Text)
        Assert.Equal(Color.Green, form.Label2.ForeColor)
        Assert.False(form.BUpgrade.Enabled)

        ' Any existing file satisfies this check, so the memory file serves here.
        form.strFilename = memory
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Assert.True(form.BUpgrade.Enabled)

        File.Delete(memory)
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Assert.Equal("No GARRETRA device found", form.Label2.Text)
        Assert.False(form.BUpgrade.Enabled)
    End Sub

    <Fact>
    Public Sub CrcTablesGiveTheCheckValueOf123456789()
        ' "123456789" run from FFFF should give &H4B37, the CRC-16/MODBUS check value, with the
        ' high byte in CRCHi.
        form.FillCRCSet()
        form.CRCLo = &HFF
        form.CRCHi = &HFF
        For Each b As Byte In Text.Encoding.ASCII.GetBytes("123456789")
            form.CRCGeneration(b)
        Next
        Assert.Equal(&H4B, form.CRCHi)
        Assert.Equal(&H37, form.CRCLo)
    End Sub

End Class
