' Stand-in for Microsoft.Windows.Controls.DateTimePicker (Extended WPF Toolkit): a text box that shows Value
' formatted and parses edits back into Value when it loses focus or Enter is pressed. It has no drop-down.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Microsoft.Windows.Controls
    ''' <summary>
    ''' This stub has only two formats; the toolkit's DateTimeFormat also offers values such as
    ''' ShortDate, LongDate and ShortTime.
    ''' </summary>
    Public Enum DateTimeFormat
        FullDateTime
        Custom
    End Enum

    Public Class DateTimePicker
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(DateTime?), GetType(DateTimePicker),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnDisplayChanged))
        Public Shared ReadOnly FormatProperty As DependencyProperty = DependencyProperty.Register("Format", GetType(DateTimeFormat), GetType(DateTimePicker),
            New FrameworkPropertyMetadata(DateTimeFormat.FullDateTime, AddressOf OnDisplayChanged))
        Public Shared ReadOnly FormatStringProperty As DependencyProperty = DependencyProperty.Register("FormatString", GetType(String), GetType(DateTimePicker),
            New FrameworkPropertyMetadata(Nothing, AddressOf OnDisplayChanged))
        ''' <summary>
        ''' IsOpen is stored here but has no effect, because this stub has no drop-down; in the
        ''' toolkit control, setting IsOpen opens the drop-down calendar.
        ''' </summary>
        Public Shared ReadOnly IsOpenProperty As DependencyProperty = DependencyProperty.Register("IsOpen", GetType(Boolean), GetType(DateTimePicker),
            New FrameworkPropertyMetadata(False))

        Public Property Value As DateTime?
            Get
                Return CType(GetValue(ValueProperty), DateTime?)
            End Get
            Set(value As DateTime?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property Format As DateTimeFormat
            Get
                Return CType(GetValue(FormatProperty), DateTimeFormat)
            End Get
            Set(value As DateTimeFormat)
                SetValue(FormatProperty, value)
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return CStr(GetValue(FormatStringProperty))
            End Get
            Set(value As String)
                SetValue(FormatStringProperty, value)
            End Set
        End Property

        Public Property IsOpen As Boolean
            Get
                Return CBool(GetValue(IsOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsOpenProperty, value)
            End Set
        End Property

        Private ReadOnly Property Pattern As String
            Get
                Return If(Format = DateTimeFormat.Custom AndAlso Not String.IsNullOrEmpty(FormatString), FormatString, "F")
            End Get
        End Property

        Private Shared Sub OnDisplayChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, DateTimePicker).ShowValue()
        End Sub

        Private Sub ShowValue()
            Text = If(Value.HasValue, Value.Value.ToString(Pattern, CultureInfo.CurrentCulture), String.Empty)
        End Sub

        Private Sub Commit()
            Dim parsed As DateTime
            If String.IsNullOrWhiteSpace(Text) Then
                Value = Nothing
            ElseIf DateTime.TryParseExact(Text, Pattern, CultureInfo.CurrentCulture, DateTimeStyles.None, parsed) OrElse
                   DateTime.TryParse(Text, CultureInfo.CurrentCulture, DateTimeStyles.None, parsed) Then
                Value = parsed
            End If
            ShowValue()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus(e As KeyboardFocusChangedEventArgs)
            Commit()
            MyBase.OnLostKeyboardFocus(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.Key = Key.Enter Then Commit()
            MyBase.OnKeyDown(e)
        End Sub
    End Class
End Namespace
