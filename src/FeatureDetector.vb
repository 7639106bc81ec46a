' Shows, hides or disables WPF elements depending on whether the RCP device in their context
' supports a command at a required revision. Elements declare MinRcpRevision plus a read and/or
' write command byte, and inherit an RcpDeviceContext from an ancestor. When these are set, a
' private ContextMonitor subscribes to the context's CommandRevisionChanged event. Each change
' reaches RecalculateAvailability, which stores the computed FeatureAvailability in Availability;
' that property's callback applies UnavailableAction, mapping Unknown through TreatUnknownAs. A
' zero byte counts as unset throughout, and each element's monitor is kept in a private attached
' property so it can be disposed when the context or settings change.
Imports WELVANEX.Configurator.RCP
Imports System.Windows

Friend NotInheritable Class FeatureDetector
    Inherits DependencyObject

    ''' <summary>
    ''' Registered with Inherits, so a context set on a container flows down to descendants, and the
    ''' change callback runs on each UIElement that receives the new value.
    ''' </summary>
    Public Shared ReadOnly RcpDeviceContextProperty As DependencyProperty = DependencyProperty.RegisterAttached("RcpDeviceContext", GetType(RcpDeviceContext), GetType(FeatureDetector), New FrameworkPropertyMetadata(DirectCast(Nothing, RcpDeviceContext), FrameworkPropertyMetadataOptions.Inherits, AddressOf RcpDeviceContextPropertyChanged))
    ''' <summary>
    ''' The three byte properties treat 0 as unset; their shared callback starts or stops monitoring
    ''' as they change.
    ''' </summary>
    Public Shared ReadOnly MinRcpRevisionProperty As DependencyProperty = DependencyProperty.RegisterAttached("MinRcpRevision", GetType(Byte), GetType(FeatureDetector), New PropertyMetadata(CByte(0), AddressOf StopOnZeroStartOnOtherPropertyChanged))
    Public Shared ReadOnly RcpReadCommandProperty As DependencyProperty = DependencyProperty.RegisterAttached("RcpReadCommand", GetType(Byte), GetType(FeatureDetector), New PropertyMetadata(CByte(0), AddressOf StopOnZeroStartOnOtherPropertyChanged))
    Public Shared ReadOnly RcpWriteCommandProperty As DependencyProperty = DependencyProperty.RegisterAttached("RcpWriteCommand", GetType(Byte), GetType(FeatureDetector), New PropertyMetadata(CByte(0), AddressOf StopOnZeroStartOnOtherPropertyChanged))
    ''' <summary>
    ''' Private storage for the element's current ContextMonitor, so it can be found and disposed
    ''' later; it has no change callback.
    ''' </summary>
    Private Shared ReadOnly RcpDeviceContextMonitorProperty As DependencyProperty = DependencyProperty.RegisterAttached("RcpDeviceContextMonitor", GetType(IDisposable), GetType(FeatureDetector), New PropertyMetadata(DirectCast(Nothing, PropertyChangedCallback)))
    ''' <summary>
    ''' Defaults to Unknown; every change, including the one RecalculateAvailability makes, applies
    ''' the visual action immediately.
    ''' </summary>
    Public Shared ReadOnly AvailabilityProperty As DependencyProperty = DependencyProperty.RegisterAttached("Availability", GetType(FeatureAvailability), GetType(FeatureDetector), New PropertyMetadata(FeatureAvailability.Unknown, AddressOf PerformAction))
    ''' <summary>
    ''' Decides how Unknown is displayed; the default Available treats an unknown state like a
    ''' supported one.
    ''' </summary>
    Public Shared ReadOnly TreatUnknownAsProperty As DependencyProperty = DependencyProperty.RegisterAttached("TreatUnknownAs", GetType(FeatureAvailability), GetType(FeatureDetector), New PropertyMetadata(FeatureAvailability.Available, AddressOf TreatUnknownAsChanged))
    ''' <summary>
    ''' Defaults to Collapse; changing it reapplies the current availability with the new action.
    ''' </summary>
    Public Shared ReadOnly UnavailableActionProperty As DependencyProperty = DependencyProperty.RegisterAttached("UnavailableAction", GetType(UnavailableAction), GetType(FeatureDetector), New PropertyMetadata(UnavailableAction.Collapse, AddressOf PerformAction))

    Public Shared Function GetRcpDeviceContext(element As UIElement) As RcpDeviceContext
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(RcpDeviceContextProperty), RcpDeviceContext)
    End Function

    Public Shared Sub SetRcpDeviceContext(element As UIElement, value As RcpDeviceContext)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(RcpDeviceContextProperty, value)
    End Sub

    Private Shared Sub RcpDeviceContextPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element As UIElement = TryCast(d, UIElement)
        If element Is Nothing Then Return

        ' The old subscription is disposed first so the element does not stay subscribed to a
        ' context it no longer inherits; every branch below then overwrites the stored monitor, so
        ' the disposed one is not kept.
        Dim rcpDeviceMonitor As IDisposable = GetRcpDeviceContextMonitor(element)
        If rcpDeviceMonitor IsNot Nothing Then
            rcpDeviceMonitor.Dispose()
        End If

        Dim rcpDevice As RcpDeviceContext = TryCast(e.NewValue, RcpDeviceContext)
        ' With the revision and a command byte set, a monitor is created for the new context and
        ' availability is recomputed at once (Unknown when the context is Nothing); otherwise
        ' Availability keeps its last value.
        If NeedsMonitor(element) Then
            If rcpDevice Is Nothing Then
                SetRcpDeviceContextMonitor(element, Nothing)
            Else
                SetRcpDeviceContextMonitor(element, New ContextMonitor(rcpDevice, element))
            End If
            RecalculateAvailability(element)
        Else
            SetRcpDeviceContextMonitor(element, Nothing)
        End If
    End Sub

    Public Shared Function GetMinRcpRevision(element As UIElement) As Byte
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(MinRcpRevisionProperty), Byte)
    End Function

    Public Shared Sub SetMinRcpRevision(element As UIElement, value As Byte)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(MinRcpRevisionProperty, value)
    End Sub

    Public Shared Function GetRcpReadCommand(element As UIElement) As Byte
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(RcpReadCommandProperty), Byte)
    End Function

    Public Shared Sub SetRcpReadCommand(element As UIElement, value As Byte)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(RcpReadCommandProperty, value)
    End Sub

    Public Shared Function GetRcpWriteCommand(element As UIElement) As Byte
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(RcpWriteCommandProperty), Byte)
    End Function

    Public Shared Sub SetRcpWriteCommand(element As UIElement, value As Byte)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(RcpWriteCommandProperty, value)
    End Sub

    Private Shared Function GetRcpDeviceContextMonitor(element As UIElement) As IDisposable
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return TryCast(element.GetValue(RcpDeviceContextMonitorProperty), IDisposable)
    End Function

    Private Shared Sub SetRcpDeviceContextMonitor(element As UIElement, value As IDisposable)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(RcpDeviceContextMonitorProperty, value)
    End Sub

    Private Shared Sub StopOnZeroStartOnOtherPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element As UIElement = TryCast(d, UIElement)
        If element Is Nothing Then Return

        ' A zero on one property does not necessarily stop monitoring: with MinRcpRevision 2 and
        ' RcpWriteCommand 5, clearing RcpReadCommand to 0 leaves NeedsMonitor true, so
        ' StopMonitorIfNeeded does nothing.
        If CByte(e.NewValue) = 0 Then
            StopMonitorIfNeeded(element)
        Else
            StartMonitorIfNeeded(element)
        End If
    End Sub

    Private Shared Sub StartMonitorIfNeeded(element As UIElement)
        ' Only creates a monitor when none exists, so an element never holds two subscriptions.
        ' With an existing monitor only the availability is recalculated.
        If Not NeedsMonitor(element) Then Return
        If GetRcpDeviceContextMonitor(element) Is Nothing Then
            Dim rcpDevice As RcpDeviceContext = GetRcpDeviceContext(element)
            ' With no inherited context the monitor stays Nothing and the recalculation below
            ' yields Unknown; a context arriving later is handled by
            ' RcpDeviceContextPropertyChanged.
            If rcpDevice Is Nothing Then
                SetRcpDeviceContextMonitor(element, Nothing)
            Else
                SetRcpDeviceContextMonitor(element, New ContextMonitor(rcpDevice, element))
            End If
        End If

        RecalculateAvailability(element)
    End Sub

    Private Shared Sub StopMonitorIfNeeded(element As UIElement)
        ' Acts only once the settings no longer call for monitoring; it unsubscribes but leaves
        ' Availability and the element's visual state as they were.
        If Not NeedsMonitor(element) Then
            Dim rcpDeviceMonitor As IDisposable = GetRcpDeviceContextMonitor(element)
            If rcpDeviceMonitor IsNot Nothing Then
                rcpDeviceMonitor.Dispose()
                SetRcpDeviceContextMonitor(element, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Example: MinRcpRevision 2, RcpReadCommand 0 and RcpWriteCommand 0x1F give True;
    ''' MinRcpRevision 0 gives False whatever the commands are.
    ''' </summary>
    Private Shared Function NeedsMonitor(element As UIElement) As Boolean
        Return GetMinRcpRevision(element) <> 0 AndAlso
               (GetRcpReadCommand(element) <> 0 OrElse GetRcpWriteCommand(element) <> 0)
    End Function

    Public Shared Function GetAvailability(element As UIElement) As FeatureAvailability
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(AvailabilityProperty), FeatureAvailability)
    End Function

    Public Shared Sub SetAvailability(element As UIElement, value As FeatureAvailability)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(AvailabilityProperty, value)
    End Sub

    Public Shared Function GetTreatUnknownAs(element As UIElement) As FeatureAvailability
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(TreatUnknownAsProperty), FeatureAvailability)
    End Function

    Public Shared Sub SetTreatUnknownAs(element As UIElement, value As FeatureAvailability)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(TreatUnknownAsProperty, value)
    End Sub

    Private Shared Sub TreatUnknownAsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element As UIElement = TryCast(d, UIElement)
        If element Is Nothing Then Return

        ' A new TreatUnknownAs only matters while the stored availability is Unknown, so elements
        ' in a known state are left alone.
        If GetAvailability(element) = FeatureAvailability.Unknown Then PerformAction(element)
    End Sub

    Public Shared Function GetUnavailableAction(element As UIElement) As UnavailableAction
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        Return DirectCast(element.GetValue(UnavailableActionProperty), UnavailableAction)
    End Function

    Public Shared Sub SetUnavailableAction(element As UIElement, value As UnavailableAction)
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If
        element.SetValue(UnavailableActionProperty, value)
    End Sub

    Private Shared Sub RecalculateAvailability(element As UIElement)
        SetAvailability(element, CalculateRcpAvailability(element))
    End Sub

    Private Shared Sub PerformAction(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim element As UIElement = TryCast(d, UIElement)
        If element IsNot Nothing Then
            PerformAction(element)
        End If
    End Sub

    Private Shared Sub PerformAction(element As UIElement)
        Dim availability As FeatureAvailability = GetAvailability(element)
        ' If TreatUnknownAs is itself Unknown, neither case matches and the element is left
        ' untouched.
        If availability = FeatureAvailability.Unknown Then availability = GetTreatUnknownAs(element)
        Select Case availability
            Case FeatureAvailability.Available
                OnAvailable(element)
            Case FeatureAvailability.Unavailable
                OnUnavailable(element)
        End Select
    End Sub

    Private Shared Sub OnAvailable(element As UIElement)
        ' Only the aspect the current UnavailableAction controls is restored: Visibility for Hide
        ' and Collapse, IsEnabled for Disable.
        Select Case GetUnavailableAction(element)
            Case UnavailableAction.Hide, UnavailableAction.Collapse
                element.Visibility = Visibility.Visible
            Case UnavailableAction.Disable
                element.IsEnabled = True
        End Select
    End Sub

    Private Shared Sub OnUnavailable(element As UIElement)
        Select Case GetUnavailableAction(element)
            ' Hide keeps the element's layout space (Hidden), while Collapse gives it up
            ' (Collapsed).
            Case UnavailableAction.Hide
                element.Visibility = Visibility.Hidden
            Case UnavailableAction.Collapse
                element.Visibility = Visibility.Collapsed
            Case UnavailableAction.Disable
                element.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Determines whether, based on the information available in
    ''' the specified element subtree, the feature is available.
    ''' </summary>
    Private Shared Function CalculateRcpAvailability(element As UIElement) As FeatureAvailability
        If element Is Nothing Then
            Throw New ArgumentNullException(NameOf(element))
        End If

        Dim DeviceContext As RcpDeviceContext = GetRcpDeviceContext(element)
        If DeviceContext Is Nothing Then Return FeatureAvailability.Unknown

        Dim minRcpRevision As Byte = GetMinRcpRevision(element)
        If minRcpRevision = 0 Then Return FeatureAvailability.Unknown

        Dim rcpReadCommand As Byte = GetRcpReadCommand(element)
        ' The read command is checked first and decides the result whenever the context reports a
        ' revision for it; the write command is consulted only when the read command is 0 or has
        ' no reported revision. Example: MinRcpRevision 3, read max revision 2 and write max
        ' revision 4 give Unavailable.
        If rcpReadCommand <> 0 Then
            Dim maxRevision As Byte? = DeviceContext.GetMaxRevision(rcpReadCommand)
            If maxRevision IsNot Nothing Then
                If maxRevision >= minRcpRevision Then
                    Return FeatureAvailability.Available
                Else
                    Return FeatureAvailability.Unavailable
                End If
            End If
        End If

        Dim rcpWriteCommand As Byte = GetRcpWriteCommand(element)
        If rcpWriteCommand <> 0 Then
            Dim maxRevision As Byte? = DeviceContext.GetMaxRevision(rcpWriteCommand)
            If maxRevision IsNot Nothing Then
                If maxRevision >= minRcpRevision Then
                    Return FeatureAvailability.Available
                Else
                    Return FeatureAvailability.Unavailable
                End If
            End If
        End If

        ' Unknown when neither command has a reported revision; PerformAction then applies
        ' TreatUnknownAs.
        Return FeatureAvailability.Unknown
    End Function

    ''' <summary>
    ''' Subscription handle kept in RcpDeviceContextMonitorProperty; it holds both the context and
    ''' the element, and Dispose is the only place the handler is removed.
    ''' </summary>
    Private NotInheritable Class ContextMonitor
        Implements IDisposable

        Private ReadOnly _context As RcpDeviceContext
        Private ReadOnly _element As UIElement

        Public Sub New(context As RcpDeviceContext, element As UIElement)
            _context = context
            _element = element
            AddHandler context.CommandRevisionChanged, AddressOf Context_CommandRevisionChanged
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler _context.CommandRevisionChanged, AddressOf Context_CommandRevisionChanged
        End Sub

        Private Sub Context_CommandRevisionChanged(sender As Object, e As RcpCommandRevisionEventArgs)
            ' The event may arrive off the element's dispatcher thread; the handler then re-queues
            ' itself with the same arguments on that dispatcher, where CheckAccess passes and the
            ' recalculation runs asynchronously.
            If Not _element.CheckAccess() Then
                _element.Dispatcher.BeginInvoke(New EventHandler(Of RcpCommandRevisionEventArgs)(AddressOf Context_CommandRevisionChanged), sender, e)
            Else
                RecalculateAvailability(_element)
            End If
        End Sub
    End Class
End Class
