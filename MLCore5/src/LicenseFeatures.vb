Imports System.Runtime.Serialization
<DataContract()>
Public Class LicenseFeatures
    <DataMember()>
    Public LicenseState As Integer
    <DataMember()>
    Public ProductType As ProductTypeEnum
    ''' <summary>
    ''' Stored as Integer, so the device count decoded from the licence (0 to 1023) fits.
    ''' </summary>
    <DataMember()>
    Public AllowedDeviceLogs As Integer
    <DataMember()>
    Public AllowedNetLogs As Integer
End Class
