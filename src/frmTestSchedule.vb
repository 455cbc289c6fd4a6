Imports System.ComponentModel

''' <summary>
''' Test form over every row of dbo.ServiceTasks, shown in ID order as TaskSchedule objects in a
''' read-only grid. The list is filled only on Load, so later database changes do not appear until
''' the form is reopened.
''' </summary>
Public Class frmTestSchedule

	'Variable to hold the service profile of the running instance  - Passed to us on load.
	Private m_spProfile As ServiceProfile

	'Variable to hold the schedules currently loaded from the database.
	Private m_blSchedules As New BindingList(Of TaskSchedule)

	'Below we implement the accessors for our profile property.
	''' <summary>
	''' Our service instance profile- Should be supplied before the form is shown.
	''' </summary>
	''' <returns>ServiceProfile</returns>
	Public Property Profile As ServiceProfile
		Get
			Return m_spProfile
		End Get
		Set(ByVal value As ServiceProfile)
			' Set this before the form is shown, because Load queries the database with it and
			' builds each schedule with it. Setting it later does not reload or rebuild the
			' schedules already in the list.
			m_spProfile = value
		End Set
	End Property

	'Procedure executed when the form loads.
	Private Sub frmTestSchedule_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

		'Load the schedules into the grid.
		Call LoadSchedules()

	End Sub

	'Procedure to trigger a schedule execution and adjust the next execution time accordingly.
	Private Sub butTrigger_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butTrigger.Click

		'Get the selected schedule.
		Dim tsSchedule As TaskSchedule = Me.GetSelected()

		'Check that we have a schedule
		If (tsSchedule IsNot Nothing) Then

			'Set the last executed time
			tsSchedule.UpdateTaskLastExecuted()

			'Update the Next Execution time.
			tsSchedule.UpdateTaskNextSchedule(True)

		End If

	End Sub

	'Procedure to reset all the scheduleing times in the "Past" so that they will execute on the 
	'next tick of the service.
	Private Sub butReset_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butReset.Click

		'Initialise a variable to the desired date.
		Dim dDate As DateTime = Me.GetDate
		' Every task gets the same target, exactly one day before the picked date and time. For
		' example, picking noon on any day gives noon on the previous day. The grid selection
		' plays no part here.
		Dim dPast As DateTime = dDate.AddDays(-1)

		'Loop through the schedules and adjust their timing.
		For Each tsSchedule As TaskSchedule In m_blSchedules

			'reset the scheduled time.
			tsSchedule.Debug_Reset(dPast)

		Next

	End Sub

	'Routine to load the schedules from the database.
	Private Sub LoadSchedules()

		'Clear the cache.
		m_blSchedules.Clear()

		'Initialise a variable to hold our query
		Dim strQuery As String

		'Set the query
		strQuery = "SELECT" & " " &
		  "fldServiceTasksID," & " " &
		  "fldServiceTasksDescription," & " " &
		  "fldServiceTasksSchedule," & " " &
		  "fldServiceTasksExecuted," & " " &
		  "fldServiceTasksActive," & " " &
		  "fldServiceTasksDays," & " " &
		  "fldServiceTasksTypeID," & " " &
		  "fldServiceTasksPriority," & " " &
		  "fldServiceTasksParameters" & " " &
		"FROM" & " " &
		  "dbo.ServiceTasks" & " " &
		"ORDER BY" & " " &
		  "fldServiceTasksID"

		'Grab the table
		Using dtSchedules As DataTable = Database.ExecuteDataTablePCS(Me.m_spProfile, strQuery)

			'Loop through the returned rows.
			For Each drSchedule As DataRow In dtSchedules.Rows

				'Create our schedules in the list.
				m_blSchedules.Add(New TaskSchedule(Me.m_spProfile, drSchedule))

			Next

		End Using

		'BInd to the grid.
		Me.dgvSchedules.DataSource = m_blSchedules

	End Sub

	'Routine to return the date selected in the date and time pickers.
	Private Function GetDate() As DateTime

		'Return the combination of the date and time pickers..
		Return Me.dtpDate.Value.Date + Me.dtpTime.Value.TimeOfDay

	End Function

	'Routine to return the currently selected schedule.
	Private Function GetSelected() As TaskSchedule

		'Check if we have a selection - Return the selected if we do
		If (dgvSchedules.SelectedRows.Count > 0) AndAlso (dgvSchedules.SelectedRows(0).IsNewRow = False) Then

			'Return the data bound item from the selected row.
			Return dgvSchedules.SelectedRows(0).DataBoundItem

		ElseIf (dgvSchedules.SelectedCells.Count > 0) AndAlso (dgvSchedules.SelectedCells(0).OwningRow.IsNewRow = False) Then

			'Return the owning rows data bound item.
			Return dgvSchedules.SelectedCells(0).OwningRow.DataBoundItem

		Else

			'No row selected - return nothing
			Return Nothing

		End If


	End Function

End Class
