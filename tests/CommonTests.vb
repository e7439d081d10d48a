Imports Xunit
Imports GaldeLio.Common5

Public Class CommonTests
    <Fact>
    Public Sub DeviceTypesAreDistinct()
        Assert.NotEqual(HardwareDeviceTypeEnum.KMTronic, HardwareDeviceTypeEnum.XKeys)
    End Sub
End Class
