#Region " Imports "

Imports atscommon.cCommon

Imports atscomm.cConvert

Imports atstiming.cTimer

Imports System.Threading

#End Region

''' <summary>
''' Holds only the latest pan-tilt and zoom request and lets at most one traced request be
''' outstanding; values that arrive meanwhile overwrite the stored ones, and the newest is sent when
''' the response comes back.
''' </summary>
Public MustInherit Class cBasePTZDriver

#Region " Constants "

	Private Const HTTP As String = "http://"
	Private Const HTTPS As String = "https://"

#End Region

#Region " Members "

	''' <summary>
	''' Neither constructor assigns it; the Axis driver reads it on every pan-tilt or zoom send, so
	''' it must be set first.
	''' </summary>
	Public timer As atstiming.cTimer

	Protected address As String
	Protected port As Integer
	Protected username As String
	Protected password As String
	Protected continuouszoom As Boolean
	''' <summary>
	''' 0 means HTTP; any other value selects HTTPS and is used as its port.
	''' </summary>
	Protected usessl As Integer

	''' <summary>
	''' True sends pan-tilt and zoom together, gated by pendingptzcommand; False gates each axis
	''' with its own pending command.
	''' </summary>
	Protected ptzatonce As Boolean

	''' <summary>
	''' A type above 0 means the values are stored but not yet sent; the sender sets it back to 0.
	''' </summary>
	Protected pantiltcommand As sCommand
	Protected zoomcommand As sCommand

	''' <summary>
	''' A nonzero type means a request is awaiting its response, so new commands are only stored.
	''' </summary>
	Protected pendingptzcommand As sCommand
	Protected pendingpantiltcommand As sCommand
	Protected pendingzoomcommand As sCommand

	''' <summary>
	''' Used as a lock: it starts signaled, WaitOne takes it and Set releases it. It is not
	''' reentrant, so nothing running under it may call PanTilt, Zoom or a continuewith method on
	''' the same thread.
	''' </summary>
	Private ptzhandle As New AutoResetEvent(true)

#End Region

#Region " Constructors "

	Public Sub New(ByVal address As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal continuouszoom As Boolean, ByVal usessl As Integer, ptzatonce As Boolean)

		me.address = address
		me.port = port
		me.username = username
		me.password = password
		me.continuouszoom = continuouszoom
		me.usessl = usessl

		me.ptzatonce = ptzatonce

	End Sub


#End Region

#Region " Destructors "

	Public Overridable Sub Close()

	End Sub

#End Region

#Region " Methods "

	Public Sub PanTilt(ByVal panvalue As Integer, ByVal tiltvalue As Integer)

		ptzhandle.WaitOne()

		pantiltcommand.type = 1
		pantiltcommand.value1 = panvalue
		pantiltcommand.value2 = tiltvalue

		If ptzatonce Then

			If pendingptzcommand.type = 0 Then
				sendnextptzcommand()
			End If

		Else

			If pendingpantiltcommand.type = 0 Then
				sendnextpantiltcommand()
			End If

		End If

		ptzhandle.Set()

	End Sub

	Public Sub Zoom(ByVal zoomvalue As Integer)

		' With relative zoom a zero step moves nothing and is dropped before the lock; with
		' continuous zoom zero is the stop and must go through.
		If Not continuouszoom And zoomvalue = 0 Then Exit Sub

		ptzhandle.WaitOne()

		zoomcommand.type = 2
		zoomcommand.value1 = zoomvalue

		If ptzatonce Then

			If pendingptzcommand.type = 0 Then
				sendnextptzcommand()
			End If

		Else

			If pendingzoomcommand.type = 0 Then
				sendnextzoomcommand()
			End If

		End If

		ptzhandle.Set()

	End Sub

	''' <summary>
	''' Preset, auto-tracking and patrolling calls bypass ptzhandle and the pending flags and run on
	''' the caller's thread.
	''' </summary>
	Public Sub SetPreset(ByVal presetid As Integer, ByVal presettype As Integer)

		sendsetpresetcommand(presetid,presettype)

	End Sub

	Public Sub GotoPreset(ByVal presetid As Integer, ByVal presettype As Integer, speed As Integer)

		sendgotopresetcommand(presetid, presettype, speed)

	End Sub

	Public Sub DeletePreset(ByVal presetid As Integer, ByVal presettype As Integer)

		senddeletepresetcommand(presetid, presettype)

	End Sub

	Public Sub AutoTracking(ByVal state as Boolean)

		sendautotrackingcommand(state)

	End Sub


	Public Sub Patrolling(ByVal state as Boolean)

		sendpatrollingcommand(state)

	End Sub

	Public Sub GotoPresetIn(presetid As Integer, presettype As Integer, speed As Integer, timetowait As Integer)

		Dim preset As sPreset
		preset.id = presetid
		preset.type = presettype
		preset.speed = speed

		' The event is never set, so the callback runs once after timetowait milliseconds;
		' Timeout.Infinite (-1) would never fire it. The preset is passed as a boxed copy.
		ThreadPool.RegisterWaitForSingleObject(New ManualResetEvent(False), 
														   AddressOf timedgotopreset, 
														   preset, 
														   timetowait, 
														   True)

	End Sub

	Protected Function getfulladdress(serviceaddress As String) As String

		Dim naddress As String = ""
		Dim nport As Integer = GetNetworkPort(address,naddress)
		Dim faddress As String

		If usessl = 0 Then

			If Not serviceaddress.StartsWith(":") Then
				faddress = HTTP & address & serviceaddress
			Else
				faddress = HTTP & naddress & serviceaddress
			End If

		Else

			If Not serviceaddress.StartsWith(":") Then
				faddress = HTTPS & naddress & ":" & atscomm.cConvert.ToString(usessl) & serviceaddress
			Else
				faddress = HTTPS & naddress & serviceaddress
			End If

		End If

		Return faddress

	End Function

	''' <summary>
	''' Runs on thread-pool threads from the response callbacks. The pending flag is cleared first
	''' so that sendnextptzcommand can mark a new request.
	''' </summary>
	Protected Sub continuewithptzcommands()

		ptzhandle.WaitOne()

		'reset pending command flag
		pendingptzcommand.type  = 0

		'process the next command (if any)
		If pantiltcommand.type > 0 Or zoomcommand.type > 0 Then
			sendnextptzcommand()
		End If

		ptzhandle.Set()

	End Sub

	Protected Sub continuewithpantiltcommands()

		ptzhandle.WaitOne()

		'reset pending command flag
		pendingpantiltcommand.type  = 0

		'process the next command (if any)
		If pantiltcommand.type > 0 Then
			sendnextpantiltcommand()
		End If

		ptzhandle.Set()

	End Sub

	Protected Sub continuewithzoomcommands()

		ptzhandle.WaitOne()

		'reset pending command flag
		pendingzoomcommand.type = 0

		'process the next command (if any)
		If zoomcommand.type > 0 Then
			sendnextzoomcommand()
		End If

		ptzhandle.Set()

	End Sub

	''' <summary>
	''' Returns total seconds, -1 for rejected input and Integer.MaxValue when larger. Examples:
	''' "P1DT2H30M" gives 95400, "P1W" 604800 and "PT90S" 90. "P" alone gives -1 but "PT" gives 0.
	''' </summary>
	Protected Function parseiso8601duration(s As String) As Integer

		''' DO NOT USE THIS WITH YEARS AND MONTHS!!! ------------------------------------------------------
		' Periodic patrolling does not necessitate it but you have to beware of this if you ever intend to use this function for any other purposes.
		' The problem is with the number of days in a month/year so you couldn't validate these values before calculating your result.
		' But for our purposes here D, H, M and S should be perfect.
		' Also: Time limit of 2 147 483 647 seconds for us if you take into consideration the standard limitations of Int32...
		''' ---------------------------------------------------------------------------------------------

		' This parser supports only the full format (with, at least, D and T and of course without W)
		' but it's very easy to extend it if you need something simpler!
		' (Just remove any of period, time or full format validator.)

		' Also for the sake of simplicity: There is NO real validation included!

		' Duration in ISO8601 format. Format: PxYxMxWxDTxHxMxS (x = any number)
		' "P" is a mandatory beginning, but periods can be dropped if x = 0 (so that P can also mean P0D or even PT0S if we're really desperate)
		' "T" is a mandatory separator of the period and the time parts but If there's no time to express we shouldn't define it "PT"...
		' Also for a year-month-week-day elements we don't MUST but SHOULD use all four of them from left to right in the given order.
		' For the time elements we don't MUST but SHOULD use all three of them again from left to right in the given order.
		' We can use decimal point only for the first component, with the Z shorthand it's a different story (we don't include that under Z!)
		' Components like 1.234S can't be defined this way but we'd write ,it as PT1.234S or 0D0H0M1.234S or as PTS1234M etc.

		If s Is Nothing Then Return -1
		' Ordinal and case-sensitive, so a lowercase "p" is rejected.
		If Not s.StartsWith("P", StringComparison.Ordinal) Then Return -1

		Dim firstchar As Integer = 0

		For i As Integer = firstchar To s.Length - 1

			' Only designators, digits and "." pass; a sign or comma returns -1 here. "M" is both
			' months and minutes, and its side of "T" decides which.
			Select Case s(i)

				Case "Y"c, "M"c, "W"c, "D"c
				Case "H"c, "M"c, "S"c
				Case "P"c, "T"c
				Case Else

					If Not (Char.IsDigit(s(i))) Then
						If Not (s(i) = "."c) Then Return -1
					End If

			End Select

		Next i

		Dim periodstring As String = s.Substring(1)

		If periodstring = "" Then Return -1

		Dim idxpart As Integer
		Dim idxname As Integer
		Dim valuestring As String
		Dim timestring As String
		Dim firstseparator As Integer

		' Split at the first "T"; an "M" before it is months, after it minutes.
		firstseparator = periodstring.IndexOf("T", StringComparison.Ordinal)

		If firstseparator = -1 Then
			valuestring = periodstring
			timestring = ""
		Else
			valuestring = periodstring.Substring(0, firstseparator)
			timestring = periodstring.Substring(firstseparator + 1)
		End If

		' Now we got the two main components of the duration which has to be parsed separately.
		' Note: All of the components in both parts are mandatory but can be simply omitted when they're zero.

		Dim years As Double
		Dim months As Double
		Dim weeks As Double
		Dim days As Double
		Dim hours As Double
		Dim minutes As Double
		Dim seconds As Double

		Dim yearfound As Boolean
		Dim monthfound As Boolean
		Dim weekfound As Boolean
		Dim dayfound As Boolean
		Dim hourfound As Boolean
		Dim minutefound As Boolean
		Dim secondfound As Boolean

		If valuestring <> "" Then

			idxpart = 0
			idxname = valuestring.IndexOf("Y", StringComparison.Ordinal)

			If idxname > -1 Then

				' periodstring is reused as scratch from here on and no longer holds the whole
				' duration.
				periodstring = valuestring.Substring(0, idxname)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, years) Then Return -1

				yearfound = True

			End If

			' A missing designator leaves idxpart where it was, so in "P3D" the day value is
			' Substring(0, 1), "3", and in "PT1H30S" the seconds are "30".
			idxpart = If(idxname > -1, idxname + 1, idxpart)
			idxname = valuestring.IndexOf("M", idxpart, StringComparison.Ordinal)

			If idxname > -1 Then

				periodstring = valuestring.Substring(idxpart, idxname - idxpart)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, months) Then Return -1

				monthfound = True

			End If

			idxpart = If(idxname > -1, idxname + 1, idxpart)
			idxname = valuestring.IndexOf("W", idxpart, StringComparison.Ordinal)

			If idxname > -1 Then

				periodstring = valuestring.Substring(idxpart, idxname - idxpart)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, weeks) Then Return -1

				weekfound = True

			End If

			idxpart = If(idxname > -1, idxname + 1, idxpart)
			idxname = valuestring.IndexOf("D", idxpart, StringComparison.Ordinal)

			If idxname > -1 Then

				periodstring = valuestring.Substring(idxpart, idxname - idxpart)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, days) Then Return -1

				dayfound = True

			End If

			If years <> 0.0 Or months <> 0.0 Or weeks < 0.0 Or days < 0.0 Then
				' We don't support year or month period definition.
				' We don't allow negative values.
				Return -1
			End If

			If Not yearfound And Not monthfound And Not weekfound And Not dayfound Then
				' We have to specify at least one period component.
				Return -1
			End If

		End If

		If timestring <> "" Then

			idxpart = 0
			idxname = timestring.IndexOf("H", StringComparison.Ordinal)

			If idxname > -1 Then

				periodstring = timestring.Substring(0, idxname)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, hours) Then Return -1

				hourfound = True

			End If

			idxpart = If(idxname > -1, idxname + 1, idxpart)
			idxname = timestring.IndexOf("M", idxpart, StringComparison.Ordinal)

			If idxname > -1 Then

				periodstring = timestring.Substring(idxpart, idxname - idxpart)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, minutes) Then Return -1

				minutefound = True

			End If

			idxpart = If(idxname > -1, idxname + 1, idxpart)
			idxname = timestring.IndexOf("S", idxpart, StringComparison.Ordinal)

			If idxname > -1 Then

				periodstring = timestring.Substring(idxpart, idxname - idxpart)

				If Not Double.TryParse(periodstring, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, seconds) Then Return -1

				secondfound = True

			End If

			If hours < 0.0 Or minutes < 0.0 Or seconds < 0.0 Then
				' We don't allow negative values.
				Return -1
			End If

			If Not hourfound And Not minutefound And Not secondfound Then
				' We have to specify at least one period component.
				Return -1
			End If

		End If

		' Backward check needed? No need more, we just validated the whole format.
		' Template is always: PnYnMnWnDTnHnMnS with "n" serving as "number"

		Dim totalseconds As Double = weeks * 7 * 24 * 60 * 60 +
										 days * 24 * 60 * 60 +
										 hours * 60 * 60 +
										 minutes * 60 +
										 seconds

		' "P30000D" is 2,592,000,000 seconds and is capped to 2,147,483,647.
		If totalseconds > Integer.MaxValue Then Return Integer.MaxValue

		' CInt rounds halves to the nearest even whole second.
		Return CInt(totalseconds)

	End Function

	''' <summary>
	''' timedOut is always True here because the event from GotoPresetIn is never set, and state is
	''' always its boxed sPreset. Runs on a pool thread, outside ptzhandle.
	''' </summary>
	Private Sub timedgotopreset(state As Object, timedOut As Boolean)

		Dim preset As sPreset = If(state Is Nothing, Nothing, CType(state,sPreset))

		sendgotopresetcommand(preset.id, preset.type, preset.speed)

	End Sub

#End Region

#Region " Interface "

	Protected MustOverride Sub sendnextptzcommand()
	Protected MustOverride Sub sendnextpantiltcommand()
	Protected MustOverride Sub sendnextzoomcommand()
	Protected MustOverride Sub sendsetpresetcommand(presetid As Integer, presettype As Integer)
	Protected MustOverride Sub sendgotopresetcommand(presetid As Integer, presettype As Integer, speed As Integer)
	Protected MustOverride Sub senddeletepresetcommand(presetid As Integer, presettype As Integer)
	Protected MustOverride Sub sendautotrackingcommand(state as Boolean)
	Protected MustOverride Sub sendpatrollingcommand(state as Boolean)


  #End Region

#Region " Classes, Structures, Enums "

	Private Structure sPreset
		Public id As Integer
		Public type As Integer
		Public speed As Integer
	End Structure

	''' <summary>
	''' type 0 means none; PanTilt uses 1 and Zoom 2, and pendingptzcommand holds their sum, 3, when
	''' both are in flight.
	''' </summary>
	Protected Structure sCommand
		Public type As Integer
		Public value1 As Integer
		Public value2 As Integer
		Public value3 As Integer
	End Structure

#End Region

End Class
