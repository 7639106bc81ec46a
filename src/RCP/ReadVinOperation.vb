' Reads the VIN selection configuration: the settings from the R_Vin reply plus the list of VIN
' selections read as a file. Execute sends R_Vin first, then runs the nested ReadVinFileOperation.
' Each time that nested operation reports a collection, the saved R_Vin reply is parsed and paired
' with it. ReadVinFileOperation only supplies the empty value and the parser that
' ReadFileOperation needs.
Imports System.Collections.Generic
Imports System.Threading
Imports WELVANEX.Configurator.Model
Imports ZenroRo.Common.Interfaces.Communication
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Common.Extensions
Imports ZenroRo.Reactive.Extensions
Imports System.Threading.Tasks
Imports System.IO
Imports ZenroRo.Extensions
Imports WELVANEX.Configurator.Model.Flash

Namespace RCP
    Friend NotInheritable Class ReadVinOperation
        Inherits RcpOperation(Of Tuple(Of VinSelectionSettings, ICollection(Of VinSelection)))

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub


        Protected Overrides Function Execute(methods As IProtocolOperationMethods,
                                     cancellationToken As CancellationToken,
                                     progress As Action(Of Tuple(Of VinSelectionSettings, ICollection(Of VinSelection)))) As Task
            Return methods.SendCommand(Context.BuildCommand(RcpCommand.R_Vin), cancellationToken) _
            .Then(
                Function(vinResp)
                    ' vinResp is captured by the progress lambda, so ParseSettings runs once for
                    ' each report of the nested operation rather than once up front.
                    Return methods.ExecuteNestedOperation(New ReadVinFileOperation(Context)).ToTaskWithProgress(
                        cancellationToken, Sub(vinSels) progress.Invoke(Tuple.Create(ParseSettings(vinResp), vinSels)))
                End Function)
        End Function

        Private Shared Function ParseSettings(response As Byte()) As VinSelectionSettings
            Dim data = RcpDeviceContext.ExtractCommandData(response)
            ' The timeout is a single byte of whole seconds (0 to 255). The two lengths go through
            ' ScanLength.FromStorage rather than being used as raw byte values.
            Return New VinSelectionSettings With {.SecondScanTimeout = TimeSpan.FromSeconds(data(0)),
                          .VinNoMatchBehavior = CType(data(1), VinNoMatchBehavior),
                          .VinSelectionMode = CType(data(2), VinSelectionMode),
                                          .VinLength = ScanLength.FromStorage(data(3)),
                                          .SelectorLength = ScanLength.FromStorage(data(4))}
        End Function

        Private NotInheritable Class ReadVinFileOperation
            Inherits ReadFileOperation(Of ICollection(Of VinSelection))

            Public Sub New(context As RcpDeviceContext)
                ' The &H1 passed here picks which file ReadFileOperation reads.
                MyBase.New(context, &H1)
            End Sub

            Protected Overrides Function CreateEmpty() As ICollection(Of VinSelection)
                ' A zero-length array satisfies ICollection but has a fixed size, so callers
                ' cannot add to this empty result.
                Return New VinSelection() {}
            End Function

            Protected Overrides Function ParseData(fileData As Byte()) As ICollection(Of VinSelection)
                ' Decoding the file bytes into selections is left entirely to VinReader.Read.
                Return VinReader.Read(fileData)
            End Function
        End Class
    End Class
End Namespace
