' Holds the settings for a PFCS connection: a server address, separate solicited and unsolicited
' ports and names, enable and auto flags, timing and retry values, and a table of 100 parameter
' names. Each setter raises a change notification only when the value differs, so bound views see
' one event per real change. The constructor calls Reset, so a new instance starts from the
' defaults. CopyTo pushes every value through the other instance's setters, so that instance's
' listeners are notified too.
Imports System.Net
Imports ZenroRo
Imports ZenroRo.Collections

Namespace Model
Public NotInheritable Class PfcsSettings
    Inherits ModelBase

    ''' <summary>
    ''' Placeholder that Reset writes to both machine names.
    ''' </summary>
    Private Const BlankMachineName As String = "----"

    Private _serverAddress As IPAddress
    Private _solicitedPort As UShort
    Private _unsolicitedPort As UShort
    Private _solicitedName As String
    Private _unsolicitedName As String
    Private _ackTimeout As TimeSpan
    Private _keepAlive As TimeSpan
    Private _retries As Byte
    Private _solicitedEnabled As Boolean
    Private _unsolicitedEnabled As Boolean
    Private _solicitedAuto As Boolean
    Private _unsolicitedAuto As Boolean
    Private _storeResultsAcrossDowntime As Boolean
    Private _singleSolicitedName As Boolean

    ''' <summary>
    ''' Has exactly 100 slots, backed by a String array indexed 0 to 99. The field is ReadOnly, so
    ''' only items are overwritten and anything bound to the collection keeps working.
    ''' </summary>
    Private ReadOnly _parameterNames As New FixedObservableCollection(Of String)(New String(99) {})

    Public Sub New()
        ' Every field starts at Nothing or zero, so Reset's setters fire here before any outside
        ' code can subscribe.
        Reset()
    End Sub

    Public Property ServerAddress As IPAddress
        Get
            Return _serverAddress
        End Get
        Set
            ' This compares references, so a distinct IPAddress holding the same value counts as a
            ' change and raises the event.
            If (Value Is _serverAddress) Then Return
            _serverAddress = Value
            OnPropertyChanged("ServerAddress")
        End Set
    End Property

    Public Property SolicitedPort As UShort
        Get
            Return _solicitedPort
        End Get
        Set
            ' Value types compare by value, so reassigning the current port raises no event. Every
            ' setter below uses the same guard.
            If (Value = _solicitedPort) Then Return
            _solicitedPort = Value
            OnPropertyChanged("SolicitedPort")
        End Set
    End Property

    Public Property UnsolicitedPort As UShort
        Get
            Return _unsolicitedPort
        End Get
        Set
            If (Value = _unsolicitedPort) Then Return
            _unsolicitedPort = Value
            OnPropertyChanged("UnsolicitedPort")
        End Set
    End Property

    Public Property SolicitedName As String
        Get
            Return _solicitedName
        End Get
        Set
            ' Names compare ordinally, so a case-only change such as "ab" to "AB" raises the
            ' event. Nothing equals only Nothing.
            If (String.Equals(Value, _solicitedName, StringComparison.Ordinal)) Then Return
            _solicitedName = Value
            OnPropertyChanged("SolicitedName")
        End Set
    End Property

    Public Property UnsolicitedName As String
        Get
            Return _unsolicitedName
        End Get
        Set
            If (String.Equals(Value, _unsolicitedName, StringComparison.Ordinal)) Then Return
            _unsolicitedName = Value
            OnPropertyChanged("UnsolicitedName")
        End Set
    End Property

    Public Property AckTimeout As TimeSpan
        Get
            Return _ackTimeout
        End Get
        Set
            If (Value = _ackTimeout) Then Return
            _ackTimeout = Value
            OnPropertyChanged("AckTimeout")
        End Set
    End Property

    Public Property KeepAlive As TimeSpan
        Get
            Return _keepAlive
        End Get
        Set
            If (Value = _keepAlive) Then Return
            _keepAlive = Value
            OnPropertyChanged("KeepAlive")
        End Set
    End Property

    Public Property Retries As Byte
        Get
            Return _retries
        End Get
        Set
            If (Value = _retries) Then Return
            _retries = Value
            OnPropertyChanged("Retries")
        End Set
    End Property

    Public Property SolicitedEnabled As Boolean
        Get
            Return _solicitedEnabled
        End Get
        Set
            If (Value = _solicitedEnabled) Then Return
            _solicitedEnabled = Value
            OnPropertyChanged("SolicitedEnabled")
        End Set
    End Property

    Public Property UnsolicitedEnabled As Boolean
        Get
            Return _unsolicitedEnabled
        End Get
        Set
            If (Value = _unsolicitedEnabled) Then Return
            _unsolicitedEnabled = Value
            OnPropertyChanged("UnsolicitedEnabled")
        End Set
    End Property

    Public Property SolicitedAuto As Boolean
        Get
            Return _solicitedAuto
        End Get
        Set
            If (Value = _solicitedAuto) Then Return
            _solicitedAuto = Value
            OnPropertyChanged("SolicitedAuto")
        End Set
    End Property

    Public Property UnsolicitedAuto As Boolean
        Get
            Return _unsolicitedAuto
        End Get
        Set
            If (Value = _unsolicitedAuto) Then Return
            _unsolicitedAuto = Value
            OnPropertyChanged("UnsolicitedAuto")
        End Set
    End Property

    Public Property StoreResultsAcrossDowntime As Boolean
        Get
            Return _storeResultsAcrossDowntime
        End Get
        Set
            If (Value = _storeResultsAcrossDowntime) Then Return
            _storeResultsAcrossDowntime = Value
            OnPropertyChanged("StoreResultsAcrossDowntime")
        End Set
    End Property

    Public Property SingleSolicitedName As Boolean
        Get
            Return _singleSolicitedName
        End Get
        Set
            If (Value = _singleSolicitedName) Then Return
            _singleSolicitedName = Value
            OnPropertyChanged("SingleSolicitedName")
        End Set
    End Property

    Public ReadOnly Property ParameterNames As FixedObservableCollection(Of String)
        Get
            Return _parameterNames
        End Get
    End Property

    ''' <summary>
    ''' Restores the defaults through the public setters, so each value that differs raises its own
    ''' change event.
    ''' </summary>
    Public Sub Reset()
        ServerAddress = New IPAddress(New Byte() {192, 168, 1, 69})
        SolicitedPort = 16101
        UnsolicitedPort = 16102
        SolicitedName = BlankMachineName
        UnsolicitedName = BlankMachineName
        AckTimeout = TimeSpan.FromSeconds(5)
        KeepAlive = TimeSpan.FromSeconds(120)
        Retries = 3
        SolicitedEnabled = False
        UnsolicitedEnabled = False
        SolicitedAuto = True
        UnsolicitedAuto = True
        StoreResultsAcrossDowntime = True
        SingleSolicitedName = True
        For i As Integer = 0 To _parameterNames.Count - 1
            ' Slots 0 to 98 get G401 to G499. Slot 99 wraps to G400 because (99 + 1) Mod 100 is 0.
            _parameterNames(i) = String.Format("G4{0:00}", (i + 1) Mod 100)
        Next i
    End Sub

    ''' <summary>
    ''' Copies every setting onto another instance through its setters, so the target only notifies
    ''' for values that change.
    ''' </summary>
    Public Sub CopyTo(other As PfcsSettings)
        If (other Is Nothing) Then Throw New ArgumentNullException("other")
        other.ServerAddress = _serverAddress
        other.SolicitedPort = _solicitedPort
        other.UnsolicitedPort = _unsolicitedPort
        other.SolicitedName = _solicitedName
        other.UnsolicitedName = _unsolicitedName
        other.AckTimeout = _ackTimeout
        other.KeepAlive = _keepAlive
        other.Retries = _retries
        other.SolicitedEnabled = _solicitedEnabled
        other.UnsolicitedEnabled = _unsolicitedEnabled
        other.SolicitedAuto = _solicitedAuto
        other.UnsolicitedAuto = _unsolicitedAuto
        other.StoreResultsAcrossDowntime = _storeResultsAcrossDowntime
        other.SingleSolicitedName = _singleSolicitedName
        ' Uses CopyFrom so the target keeps its own ReadOnly collection instance and only its
        ' items change.
        other.ParameterNames.CopyFrom(_parameterNames)
    End Sub

End Class
End Namespace
