Imports System.Net
Imports System.Xml.Linq

''' <summary>
''' The recent-devices list in settings.xml (saved on exit, loaded on start).
''' </summary>
Public Class SettingsFileTests

    <Fact>
    Public Sub SaveThenLoadKeepsRecentFileAndNetworkDevices()
        Dim settings As New ApplicationSettings()
        ' The file name contains spaces and an ampersand, so the round trip has to keep characters
        ' that XML must escape.
        settings.RecentDevices.Add(DeviceAddress.FromDevice(New Model.Device(), "/tmp/line 7 & co.eqc", New Version(0, 0, 0)))
        ' This entry has a network endpoint and Nothing for its file name, so both kinds of
        ' address go through one list.
        settings.RecentDevices.Add(New DeviceAddress("Station B", New IPEndPoint(IPAddress.Parse("10.1.2.3"), 4550), Nothing, New Version(0, 0, 0)))
        Dim tempFile = Path.GetTempFileName()
        Try
            settings.Save().Save(tempFile)
            ' Loading from the file on disk, not from the returned element, checks what is
            ' actually written and parsed back.
            Dim loaded = ApplicationSettings.Load(XElement.Load(tempFile))

            Assert.Equal(2, loaded.RecentDevices.Count)
            ' Entries are matched by index, so the load must keep the saved order as well as the
            ' count.
            For i = 0 To 1
                Dim expected = settings.RecentDevices(i), actual = loaded.RecentDevices(i)
                Assert.Equal(expected.Name, actual.Name)
                Assert.Equal(expected.Address, actual.Address)
                Assert.Equal(expected.FileName, actual.FileName)
            Next
        Finally
            File.Delete(tempFile)
        End Try
    End Sub

End Class
