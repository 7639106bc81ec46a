' Writes VIN selection settings and then the VIN list to the device. Execute first sends the
' WriteVin command with a five-byte settings payload. After that task, it runs a nested
' WriteVinFileOperation whose data is the VIN collection serialized by VinWriter, and it forwards
' that nested operation's progress to the caller.
Imports System.Reactive
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Extensions
Imports ZenroRo.Reactive.Communication
Imports WELVANEX.Configurator.Model

Namespace RCP
    Friend NotInheritable Class WriteVinOperation
        Inherits RcpWriteOperation

        Private ReadOnly _settings As VinSelectionSettings
        Private ReadOnly _vins As ICollection(Of VinSelection)

        Public Sub New(context As RcpDeviceContext, settings As VinSelectionSettings, vins As ICollection(Of VinSelection))
            MyBase.New(context)

            If settings Is Nothing Then Throw New ArgumentNullException("settings")
            If vins Is Nothing Then Throw New ArgumentNullException("vins")
            _settings = settings
            _vins = vins
        End Sub

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Unit)) As Task
            Return methods.SendCommand(Context.BuildCommand(RcpCommand.WriteVin, BuildSettingsData()), cancellationToken).
                Then(Function(t) methods.ExecuteNestedOperation(New WriteVinFileOperation(Context, _vins)).ToTaskWithProgress(cancellationToken, progress))
        End Function

        Private Function BuildSettingsData() As Byte()
            ' The byte order is fixed: timeout in whole seconds, no-match behavior, selection
            ' mode, VIN length, then selector length. CByte rounds the seconds to the nearest
            ' whole number with ties to even, so 2.5 becomes 2, and it throws OverflowException
            ' above 255.
            Return {
                CByte(_settings.SecondScanTimeout.TotalSeconds),
                CByte(_settings.VinNoMatchBehavior),
                CByte(_settings.VinSelectionMode),
                _settings.VinLength.ToStorage(),
                _settings.SelectorLength.ToStorage()
                }
        End Function

        Private NotInheritable Class WriteVinFileOperation
            Inherits WriteFileOperation

            Private ReadOnly _vins As ICollection(Of VinSelection)

            Public Sub New(context As RcpDeviceContext, vins As ICollection(Of VinSelection))
                MyBase.New(context, 1)
                _vins = vins
            End Sub

            Protected Overrides Function GetData() As Byte()
                ' VinWriter builds the file content from the collection given at construction, and
                ' the collection is read when GetData runs, not when the operation is created.
                Return Model.Flash.VinWriter.Write(_vins)
            End Function
        End Class
    End Class
End Namespace
