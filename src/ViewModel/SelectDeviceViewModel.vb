Imports System.Collections.ObjectModel
Imports System.Net

Namespace ViewModel
    ''' <summary>
    ''' Backs SelectDeviceWindow: an address to connect to, the recent devices and the devices a
    ''' network search found.
    ''' </summary>
    Friend NotInheritable Class SelectDeviceViewModel
        Inherits ViewModelBase

        Private ReadOnly _settings As ApplicationSettings
        Private ReadOnly _networkDevices As New ObservableCollection(Of DeviceInfo)
        ''' <summary>
        ''' The default port 4545 is the same one SearchOperation.Target uses.
        ''' </summary>
        Private _ipAddress As IPAddress = IPAddress.Loopback
        Private _port As Integer = 4545
        ''' <summary>
        ''' Starts as Recent, the enum's first value, so the window first shows the recent devices.
        ''' </summary>
        Private _searchStatus As DeviceSearchStatus

        Public Sub New(settings As ApplicationSettings)
            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            _settings = settings
        End Sub

        Public Property IpAddress As IPAddress
            Get
                Return _ipAddress
            End Get
            Set(value As IPAddress)
                ' These setters raise PropertyChanged on every assignment, even an equal one.
                ' Validators is not overridden, so ViewModelBase reports no error for Nothing or
                ' any port number.
                _ipAddress = value
                OnPropertyChanged("IpAddress")
            End Set
        End Property

        Public Property Port As Integer
            Get
                Return _port
            End Get
            Set(value As Integer)
                _port = value
                OnPropertyChanged("Port")
            End Set
        End Property

        ''' <summary>
        ''' Set when the window closes to connect to IpAddress and Port.
        ''' </summary>
        Public Property LoadFromIp As Boolean

        Public ReadOnly Property RecentDevices As ObservableCollection(Of DeviceAddress)
            Get
                ' The collection is read from the settings on each call and nothing is cached
                ' here.
                Return _settings.RecentDevices
            End Get
        End Property

        Public ReadOnly Property NetworkDevices As ObservableCollection(Of DeviceInfo)
            Get
                ' The same instance is returned for the model's whole life, so a binding made once
                ' keeps seeing devices added later.
                Return _networkDevices
            End Get
        End Property

        Public Property SearchStatus As DeviceSearchStatus
            Get
                Return _searchStatus
            End Get
            Set(value As DeviceSearchStatus)
                ' Recent, Searching or SearchComplete; the last two show NetworkDevices.
                _searchStatus = value
                OnPropertyChanged("SearchStatus")
            End Set
        End Property
    End Class
End Namespace
