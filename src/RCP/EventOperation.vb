' Reads the device's circular event log. One EventRange request yields the highest and lowest
' stored indices, the range is trimmed to at most MaxVisibleEvents, and the expected count is
' reported first as a Left value. Events are then requested one index at a time from the highest
' downward, wrapping from 0 to MaxEventIndex, and each parsed event is reported as a Right value.
' Replies are decoded by reflection into the LoggedEvent subclass whose name matches the event
' type, falling back to Unknown.
Imports ZenroRo
Imports ZenroRo.Reactive
Imports ZenroRo.Reactive.Communication
Imports ZenroRo.Extensions.TaskExtensions
Imports WELVANEX.Configurator.Model
Imports WELVANEX.Configurator.Model.Events
Imports System.Reflection
Imports System.Threading
Namespace RCP
    Friend NotInheritable Class EventOperation
        Inherits RcpOperation(Of Either(Of Integer, LoggedEvent))

        Public Sub New(context As RcpDeviceContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Returns Accept only for errors on the Event command at revision 1, and Throw for every
        ''' other command or revision.
        ''' </summary>
        Protected Overrides Function ProcessRcpError(
            command As RcpCommand,
            revision As Byte,
            code As Byte,
            data As Byte()
        ) As RcpOperation(Of Either(Of Integer, LoggedEvent)).ErrorHandling
            If command = RcpCommand.Event AndAlso revision = 1 Then
                Return ErrorHandling.Accept
            End If
            Return ErrorHandling.Throw
        End Function

        Protected Overrides Function Execute(
                methods As IProtocolOperationMethods,
                cancellationToken As CancellationToken,
                progress As Action(Of Either(Of Integer, LoggedEvent))
        ) As Task
            Return methods.SendCommand(Context.BuildCommand(RcpCommand.EventRange), cancellationToken) _
                .Then(Of Tuple(Of UShort, UShort))(Function(resp As Byte())
                                                       ' The EventRange reply carries max in its first two
                                                       ' data bytes and min in the next two, read by
                                                       ' BitConverter in the host's byte order; the tuple
                                                       ' swaps them into (min, max).
                                                       Dim data = RcpDeviceContext.ExtractCommandData(resp)
                                                       Dim max = BitConverter.ToUInt16(data, 0)
                                                       Dim min = BitConverter.ToUInt16(data, 2)

                                                       Return Tuple.Create(min, max).Return()
                                                   End Function) _
                .Then(Function(bounds As Tuple(Of UShort, UShort)) As Task
                          Dim min As UShort = bounds.Item1
                          Dim max As UShort = bounds.Item2
                          Dim count As Integer = 0

                          ' An empty log reports 0 and 0, so the chain completes without reporting
                          ' a count or reading any event.
                          If max = 0 AndAlso min = 0 Then
                              Return bounds.Return()
                          End If

                          If max > min Then
                              ' Example: max 21000 and min 100 are 20900 apart, so min becomes
                              ' 1001 and count is 20000.
                              If max - min >= MaxVisibleEvents Then
                                  min = max - MaxVisibleEvents + 1US
                              End If
                              count = max - min + 1
                          Else
                              ' Index range wraps around the end of the log
                              count = MaxEventIndex + 1 - (min - max - 1)
                              ' Example: max 5 and min 21000 span 21000..21503 plus 0..5, so count
                              ' is 21504 - 20994 = 510 and nothing is trimmed. With max 5 and min
                              ' 10 the count is 21500, so min moves to 1510 and the recomputed
                              ' count is exactly 20000 (1510..21503 plus 0..5).
                              If count > MaxVisibleEvents Then
                                  min = CUShort(MaxEventIndex + 2 - MaxVisibleEvents + max)
                              End If
                              count = MaxEventIndex + 1 - (min - max - 1)
                          End If

                          ' The consumer first receives the number of events to expect, then one
                          ' Right value per delivered event; replies skipped in ReadEventRange can
                          ' leave the delivered total below this count.
                          progress(Either(Of Integer, LoggedEvent).Left(count))

                          ' Read down to and including the lowest index
                          min = If(min = 0, MaxEventIndex, min - 1US)

                          Dim lastIndex As UShort
                          Dim delivered As Boolean = False
                          ' Starts True so that the first fault always gets one restart; onEvent
                          ' and retry share these captured variables across every pass.
                          Dim progressed As Boolean = True
                          Dim onEvent = Sub(index As UShort, evt As LoggedEvent)
                                            lastIndex = index
                                            delivered = True
                                            progressed = True
                                            progress(Either(Of Integer, LoggedEvent).Right(evt))
                                        End Sub

                          ' Declared before assignment so the lambda can pass itself to
                          ' ContinueWith on each restart.
                          Dim retry As Func(Of Task, Task) = Nothing
                          ' A fault restarts the read one below the last delivered event, or from
                          ' max when none has been delivered. A fault after a restart that
                          ' delivered nothing ends the chain with that fault.
                          retry = Function(t As Task) As Task
                                      ' Completion and cancellation pass through unchanged; only a
                                      ' faulted pass is considered for a restart.
                                      If t.Status = TaskStatus.RanToCompletion Then
                                          Return t
                                      ElseIf t.Status = TaskStatus.Canceled Then
                                          Return t
                                      Else
                                          If Not progressed Then
                                              Return t
                                          End If
                                          progressed = False
                                          ' Continue after the last event that was read
                                          Dim resumeIndex As UShort = If(Not delivered, max, If(lastIndex = 0, MaxEventIndex, lastIndex - 1US))
                                          Return ReadEventRange(
                                              methods, cancellationToken,
                                              onEvent,
                                              min, resumeIndex
                                          ).ContinueWith(retry).Unwrap()
                                      End If
                                  End Function

                          ' Example: max 21000 with trimmed min 1001 gives a stop value of 1000,
                          ' so indices 21000 down to 1001 are requested.
                          Return ReadEventRange(
                            methods, cancellationToken,
                            onEvent,
                            min, max
                          ).ContinueWith(retry).Unwrap()
                      End Function)

        End Function

        ''' <summary>
        ''' Passes TaskHelper.TaskFor a start of max, a condition that holds while the index differs
        ''' from min, and a step that counts down and wraps from 0 to MaxEventIndex, so min itself
        ''' is not read. Each index is sent as the two bytes from BitConverter.GetBytes.
        ''' </summary>
        Private Function ReadEventRange(
            methods As IProtocolOperationMethods,
            cancellationToken As CancellationToken,
            progress As Action(Of UShort, LoggedEvent),
            min As UShort, max As UShort
        ) As Task
            Return TaskHelper.TaskFor(
                max,
                Function(index) index <> min,
                Function(index)
                    If index = 0 Then
                        ' Wrap index
                        Return MaxEventIndex
                    Else
                        Return index - 1US
                    End If
                End Function,
                Function(index)
                    ' Read the event at this index
                    Dim indexRaw = BitConverter.GetBytes(index)

                    Return methods.SendCommand(
                        Context.BuildCommand(RcpCommand.Event, indexRaw),
                        cancellationToken
                    ).Do(Sub(response As Byte())
                             ' Only replies whose byte 7 is zero are parsed and reported; other
                             ' replies are dropped without an error.
                             If response(7) = 0 Then
                                 progress(index, ParseEvent(RcpDeviceContext.ExtractCommandData(response)))
                             End If
                         End Sub)
                End Function
            )
        End Function

#Region "Private Methods"

        ''' <summary>
        ''' Parses device event data according to the RCP specification for that event type.
        ''' </summary>
        Private Shared Function ParseEvent(data As Byte()) As LoggedEvent
            ' Layout: the event type as a 32-bit integer at offset 0, a date read from offset 4,
            ' the source at byte 11, the sub-source at byte 12, and type-specific data from byte
            ' 13 on.
            Dim eventId = CType(BitConverter.ToInt32(data, 0), EventType),
                    eventTime = BitConverter2.ReadDate(data, 4),
                    source = CType(data(11), EventSource),
                    sub_src = data(12)
            Dim eventDataLength = GetEventDataLength(eventId)

            ' A negative length takes every byte after offset 13, so 20 bytes of data leave 7.
            ' Otherwise exactly DataLength bytes are copied, and Array.Copy throws if data is
            ' shorter than 13 plus that length. A length of zero gives an empty array.
            Dim eventDataBytes(If(eventDataLength < 0, data.Length - 13, eventDataLength) - 1) As Byte
            If eventDataBytes.Length > 0 Then
                Array.Copy(data, 13, eventDataBytes, 0, eventDataBytes.Length)
            End If

            Dim netType = NetTypeFromEventType(eventId)
            If netType Is Nothing Then
                Return New Unknown(eventId, eventTime, source, sub_src, eventDataBytes)
            End If

            ' Try to locate a constructor with exactly these four data items
            Dim constructor = netType.GetConstructor({GetType(Date), GetType(EventSource), GetType(Byte), GetType(Byte())})
            If constructor IsNot Nothing Then
                Return DirectCast(constructor.Invoke(New Object() {eventTime, source, sub_src, eventDataBytes}), LoggedEvent)
            End If

            ' Otherwise, a constructor that takes just the event time, source and sub source
            constructor = netType.GetConstructor({GetType(Date), GetType(EventSource), GetType(Byte)})

            If constructor IsNot Nothing Then
                ' This constructor receives no event data, so the bytes copied above are dropped.
                Return DirectCast(constructor.Invoke(New Object() {eventTime, source, sub_src}), LoggedEvent)
            End If
            Return New Unknown(eventId, eventTime, source, sub_src, eventDataBytes)
        End Function

        ''' <summary>
        ''' Looks for a public Int32 constant named DataLength on the event class, inherited ones
        ''' included. A result of -1 tells ParseEvent to take the rest of the data.
        ''' </summary>
        Private Shared Function GetEventDataLength(eventId As EventType) As Integer
            Dim netType = NetTypeFromEventType(eventId)
            If netType Is Nothing Then
                Return -1 ' Unknown type
            End If

            Dim fields = netType.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy)
            Dim lengthField = fields.Where(Function(fi As FieldInfo) fi.IsLiteral AndAlso Not fi.IsInitOnly AndAlso fi.Name = "DataLength" AndAlso fi.FieldType Is GetType(Int32)).FirstOrDefault()

            If lengthField Is Nothing Then
                Return -1
            End If
            Return CInt(lengthField.GetValue(Nothing))
        End Function

        Private Shared Function NetTypeFromEventType(eventId As EventType) As Type
            ' The class name must match the enum name exactly. An undefined enum value turns into
            ' digits, matches no class and so ends up as Unknown. The class is looked up by its
            ' full name on every call, which happens twice per event.
            Dim t = Assembly.GetExecutingAssembly().GetType("WELVANEX.Configurator.Model.Events." & eventId.ToString())
            ' A class with a matching name that does not derive from LoggedEvent is treated as
            ' unknown.
            Return If(t IsNot Nothing AndAlso GetType(LoggedEvent).IsAssignableFrom(t), t, Nothing)
        End Function

        ''' <summary>
        ''' Indices run from 0 through 21503, giving 21504 slots in the circular log, of which at
        ''' most 20000 are read.
        ''' </summary>
        Friend Const MaxEventIndex As UShort = 21503US,
            MaxVisibleEvents As UShort = 20000US

#End Region
    End Class
End Namespace
