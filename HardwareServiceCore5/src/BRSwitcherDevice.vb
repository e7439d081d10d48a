Imports System.Runtime.Serialization
Imports GaldeLio.Common5

''' <summary>A switcher based device.</summary>
<DataContract(), DebuggerDisplay("BRSwitcherDevice {SerialNumber}")>
Public Class BRSwitcherDevice : Inherits DeviceBase2

	'Every bit maps to a relay.
	<IgnoreDataMember()>
	Private mLastOutputValues As New Specialized.BitVector32(0)

	''' <summary>The serial number of the switcher.</summary>
	<DataMember()>
	Public Property SerialNumber As String = ""

	''' <summary>The number of outputs.</summary>
	<DataMember()>
	Public Property SwitcherType As SwitcherApi.SwitcherType = SwitcherApi.SwitcherType.Channelx8

	''' <summary>
	''' Starts with eight outputs to match the default Channelx8 type; SetType rebuilds the lines
	''' when the type changes.
	''' </summary>
	Public Sub New()
		BRDebug.EnterMethod()
		Description = "Switcher v1"
		InputLineCount = 0
		ExtraInputLineCount = 0
		OutputLineCount = 8
		ExtraOutputLineCount = 0

		'Configure the lines.
		For i = 1 To OutputLineCount
			Dim aLine As New Line
			aLine.LineType = HardwareLineTypeEnum.Output
			aLine.ActiveLow = False
			aLine.Available = True
			With aLine
				.Color = Drawing.Color.FromArgb(155, 255, 142).ToArgb
				.Description = "Output " & i
				.LineIndex = i
			End With
			Lines.Add(aLine)
		Next

		BRDebug.ExitMethod()
	End Sub

	''' <summary>The type of device that inherits from this class.</summary>
	Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
		Get
			Return HardwareDeviceTypeEnum.BrSwitcher
		End Get
	End Property

	''' <summary>Sets the device type.</summary>
	Public Sub SetType(ByVal newType As SwitcherApi.SwitcherType)

		BRDebug.EnterMethod(DebugMode.All, String.Format("new type: {0}", newType.ToString))
		If newType <> SwitcherType Then

			'Configure the lines.
			Lines.Clear()
			For i = 1 To CInt(newType)
				Dim aLine As New Line
				aLine.LineType = HardwareLineTypeEnum.Output
				aLine.ActiveLow = False
				aLine.Available = True
				With aLine
					.Color = Drawing.Color.FromArgb(155, 255, 142).ToArgb
					.Description = "Output " & i
					.LineIndex = i
				End With
				Lines.Add(aLine)
			Next

			OutputLineCount = CInt(newType)
			_SwitcherType = newType
		End If

		BRDebug.ExitMethod()


	End Sub

	''' <summary>Closes the device.</summary>
	Public Overrides Sub Close()
		BRDebug.EnterMethod()
		SwitcherApi.CloseDevice()
		BRDebug.ExitMethod()
	End Sub

	''' <summary>Read the states of the device's inputs.</summary>
	Public Overrides Sub ReadInputs()
	End Sub

	''' <summary>Write the queues of the device's outputs.</summary>
	Public Overrides Sub WriteOutputs()
		Dim Events As New List(Of HardwareEvent)

		' Lines(i - 1) relies on Lines holding at least as many entries as the switcher type,
		' which SetType keeps in step.
		For i As Integer = 1 To CInt(SwitcherType)
			Dim theLine As Line = Lines(i - 1)
			Dim nowOn As Boolean = False
			Select Case theLine.LineType
				Case HardwareLineTypeEnum.Output
					'Compute nowOn
					nowOn = False
					Dim newLineState As HardwareLineStateEnum
					Select Case theLine.State
						Case HardwareLineStateEnum.Invalid
							Continue For
						Case HardwareLineStateEnum.Clear
							nowOn = False
							newLineState = HardwareLineStateEnum.Clear
						Case HardwareLineStateEnum.Flash
							nowOn = FlashingNowOn
							newLineState = HardwareLineStateEnum.Flash
						Case HardwareLineStateEnum.Pulse
							Dim NowTicks As Long = Date.Now.Ticks
							' Once the pulse end has passed, the pulse data is cleared and the
							' line falls back to Clear.
							If theLine.PulseEnd.Ticks - NowTicks > 0 Then
								nowOn = True
								newLineState = HardwareLineStateEnum.Pulse
							Else
								theLine.PulseDuration = TimeSpan.Zero
								theLine.PulseEnd = Date.MinValue
								newLineState = HardwareLineStateEnum.Clear
								nowOn = False
							End If
						Case HardwareLineStateEnum.Set
							nowOn = True
							newLineState = HardwareLineStateEnum.Set
					End Select

					'Has the value changed? 
					If nowOn = mLastOutputValues(CInt(Math.Pow(2, i - 1))) Then
						'No, it hasn't.
						Continue For
					Else
						'Yes, it has changed.
						mLastOutputValues(CInt(Math.Pow(2, i - 1))) = nowOn
						ChangeLineState(theLine, nowOn, newLineState)

					End If
					'Change the physical relay.
					If nowOn Then
						' Active-high lines open the relay when on. Active-low lines reverse this.
						If theLine.ActiveLow = False Then
							SwitcherApi.OpenRelay(i)
						Else
							SwitcherApi.CloseRelay(i)
						End If
					Else
						If theLine.ActiveLow Then
							SwitcherApi.OpenRelay(i)
						Else
							SwitcherApi.CloseRelay(i)
						End If
					End If

				Case Else
					'Do nothing.
			End Select
		Next
	End Sub

	''' <summary>Opens the device.</summary>
	Public Overrides Function Open() As Boolean
		BRDebug.EnterMethod()
		Dim ret As Boolean = False

		'Open the physical device.
		If SwitcherApi.OpenDevice(SerialNumber) Then
			'Store the handle of the device.
			Me.DeviceHandle = SwitcherApi.Device.Handle
			'Set each line to the same value.
			Dim relayStates As List(Of Boolean) = SwitcherApi.GetRelaysStatus()
			For i As Integer = 0 To Me.Lines.Count - 1
				With Me.Lines(i)
					If .ActiveLow = True Then
						' The hardware reports the contact state, so active-low lines are inverted
						' to get the logical on value.
						.IsOn = Not relayStates(i)
					Else
						.IsOn = relayStates(i)
					End If
					.State = If(.IsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
				End With
			Next
			'Add a log entry.
			HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Me.Description), HardwareServerLogEntry.StatusEnum.OK)
			ret = True
		Else
			'Add a log entry.
			HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device failed to open", Me.Description), HardwareServerLogEntry.StatusEnum.Error)
			BRDebug.Append2(DebugMode.All, "Failed to open switcher")
		End If

		BRDebug.ExitMethod()
		Return ret
	End Function

	Public Overrides Function GetAdditionalParametersXml() As XElement
		Dim parameters As New XElement(XName.Get("additionalParameters", ""))

		parameters.Add(New XElement(XName.Get("serialNumber", ""), New XCData(SerialNumber)))
		parameters.Add(New XElement(XName.Get("type", ""), CInt(SwitcherType)))

		Return parameters
	End Function

	Public Overrides Function SetAdditionalParametersXml(ByVal node As System.Xml.Linq.XElement) As Boolean
		Dim ret As Boolean

		Try
			SerialNumber = node.Descendants(XName.Get("serialNumber", ""))(0).Value
			ret = True
		Catch ex As Exception
			ret = False
		End Try

		Try
			' Resetting the type to 0 first makes SetType see a different type and rebuild the
			' lines, even when the stored type equals the current one.
			SwitcherType = CType(0, SwitcherApi.SwitcherType)
			' The type is stored as its integer value, so the text converts straight back to the
			' enum. A missing element throws and is caught below.
			SetType(CType(node.Descendants(XName.Get("type", ""))(0).Value, SwitcherApi.SwitcherType))
			' The result reflects only the type read, so a failed serial number read is overridden
			' when the type reads.
			ret = True
		Catch ex As Exception
			ret = False
		End Try

		Return ret
	End Function

	''' <summary>The list of events that have occurred since the last time that this was called.</summary>
	Public Overrides Function GetEvents() As List(Of HardwareEvent)
		Dim ret As New List(Of HardwareEvent)

		' A line reports an event until ResetOutputLineStates copies its current values into WasOn
		' and PreviousState.
		For Each l As Line In (From l2 As Line In Me.Lines Where l2.IsOn <> l2.WasOn Or l2.State <> l2.PreviousState)
			ret.Add(New HardwareEvent(Me, l, ServerInfo))
		Next

		Return ret
	End Function

	''' <summary>Change the state of one of the device's lines.</summary>
	Public Overrides Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum) As Boolean
		Dim ret As Boolean = False
		If theLine Is Nothing Then Return ret
		With theLine
			' WasOn and PreviousState are only overwritten on a real change, so they keep the
			' values from before the last change.
			If nowIsOn <> .IsOn Or newState <> .State Then
				'Something has changed.
				.WasOn = .IsOn
				.PreviousState = .State
				.IsOn = nowIsOn
				.State = newState
				ret = True
			End If
		End With
		Return ret
	End Function

	''' <summary>Resets the output line states.</summary>
	Protected Friend Overrides Sub ResetOutputLineStates()
		For Each l As Line In (From line1 In Lines Where line1.LineType = HardwareLineTypeEnum.Output)
			l.WasOn = l.IsOn
			l.PreviousState = l.State
		Next
	End Sub

	''' <summary>Turns off any pulses that have gone on for their full length.</summary>
	Public Overrides Sub TurnOffPulses()
		For Each l As Line In Lines
			' Compares against local time, the same clock WriteOutputs uses for pulses.
			If l.State = HardwareLineStateEnum.Pulse AndAlso l.PulseEnd < Now Then
				ChangeLineState(l, False, HardwareLineStateEnum.Clear)
			End If
		Next
	End Sub

End Class
