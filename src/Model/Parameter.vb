' Models a numbered parameter bound to one operator, with a tool, batch, socket, NOK handling and
' a type-specific info object. Assigning a tool, or a type change reported by the current tool,
' rebuilds Info through UpdateInfoByType and raises IsValid again. SwapTool exchanges tools of the
' same type and keeps Info as it is. Batch and Socket record validation messages in ModelBase
' without raising extra notifications.
Imports System.ComponentModel

Namespace Model
Public NotInheritable Class Parameter
	Inherits NamedModelBase
	Implements ICopyable(Of Parameter)

	Public Sub New(number As Integer, [operator] As Integer)
		MyBase.New(number)
		_operator = [operator]
		' _info already holds a None info from its field initializer. Reset's Tool = Nothing
		' matches the default field, so the setter does nothing and that initial info stays.
		Reset()
	End Sub

	Public Overrides ReadOnly Property IsValid As Boolean
		Get
			' AndAlso skips the operator comparison when the type test fails; the parameter is
			' valid only when its tool's operator equals its own.
			Return Type <> ToolType.None AndAlso [Operator] = Me.Tool.Operator
		End Get
	End Property

	Public ReadOnly Property Type As ToolType
		Get
			Return Tool.TypeIfNotNull(_tool)
		End Get
	End Property
	Public ReadOnly Property [Operator] As Integer
		Get
			Return _operator
		End Get
	End Property

	Public Property Tool As Tool
		Get
			Return _tool
		End Get
		Set(value As Tool)
			If value IsNot _tool Then
				' The handler moves from the old tool to the new one, so only the current tool's
				' type changes reach this parameter.
				If _tool IsNot Nothing Then RemoveHandler _tool.PropertyChanged, AddressOf ToolPropertyChanged
				_tool = value
				If _tool IsNot Nothing Then AddHandler _tool.PropertyChanged, AddressOf ToolPropertyChanged
				UpdateInfoByType()
				OnPropertyChanged(NameOf(Tool))
				OnPropertyChanged(NameOf(Type))
				OnPropertyChanged(NameOf(IsValid))
			End If
		End Set
	End Property

	Public Sub SwapTool(newTool As Tool)
		If newTool IsNot _tool Then
			If newTool Is Nothing AndAlso _tool IsNot Nothing Then Throw New ArgumentNullException(NameOf(newTool))
			' The new tool must have the current tool's type, so Info is kept rather than rebuilt.
			If newTool.Type <> Model.Tool.TypeIfNotNull(_tool) Then Throw New ArgumentException(Nothing, NameOf(newTool))

			If _tool IsNot Nothing Then RemoveHandler _tool.PropertyChanged, AddressOf ToolPropertyChanged
			_tool = newTool
			If _tool IsNot Nothing Then AddHandler _tool.PropertyChanged, AddressOf ToolPropertyChanged
			OnPropertyChanged(NameOf(Tool))
		End If
	End Sub

	Public Property Batch As Byte
		Get
			Return _batch
		End Get
		Set(value As Byte)
			If value <> _batch Then
				_batch = value
				ValidateBatch()
				OnPropertyChanged(NameOf(Batch))
			End If
		End Set
	End Property

	Private Sub ValidateBatch()
		Dim message = String.Empty
		' Batch is a Byte, so only 0 fails this check. Passing False leaves the setter to raise
		' the single Batch notification.
		If _batch < 1 Then message = "Batch must be from 1 to 255."
		UpdateValidation(NameOf(Batch), message, False)
	End Sub

	Public Property LockOnBatch As Boolean
		Get
			Return _lockOnBatch
		End Get
		Set(value As Boolean)
			If value <> _lockOnBatch Then
				_lockOnBatch = value
				OnPropertyChanged(NameOf(LockOnBatch))
			End If
		End Set
	End Property

	Public Property Noks As NokHandling
		Get
			Return _noks
		End Get
		Set(value As NokHandling)
			If value <> _noks Then
				_noks = value
				OnPropertyChanged(NameOf(Noks))
			End If
		End Set
	End Property

	Public Property HasSubItemChanges As Boolean
		Get
			Return _hasSubItemChanges
		End Get
		Set(value As Boolean)
			If value <> _hasSubItemChanges Then
				_hasSubItemChanges = value
				OnPropertyChanged(NameOf(HasSubItemChanges))
			End If
		End Set
	End Property

	Public Property Socket As Byte
		Get
			Return _socket
		End Get
		Set(value As Byte)
			If value <> _socket Then
				_socket = value
				ValidateSocket()
				OnPropertyChanged(NameOf(Socket))
			End If
		End Set
	End Property

	Private Sub ValidateSocket()
		Dim message = String.Empty
		' Any value from 101 to 255 records the message, and 0 to 100 clears it.
		If _socket > 100 Then message = "Socket must be from 0 to 100."
		UpdateValidation(NameOf(Socket), message, False)
	End Sub

	Public Property Info As ParameterInfo
		Get
			Return _info
		End Get
		Set(value As ParameterInfo)
			If value IsNot _info Then
				_info = value
				OnPropertyChanged(NameOf(Info))
			End If
		End Set
	End Property

	Public Overrides Sub Reset()
		Name = $"Parameter {Number}"
		Tool = Nothing
		' Moving from the default 0 to 1 runs ValidateBatch, so a new parameter starts with no
		' batch error.
		Batch = 1
		LockOnBatch = False
		Noks = NokHandling.Report
		HasSubItemChanges = False
		Socket = 0
	End Sub

	Public Overloads Sub CopyTo(other As Parameter) Implements ICopyable(Of Parameter).CopyTo
		If other Is Nothing Then Throw New ArgumentNullException(NameOf(other))

		MyBase.CopyTo(other)
		other.LockOnBatch = _lockOnBatch
		other.Noks = _noks
		other.Tool = _tool
		other.Batch = _batch
		' Info is assigned after Tool because setting a different Tool rebuilds the other
		' parameter's Info, so the cloned info replaces it last and wins.
		other.Info = _info.Clone()
		other.HasSubItemChanges = _hasSubItemChanges
		other.Socket = _socket
	End Sub

	Private Sub ToolPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
		' Only a change of the tool's Type rebuilds Info; changes to other tool properties are
		' ignored.
		If String.Equals(e.PropertyName, NameOf(Tool.Type), StringComparison.OrdinalIgnoreCase) Then
			UpdateInfoByType()
			OnPropertyChanged(NameOf(IsValid))
		End If
	End Sub

	Private Sub UpdateInfoByType()
		' Each tool type gets a fresh info object built for this parameter, which discards the
		' previous info's contents; unknown types fall back to None.
		Select Case Tool.TypeIfNotNull(_tool)
			Case ToolType.None
				Info = New ParameterInfo.None(Me)
			Case ToolType.Battery
				Info = New ParameterInfo.Battery(Me)
			Case ToolType.SmartBattery
				Info = New ParameterInfo.SmartBattery(Me)
			Case ToolType.Input
				Info = New ParameterInfo.Input(Me)
			Case ToolType.TorqueBattery
				Info = New ParameterInfo.TorqueBattery(Me)
			Case ToolType.HST
				Info = New ParameterInfo.HST(Me)
			Case Else
				Info = New ParameterInfo.None(Me)
		End Select
	End Sub

	Private ReadOnly _operator As Integer
	Private _tool As Tool
	Private _batch As Byte
	Private _lockOnBatch As Boolean
	Private _noks As NokHandling
	Private _hasSubItemChanges As Boolean
	Private _socket As Byte
	Private _info As ParameterInfo = New ParameterInfo.None(Me)
End Class
End Namespace
