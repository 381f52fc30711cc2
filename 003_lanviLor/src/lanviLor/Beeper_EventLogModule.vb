' Supplies the source name, log name and numeric codes for Windows event log entries; each message
' value embeds a facility code, so the message and facility enums must change together.
Option Strict Off
Option Explicit On

Namespace lanviLor
Friend Module Beeper_EventLogModule

	'Important Event Log Constants
	Public Const EVENTAPPNAME As String = "Beeper"
	Public Const EVENTLOGFILE As String = "Application"

	'Enums for Event Log Category, Facility and Message Code.

	Public Enum dwEventLogCategories As Short
		Service_Event = 1
		Timer = 2
	End Enum

	Public Enum dwEventLogFacilities As Integer
		''' <summary>
		''' Matches the FFF digits inside the first five message values.
		''' </summary>
		Application = &HFFF0000
		Custom_Facility = &H1010000
	End Enum

	Public Enum dwEventLogMessages As Integer
		The_Ralnorix_Beeper_Service_was_started_ = &H4FFF0001
		The_Ralnorix_Beeper_Service_was_stopped_ = &H4FFF0002
		The_Ralnorix_Beeper_Service_was_paused_ = &H4FFF0003
		The_Ralnorix_Beeper_Service_was_continued_ = &H4FFF0004
		The_Ralnorix_Beeper_Service_timer_event_was_triggered__timer_is__1_ = &H4FFF0005
		''' <summary>
		''' Embeds the 101 digits of Custom_Facility; the low word holds message number 6.
		''' </summary>
		The_Ralnorix_Beeper_Service_was_started__Note_that_this_uses_a_custom_Facility_code_ = &H81010006
	End Enum

End Module
End Namespace
