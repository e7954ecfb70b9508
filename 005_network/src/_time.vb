Imports System
Imports System.String

Public Module _time
	''' <summary>
	''' convert from ticks according to numbers of ticks in a second.
	''' </summary>
	''' <param name="ticks"></param>
	''' <returns>the milliseconds of ticks.</returns>
	''' <remarks></remarks>
	Public Function ticksToMilliseconds(ByVal ticks As Long) As Long
		Return ticks \ TimeSpan.TicksPerMillisecond
	End Function

	''' <summary>
	''' convert to ticks according to numbers of the millisecond.
	''' </summary>
	''' <param name="ms">milliseconds.</param>
	''' <returns>tick count.</returns>
	''' <remarks></remarks>
	Public Function millisecondsToTicks(ByVal ms As Integer) As Long
		Return ms * TimeSpan.TicksPerMillisecond
	End Function

	''' <summary>
	''' convert to seconds from milliseconds.
	''' </summary>
	''' <param name="ms"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function millisecondsToSeconds(ByVal ms As Integer) As Integer
		Return ms \ 1000
	End Function

	''' <summary>
	''' convert to milliseconds from seconds.
	''' </summary>
	''' <param name="s"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function secondsToMilliseconds(ByVal s As Integer) As Integer
		Return s * 1000
	End Function

	''' <summary>
	''' get simple long time description of now.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function longTime() As String
		Return Now.ToLongDateString & ", " & Now.ToLongTimeString
	End Function

	''' <summary>
	''' get current time string.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function shortTime(Optional ByVal datetimeSeperator As String = " ", _
			Optional ByVal dateSeperator As String = "-", Optional ByVal timeSeperator As String = ":") As String
		' The clock is read once, so every part is of the same moment.
		Dim n As Date = Now
		Return strright(Convert.ToString(n.Year), 2) & dateSeperator _
				& strrfill(Convert.ToString(n.Month), "0", 2) & dateSeperator _
				& strrfill(Convert.ToString(n.Day), "0", 2) & datetimeSeperator _
				& strrfill(Convert.ToString(n.Hour), "0", 2) & timeSeperator _
				& strrfill(Convert.ToString(n.Minute), "0", 2) & timeSeperator _
				& strrfill(Convert.ToString(n.Second), "0", 2)
	End Function
End Module
