' Writes one tool's configuration with the WriteTool command. Execute hands SendRevisedCommand six
' payload builders, one per revision from 1 to 6, and each builder reads the tool captured in the
' constructor when it is called. Revisions 1 to 4 store the address in two bytes and keep the core
' fields at offsets 0 to 43. Revisions 5 and 6 widen the address to eight bytes, which moves every
' later field six bytes further, and add a model string.
Imports System.Reactive
Imports System.Threading
Imports System.Threading.Tasks
Imports ZenroRo.Reactive.Communication

Namespace RCP
    ''' <summary>
    ''' Writes tool configuration to the device. 
    ''' </summary>
    Friend NotInheritable Class WriteToolOperation
        Inherits RcpWriteOperation

        Private ReadOnly _tool As Model.Tool

        ''' <summary>
        ''' Initializes a new instance of the <see cref="WriteToolOperation"/> class.
        ''' </summary>
        ''' <param name="context">The deviceContext. </param>
        ''' <param name="tool">The tool to write. </param>
        Public Sub New(context As RcpDeviceContext, tool As Model.Tool)
            MyBase.New(context)

            If tool Is Nothing Then Throw New ArgumentNullException("tool")
            _tool = tool
        End Sub

        Protected Overrides Function Execute(methods As IProtocolOperationMethods, cancellationToken As CancellationToken, progress As Action(Of Unit)) As Task
            ' Array order fixes the revision: the first entry builds revision 1 and the last
            ' builds revision 6.
            Dim builders() As Func(Of Byte()) = { AddressOf BuildRevision1, AddressOf BuildRevision2, AddressOf BuildRevision3, AddressOf BuildRevision4, AddressOf BuildRevision5, AddressOf BuildRevision6 }
            Return Context.SendRevisedCommand(methods, cancellationToken, RcpCommand.WriteTool, builders)
        End Function

        Private Function BuildRevision1() As Byte()
            ' The fixed fields take 44 bytes, ending with the 14-byte serial number at 30 to 43;
            ' the name is handed to CreateBufferWithFinalString with 25 as its size.
            Dim buffer As Byte() = CreateBufferWithFinalString(44, _tool.Name, 25)
            ' Tool.AdjustNumber combines number and group into the single byte at offset 0.
            buffer(0) = CByte(Model.Tool.AdjustNumber(_tool.Number, _tool.Group))
            ' Revisions 1 and 2 keep only the low 12 bits of the address, so 0x12345 is sent as
            ' 0x345.
            BitConverter2.WriteUInt16(buffer, 1, CType(_tool.Address And &HFFFUL, UInt16))
            buffer(3) = CByte(_tool.Type)
            buffer(4) = _tool.MaintenanceInterval
            buffer(5) = CByte(_tool.Version.Major)
            buffer(6) = CByte(_tool.Version.Minor)
            buffer(7) = CByte(_tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 8, _tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 12, _tool.CyclesBetweenPm)
            ' Each date takes 7 bytes, so the two dates occupy offsets 16 to 22 and 23 to 29.
            BitConverter2.WriteDate(buffer, 16, _tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 23, _tool.NextCalibrationDate)
            BitConverter2.WriteString(buffer, 30, _tool.SerialNumber, 14)

            Return buffer
        End Function

        Private Function BuildRevision2() As Byte()
            ' Revision 2 is revision 1 plus the operator byte at 44, hence the one extra byte.
            Dim buffer() As Byte = CreateBufferWithFinalString(45, _tool.Name, 25)
            buffer(0) = CByte(Model.Tool.AdjustNumber(_tool.Number, _tool.Group))
            BitConverter2.WriteUInt16(buffer, 1, CType(_tool.Address And &HFFFUL, UInt16))
            buffer(3) = CByte(_tool.Type)
            buffer(4) = _tool.MaintenanceInterval
            buffer(5) = CByte(_tool.Version.Major)
            buffer(6) = CByte(_tool.Version.Minor)
            buffer(7) = CByte(_tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 8, _tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 12, _tool.CyclesBetweenPm)
            BitConverter2.WriteDate(buffer, 16, _tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 23, _tool.NextCalibrationDate)
            BitConverter2.WriteString(buffer, 30, _tool.SerialNumber, 14)
            buffer(44) = CByte(_tool.[Operator])

            Return buffer
        End Function

        Private Function BuildRevision3() As Byte()
            ' The fields match revision 2 except for the address mask; the fixed part is 47 bytes,
            ' and nothing here writes bytes 45 and 46.
            Dim buffer() As Byte = CreateBufferWithFinalString(47, _tool.Name, 25)
            buffer(0) = CByte(Model.Tool.AdjustNumber(_tool.Number, _tool.Group))
            ' From revision 3 the low 16 bits of the address are kept, so 0x12345 is sent as
            ' 0x2345.
            BitConverter2.WriteUInt16(buffer, 1, CType(_tool.Address And &HFFFFUL, UInt16))
            buffer(3) = CByte(_tool.Type)
            buffer(4) = _tool.MaintenanceInterval
            buffer(5) = CByte(_tool.Version.Major)
            buffer(6) = CByte(_tool.Version.Minor)
            buffer(7) = CByte(_tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 8, _tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 12, _tool.CyclesBetweenPm)
            BitConverter2.WriteDate(buffer, 16, _tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 23, _tool.NextCalibrationDate)
            BitConverter2.WriteString(buffer, 30, _tool.SerialNumber, 14)
            buffer(44) = CByte(_tool.[Operator])

            Return buffer
        End Function

        Private Function BuildRevision4() As Byte()
            ' Identical to revision 3 apart from the 51-byte fixed part.
            Dim buffer() As Byte = CreateBufferWithFinalString(51, _tool.Name, 25)
            buffer(0) = CByte(Model.Tool.AdjustNumber(_tool.Number, _tool.Group))
            BitConverter2.WriteUInt16(buffer, 1, CType(_tool.Address And &HFFFFUL, UInt16))
            buffer(3) = CByte(_tool.Type)
            buffer(4) = _tool.MaintenanceInterval
            buffer(5) = CByte(_tool.Version.Major)
            buffer(6) = CByte(_tool.Version.Minor)
            buffer(7) = CByte(_tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 8, _tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 12, _tool.CyclesBetweenPm)
            BitConverter2.WriteDate(buffer, 16, _tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 23, _tool.NextCalibrationDate)
            BitConverter2.WriteString(buffer, 30, _tool.SerialNumber, 14)
            buffer(44) = CByte(_tool.[Operator])

            Return buffer
        End Function

        Private Function BuildRevision5() As Byte()
            ' The 69-byte fixed part holds the same fields as revision 4, shifted six bytes later
            ' from offset 9 on, plus a 4-byte model string at 57.
            Dim buffer() As Byte = CreateBufferWithFinalString(69, _tool.Name, 25)
            buffer(0) = CByte(Model.Tool.AdjustNumber(_tool.Number, _tool.Group))
            ' The address is written whole as eight bytes at offsets 1 to 8 instead of being
            ' masked.
            BitConverter2.WriteUInt64(buffer, 1, _tool.Address)
            buffer(9) = CByte(_tool.Type)
            buffer(10) = _tool.MaintenanceInterval
            buffer(11) = CByte(_tool.Version.Major)
            buffer(12) = CByte(_tool.Version.Minor)
            buffer(13) = CByte(_tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 14, _tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 18, _tool.CyclesBetweenPm)
            BitConverter2.WriteDate(buffer, 22, _tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 29, _tool.NextCalibrationDate)
            ' The serial number now occupies offsets 36 to 49, which puts the operator at 50.
            BitConverter2.WriteString(buffer, 36, _tool.SerialNumber, 14)

            buffer(50) = CByte(_tool.[Operator])
            BitConverter2.WriteString(buffer, 57, _tool.Model, 4)

            Return buffer
        End Function

        Private Function BuildRevision6() As Byte()
            ' Only the fixed length, 70 instead of 69, differs from revision 5.
            Dim buffer() As Byte = CreateBufferWithFinalString(70, _tool.Name, 25)
            buffer(0) = CByte(Model.Tool.AdjustNumber(_tool.Number, _tool.Group))
            BitConverter2.WriteUInt64(buffer, 1, _tool.Address)
            buffer(9) = CByte(_tool.Type)
            buffer(10) = _tool.MaintenanceInterval
            buffer(11) = CByte(_tool.Version.Major)
            buffer(12) = CByte(_tool.Version.Minor)
            buffer(13) = CByte(_tool.MaintenanceOptions)
            BitConverter2.WriteUInt32(buffer, 14, _tool.LastPmCycleCount)
            BitConverter2.WriteUInt32(buffer, 18, _tool.CyclesBetweenPm)
            BitConverter2.WriteDate(buffer, 22, _tool.LastCalibrationDate)
            BitConverter2.WriteDate(buffer, 29, _tool.NextCalibrationDate)
            BitConverter2.WriteString(buffer, 36, _tool.SerialNumber, 14)

            buffer(50) = CByte(_tool.[Operator])
            BitConverter2.WriteString(buffer, 57, _tool.Model, 4)

            Return buffer
        End Function
    End Class
End Namespace
