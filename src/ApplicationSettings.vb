' Keeps a list of recently used devices and converts it to and from a Settings XML element,
' raising Updated whenever that list changes. Load reads the element shape that Save produces and
' fills in defaults for attributes that are absent.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Xml.Linq
Imports System.Net
Imports System.Linq

''' <summary>
''' Holds global application settings.
''' </summary>
Public NotInheritable Class ApplicationSettings
    Public Const MaxRecentDevices As Integer = 10

    Private ReadOnly _recentDevices As New ObservableCollection(Of DeviceAddress)()
    Public ReadOnly Property RecentDevices As ObservableCollection(Of DeviceAddress)
        Get
            Return _recentDevices
        End Get
    End Property

    Public Sub New()
        ' Every add, remove, move, replace or clear on the list raises Updated. While Load fills a
        ' new instance no handler can be attached yet, so nothing is notified during a load.
        AddHandler _recentDevices.CollectionChanged, Sub(sender As Object, e As NotifyCollectionChangedEventArgs) OnUpdated()
    End Sub

    Private Sub OnUpdated()
        RaiseEvent Updated(Me, EventArgs.Empty)
    End Sub

    Public Event Updated As EventHandler

    Function Save() As XElement
        ' The "v" attribute holds the device version and is omitted when there is none.
        Return <Settings>
                   <RecentDevices><%= From d In _recentDevices Select <d n=<%= d.Name %> a=<%= d.Address.Address %> p=<%= d.Address.Port %> f=<%= d.FileName %> v=<%= d.Version %>/> %></RecentDevices>
               </Settings>
    End Function

    Public Shared Function Load(element As XElement) As ApplicationSettings
        If element Is Nothing Then Throw New ArgumentNullException(NameOf(element))

        Dim settings As New ApplicationSettings()

        For Each d In element.Elements("RecentDevices").Elements("d")
            ' An absent p falls back to port 4545 and an absent v to an empty Version. A malformed
            ' address or number throws from Parse and aborts the whole load rather than skipping
            ' the entry.
            settings.RecentDevices.Add(New DeviceAddress(
                                       CStr(d.@n),
                                       New IPEndPoint(IPAddress.Parse(CStr(d.@a)), If(d.@p IsNot Nothing, Int32.Parse(CStr(d.@p)), 4545)),
                                       CStr(d.@f),
                                       If(d.@v IsNot Nothing, Version.Parse(CStr(d.@v)), New Version())))
        Next

        Return settings
    End Function
End Class
