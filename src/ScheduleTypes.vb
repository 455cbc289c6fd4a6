''' <summary>
''' The order matches the schedule type combo of frmServiceTaskEditor.
''' </summary>
Public Enum ScheduleTypeEnum
	Timed
	AutoPicking
	Daily
	Weekly
	Monthly
End Enum

<Flags>
Public Enum ScheduleDayOfWeekFlags
	Sunday = 1
	Monday = 2
	Tuesday = 4
	Wednesday = 8
	Thursday = 16
	Friday = 32
	Saturday = 64
End Enum
