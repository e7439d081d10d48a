Imports System.Runtime.Serialization
<DataContract()>
Public Class LicenseFeatures
    <DataMember()>
    Public LicenseState As Integer
    <DataMember()>
    Public ProductType As ProductTypeEnum
    ''' <summary>
    ''' Stored as Byte, so each allowed log count ranges from 0 to 255.
    ''' </summary>
    <DataMember()>
    Public AllowedDeviceLogs As Byte
    <DataMember()>
    Public AllowedNetLogs As Byte
End Class
