' Holds the five VIN selection values of a QualifierSettings object as a plain data class with no
' change notification or validation. FromQualifierSettings reads them into a new instance, which
' can be edited freely and written back with UpdateQualifierSettings. The round trip moves the
' same five values in both directions. ScanLength values are shared by reference, and a ScanLength
' offers no way to change it after creation.
Namespace Model
    Public NotInheritable Class VinSelectionSettings

#Region "Members"

        Private _secondScanTimeout As TimeSpan
        Private _vinNoMatch As VinNoMatchBehavior

        Private _vinSelectionMode As VinSelectionMode
        Private _vinLength As ScanLength
        Private _selectorLength As ScanLength

#End Region

#Region "Properties"

        ''' <summary>
        ''' Setters store any value as given, including Nothing for the two scan lengths.
        ''' </summary>
        Public Property SecondScanTimeout As TimeSpan
            Get
                Return _secondScanTimeout
            End Get
            Set(value As TimeSpan)
                _secondScanTimeout = value
            End Set
        End Property

        Public Property VinNoMatchBehavior As VinNoMatchBehavior
            Get
                Return _vinNoMatch
            End Get
            Set(value As VinNoMatchBehavior)
                _vinNoMatch = value
            End Set
        End Property

        Public Property VinSelectionMode As VinSelectionMode
            Get
                Return _vinSelectionMode
            End Get
            Set(value As VinSelectionMode)
                _vinSelectionMode = value
            End Set
        End Property

        Public Property VinLength As ScanLength
            Get
                Return _vinLength
            End Get
            Set(value As ScanLength)
                _vinLength = value
            End Set
        End Property

        Public Property SelectorLength As ScanLength
            Get
                Return _selectorLength
            End Get
            Set(value As ScanLength)
                _selectorLength = value
            End Set
        End Property

#End Region

#Region "Public Methods"

        Public Shared Function FromQualifierSettings(settings As QualifierSettings) As VinSelectionSettings
            If settings Is Nothing Then Throw New ArgumentNullException("settings")

            Return New VinSelectionSettings() With {
                .SecondScanTimeout = settings.SecondScanTimeout,
                .VinNoMatchBehavior = settings.VinNoMatchBehavior,
                .VinSelectionMode = settings.VinSelectionMode,
                .VinLength = settings.VinLength,
                .SelectorLength = settings.SelectorLength
            }
        End Function

        ''' <summary>
        ''' Throws on Nothing before writing anything. Otherwise each value goes through the
        ''' matching QualifierSettings setter, one at a time, in this order.
        ''' </summary>
        Public Sub UpdateQualifierSettings(settings As QualifierSettings)
            If settings Is Nothing Then Throw New ArgumentNullException("settings")

            settings.SecondScanTimeout = Me.SecondScanTimeout
            settings.VinNoMatchBehavior = VinNoMatchBehavior
            settings.VinSelectionMode = VinSelectionMode
            settings.VinLength = VinLength
            settings.SelectorLength = SelectorLength
        End Sub

#End Region

    End Class
End Namespace
