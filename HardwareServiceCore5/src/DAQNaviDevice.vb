Imports System.Runtime.Serialization
Imports GaldeLio.Common5

''' <summary>An device that can talk to an Advantech DAQNavi device.</summary>
<DataContract()> Public Class DAQNaviDevice : Inherits DeviceBase

	''' <summary>Remembers the last port value written so that the WriteOutputs method can see if it changed.</summary>
	Private mLastPortValue As Dictionary(Of Integer, Integer)

	Public Sub New()
		Me.Description = "Advantech DAQNavi Device"
	End Sub

	Public Overrides Function Open() As Boolean
		Me.CanFlash = True
		Me.CanPulse = True
		' WriteOutputs needs this dictionary, so Open must run before any write.
		mLastPortValue = New Dictionary(Of Integer, Integer)

		Try
			DaqNaviDevices.GetDeviceInfo(Me)
			HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Me.Description), HardwareServerLogEntry.StatusEnum.OK)
		Catch ex As Exception
			HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Failed to open Device: {1}", Me.Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
			Return False
		End Try
		Return True
	End Function
	Public Overrides Sub Close()
	End Sub

	Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
		Get
			Return HardwareDeviceTypeEnum.AdvantechDAQNavi
		End Get
	End Property

	''' <summary>
	''' Captures device-specific parameters from the device and returns them as 
	''' an XElement as additionalParameters.
	''' </summary>
	Public Overrides Function GetAdditionalParametersXml() As XElement
		Dim parameters As New XElement(XName.Get("additionalParameters", ""))

		parameters.Add("")

		Return parameters
	End Function

	Public Overrides Function SetAdditionalParametersXml(ByVal node As System.Xml.Linq.XElement) As Boolean
		Return True
	End Function

	''' <summary>The list of events that have occurred since the last time that this was called.</summary>
	Public Overrides Function GetEvents() As List(Of HardwareEvent)
		Dim ret As New List(Of HardwareEvent)

		For Each l As Line In (From l2 As Line In Me.Lines Where l2.IsOn <> l2.WasOn Or l2.State <> l2.PreviousState)
			ret.Add(New HardwareEvent(Me, l, ServerInfo))
		Next

		Return ret
	End Function

	Public Overrides Sub ReadInputs()
		'NOTE: This routine only reads from an 8 bit port. You can modify it to work with up to 16 bits.
		Dim LastInputPort As Double = Math.Ceiling(InputLineCount / 8) - 1
		Dim res As Integer
		Dim theLine As Line
		Dim val As Byte
		Dim bits As BitArray
		Dim CurrentlyOn As Boolean
		Dim newState As HardwareLineStateEnum

		For portNum As Double = 0 To LastInputPort
			'Read 8 lines.
			res = DaqNaviDevices.Read(Me.DeviceHandle, portNum, val)

			'Break into 8 bits.
			bits = New BitArray(New Byte() {val})

			'The lineIndex in a DAQNavi system is a continuous number for both 8 and 16 bit ports.
			For i As Integer = 0 To 7
				Dim lineIndex As Integer = portNum * 8 + i + 1
				theLine = Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input AndAlso l.LineIndex = lineIndex).FirstOrDefault
				If Not theLine Is Nothing Then
					'Is the line on?
					With theLine
						'Calculate the currently on value.
						CurrentlyOn = bits.Get(i)
						If theLine.ActiveLow Then CurrentlyOn = Not CurrentlyOn
						If CurrentlyOn Then
							newState = HardwareLineStateEnum.Set
						Else
							newState = HardwareLineStateEnum.Clear
						End If
						'Update the line.
						ChangeLineState(theLine, CurrentlyOn, newState)
					End With
				End If
			Next
		Next 'PortNum

	End Sub
	''' <summary>Write the queues of the device's outputs.</summary>
	Public Overrides Sub WriteOutputs()
		'This code reads the line and sets each bit in the value to be written to the port.
		Dim LastOutputPort As Integer
		Dim theLine As Line
		Dim newLineState As HardwareLineStateEnum
		Dim val As Integer
		Dim nowOn As Boolean
		Dim res As Integer


		' With 8 outputs this gives 0, so only port 0 is written.
		LastOutputPort = CInt(Math.Ceiling(OutputLineCount / 8) - 1)
		For PortNum As Integer = 0 To LastOutputPort
			val = 0
			For i As Integer = 1 To 8
				theLine = (From l1 In Lines Where l1.LineType = HardwareLineTypeEnum.Output AndAlso l1.LineIndex = (InputLineCount + PortNum * 8 + i) AndAlso l1.State <> HardwareLineStateEnum.Invalid).FirstOrDefault
				If theLine Is Nothing Then Continue For

				nowOn = False
				Select Case theLine.State
					Case HardwareLineStateEnum.Clear
						nowOn = False
						newLineState = HardwareLineStateEnum.Clear
					Case HardwareLineStateEnum.Flash
						nowOn = FlashingNowOn
						newLineState = HardwareLineStateEnum.Flash
					Case HardwareLineStateEnum.Pulse
						Dim NowTicks As Long = Date.Now.Ticks
						If theLine.PulseEnd.Ticks - NowTicks > 0 Then
							nowOn = True
							newLineState = HardwareLineStateEnum.Pulse
						Else
							theLine.PulseDuration = TimeSpan.Zero
							theLine.PulseEnd = Date.MinValue
							nowOn = False
							newLineState = HardwareLineStateEnum.Clear
						End If
					Case HardwareLineStateEnum.Set
						nowOn = True
						newLineState = HardwareLineStateEnum.Set
				End Select

				If nowOn Then
					' Active-low lines put a 1 in the port value when off and a 0 when on.
					If Not theLine.ActiveLow Then val = CInt(val Or Math.Pow(2, i - 1))
				Else
					If theLine.ActiveLow Then val = CInt(val Or Math.Pow(2, i - 1))
				End If
				' This runs for every line on every pass, but it only records a change when the on
				' value or state differs.
				ChangeLineState(theLine, nowOn, newLineState)
			Next
			'Only write value if it is not the same as the last value written to this port.
			If Not mLastPortValue.ContainsKey(PortNum) Then
				' The port value is never negative, so seeding with -1 forces the first write to
				' each port.
				mLastPortValue.Add(PortNum, -1)
			End If
			If val <> mLastPortValue(PortNum) Then res = DaqNaviDevices.Write(Me.DeviceHandle, PortNum, val)
			mLastPortValue(PortNum) = val
		Next
	End Sub

	Protected Friend Overrides Sub ResetInputLineStates()
		For Each l As Line In (From line1 In Lines Where line1.LineType = HardwareLineTypeEnum.Input)
			l.WasOn = l.IsOn
			l.PreviousState = l.State
		Next
	End Sub

	''' <summary>Resets the output line states.</summary>
	Protected Friend Overrides Sub ResetOutputLineStates()
		For Each l As Line In (From line1 In Lines Where line1.LineType = HardwareLineTypeEnum.Output)
			l.WasOn = l.IsOn
			l.PreviousState = l.State
		Next
	End Sub

	''' <summary>Change the state of one of the device's lines.</summary>
	Public Overrides Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum) As Boolean
		Dim ret As Boolean = False
		If theLine Is Nothing Then Return ret
		With theLine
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

	''' <summary>Turns off any pulses that have gone on for their full length.</summary>
	Public Overrides Sub TurnOffPulses()
		For Each l As Line In Lines
			If l.State = HardwareLineStateEnum.Pulse AndAlso l.PulseEnd < Now Then
				ChangeLineState(l, False, HardwareLineStateEnum.Clear)
			End If
		Next
	End Sub

End Class
