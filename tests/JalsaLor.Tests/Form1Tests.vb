' The device handle is Shared in Form1 and the stand-in device is chosen by an environment
' variable, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly memory As String = Path.GetTempFileName()
    Private ReadOnly form As New Form1()

    Public Sub New()
        File.WriteAllBytes(memory, New Byte(65535) {})
        Environment.SetEnvironmentVariable("DFU_DEVICE", memory)
        Form1.MyUsbDevice = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        File.Delete(memory)
    End Sub

    Private Sub Raise(ByVal handler As String, ByVal e As EventArgs)
        GetType(Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, e})
    End Sub

    <Fact>
    Public Sub DetectionShowsTheDeviceAndEnablesUpgradeOnlyWithAFile()
        Raise("FindUSB_DFU_Tick", EventArgs.Empty)
        Assert.Equal("DFU stand-in device", form.Label2.Text)
        Assert.Equal(Color.Green, form.Label2.ForeColor)
        Assert.False(form.BUpgrade.Enabled)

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
