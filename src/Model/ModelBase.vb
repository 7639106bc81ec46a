' Base for model objects that provides property-change notification and per-property validation
' messages for data binding. Derived classes record or clear a message per property name through
' UpdateValidation. The indexer returns one message, Error joins all messages with new lines, and
' HasError reports whether any message remains.
Imports System.ComponentModel
Imports System.Reflection

Namespace Model

''' <summary>
''' Makes the private IDataErrorInfo indexer the type's default member.
''' </summary>
<DefaultMember("DataErrorInfoItem")>
Public MustInherit Class ModelBase
    Implements INotifyPropertyChanged, IDataErrorInfo

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub New()
    End Sub

    Public ReadOnly Property HasError As Boolean
        Get
            Return _validationErrors.Count > 0
        End Get
    End Property

    Private ReadOnly Property DataErrorInfoItem(key As String) As String Implements IDataErrorInfo.Item
        Get
            Dim value As String = Nothing
            If _validationErrors.TryGetValue(key, value) Then Return value Else Return Nothing
        End Get
    End Property

    Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
        Get
            If _validationErrors.Count > 0 Then Return String.Join(Environment.NewLine, _validationErrors.Values)
            Return String.Empty
        End Get
    End Property

    Protected Sub UpdateValidation(propertyName As String, message As String, raiseNotification As Boolean)
        Dim refresh As Boolean = False

        If String.IsNullOrEmpty(message) Then
            ' Remove returns True only when a message was stored, so clearing an already clean
            ' property raises no notification.
            refresh = _validationErrors.Remove(propertyName)
        Else
            Dim existing As String = Nothing
            ' A message equal to the stored one leaves refresh False, so repeating a validation
            ' with the same text raises nothing.
            If Not (_validationErrors.TryGetValue(propertyName, existing) AndAlso String.Equals(existing, message, StringComparison.Ordinal)) Then
                _validationErrors(propertyName) = message
                refresh = True
            End If
        End If

        If refresh AndAlso raiseNotification Then
            OnPropertyChanged(propertyName)
        End If
    End Sub

    Private ReadOnly _validationErrors As New Dictionary(Of String, String)(StringComparer.Ordinal)

End Class

End Namespace
