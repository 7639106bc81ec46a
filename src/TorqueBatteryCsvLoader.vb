Imports Microsoft.Win32

''' <summary>
''' Loads CSV files for <see cref="Parameter"/>s.
''' </summary>
Friend Module TorqueBatteryCsvLoader

    ''' <summary>
    ''' Returns whether CSV files can be loaded into the given parameters.
    ''' </summary>
    ''' <param name="parameter"> The parameter to test. </param>
    ''' <returns>
    ''' True when the <paramref name="parameter"/> type is a torque battery
    ''' tool, false in all other cases (including a Nothing parameter).
    ''' </returns>
    Public Function CanLoadInto(parameter As Model.Parameter) As Boolean

        ' Must accept exactly what LoadInto accepts, or a caller enabled by this check hits
        ' its exceptions.
        Return parameter IsNot Nothing AndAlso
               parameter.Type = ToolType.TorqueBattery

    End Function

    ''' <summary>
    ''' Loads data into the given parameter object.
    ''' </summary>
    ''' <remarks>
    ''' First asks the user for a file name to load, then attempts to load
    ''' the file, then replaces the <see cref="Parameter.Name"/> and
    ''' <see cref="Parameter.Info"/> properties with the loaded data.
    ''' </remarks>
    ''' <param name="parameter">
    ''' The parameter to load into, whose name and info will be replaced
    ''' with the loaded data.
    ''' </param>
    Public Sub LoadInto(parameter As Model.Parameter)

        If parameter Is Nothing Then Throw New ArgumentNullException(NameOf(parameter))
        If parameter.Type <> ToolType.TorqueBattery Then Throw New ArgumentException("Parameter must be a torque battery parameter", NameOf(parameter))

        Dim ofd As New OpenFileDialog With
        {
            .Title = "Load Parameter CSV",
            .Filter = "CSV files (*.csv)|*.csv"
        }
        ' A cancelled dialog leaves the parameter untouched.
        If Not ofd.ShowDialog Then
            Return
        End If

        Dim filename As String = ofd.FileName
        If Not String.IsNullOrWhiteSpace(filename) Then
            ParseFile(filename, parameter)
        End If

    End Sub

    Private Sub ParseFile(fileName As String, currentParameter As Model.Parameter)

        ' True lets a byte order mark choose the encoding.
        Using reader As New IO.StreamReader(fileName, True)

            ' Header line
            Dim header As String = reader.ReadLine
            If header Is Nothing OrElse Not header.StartsWith("Parameter Name,Model Number,Mode", StringComparison.OrdinalIgnoreCase) Then
                ' Only the start of the header is checked, so extra trailing columns are
                ' allowed.
                Throw New IO.FileFormatException("Invalid header for Parameter CSV file.")
            End If

            ' Data lines
            Dim line As String = reader.ReadLine
            ' Only the first data line is read; any later lines are ignored.
            If line Is Nothing Then
                Throw New IO.FileFormatException("No parameter data found in Parameter CSV file.")
            End If

            ' Plain split with no quote handling: a comma inside the name shifts every later
            ' field.
            Dim values As String() = line.Split(","c)
            If values.Length < 28 Then
                Throw New IO.FileFormatException("Not enough fields in parameter data in Parameter CSV file.")
            End If

            Dim mode As Integer
            ' A mode that is missing, non-numeric or nonzero is rejected the same way.
            If Not (Integer.TryParse(values(2), mode)) OrElse mode <> 0 Then
                Throw New IO.FileFormatException("Standalone mode Parameter CSV files cannot be loaded.")
            End If

            ' We only load into the same parameter that was originally requested.

            Dim parameter As New Model.Parameter(currentParameter.Number, currentParameter.Operator)
            ' Values are parsed into a clone, so a Parse exception partway through leaves
            ' currentParameter unchanged.
            parameter.Info = currentParameter.Info.Clone()
            ' Throws InvalidCastException if the existing info is not a TorqueBattery.
            Dim info As Model.ParameterInfo.TorqueBattery = CType(parameter.Info, Model.ParameterInfo.TorqueBattery)

            ' Parameter Name
            parameter.Name = values(0)

            ' Torque Battery settings
            info.ShutoffTorque = Decimal.Parse(values(3))
            ' Decimal.Parse uses the current culture, so the file's decimal separator must
            ' match it.
            info.TorqueMax = Decimal.Parse(values(4))
            info.TorqueMin = Decimal.Parse(values(5))
            info.TorqueMultiplier = Decimal.Parse(values(6))
            info.TorqueOffset = Decimal.Parse(values(7))
            info.RundownAngleMax = UInteger.Parse(values(8))
            info.RundownAngleMin = UInteger.Parse(values(9))
            info.AngleMax = UInteger.Parse(values(10))
            info.AngleMin = UInteger.Parse(values(11))
            ' Flags are true for any nonzero integer, not only 1.
            info.AngleErrorShutOff = Integer.Parse(values(12)) <> 0
            ' CByte throws OverflowException for values outside 0-255.
            info.SeatingDetection = CByte(Integer.Parse(values(13)))
            info.SnugDT = Decimal.Parse(values(14))
            info.SnugAngle = UInteger.Parse(values(15))
            info.NoLoadSpeed = UShort.Parse(values(16))
            info.SpeedControl = CByte(Integer.Parse(values(17)))
            info.SendGraph = CByte(Integer.Parse(values(18)))
            info.DisableReverse = Integer.Parse(values(19)) <> 0
            ' Durations are in seconds in the file: "1.5" gives 1.5 seconds.
            info.RundownErrorDetection = TimeSpan.FromSeconds(Decimal.Parse(values(20)))
            info.RetighteningPrevention = TimeSpan.FromSeconds(Decimal.Parse(values(21)))
            info.CrossThreadReduction = CByte(Integer.Parse(values(22)))
            info.SoftStartDuration = TimeSpan.FromSeconds(Decimal.Parse(values(23)))
            info.IgnoreResultBeforeSnug = Integer.Parse(values(24)) <> 0
            info.SnugTorqueDetectionDelay = TimeSpan.FromSeconds(Decimal.Parse(values(25)))
            info.Buzzer = CByte(Integer.Parse(values(26)))
            info.MotorSpeedImpacting = UShort.Parse(values(27))

            ' Column 29 is never read; all three extra fields need at least 32 columns.
            If values.Length >= 32 Then
                ' This is a fatter file
                info.SocketLength = Byte.Parse(values(28))
                info.ToolToToolVariationEnabled = Integer.Parse(values(30)) <> 0
                info.SnugTorqueDetectionLevel = Byte.Parse(values(31))
            End If

            ' Store parsed values
            currentParameter.Name = parameter.Name
            ' The only writes to currentParameter, done after every field parsed.
            currentParameter.Info = parameter.Info
        End Using

    End Sub

End Module
