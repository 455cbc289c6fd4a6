' A user control that shows a ScheduledTaskCollection in the owner-drawn list box lbTasks, one row
' per task. The collection becomes the list's data source on Load, and SelectedTask reads and
' writes the list's selection. Each row is painted as three columns: ID, Enabled/Disabled status
' and description. Every selection change in the list is re-raised as SelectedTaskChanged.
Imports System.ComponentModel

Public Class ScheduledTaskList

    Private WithEvents m_stcScheduledTasks As New ScheduledTaskCollection

    ''' <summary>
    ''' Raised when the selected task changes.
    ''' </summary>
    Public Event SelectedTaskChanged(sender As Object, e As EventArgs)

#Region " Properties "

    ''' <summary>
    ''' Hidden from the property grid and from designer serialization, so the designer never writes
    ''' the collection into form code.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property ScheduledTasks As ScheduledTaskCollection
        Get
            Return m_stcScheduledTasks
        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property SelectedTask As TaskSchedule
        Get
            Return lbTasks.SelectedItem
        End Get
        Set(ByVal value As TaskSchedule)
            lbTasks.SelectedItem = value
        End Set
    End Property

#End Region

    Private Sub ScheduledTaskList_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The list is empty until Load binds it to the same collection instance that
        ' ScheduledTasks returns.
        lbTasks.DataSource = m_stcScheduledTasks
    End Sub

    Private Sub lbTasks_DrawItem(sender As Object, e As System.Windows.Forms.DrawItemEventArgs) Handles lbTasks.DrawItem

        Dim TaskCurrent As ServiceTask, IdColumnWidth As Integer, StatusWidth As Integer, PrintFormat As System.Drawing.StringFormat, PrintRectangle As Rectangle

        e.DrawBackground()

        ' DrawItem can arrive with index -1 when the list is empty, so only the background and
        ' focus rectangle are drawn then.
        If e.Index >= 0 AndAlso e.Index < lbTasks.Items.Count Then

            TaskCurrent = lbTasks.Items(e.Index)

            PrintFormat = New StringFormat(StringFormatFlags.NoWrap)

            Try
                PrintFormat.Trimming = StringTrimming.None

                ' The ID column is as wide as "000" in the current font, and the status column as
                ' wide as "Disabled", the longer of the two words.
                IdColumnWidth = e.Graphics.MeasureString("000", e.Font, e.Bounds.Width, PrintFormat).Width
                StatusWidth = e.Graphics.MeasureString("Disabled", e.Font, e.Bounds.Width - 10 - IdColumnWidth, PrintFormat).Width

                Using FontBrush As New SolidBrush(e.ForeColor)
                    PrintRectangle = New Rectangle(e.Bounds.Left, e.Bounds.Top, IdColumnWidth, e.Bounds.Height)
                    e.Graphics.DrawString(TaskCurrent.ServiceTasksID.ToString, e.Font, FontBrush, PrintRectangle, PrintFormat)

                    PrintRectangle = New Rectangle(e.Bounds.Left + IdColumnWidth + 10, e.Bounds.Top, StatusWidth, e.Bounds.Height)
                    ' A task shows Enabled only when both its type and the task itself are active.
                    e.Graphics.DrawString(IIf(TaskCurrent.ServiceTasksTypeActive AndAlso TaskCurrent.ServiceTasksActive, "Enabled", "Disabled"), e.Font, FontBrush, PrintRectangle, PrintFormat)

                    ' For a 200 px row with ID 20 and status 50, the description gets
                    ' 200-20-10-50-10 = 110 px, starting 90 px in.
                    Dim DescriptionLeft As Integer = e.Bounds.Width - IdColumnWidth - 10 - StatusWidth - 10
                    If DescriptionLeft > 0 Then
                        PrintRectangle = New Rectangle(e.Bounds.Left + IdColumnWidth + 10 + StatusWidth + 10, e.Bounds.Top, DescriptionLeft, e.Bounds.Height)
                        e.Graphics.DrawString(TaskCurrent.ServiceTasksDescription, e.Font, FontBrush, PrintRectangle, PrintFormat)
                    End If

                End Using

            Finally
                If PrintFormat IsNot Nothing Then
                    PrintFormat.Dispose()
                    PrintFormat = Nothing
                End If
            End Try

        End If

        e.DrawFocusRectangle()
    End Sub


    Private Sub lbTasks_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbTasks.SelectedIndexChanged
        RaiseEvent SelectedTaskChanged(Me, EventArgs.Empty)
    End Sub
End Class
